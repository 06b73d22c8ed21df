// SqlServer stand-in: a small working replacement for Microsoft SQL Server, for running the
// project where SQL Server can't be had. It stands for the SQL Server that EmailEngine and
// MelroVex.PdfUtil reach through System.Data.SqlClient (Mono's managed client, TDS 7.4).
//
// It listens for TDS on 127.0.0.1, accepts any SQL login (sign-in is not rebuilt) and runs the
// T-SQL the project sends: the parser and interpreter (Parser.cs, Engine.cs) run control flow,
// variables, procedures, dynamic SQL, # temp tables, transactions and the catalogue
// (sysdatabases, sysobjects, sys.objects, syscomments), and translate every data statement to
// SQLite SQL, handing the data work to SQLite (Microsoft.Data.Sqlite): one SQLite database per
// SQL Server database, in memory or as files in a folder. What it does not support comes back
// as a SQL Server error, never as silent success.
//
//   dotnet run --project stubs/SqlServer -- [--port 14330] [--dir FOLDER] [-d DB] [script.sql ...]
//
// -d DB makes DB (created if missing) the current database for the scripts that follow; each
// script is split into batches on lines holding only GO and run at start. When ready it prints
// "listening on 127.0.0.1:PORT".
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

/// <summary>The databases of the server: name, SQLite location, and a connection that keeps an in-memory one alive.</summary>
static class Server
{
	public static string Dir;
	public static readonly List<Session> Sessions = new();
	static readonly Dictionary<string, string> dbs = new(StringComparer.OrdinalIgnoreCase);
	static readonly Dictionary<string, SqliteConnection> keep = new(StringComparer.OrdinalIgnoreCase);
	static readonly object L = new();
	static int gen;

	public static string Canon(string n) { lock (L) return dbs.Keys.FirstOrDefault(k => k.Equals(n, StringComparison.OrdinalIgnoreCase)); }
	public static string Uri(string n) { lock (L) return dbs.TryGetValue(n, out var u) ? u : null; }
	public static List<string> Names() { lock (L) return dbs.Keys.ToList(); }

	public static SqliteConnection Open(string uri)
	{
		var c = new SqliteConnection("Data Source=" + uri);
		c.Open(); Session.Register(c);
		Session.Run(c.Handle, "PRAGMA read_uncommitted = 1");
		return c;
	}

	static string Location(string name) => Dir == null || name == "tempdb"
		? $"file:tds{++gen}_{System.Uri.EscapeDataString(name)}?mode=memory&cache=shared"
		: new System.Uri(Path.Combine(Dir, name + ".sqlite")).AbsoluteUri + "?cache=shared";

	public static void Init(string dir)
	{
		Dir = dir == null ? null : Path.GetFullPath(dir);
		if (Dir != null) Directory.CreateDirectory(Dir);
		string master = Location("master");
		keep["master"] = Open(master); dbs["master"] = master;
		Catalog(keep["master"]);
		foreach (var r in Session.Run(keep["master"].Handle, "SELECT name FROM sysdatabases WHERE name NOT IN ('master', 'tempdb')"))
			dbs[(string)r[0]] = Location((string)r[0]);
		CreateDatabase("master", true); CreateDatabase("tempdb", true);
	}

	static void Catalog(SqliteConnection c)
	{
		Session.Run(c.Handle, "CREATE TABLE IF NOT EXISTS sysobjects (name nvarchar(128) COLLATE TSQL NOT NULL, id int NOT NULL PRIMARY KEY, xtype char(2) COLLATE TSQL NOT NULL, uid smallint, parent_obj int, crdate datetime, type char(2) COLLATE TSQL NOT NULL)");
		Session.Run(c.Handle, "CREATE TABLE IF NOT EXISTS syscomments (id int NOT NULL, number smallint, colid smallint, text nvarchar(4000) COLLATE TSQL)");
		if (c == keep.GetValueOrDefault("master"))
			Session.Run(c.Handle, "CREATE TABLE IF NOT EXISTS sysdatabases (name nvarchar(128) COLLATE TSQL NOT NULL, dbid smallint, sid varbinary(85), mode smallint, status int, status2 int, crdate datetime, reserved datetime, category int, cmptlevel tinyint, filename nvarchar(260), version smallint)");
	}

	public static void CreateDatabase(string name, bool system = false)
	{
		lock (L)
		{
			if (!system && Canon(name) != null) throw new SqlErr(1801, $"Database '{name}' already exists. Choose a different database name.");
			if (name != "master")
			{
				string loc = Location(name);
				var c = Open(loc); Catalog(c);
				if (Dir == null || name == "tempdb") keep[name] = c; else c.Dispose();
				dbs[name] = loc;
			}
			Session.Run(keep["master"].Handle,
				"INSERT INTO sysdatabases (name, dbid, sid, mode, status, status2, crdate, reserved, category, cmptlevel, filename, version) " +
				"SELECT $n, (SELECT ifnull(max(dbid), 0) + 1 FROM sysdatabases), X'01', 0, 0, 0, $d, $d, 0, 130, $f, 852 WHERE NOT EXISTS (SELECT 1 FROM sysdatabases WHERE name = $n)",
				new() { ["$n"] = name, ["$d"] = DateTime.Now, ["$f"] = Dir == null ? "" : Path.Combine(Dir, name + ".sqlite") });
		}
	}

	public static void DropDatabase(string name)
	{
		lock (L)
		{
			var c = Canon(name) ?? throw new SqlErr(3701, $"Cannot drop the database '{name}', because it does not exist or you do not have permission.");
			if (c is "master" or "tempdb") throw new SqlErr(3708, $"Cannot drop the database '{c}' because it is a system database.");
			lock (Sessions) if (Sessions.Any(s => s.Db.Equals(c, StringComparison.OrdinalIgnoreCase)))
					throw new SqlErr(3702, $"Cannot drop database \"{c}\" because it is currently in use.");
			dbs.Remove(c);
			if (keep.Remove(c, out var k)) k.Dispose();
			Session.Run(keep["master"].Handle, "DELETE FROM sysdatabases WHERE name = $n", new() { ["$n"] = c });
			if (Dir != null) File.Delete(Path.Combine(Dir, c + ".sqlite"));
		}
	}
}

static class Program
{
	static int Main(string[] args)
	{
		int port = 14330; string dir = null; var steps = new List<(bool Db, string Arg)>();
		for (int i = 0; i < args.Length; i++)
		{
			if (args[i] == "--port" && i + 1 < args.Length) port = int.Parse(args[++i]);
			else if (args[i] == "--dir" && i + 1 < args.Length) dir = args[++i];
			else if (args[i] == "-d" && i + 1 < args.Length) steps.Add((true, args[++i]));
			else steps.Add((false, args[i]));
		}
		Server.Init(dir);
		var s = new Session(1);
		foreach (var (isDb, arg) in steps)
		{
			if (isDb)
			{
				if (Server.Canon(arg) == null) Server.CreateDatabase(arg);
				s.Db = Server.Canon(arg);
				continue;
			}
			foreach (var batch in Parser.SplitGo(File.ReadAllText(arg)))
			{
				s.Out = new Tw();
				s.Batch(batch);
				if (s.Out.Errors.Count > 0)
				{
					Console.Error.WriteLine($"{arg}: " + string.Join(Environment.NewLine, s.Out.Errors));
					return 1;
				}
			}
		}
		s.Close();
		var listener = new TcpListener(IPAddress.Loopback, port);
		listener.Start();
		Console.WriteLine($"listening on 127.0.0.1:{port}");
		while (true)
		{
			var c = listener.AcceptTcpClient();
			new Thread(() => new Conn(c).Run()) { IsBackground = true }.Start();
		}
	}
}
