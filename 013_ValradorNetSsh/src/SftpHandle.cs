namespace Valrador.Net.Ssh
{
	/// <summary>
	/// The handle of sftp binary.
	/// バイナリ用のSFTPファイルハンドル
	/// </summary>
	public class SftpHandle
	{
		/// <summary>
		/// These are the opaque handle bytes exactly as the server returned them. They are not
		/// text, despite the name.
		/// </summary>
		internal byte[] rawhandlestring;
		internal SftpHandle(byte[] rawhandlestring)
		{
			this.rawhandlestring = rawhandlestring;
		}
	}
}
