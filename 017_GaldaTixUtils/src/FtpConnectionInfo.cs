/*
 * Holds FTP connection settings and creates one NetworkCredential from the stored user name and
 * password on first use.
 */
namespace GaldaTix.Utils
{
  using System;
  using System.Net;

  public sealed class FtpConnectionInfo
  {
    private NetworkCredential cachedCredential;
    private readonly object syncAccess = new object();

    public FtpConnectionInfo(string ftpUrl, string ftpDirectory, int port, string ftpUserName, string ftpUserPassword)
    {
      if (string.IsNullOrEmpty(ftpUrl))
      {
        throw new ArgumentNullException("ftpUrl");
      }

      // Port 0 is accepted; only values outside 0 to 65535 are rejected.
      if (port < 0 || port > 65535)
      {
        throw new ArgumentOutOfRangeException("port");
      }

      this.FtpUrl = ftpUrl;
      // A null or empty directory defaults to the root, "/".
      this.FtpDirectory = string.IsNullOrEmpty(ftpDirectory) ? "/" : ftpDirectory;
      this.Port = port;
      this.FtpUserName = ftpUserName;
      this.FtpUserPassword = ftpUserPassword;
    }

    public string FtpUrl { get; private set; }

    public string FtpDirectory { get; private set; }

    public int Port { get; private set; }

    public string FtpUserName { get; private set; }

    public string FtpUserPassword { get; private set; }

    public NetworkCredential Credential
    {
      get
      {
        // The lock ensures concurrent callers all get the same cached instance, which stays valid
        // because the name and password are only set in the constructor.
        lock (this.syncAccess)
        {
          return this.cachedCredential ?? (this.cachedCredential = new NetworkCredential(this.FtpUserName, this.FtpUserPassword));
        }
      }
    }
  }
}
