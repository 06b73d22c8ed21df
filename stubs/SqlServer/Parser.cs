// Part of the SQL Server stand-in (see Program.cs): T-SQL tokens, syntax tree and parser
// for the statements the project sends.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace SqlServerStandIn;

/// <summary>
/// Turns T-SQL text into statement and expression trees. The constructor runs Lex once over the
/// whole source, and the recursive-descent methods then share the token index p, going from Batch
/// through Statement, Query and Cond down to Primary. Input outside the accepted subset raises the
/// 102 "Incorrect syntax" error. SplitGo cuts a script into batches on GO lines before each batch
/// is parsed.
/// </summary>
enum TK { Id, QId, Var, Num, Str, Bin, Op, End }

sealed class Tok
{
	public TK K; public string S; public int Pos, Line; public bool N;
	public bool Is(string kw) => K == TK.Id && S.Equals(kw, StringComparison.OrdinalIgnoreCase);
	public bool IsOp(string o) => K == TK.Op && S == o;
}

sealed class TypeSpec
{
	public string Name; public int Len; public byte Prec, Scale;   // Len -1 = max
	static readonly string[] Chars = { "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname" };
	static readonly string[] Bins = { "binary", "varbinary", "image", "timestamp" };
	static readonly string[] Ints = { "int", "bigint", "smallint", "tinyint" };
	public bool IsStr => Chars.Contains(Name);
	public bool IsUni => Name[0] == 'n' || Name == "sysname";
	public bool IsBin => Bins.Contains(Name);
	public bool IsInt => Ints.Contains(Name);
	public bool IsNum => IsInt || Name is "bit" or "numeric" or "decimal" or "float" or "real" or "money";
	public bool IsLong => Name is "text" or "ntext" or "image";
	public static TypeSpec Of(string name, int len = 0, byte prec = 0, byte scale = 0)
	{
		name = name.ToLowerInvariant();
		if (name == "sysname") { name = "nvarchar"; len = 128; }
		if (name == "integer") name = "int";
		if (len == int.MaxValue) len = -1;
		if (name is "decimal" or "numeric" && prec == 0) prec = 18;
		return new TypeSpec { Name = name, Len = len, Prec = prec, Scale = scale };
	}
	/// <summary>Reads a declared type as kept by SQLite ("varchar(128)", "INTEGER" for identity columns).</summary>
	public static TypeSpec Decl(string d)
	{
		if (string.IsNullOrEmpty(d)) return null;
		var p = new Parser(d);
		try { var t = p.Type(false); return t.Name is "int" or "bigint" or "smallint" or "tinyint" or "bit" or "float" or "real" or "datetime" or "smalldatetime" or "date"
				|| t.IsStr || t.IsBin || t.Name is "numeric" or "decimal" or "money" ? t : null; }
		catch (SqlErr) { return null; }
	}
	/// <summary>The declared type SQLite keeps ((max) is written as a number there).</summary>
	public string SqlDecl => Len < 0 ? $"{Name}({int.MaxValue})" : ToString();
	public override string ToString() => Len == 0 && Prec == 0 ? Name
		: Prec != 0 ? $"{Name}({Prec},{Scale})" : Len < 0 ? Name + "(max)" : $"{Name}({Len})";
}

// ---- syntax tree ----
abstract class Expr { }
sealed class Lit : Expr { public object V; public string Text; public TypeSpec T; }
sealed class VarX : Expr { public string Name; }
sealed class ColX : Expr { public string[] Parts; }
sealed class StarX : Expr { public string Qual; }
sealed class UnX : Expr { public string Op; public Expr E; }
sealed class BinX : Expr { public string Op; public Expr L, R; }
sealed class FnX : Expr { public string Name; public List<Expr> Args = new(); public bool Star, Distinct; }
sealed class CastX : Expr { public Expr E; public TypeSpec T; }
sealed class CaseX : Expr { public Expr Op, Else; public List<(Expr W, Expr T)> Whens = new(); }
sealed class SubX : Expr { public Query Q; }
sealed class ExistsX : Expr { public Query Q; }
sealed class InX : Expr { public Expr E; public List<Expr> List; public Query Q; public bool Not; }
sealed class IsNullX : Expr { public Expr E; public bool Not; }

sealed class ObjName { public string Db, Schema, Name, Text; }
sealed class Query { public List<Core> Cores = new(); public List<bool> All = new(); public List<(Expr E, bool Desc)> Order = new(); }
sealed class Core
{
	public bool Distinct; public Expr Top, Where, Having; public ObjName Into;
	public List<Item> Items = new(); public List<Src> From = new(); public List<Expr> Group = new();
}
sealed class Item { public Expr E; public string Alias, Var; }
abstract class Src { }
sealed class TableSrc : Src { public ObjName Name; public string Alias; }
sealed class DerivedSrc : Src { public Query Q; public string Alias; }
sealed class JoinSrc : Src { public Src L, R; public string Kind; public Expr On; }

abstract class Stmt { public int Line; }
sealed class BlockS : Stmt { public List<Stmt> Body = new(); }
sealed class IfS : Stmt { public Expr Cond; public Stmt Then, Else; }
sealed class WhileS : Stmt { public Expr Cond; public Stmt Body; }
sealed class SimpleS : Stmt { public string Kind, Arg; public bool On; public ObjName Obj; }
sealed class DeclareS : Stmt { public List<(string Name, TypeSpec T, Expr Init)> Vars = new(); }
sealed class SetS : Stmt { public string Var; public Expr E; }
sealed class SelectS : Stmt { public Query Q; }
sealed class InsertS : Stmt { public ObjName T; public List<string> Cols; public List<List<Expr>> Rows; public Query Q; public List<(string Name, TypeSpec T)> Bulk; }
sealed class UpdateS : Stmt { public ObjName T; public List<(string Col, Expr E)> Sets = new(); public List<Src> From = new(); public Expr Where; }
sealed class DeleteS : Stmt { public ObjName T; public List<Src> From = new(); public Expr Where; }
sealed class TruncateS : Stmt { public ObjName T; }
sealed class ColDef { public string Name; public TypeSpec T; public bool Identity, NotNull, PK, Unique; public long Seed = 1, Incr = 1; public Expr Default; }
sealed class CreateTableS : Stmt { public ObjName T; public List<ColDef> Cols = new(); public List<(bool PK, List<string> Cols)> Keys = new(); }
sealed class DropS : Stmt { public string What; public List<ObjName> Names = new(); }
sealed class Param { public string Name; public TypeSpec T; public Expr Default; public bool Output; }
sealed class CreateProcS : Stmt { public ObjName Name; public List<Param> Params = new(); public BlockS Body; public string Text; }
sealed class Arg { public string Name; public Expr V; public bool Output, Default; }
sealed class ExecS : Stmt { public ObjName Proc; public string RetVar; public List<Arg> Args = new(); public List<Expr> Parts; }
sealed class ReturnS : Stmt { public Expr E; }

sealed class Parser
{
	readonly List<Tok> t = new(); readonly string src; int p;
	static readonly HashSet<string> StmtKw = new(StringComparer.OrdinalIgnoreCase) {
		"SELECT","INSERT","UPDATE","DELETE","TRUNCATE","IF","ELSE","WHILE","BEGIN","END","DECLARE","SET","EXEC","EXECUTE",
		"RETURN","USE","COMMIT","ROLLBACK","BREAK","CONTINUE","CREATE","DROP","GO" };
	static readonly HashSet<string> Reserved = new(StmtKw, StringComparer.OrdinalIgnoreCase) {
		"FROM","WHERE","GROUP","ORDER","HAVING","UNION","INTO","ON","JOIN","INNER","LEFT","RIGHT","FULL","CROSS","OUTER",
		"AND","OR","NOT","AS","WHEN","THEN","CASE","IS","NULL","IN","EXISTS","WITH","VALUES","DISTINCT",
		"TOP","BY","ASC","DESC","ALL","OPTION","EXCEPT","INTERSECT" };

	public Parser(string s) { src = s; Lex(s); }

	void Lex(string s)
	{
		int i = 0, line = 1;
		while (i < s.Length)
		{
			char c = s[i], n = i + 1 < s.Length ? s[i + 1] : '\0';
			if (c == '\n') { line++; i++; continue; }
			if (char.IsWhiteSpace(c)) { i++; continue; }
			if (c == '-' && n == '-') { while (i < s.Length && s[i] != '\n') i++; continue; }
			if (c == '/' && n == '*')
			{
				int depth = 0;
				do
				{
					if (i + 1 >= s.Length) throw new SqlErr(113, "Missing end comment mark '*/'.");
					if (s[i] == '/' && s[i + 1] == '*') { depth++; i += 2; }
					else if (s[i] == '*' && s[i + 1] == '/') { depth--; i += 2; }
					else { if (s[i] == '\n') line++; i++; }
				} while (depth > 0);
				continue;
			}
			var tok = new Tok { Pos = i, Line = line };
			if (c == '\'' || (c is 'N' or 'n' && n == '\''))
			{
				tok.N = c != '\''; if (tok.N) i++;
				var sb = new StringBuilder(); i++;
				while (true)
				{
					if (i >= s.Length) throw new SqlErr(105, $"Unclosed quotation mark after the character string '{sb}'.");
					if (s[i] == '\'') { if (i + 1 < s.Length && s[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; }
					if (s[i] == '\n') line++;
					sb.Append(s[i++]);
				}
				tok.K = TK.Str; tok.S = sb.ToString();
			}
			else if (c == '[' || c == '"')
			{
				char close = c == '[' ? ']' : '"'; var sb = new StringBuilder(); i++;
				while (true)
				{
					if (i >= s.Length) throw new SqlErr(105, $"Unclosed quotation mark after the character string '{sb}'.");
					if (s[i] == close) { if (i + 1 < s.Length && s[i + 1] == close) { sb.Append(close); i += 2; continue; } i++; break; }
					sb.Append(s[i++]);
				}
				tok.K = TK.QId; tok.S = sb.ToString();
			}
			else if (c == '0' && n is 'x' or 'X')
			{
				i += 2; int st = i; while (i < s.Length && Uri.IsHexDigit(s[i])) i++;
				tok.K = TK.Bin; tok.S = s[st..i];
			}
			else if (char.IsDigit(c) || (c == '.' && char.IsDigit(n)))
			{
				int st = i; while (i < s.Length && (char.IsDigit(s[i]) || s[i] == '.')) i++;
				if (i < s.Length && s[i] is 'e' or 'E') { i++; if (i < s.Length && s[i] is '+' or '-') i++; while (i < s.Length && char.IsDigit(s[i])) i++; }
				tok.K = TK.Num; tok.S = s[st..i];
			}
			else if (char.IsLetter(c) || c is '_' or '#' or '@')
			{
				int st = i; while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] is '_' or '#' or '@' or '$')) i++;
				tok.K = c == '@' ? TK.Var : TK.Id; tok.S = s[st..i];
			}
			else
			{
				string two = i + 1 < s.Length ? s.Substring(i, 2) : "";
				tok.K = TK.Op;
				tok.S = two is "<>" or "!=" or "<=" or ">=" or "!<" or "!>" or "+=" or "-=" ? two : c.ToString();
				i += tok.S.Length;
			}
			t.Add(tok);
		}
		t.Add(new Tok { K = TK.End, S = "", Pos = s.Length, Line = line });
	}

	Tok Cur => t[p];
	Tok Peek(int k = 1) => t[Math.Min(p + k, t.Count - 1)];
	bool Is(string kw) => Cur.Is(kw);
	bool Acc(string kw) { if (!Cur.Is(kw)) return false; p++; return true; }
	bool AccOp(string o) { if (!Cur.IsOp(o)) return false; p++; return true; }
	void Exp(string kw) { if (!Acc(kw)) throw Err(); }
	void ExpOp(string o) { if (!AccOp(o)) throw Err(); }
	public SqlErr Err() => new(102, $"Incorrect syntax near '{(Cur.K == TK.End && p > 0 ? t[p - 1].S : Cur.S)}'.");
	bool AtEnd => Cur.K == TK.End || Cur.IsOp(";") || (Cur.K == TK.Id && StmtKw.Contains(Cur.S));
	public bool Done => Cur.K == TK.End;

	string Ident()
	{
		if (Cur.K == TK.QId || (Cur.K == TK.Id && !Reserved.Contains(Cur.S))) return t[p++].S;
		throw Err();
	}
	string VarName() { if (Cur.K != TK.Var) throw Err(); return t[p++].S; }

	public ObjName Name()
	{
		var parts = new List<string>();
		while (true)
		{
			if (AccOp(".")) { parts.Add(""); continue; }
			parts.Add(Ident());
			if (!AccOp(".")) break;
			if (Cur.IsOp(".")) { parts.Add(""); p++; }
		}
		if (parts.Count > 3) throw Err();
		parts.Reverse();
		return new ObjName { Name = parts[0], Schema = parts.Count > 1 ? parts[1] : null, Db = parts.Count > 2 ? parts[2] : null, Text = string.Join(".", parts.AsEnumerable().Reverse()) };
	}

	public TypeSpec Type(bool inCast)
	{
		string name = Ident(); int len = 0; byte prec = 0, scale = 0;
		if (AccOp("("))
		{
			if (Acc("max")) len = -1;
			else
			{
				if (Cur.K != TK.Num) throw Err();
				int a = int.Parse(t[p++].S, CultureInfo.InvariantCulture);
				if (AccOp(",")) { if (Cur.K != TK.Num) throw Err(); prec = (byte)a; scale = byte.Parse(t[p++].S, CultureInfo.InvariantCulture); }
				else if (name.ToLowerInvariant() is "numeric" or "decimal") prec = (byte)a; else len = a;
			}
			ExpOp(")");
		}
		var ts = TypeSpec.Of(name, len, prec, scale);
		if (ts.Len == 0 && ts.Name is "char" or "varchar" or "nchar" or "nvarchar" or "binary" or "varbinary") ts.Len = inCast ? 30 : 1;
		return ts;
	}

	// ---- statements ----
	public List<Stmt> Batch()
	{
		var l = new List<Stmt>();
		while (!Done) { if (AccOp(";")) continue; l.Add(Statement(l.Count == 0)); }
		return l;
	}

	Stmt Statement(bool first = false)
	{
		int line = Cur.Line; var s = Stmt0(first); s.Line = line; return s;
	}

	Stmt Stmt0(bool first)
	{
		if (Cur.K != TK.Id) throw Err();
		switch (Cur.S.ToUpperInvariant())
		{
			case "SELECT": return new SelectS { Q = Query() };
			case "INSERT": return Insert();
			case "UPDATE": return Update();
			case "DELETE":
				{
					p++; var d = new DeleteS(); Acc("FROM"); d.T = Name();
					if (Acc("FROM")) d.From = Sources();
					if (Acc("WHERE")) d.Where = Cond();
					return d;
				}
			case "TRUNCATE": p++; Exp("TABLE"); return new TruncateS { T = Name() };
			case "IF":
				{
					p++; var s = new IfS { Cond = Cond(), Then = Statement() };
					while (AccOp(";")) { }
					if (Acc("ELSE")) s.Else = Statement();
					return s;
				}
			case "WHILE": p++; return new WhileS { Cond = Cond(), Body = Statement() };
			case "BEGIN":
				{
					p++;
					if (Acc("TRAN") || Acc("TRANSACTION")) { if (Cur.K == TK.Var || (Cur.K is TK.Id or TK.QId && !AtEnd)) p++; return new SimpleS { Kind = "BEGINTRAN" }; }
					var b = new BlockS();
					while (!Acc("END")) { if (Done) throw Err(); if (AccOp(";")) continue; b.Body.Add(Statement()); }
					return b;
				}
			case "COMMIT":
			case "ROLLBACK":
				{
					string k = t[p++].S.ToUpperInvariant();
					if (Acc("TRAN") || Acc("TRANSACTION") || Acc("WORK")) { if (Cur.K == TK.Var || (Cur.K is TK.Id or TK.QId && !AtEnd)) p++; }
					return new SimpleS { Kind = k };
				}
			case "BREAK": case "CONTINUE": return new SimpleS { Kind = t[p++].S.ToUpperInvariant() };
			case "USE": p++; return new SimpleS { Kind = "USE", Arg = Ident() };
			case "RETURN": p++; return new ReturnS { E = AtEnd ? null : Expr() };
			case "DECLARE":
				{
					p++; var d = new DeclareS();
					do
					{
						string v = VarName(); Acc("AS");
						// Table and cursor variables end in a syntax error in this stub, while SQL
						// Server accepts both DECLARE @t TABLE (...) and DECLARE @c CURSOR.
						if (Is("TABLE") || Is("CURSOR")) throw Err();
						var ty = Type(false); Expr init = AccOp("=") ? Expr() : null;
						d.Vars.Add((v, ty, init));
					} while (AccOp(","));
					return d;
				}
			case "SET":
				{
					p++;
					if (Cur.K == TK.Var)
					{
						string v = VarName();
						if (AccOp("=")) return new SetS { Var = v, E = Expr() };
						if (Cur.IsOp("+=") || Cur.IsOp("-=")) { string op = t[p++].S[..1]; return new SetS { Var = v, E = new BinX { Op = op, L = new VarX { Name = v }, R = Expr() } }; }
						throw Err();
					}
					string opt = Ident().ToUpperInvariant();
					var obj = opt == "IDENTITY_INSERT" ? Name() : null;
					if (!(Is("ON") || Is("OFF"))) throw Err();
					return new SimpleS { Kind = "SET", Arg = opt, Obj = obj, On = t[p++].Is("ON") };
				}
			case "EXEC": case "EXECUTE": return Exec();
			case "CREATE":
				{
					// After CREATE, only DATABASE, TABLE and PROCEDURE are parsed here. SQL Server
					// also creates views, indexes, functions and other objects, and in this stub
					// those give a syntax error.
					int start = Cur.Pos; p++;
					if (Acc("DATABASE")) return new SimpleS { Kind = "CREATEDB", Arg = Ident() };
					if (Acc("TABLE")) return CreateTable();
					if (Acc("PROC") || Acc("PROCEDURE"))
					{
						if (!first) throw new SqlErr(111, "'CREATE/ALTER PROCEDURE' must be the first statement in a query batch.");
						var cp = new CreateProcS { Name = Name() };
						bool paren = AccOp("(");
						cp.Params = Params();
						if (paren) ExpOp(")");
						Exp("AS");
						cp.Body = new BlockS();
						while (!Done) { if (AccOp(";")) continue; cp.Body.Body.Add(Statement()); }
						cp.Text = src[start..];
						return cp;
					}
					throw Err();
				}
			case "DROP":
				{
					p++; var d = new DropS();
					if (Acc("TABLE")) d.What = "TABLE";
					else if (Acc("PROC") || Acc("PROCEDURE")) d.What = "PROCEDURE";
					else if (Acc("DATABASE")) d.What = "DATABASE";
					else throw Err();
					do d.Names.Add(Name()); while (AccOp(","));
					return d;
				}
		}
		throw Err();
	}

	public List<Param> Params()
	{
		var l = new List<Param>();
		while (Cur.K == TK.Var)
		{
			var pr = new Param { Name = VarName() }; Acc("AS"); pr.T = Type(false);
			if (AccOp("=")) pr.Default = Unary();
			if (Acc("OUTPUT") || Acc("OUT")) pr.Output = true;
			l.Add(pr);
			if (!AccOp(",")) break;
		}
		return l;
	}

	List<string> ColList()
	{
		var l = new List<string>(); ExpOp("(");
		// ASC and DESC on key columns are read and dropped in this stub, while SQL Server builds
		// the key in the order given.
		do { l.Add(Ident()); if (!Acc("ASC")) Acc("DESC"); } while (AccOp(","));
		ExpOp(")"); return l;
	}

	Stmt CreateTable()
	{
		var ct = new CreateTableS { T = Name() }; ExpOp("(");
		do
		{
			if (Acc("CONSTRAINT")) Ident();
			if (Is("PRIMARY") || Is("UNIQUE"))
			{
				bool pk = Acc("PRIMARY"); if (pk) Exp("KEY"); else p++;
				if (!Acc("CLUSTERED")) Acc("NONCLUSTERED");
				ct.Keys.Add((pk, ColList()));
				continue;
			}
			var c = new ColDef { Name = Ident(), T = Type(false) };
			// CLUSTERED and NONCLUSTERED are read and dropped in this stub. A COLLATE name without
			// _CI_ is refused with error 50000, while SQL Server accepts case-sensitive collations
			// on a column.
			while (true)
			{
				if (Acc("IDENTITY"))
				{
					if (AccOp("(")) { c.Seed = (long)Num(); ExpOp(","); c.Incr = (long)Num(); ExpOp(")"); }
					c.Identity = true;
				}
				else if (Acc("NULL")) { }
				else if (Acc("NOT")) { Exp("NULL"); c.NotNull = true; }
				else if (Acc("DEFAULT")) c.Default = Unary();
				else if (Acc("CONSTRAINT")) Ident();
				else if (Acc("PRIMARY")) { Exp("KEY"); c.PK = true; if (!Acc("CLUSTERED")) Acc("NONCLUSTERED"); }
				else if (Acc("UNIQUE")) { c.Unique = true; if (!Acc("CLUSTERED")) Acc("NONCLUSTERED"); }
				else if (Acc("COLLATE")) { if (!Ident().Contains("_CI_", StringComparison.OrdinalIgnoreCase)) throw new SqlErr(50000, "Only case-insensitive collations are supported by this server."); }
				else break;
			}
			ct.Cols.Add(c);
		} while (AccOp(","));
		// The filegroup names after ON and TEXTIMAGE_ON are read and ignored in this stub, while
		// SQL Server stores the table's data on those filegroups.
		ExpOp(")");
		while (Acc("ON") || Acc("TEXTIMAGE_ON")) Ident();
		return ct;
	}

	decimal Num()
	{
		bool neg = AccOp("-");
		if (Cur.K != TK.Num) throw Err();
		var v = decimal.Parse(t[p++].S, NumberStyles.Float, CultureInfo.InvariantCulture);
		return neg ? -v : v;
	}

	Stmt Insert()
	{
		p++;
		if (Is("BULK") && Peek().K is TK.Id or TK.QId && !Peek().Is("VALUES") && !Peek().Is("SELECT"))
		{
			p++; var b = new InsertS { T = Name(), Bulk = new() }; ExpOp("(");
			do { string n = Ident(); var ty = Type(false); if (Acc("COLLATE")) Ident(); b.Bulk.Add((n, ty)); } while (AccOp(","));
			ExpOp(")");
			// The WITH options of INSERT BULK are skipped token by token and not kept in this
			// stub, while SQL Server applies them to the load.
			if (Acc("WITH")) { ExpOp("("); while (!AccOp(")")) { if (Done) throw Err(); p++; } }
			return b;
		}
		var s = new InsertS(); Acc("INTO"); s.T = Name();
		if (Cur.IsOp("(") && !Peek().Is("SELECT")) { s.Cols = new(); ExpOp("("); do s.Cols.Add(Ident()); while (AccOp(",")); ExpOp(")"); }
		if (Acc("VALUES"))
		{
			s.Rows = new();
			do { ExpOp("("); var r = new List<Expr>(); do r.Add(Expr()); while (AccOp(",")); ExpOp(")"); s.Rows.Add(r); } while (AccOp(","));
		}
		else if (Is("SELECT")) s.Q = Query();
		else if (Acc("DEFAULT")) { Exp("VALUES"); s.Rows = new() { new() }; }
		else throw Err();
		return s;
	}

	Stmt Update()
	{
		p++; var u = new UpdateS { T = Name() }; Exp("SET");
		do
		{
			// Assigning to a variable inside UPDATE ... SET gives a syntax error in this stub,
			// though SQL Server allows SET @v = expression there.
			if (Cur.K == TK.Var) throw Err();
			string col = Ident(); while (AccOp(".")) col = Ident();
			ExpOp("="); u.Sets.Add((col, Expr()));
		} while (AccOp(","));
		if (Acc("FROM")) u.From = Sources();
		if (Acc("WHERE")) u.Where = Cond();
		return u;
	}

	Stmt Exec()
	{
		p++; var e = new ExecS();
		if (AccOp("("))
		{
			e.Parts = new();
			do { if (Cur.K is TK.Str or TK.Var) e.Parts.Add(Primary()); else throw Err(); } while (AccOp("+"));
			ExpOp(")"); return e;
		}
		if (Cur.K == TK.Var && Peek().IsOp("=")) { e.RetVar = VarName(); p++; }
		e.Proc = Name();
		if (AtEnd) return e;
		do
		{
			var a = new Arg();
			if (Cur.K == TK.Var && Peek().IsOp("=")) { a.Name = VarName(); p++; }
			if (Acc("DEFAULT")) a.Default = true;
			else if (Cur.K is TK.Id or TK.QId && !Is("NULL")) a.V = new Lit { V = t[p].S, Text = t[p].S, T = TypeSpec.Of("nvarchar", Math.Max(1, t[p++].S.Length)) };
			else a.V = Unary();
			if (Acc("OUTPUT") || Acc("OUT")) a.Output = true;
			e.Args.Add(a);
		} while (AccOp(","));
		return e;
	}

	// ---- queries ----
	public Query Query()
	{
		var q = new Query(); q.Cores.Add(Core());
		// UNION and UNION ALL are the only set operators parsed in this stub. EXCEPT and INTERSECT
		// are reserved words here but give a syntax error, while SQL Server supports both.
		while (Acc("UNION")) { q.All.Add(Acc("ALL")); q.Cores.Add(Core()); }
		if (Acc("ORDER"))
		{
			Exp("BY");
			do { var e = Expr(); bool d = Acc("DESC"); if (!d) Acc("ASC"); q.Order.Add((e, d)); } while (AccOp(","));
		}
		return q;
	}

	Core Core()
	{
		Exp("SELECT"); var c = new Core();
		if (Acc("DISTINCT")) c.Distinct = true; else Acc("ALL");
		if (Acc("TOP"))
		{
			if (AccOp("(")) { c.Top = Expr(); ExpOp(")"); } else c.Top = Primary();
			// TOP ... PERCENT and TOP ... WITH TIES give a syntax error in this stub, though SQL
			// Server supports both forms.
			if (Is("PERCENT") || Is("WITH")) throw Err();
		}
		do c.Items.Add(SelItem()); while (AccOp(","));
		if (Acc("INTO")) c.Into = Name();
		if (Acc("FROM")) c.From = Sources();
		if (Acc("WHERE")) c.Where = Cond();
		if (Acc("GROUP")) { Exp("BY"); do c.Group.Add(Expr()); while (AccOp(",")); }
		if (Acc("HAVING")) c.Having = Cond();
		return c;
	}

	Item SelItem()
	{
		if (Cur.K == TK.Var && Peek().IsOp("=")) { string v = VarName(); p++; return new Item { Var = v, E = Expr() }; }
		if (AccOp("*")) return new Item { E = new StarX() };
		if (Cur.K is TK.Id or TK.QId && Peek().IsOp(".") && Peek(2).IsOp("*")) { var q = Cur.S; p += 3; return new Item { E = new StarX { Qual = q } }; }
		if (Cur.K is TK.QId || (Cur.K == TK.Id && !Reserved.Contains(Cur.S))) if (Peek().IsOp("=")) { string a = t[p].S; p += 2; return new Item { Alias = a, E = Expr() }; }
		var it = new Item { E = Expr() };
		if (Acc("AS")) it.Alias = Alias();
		else if (Cur.K is TK.QId or TK.Str || (Cur.K == TK.Id && !Reserved.Contains(Cur.S))) it.Alias = Alias();
		return it;
	}

	string Alias() { if (Cur.K == TK.Str) return t[p++].S; return Ident(); }

	List<Src> Sources() { var l = new List<Src>(); do l.Add(Source()); while (AccOp(",")); return l; }

	Src Source()
	{
		var s = SourcePrimary();
		while (true)
		{
			string kind;
			if (Acc("JOIN")) kind = "INNER";
			else if (Acc("INNER")) { Exp("JOIN"); kind = "INNER"; }
			else if (Is("LEFT") || Is("RIGHT") || Is("FULL")) { kind = t[p++].S.ToUpperInvariant(); Acc("OUTER"); Exp("JOIN"); }
			else if (Acc("CROSS")) { Exp("JOIN"); kind = "CROSS"; }
			else return s;
			var r = SourcePrimary(); Expr on = null;
			if (kind != "CROSS") { Exp("ON"); on = Cond(); }
			s = new JoinSrc { L = s, R = r, Kind = kind, On = on };
		}
	}

	Src SourcePrimary()
	{
		if (AccOp("("))
		{
			if (Is("SELECT")) { var q = Query(); ExpOp(")"); Acc("AS"); return new DerivedSrc { Q = q, Alias = Ident() }; }
			var s = Source(); ExpOp(")"); return s;
		}
		var ts = new TableSrc { Name = Name() };
		if (Acc("AS")) ts.Alias = Ident();
		else if (Cur.K == TK.QId || (Cur.K == TK.Id && !Reserved.Contains(Cur.S))) ts.Alias = Ident();
		return ts;
	}

	// ---- expressions ----
	public Expr Cond()
	{
		var l = And();
		while (Acc("OR")) l = new BinX { Op = "OR", L = l, R = And() };
		return l;
	}
	Expr And()
	{
		var l = Not();
		while (Acc("AND")) l = new BinX { Op = "AND", L = l, R = Not() };
		return l;
	}
	Expr Not() => Acc("NOT") ? new UnX { Op = "NOT", E = Not() } : Pred();

	Expr Pred()
	{
		if (Acc("EXISTS")) { ExpOp("("); var q = Query(); ExpOp(")"); return new ExistsX { Q = q }; }
		var l = Expr();
		if (Cur.K == TK.Op && Cur.S is "=" or "<>" or "!=" or "<" or ">" or "<=" or ">=" or "!<" or "!>")
			return new BinX { Op = t[p++].S, L = l, R = Expr() };
		if (Acc("IS")) { bool n = Acc("NOT"); Exp("NULL"); return new IsNullX { E = l, Not = n }; }
		bool not = Acc("NOT");
		if (Acc("IN"))
		{
			var x = new InX { E = l, Not = not }; ExpOp("(");
			if (Is("SELECT")) x.Q = Query(); else { x.List = new(); do x.List.Add(Expr()); while (AccOp(",")); }
			ExpOp(")"); return x;
		}
		if (not) throw Err();
		return l;
	}

	public Expr Expr()
	{
		var l = Mul();
		while (Cur.K == TK.Op && Cur.S is "+" or "-" or "&" or "|" or "^") l = new BinX { Op = t[p++].S, L = l, R = Mul() };
		return l;
	}
	Expr Mul()
	{
		var l = Unary();
		while (Cur.K == TK.Op && Cur.S is "*" or "/" or "%") l = new BinX { Op = t[p++].S, L = l, R = Unary() };
		return l;
	}
	Expr Unary()
	{
		if (AccOp("-")) return new UnX { Op = "-", E = Unary() };
		if (AccOp("+")) return Unary();
		if (AccOp("~")) return new UnX { Op = "~", E = Unary() };
		return Primary();
	}

	Expr Primary()
	{
		var c = Cur;
		switch (c.K)
		{
			case TK.Num:
				{
					p++;
					if (c.S.Contains('e') || c.S.Contains('E')) return new Lit { V = double.Parse(c.S, CultureInfo.InvariantCulture), Text = c.S, T = TypeSpec.Of("float") };
					var d = decimal.Parse(c.S, CultureInfo.InvariantCulture);
					if (!c.S.Contains('.') && d <= int.MaxValue) return new Lit { V = (long)d, Text = c.S, T = TypeSpec.Of("int") };
					int sc = c.S.Contains('.') ? c.S.Length - c.S.IndexOf('.') - 1 : 0;
					return new Lit { V = sc == 0 ? (object)(long)d : (double)d, Text = c.S, T = TypeSpec.Of("numeric", 0, (byte)Math.Max(c.S.Count(char.IsDigit), 1), (byte)sc) };
				}
			case TK.Str:
				p++; return new Lit { V = c.S, Text = "'" + c.S.Replace("'", "''") + "'", T = TypeSpec.Of(c.N ? "nvarchar" : "varchar", Math.Max(1, c.S.Length)) };
			case TK.Bin:
				{
					p++; var hex = c.S.Length % 2 == 1 ? "0" + c.S : c.S;
					return new Lit { V = Convert.FromHexString(hex), Text = "X'" + hex + "'", T = TypeSpec.Of("varbinary", Math.Max(1, hex.Length / 2)) };
				}
			case TK.Var: p++; return new VarX { Name = c.S };
			case TK.Op:
				if (c.S == "(")
				{
					p++;
					if (Is("SELECT")) { var q = Query(); ExpOp(")"); return new SubX { Q = q }; }
					var e = Cond(); ExpOp(")"); return e;
				}
				throw Err();
			case TK.Id:
				{
					string u = c.S.ToUpperInvariant();
					if (u == "NULL") { p++; return new Lit { V = null, Text = "NULL" }; }
					if (u == "CASE")
					{
						p++; var cx = new CaseX();
						if (!Is("WHEN")) cx.Op = Expr();
						while (Acc("WHEN")) { var w = Cond(); Exp("THEN"); cx.Whens.Add((w, Expr())); }
						if (cx.Whens.Count == 0) throw Err();
						if (Acc("ELSE")) cx.Else = Expr();
						Exp("END"); return cx;
					}
					if (u == "CAST" && Peek().IsOp("(")) { p += 2; var e = Expr(); Exp("AS"); var ty = Type(true); ExpOp(")"); return new CastX { E = e, T = ty }; }
					// CONVERT with a third, style argument gives a syntax error in this stub,
					// while SQL Server accepts a style number there.
					if (u == "CONVERT" && Peek().IsOp("(")) { p += 2; var ty = Type(true); ExpOp(","); var e = Expr(); if (Cur.IsOp(",")) throw Err(); ExpOp(")"); return new CastX { E = e, T = ty }; }
					if (u == "CURRENT_TIMESTAMP") { p++; return new FnX { Name = "GETDATE" }; }
					if (Reserved.Contains(u)) throw Err();
					if (Peek().IsOp("("))
					{
						p += 2; var f = new FnX { Name = u };
						if (AccOp("*")) f.Star = true;
						else if (!Cur.IsOp(")")) { f.Distinct = Acc("DISTINCT"); do f.Args.Add(Expr()); while (AccOp(",")); }
						ExpOp(")"); return f;
					}
					goto case TK.QId;
				}
			case TK.QId:
				{
					var parts = new List<string> { Ident() };
					while (Cur.IsOp(".") && !Peek().IsOp("*")) { p++; parts.Add(Ident()); }
					return new ColX { Parts = parts.ToArray() };
				}
		}
		throw Err();
	}

	/// <summary>Splits a script into batches on lines holding only GO.</summary>
	public static List<string> SplitGo(string script)
	{
		var l = new List<string>(); var sb = new StringBuilder();
		foreach (var line in script.Replace("\r\n", "\n").Split('\n'))
		{
			if (line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase)) { l.Add(sb.ToString()); sb.Clear(); }
			else sb.Append(line).Append('\n');
		}
		l.Add(sb.ToString());
		return l.Where(b => b.Trim().Length > 0).ToList();
	}
}
