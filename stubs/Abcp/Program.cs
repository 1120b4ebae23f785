// Заменитель API платформы ABCP (stubs/Abcp): методы, которые вызывает обмен маркета (012), в JSON —
// cp/orders (заказы, обновленные в интервале dateUpdatedStart..dateUpdatedEnd), cp/managers, cp/users (по
// customersIds[]), cp/users/garage (машины покупателя userId). Доступ — userlogin и userpsw из файла данных.
// Запуск: Abcp.exe <префикс, например http://127.0.0.1:8082/> <файл данных> [журнал запросов]
// Файл данных: { "userlogin": "...", "userpsw": "...", "orders": [...], "managers": [...], "users": [...],
//   "garage": [ { "userId": ..., "garageCarId": ..., ... } ] } — объекты в том виде, в каком их отдает ABCP.
// Журнал запросов: строка на запрос — метод и адрес.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace GaldaTix.Stubs.Abcp
{
	static class Program
	{
		static JObject data;
		static string requestLog;

		static int Main(string[] args)
		{
			if (args.Length < 2) {
				Console.Error.WriteLine("Abcp.exe <префикс http://адрес:порт/> <файл данных> [журнал запросов]");
				return 1;
			}
			using (var reader = new JsonTextReader(new StreamReader(args[1], Encoding.UTF8)) { DateParseHandling = DateParseHandling.None })
				data = JObject.Load(reader);
			requestLog = args.Length > 2 ? args[2] : null;
			var listener = new HttpListener();
			listener.Prefixes.Add(args[0]);
			listener.Start();
			Console.WriteLine("ABCP (заменитель) слушает {0}", args[0]);
			while (true) {
				var context = listener.GetContext();
				try {
					Handle(context);
				}
				catch (Exception ex) {
					Console.Error.WriteLine(ex);
					context.Response.StatusCode = 500;
				}
				context.Response.Close();
			}
		}

		static void Handle(HttpListenerContext context)
		{
			var request = context.Request;
			if (requestLog != null)
				File.AppendAllText(requestLog, request.HttpMethod + " " + Uri.UnescapeDataString(request.Url.PathAndQuery) + "\n");
			var query = request.QueryString;
			string path = request.Url.AbsolutePath.TrimEnd('/');
			JToken answer;
			int status = 200;
			if (query["userlogin"] != (string)data["userlogin"] || query["userpsw"] != (string)data["userpsw"]) {
				status = 403;
				answer = new JObject { { "errorCode", 403 }, { "errorMessage", "Неверный логин или пароль" } };
			}
			else if (path.EndsWith("/cp/orders")) {
				DateTime begin = Date(query["dateUpdatedStart"]), end = Date(query["dateUpdatedEnd"]);
				answer = new JArray(Items("orders").Where(o => Date((string)o["dateUpdated"]) >= begin && Date((string)o["dateUpdated"]) <= end));
			}
			else if (path.EndsWith("/cp/managers"))
				answer = new JArray(Items("managers"));
			else if (path.EndsWith("/cp/users/garage"))
				answer = new JArray(Items("garage").Where(c => (string)c["userId"] == query["userId"]));
			else if (path.EndsWith("/cp/users")) {
				var ids = query.GetValues("customersIds[]");
				answer = new JArray(Items("users").Where(u => ids == null || ids.Contains((string)u["userId"])));
			}
			else {
				status = 404;
				answer = new JObject { { "errorCode", 404 }, { "errorMessage", "Метод не найден" } };
			}
			var bytes = Encoding.UTF8.GetBytes(answer.ToString(Formatting.None));
			context.Response.StatusCode = status;
			context.Response.ContentType = "application/json; charset=utf-8";
			context.Response.ContentLength64 = bytes.Length;
			context.Response.OutputStream.Write(bytes, 0, bytes.Length);
		}

		static JToken[] Items(string name)
		{
			var items = data[name] as JArray;
			return items == null ? new JToken[0] : items.ToArray();
		}

		static DateTime Date(string text)
		{
			return DateTime.Parse(text, CultureInfo.InvariantCulture);
		}
	}
}
