using System;

namespace Valrador.Net.Ssh
{
	/// <summary>
	/// SFTP a exception.
	/// </summary>
	public class SftpException : Exception
	{
		/// <summary>
		/// Gets the error code.
		/// </summary>
		/// <value>The error code.</value>
		public SSH_FX ErrorCode { get; private set; }

		/// <summary>
		/// Carries the server's status code so that callers can tell one failure, such as no such
		/// file, from another.
		/// </summary>
		internal SftpException(SSH_FX code, string message) : base(message)
		{
			ErrorCode = code;
		}
	}
}
