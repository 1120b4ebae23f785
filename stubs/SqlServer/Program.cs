// Замена MS SQL Server (stubs/SqlServer) для машин, где его нет: программа на Mono, которая
// говорит по TDS (как локальный экземпляр MSSQLSERVER на порту 1433) и хранит каждую базу
// в файле SQLite. Настройки — ключи командной строки или переменные окружения:
//   --port N          SQLSERVER_PORT         порт (1433)
//   --data DIR        SQLSERVER_DATA         папка с master.mdf и файлами баз (~/.local/share/GaldaTix/SqlServer)
//   --users FILE      NTLM_USER_FILE         учётные записи Windows для входа по NTLM (ДОМЕН:пользователь:пароль)
//   --admins A,B      SQLSERVER_ADMINS       имена входа Windows с ролью sysadmin при первом запуске (МАШИНА\пользователь)
//   --sa-password P   SQLSERVER_SA_PASSWORD  пароль имени входа sa при первом запуске
//   --databases A,B   SQLSERVER_DATABASES    базы, создаваемые из model (затравки Market) при первом запуске (Market)
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;

namespace GaldaTix.Stubs.SqlServer
{
	static class Server
	{
		public const string ProductVersion = "11.0.2100.60";
		public static string Name = Environment.MachineName.ToUpperInvariant();
		public static Catalog Catalog;
		public static string UsersFile;
		static readonly ConcurrentDictionary<short, Session> sessions = new ConcurrentDictionary<short, Session>();
		static int lastSpid = 50;

		public static int Main(string[] args)
		{
			var opts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
			for (int i = 0; i + 1 < args.Length; i += 2) opts[args[i].TrimStart('-')] = args[i + 1];
			Func<string, string, string, string> get = (key, env, def) => {
				string v;
				if (opts.TryGetValue(key, out v)) return v;
				v = Environment.GetEnvironmentVariable(env);
				return string.IsNullOrEmpty(v) ? def : v;
			};
			int port = int.Parse(get("port", "SQLSERVER_PORT", "1433"));
			string data = get("data", "SQLSERVER_DATA", Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GaldaTix", "SqlServer"));
			UsersFile = get("users", "NTLM_USER_FILE", null);
			string admins = get("admins", "SQLSERVER_ADMINS", Environment.UserDomainName + "\\" + Environment.UserName);
			string saPassword = get("sa-password", "SQLSERVER_SA_PASSWORD", "GaldaTix-sa1");
			string initial = get("databases", "SQLSERVER_DATABASES", "Market");

			Functions.Register();
			Catalog = new Catalog(data);
			if (Catalog.Find("master") == null) {
				FirstStart(saPassword, admins, initial);
			}

			var listener = new TcpListener(IPAddress.Any, port);
			listener.Start();
			Console.WriteLine("SQL Server (замена) {0} слушает порт {1}, данные в {2}", Name, port, data);
			while (true) {
				var client = listener.AcceptTcpClient();
				client.NoDelay = true;
				var t = new Thread(() => new Session(client).Run()) { IsBackground = true };
				t.Start();
			}
		}

		/// <summary>Первый запуск: master, model из затравки, имена входа и начальные базы.</summary>
		static void FirstStart(string saPassword, string admins, string initial)
		{
			var cat = Catalog;
			var sa = cat.FindLogin("sa") ?? cat.AddLogin("sa", "S", saPassword, "master");
			cat.SetServerRole(sa.Name, "sysadmin", true);
			foreach (var a in admins.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries)) {
				var l = cat.FindLogin(a.Trim()) ?? cat.AddLogin(a.Trim(), "U", null, "master");
				cat.SetServerRole(l.Name, "sysadmin", true);
			}
			var masterDb = cat.Add("master", cat.MasterFile, Path.Combine(cat.DataDir, "mastlog.ldf"), "sa", "SIMPLE", 1);
			Admin.InitFiles(masterDb, "master", "mastlog");
			string modelFile = Path.Combine(cat.DataDir, "model.mdf");
			if (File.Exists(modelFile)) File.Delete(modelFile);
			var model = cat.Add("model", modelFile, Path.Combine(cat.DataDir, "modellog.ldf"), "sa", "FULL", 3);
			Admin.InitFiles(model, "modeldev", "modellog");
			// затравка: Market.sql, затем дополнения заданий (Seed/*.sql) по имени
			var asm = Assembly.GetExecutingAssembly();
			var seeds = asm.GetManifestResourceNames().Where(n => n.EndsWith(".sql")).OrderBy(n => n == "Market.sql" ? "" : n, StringComparer.Ordinal);
			using (var s = new Session(sa.Name, "model")) {
				foreach (var name in seeds) {
					using (var st = asm.GetManifestResourceStream(name))
					using (var rd = new StreamReader(st)) s.RunScript(rd.ReadToEnd());
				}
			}
			using (var s = new Session(sa.Name, "master")) {
				foreach (var db in initial.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries)) {
					s.RunScript("CREATE DATABASE [" + db.Trim().Replace("]", "]]") + "]");
				}
			}
		}

		public static short Register(Session s)
		{
			while (true) {
				int id = Interlocked.Increment(ref lastSpid);
				if (id > short.MaxValue) {
					Interlocked.Exchange(ref lastSpid, 50);
					continue;
				}
				if (sessions.TryAdd((short)id, s)) return (short)id;
			}
		}

		public static void Unregister(Session s)
		{
			Session x;
			sessions.TryRemove(s.Spid, out x);
		}

		public static List<Session> Sessions
		{
			get { return sessions.Values.OrderBy(x => x.Spid).ToList(); }
		}

		public static Session FindSession(int spid)
		{
			Session x;
			return sessions.TryGetValue((short)spid, out x) ? x : null;
		}

		/// <summary>Пароль учётной записи Windows из файла пользователей (как NTLM_USER_FILE у gss-ntlmssp).</summary>
		public static string PasswordOf(string domain, string user)
		{
			if (string.IsNullOrEmpty(UsersFile) || !File.Exists(UsersFile)) return null;
			foreach (var line in File.ReadAllLines(UsersFile)) {
				var parts = line.Split(new[] { ':' }, 3);
				if (parts.Length < 3) continue;
				if (string.Equals(parts[1], user, StringComparison.OrdinalIgnoreCase) &&
					(parts[0].Length == 0 || string.Equals(parts[0], domain, StringComparison.OrdinalIgnoreCase))) {
					return parts[2];
				}
			}
			return null;
		}

		public static object Property(string name)
		{
			switch (name.ToLowerInvariant()) {
				case "machinename":
				case "servername": return Name;
				case "instancename": return null;
				case "productversion": return ProductVersion;
				case "productlevel": return "RTM";
				case "edition": return "Express Edition (64-bit)";
				case "engineedition": return 4;
				case "collation": return "Cyrillic_General_CI_AS";
				case "isintegratedsecurityonly": return 0;
				case "isclustered": return 0;
				default: return null;
			}
		}
	}
}
