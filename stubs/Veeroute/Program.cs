// Заменитель Veeroute TMS (stubs/Veeroute): REST API 2 в XML, которое вызывает обмен маркета (012):
// authentication/createSession; distribution-api: orders/save, orders/delete, orders/getOrdersLog,
// orders/getOrdersWithZone, objects/getAreaOfControls, objects/getSchedulingZones, schedules/import.
// Запуск: Veeroute.exe <префикс, например http://127.0.0.1:8081/> <файл данных> [журнал запросов]
// Файл данных:
//   <veeroute>
//     <account id="acc" user="acc.login" password="..."/>
//     <aoc id="1" name="Север"><zone id="11" name="Центр"/></aoc>
//     <order reference="A-1/10.12.2026" date="10.12.2026" aoc="1" zone="Центр">
//       <status time="2026-12-15T10:00:00Z">DELIVERED</status>
//       <photo time="15.12.2026 10:00">http://.../1.jpg</photo>
//     </order>
//   </veeroute>
// Сохраненные (orders/save) и удаленные заказы пишутся в журнал статусов (SAVED, DELETED); маршруты
// (schedules/import) хранятся по scheduleReference. Журнал запросов: строка на запрос — метод, адрес, тело.
// HTTP разбирается на TcpListener: HttpListener Mono отвечает 411 на POST без тела и без Content-Length,
// а так 012 открывает сессию.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Xml.Linq;

namespace GaldaTix.Stubs.Veeroute
{
	/// <summary>
	/// Loads accounts, areas of control with their zones, and orders with their status events and
	/// photos from the data file named on the command line. It then serves one HTTP request per TCP
	/// connection in a single loop, answering with a UTF-8 XML body and closing the connection.
	/// Handle reads the request line, the headers and a body of exactly Content-Length bytes, and
	/// can append the request to the log. It then dispatches on the end of the path. Every path
	/// except createSession needs a session ID issued by createSession in the same run, taken from
	/// the query or from the body's sessionID element. Orders, the status log and schedules live
	/// only in memory. A failure while handling gives status 500 with an empty body, and an unknown
	/// path gives 404.
	/// </summary>
	sealed class Order
	{
		public string Reference, Date, Aoc, Zone;
		public readonly List<XElement> Photos = new List<XElement>();
	}

	sealed class Event
	{
		public DateTime Time;
		public string Reference, Status;
	}

	static class Program
	{
		static XElement data;
		static readonly HashSet<string> Sessions = new HashSet<string>();
		static readonly Dictionary<string, Order> Orders = new Dictionary<string, Order>();
		static readonly Dictionary<string, XElement> Schedules = new Dictionary<string, XElement>();
		static readonly List<Event> Log = new List<Event>();
		static string requestLog;

		static int Main(string[] args)
		{
			if (args.Length < 2) {
				Console.Error.WriteLine("Veeroute.exe <префикс http://адрес:порт/> <файл данных> [журнал запросов]");
				return 1;
			}
			data = XElement.Load(args[1]);
			requestLog = args.Length > 2 ? args[2] : null;
			foreach (var o in data.Elements("order")) {
				var order = new Order { Reference = (string)o.Attribute("reference"), Date = (string)o.Attribute("date"), Aoc = (string)o.Attribute("aoc"), Zone = (string)o.Attribute("zone") };
				order.Photos.AddRange(o.Elements("photo"));
				Orders[order.Reference] = order;
				foreach (var s in o.Elements("status"))
					Log.Add(new Event { Time = DateTime.Parse((string)s.Attribute("time"), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal), Reference = order.Reference, Status = s.Value });
			}
			var prefix = new Uri(args[0]);
			var listener = new TcpListener(IPAddress.Parse(prefix.Host == "localhost" ? "127.0.0.1" : prefix.Host), prefix.Port);
			listener.Start();
			Console.WriteLine("Veeroute (заменитель) слушает {0}", args[0]);
			while (true) {
				using (var client = listener.AcceptTcpClient())
				using (var stream = client.GetStream()) {
					int status = 200;
					string answer;
					try {
						answer = Handle(stream, ref status);
					}
					catch (Exception ex) {
						Console.Error.WriteLine(ex);
						status = 500;
						answer = "";
					}
					var bytes = Encoding.UTF8.GetBytes(answer);
					var head = Encoding.ASCII.GetBytes(string.Format("HTTP/1.1 {0} {1}\r\nContent-Type: application/xml; charset=utf-8\r\nContent-Length: {2}\r\nConnection: close\r\n\r\n",
						status, status == 200 ? "OK" : "Error", bytes.Length));
					stream.Write(head, 0, head.Length);
					stream.Write(bytes, 0, bytes.Length);
				}
			}
		}

		static string ReadLine(Stream stream)
		{
			var line = new List<byte>();
			for (int b; (b = stream.ReadByte()) >= 0 && b != '\n'; )
				if (b != '\r')
					line.Add((byte)b);
			return Encoding.UTF8.GetString(line.ToArray());
		}

		static string Handle(Stream stream, ref int status)
		{
			var requestLine = ReadLine(stream).Split(' ');
			int length = 0;
			for (string header; (header = ReadLine(stream)).Length > 0; )
				if (header.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase))
					length = int.Parse(header.Substring(15).Trim());
			var buffer = new byte[length];
			for (int read = 0, n; read < length && (n = stream.Read(buffer, read, length - read)) > 0; read += n) { }
			string body = Encoding.UTF8.GetString(buffer);
			if (requestLog != null)
				File.AppendAllText(requestLog, requestLine[0] + " " + requestLine[1] + "\t" + body.Replace("\r", "").Replace("\n", " ") + "\n");

			var url = new Uri(new Uri("http://localhost/"), requestLine[1]);
			string path = url.AbsolutePath;
			var query = System.Web.HttpUtility.ParseQueryString(url.Query);
			var xml = body.Length > 0 ? XElement.Parse(body) : null;
			XElement answer;
			if (path.EndsWith("/rest/2/authentication/createSession")) {
				var account = data.Elements("account").FirstOrDefault(a => (string)a.Attribute("id") == query["accountID"]
					&& (string)a.Attribute("user") == query["user"] && (string)a.Attribute("password") == query["password"]);
				if (account == null)
					answer = Error(1, "Неверная учетная запись, пользователь или пароль");
				else {
					string session = Guid.NewGuid().ToString("N");
					Sessions.Add(session);
					answer = new XElement("apiResponse", new XElement("sessionID", session));
				}
			}
			else if (!Sessions.Contains(query["sessionID"] ?? (xml == null ? null : (string)xml.Element("sessionID"))))
				answer = Error(2, "Сессия не найдена");
			else if (path.EndsWith("/orders/save"))
				answer = new XElement("apiResponse", new XElement("orders", xml.Descendants("order").Select(SaveOrder)));
			else if (path.EndsWith("/orders/delete"))
				answer = new XElement("apiResponse", new XElement("orders", xml.Descendants("order").Select(DeleteOrder)));
			else if (path.EndsWith("/orders/getOrdersLog")) {
				var date = xml.Element("filter").Element("date");
				DateTime begin = ParseUtc((string)date.Element("begin")), end = ParseUtc((string)date.Element("end"));
				answer = new XElement("apiResponse", new XElement("ordersLog", Log.Where(e => e.Time >= begin && e.Time <= end).Select(e =>
					new XElement("order", new XElement("orderReference", e.Reference), new XElement("status", e.Status),
						new XElement("statusTime", e.Time.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture))))));
			}
			else if (path.EndsWith("/objects/getAreaOfControls"))
				answer = new XElement("apiResponse", new XElement("areaOfControlResponse", new XElement("aocs",
					data.Elements("aoc").Select(a => new XElement("aoc", a.Attribute("id"), a.Attribute("name"))))));
			else if (path.EndsWith("/orders/getOrdersWithZone"))
				answer = new XElement("apiResponse", new XElement("orders", Orders.Values.Where(o => o.Date == query["date"] && o.Aoc == query["aocID"]).Select(o =>
					new XElement("order", new XElement("orderReference", o.Reference), new XElement("zone", o.Zone),
						o.Photos.Select(p => new XElement("photo", new XElement("url", p.Value), new XElement("time", (string)p.Attribute("time"))))))));
			else if (path.EndsWith("/objects/getSchedulingZones")) {
				var aoc = data.Elements("aoc").FirstOrDefault(a => (string)a.Attribute("id") == query["aocID"]);
				answer = aoc == null ? Error(3, "Зона ответственности не найдена") : new XElement("apiResponse", new XElement("aocID", query["aocID"]),
					new XElement("schedulingZones", aoc.Elements("zone").Select(z => new XElement("zone", new XElement("id", (string)z.Attribute("id")), new XElement("name", (string)z.Attribute("name"))))));
			}
			else if (path.EndsWith("/schedules/import"))
				answer = new XElement("apiResponse", new XElement("schedules", xml.Descendants("schedule").Select(s => {
					string reference = (string)s.Element("scheduleReference");
					Schedules[reference ?? ""] = s;
					return new XElement("schedule", new XElement("scheduleReference", reference), new XElement("status", reference == null ? "ERROR" : "SAVED"));
				})));
			else {
				status = 404;
				return "";
			}
			return "<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?>" + answer.ToString(SaveOptions.DisableFormatting);
		}

		static XElement SaveOrder(XElement o)
		{
			string reference = (string)o.Element("orderReference");
			if (string.IsNullOrEmpty(reference))
				return new XElement("order", new XElement("status", "ERROR"));
			Order order;
			if (!Orders.TryGetValue(reference, out order))
				Orders[reference] = order = new Order { Reference = reference };
			order.Date = (string)o.Element("date") ?? order.Date;
			Log.Add(new Event { Time = DateTime.UtcNow, Reference = reference, Status = "SAVED" });
			return new XElement("order", new XElement("orderReference", reference), new XElement("status", "SAVED"));
		}

		static XElement DeleteOrder(XElement o)
		{
			string reference = (string)o.Element("orderReference");
			bool found = reference != null && Orders.Remove(reference);
			if (found)
				Log.Add(new Event { Time = DateTime.UtcNow, Reference = reference, Status = "DELETED" });
			return new XElement("order", new XElement("orderReference", reference), new XElement("status", found ? "DELETED" : "NOT_FOUND"));
		}

		static DateTime ParseUtc(string text)
		{
			return DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
		}

		static XElement Error(int code, string message)
		{
			return new XElement("apiResponse", new XElement("error", new XElement("errorCode", code), new XElement("errorMessage", message)));
		}
	}
}
