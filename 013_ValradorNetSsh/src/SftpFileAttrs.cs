using System.Collections.Generic;

namespace Valrador.Net.Ssh
{
    /// <summary>
	/// The attributes class of file.
	/// </summary>
    public class SftpFileInfo
    {
		/// <summary>
		/// The name of the file
		/// </summary>
        public string filename;
		/// <summary>
		/// The long name of the file (ex. [-rw-rw-rw- 1 root root 1867853 Oct 21 2014 filename])
		/// </summary>
        public string longfilename;
		/// <summary>
		/// The attributes of the file.
		/// </summary>
        public SftpFileAttrs attrs;
        /// <summary>
		/// Initializes the <see cref="Valrador.Net.Ssh.SftpFileInfo"/> class.
		/// 指定したファイルの属性で初期化する。
		/// </summary>
		/// <param name="filename">The name of the file.</param>
		/// <param name="attrs">The attributes of the file.</param>
		public SftpFileInfo(string filename, SftpFileAttrs attrs)
        {
            this.filename = filename;
            this.attrs = attrs;
        }
        /// <summary>
		/// Initializes the <see cref="Valrador.Net.Ssh.SftpFileInfo"/> class.
		/// 指定したファイルの属性で初期化する。
		/// </summary>
		/// <param name="filename">The name of the file.</param>
		/// <param name="longfilename">The long name of the file.</param>
		/// <param name="attrs">The attributes of the file.</param>
		public SftpFileInfo(string filename, string longfilename, SftpFileAttrs attrs)
        {
            this.filename = filename;
            this.longfilename = longfilename;
            this.attrs = attrs;
        }
    }

	/// <summary>
	/// The attribute of the file.
	/// </summary>
	public class SftpFileAttrs
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="Valrador.Net.Ssh.SftpFileAttrs"/> class.
		/// </summary>
		public SftpFileAttrs()
		{
			extentions = new Dictionary<string, string>();
		}
		/// <summary>
		/// Flags for the fields that hold meaningful values. A field is written or read only when
		/// its flag is set here.
		/// </summary>
		public SSH_FILEXFER_ATTR validattrib;
		/// <summary>
		/// File size in bytes
		/// ファイルサイズ（バイト単位）
		/// </summary>
		public ulong size;
		/// <summary>
		/// UID
		/// </summary>
		public uint uid;
		/// <summary>
		/// GID
		/// </summary>
		public uint gid;
		/// <summary>
		/// Permissions in bitmap
		/// ビットマップ形式による権限
		/// </summary>
		public uint permissions;
		/// <summary>
		/// Access Time
		/// アクセスされた時間
		/// </summary>
		public uint atime;
		/// <summary>
		/// Modified time
		/// 更新された時間
		/// </summary>
		public uint mtime;
		/// <summary>
		/// This is the number of extension pairs. It is read only when the extended flag is set.
		/// </summary>
		public uint extendedcount;
		public Dictionary<string, string> extentions;

		/// <summary>
		/// Gets a value indicating whether this <see cref="Valrador.Net.Ssh.SftpFileAttrs"/> is size valid.
		/// </summary>
		/// <value><c>true</c> if is size valid; otherwise, <c>false</c>.</value>
		public bool IsSizeValid
		{
			// The size field is meaningful only when this returns true. Otherwise it is 0 from
			// parsing.
			get { return (validattrib & SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_SIZE) != 0; }
		}
		/// <summary>
		/// Gets a value indicating whether this <see cref="Valrador.Net.Ssh.SftpFileAttrs"/> is p uid gid valid.
		/// </summary>
		/// <value><c>true</c> if is p uid gid valid; otherwise, <c>false</c>.</value>
		public bool IsPUidGidValid
		{
			get { return (validattrib & SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_UIDGID) != 0; }
		}
		/// <summary>
		/// Gets a value indicating whether this <see cref="Valrador.Net.Ssh.SftpFileAttrs"/> is permission valid.
		/// </summary>
		/// <value><c>true</c> if is permission valid; otherwise, <c>false</c>.</value>
		public bool IsPermissionValid
		{
			get { return (validattrib & SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_PERMISSIONS) != 0; }
		}
		/// <summary>
		/// Gets a value indicating whether this <see cref="Valrador.Net.Ssh.SftpFileAttrs"/> is time valid.
		/// </summary>
		/// <value><c>true</c> if is time valid; otherwise, <c>false</c>.</value>
		public bool IsTimeValid
		{
			get { return (validattrib & SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_ACMODTIME) != 0; }
		}
	}
}
