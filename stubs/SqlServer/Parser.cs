// Замена MS SQL Server (stubs/SqlServer): деление пакета T-SQL на операторы и блоки
// (BEGIN..END, IF..ELSE, WHILE, BEGIN TRY..CATCH); простые операторы остаются списками лексем.
using System;
using System.Collections.Generic;

namespace GaldaTix.Stubs.SqlServer
{
	abstract class Stmt
	{
		public int Line;
	}

	sealed class BlockStmt : Stmt
	{
		public readonly List<Stmt> Body = new List<Stmt>();
	}

	sealed class IfStmt : Stmt
	{
		public List<Token> Cond;
		public Stmt Then, Else;
	}

	sealed class WhileStmt : Stmt
	{
		public List<Token> Cond;
		public Stmt Body;
	}

	sealed class TryStmt : Stmt
	{
		public BlockStmt Try, Catch;
	}

	sealed class SimpleStmt : Stmt
	{
		public string Kind;
		public List<Token> Tokens;

		public override string ToString()
		{
			return string.Join(" ", Tokens);
		}
	}

	sealed class Parser
	{
		static readonly HashSet<string> Starters = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
			"SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "ELSE", "WHILE", "BEGIN", "END", "EXEC", "EXECUTE",
			"RETURN", "PRINT", "RAISERROR", "THROW", "CREATE", "ALTER", "DROP", "USE", "BACKUP", "RESTORE", "KILL", "TRUNCATE",
			"GRANT", "REVOKE", "DENY", "COMMIT", "ROLLBACK", "SAVE", "BREAK", "CONTINUE", "WITH", "DBCC", "CHECKPOINT", "WAITFOR",
			"MERGE", "GOTO"
		};

		readonly List<Token> t;
		int p;

		Parser(List<Token> tokens)
		{
			t = tokens;
		}

		public static BlockStmt Parse(List<Token> tokens)
		{
			var parser = new Parser(tokens);
			var block = new BlockStmt();
			while (parser.p < tokens.Count) {
				if (tokens[parser.p].IsOp(";")) { parser.p++; continue; }
				block.Body.Add(parser.Statement());
			}
			return block;
		}

		public static BlockStmt Parse(string sql)
		{
			return Parse(Lexer.Tokenize(sql));
		}

		Token Peek(int k = 0)
		{
			return p + k < t.Count ? t[p + k] : null;
		}

		bool PeekIs(string word, int k = 0)
		{
			var x = Peek(k);
			return x != null && x.Is(word);
		}

		SqlError Error(string near)
		{
			// Every syntax error this parser raises is number 102, state 15, including errors near
			// a keyword. SQL Server reports those as number 156, "Incorrect syntax near the
			// keyword".
			return new SqlError(102, 15, string.Format("Incorrect syntax near '{0}'.", near));
		}

		Stmt Statement()
		{
			var first = Peek();
			int line = first.Line;
			if (first.Is("BEGIN")) {
				if (PeekIs("TRY", 1)) {
					p += 2;
					var tryBlock = BlockUntil("TRY");
					if (!(PeekIs("BEGIN") && PeekIs("CATCH", 1))) throw Error("END TRY");
					p += 2;
					var catchBlock = BlockUntil("CATCH");
					return new TryStmt { Try = tryBlock, Catch = catchBlock, Line = line };
				}
				if (!(PeekIs("TRAN", 1) || PeekIs("TRANSACTION", 1) || PeekIs("DISTRIBUTED", 1))) {
					p++;
					var b = BlockUntil(null);
					b.Line = line;
					return b;
				}
			}
			if (first.Is("IF")) {
				p++;
				var cond = Condition();
				var s = new IfStmt { Cond = cond, Line = line };
				s.Then = Statement();
				SkipSemicolons();
				if (PeekIs("ELSE")) {
					p++;
					s.Else = Statement();
				}
				return s;
			}
			if (first.Is("WHILE")) {
				p++;
				var cond = Condition();
				return new WhileStmt { Cond = cond, Body = Statement(), Line = line };
			}
			return Simple();
		}

		void SkipSemicolons()
		{
			while (Peek() != null && Peek().IsOp(";")) p++;
		}

		BlockStmt BlockUntil(string endWord)
		{
			var b = new BlockStmt();
			while (true) {
				SkipSemicolons();
				var x = Peek();
				if (x == null) throw Error("END");
				if (x.Is("END") && (endWord == null || PeekIs(endWord, 1))) {
					p += endWord == null ? 1 : 2;
					return b;
				}
				b.Body.Add(Statement());
			}
		}

		List<Token> Condition()
		{
			var cond = new List<Token>();
			int depth = 0, caseDepth = 0;
			while (p < t.Count) {
				var x = t[p];
				// The condition ends at the first statement keyword (or SET) outside parentheses
				// and CASE..END, not where SQL Server's expression grammar would end it. A word
				// such as SELECT therefore stays in the condition only inside parentheses.
				if (depth == 0 && caseDepth == 0 && cond.Count > 0 && x.Kind == Tk.Word && Starters.Contains(x.Value) && !x.Is("SET")) break;
				if (depth == 0 && caseDepth == 0 && cond.Count > 0 && x.Is("SET")) break;
				if (x.IsOp("(")) depth++;
				else if (x.IsOp(")")) depth--;
				else if (x.Is("CASE")) caseDepth++;
				else if (x.Is("END") && caseDepth > 0) caseDepth--;
				cond.Add(x);
				p++;
			}
			if (cond.Count == 0) throw Error("IF");
			return cond;
		}

		Stmt Simple()
		{
			int start = p;
			var first = t[p];
			string kind = first.Kind == Tk.Word ? first.Upper : "";
			if (kind == "EXECUTE") kind = "EXEC";
			if (first.Kind != Tk.Word || !Starters.Contains(first.Value)) {
				// Имя процедуры в начале пакета — вызов без EXEC
				if (start == 0 && first.IsName) kind = "EXEC*";
				else throw Error(first.Text);
			}
			if (kind == "BEGIN" || kind == "COMMIT" || kind == "ROLLBACK" || kind == "SAVE") {
				p++;
				if (PeekIs("DISTRIBUTED")) p++;
				if (PeekIs("TRAN") || PeekIs("TRANSACTION") || PeekIs("WORK")) p++;
				if (Peek() != null && (Peek().IsName || Peek().Kind == Tk.Var) && !(Peek().Kind == Tk.Word && Starters.Contains(Peek().Value))) p++;
				if (PeekIs("WITH") && Peek(1) != null && Peek(1).IsOp("(")) { p += 2; while (p < t.Count && !t[p - 1].IsOp(")")) p++; }
				return Make(kind, start);
			}
			bool toEnd = kind == "CREATE" || kind == "ALTER";
			if (toEnd) {
				// CREATE/ALTER PROCEDURE, FUNCTION, TRIGGER, VIEW занимают весь остаток пакета
				var w = Peek(1);
				if (w != null && (w.Is("OR") || w.Is("PROC") || w.Is("PROCEDURE") || w.Is("FUNCTION") || w.Is("TRIGGER") || w.Is("VIEW"))) {
					p = t.Count;
					return Make(kind, start);
				}
			}
			p++;
			int depth = 0, caseDepth = 0;
			bool sourceSeen = false, setSeen = false, toSeen = false;
			while (p < t.Count) {
				var x = t[p];
				if (depth == 0 && caseDepth == 0) {
					if (x.IsOp(";")) break;
					// Without a semicolon, the end of a statement is also guessed from keywords. A
					// starter word that Continues does not accept for this kind of statement opens
					// a new statement.
					if (x.Kind == Tk.Word && Starters.Contains(x.Value) && !Continues(kind, x, ref sourceSeen, ref setSeen, ref toSeen)) break;
					if (x.Is("TO") || x.Is("FROM")) toSeen = true;
					if (x.Is("VALUES")) sourceSeen = true;   // INSERT ... VALUES (...): SELECT после него — новый оператор
				}
				if (x.IsOp("(")) depth++;
				else if (x.IsOp(")")) depth--;
				else if (x.Is("CASE")) caseDepth++;
				else if (x.Is("END") && caseDepth > 0) caseDepth--;
				p++;
			}
			return Make(kind, start);
		}

		bool Continues(string kind, Token x, ref bool sourceSeen, ref bool setSeen, ref bool toSeen)
		{
			var prev = t[p - 1];
			var next = Peek(1);
			if (x.Is("WITH") && next != null && next.IsOp("(")) return true;
			if (x.Is("SELECT") && (prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT"))) return true;
			switch (kind) {
				case "INSERT":
					if (!sourceSeen && (x.Is("SELECT") || x.Is("EXEC") || x.Is("EXECUTE") || x.Is("WITH"))) { sourceSeen = true; return true; }
					return false;
				case "UPDATE":
					if (!setSeen && x.Is("SET")) { setSeen = true; return true; }
					return false;
				case "WITH":
					if (!sourceSeen && (x.Is("SELECT") || x.Is("INSERT") || x.Is("UPDATE") || x.Is("DELETE"))) { sourceSeen = true; return true; }
					if (x.Is("SET") && sourceSeen && !setSeen) { setSeen = true; return true; }
					return false;
				case "ALTER":
					return x.Is("WITH") || x.Is("SET") || x.Is("DROP") || x.Is("ALTER") || (x.Is("ROLLBACK") && prev.Is("WITH"));
				case "CREATE":
				case "BACKUP":
				case "RESTORE":
				case "DBCC":
					return x.Is("WITH");
				case "GRANT":
				case "REVOKE":
				case "DENY":
					return !toSeen;
				case "RAISERROR":
					return x.Is("WITH");
				case "DECLARE":
					return false;
				default:
					return false;
			}
		}

		SimpleStmt Make(string kind, int start)
		{
			var tokens = t.GetRange(start, p - start);
			if (kind == "EXEC*") {
				kind = "EXEC";
				tokens.Insert(0, Token.Make(Tk.Word, "EXEC"));
			}
			return new SimpleStmt { Kind = kind, Tokens = tokens, Line = tokens[0].Line };
		}
	}
}
