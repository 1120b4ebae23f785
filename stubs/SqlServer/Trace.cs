// Замена MS SQL Server (stubs/SqlServer): трассировка сервера (SQL Trace) — sp_trace_create, sp_trace_setevent,
// sp_trace_setfilter, sp_trace_setstatus и fn_trace_gettable. Запущенная трассировка дописывает в свой файл (свой
// формат: строка на событие) завершённые пакеты (SQL:BatchCompleted, 12) и вызовы процедур (RPC:Completed, 10)
// с длительностью и процессорным временем потока сеанса, прошедшие её фильтры.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace GaldaTix.Stubs.SqlServer
{
	/// <summary>
	/// Imitates SQL Server's SQL Trace. Unlike SQL Server, whose trace files are binary and can
	/// hold many event classes and columns, a running trace here appends one tab-separated text
	/// line per completed batch (12) or RPC call (10) that passes its filters. Each line always
	/// carries the same thirteen columns, and fn_trace_gettable reads only this text format.
	/// </summary>
	sealed class Trace
	{
		// колонки событий: имя, номер колонки SQL Trace (для фильтров), тип
		static readonly string[] Names = { "EventClass", "TextData", "DatabaseName", "HostName", "ApplicationName", "LoginName", "SPID", "Duration", "StartTime", "EndTime", "CPU", "ObjectName", "EventSequence" };
		static readonly int[] Ids = { 27, 1, 35, 8, 10, 11, 12, 13, 14, 15, 18, 34, 51 };
		static readonly string[] Types = { "int", "nvarchar(max)", "nvarchar(128)", "nvarchar(128)", "nvarchar(128)", "nvarchar(128)", "int", "bigint", "datetime", "datetime", "int", "nvarchar(128)", "bigint" };
		static readonly Dictionary<int, Trace> traces = new Dictionary<int, Trace>();
		static int lastId = 1;
		static long sequence;

		public int Id, Status;
		public string File;
		readonly HashSet<int> events = new HashSet<int>();
		readonly List<Tuple<int, int, int, object>> filters = new List<Tuple<int, int, int, object>>();

		/// <summary>Процессорное время текущего потока, мс (Linux: /proc/thread-self/stat, поля utime и stime в сотых секунды).</summary>
		public static long ThreadCpu()
		{
			try {
				string stat = System.IO.File.ReadAllText("/proc/thread-self/stat");
				var f = stat.Substring(stat.LastIndexOf(')') + 2).Split(' ');
				return (long.Parse(f[11]) + long.Parse(f[12])) * 10;
			}
			catch (Exception) {
				return 0;
			}
		}

		/// <summary>Завершён пакет (rpc = false) или вызов процедуры: событие пишется в файлы запущенных трассировок.</summary>
		public static void Completed(Session s, bool rpc, string text, string obj, DateTime start, long cpu)
		{
			lock (traces) {
				if (!traces.Values.Any(x => x.Status == 1)) return;
				var end = DateTime.Now;
				var v = new object[] { rpc ? 10L : 12L, text, s.Database, s.HostName, s.AppName, s.Login, (long)s.Spid, (long)((end - start).TotalMilliseconds * 1000),
					start, end, cpu, obj, 0L };
				foreach (var x in traces.Values.Where(x => x.Status == 1 && x.events.Contains(rpc ? 10 : 12) && x.Passes(v))) {
					v[12] = ++sequence;
					System.IO.File.AppendAllText(x.File, string.Join("\t", v.Select(Text)) + "\n", Encoding.UTF8);
				}
			}
		}

		static string Text(object v)
		{
			if (v == null) return "\\N";
			if (v is DateTime) return ((DateTime)v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
			return Convert.ToString(v, CultureInfo.InvariantCulture).Replace("\\", "\\\\").Replace("\t", "\\t").Replace("\n", "\\n").Replace("\r", "\\r");
		}

		// фильтры одной колонки соединяются своим логическим оператором (0 AND, 1 OR), разных колонок — AND
		bool Passes(object[] v)
		{
			foreach (var column in filters.GroupBy(f => f.Item1)) {
				bool? ok = null;
				foreach (var f in column) {
					int i = Array.IndexOf(Ids, f.Item1);
					bool r = i >= 0 && Compare(v[i], f.Item3, f.Item4);
					ok = ok == null ? r : f.Item2 == 1 ? ok.Value || r : ok.Value && r;
				}
				if (ok == false) return false;
			}
			return true;
		}

		static bool Compare(object x, int op, object value)
		{
			if (op == 6 || op == 7) {
				bool like = x != null && Regex.IsMatch(Convert.ToString(x), "^" + Regex.Escape(Values.ToText(value)).Replace("%", ".*").Replace("_", ".") + "$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
				return op == 6 ? like : !like;
			}
			if (x == null) return false;
			int c = x is string ? string.Compare((string)x, Values.ToText(value), StringComparison.OrdinalIgnoreCase) : Convert.ToDouble(x).CompareTo(Convert.ToDouble(value));
			switch (op) {
				case 0: return c == 0;
				case 1: return c != 0;
				case 2: return c > 0;
				case 3: return c < 0;
				case 4: return c >= 0;
				default: return c <= 0;
			}
		}

		/// <summary>Процедуры sp_trace_*: код возврата как у SQL Server (0 — успех, 9 — нет такой трассировки); null — не они.</summary>
		public static int? Proc(string proc, List<ProcArg> args, Func<int, string, object> arg, Func<object, string> path)
		{
			lock (traces) {
				if (proc == "sp_trace_create") {
					string file = path(arg(2, "@tracefile")) + ".trc";
					if (System.IO.File.Exists(file)) return 12;
					Directory.CreateDirectory(Path.GetDirectoryName(file));
					System.IO.File.WriteAllText(file, "");
					var t = new Trace { Id = ++lastId, File = file };
					traces[t.Id] = t;
					var output = args.FirstOrDefault(a => a.Output);
					if (output != null) output.Value = (long)t.Id;
					return 0;
				}
				if (!proc.StartsWith("sp_trace_set")) return null;
				Trace x;
				if (!traces.TryGetValue(Convert.ToInt32(arg(0, "@traceid")), out x)) return 9;
				switch (proc) {
					case "sp_trace_setevent":
						// Unlike SQL Server, @on = 0 turns nothing off, and @columnid is ignored,
						// so every written event still carries all thirteen columns.
						if (Convert.ToBoolean(arg(3, "@on"))) x.events.Add(Convert.ToInt32(arg(1, "@eventid")));
						return 0;
					case "sp_trace_setfilter":
						x.filters.Add(Tuple.Create(Convert.ToInt32(arg(1, "@columnid")), Convert.ToInt32(arg(2, "@logical_operator")), Convert.ToInt32(arg(3, "@comparison_operator")), arg(4, "@value")));
						return 0;
					case "sp_trace_setstatus":
						x.Status = Convert.ToInt32(arg(1, "@status"));
						if (x.Status == 2) traces.Remove(x.Id);
						return 0;
					default:
						return null;
				}
			}
		}

		/// <summary>fn_trace_gettable: события файла трассировки.</summary>
		public static ResultSet Table(string file)
		{
			if (!System.IO.File.Exists(file)) throw new SqlError(567, 16, string.Format("File '{0}' either does not exist or is not a recognizable trace file.", file));
			var rs = new ResultSet();
			for (int i = 0; i < Names.Length; i++) rs.Columns.Add(new Column(Names[i], SqlType.Parse(Types[i])));
			string[] lines;
			lock (traces) lines = System.IO.File.ReadAllLines(file, Encoding.UTF8);
			foreach (var line in lines.Where(l => l.Length > 0)) {
				var f = line.Split('\t');
				var row = new object[Names.Length];
				for (int i = 0; i < Names.Length; i++) {
					if (f[i] == "\\N") continue;
					string t = Regex.Replace(f[i], @"\\(.)", m => m.Groups[1].Value == "t" ? "\t" : m.Groups[1].Value == "n" ? "\n" : m.Groups[1].Value == "r" ? "\r" : m.Groups[1].Value);
					row[i] = Types[i] == "datetime" ? (object)DateTime.Parse(t, CultureInfo.InvariantCulture) : Types[i].EndsWith("int") ? (object)long.Parse(t, CultureInfo.InvariantCulture) : t;
				}
				rs.Rows.Add(row);
			}
			return rs;
		}
	}
}
