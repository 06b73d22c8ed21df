// Part of the SQL Server stand-in (see Program.cs): the TDS 7.4 protocol. Conn reads the
// client's messages (PRELOGIN, LOGIN7, SQL batch, RPC, BULK LOAD, transaction manager,
// attention) and hands them to its Session; Tw writes the token stream that answers them.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using System.Threading;

namespace SqlServerStandIn;

/// <summary>Token writer: builds one response message.</summary>
sealed class Tw
{
	public static readonly byte[] Coll = { 0x09, 0x04, 0xD0, 0x00, 0x34 };   // SQL_Latin1_General_CP1_CI_AS
	MemoryStream m = new(); BinaryWriter w;
	public bool ErrPending; public List<string> Errors = new();
	public Tw() { w = new BinaryWriter(m); }
	public byte[] Take() { var r = m.ToArray(); m.SetLength(0); return r; }

	void B(int v) => w.Write((byte)v);
	void U16(int v) => w.Write((ushort)v);
	void I32(int v) => w.Write(v);
	void Chars(string s) => w.Write(Encoding.Unicode.GetBytes(s));
	void BVar(string s) { B(s.Length); Chars(s); }
	void USVar(string s) { U16(s.Length); Chars(s); }

	public void Done(int token, long? count, int status = 1, int cmd = 0)
	{
		B(token); U16(status | (count != null ? 0x10 : 0) | (ErrPending ? 0x02 : 0)); U16(cmd); w.Write(count ?? 0L);
		ErrPending = false;
	}
	public void Error(int num, int cls, string msg, string proc, int line, bool info = false)
	{
		string server = Environment.MachineName;
		B(info ? 0xAB : 0xAA); U16(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + server.Length * 2 + 1 + proc.Length * 2 + 4);
		I32(num); B(1); B(cls); USVar(msg); BVar(server); BVar(proc); I32(line);
		if (!info) { ErrPending = true; Errors.Add($"Msg {num}, Level {cls}, Line {line}: {msg}"); }
	}
	public void EnvStr(int type, string nw, string old) { B(0xE3); U16(3 + 2 * (nw.Length + old.Length)); B(type); BVar(nw); BVar(old); }
	public void EnvColl() { B(0xE3); U16(8); B(7); B(5); w.Write(Coll); B(0); }
	public void EnvTran(int type, long id)
	{
		B(0xE3); U16(11); B(type);
		if (type == 8) { B(8); w.Write(id); B(0); } else { B(0); B(8); w.Write(id); }
	}
	public void LoginAck()
	{
		const string name = "Microsoft SQL Server";
		B(0xAD); U16(1 + 4 + 1 + name.Length * 2 + 4); B(1); w.Write(new byte[] { 0x74, 0, 0, 4 }); BVar(name);
		w.Write(new byte[] { 13, 0, 5026 >> 8, 5026 & 0xFF });
	}
	public void ReturnStatus(int v) { B(0x79); I32(v); }
	public void ReturnValue(int ord, string name, TypeSpec t, object v)
	{
		B(0xAC); U16(ord); BVar(name); B(1); I32(0); U16(1); TypeInfo(t, false); Value(t, v);
	}

	/// <summary>One result set: COLMETADATA, ROWs and its DONE (DONEINPROC inside a procedure).</summary>
	public void Result(List<Col> cols, List<object[]> rows, bool inProc, long? count)
	{
		var save = m; m = new MemoryStream(); w = new BinaryWriter(m);
		try
		{
			B(0x81); U16(cols.Count);
			// Every column is sent as nullable, and only the identity flag comes from the column
			// itself, whereas SQL Server takes nullability from the column's definition.
			foreach (var c in cols) { I32(0); U16(0x09 | (c.Identity ? 0x10 : 0)); TypeInfo(c.T, true); BVar(c.Name); }
			foreach (var r in rows) { B(0xD1); for (int i = 0; i < cols.Count; i++) Value(cols[i].T, r[i]); }
			Done(inProc ? 0xFF : 0xFD, count, 1, 0xC1);
			save.Write(m.ToArray());
		}
		finally { m = save; w = new BinaryWriter(m); }
	}

	static int Size(TypeSpec t) => t.Name switch { "tinyint" => 1, "smallint" => 2, "bigint" => 8, _ => 4 };
	static bool Max(TypeSpec t) => t.Len < 0 || t.Len > (t.IsUni ? 4000 : 8000);

	void TypeInfo(TypeSpec t, bool meta)
	{
		// Some types are not sent as themselves: date and smalldatetime go out as 8-byte datetime,
		// money as numeric, and real as 8-byte float, whereas SQL Server sends each in its own TDS
		// type.
		if (t.IsInt) { B(0x26); B(Size(t)); }
		else if (t.Name == "bit") { B(0x68); B(1); }
		else if (t.Name is "float" or "real") { B(0x6D); B(8); }
		else if (t.Name is "datetime" or "smalldatetime" or "date") { B(0x6F); B(8); }
		else if (t.Name is "numeric" or "decimal" or "money") { B(0x6C); B(17); B(t.Prec == 0 ? 38 : t.Prec); B(t.Scale); }
		else if (t.IsLong)
		{
			B(t.Name == "text" ? 0x23 : t.Name == "ntext" ? 0x63 : 0x22); I32(int.MaxValue);
			if (t.Name != "image") w.Write(Coll);
			// For text, ntext and image, the table name in the metadata is always the single part
			// "t", not the table the column came from as in SQL Server.
			if (meta) { B(1); USVar("t"); }
		}
		else if (t.IsBin) { B(0xA5); U16(Max(t) ? 0xFFFF : Math.Max(1, t.Len)); }
		else if (t.IsUni) { B(0xE7); U16(Max(t) ? 0xFFFF : Math.Max(1, t.Len) * 2); w.Write(Coll); }
		else { B(0xA7); U16(Max(t) ? 0xFFFF : Math.Max(1, t.Len)); w.Write(Coll); }
	}

	void Value(TypeSpec t, object v)
	{
		if (t.IsInt || t.Name is "bit" or "float" or "real" or "datetime" or "smalldatetime" or "date" or "numeric" or "decimal" or "money")
		{
			if (v == null) { B(0); return; }
			if (t.IsInt)
			{
				long l = (long)Session.Conv(v, TypeSpec.Of("bigint")); int n = Size(t);
				B(n); w.Write(BitConverter.GetBytes(l), 0, n);
			}
			else if (t.Name == "bit") { B(1); B((long)Session.Conv(v, t) != 0 ? 1 : 0); }
			else if (t.Name is "float" or "real") { B(8); w.Write((double)Session.Conv(v, TypeSpec.Of("float"))); }
			else if (t.Name is "numeric" or "decimal" or "money")
			{
				decimal d = Math.Round(Convert.ToDecimal(v is string s ? Session.Conv(s, TypeSpec.Of("float")) : v, CultureInfo.InvariantCulture), t.Scale, MidpointRounding.AwayFromZero);
				var mag = new BigInteger(Math.Abs(d) * (decimal)Math.Pow(10, t.Scale)).ToByteArray();
				B(17); B(d >= 0 ? 1 : 0); w.Write(mag.Concat(new byte[16]).Take(16).ToArray());
			}
			else
			{
				var d = DateTime.Parse((string)Session.Conv(v, TypeSpec.Of("datetime")), CultureInfo.InvariantCulture);
				B(8); I32((d.Date - new DateTime(1900, 1, 1)).Days);
				w.Write((uint)Math.Min(25919999, Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond)));
			}
			return;
		}
		byte[] b = v == null ? null : t.IsBin ? (v as byte[] ?? Encoding.Latin1.GetBytes(Session.Str(v)))
			: t.IsUni ? Encoding.Unicode.GetBytes(Session.Str(v)) : Encoding.Latin1.GetBytes(Session.Str(v));
		if (t.IsLong)
		{
			if (b == null) { B(0); return; }
			B(16); w.Write(new byte[24]); I32(b.Length); w.Write(b);
		}
		else if (Max(t))
		{
			if (b == null) { w.Write(ulong.MaxValue); return; }
			w.Write((ulong)b.Length);
			if (b.Length > 0) { I32(b.Length); w.Write(b); }
			I32(0);
		}
		else if (b == null) U16(0xFFFF);
		else { U16(b.Length); w.Write(b); }
	}
}

/// <summary>One client connection.</summary>
sealed class Conn
{
	readonly TcpClient tc; readonly NetworkStream ns; int pkt = 4096; Session s; static int spids = 50;
	public Conn(TcpClient c) { tc = c; tc.NoDelay = true; ns = c.GetStream(); }

	public void Run()
	{
		try
		{
			while (true)
			{
				var (type, status, data) = Read();
				if (data == null) break;
				if (type == 0x12) { Send(Prelogin()); continue; }
				if (type == 0x10) { if (!Login(data)) break; continue; }
				if (s == null) break;
				// An attention is acknowledged with a DONE carrying the attention bit, but
				// messages are handled one at a time, so no batch is still running for it to
				// cancel, unlike SQL Server.
				if (type == 6) { var a = new Tw(); a.Done(0xFD, null, 0x20); Send(a.Take()); continue; }
				Handle(type, status, data);
				Send(s.Out.Take());
			}
		}
		catch (IOException) { }
		catch (SocketException) { }
		finally { s?.Close(); tc.Close(); }
	}

	(int, int, byte[]) Read()
	{
		var ms = new MemoryStream(); int type = 0, status = 0; bool first = true;
		while (true)
		{
			var h = ReadN(8); if (h == null) return (0, 0, null);
			var body = ReadN(((h[2] << 8) | h[3]) - 8); if (body == null) return (0, 0, null);
			if (first) { type = h[0]; status = h[1]; first = false; }
			ms.Write(body);
			if ((h[1] & 1) != 0) return (type, status, ms.ToArray());
		}
	}
	byte[] ReadN(int n)
	{
		var b = new byte[n]; int got = 0;
		while (got < n) { int k = ns.Read(b, got, n - got); if (k <= 0) return null; got += k; }
		return b;
	}
	void Send(byte[] data)
	{
		int off = 0; byte id = 1; int spid = s?.Spid ?? 0;
		do
		{
			int n = Math.Min(pkt - 8, data.Length - off);
			var p = new byte[n + 8];
			p[0] = 4; p[1] = (byte)(off + n >= data.Length ? 1 : 0); p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8); p[4] = (byte)(spid >> 8); p[5] = (byte)spid; p[6] = id++;
			Array.Copy(data, off, p, 8, n); ns.Write(p); off += n;
		} while (off < data.Length);
	}

	static byte[] Prelogin()
	{
		// VERSION, ENCRYPTION (not supported), INSTOPT, MARS; then the terminator.
		var opts = new (byte Tok, byte[] Data)[] { (0, new byte[] { 13, 0, 5026 >> 8, 5026 & 0xFF, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (4, new byte[] { 0 }) };
		var ms = new MemoryStream(); int off = opts.Length * 5 + 1;
		foreach (var (tok, d) in opts) { ms.Write(new byte[] { tok, (byte)(off >> 8), (byte)off, 0, (byte)d.Length }); off += d.Length; }
		ms.WriteByte(0xFF);
		foreach (var (_, d) in opts) ms.Write(d);
		return ms.ToArray();
	}

	bool Login(byte[] d)
	{
		string Field(int at) => Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, at), BitConverter.ToUInt16(d, at + 2) * 2);
		int size = BitConverter.ToInt32(d, 8);
		string db = Field(68);
		s = new Session(Interlocked.Increment(ref spids));
		var o = s.Out;
		if (db != "")
		{
			var c = Server.Canon(db);
			if (c == null)
			{
				o.Error(4060, 11, $"Cannot open database \"{db}\" requested by the login. The login failed.", "", 1);
				o.Error(18456, 14, $"Login failed for user '{Field(40)}'.", "", 1);
				o.Done(0xFD, null, 0); Send(o.Take()); return false;
			}
			s.Db = s.LoginDb = c;
		}
		o.EnvStr(1, s.Db, "master"); o.Error(5701, 0, $"Changed database context to '{s.Db}'.", "", 1, true);
		o.EnvColl(); o.EnvStr(2, "us_english", ""); o.Error(5703, 0, "Changed language setting to us_english.", "", 1, true);
		o.LoginAck();
		int newPkt = size is >= 512 and <= 32767 ? size : 4096;
		o.EnvStr(4, newPkt.ToString(CultureInfo.InvariantCulture), pkt.ToString(CultureInfo.InvariantCulture));
		o.Done(0xFD, null, 0);
		Send(o.Take()); pkt = newPkt;
		return true;
	}

	void Handle(int type, int status, byte[] d)
	{
		var o = s.Out;
		try
		{
			if ((status & 0x18) != 0) s.Reset();
			var r = new BinaryReader(new MemoryStream(d));
			if (type is 1 or 3 or 14) r.BaseStream.Position = r.ReadInt32();   // ALL_HEADERS
			switch (type)
			{
				case 1:
					s.Batch(Encoding.Unicode.GetString(d, (int)r.BaseStream.Position, d.Length - (int)r.BaseStream.Position));
					o.Done(0xFD, null, 0);
					break;
				case 3:
					while (true)
					{
						int nl = r.ReadUInt16();
						// Of the procedure IDs a client may send instead of a name, only 10 is
						// run, as sp_executesql; SQL Server also runs others such as sp_prepare
						// and sp_execute, which fail here with error 2812.
						string proc = nl == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : throw new SqlErr(2812, "Could not find stored procedure.")) : Chars(r, nl);
						// The RPC option flags are read and ignored, so options such as recompile
						// have no effect here.
						r.ReadUInt16();
						var args = new List<Arg2>(); var outs = new List<(int, string, TypeSpec)>();
						while (r.BaseStream.Position < d.Length && d[r.BaseStream.Position] is not (0x80 or 0xFF or 0xFE))
						{
							string name = Chars(r, r.ReadByte()); int st = r.ReadByte();
							var (tds, max, t) = ReadType(r, false);
							args.Add(new Arg2(name == "" ? null : name, ReadValue(r, tds, max, t, false), (st & 1) != 0, false));
							if ((st & 1) != 0) outs.Add((args.Count - 1, name, t));
						}
						s.Rpc(proc, args, outs);
						bool more = r.BaseStream.Position < d.Length;
						o.Done(0xFE, null, more ? 1 : 0);
						if (!more) break;
						r.ReadByte();
					}
					break;
				case 7:
					{
						if (r.ReadByte() != 0x81) throw new SqlErr(4804, "The bulk load data did not start with column metadata.");
						var cols = new List<(int Tds, int Max, TypeSpec T)>(); var meta = new List<Col>();
						for (int n = r.ReadUInt16(), i = 0; i < n; i++)
						{
							r.ReadUInt32(); r.ReadUInt16();
							var ti = ReadType(r, true); cols.Add(ti);
							meta.Add(new Col { Name = Chars(r, r.ReadByte()), T = ti.T });
						}
						var rows = new List<object[]>();
						while (r.BaseStream.Position < d.Length && r.ReadByte() == 0xD1)
							rows.Add(cols.Select(c => ReadValue(r, c.Tds, c.Max, c.T, true)).ToArray());
						s.Bulk(meta, rows);
						o.Done(0xFD, rows.Count, 0, 0xC3);
						break;
					}
				case 14:
					{
						int req = r.ReadUInt16();
						// The isolation level and name that follow a begin request are not read,
						// so the level the client asks for is not applied as SQL Server would
						// apply it.
						if (req == 5) s.Begin();
						else if (req is 7 or 8)
						{
							// The transaction name is read and dropped, whereas SQL Server uses a
							// name on a rollback to go back to that savepoint.
							Chars(r, r.ReadByte());
							bool again = r.BaseStream.Position < d.Length && (r.ReadByte() & 1) != 0;
							if (req == 7) s.Commit(); else s.Rollback();
							if (again) s.Begin();
						}
						else throw new SqlErr(50000, $"Transaction manager request {req} is not supported by this server.");
						o.Done(0xFD, null, 0);
						break;
					}
				default: throw new SqlErr(50000, $"TDS message type {type} is not supported by this server.");
			}
		}
		catch (Exception ex)
		{
			if (ex is not SqlErr) Console.Error.WriteLine(ex);
			if (ex is not SqlErr { Sent: true }) o.Error(ex is SqlErr e ? e.Num : 50000, 16, ex is SqlErr ? ex.Message : "Stand-in failure: " + ex.Message, "", 1);
			o.Done(type == 3 ? 0xFE : 0xFD, null, 0);
		}
	}

	static string Chars(BinaryReader r, int n) => Encoding.Unicode.GetString(r.ReadBytes(n * 2));

	/// <summary>Reads a TYPE_INFO (RPC parameter or bulk column).</summary>
	static (int Tds, int Max, TypeSpec T) ReadType(BinaryReader r, bool bulk)
	{
		int tds = r.ReadByte(), max;
		switch (tds)
		{
			case 0x26: max = r.ReadByte(); return (tds, max, TypeSpec.Of(max switch { 1 => "tinyint", 2 => "smallint", 4 => "int", _ => "bigint" }));
			case 0x68: return (tds, r.ReadByte(), TypeSpec.Of("bit"));
			case 0x6D: return (tds, r.ReadByte(), TypeSpec.Of("float"));
			case 0x6F: return (tds, r.ReadByte(), TypeSpec.Of("datetime"));
			case 0x6A: case 0x6C: max = r.ReadByte(); return (tds, max, TypeSpec.Of("numeric", 0, r.ReadByte(), r.ReadByte()));
			case 0xA7: case 0xAF: case 0xE7: case 0xEF: case 0xA5: case 0xAD:
				max = r.ReadUInt16();
				bool uni = tds is 0xE7 or 0xEF, bin = tds is 0xA5 or 0xAD;
				// The client's collation is skipped, so varchar values are read as Latin-1
				// whatever code page that collation names, whereas SQL Server decodes them by that
				// code page.
				if (!bin) r.ReadBytes(5);
				return (tds, max, TypeSpec.Of(bin ? "varbinary" : uni ? "nvarchar" : "varchar", max == 0xFFFF ? -1 : uni ? max / 2 : max));
			case 0x23: case 0x63: case 0x22:
				max = r.ReadInt32();
				if (tds != 0x22) r.ReadBytes(5);
				if (bulk) Chars(r, r.ReadUInt16());
				return (tds, max, TypeSpec.Of(tds == 0x23 ? "text" : tds == 0x63 ? "ntext" : "image"));
		}
		throw new SqlErr(50000, $"TDS data type 0x{tds:X2} is not supported by this server.");
	}

	static object ReadValue(BinaryReader r, int tds, int max, TypeSpec t, bool bulk)
	{
		byte[] b;
		switch (tds)
		{
			case 0x26: case 0x68: case 0x6D: case 0x6F: case 0x6A: case 0x6C:
				{ int n = r.ReadByte(); if (n == 0) return null; b = r.ReadBytes(n); break; }
			case 0x23: case 0x63: case 0x22:
				if (bulk) { int tp = r.ReadByte(); if (tp == 0) return null; r.ReadBytes(tp + 8); b = r.ReadBytes(r.ReadInt32()); }
				else { int n = r.ReadInt32(); if (n == -1) return null; b = r.ReadBytes(n); }
				break;
			default:
				if (max == 0xFFFF)
				{
					ulong total = r.ReadUInt64(); if (total == ulong.MaxValue) return null;
					var ms = new MemoryStream();
					for (int n; (n = r.ReadInt32()) != 0;) ms.Write(r.ReadBytes(n));
					b = ms.ToArray();
				}
				else { int n = r.ReadUInt16(); if (n == 0xFFFF) return null; b = r.ReadBytes(n); }
				break;
		}
		if (t.IsStr) return t.IsUni ? Encoding.Unicode.GetString(b) : Encoding.Latin1.GetString(b);
		if (t.IsBin) return b;
		switch (t.Name)
		{
			case "float": return b.Length == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b);
			case "bit": return (long)b[0];
			case "datetime": return new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddTicks((long)Math.Round(BitConverter.ToUInt32(b, 4) * (TimeSpan.TicksPerSecond / 300.0)));
			case "numeric":
				{
					var mag = (decimal)new BigInteger(b.Skip(1).Append((byte)0).ToArray()) / (decimal)Math.Pow(10, t.Scale);
					return b[0] == 1 ? mag : -mag;
				}
		}
		return b.Length switch { 1 => (long)b[0], 2 => (long)BitConverter.ToInt16(b), 4 => (long)BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) };
	}
}
