using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using EmailEngine;

namespace MelroVex.Tests
{
	/// <summary>
	/// A company database for one test: stubs/SqlServer started on a free port with the company
	/// schema and the PDF schema, stopped on Dispose.
	/// </summary>
	sealed class PdfDatabase : IDisposable
	{
		public const string Db = "Co";
		public readonly string Server;
		readonly Process server;

		public PdfDatabase()
		{
			string root = AppDomain.CurrentDomain.BaseDirectory;
			while (!Directory.Exists(Path.Combine(root, "stubs/SqlServer"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
			TcpListener free = new TcpListener(IPAddress.Loopback, 0);
			free.Start();
			int port = ((IPEndPoint)free.LocalEndpoint).Port;
			free.Stop();
			server = Process.Start(new ProcessStartInfo("dotnet", string.Format("\"{0}/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll\" --port {1} -d {2} \"{0}/001_EmailEngine/sql/Company.sql\" \"{0}/003_MelroVex/sql/PdfSchema.sql\"", root, port, Db)) { UseShellExecute = false, RedirectStandardOutput = true });
			string line;
			while ((line = server.StandardOutput.ReadLine()) != null && !line.Contains("listening")) { }
			if (line == null) throw new Exception("stubs/SqlServer did not start.");
			new Thread(() => server.StandardOutput.ReadToEnd()) { IsBackground = true }.Start();
			Server = "127.0.0.1," + port;
		}

		public void Exec(string sql, params object[] args)
		{
			using (DatabaseManager dm = new DatabaseManager(Server, Db)) dm.ExecuteNonQueryParams(sql, args);
		}

		public DataTable Table(string sql)
		{
			DataTable dt = new DataTable();
			using (DatabaseManager dm = new DatabaseManager(Server, Db)) dm.ExecuteFill(dt, sql);
			return dt;
		}

		public void Dispose()
		{
			server.Kill();
			server.WaitForExit();
		}
	}
}
