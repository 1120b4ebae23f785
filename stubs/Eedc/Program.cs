// Заменитель веб-сервиса ЕЭДЦ «SMS_Server» (внешний сервис заказов, к которому ходит 016 NorsaLio):
// HTTP-сервер на Mono, отвечающий по SOAP 1.1 (document/literal, пространство имён http://tempuri.org/)
// на четыре метода клиента EedcSms.SMS_Server: ConnectionStringBuilder, CheckLoginPassword, QueryOpen_1S,
// QueryExec_1S. Заказы берёт из файла (DataSet XML со схемой: таблицы Orders и Items с колонками, которые
// читает ElnovikPreorder), присвоенные статусы дописывает в файл статусов (SMS_CODE, статус, описание через
// табуляцию); заказ со статусом в этом файле больше не считается новым. Настройки — ключи командной строки:
//   --port N          порт (8731)
//   --orders FILE     файл заказов (orders.xml в текущей папке)
//   --statuses FILE   файл статусов (FILE заказов + .statuses)
//   --login L --password P   учётная запись, которую принимает CheckLoginPassword
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace GaldaTix.Stubs.Eedc
{
	static class Program
	{
		const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";
		const string ServiceNs = "http://tempuri.org/";
		static string ordersFile, statusesFile, login, password;
		static readonly object sync = new object();

		static int Main(string[] args)
		{
			var opts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
			for (int i = 0; i + 1 < args.Length; i += 2) opts[args[i].TrimStart('-')] = args[i + 1];
			Func<string, string, string> get = (key, def) => {
				string v;
				return opts.TryGetValue(key, out v) ? v : def;
			};
			int port = int.Parse(get("port", "8731"));
			ordersFile = Path.GetFullPath(get("orders", "orders.xml"));
			statusesFile = get("statuses", ordersFile + ".statuses");
			login = get("login", "");
			password = get("password", "");

			var listener = new HttpListener();
			listener.Prefixes.Add(string.Format("http://127.0.0.1:{0}/", port));
			listener.Start();
			Console.WriteLine("ЕЭДЦ (замена) слушает порт {0}, заказы в {1}", port, ordersFile);
			while (true) {
				var context = listener.GetContext();
				try {
					Answer(context);
				}
				catch (Exception e) {
					Console.Error.WriteLine(e);
				}
			}
		}

		static void Answer(HttpListenerContext context)
		{
			string method = null;
			int status = 200;
			var body = new StringBuilder();
			var settings = new XmlWriterSettings { Encoding = new UTF8Encoding(false) };
			using (var w = XmlWriter.Create(body, settings)) {
				w.WriteStartElement("soap", "Envelope", SoapNs);
				w.WriteStartElement("soap", "Body", SoapNs);
				try {
					var request = new XmlDocument();
					request.Load(context.Request.InputStream);
					var call = request.DocumentElement.GetElementsByTagName("Body", SoapNs).Cast<XmlElement>().Single()
						.ChildNodes.OfType<XmlElement>().First();
					method = call.LocalName;
					Func<string, string> arg = name => {
						var e = call.ChildNodes.OfType<XmlElement>().FirstOrDefault(x => x.LocalName == name);
						return e == null ? null : e.InnerText;
					};
					object result;
					lock (sync) result = Invoke(method, arg);
					w.WriteStartElement(method + "Response", ServiceNs);
					var table = result as DataTable;
					if (table != null) {
						new XmlSerializer(typeof(DataTable), new XmlRootAttribute(method + "Result") { Namespace = ServiceNs }).Serialize(w, table);
					}
					else {
						w.WriteElementString(method + "Result", ServiceNs, Convert.ToString(result, CultureInfo.InvariantCulture));
					}
					w.WriteEndElement();
				}
				catch (Exception e) {
					status = 500;
					w.WriteStartElement("soap", "Fault", SoapNs);
					w.WriteElementString("faultcode", "soap:Server");
					w.WriteElementString("faultstring", e.Message);
					w.WriteEndElement();
				}
				w.WriteEndElement();
				w.WriteEndElement();
			}
			Console.WriteLine("{0} {1} -> {2}", DateTime.Now.ToString("HH:mm:ss"), method, status);
			byte[] bytes = Encoding.UTF8.GetBytes(body.ToString().Replace("encoding=\"utf-16\"", "encoding=\"utf-8\""));
			context.Response.StatusCode = status;
			context.Response.ContentType = "text/xml; charset=utf-8";
			context.Response.ContentLength64 = bytes.Length;
			context.Response.OutputStream.Write(bytes, 0, bytes.Length);
			context.Response.Close();
		}

		static object Invoke(string method, Func<string, string> arg)
		{
			switch (method) {
				case "ConnectionStringBuilder":
					return new DbConnectionStringBuilder {
						{ "Data Source", arg("server") }, { "Initial Catalog", arg("database") },
						{ "User ID", arg("login") }, { "Password", arg("password") }
					}.ConnectionString;
				case "CheckLoginPassword":
					return LoggedIn(arg("connectionString"))
						? "<CheckLoginPassword><Status>OK</Status><Message>1</Message></CheckLoginPassword>"
						: "<CheckLoginPassword><Status>ERROR</Status><Message>Неверный логин или пароль</Message></CheckLoginPassword>";
				case "QueryOpen_1S":
					CheckLogin(arg("connectionString"));
					return QueryOpen(Query.Parse(arg("query")));
				case "QueryExec_1S":
					CheckLogin(arg("connectionString"));
					return QueryExec(Query.Parse(arg("query")));
				default:
					throw new InvalidOperationException("Метод " + method + " не поддерживается");
			}
		}

		static bool LoggedIn(string connectionString)
		{
			var cs = new DbConnectionStringBuilder { ConnectionString = connectionString ?? "" };
			object user, pass;
			cs.TryGetValue("User ID", out user);
			cs.TryGetValue("Password", out pass);
			return (string)user == login && (string)pass == password;
		}

		static void CheckLogin(string connectionString)
		{
			if (!LoggedIn(connectionString)) throw new UnauthorizedAccessException("Неверный логин или пароль");
		}

		/// <summary>Новые заказы (статус 0, статус им ещё не присваивали) или строки заказа @SMS_CODE.</summary>
		static DataTable QueryOpen(Query q)
		{
			var data = new DataSet();
			data.ReadXml(ordersFile, XmlReadMode.ReadSchema);
			switch (q.Name) {
				case "_1S_GET_ORDER_DOCUMENTS_V2": {
						var set = Statuses();
						var orders = data.Tables["Orders"].Clone();
						foreach (DataRow row in data.Tables["Orders"].Rows) {
							if (Convert.ToInt64(row["DOCUMENT_STATUS"]) == 0 && !set.ContainsKey(Convert.ToInt64(row["SMS_CODE"]))) orders.ImportRow(row);
						}
						return orders;
					}
				case "_1S_GET_ORDER_DOCUMENT_ITEMS_VIEW2": {
						long code = long.Parse(q.Param("@SMS_CODE"), CultureInfo.InvariantCulture);
						var items = data.Tables["Items"].Clone();
						foreach (DataRow row in data.Tables["Items"].Rows) {
							if (Convert.ToInt64(row["SMS_CODE"]) == code) items.ImportRow(row);
						}
						return items;
					}
				default:
					throw new InvalidOperationException("Неизвестный запрос " + q.Name);
			}
		}

		/// <summary>Статус заказа: 0 — присвоен, -2 — заказа нет.</summary>
		static int QueryExec(Query q)
		{
			if (q.Name != "_1S_SET_DOCUMENT_STATUS") throw new InvalidOperationException("Неизвестный запрос " + q.Name);
			long code = long.Parse(q.Param("@SMS_CODE"), CultureInfo.InvariantCulture);
			int newStatus = int.Parse(q.Param("@NEW_STATUS"), CultureInfo.InvariantCulture);
			var data = new DataSet();
			data.ReadXml(ordersFile, XmlReadMode.ReadSchema);
			if (!data.Tables["Orders"].Rows.Cast<DataRow>().Any(r => Convert.ToInt64(r["SMS_CODE"]) == code)) return -2;
			File.AppendAllText(statusesFile, string.Format("{0}\t{1}\t{2}\n", code, newStatus, q.Param("@DESCRIPTION")), new UTF8Encoding(false));
			return 0;
		}

		static Dictionary<long, int> Statuses()
		{
			var set = new Dictionary<long, int>();
			if (!File.Exists(statusesFile)) return set;
			foreach (var line in File.ReadAllLines(statusesFile, Encoding.UTF8)) {
				var parts = line.Split('\t');
				if (parts.Length >= 2) set[long.Parse(parts[0])] = int.Parse(parts[1]);
			}
			return set;
		}
	}

	/// <summary>Запрос к 1С-процедурам сервиса: «имя|число параметров|@имя=значение|...» (число может не стоять).</summary>
	sealed class Query
	{
		public string Name;
		readonly Dictionary<string, string> parameters = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

		public static Query Parse(string text)
		{
			var parts = (text ?? "").Split('|');
			var q = new Query { Name = parts[0].Trim() };
			foreach (var p in parts.Skip(1)) {
				int eq = p.IndexOf('=');
				if (p.StartsWith("@") && eq > 0) q.parameters[p.Substring(0, eq)] = p.Substring(eq + 1);
			}
			return q;
		}

		public string Param(string name)
		{
			string v;
			if (!parameters.TryGetValue(name, out v)) throw new ArgumentException("Не задан параметр " + name);
			return v;
		}
	}
}
