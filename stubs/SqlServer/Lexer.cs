// Замена MS SQL Server (stubs/SqlServer): разбор текста T-SQL на лексемы.
using System;
using System.Collections.Generic;
using System.Text;

namespace GaldaTix.Stubs.SqlServer
{
	enum Tk { Word, Quoted, String, Number, Binary, Var, SysVar, Op }

	sealed class Token
	{
		public Tk Kind;
		public string Text;   // как в исходном тексте
		public string Value;  // имя без скобок, строка без кавычек, имя переменной с @
		public int Line;
		public bool Unicode;  // N'...'

		public bool Is(string word)
		{
			return Kind == Tk.Word && string.Equals(Value, word, StringComparison.OrdinalIgnoreCase);
		}

		public bool IsOp(string op)
		{
			return Kind == Tk.Op && Value == op;
		}

		/// <summary>Имя объекта: слово или имя в скобках/кавычках.</summary>
		public bool IsName { get { return Kind == Tk.Word || Kind == Tk.Quoted; } }

		public string Upper { get { return Value.ToUpperInvariant(); } }

		public override string ToString()
		{
			return Text;
		}

		public static Token Make(Tk kind, string value, string text = null)
		{
			return new Token { Kind = kind, Value = value, Text = text ?? value };
		}
	}

	static class Lexer
	{
		public static List<Token> Tokenize(string sql)
		{
			var list = new List<Token>();
			int i = 0, line = 1, n = sql.Length;
			while (i < n) {
				char c = sql[i];
				if (c == '\n') { line++; i++; continue; }
				if (char.IsWhiteSpace(c)) { i++; continue; }
				if (c == '-' && i + 1 < n && sql[i + 1] == '-') {
					while (i < n && sql[i] != '\n') i++;
					continue;
				}
				if (c == '/' && i + 1 < n && sql[i + 1] == '*') {
					int depth = 0;
					while (i < n) {
						if (sql[i] == '/' && i + 1 < n && sql[i + 1] == '*') { depth++; i += 2; continue; }
						if (sql[i] == '*' && i + 1 < n && sql[i + 1] == '/') { depth--; i += 2; if (depth == 0) break; continue; }
						if (sql[i] == '\n') line++;
						i++;
					}
					continue;
				}
				int start = i;
				var t = new Token { Line = line };
				if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < n && sql[i + 1] == '\'')) {
					t.Unicode = c != '\'';
					if (t.Unicode) i++;
					t.Kind = Tk.String;
					t.Value = ReadQuoted(sql, ref i, '\'', '\'', ref line);
				}
				else if (c == '[') {
					t.Kind = Tk.Quoted;
					t.Value = ReadQuoted(sql, ref i, '[', ']', ref line);
				}
				else if (c == '"') {
					t.Kind = Tk.Quoted;
					t.Value = ReadQuoted(sql, ref i, '"', '"', ref line);
				}
				else if (c == '0' && i + 1 < n && (sql[i + 1] == 'x' || sql[i + 1] == 'X')) {
					i += 2;
					while (i < n && Uri.IsHexDigit(sql[i])) i++;
					t.Kind = Tk.Binary;
					t.Value = sql.Substring(start + 2, i - start - 2);
				}
				else if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(sql[i + 1]))) {
					while (i < n && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
					if (i < n && (sql[i] == 'e' || sql[i] == 'E') && i + 1 < n && (char.IsDigit(sql[i + 1]) || sql[i + 1] == '-' || sql[i + 1] == '+')) {
						i += 2;
						while (i < n && char.IsDigit(sql[i])) i++;
					}
					t.Kind = Tk.Number;
					t.Value = sql.Substring(start, i - start);
				}
				else if (c == '@') {
					i++;
					bool sys = i < n && sql[i] == '@';
					if (sys) i++;
					while (i < n && IsIdentChar(sql[i])) i++;
					t.Kind = sys ? Tk.SysVar : Tk.Var;
					t.Value = sql.Substring(start, i - start);
				}
				else if (char.IsLetter(c) || c == '_' || c == '#') {
					while (i < n && IsIdentChar(sql[i])) i++;
					t.Kind = Tk.Word;
					t.Value = sql.Substring(start, i - start);
				}
				else {
					t.Kind = Tk.Op;
					string two = i + 1 < n ? sql.Substring(i, 2) : null;
					if (two == "<=" || two == ">=" || two == "<>" || two == "!=" || two == "!<" || two == "!>" ||
						two == "+=" || two == "-=" || two == "*=" || two == "/=" || two == "%=" || two == "||") {
						t.Value = two;
						i += 2;
					}
					else {
						t.Value = c.ToString();
						i++;
					}
				}
				t.Text = sql.Substring(start, i - start);
				list.Add(t);
			}
			return list;
		}

		static bool IsIdentChar(char c)
		{
			return char.IsLetterOrDigit(c) || c == '_' || c == '@' || c == '$' || c == '#';
		}

		static string ReadQuoted(string sql, ref int i, char open, char close, ref int line)
		{
			var sb = new StringBuilder();
			i++;
			while (i < sql.Length) {
				char c = sql[i];
				if (c == close) {
					if (i + 1 < sql.Length && sql[i + 1] == close) {
						sb.Append(close);
						i += 2;
						continue;
					}
					i++;
					return sb.ToString();
				}
				if (c == '\n') line++;
				sb.Append(c);
				i++;
			}
			throw new SqlError(105, 15, "Unclosed quotation mark after the character string '" + sb + "'.");
		}

		/// <summary>Делит текст на пакеты по строкам GO (как это делают клиентские утилиты).</summary>
		public static List<string> SplitGo(string script)
		{
			var batches = new List<string>();
			var sb = new StringBuilder();
			foreach (var raw in script.Replace("\r\n", "\n").Split('\n')) {
				// A line holding GO followed by a repeat count, such as GO 2, is not treated as a
				// separator and stays in the batch text, whereas sqlcmd and Management Studio run
				// the preceding batch that many times.
				if (raw.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase)) {
					batches.Add(sb.ToString());
					sb.Clear();
				}
				else {
					sb.Append(raw).Append('\n');
				}
			}
			batches.Add(sb.ToString());
			return batches.FindAll(b => b.Trim().Length > 0);
		}
	}
}
