/*
 * Holds MySQL connection settings and turns them into a connection string through DbUtils.
 */
namespace GaldaTix.Utils
{
  using System;

  using GaldaTix.Utils.Db;

  public struct MySqlInfo
  {
    /// <summary>
    /// Null arguments throw, but empty strings are accepted here; IsValid reports them instead.
    /// </summary>
    public MySqlInfo(string url, int port, string baseName, string userName, string password) : this()
    {
      if (url == null)
      {
        throw new ArgumentNullException("url");
      }

      if (port < 0 || port > 65535)
      {
        throw new ArgumentOutOfRangeException("port");
      }

      if (baseName == null)
      {
        throw new ArgumentNullException("baseName");
      }

      if (userName == null)
      {
        throw new ArgumentNullException("userName");
      }

      if (password == null)
      {
        throw new ArgumentNullException("password");
      }

      this.Url = url;
      // Port 0 selects 3306, the standard MySQL port.
      this.Port = port == 0 ? 3306 : port;
      this.BaseName = baseName;
      this.UserName = userName;
      this.Password = password;
    }

    public string Url { get; private set; }

    public int Port { get; private set; }

    public string BaseName { get; private set; }

    public string UserName { get; private set; }

    public string Password { get; private set; }

    public string ToConnectionString()
    {
      return DbUtils.CreateMySqlConnectionString(this);
    }

    public bool IsValid
    {
      // Password is not checked, so an empty password still counts as valid; a default-constructed
      // struct has null fields and is invalid.
      get { return !string.IsNullOrEmpty(this.Url) && !string.IsNullOrEmpty(this.BaseName) && !string.IsNullOrEmpty(this.UserName); }
    }
  }
}
