/*
 * Starts the MarketService host under mono from a temp copy of bin/MarketService. The copy leaves
 * out the listed service DLLs that are not under test, so the host loads a single service. Connect
 * retries a client factory until the service answers, and Dispose stops the child and deletes the
 * copy. The static members read server settings from environment variables, with defaults, and
 * create or drop MySQL databases for tests.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using MySql.Data.MySqlClient;

namespace GaldaTix.Tests
{
    /// <summary>
    /// The service host (bin/MarketService) as a child process in a temp copy of its folder holding only the named
    /// service DLLs; and the servers hosts.sh starts (MariaDB, FTP, SMTP), found through its environment variables.
    /// </summary>
    public sealed class HostProcess : IDisposable
    {
        /// <summary>
        /// Only these DLLs are filtered; any other file in the folder is always copied.
        /// </summary>
        private static readonly string[] ServiceDlls = { "GaldaTix.ChicagoExchange.dll", "GaldaTix.LordaDor.dll", "GaldaTix.MarketBackup.dll", "GaldaTix.PdaExchange.dll", "GaldaTix.WebMagazinSync.dll" };
        private readonly string folder = Path.Combine(Path.GetTempPath(), "ServiceHost_" + Guid.NewGuid().ToString("N"));
        private readonly Process process;

        public HostProcess(string serviceDll)
        {
            // Walks up from the test assembly's folder until it finds the host executable. With no
            // such folder up to the root, GetDirectoryName returns null and Path.Combine throws.
            string source = Path.GetDirectoryName(new Uri(typeof(HostProcess).Assembly.CodeBase).LocalPath);
            while (!File.Exists(Path.Combine(source, "bin", "MarketService", "GaldaTix.MarketService.exe")))
                source = Path.GetDirectoryName(source.TrimEnd(Path.DirectorySeparatorChar));
            source = Path.Combine(source, "bin", "MarketService");
            Directory.CreateDirectory(folder);
            // GetFiles is not recursive, so subfolders of the host folder are not copied.
            foreach (string file in Directory.GetFiles(source).Where(f => !ServiceDlls.Contains(Path.GetFileName(f)) || Path.GetFileName(f) == serviceDll))
                File.Copy(file, Path.Combine(folder, Path.GetFileName(file)));
            // UseShellExecute must be false for EnvironmentVariables to be used.
            var start = new ProcessStartInfo("mono", "GaldaTix.MarketService.exe") { WorkingDirectory = folder, UseShellExecute = false };
            // Makes Mono resolve paths case-insensitively and accept backslashes.
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            process = Process.Start(start);
        }

        /// <summary>Calls <paramref name="connect"/> until the service answers (a minute at most).</summary>
        public T Connect<T>(Func<T> connect) where T : class
        {
            // Tries every half second for up to 60 seconds. A null result is retried until the
            // deadline and then returned. Exceptions are swallowed only while time remains and the
            // host is still running, so if the host has exited, the next error is thrown at once.
            for (DateTime until = DateTime.Now.AddSeconds(60); ; Thread.Sleep(500))
            {
                try
                {
                    T result = connect();
                    if (result != null || DateTime.Now > until)
                        return result;
                }
                catch (Exception) when (DateTime.Now < until && !process.HasExited)
                {
                }
            }
        }

        public void Dispose()
        {
            // Kills the host only if it is still running, then waits up to ten seconds for it to
            // exit before deleting the folder it ran from.
            if (!process.HasExited)
                process.Kill();
            process.WaitForExit(10000);
            Directory.Delete(folder, true);
        }

        public static string Env(string name, string byDefault)
        {
            // Only an unset variable takes the default; a variable set to an empty string returns
            // that empty string.
            return Environment.GetEnvironmentVariable(name) ?? byDefault;
        }

        /// <summary>
        /// int.Parse throws if MYSQL_PORT is set to something that is not a number.
        /// </summary>
        public static int MySqlPort { get { return int.Parse(Env("MYSQL_PORT", "3306")); } }
        public static string MySqlUser { get { return Env("GALDATIX_MYSQL_USER", "galdatix"); } }
        public static string MySqlPassword { get { return Env("GALDATIX_MYSQL_PASSWORD", ""); } }

        /// <summary>A new MySQL database (name starting with galdatix_), its connection string.</summary>
        public static string CreateMySqlDatabase(string name)
        {
            // No database is set yet, so the connection used for CREATE DATABASE does not need the
            // new one to exist.
            var builder = new MySqlConnectionStringBuilder { Server = "localhost", Port = (uint)MySqlPort, UserID = MySqlUser, Password = MySqlPassword, CharacterSet = "utf8" };
            using (var cnn = new MySqlConnection(builder.ConnectionString))
            {
                cnn.Open();
                new MySqlCommand("CREATE DATABASE `" + name + "`", cnn).ExecuteNonQuery();
            }
            // Set after creation, so the returned string opens the new database.
            builder.Database = name;
            return builder.ConnectionString;
        }

        public static void DropMySqlDatabase(string connectionString)
        {
            // The database name is read back out of the connection string, and the DROP runs over
            // a connection to that same database.
            var builder = new MySqlConnectionStringBuilder(connectionString);
            using (var cnn = new MySqlConnection(connectionString))
            {
                cnn.Open();
                new MySqlCommand("DROP DATABASE `" + builder.Database + "`", cnn).ExecuteNonQuery();
            }
        }
    }
}
