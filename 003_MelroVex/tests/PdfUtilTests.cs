using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;
using PdfSharp.Pdf.Content;
using PdfSharp.Pdf.Content.Objects;
using PdfSharp.Pdf.IO;
using Xunit;

namespace MelroVex.Tests
{
	using Util = MelroVex.PdfUtil.Util;

	public class PdfUtilTests
	{
		const string Marker = "!#&@$^%-*+_#";

		sealed class DejaVu : IFontResolver
		{
			public FontResolverInfo ResolveTypeface(string familyName, bool isBold, bool isItalic) { return new FontResolverInfo("DejaVuSans"); }
			public byte[] GetFont(string faceName) { return File.ReadAllBytes("/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"); }
		}

		static PdfUtilTests()
		{
			if (GlobalFontSettings.FontResolver == null) GlobalFontSettings.FontResolver = new DejaVu();
		}

		// A source PDF as the report engine writes it: one page per entry, a text line and the
		// marker line with the document's ID (none for a negative ID, as in old attachments); equal
		// neighbours are one document.
		static byte[] Source(params int[] ids)
		{
			using (PdfDocument doc = new PdfDocument())
			{
				XFont font = new XFont("DejaVu Sans", 12, XFontStyle.Regular, new XPdfFontOptions(PdfFontEncoding.WinAnsi));
				for (int i = 0, n = 1; i < ids.Length; i++, n = i < ids.Length && ids[i] == ids[i - 1] ? n + 1 : 1)
				{
					using (XGraphics g = XGraphics.FromPdfPage(doc.AddPage()))
					{
						g.DrawString("Doc " + Math.Abs(ids[i]) + " page " + n, font, XBrushes.Black, 50, 50);
						if (ids[i] > 0) g.DrawString(Marker + ids[i], font, XBrushes.Black, 50, 70);
					}
				}
				MemoryStream ms = new MemoryStream();
				doc.Save(ms, false);
				return ms.ToArray();
			}
		}

		// Writes the source's pages into path.1, path.2, ... (counts[i] pages each), all sharing
		// its one embedded font.
		static string Files(byte[] source, params int[] counts)
		{
			string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
			PdfDocument src = PdfReader.Open(new MemoryStream(source), PdfDocumentOpenMode.Import);
			for (int f = 0, p = 0; f < counts.Length; f++)
			{
				PdfDocument doc = new PdfDocument();
				for (int i = 0; i < counts[f]; i++) doc.AddPage(src.Pages[p++]);
				doc.Save(path + "." + (f + 1));
			}
			return path;
		}

		// The text lines of the pages, joined with |.
		static string Text(byte[] pdf)
		{
			List<string> lines = new List<string>();
			foreach (PdfPage page in PdfReader.Open(new MemoryStream(pdf), PdfDocumentOpenMode.Import).Pages)
				foreach (COperator op in ContentReader.ReadContent(page).OfType<COperator>())
					if (op.OpCode.OpCodeName == OpCodeName.Tj) lines.Add(((CString)op.Operands[0]).Value);
			return string.Join("|", lines);
		}

		// The fonts of the pages that carry their font program, and all fonts.
		static int[] FontPrograms(byte[] pdf)
		{
			int[] count = new int[2];
			foreach (PdfPage page in PdfReader.Open(new MemoryStream(pdf), PdfDocumentOpenMode.Import).Pages)
			{
				PdfDictionary fonts = page.Resources.Elements.GetDictionary("/Font");
				foreach (string key in fonts.Elements.Keys)
				{
					count[1]++;
					if (fonts.Elements.GetDictionary(key).Elements.GetDictionary("/FontDescriptor").Elements.ContainsKey("/FontFile2")) count[0]++;
				}
			}
			return count;
		}

		static int Count(PdfDatabase db, string sql)
		{
			return db.Table(sql).Rows.Count;
		}

		static Util Pdfs(PdfDatabase db)
		{
			return new Util(db.Server, PdfDatabase.Db, "", "");
		}

		[Fact]
		public void CreateInvoicePDFs_PacksTheFilesIntoTheNewestPDFAndStoresTheFontOnce()
		{
			using (PdfDatabase db = new PdfDatabase())
			{
				db.Exec("INSERT INTO dbo.tblAR_INVOICES (InvoiceNumber) VALUES (1001)");
				db.Exec("INSERT INTO dbo.tblAR_INVOICES (InvoiceNumber) VALUES (1003)");
				string path = Files(Source(1001, 1001, 1002, 1003), 2, 2);
				Pdfs(db).CreateInvoicePDFs(path, 2, "tester");
				Assert.False(File.Exists(path + ".1") || File.Exists(path + ".2"));
				Assert.Equal(1, Count(db, "SELECT FontName FROM dbo.tblAR_Invoices_PDFs_Fonts"));
				// A later run appends to the newest PDF; its new font is stored beside the first.
				string later = Files(Source(1004), 1);
				Pdfs(db).CreateInvoicePDFs(later, 1, "tester");
				DataRow pdf = db.Table("SELECT ID, PageCount, FileSize, DATALENGTH(PDF) AS Size FROM dbo.tblAR_Invoices_PDFs").Rows.Cast<DataRow>().Single();
				Assert.Equal(5, pdf["PageCount"]);
				Assert.Equal(Convert.ToInt32(pdf["Size"]), pdf["FileSize"]);
				Assert.Equal(2, Count(db, "SELECT InvoiceNumber FROM dbo.tblAR_INVOICES WHERE PDFID = " + pdf["ID"]));
				Assert.Equal(2, Count(db, "SELECT FontName FROM dbo.tblAR_Invoices_PDFs_Fonts"));
				byte[] first = Pdfs(db).GetInvoicePDFs(new[] { 1001 });
				Assert.Equal("Doc 1001 page 1|Doc 1001 page 2", Text(first));
				Assert.Equal(new[] { 2, 2 }, FontPrograms(first));
				Assert.Equal("Doc 1004 page 1", Text(Pdfs(db).GetInvoicePDFs(new[] { 1004 })));
			}
		}

		[Fact]
		public void CreateInvoicePDFs_KeepsAnInvoiceTogetherPastThePageLimitAndAcrossFiles()
		{
			using (PdfDatabase db = new PdfDatabase())
			{
				int[] ids = Enumerable.Range(1, 119).Concat(new[] { 500, 500, 500, 501 }).ToArray();
				Pdfs(db).CreateInvoicePDFs(Files(Source(ids), 120, 3), 2, "tester");
				Assert.Equal(new object[] { 122, 1 }, db.Table("SELECT PageCount FROM dbo.tblAR_Invoices_PDFs ORDER BY ID").Rows.Cast<DataRow>().Select(r => r[0]));
				Assert.Equal("Doc 500 page 1|Doc 500 page 2|Doc 500 page 3", Text(Pdfs(db).GetInvoicePDFs(new[] { 500 })));
				Assert.Equal("Doc 501 page 1", Text(Pdfs(db).GetInvoicePDFs(new[] { 501 })));
			}
		}

		[Fact]
		public void CreateInvoiceAndPayCheckPDFs_AFullFileTakesTheRestOfItsLastDocumentFromTheNextFile()
		{
			using (PdfDatabase db = new PdfDatabase())
			{
				// path.1 fills the combined PDF to the limit (121 pages) ending with pages 1-2 of 500;
				// path.2 holds its page 3 and then 501.
				byte[] source = Source(Enumerable.Range(1, 119).Concat(new[] { 500, 500, 500, 501 }).ToArray());
				Pdfs(db).CreateInvoicePDFs(Files(source, 121, 2), 2, "tester");
				Pdfs(db).CreatePayCheckPDFs(Files(source, 121, 2), 6002, 2, "tester");
				foreach (string table in new[] { "tblAR_Invoices_PDFs", "tblPAY_Checks_PDFs" })
					Assert.Equal(new object[] { 122, 1 }, db.Table("SELECT PageCount FROM dbo." + table + " ORDER BY ID").Rows.Cast<DataRow>().Select(r => r[0]));
				Assert.Equal(1, Count(db, "SELECT ID FROM dbo.tblAR_Invoices_PDFs_Invoices WHERE InvoiceNumber = 500"));
				Assert.Equal(1, Count(db, "SELECT ID FROM dbo.tblPAY_Checks_PDFs_Checks WHERE CheckLogID = 500"));
				Assert.Equal("Doc 500 page 1|Doc 500 page 2|Doc 500 page 3", Text(Pdfs(db).GetInvoicePDFs(new[] { 500 })));
				Assert.Equal("Doc 500 page 1|Doc 500 page 2|Doc 500 page 3", Text(Pdfs(db).GetPayCheckPDF(500)));
				Assert.Equal("Doc 501 page 1", Text(Pdfs(db).GetInvoicePDFs(new[] { 501 })));
				Assert.Equal("Doc 501 page 1", Text(Pdfs(db).GetPayCheckPDF(501)));
			}
		}

		[Fact]
		public void CreateInvoicePDFs_StopsAtAPageWithoutMarker()
		{
			using (PdfDatabase db = new PdfDatabase())
			{
				string path = Files(Source(1001, -1002), 2);
				Exception e = Assert.Throws<Exception>(() => Pdfs(db).CreateInvoicePDFs(path, 1, "tester"));
				Assert.Equal("Specified PDF is missing InvoiceNumber on page 2.", e.Message);
				Assert.True(File.Exists(path + ".1"));
				File.Delete(path + ".1");
				Assert.Equal(0, Count(db, "SELECT ID FROM dbo.tblAR_Invoices_PDFs"));
			}
		}

		[Fact]
		public void ConvertInvoicePDFs_PacksTheOldInvoiceAttachmentsAndRemovesThem()
		{
			using (PdfDatabase db = new PdfDatabase())
			{
				db.Exec("INSERT INTO dbo.tblAR_Invoices_Attachments (InvoiceNumber, FileName, FileExtension, Attachment, OriginalFileSize, IsInvoice) VALUES (2001, 'a', 'pdf', @A, 0, 1), (2002, 'b', 'pdf', @B, 0, 1), (2001, 'note', 'txt', @C, 0, 0)",
					"@A", Source(-2001, -2001), "@B", Source(-2002), "@C", new byte[] { 1, 2 });
				Assert.Equal(2, Pdfs(db).ConvertInvoicePDFs());
				Assert.Equal("note", db.Table("SELECT FileName FROM dbo.tblAR_Invoices_Attachments").Rows.Cast<DataRow>().Single()[0]);
				Assert.Equal(2, Count(db, "SELECT FontName FROM dbo.tblAR_Invoices_PDFs_Fonts"));
				byte[] both = Pdfs(db).GetInvoicePDFs(new[] { 2002, 2001 });
				Assert.Equal("Doc 2001 page 1|Doc 2001 page 2|Doc 2002 page 1", Text(both));
				Assert.Equal(new[] { 3, 3 }, FontPrograms(both));
				Exception e = Assert.Throws<Exception>(() => Pdfs(db).ConvertInvoicePDFs());
				Assert.Equal("No existing PDFs available to convert.", e.Message);
			}
		}

		[Fact]
		public void ConvertInvoicePDFs_RollsBackWhenAnAttachmentIsNoPDF()
		{
			using (PdfDatabase db = new PdfDatabase())
			{
				db.Exec("INSERT INTO dbo.tblAR_Invoices_Attachments (InvoiceNumber, FileName, FileExtension, Attachment, OriginalFileSize, IsInvoice) VALUES (2001, 'a', 'pdf', @A, 0, 1), (2002, 'b', 'pdf', @B, 0, 1)",
					"@A", Source(-2001), "@B", new byte[] { 1, 2, 3 });
				Assert.ThrowsAny<Exception>(() => Pdfs(db).ConvertInvoicePDFs());
				Assert.Equal(2, Count(db, "SELECT InvoiceNumber FROM dbo.tblAR_Invoices_Attachments WHERE IsInvoice = 1"));
				Assert.Equal(0, Count(db, "SELECT ID FROM dbo.tblAR_Invoices_PDFs"));
			}
		}

		[Fact]
		public void GetInvoicePDFs_GivesOneOrSeveralInvoicesAndRefusesUnknownOnes()
		{
			using (PdfDatabase db = new PdfDatabase())
			{
				Pdfs(db).CreateInvoicePDFs(Files(Source(1001, 1002, 1003, 1003), 4), 1, "tester");
				Assert.Equal("Doc 1002 page 1", Text(Pdfs(db).GetInvoicePDFs(new[] { 1002 })));
				Assert.Equal("Doc 1001 page 1|Doc 1003 page 1|Doc 1003 page 2", Text(Pdfs(db).GetInvoicePDFs(new[] { 1003, 1001 })));
				Assert.Equal("Doc 1001 page 1", Text(Pdfs(db).GetInvoicePDFs(new[] { 1001, 999 }, true)));
				Assert.Equal("No PDF associated for InvoiceNumber 999.", Assert.Throws<Exception>(() => Pdfs(db).GetInvoicePDFs(new[] { 1001, 999 })).Message);
				Assert.Equal("No PDF associated for InvoiceNumber 999.", Assert.Throws<Exception>(() => Pdfs(db).GetInvoicePDFs(new[] { 999 })).Message);
			}
		}

		[Fact]
		public void GetInvoicePDFsNoFonts_GivesThePagesWithoutFontPrograms()
		{
			using (PdfDatabase db = new PdfDatabase())
			{
				Pdfs(db).CreateInvoicePDFs(Files(Source(1001, 1002, 1003), 3), 1, "tester");
				byte[] pdf = Pdfs(db).GetInvoicePDFsNoFonts(new[] { 1003, 1001 });
				Assert.Equal("Doc 1001 page 1|Doc 1003 page 1", Text(pdf));
				Assert.Equal(new[] { 0, 2 }, FontPrograms(pdf));
				Assert.Equal(new[] { 0, 1 }, FontPrograms(Pdfs(db).GetInvoicePDFsNoFonts(new[] { 1002 })));
			}
		}

		[Fact]
		public void CreatePayCheckPDFs_ThenGetEachCheckWithOrWithoutFonts()
		{
			using (PdfDatabase db = new PdfDatabase())
			{
				string path = Files(Source(7001, 7001, 7002), 3);
				Pdfs(db).CreatePayCheckPDFs(path, 55, 1, "tester");
				Assert.False(File.Exists(path + ".1"));
				Assert.Equal(2, Count(db, "SELECT CheckLogID FROM dbo.tblPAY_Checks_PDFs_Checks WHERE BatchID = 55"));
				byte[] check = Pdfs(db).GetPayCheckPDF(7001);
				Assert.Equal("Doc 7001 page 1|Doc 7001 page 2", Text(check));
				Assert.Equal(new[] { 2, 2 }, FontPrograms(check));
				byte[] noFonts = Pdfs(db).GetPayCheckPDFNoFonts(7002);
				Assert.Equal("Doc 7002 page 1", Text(noFonts));
				Assert.Equal(new[] { 0, 1 }, FontPrograms(noFonts));
				Assert.Equal("No PDF associated with this CheckLogID.", Assert.Throws<Exception>(() => Pdfs(db).GetPayCheckPDF(999)).Message);
			}
		}

		[Fact]
		public void ConvertPayCheckPDFs_PacksEachBatchsOldAttachments()
		{
			using (PdfDatabase db = new PdfDatabase())
			{
				db.Exec("INSERT INTO dbo.tblPAY_CHECKS (CheckLogID, BatchLogID) VALUES (8001, 1), (8002, 1), (8003, 2)");
				db.Exec("INSERT INTO dbo.tblPAY_CHECKS_Attachments (CheckLogID, Attachment) VALUES (8001, @A), (8003, @B)", "@A", Source(-8001), "@B", Source(-8003, -8003));
				Assert.Equal(2, Pdfs(db).ConvertPayCheckPDFs());
				Assert.Equal(0, Count(db, "SELECT CheckLogID FROM dbo.tblPAY_CHECKS_Attachments"));
				Assert.Equal("Doc 8003 page 1|Doc 8003 page 2", Text(Pdfs(db).GetPayCheckPDF(8003)));
				Assert.Equal("Doc 8001 page 1", Text(Pdfs(db).GetPayCheckPDF(8001)));
				Assert.Equal("No existing PDFs available to convert.", Assert.Throws<Exception>(() => Pdfs(db).ConvertPayCheckPDFs()).Message);
			}
		}

		[Fact]
		public void CreateW2PDFs_ThenGetEachW2()
		{
			using (PdfDatabase db = new PdfDatabase())
			{
				string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
				File.WriteAllBytes(path, Source(9001, 9002, 9002));
				Pdfs(db).CreateW2PDFs(path, "tester");
				Assert.False(File.Exists(path));
				byte[] w2 = Pdfs(db).GetW2PDF(9002);
				Assert.Equal("Doc 9002 page 1|Doc 9002 page 2", Text(w2));
				Assert.Equal(new[] { 2, 2 }, FontPrograms(w2));
				Assert.Equal("No PDF associated for W2 ID 999.", Assert.Throws<Exception>(() => Pdfs(db).GetW2PDF(999)).Message);
			}
		}

		[Fact]
		public void ConvertW2PDFs_PacksTheOldAttachmentsAndRemovesThem()
		{
			using (PdfDatabase db = new PdfDatabase())
			{
				db.Exec("INSERT INTO dbo.tblPAY_Employees_W2_Attachments (W2ID, Attachment) VALUES (9101, @A), (9102, @B)", "@A", Source(-9101), "@B", Source(-9102));
				Assert.Equal(2, Pdfs(db).ConvertW2PDFs());
				Assert.Equal(0, Count(db, "SELECT W2ID FROM dbo.tblPAY_Employees_W2_Attachments"));
				Assert.Equal("Doc 9102 page 1", Text(Pdfs(db).GetW2PDF(9102)));
			}
		}

		[Fact]
		public void EncodeDecode_RoundTripAndFallBackToTheRawBytes()
		{
			byte[] data = System.Text.Encoding.ASCII.GetBytes("%PDF-1.4 invoice invoice invoice");
			byte[] encoded = Util.Encode(data);
			Assert.NotEqual(data, encoded);
			Assert.Equal(data, Util.Decode(encoded).ToArray());
			Assert.Equal(encoded, Util.Encode(new MemoryStream(data)));
			string file = Path.GetTempFileName();
			Util.Decode(encoded, file);
			Assert.Equal(data, File.ReadAllBytes(file));
			Assert.Equal(data, Util.Decode(data).ToArray());
			Util.Decode(data, file);
			Assert.Equal(data, File.ReadAllBytes(file));
			File.Delete(file);
		}
	}
}
