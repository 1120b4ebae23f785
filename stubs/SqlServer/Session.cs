// Замена MS SQL Server (stubs/SqlServer): сеанс клиента — вход (имя входа SQL или NTLM),
// приём SQL batch, RPC, запросов транзакций и отмены, отправка результатов.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Mono.Data.Sqlite;

namespace GaldaTix.Stubs.SqlServer
{
	sealed partial class Session : IDisposable
	{
		readonly TcpClient client;
		TdsPipe pipe;
		TdsWriter w = new TdsWriter();

		public short Spid;
		public string Login, HostName = "", AppName = "", NtDomain = "", NtUser = "", ClientAddress = "";
		public DateTime LoginTime = DateTime.Now, LastBatch = DateTime.Now;
		public volatile string Status = "sleeping", Command = "AWAITING COMMAND";
		public string Database;
		public int HostPid;
		string loginDatabase;
		SqliteConnection conn;
		int tranCount;
		long tranId;
		bool internalOnly;
		string traceText, traceObject;

		/// <summary>Сеанс без сети: для затравки и служебных сценариев.</summary>
		public Session(string login, string database)
		{
			internalOnly = true;
			Login = login;
			Spid = Server.Register(this);
			Use(database, false);
		}

		public Session(TcpClient client)
		{
			this.client = client;
			var ep = client.Client.RemoteEndPoint as IPEndPoint;
			if (ep != null) ClientAddress = ep.Address.ToString();
		}

		public int TranCount { get { return tranCount; } }
		public SqliteConnection Connection { get { return conn; } }

		public void Dispose()
		{
			if (conn != null) {
				try { conn.Close(); } catch { }
				conn = null;
			}
			Server.Unregister(this);
			ended.Set();
		}

		readonly System.Threading.ManualResetEventSlim ended = new System.Threading.ManualResetEventSlim(), killed = new System.Threading.ManualResetEventSlim();

		/// <summary>Закрывает соединение сеанса (KILL) и ждёт, пока сеанс откатит работу и завершится.</summary>
		public void Kill()
		{
			killed.Set();
			try { client.Close(); } catch { }
			ended.Wait(TimeSpan.FromSeconds(10));
		}

		public void Run()
		{
			try {
				pipe = new TdsPipe(client.GetStream());
				if (!LoginSequence()) return;
				while (true) {
					byte type;
					bool reset;
					var msg = pipe.Read(out type, out reset);
					if (msg == null) break;
					if (reset) ResetConnection();
					LastBatch = DateTime.Now;
					Status = "runnable";
					long cpu = Trace.ThreadCpu();
					try {
						switch (type) {
							case PacketType.SqlBatch: Batch(msg); break;
							case PacketType.Rpc: Rpc(msg); break;
							case PacketType.TransMgr: TransMgr(msg); break;
							case PacketType.Attention: w.Done(TokenType.Done, 0x20, 0, 0); break;
							default: throw new SqlError(4002, 16, "The incoming tabular data stream (TDS) protocol stream is incorrect.");
						}
					}
					catch (SqlError e) {
						Message(e);
						w.Done(TokenType.Done, 0x02, 0, 0);
					}
					catch (Exception e) when (!(e is IOException || e is SocketException)) {
						Console.Error.WriteLine("Сеанс {0}: {1}", Spid, e);
						Message(new SqlError(50000, 16, e.Message));
						w.Done(TokenType.Done, 0x02, 0, 0);
					}
					if (type == PacketType.SqlBatch || type == PacketType.Rpc) Trace.Completed(this, type == PacketType.Rpc, traceText, traceObject, LastBatch, Trace.ThreadCpu() - cpu);
					Status = "sleeping";
					Command = "AWAITING COMMAND";
					Send();
				}
			}
			catch (Exception e) when (e is IOException || e is SocketException || e is ObjectDisposedException) {
			}
			catch (Exception e) {
				Console.Error.WriteLine("Сеанс {0}: {1}", Spid, e);
			}
			finally {
				if (tranCount > 0) {
					try { Sqlite("ROLLBACK"); } catch { }
				}
				Dispose();
				try { client.Close(); } catch { }
			}
		}

		void Send()
		{
			pipe.Write(PacketType.Reply, w.ToArray());
			w.Clear();
		}

		#region Вход

		bool LoginSequence()
		{
			byte type;
			bool reset;
			var msg = pipe.Read(out type, out reset);
			if (msg == null) return false;
			if (type == PacketType.PreLogin) {
				var pre = new TdsWriter();
				// VERSION, ENCRYPTION (не поддерживается), INSTOPT, THREADID, MARS; затем данные
				int off = 5 * 5 + 1;
				int[] lens = { 6, 1, 1, 4, 1 };
				for (int i = 0; i < 5; i++) {
					pre.Byte(i);
					pre.Byte(off >> 8); pre.Byte(off);
					pre.Byte(0); pre.Byte(lens[i]);
					off += lens[i];
				}
				pre.Byte(0xFF);
				pre.Bytes(new byte[] { 11, 0, 0x08, 0x34, 0, 0 });
				pre.Byte(2);
				pre.Byte(0);
				pre.Int(0);
				pre.Byte(0);
				pipe.Write(PacketType.Reply, pre.ToArray());
				msg = pipe.Read(out type, out reset);
				if (msg == null) return false;
			}
			if (type != PacketType.Login7) return false;

			var r = new TdsReader(msg);
			r.Pos = 8;
			int packetSize = r.Int();
			r.Pos = 20;
			HostPid = r.Int();
			r.Pos = 25;
			byte flags2 = r.Byte();
			byte typeFlags = r.Byte();
			byte flags3 = r.Byte();
			Func<int, string> str = at => {
				int o = BitConverter.ToUInt16(msg, at), l = BitConverter.ToUInt16(msg, at + 2);
				return Encoding.Unicode.GetString(msg, o, l * 2);
			};
			HostName = str(36);
			string user = str(40);
			int po = BitConverter.ToUInt16(msg, 44), pl = BitConverter.ToUInt16(msg, 46);
			var pwd = new byte[pl * 2];
			for (int i = 0; i < pwd.Length; i++) {
				byte b = (byte)(msg[po + i] ^ 0xA5);
				pwd[i] = (byte)((b << 4) | (b >> 4));
			}
			string password = Encoding.Unicode.GetString(pwd);
			AppName = str(48);
			string database = str(68);
			int sspiOff = BitConverter.ToUInt16(msg, 78), sspiLen = BitConverter.ToUInt16(msg, 80);
			if (sspiLen == 0xFFFF && msg.Length >= 94) sspiLen = BitConverter.ToInt32(msg, 90);
			bool integrated = (flags2 & 0x80) != 0;

			if (packetSize >= 512 && packetSize <= 32767) pipe.PacketSize = packetSize;
			Spid = Server.Register(this);
			pipe.Spid = (ushort)Spid;

			LoginInfo login;
			if (integrated) {
				var sspi = new byte[sspiLen];
				Buffer.BlockCopy(msg, sspiOff, sspi, 0, sspiLen);
				var ntlm = new NtlmServer(Server.Name);
				var reply = new TdsWriter();
				reply.Sspi(ntlm.Challenge(sspi));
				pipe.Write(PacketType.Reply, reply.ToArray());
				var auth = pipe.Read(out type, out reset);
				if (auth == null || type != PacketType.Sspi) return false;
				string error;
				string account = ntlm.Authenticate(auth, Server.PasswordOf, out error);
				if (account == null) {
					return LoginFailed(18452, "Login failed. The login is from an untrusted domain and cannot be used with Windows authentication.", error);
				}
				NtDomain = account.Substring(0, account.IndexOf('\\'));
				NtUser = account.Substring(account.IndexOf('\\') + 1);
				login = Server.Catalog.FindLogin(account);
				if (login == null || !login.IsWindows) {
					return LoginFailed(18456, string.Format("Login failed for user '{0}'.", account), "нет имени входа");
				}
			}
			else {
				login = Server.Catalog.FindLogin(user);
				if (login == null || !Server.Catalog.CheckPassword(login, password)) {
					return LoginFailed(18456, string.Format("Login failed for user '{0}'.", user), "неверное имя или пароль");
				}
			}
			if (login.Disabled) {
				return LoginFailed(18470, string.Format("Login failed for user '{0}'. Reason: The account is disabled.", login.Name), "отключено");
			}
			Login = login.Name;
			if (string.IsNullOrEmpty(database)) database = login.DefaultDb;
			try {
				Use(database, true);
			}
			catch (SqlError e) {
				w.Message(true, 4060, 1, 11, string.Format("Cannot open database \"{0}\" requested by the login. The login failed.", database), Server.Name, "", 1);
				return LoginFailed(18456, string.Format("Login failed for user '{0}'.", Login), e.Message);
			}
			loginDatabase = Database;
			w.EnvChange(1, Database, "master");
			w.Message(false, 5701, 2, 0, string.Format("Changed database context to '{0}'.", Database), Server.Name, "", 1);
			w.EnvChangeBytes(7, Collation.Default, new byte[0]);
			w.EnvChange(2, "us_english", "");
			w.Message(false, 5703, 1, 0, "Changed language setting to us_english.", Server.Name, "", 1);
			w.LoginAck("Microsoft SQL Server", 11, 0, 2100);
			w.EnvChange(4, pipe.PacketSize.ToString(), "4096");
			// When the client requests feature extensions, an empty FEATUREEXTACK (only the 0xFF
			// terminator) is returned. No extension is acknowledged, whereas SQL Server
			// acknowledges the features it supports.
			if ((flags3 & 0x10) != 0) w.Byte(TokenType.FeatureExtAck);
			if ((flags3 & 0x10) != 0) w.Byte(0xFF);
			w.Done(TokenType.Done, 0, 0, 0);
			Send();
			return true;
		}

		bool LoginFailed(int number, string text, string reason)
		{
			Console.Error.WriteLine("Вход отклонён ({0}): {1}", reason, text);
			w.Message(true, number, 1, 14, text, Server.Name, "", 1);
			w.Done(TokenType.Done, 0x02, 0, 0);
			Send();
			return false;
		}

		void ResetConnection()
		{
			// The reset request handled here touches only the transaction, NOCOUNT, the current
			// database and temp tables. SQL Server's connection reset also restores the session's
			// other SET options.
			if (tranCount > 0) {
				try { Sqlite("ROLLBACK"); } catch { }
				tranCount = 0;
			}
			noCount = false;
			if (!string.Equals(Database, loginDatabase, StringComparison.OrdinalIgnoreCase)) Use(loginDatabase, true);
			else if (conn != null) {
				foreach (var t in TempTables()) Sqlite("DROP TABLE temp." + Quote(t));
			}
			w.EnvChangeBytes(18, new byte[0], new byte[0]);
		}

		#endregion

		#region Запросы

		void Batch(byte[] msg)
		{
			var r = new TdsReader(msg);
			r.SkipAllHeaders();
			string sql = Encoding.Unicode.GetString(msg, r.Pos, msg.Length - r.Pos);
			traceText = sql;
			traceObject = null;
			RunBatch(sql, new Scope(), false);
			w.Done(TokenType.Done, 0, 0, 0);
		}

		void Rpc(byte[] msg)
		{
			var r = new TdsReader(msg);
			r.SkipAllHeaders();
			while (!r.Eof) {
				int nameLen = r.UShort();
				string proc;
				if (nameLen == 0xFFFF) {
					int id = r.UShort();
					// Of the well-known procedure numbers, only 10 is mapped to a name. Others,
					// such as the prepare and cursor procedures, reach CallRpc as "#" followed by
					// the number.
					proc = id == 10 ? "sp_executesql" : "#" + id;
				}
				else {
					proc = r.Ucs2(nameLen);
				}
				// The option flags (such as WITH RECOMPILE and no-metadata) are read past and
				// ignored.
				r.UShort();
				traceText = "exec " + proc;
				traceObject = proc;
				var args = new List<RpcArg>();
				while (!r.Eof && r.Data[r.Pos] != 0x80 && r.Data[r.Pos] != 0xFF) {
					var a = new RpcArg { Name = r.BVarchar() };
					byte status = r.Byte();
					a.Output = (status & 1) != 0;
					// значение null у клиента уходит как «по умолчанию»: параметр не передан
					a.Default = (status & 2) != 0;
					SqlType type;
					a.Value = TdsParams.ReadTyped(r, out type);
					a.Type = type;
					args.Add(a);
				}
				if (proc == "sp_executesql" && args.Count > 0) {
					traceText = Convert.ToString(args[0].Value);
					traceObject = null;
				}
				CallRpc(proc, args);
				if (!r.Eof) r.Pos++;
			}
		}

		void TransMgr(byte[] msg)
		{
			var r = new TdsReader(msg);
			r.SkipAllHeaders();
			int req = r.UShort();
			switch (req) {
				// The isolation level and transaction name carried by this begin request are not
				// read. The transaction always starts as a plain SQLite BEGIN, whereas SQL Server
				// applies the requested level.
				case 5: BeginTran(); break;
				case 7:
					CommitTran();
					if (r.Pos + 1 < msg.Length) {
						r.BVarchar();
						if (!r.Eof && (r.Byte() & 1) != 0) BeginTran();
					}
					break;
				case 8:
					RollbackTran();
					if (r.Pos + 1 < msg.Length) {
						r.BVarchar();
						if (!r.Eof && (r.Byte() & 1) != 0) BeginTran();
					}
					break;
				case 0:
					// The request for the MSDTC address always fails with 8501. Distributed
					// transactions can never be enlisted, whereas SQL Server returns the address
					// when MSDTC is running.
					throw new SqlError(8501, 16, "MSDTC on server is unavailable.");
				default:
					throw new SqlError(4002, 16, "The incoming tabular data stream (TDS) protocol stream is incorrect.");
			}
			w.Done(TokenType.Done, 0, 0, 0);
		}

		byte[] TranDescriptor { get { return BitConverter.GetBytes(tranId); } }

		public void BeginTran()
		{
			if (tranCount == 0) {
				Sqlite("BEGIN");
				tranId = (long)Spid << 32 | (uint)Environment.TickCount;
				if (!internalOnly) w.EnvChangeBytes(8, TranDescriptor, new byte[0]);
			}
			tranCount++;
		}

		public void CommitTran()
		{
			if (tranCount == 0) throw new SqlError(3902, 16, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
			if (--tranCount == 0) {
				Sqlite("COMMIT");
				if (!internalOnly) w.EnvChangeBytes(9, new byte[0], TranDescriptor);
			}
		}

		public void RollbackTran()
		{
			if (tranCount == 0) throw new SqlError(3903, 16, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
			tranCount = 0;
			Sqlite("ROLLBACK");
			if (!internalOnly) w.EnvChangeBytes(10, new byte[0], TranDescriptor);
		}

		#endregion

		#region Вывод

		public void Message(SqlError e, string proc = null, int line = 1)
		{
			w.Message(e.Severity > 10, e.Number, e.State, e.Severity, e.Message, Server.Name, proc ?? "", line);
			if (internalOnly && e.Severity > 10) throw e;
		}

		public void Info(string text, int number = 0)
		{
			w.Message(false, number, 1, 0, text, Server.Name, "", 1);
		}

		public void SendResult(ResultSet rs, bool inProc)
		{
			if (capture != null) {
				capture.Add(rs);
				return;
			}
			if (internalOnly) return;
			w.ColMetadata(rs.Columns);
			if (!fmtOnly) {
				foreach (var row in rs.Rows) w.Row(rs.Columns, row);
			}
			w.Done(inProc ? TokenType.DoneInProc : TokenType.Done, 0x01 | 0x10, 0xC1, fmtOnly ? 0 : rs.Rows.Count);
		}

		public void SendCount(long count, int curCmd, bool inProc)
		{
			if (internalOnly) return;
			w.Done(inProc ? TokenType.DoneInProc : TokenType.Done, 0x01 | (noCount ? 0 : 0x10), curCmd, noCount ? 0 : count);
		}

		#endregion
	}

	sealed class RpcArg
	{
		public string Name;
		public bool Output;
		public bool Default;
		public SqlType Type;
		public object Value;
	}

	/// <summary>Набор строк результата с типами колонок.</summary>
	sealed class ResultSet
	{
		public List<Column> Columns = new List<Column>();
		public List<object[]> Rows = new List<object[]>();

		public int Index(string name)
		{
			return Columns.FindIndex(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));
		}
	}
}
