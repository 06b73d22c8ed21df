// Part of the SQL Server stand-in (see Program.cs): runs parsed T-SQL for one connection.
// Control flow, variables, procedures, dynamic SQL, transactions and the catalogue are run
// here; every data statement is translated to SQLite SQL and run by SQLite.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Microsoft.Data.Sqlite;
using SQLitePCL;

namespace SqlServerStandIn;

sealed class SqlErr : Exception
{
	public int Num, Level; public bool Sent;   // Level: 0 ends the statement, 1 the scope, 2 the batch
	public SqlErr(int num, string msg, int level = 0) : base(msg) { Num = num; Level = level; }
}
sealed class ReturnEx : Exception { public int V; }
sealed class LoopEx : Exception { public bool Break; }
sealed class Var { public TypeSpec T; public object V; }
sealed class Col { public string Name; public TypeSpec T; public bool Identity; }
sealed class Frame
{
	public Dictionary<string, Var> Vars = new(StringComparer.OrdinalIgnoreCase);
	public int Depth; public string Proc = ""; public object ScopeId; public List<string> Temps = new();
}
record Arg2(string Name, object V, bool Out, bool Def);

sealed class Session
{
	public const string Version = "13.0.5026.0";
	public readonly int Spid; readonly SqliteConnection C; readonly sqlite3 H;
	public string Db = "master", LoginDb = "master";
	public int TranCount, RowCount; public long TranId; public bool NoCount, FmtOnly;
	object identity; string identIns;
	public Tw Out = new();
	readonly Dictionary<string, string> attached = new(StringComparer.OrdinalIgnoreCase);
	string bulk;
	static long tranSeq;
	static readonly Dictionary<string, CreateProcS> procCache = new();
	[ThreadStatic] static string curDb, curVerb;
	static readonly TypeSpec Int = TypeSpec.Of("int"), Num38 = TypeSpec.Of("numeric", 0, 38, 0), NVar = TypeSpec.Of("nvarchar", 128);
	static readonly StringComparison IC = StringComparison.OrdinalIgnoreCase;

	public Session(int spid)
	{
		Spid = spid;
		C = Server.Open($"file:tdssession{spid}?mode=memory"); H = C.Handle;
		lock (Server.Sessions) Server.Sessions.Add(this);
	}
	public void Close() { lock (Server.Sessions) Server.Sessions.Remove(this); C.Dispose(); }

	// ---------- SQLite ----------
	public static string Qt(string n) => "\"" + n.Replace("\"", "\"\"") + "\"";
	static bool Eq(string a, string b) => string.Equals(a, b, IC);

	public static void Register(SqliteConnection c)
	{
		c.CreateCollation("TSQL", (a, b) => string.Compare(a.TrimEnd(' '), b.TrimEnd(' '), IC));
		c.CreateFunction<object, object, object>("tadd", (a, b) => Guard(() => Add(N(a), N(b))));
		c.CreateFunction<object, object, object>("tdiv", (a, b) => Guard(() => Div(N(a), N(b))));
		c.CreateFunction<object, string, object>("tconv", (a, t) => Guard(() => Conv(N(a), TypeSpec.Decl(t))));
		c.CreateFunction<object, object, object>("charindex", (a, b) => CharIndex(N(a), N(b), 1L));
		c.CreateFunction<object, object, object, object>("charindex", (a, b, s) => CharIndex(N(a), N(b), N(s)));
		c.CreateFunction<object, object, object, object>("treplace", (s, a, b) =>
			N(s) == null || N(a) == null || N(b) == null ? null : Str(a) == "" ? Str(s) : Str(s).Replace(Str(a), Str(b), IC));
		// DATALENGTH of an integer is 4 when the value fits in int and 8 otherwise, and of any
		// float it is 8. SQL Server goes by the declared type instead, so a bigint holding 5 gives
		// 8, a smallint gives 2 and a real gives 4.
		c.CreateFunction<object, long, object>("datalength", (a, u) => N(a) switch
		{
			null => null, byte[] b => (long)b.Length, string s => (long)s.Length * (u + 1), double => 8L,
			long l => l is >= int.MinValue and <= int.MaxValue ? 4L : 8L, _ => null
		});
	}
	static object N(object v) => v is DBNull ? null : v;
	static object Guard(Func<object> f)
	{
		try { return f(); } catch (SqlErr e) { throw new Exception($"TSQL|{e.Num}|{e.Level}|{e.Message}"); }
	}

	public static List<object[]> Run(sqlite3 h, string sql, Dictionary<string, object> ps, out string[] names, out string[] decls)
	{
		// A busy or locked database is retried every 5 ms for 60 seconds, and then the statement
		// fails, mapped to error 1222. SQL Server by default (LOCK_TIMEOUT -1) waits for a lock
		// with no time limit.
		long until = Environment.TickCount64 + 60000;
		while (true)
		{
			int rc = raw.sqlite3_prepare_v2(h, sql, out sqlite3_stmt st);
			string msg;
			try
			{
				if (rc == raw.SQLITE_OK)
				{
					if (ps != null) foreach (var kv in ps) { int i = raw.sqlite3_bind_parameter_index(st, kv.Key); if (i > 0) Bind(st, i, kv.Value); }
					int n = raw.sqlite3_column_count(st);
					names = new string[n]; decls = new string[n];
					for (int i = 0; i < n; i++) { names[i] = raw.sqlite3_column_name(st, i).utf8_to_string(); decls[i] = raw.sqlite3_column_decltype(st, i).utf8_to_string(); }
					var rows = new List<object[]>();
					while ((rc = raw.sqlite3_step(st)) == raw.SQLITE_ROW)
					{
						var r = new object[n];
						for (int i = 0; i < n; i++)
							r[i] = raw.sqlite3_column_type(st, i) switch
							{
								raw.SQLITE_INTEGER => raw.sqlite3_column_int64(st, i),
								raw.SQLITE_FLOAT => raw.sqlite3_column_double(st, i),
								raw.SQLITE_TEXT => raw.sqlite3_column_text(st, i).utf8_to_string(),
								raw.SQLITE_BLOB => raw.sqlite3_column_blob(st, i).ToArray(),
								_ => null
							};
						rows.Add(r);
					}
					if (rc == raw.SQLITE_DONE) return rows;
					if (rows.Count > 0) rc = raw.SQLITE_ERROR;
				}
				msg = raw.sqlite3_errmsg(h).utf8_to_string();
			}
			finally { st?.Dispose(); }
			if ((rc & 0xFF) is not (raw.SQLITE_BUSY or raw.SQLITE_LOCKED) || Environment.TickCount64 > until) throw Map(msg);
			Thread.Sleep(5);
		}
	}
	public static List<object[]> Run(sqlite3 h, string sql, Dictionary<string, object> ps = null) => Run(h, sql, ps, out _, out _);
	List<object[]> Q(string sql, Dictionary<string, object> ps = null) => Run(H, sql, ps);

	static void Bind(sqlite3_stmt st, int i, object v)
	{
		switch (Conv(v, null))
		{
			case null: raw.sqlite3_bind_null(st, i); break;
			case long l: raw.sqlite3_bind_int64(st, i, l); break;
			case double d: raw.sqlite3_bind_double(st, i, d); break;
			case decimal m: if (m == decimal.Truncate(m) && Math.Abs(m) < long.MaxValue) raw.sqlite3_bind_int64(st, i, (long)m); else raw.sqlite3_bind_double(st, i, (double)m); break;
			case byte[] b: raw.sqlite3_bind_blob(st, i, b); break;
			case var o: raw.sqlite3_bind_text(st, i, Str(o)); break;
		}
	}

	static SqlErr Map(string m)
	{
		if (m.StartsWith("TSQL|")) { var p = m.Split('|', 4); return new SqlErr(int.Parse(p[1]), p[3], int.Parse(p[2])); }
		Match x; m = m.Replace("\"", "");
		if ((x = Regex.Match(m, @"no such table: (?:\S+\.)?(\S+)")).Success) return new SqlErr(208, $"Invalid object name '{x.Groups[1].Value}'.", 1);
		if ((x = Regex.Match(m, @"no such column: (?:\S+\.)?(\S+)")).Success) return new SqlErr(207, $"Invalid column name '{x.Groups[1].Value}'.", 1);
		if ((x = Regex.Match(m, @"ambiguous column name: (?:\S+\.)?(\S+)")).Success) return new SqlErr(209, $"Ambiguous column name '{x.Groups[1].Value}'.", 1);
		if ((x = Regex.Match(m, @"NOT NULL constraint failed: (\S+)\.(\S+)")).Success)
			return new SqlErr(515, $"Cannot insert the value NULL into column '{x.Groups[2].Value}', table '{curDb}.dbo.{x.Groups[1].Value}'; column does not allow nulls. {curVerb} fails.");
		// Every UNIQUE failure is reported as a violation of a PRIMARY KEY constraint named PK_
		// plus the table name, also for UNIQUE columns and constraints. SQL Server names the
		// constraint that was hit, says UNIQUE KEY for a unique constraint and appends the
		// duplicate key value.
		if ((x = Regex.Match(m, @"UNIQUE constraint failed: (\S+?)\.")).Success)
			return new SqlErr(2627, $"Violation of PRIMARY KEY constraint 'PK_{x.Groups[1].Value}'. Cannot insert duplicate key in object 'dbo.{x.Groups[1].Value}'.");
		if (m.Contains("CHECK constraint failed: tdslen")) return new SqlErr(8152, "String or binary data would be truncated.");
		if (m.Contains("values for") || m.Contains("has") && m.Contains("columns but")) return new SqlErr(213, "Column name or number of supplied values does not match table definition.");
		if (m.Contains("locked")) return new SqlErr(1222, "Lock request time out period exceeded.");
		return new SqlErr(50000, "SQLite: " + m);
	}

	// ---------- values ----------
	public static string Str(object v) => v switch
	{
		null => null, DBNull => null, string s => s, byte[] b => Encoding.Latin1.GetString(b), double d => d.ToString("R", CultureInfo.InvariantCulture),
		bool b => b ? "1" : "0", DateTime t => t.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture), IFormattable f => f.ToString(null, CultureInfo.InvariantCulture), _ => v.ToString()
	};
	static SqlErr ConvErr(object v, TypeSpec t) => new(245, $"Conversion failed when converting the {(v is string s && s.Any(c => c > 255) ? "nvarchar" : "varchar")} value '{v}' to data type {t.Name}.", 2);

	/// <summary>Converts a value to what a column or variable of type t holds (long, double, string, byte[]).</summary>
	public static object Conv(object v, TypeSpec t)
	{
		v = v switch
		{
			DBNull => null, bool b => b ? 1L : 0L, int or short or byte or sbyte or uint or ushort => Convert.ToInt64(v), float f => (double)f,
			DateTime d => Str(d), _ => v
		};
		if (v == null || t == null) return v;
		switch (t.Name)
		{
			case "int": case "bigint": case "smallint": case "tinyint":
				{
					long l = v switch
					{
						long x => x, double d => (long)Math.Truncate(d), decimal m => (long)decimal.Truncate(m),
						string s => long.TryParse(s.Trim(), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out var x) ? x : throw ConvErr(s, t),
						byte[] b => b.Aggregate(0L, (a, c) => a << 8 | c), _ => throw ConvErr(v, t)
					};
					long max = t.Name switch { "tinyint" => 255, "smallint" => short.MaxValue, "int" => int.MaxValue, _ => long.MaxValue };
					long min = t.Name switch { "tinyint" => 0, "smallint" => short.MinValue, "int" => int.MinValue, _ => long.MinValue };
					if (l > max || l < min) throw new SqlErr(8115, $"Arithmetic overflow error converting expression to data type {t.Name}.");
					return l;
				}
			case "bit":
				if (v is string bs) { if (Eq(bs.Trim(), "true")) return 1L; if (Eq(bs.Trim(), "false")) return 0L; v = Conv(bs, TypeSpec.Of("float")); }
				return Convert.ToDouble(v is byte[] bb ? Conv(bb, TypeSpec.Of("bigint")) : v, CultureInfo.InvariantCulture) != 0 ? 1L : 0L;
			case "float": case "real":
				if (v is string fs) return double.TryParse(fs.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out var dv) ? dv : throw new SqlErr(8114, "Error converting data type varchar to float.", 2);
				return Convert.ToDouble(v, CultureInfo.InvariantCulture);
			case "numeric": case "decimal": case "money":
				{
					decimal m = v is string ns ? (decimal.TryParse(ns.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out var x) ? x : throw new SqlErr(8114, $"Error converting data type varchar to {t.Name}.", 2))
						: Convert.ToDecimal(v, CultureInfo.InvariantCulture);
					// Numeric and decimal values are only rounded to the scale. The precision is
					// not checked, so no overflow error 8115 arises, and a nonzero scale gives a
					// double rather than the exact decimal that SQL Server keeps.
					m = Math.Round(m, t.Scale, MidpointRounding.AwayFromZero);
					return t.Scale == 0 ? (long)m : (double)m;
				}
			case "datetime": case "smalldatetime": case "date":
				{
					DateTime d;
					if (v is string ds) { if (!DateTime.TryParse(ds, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out d)) throw new SqlErr(241, "Conversion failed when converting date and/or time from character string.", 2); }
					else d = new DateTime(1900, 1, 1).AddDays(Convert.ToDouble(v, CultureInfo.InvariantCulture));
					return Str(t.Name == "date" ? d.Date : d);
				}
		}
		if (t.IsStr) { var s = Str(v); return t.Len > 0 && s.Length > t.Len ? s[..t.Len] : s; }
		if (t.IsBin)
		{
			var b = v switch { byte[] x => x, string s => Encoding.Latin1.GetBytes(s), long l => BitConverter.GetBytes(l).Reverse().Skip(l is >= int.MinValue and <= int.MaxValue ? 4 : 0).ToArray(), _ => throw ConvErr(v, t) };
			return t.Len > 0 && b.Length > t.Len ? b[..t.Len] : b;
		}
		return v;
	}

	static object Num(object v, object other) => v is string s ? Conv(s, other is long ? Int : TypeSpec.Of("float")) : v;
	static object Add(object a, object b)
	{
		if (a == null || b == null) return null;
		if (a is string sa && b is string sb) return sa + sb;
		if (a is byte[] ba && b is byte[] bb) return ba.Concat(bb).ToArray();
		a = Num(a, b); b = Num(b, a);
		if (a is long la && b is long lb) { try { return checked(la + lb); } catch (OverflowException) { throw new SqlErr(8115, "Arithmetic overflow error converting expression to data type int."); } }
		return Convert.ToDouble(a, CultureInfo.InvariantCulture) + Convert.ToDouble(b, CultureInfo.InvariantCulture);
	}
	static object Div(object a, object b)
	{
		if (a == null || b == null) return null;
		a = Num(a, b); b = Num(b, a);
		if (Convert.ToDouble(b, CultureInfo.InvariantCulture) == 0) throw new SqlErr(8134, "Divide by zero error encountered.");
		if (a is long la && b is long lb) return la / lb;
		return Convert.ToDouble(a, CultureInfo.InvariantCulture) / Convert.ToDouble(b, CultureInfo.InvariantCulture);
	}
	static object CharIndex(object a, object b, object s)
	{
		if (a == null || b == null) return null;
		string x = Str(a), y = Str(b); int st = Math.Max(0, Convert.ToInt32(s ?? 1L) - 1);
		return x == "" || st > y.Length ? 0L : (long)(y.IndexOf(x, st, IC) + 1);
	}

	// ---------- batches, RPC, bulk, transactions ----------
	public void Batch(string text)
	{
		var f = new Frame();
		Sync();
		try { Top(new Parser(text).Batch(), f); }
		catch (SqlErr e) { if (!e.Sent) Report(e, f, 1); }
	}

	void Top(List<Stmt> list, Frame f)
	{
		try { foreach (var s in list) Run(s, f); }
		catch (SqlErr e) { if (!e.Sent) Report(e, f, 0); }
		catch (ReturnEx) { }
		catch (LoopEx) { }
	}

	public void Rpc(string proc, List<Arg2> args, List<(int Ord, string Name, TypeSpec T)> outs)
	{
		var f = new Frame(); Sync();
		try
		{
			var n = SplitName(proc) ?? throw new SqlErr(2812, $"Could not find stored procedure '{proc}'.");
			var (ret, prms, nf) = Call(n, args, f);
			Out.ReturnStatus(ret);
			foreach (var o in outs)
			{
				string pn = o.Name.StartsWith('@') ? o.Name : "@" + o.Name;
				nf.Vars.TryGetValue(pn, out var v);
				Out.ReturnValue(o.Ord, o.Name, o.T, Conv(v?.V, o.T));
			}
		}
		catch (SqlErr e) { if (!e.Sent) Report(e, f, 1); }
	}

	public void Bulk(List<Col> meta, List<object[]> rows)
	{
		if (bulk == null) throw new SqlErr(4804, "While reading current row from host, a premature end-of-message was encountered.");
		string tq = bulk; bulk = null;
		var names = meta.Select(m => m.Name).ToList();
		string sql = $"INSERT INTO {tq} ({string.Join(", ", names.Select(Qt))}) VALUES ({string.Join(", ", names.Select((_, i) => "$p" + i))})";
		Q("SAVEPOINT tdsbulk");
		try
		{
			foreach (var r in rows)
			{
				var ps = new Dictionary<string, object>();
				for (int i = 0; i < names.Count; i++) ps["$p" + i] = Conv(r[i], meta[i].T);
				Q(sql, ps);
			}
			Q("RELEASE tdsbulk");
		}
		catch { Q("ROLLBACK TO tdsbulk"); Q("RELEASE tdsbulk"); throw; }
		RowCount = rows.Count;
	}

	public void Begin()
	{
		if (TranCount == 0)
		{
			foreach (var d in Server.Names()) Attach(d);
			Q("BEGIN"); TranId = Interlocked.Increment(ref tranSeq); Out.EnvTran(8, TranId);
		}
		TranCount++;
	}
	public void Commit()
	{
		if (TranCount == 0) throw new SqlErr(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
		if (--TranCount == 0) { Q("COMMIT"); Out.EnvTran(9, TranId); }
	}
	public void Rollback()
	{
		if (TranCount == 0) throw new SqlErr(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
		TranCount = 0; Q("ROLLBACK"); Out.EnvTran(10, TranId);
	}

	/// <summary>What sp_reset_connection does: a pooled connection handed out again starts clean.</summary>
	public void Reset()
	{
		if (TranCount > 0) { TranCount = 0; Q("ROLLBACK"); }
		foreach (var r in Q("SELECT name FROM temp.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%'")) Q($"DROP TABLE temp.{Qt((string)r[0])}");
		Db = LoginDb; NoCount = FmtOnly = false; identity = identIns = null; bulk = null;
	}

	/// <summary>Detaches databases dropped since the last request and attaches the current one.</summary>
	void Sync()
	{
		foreach (var kv in attached.ToList())
			if (Server.Uri(kv.Key) != kv.Value && TranCount == 0) { Q($"DETACH DATABASE {Qt(kv.Key)}"); attached.Remove(kv.Key); }
		if (Server.Canon(Db) == null) Db = "master";
		Attach(Db);
	}

	void Attach(string db)
	{
		if (attached.ContainsKey(db)) return;
		var uri = Server.Uri(db) ?? throw new SqlErr(911, $"Database '{db}' does not exist. Make sure that the name is entered correctly.", 1);
		if (attached.Count >= raw.sqlite3_limit(H, 7 /* SQLITE_LIMIT_ATTACHED */, -1))
		{
			var victim = attached.Keys.First(k => !Eq(k, Db));
			Q($"DETACH DATABASE {Qt(victim)}"); attached.Remove(victim);
		}
		Q($"ATTACH DATABASE '{uri.Replace("'", "''")}' AS {Qt(db)}");
		attached[db] = uri;
	}

	void Report(SqlErr e, Frame f, int line)
	{
		// Every error goes out with severity 16, or 0 for number 0. SQL Server sends each
		// message's own severity, such as 14 for 2627 or 15 for 137 and 102.
		Out.Error(e.Num, e.Num == 0 ? 0 : 16, e.Message, f.Proc, line);
		e.Sent = true;
	}

	// ---------- statements ----------
	void Run(Stmt s, Frame f)
	{
		try
		{
			switch (s)
			{
				case BlockS b: foreach (var x in b.Body) Run(x, f); break;
				case IfS i: if (Truth(i.Cond, f)) Run(i.Then, f); else if (i.Else != null) Run(i.Else, f); break;
				case WhileS w:
					while (Truth(w.Cond, f))
						try { Run(w.Body, f); } catch (LoopEx l) { if (l.Break) break; }
					break;
				default: curDb = Db; Leaf(s, f); break;
			}
		}
		catch (SqlErr e) when (!e.Sent)
		{
			Report(e, f, s.Line);
			if (e.Level > 0) throw;
		}
	}

	void Leaf(Stmt s, Frame f)
	{
		switch (s)
		{
			case DeclareS d:
				foreach (var (n, t, init) in d.Vars)
				{
					if (!f.Vars.TryGetValue(n, out var v)) f.Vars[n] = v = new Var { T = t };
					if (init != null) v.V = Conv(Eval(init, f), t);
				}
				break;
			case SetS st: { var v = GetVar(st.Var, f); v.V = Conv(Eval(st.E, f), v.T); break; }
			case SelectS ss: Select(ss.Q, f); break;
			case InsertS ins: Insert(ins, f); break;
			case UpdateS up: Update(up, f); break;
			case DeleteS de: Delete(de, f); break;
			case TruncateS tr:
				{
					var (schema, name) = Target(tr.T);
					Q($"DELETE FROM {Qt(schema)}.{Qt(name)}");
					// Clearing the sqlite_sequence row makes the next identity 1 even when the
					// table was created with another seed. SQL Server's TRUNCATE TABLE resets the
					// identity to its seed.
					if (Exists(schema, "sqlite_sequence")) Q($"DELETE FROM {Qt(schema)}.sqlite_sequence WHERE name = $n COLLATE NOCASE", new() { ["$n"] = name });
					break;
				}
			case CreateTableS ct: CreateTable(ct, f); break;
			case CreateProcS cp:
				{
					string db = DbOf(cp.Name); Attach(db);
					if (ObjId(db, cp.Name.Name, null) != null) throw new SqlErr(2714, $"There is already an object named '{cp.Name.Name}' in the database.");
					long id = AddObject(db, cp.Name.Name, "P");
					for (int i = 0; i * 4000 < cp.Text.Length; i++)
						Q($"INSERT INTO {Qt(db)}.syscomments (id, number, colid, text) VALUES ($i, 1, $c, $t)",
							new() { ["$i"] = id, ["$c"] = (long)i + 1, ["$t"] = cp.Text.Substring(i * 4000, Math.Min(4000, cp.Text.Length - i * 4000)) });
					break;
				}
			case DropS dr: foreach (var n in dr.Names) Drop(dr.What, n); break;
			case ExecS ex:
				if (ex.Parts != null) ExecString(ex, f);
				else
				{
					var args = ex.Args.Select(a => new Arg2(a.Name, a.Default ? null : Eval(a.V, f), a.Output, a.Default)).ToList();
					var (ret, prms, nf) = Call(ex.Proc, args, f);
					if (f.Depth == 0) { Out.ReturnStatus(ret); Out.Done(0xFE, null); }
					if (ex.RetVar != null) GetVar(ex.RetVar, f).V = (long)ret;
					for (int i = 0; i < ex.Args.Count; i++)
						if (ex.Args[i].Output && ex.Args[i].V is VarX vx && nf.Vars.TryGetValue(ex.Args[i].Name ?? (i < prms.Count ? prms[i].Name : ""), out var pv))
						{ var t = GetVar(vx.Name, f); t.V = Conv(pv.V, t.T); }
				}
				break;
			case ReturnS r: throw new ReturnEx { V = r.E != null && Conv(Eval(r.E, f), Int) is long rv ? (int)rv : 0 };
			case SimpleS si: Simple(si); break;
			default: throw new SqlErr(102, "Incorrect syntax.");
		}
	}

	void Simple(SimpleS si)
	{
		switch (si.Kind)
		{
			case "BREAK": throw new LoopEx { Break = true };
			case "CONTINUE": throw new LoopEx();
			case "BEGINTRAN": Begin(); break;
			case "COMMIT": Commit(); break;
			case "ROLLBACK": Rollback(); break;
			case "USE":
				{
					var db = Server.Canon(si.Arg) ?? throw new SqlErr(911, $"Database '{si.Arg}' does not exist. Make sure that the name is entered correctly.", 1);
					Attach(db); string old = Db; Db = db;
					Out.EnvStr(1, db, old); Out.Error(5701, 0, $"Changed database context to '{db}'.", "", 1, true);
					break;
				}
			case "CREATEDB":
				if (TranCount > 0) throw new SqlErr(226, "CREATE DATABASE statement not allowed within multi-statement transaction.");
				Server.CreateDatabase(si.Arg); break;
			case "SET":
				if (si.Arg == "NOCOUNT") NoCount = si.On;
				else if (si.Arg == "FMTONLY") FmtOnly = si.On;
				else if (si.Arg == "IDENTITY_INSERT")
				{
					if (!TableInfo(si.Obj).Any(c => c.Ident)) throw new SqlErr(8106, $"Table '{si.Obj.Text}' does not have the identity property. Cannot perform SET operation.");
					// ON for another table simply replaces the table held, and OFF for any table
					// clears it. SQL Server refuses ON for a second table with error 8107 while
					// one table already has IDENTITY_INSERT ON in the session.
					identIns = si.On ? Tbl(si.Obj) : null;
				}
				else if (!(si.On && si.Arg is "ANSI_NULLS" or "QUOTED_IDENTIFIER" or "ANSI_PADDING" or "ANSI_WARNINGS" or "CONCAT_NULL_YIELDS_NULL" or "ARITHABORT"))
					throw new SqlErr(50000, $"SET {si.Arg} {(si.On ? "ON" : "OFF")} is not supported by this server.");
				break;
		}
	}

	Var GetVar(string name, Frame f) =>
		f.Vars.TryGetValue(name, out var v) ? v : throw new SqlErr(137, $"Must declare the scalar variable \"{name}\".", 1);

	object VarValue(string name, Frame f) => name.ToUpperInvariant() switch
	{
		"@@ROWCOUNT" => (long)RowCount, "@@TRANCOUNT" => (long)TranCount, "@@IDENTITY" => identity, _ => GetVar(name, f).V
	};

	object Eval(Expr e, Frame f)
	{
		if (e is Lit l) return l.V;
		if (e is VarX v) return VarValue(v.Name, f);
		var ps = new Dictionary<string, object>();
		var rows = Q("SELECT " + X(e, f, ps), ps);
		return rows.Count > 0 ? rows[0][0] : null;
	}
	bool Truth(Expr c, Frame f)
	{
		var ps = new Dictionary<string, object>();
		return (long)Q("SELECT CASE WHEN " + X(c, f, ps) + " THEN 1 ELSE 0 END", ps)[0][0] == 1;
	}

	// ---------- procedures and dynamic SQL ----------
	(int Ret, List<Param> Prms, Frame F) Call(ObjName name, List<Arg2> args, Frame caller)
	{
		var nf = new Frame { Depth = caller.Depth + 1, Proc = name.Name };
		if (Eq(name.Name, "sp_executesql"))
		{
			nf.Proc = "";
			if (args.Count == 0) throw new SqlErr(201, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.", 1);
			string decl = args.Count > 1 && (args[1].Name == null || Eq(args[1].Name, "@params")) ? Str(args[1].V) : null;
			var dp = decl == null ? new List<Param>() : new Parser(decl).Params();
			BindArgs(dp, args.Skip(decl == null ? 1 : 2).ToList(), nf, "sp_executesql");
			return (Dynamic(Str(args[0].V), nf), dp, nf);
		}
		if (Eq(name.Name, "sp_tablecollations_100") || Eq(name.Name, "sp_tablecollations_90"))
		{
			TableCollations(Str(args.FirstOrDefault()?.V) ?? "", string.IsNullOrEmpty(name.Db) ? Db : name.Db, nf);
			return (0, new(), nf);
		}
		string db = string.IsNullOrEmpty(name.Db) ? Db : Server.Canon(name.Db) ?? throw new SqlErr(2812, $"Could not find stored procedure '{name.Text}'.", 1);
		Attach(db);
		var rows = Q($"SELECT c.text FROM {Qt(db)}.syscomments AS c INNER JOIN {Qt(db)}.sysobjects AS o ON o.id = c.id WHERE o.name = $n COLLATE TSQL AND o.type = 'P' ORDER BY c.colid",
			new() { ["$n"] = name.Name });
		// Only procedures stored in the database's syscomments can be called, besides
		// sp_executesql and sp_tablecollations_90/100 handled above. Any other system procedure,
		// such as sp_help, fails here with error 2812, although SQL Server provides it.
		if (rows.Count == 0) throw new SqlErr(2812, $"Could not find stored procedure '{name.Text}'.", 1);
		string text = string.Concat(rows.Select(r => (string)r[0]));
		CreateProcS proc;
		lock (procCache) if (!procCache.TryGetValue(text, out proc)) procCache[text] = proc = (CreateProcS)new Parser(text).Batch()[0];
		BindArgs(proc.Params, args, nf, name.Name);
		string save = Db; Db = db;
		try { return (Scope(proc.Body.Body, nf), proc.Params, nf); } finally { Db = save; }
	}

	void BindArgs(List<Param> prms, List<Arg2> args, Frame nf, string proc)
	{
		var given = new Dictionary<string, Arg2>(StringComparer.OrdinalIgnoreCase); int pos = 0;
		foreach (var a in args)
		{
			string pn;
			if (!string.IsNullOrEmpty(a.Name))
			{
				pn = a.Name.StartsWith('@') ? a.Name : "@" + a.Name;
				if (!prms.Any(p => Eq(p.Name, pn))) throw new SqlErr(8145, $"{pn} is not a parameter for procedure {proc}.", 1);
			}
			else if (pos < prms.Count) pn = prms[pos].Name;
			else throw new SqlErr(8144, $"Procedure or function {proc} has too many arguments specified.", 1);
			pos++; given[pn] = a;
		}
		foreach (var p in prms)
		{
			object v;
			if (given.TryGetValue(p.Name, out var a) && !a.Def) v = a.V;
			else if (p.Default != null) v = Eval(p.Default, nf);
			else throw new SqlErr(201, $"Procedure or function '{proc}' expects parameter '{p.Name}', which was not supplied.", 1);
			nf.Vars[p.Name] = new Var { T = p.T, V = Conv(v, p.T) };
		}
	}

	int Scope(List<Stmt> body, Frame f)
	{
		bool noCount = NoCount;   // SET options made inside a procedure or EXEC end with it
		try { foreach (var s in body) Run(s, f); return 0; }
		catch (ReturnEx r) { return r.V; }
		catch (SqlErr e) when (e.Level == 1) { if (!e.Sent) Report(e, f, 1); return -6; }
		finally
		{
			NoCount = noCount;
			foreach (var t in f.Temps) try { if (Exists("temp", t)) Q($"DROP TABLE temp.{Qt(t)}"); } catch (SqlErr) { }
		}
	}

	int Dynamic(string text, Frame nf)
	{
		List<Stmt> stmts;
		try { stmts = new Parser(text ?? "").Batch(); }
		catch (SqlErr e) { Report(e, nf, 1); return -6; }
		return Scope(stmts, nf);
	}

	void ExecString(ExecS ex, Frame f) =>
		Dynamic(string.Concat(ex.Parts.Select(p => Str(Eval(p, f)) ?? "")), new Frame { Depth = f.Depth + 1 });

	void TableCollations(string table, string db, Frame f)
	{
		var n = SplitName(table.TrimStart('.')) ?? throw new SqlErr(208, $"Invalid object name '{table}'.");
		if (!n.Name.StartsWith('#')) n.Db = db;
		var rows = new List<object[]>(); int i = 0;
		foreach (var c in TableInfo(n))
		{
			var t = TypeSpec.Decl(c.Decl) ?? Int; i++;
			rows.Add(t.IsStr ? new object[] { (long)i, c.Name, Tw.Coll, "SQL_Latin1_General_CP1_CI_AS" } : new object[] { (long)i, c.Name, null, null });
		}
		Out.Result(new() { new() { Name = "colid", T = Int }, new() { Name = "name", T = NVar }, new() { Name = "tds_collation_100", T = TypeSpec.Of("varbinary", 5) }, new() { Name = "collation_name", T = NVar } },
			rows, true, null);
	}

	// ---------- catalogue ----------
	public static ObjName SplitName(string s)
	{
		try { var p = new Parser(s); var n = p.Name(); return p.Done ? n : null; } catch (SqlErr) { return null; }
	}

	string DbOf(ObjName n)
	{
		if (!string.IsNullOrEmpty(n.Db)) return Server.Canon(n.Db) ?? throw new SqlErr(208, $"Invalid object name '{n.Text}'.", 1);
		return Eq(n.Name, "sysdatabases") ? "master" : Db;
	}

	bool Exists(string schema, string name) =>
		Q($"SELECT 1 FROM {Qt(schema)}.sqlite_master WHERE type IN ('table', 'view') AND name = $n COLLATE NOCASE", new() { ["$n"] = name }).Count > 0;

	/// <summary>The SQLite schema and table an existing table name refers to.</summary>
	(string Schema, string Name) Target(ObjName n)
	{
		string schema = n.Name.StartsWith('#') ? "temp" : DbOf(n);
		if (schema != "temp") Attach(schema);
		if (!Exists(schema, n.Name)) throw new SqlErr(208, $"Invalid object name '{n.Text}'.", 1);
		return (schema, n.Name);
	}

	string Tbl(ObjName n)
	{
		if (Eq(n.Schema, "sys"))
		{
			// Of the sys views only sys.objects exists here, built from sysobjects. Any other,
			// such as sys.tables or sys.columns, gives error 208, although SQL Server has them.
			if (!Eq(n.Name, "objects")) throw new SqlErr(208, $"Invalid object name '{n.Text}'.", 1);
			string db = DbOf(n); Attach(db);
			return $"(SELECT name, id AS object_id, 1 AS schema_id, parent_obj AS parent_object_id, type, CASE type WHEN 'U' THEN 'USER_TABLE' WHEN 'P' THEN 'SQL_STORED_PROCEDURE' END AS type_desc, crdate AS create_date, crdate AS modify_date FROM {Qt(db)}.sysobjects)";
		}
		var (s, t) = Target(n);
		return Qt(s) + "." + Qt(t);
	}

	List<(string Name, string Decl, bool Ident)> TableInfo(ObjName n)
	{
		var (s, t) = Target(n);
		return Q($"PRAGMA {Qt(s)}.table_info({Qt(t)})").Select(r => ((string)r[1], (string)r[2], Eq((string)r[2], "INTEGER") && (long)r[5] > 0)).ToList();
	}

	long? ObjId(string db, string name, string type)
	{
		var r = Q($"SELECT id FROM {Qt(db)}.sysobjects WHERE name = $n COLLATE TSQL" + (type != null ? " AND type = $t COLLATE TSQL" : ""), new() { ["$n"] = name, ["$t"] = type });
		return r.Count > 0 ? (long)r[0][0] : null;
	}

	long AddObject(string db, string name, string type)
	{
		long id = (long)Q($"SELECT ifnull(max(id), 1977058000) + 1 FROM {Qt(db)}.sysobjects")[0][0];
		Q($"INSERT INTO {Qt(db)}.sysobjects (name, id, xtype, uid, parent_obj, crdate, type) VALUES ($n, $i, $t, 1, 0, $d, $t)",
			new() { ["$n"] = name, ["$i"] = id, ["$t"] = type, ["$d"] = DateTime.Now });
		return id;
	}

	object ObjectId(string s, string type)
	{
		var n = s == null ? null : SplitName(s);
		if (n == null) return null;
		if (n.Name.StartsWith('#'))
		{
			var r = Q("SELECT rowid FROM temp.sqlite_master WHERE type = 'table' AND name = $n COLLATE NOCASE", new() { ["$n"] = n.Name });
			return r.Count > 0 ? -1000000000L - (long)r[0][0] : null;
		}
		string db = string.IsNullOrEmpty(n.Db) ? Db : Server.Canon(n.Db);
		if (db == null) return null;
		Attach(db);
		return ObjId(db, n.Name, type?.Trim());
	}

	void Drop(string what, ObjName n)
	{
		if (what == "DATABASE") { Server.DropDatabase(n.Name); if (attached.ContainsKey(n.Name)) { Q($"DETACH DATABASE {Qt(n.Name)}"); attached.Remove(n.Name); } return; }
		string kind = what == "TABLE" ? "table" : "procedure";
		var err = new SqlErr(3701, $"Cannot drop the {kind} '{n.Text}', because it does not exist or you do not have permission.");
		if (what == "TABLE")
		{
			string schema = n.Name.StartsWith('#') ? "temp" : DbOf(n);
			if (schema != "temp") { Attach(schema); if (ObjId(schema, n.Name, "U") == null) throw err; }
			else if (!Exists("temp", n.Name)) throw err;
			Q($"DROP TABLE {Qt(schema)}.{Qt(n.Name)}");
			if (schema != "temp") Q($"DELETE FROM {Qt(schema)}.sysobjects WHERE name = $n COLLATE TSQL AND type = 'U'", new() { ["$n"] = n.Name });
			return;
		}
		string db = DbOf(n); Attach(db);
		var id = ObjId(db, n.Name, "P") ?? throw err;
		Q($"DELETE FROM {Qt(db)}.syscomments WHERE id = $i", new() { ["$i"] = id });
		Q($"DELETE FROM {Qt(db)}.sysobjects WHERE id = $i", new() { ["$i"] = id });
	}

	void CreateTable(CreateTableS ct, Frame f)
	{
		bool temp = ct.T.Name.StartsWith('#');
		string schema = temp ? "temp" : DbOf(ct.T);
		if (!temp) Attach(schema);
		if (Exists(schema, ct.T.Name)) throw new SqlErr(2714, $"There is already an object named '{ct.T.Name}' in the database.");
		var idents = ct.Cols.Where(c => c.Identity).ToList();
		if (idents.Count > 1) throw new SqlErr(2744, $"Multiple identity columns specified for table '{ct.T.Name}'. Only one identity column per table is allowed.");
		var ident = idents.FirstOrDefault();
		// Only integer identity columns with an increment of 1 are allowed here. SQL Server also
		// takes decimal or numeric with scale 0 and any nonzero increment.
		if (ident != null && (!ident.T.IsInt || ident.Incr != 1))
			throw new SqlErr(2749, $"Identity column '{ident.Name}' must be of data type int, bigint, smallint or tinyint with an increment of 1 on this server.");
		var defs = new List<string>();
		foreach (var c in ct.Cols)
		{
			// The identity column becomes SQLite's INTEGER PRIMARY KEY, so its values must be
			// unique even with IDENTITY_INSERT ON, and a primary key declared on another column is
			// made UNIQUE instead. In SQL Server an identity column is not a key by itself and may
			// hold duplicates.
			var d = Qt(c.Name) + " " + (c == ident ? "INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL" : c.T.SqlDecl + (c.T.IsStr ? " COLLATE TSQL" : ""));
			if (c != ident && c.NotNull) d += " NOT NULL";
			if (c != ident && c.PK) d += ident == null ? " PRIMARY KEY" : " UNIQUE";
			if (c.Unique) d += " UNIQUE";
			if ((c.T.IsStr || c.T.IsBin) && !c.T.IsLong && c.T.Len > 0) d += $" CONSTRAINT tdslen CHECK (length(CAST({Qt(c.Name)} AS {(c.T.IsBin ? "BLOB" : "TEXT")})) <= {c.T.Len})";
			if (c.Default != null) d += " DEFAULT (" + X(c.Default, f, null) + ")";
			defs.Add(d);
		}
		foreach (var (pk, cols) in ct.Keys)
			if (!(pk && ident != null && cols.Count == 1 && Eq(cols[0], ident.Name)))
				defs.Add((pk && ident == null ? "PRIMARY KEY (" : "UNIQUE (") + string.Join(", ", cols.Select(Qt)) + ")");
		Q($"CREATE TABLE {Qt(schema)}.{Qt(ct.T.Name)} ({string.Join(", ", defs)})");
		if (ident != null && ident.Seed != 1)
			Q($"INSERT INTO {Qt(schema)}.sqlite_sequence (name, seq) VALUES ($n, $s)", new() { ["$n"] = ct.T.Name, ["$s"] = ident.Seed - 1 });
		if (!temp) AddObject(schema, ct.T.Name, "U");
		else if (f.Depth > 0) f.Temps.Add(ct.T.Name);
	}

	// ---------- data statements ----------
	void Select(Query q, Frame f)
	{
		var c0 = q.Cores[0];
		if (c0.Items.Any(i => i.Var != null))
		{
			if (c0.Items.Any(i => i.Var == null)) throw new SqlErr(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.");
			var vars = c0.Items.Select(i => GetVar(i.Var, f)).ToList();
			var (_, rs) = RunQuery(q, f);
			foreach (var r in rs) for (int i = 0; i < vars.Count; i++) vars[i].V = Conv(r[i], vars[i].T);
			RowCount = rs.Count;
			return;
		}
		if (c0.Into != null)
		{
			var into = c0.Into; List<Col> cols; List<object[]> rs;
			c0.Into = null;
			try { (cols, rs) = RunQuery(q, f); } finally { c0.Into = into; }
			if (cols.Any(c => c.Name == "")) throw new SqlErr(1038, "An object or column name is missing or empty. For SELECT INTO statements, verify each column has a name.");
			CreateTable(new CreateTableS { T = into, Cols = cols.Select(c => new ColDef { Name = c.Name, T = c.T }).ToList() }, f);
			string tq = Tbl(into), sql = $"INSERT INTO {tq} VALUES ({string.Join(", ", cols.Select((_, i) => "$p" + i))})";
			foreach (var r in rs) Q(sql, r.Select((v, i) => (v, i)).ToDictionary(x => "$p" + x.i, x => x.v));
			RowCount = rs.Count; Done(f, rs.Count, 0xC3);
			return;
		}
		var (cs, rows) = RunQuery(q, f);
		RowCount = rows.Count;
		Out.Result(cs, FmtOnly ? new() : rows, f.Depth > 0, NoCount ? null : rows.Count);
	}

	void Done(Frame f, long n, int cmd) => Out.Done(f.Depth > 0 ? 0xFF : 0xFD, NoCount ? null : n, 1, cmd);

	(List<Col>, List<object[]>) RunQuery(Query q, Frame f)
	{
		var ps = new Dictionary<string, object>();
		var rows = Run(H, QuerySql(q, f, ps, true), ps, out var names, out var decls);
		var items = q.Cores[0].Items; int n = names.Length, star = items.FindIndex(i => i.E is StarX);
		var cols = new List<Col>();
		for (int c = 0; c < n; c++)
		{
			int it = star < 0 || c < star ? c : c - n + items.Count;
			var t = it >= 0 && it < items.Count && items[it].E is not (ColX or StarX) ? TypeOf(items[it].E, f) : null;
			bool ident = t == null && Eq(decls[c], "INTEGER");
			t ??= ident ? Int : TypeSpec.Decl(decls[c]) ?? Infer(rows, c);
			cols.Add(new Col { Name = names[c], T = Fit(t, rows, c), Identity = ident });
		}
		return (cols, rows);
	}

	static TypeSpec Infer(List<object[]> rows, int c)
	{
		var vals = rows.Select(r => r[c]).Where(v => v != null).ToList();
		if (vals.Any(v => v is byte[])) return TypeSpec.Of("varbinary", 1);
		if (vals.Any(v => v is string)) return TypeSpec.Of("nvarchar", 1);
		if (vals.Any(v => v is double)) return TypeSpec.Of("float");
		return vals.All(v => v is long l && l is >= int.MinValue and <= int.MaxValue) ? Int : TypeSpec.Of("bigint");
	}

	/// <summary>Widens a string or binary type to the longest value it returns.</summary>
	static TypeSpec Fit(TypeSpec t, List<object[]> rows, int c)
	{
		if (!(t.IsStr || t.IsBin) || t.IsLong || t.Len < 0) return t;
		int max = rows.Select(r => r[c] switch { string s => s.Length, byte[] b => b.Length, null => 0, var o => Str(o).Length }).DefaultIfEmpty(0).Max();
		if (max <= t.Len) return t;
		return TypeSpec.Of(t.Name, max > (t.IsUni ? 4000 : 8000) ? -1 : max);
	}

	void Insert(InsertS s, Frame f)
	{
		string tq = Tbl(s.T);
		if (s.Bulk != null) { bulk = tq; return; }
		curVerb = "INSERT";
		var info = TableInfo(s.T);
		string ident = info.FirstOrDefault(c => c.Ident).Name;
		var cols = s.Cols ?? info.Where(c => !c.Ident).Select(c => c.Name).ToList();
		foreach (var c in cols)
		{
			if (!info.Any(i => Eq(i.Name, c))) throw new SqlErr(207, $"Invalid column name '{c}'.", 1);
			if (Eq(c, ident) && !Eq(tq, identIns)) throw new SqlErr(544, $"Cannot insert explicit value for identity column in table '{s.T.Name}' when IDENTITY_INSERT is set to OFF.");
		}
		var ps = new Dictionary<string, object>();
		var sql = new StringBuilder($"INSERT INTO {tq} ");
		if (s.Rows != null && s.Rows.Count == 1 && s.Rows[0].Count == 0) sql.Append("DEFAULT VALUES");
		else
		{
			sql.Append('(').Append(string.Join(", ", cols.Select(Qt))).Append(") ");
			if (s.Rows != null)
			{
				foreach (var r in s.Rows)
					if (r.Count != cols.Count)
						throw r.Count > cols.Count ? new SqlErr(110, "There are fewer columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.")
							: new SqlErr(109, "There are more columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.");
				sql.Append("VALUES ").Append(string.Join(", ", s.Rows.Select(r => "(" + string.Join(", ", r.Select(e => X(e, f, ps))) + ")")));
			}
			else sql.Append(QuerySql(s.Q, f, ps, false));
		}
		Q(sql.ToString(), ps);
		int n = raw.sqlite3_changes(H); RowCount = n;
		if (ident != null && n > 0) f.ScopeId = identity = raw.sqlite3_last_insert_rowid(H);
		Done(f, n, 0xC3);
	}

	static TableSrc FindTarget(ObjName t, List<Src> from)
	{
		IEnumerable<TableSrc> All(Src s) => s switch { TableSrc ts => new[] { ts }, JoinSrc j => All(j.L).Concat(All(j.R)), _ => Array.Empty<TableSrc>() };
		var list = from.SelectMany(All).ToList();
		return (t.Schema == null ? list.FirstOrDefault(x => Eq(x.Alias, t.Name)) : null) ?? list.FirstOrDefault(x => x.Alias == null && Eq(x.Name.Name, t.Name));
	}

	void Update(UpdateS s, Frame f)
	{
		curVerb = "UPDATE";
		var ps = new Dictionary<string, object>();
		var m = s.From.Count > 0 ? FindTarget(s.T, s.From) : null;
		string sql;
		if (m == null)
		{
			string tq = Tbl(s.T);
			sql = $"UPDATE {tq} SET {string.Join(", ", s.Sets.Select(x => Qt(x.Col) + " = " + X(x.E, f, ps)))}"
				+ (s.From.Count > 0 ? " FROM " + string.Join(", ", s.From.Select(x => SrcSql(x, f, ps))) : "")
				+ (s.Where != null ? " WHERE " + X(s.Where, f, ps) : "");
		}
		else
		{
			string tq = Tbl(m.Name), alias = Qt(m.Alias ?? m.Name.Name);
			sql = $"UPDATE {tq} SET {string.Join(", ", s.Sets.Select((x, i) => Qt(x.Col) + " = tdsu.v" + i))} FROM (SELECT {alias}.rowid AS tdsrid, "
				+ string.Join(", ", s.Sets.Select((x, i) => X(x.E, f, ps) + " AS v" + i))
				+ " FROM " + string.Join(", ", s.From.Select(x => SrcSql(x, f, ps))) + (s.Where != null ? " WHERE " + X(s.Where, f, ps) : "")
				+ $") AS tdsu WHERE {tq}.rowid = tdsu.tdsrid";
		}
		Q(sql, ps);
		RowCount = raw.sqlite3_changes(H); Done(f, RowCount, 0xC5);
	}

	void Delete(DeleteS s, Frame f)
	{
		curVerb = "DELETE";
		var ps = new Dictionary<string, object>();
		string where = s.Where != null ? " WHERE " + X(s.Where, f, ps) : "", sql;
		if (s.From.Count == 0) sql = $"DELETE FROM {Tbl(s.T)}" + where;
		else
		{
			var m = FindTarget(s.T, s.From) ?? throw new SqlErr(208, $"Invalid object name '{s.T.Text}'.", 1);
			sql = $"DELETE FROM {Tbl(m.Name)} WHERE rowid IN (SELECT {Qt(m.Alias ?? m.Name.Name)}.rowid FROM {string.Join(", ", s.From.Select(x => SrcSql(x, f, ps)))}{where})";
		}
		Q(sql, ps);
		RowCount = raw.sqlite3_changes(H); Done(f, RowCount, 0xC4);
	}

	// ---------- translation to SQLite ----------
	string QuerySql(Query q, Frame f, Dictionary<string, object> ps, bool top)
	{
		var sb = new StringBuilder();
		for (int i = 0; i < q.Cores.Count; i++)
		{
			if (i > 0) sb.Append(q.All[i - 1] ? " UNION ALL " : " UNION ");
			var c = q.Cores[i]; string core = CoreSql(c, f, ps, top && i == 0);
			sb.Append(c.Top != null && q.Cores.Count > 1 ? $"SELECT * FROM ({core} LIMIT {X(c.Top, f, ps)})" : core);
		}
		if (q.Order.Count > 0) sb.Append(" ORDER BY ").Append(string.Join(", ", q.Order.Select(o => X(o.E, f, ps) + (o.Desc ? " DESC" : ""))));
		if (q.Cores.Count == 1 && q.Cores[0].Top != null) sb.Append(" LIMIT ").Append(X(q.Cores[0].Top, f, ps));
		return sb.ToString();
	}

	string CoreSql(Core c, Frame f, Dictionary<string, object> ps, bool top)
	{
		var sb = new StringBuilder("SELECT ");
		if (c.Distinct) sb.Append("DISTINCT ");
		// FROM first, so that missing tables are reported before missing columns.
		string from = c.From.Count > 0 ? " FROM " + string.Join(", ", c.From.Select(s => SrcSql(s, f, ps))) : "";
		sb.Append(string.Join(", ", c.Items.Select(it => X(it.E, f, ps)
			+ (it.Alias != null ? " AS " + Qt(it.Alias) : top && it.E is not (ColX or StarX) ? " AS \"\"" : ""))));
		sb.Append(from);
		if (c.Where != null) sb.Append(" WHERE ").Append(X(c.Where, f, ps));
		if (c.Group.Count > 0) sb.Append(" GROUP BY ").Append(string.Join(", ", c.Group.Select(e => X(e, f, ps))));
		if (c.Having != null) sb.Append(" HAVING ").Append(X(c.Having, f, ps));
		return sb.ToString();
	}

	string SrcSql(Src s, Frame f, Dictionary<string, object> ps) => s switch
	{
		TableSrc t => Tbl(t.Name) + (t.Alias != null ? " AS " + Qt(t.Alias) : Eq(t.Name.Schema, "sys") ? " AS " + Qt(t.Name.Name) : ""),
		DerivedSrc d => "(" + QuerySql(d.Q, f, ps, false) + ") AS " + Qt(d.Alias),
		JoinSrc j => SrcSql(j.L, f, ps) + " " + j.Kind + " JOIN " + SrcSql(j.R, f, ps) + (j.On != null ? " ON " + X(j.On, f, ps) : ""),
		_ => throw new SqlErr(102, "Incorrect syntax.")
	};

	string P(Dictionary<string, object> ps, object v)
	{
		if (ps == null) throw new SqlErr(128, "Variables are not allowed in this context. Only constant expressions are allowed.");
		string n = "$p" + ps.Count; ps[n] = v; return n;
	}

	string X(Expr e, Frame f, Dictionary<string, object> ps)
	{
		string x(Expr a) => X(a, f, ps);
		switch (e)
		{
			case Lit l: return l.V == null ? "NULL" : l.Text;
			case VarX v: return P(ps, VarValue(v.Name, f));
			case ColX c: return string.Join(".", c.Parts.Skip(Math.Max(0, c.Parts.Length - 2)).Select(Qt));
			case StarX s: return s.Qual == null ? "*" : Qt(s.Qual) + ".*";
			case UnX u: return $"({(u.Op == "NOT" ? "NOT " : u.Op)}{x(u.E)})";
			case CastX c: return $"tconv({x(c.E)}, '{c.T}')";
			case SubX sq: return "(" + QuerySql(sq.Q, f, ps, false) + ")";
			case ExistsX ex: return "EXISTS (" + QuerySql(ex.Q, f, ps, false) + ")";
			case InX i: return $"({x(i.E)} {(i.Not ? "NOT " : "")}IN ({(i.Q != null ? QuerySql(i.Q, f, ps, false) : string.Join(", ", i.List.Select(x)))}))";
			case IsNullX n: return $"({x(n.E)} IS {(n.Not ? "NOT " : "")}NULL)";
			case CaseX c:
				return "CASE " + (c.Op != null ? x(c.Op) + " " : "") + string.Concat(c.Whens.Select(w => $"WHEN {x(w.W)} THEN {x(w.T)} "))
					+ (c.Else != null ? "ELSE " + x(c.Else) + " " : "") + "END";
			case BinX b:
				{
					string l = x(b.L), r = x(b.R);
					switch (b.Op)
					{
						case "AND": case "OR": return $"({l} {b.Op} {r})";
						case "=": case "<>": case "!=": case "<": case ">": case "<=": case ">=": return $"({l} {b.Op} {r} COLLATE TSQL)";
						case "!<": return $"({l} >= {r} COLLATE TSQL)";
						case "!>": return $"({l} <= {r} COLLATE TSQL)";
						case "/": return $"tdiv({l}, {r})";
						case "^": return $"(({l} | {r}) - ({l} & {r}))";
						case "+":
							{
								var lt = TypeOf(b.L, f); var rt = TypeOf(b.R, f);
								if (lt?.IsStr == true && rt?.IsStr == true) return $"({l} || {r})";
								if (lt?.IsNum == true && rt?.IsNum == true) return $"({l} + {r})";
								return $"tadd({l}, {r})";
							}
						default: return $"({l} {b.Op} {r})";
					}
				}
			case FnX fn: return Fn(fn, f, ps);
		}
		throw new SqlErr(102, "Incorrect syntax.");
	}

	string Fn(FnX fn, Frame f, Dictionary<string, object> ps)
	{
		var a = fn.Args.Select(e => X(e, f, ps)).ToList();
		string all = string.Join(", ", a), lower = fn.Name.ToLowerInvariant();
		void N(int min, int max)
		{
			if (fn.Star && fn.Name != "COUNT" || a.Count < min || a.Count > max)
				throw new SqlErr(174, $"The {lower} function requires {min}{(max > min ? " to " + max : "")} argument(s).");
		}
		switch (fn.Name)
		{
			case "ISNULL": N(2, 2); return $"ifnull({all})";
			case "GETDATE": N(0, 0); return "strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime')";
			case "CHARINDEX": N(2, 3); return $"charindex({all})";
			case "REPLACE": N(3, 3); return $"treplace({all})";
			case "DATALENGTH": N(1, 1); return $"datalength({all}, {(TypeOf(fn.Args[0], f)?.IsUni == true ? 1 : 0)})";
			case "COUNT": if (fn.Star) return "count(*)"; N(1, 1); return $"count({(fn.Distinct ? "DISTINCT " : "")}{all})";
			case "SUM": case "MIN": case "MAX": N(1, 1); return $"{lower}({(fn.Distinct ? "DISTINCT " : "")}{all})";
			case "SCOPE_IDENTITY": N(0, 0); return P(ps, f.ScopeId);
			case "OBJECT_ID": N(1, 2); return P(ps, ObjectId(Str(Eval(fn.Args[0], f)), fn.Args.Count > 1 ? Str(Eval(fn.Args[1], f)) : null));
			case "DB_NAME": N(0, 0); return P(ps, Db);
			case "SERVERPROPERTY":
				N(1, 1);
				// PRODUCTVERSION, PRODUCTLEVEL, EDITION and ENGINEEDITION return the fixed values
				// below, and any other property gives null. SQL Server reports the running
				// instance's own values and supports many more properties.
				return P(ps, Str(Eval(fn.Args[0], f))?.ToUpperInvariant() switch
				{
					"PRODUCTVERSION" => Version, "PRODUCTLEVEL" => "SP2", "EDITION" => "Developer Edition (64-bit)", "ENGINEEDITION" => (object)3L,
					"SERVERNAME" or "MACHINENAME" => Environment.MachineName, _ => null
				});
		}
		// Only the built-in functions listed above are translated. Any other, such as LEN, UPPER,
		// AVG or DATEADD, gives error 195 here, although SQL Server has it.
		throw new SqlErr(195, $"'{fn.Name}' is not a recognized built-in function name.");
	}

	/// <summary>The SQL Server type an expression has where it can be told without running it; null for column values.</summary>
	TypeSpec TypeOf(Expr e, Frame f)
	{
		switch (e)
		{
			case Lit l: return l.T;
			case VarX v:
				if (!v.Name.StartsWith("@@")) return f.Vars.TryGetValue(v.Name, out var x) ? x.T : null;
				return v.Name.ToUpperInvariant() == "@@IDENTITY" ? Num38 : Int;
			case CastX c: return c.T;
			case UnX u: return u.Op == "NOT" ? null : TypeOf(u.E, f);
			case CaseX c: return c.Whens.Select(w => w.T).Append(c.Else).Where(t => t != null).Select(t => TypeOf(t, f)).FirstOrDefault(t => t != null);
			case SubX s: return s.Q.Cores[0].Items.Count == 1 ? TypeOf(s.Q.Cores[0].Items[0].E, f) : null;
			case BinX b when b.Op is "+" or "-" or "*" or "/" or "%" or "&" or "|" or "^":
				{
					var lt = TypeOf(b.L, f); var rt = TypeOf(b.R, f);
					if (b.Op == "+" && (lt?.IsStr == true || rt?.IsStr == true) && (lt?.IsNum != true && rt?.IsNum != true))
						return lt?.IsUni == true || rt?.IsUni == true ? TypeSpec.Of("nvarchar", 4000) : TypeSpec.Of("varchar", 8000);
					if (lt?.IsNum != true || rt?.IsNum != true) return null;
					string[] order = { "bit", "tinyint", "smallint", "int", "bigint", "money", "numeric", "decimal", "real", "float" };
					var w = Array.IndexOf(order, lt.Name) >= Array.IndexOf(order, rt.Name) ? lt : rt;
					return w.Name == "bit" ? Int : w;
				}
			case FnX fn:
				var a0 = fn.Args.Count > 0 ? TypeOf(fn.Args[0], f) : null;
				return fn.Name switch
				{
					"COUNT" or "CHARINDEX" or "DATALENGTH" or "OBJECT_ID" => Int,
					"SUM" => a0 != null && a0.IsInt && a0.Name != "bigint" ? Int : a0,
					"MIN" or "MAX" => a0,
					"ISNULL" => a0 ?? TypeOf(fn.Args[1], f),
					"GETDATE" => TypeSpec.Of("datetime"),
					"SCOPE_IDENTITY" => Num38,
					"DB_NAME" or "SERVERPROPERTY" => NVar,
					"REPLACE" => a0 != null && a0.IsStr ? TypeSpec.Of(a0.IsUni ? "nvarchar" : "varchar", a0.IsLong ? -1 : 8000) : null,
					_ => null
				};
		}
		return null;
	}
}
