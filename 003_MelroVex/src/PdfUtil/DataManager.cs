/*
 * Wraps one database connection with methods for three parallel kinds of document (pay checks,
 * invoices and W2s), each backed by an attachments table, a PDFs table, a fonts table and stored
 * procedures. Every call goes through the single DatabaseManager opened in the constructor, so
 * temp tables and transactions created by one method are visible to later calls on the same
 * instance. The usual pattern is to create a temp table, bulk-load ids into it, then run a query
 * or procedure that reads it. Scalar results pass through IsBlank so that null, DBNull or empty
 * strings become a chosen default before being cast. The instance owns the connection and releases
 * it in Dispose.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;

namespace MelroVex.PdfUtil
{
    internal class DataManager : IDataManager, IDisposable
    {
        /// <summary>
        /// The one connection shared by every method; temp tables and transactions exist only for
        /// its session.
        /// </summary>
        private DatabaseManager dm;

        /// <summary>
        /// Opens the connection at once and throws if Connect reports failure, so a constructed
        /// instance always has a connection. User name and password default to empty strings and
        /// are passed on unchanged.
        /// </summary>
        public DataManager(string ServerName, string DatabaseName, string UserName = "", string Password = "")
        {
            dm = new DatabaseManager(ServerName, DatabaseName, UserName, Password);
            if (!dm.Connect()) { throw new Exception("Could not connect to SQL server."); }
        }

        #region Pay Check PDFs

        public bool DoesPayCheckPDFTableExist()
        {
            string sql = "SELECT Count(*) FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[tblPAY_Checks_PDFs]') AND type IN (N'U')";
            // COUNT(*) yields an int, so unboxing to int is valid; a null or DBNull result counts
            // as 0, meaning the table is absent.
            return (int)this.IsBlank(dm.ExecuteScalar(sql), 0) > 0;
        }

        public DataTable SelectBatchesThatHavePDFs()
        {
            DataTable dt = new DataTable();
            // Any exception during the query is discarded, so callers get whatever rows were
            // filled, possibly none, and cannot tell a failure from a batch list with no
            // attachments.
            try
            {
                // Grouping by BatchLogID returns each batch once, however many of its checks have
                // attachments.
                string sql = "SELECT chks.BatchLogID FROM dbo.tblPAY_CHECKS AS chks INNER JOIN dbo.tblPAY_CHECKS_Attachments AS att ON chks.CheckLogID = att.CheckLogID GROUP BY chks.BatchLogID ORDER BY chks.BatchLogID";
                dm.ExecuteFill(dt, sql);
            }
            catch { }
            return dt;
        }

        public int CountOfOldPayCheckPDFs()
        {
            string sql = "SELECT COUNT(*) FROM dbo.tblPAY_CHECKS_Attachments";
            return (int)this.IsBlank(dm.ExecuteScalar(sql), 0);
        }

        /// <summary>
        /// Reads only the first row returned by the procedure and throws when it returns none.
        /// </summary>
        public PdfDataRow SelectPayCheckPDFChunk(int CheckLogID)
        {
            DataTable dt = new DataTable();
            dm.ExecuteSPFill(dt, "PAY_Checks_PDF_Select", "@CheckLogID", CheckLogID);
            if (dt.Rows.Count == 0)
            {
                throw new Exception("No PDF associated with this CheckLogID.");
            }
            // The PDF column must be non-null binary and both page columns ints, or the casts
            // throw.
            return new PdfDataRow(0, (byte[])dt.Rows[0]["PDF"], CheckLogID, (int)dt.Rows[0]["PageNumber"], (int)dt.Rows[0]["PageCount"]);
        }

        public DataTable SelectPayCheckPDFFonts(string FontsUsed)
        {
            DataTable dt = new DataTable();
            // Each font name is wrapped in single quotes, with inner quotes doubled, and searched
            // for inside @FontsUsed. For example, Arial matches only if 'Arial' appears in
            // @FontsUsed, so 'Arial Bold' does not match it, and O'Brien is searched as
            // 'O''Brien'. The caller must therefore pass names in that quoted form.
            dm.ExecuteFillParams(dt, "SELECT Font,FontName FROM dbo.tblPAY_CHECKS_PDFs_Fonts WHERE CHARINDEX(N'''' + REPLACE(FontName,N'''',N'''''') + N'''', @FontsUsed) > 0", "@FontsUsed", FontsUsed);
            return dt;
        }

        public DataTable SelectAllPayCheckPDFFonts()
        {
            DataTable dt = new DataTable();
            dm.ExecuteFill(dt, "SELECT Font,FontName FROM dbo.tblPAY_CHECKS_PDFs_Fonts");
            return dt;
        }

        public DataTable SelectExistingPayCheckPDF()
        {
            DataTable dt = new DataTable();
            // Returns at most one row, the one with the highest ID, or an empty table when the
            // PDFs table has no rows.
            dm.ExecuteFill(dt, "SELECT TOP 1 ID,PDF,PageCount FROM dbo.tblPAY_Checks_PDFs ORDER BY ID DESC");
            return dt;
        }

        public DataTable SelectCheckLogIDsForBatch(int BatchID)
        {
            DataTable dt = new DataTable();
            dm.ExecuteFillParams(dt, "SELECT CheckLogID FROM dbo.tblPAY_CHECKS WHERE BatchLogID = @BatchLogID", "@BatchLogID", BatchID);
            return dt;
        }

        public byte[] SelectOldPayCheckPDF(int CheckLogID)
        {
            // The CheckLogID is handed to ExecuteScalar as a separate argument next to a {0}
            // placeholder. A missing row or a NULL attachment returns null instead of throwing.
            return (byte[])IsBlank(dm.ExecuteScalar("SELECT Attachment FROM dbo.tblPAY_CHECKS_Attachments WHERE CheckLogID = {0}", CheckLogID), null);
        }

        public void DeleteOldPDFsInBatch(int BatchID)
        {
            // The join limits the delete to attachment rows whose check belongs to the given
            // batch; only the attachments table loses rows.
            dm.ExecuteNonQuery("DELETE att FROM dbo.tblPAY_CHECKS AS chks INNER JOIN dbo.tblPAY_CHECKS_Attachments AS att ON chks.CheckLogID = att.CheckLogID WHERE chks.BatchLogID = " + BatchID);
        }

        public void InsertPayCheckPDFFont(byte[] FontData, string FontName)
        {
            // FontSize stores the byte length of the font data, not a point size. For example, a
            // 40,000-byte font stores 40000.
            dm.ExecuteNonQueryParams("INSERT dbo.tblPAY_CHECKS_PDFs_Fonts (Font,FontName,FontSize) VALUES (@Font,@FontName," + FontData.Length.ToString() + ")",
                                        "@Font", FontData, "@FontName", FontName);
        }

        public void UpdatePayCheckPDFFont(byte[] FontData, string FontName)
        {
            // Matches on FontName, so every row with that name is overwritten, and nothing changes
            // when the name is absent.
            dm.ExecuteNonQueryParams("UPDATE dbo.tblPAY_CHECKS_PDFs_Fonts SET Font = @Font,FontSize = " + FontData.Length.ToString() + " WHERE FontName = @FontName",
                                        "@Font", FontData, "@FontName", FontName);
        }

        /// <summary>
        /// A local temp table is visible only to this connection's session. The existence check
        /// makes the method repeatable: a second call empties the rows left by the first instead of
        /// failing on CREATE.
        /// </summary>
        public void CreateCheckLogIDTempTable()
        {
            if ((int)IsBlank(dm.ExecuteScalar("SELECT CASE WHEN object_id('tempdb..#CheckLogIDs') IS NOT NULL THEN 1 ELSE 0 END"), 0) == 1)
            {
                dm.ExecuteNonQuery("TRUNCATE TABLE #CheckLogIDs");
            }
            else
            {
                dm.ExecuteNonQuery("CREATE TABLE #CheckLogIDs ([CheckLogID] [int] NOT NULL)");
            }
        }

        /// <summary>
        /// The table must already exist on this connection, so call CreateCheckLogIDTempTable
        /// first. The DataTable's columns must fit the single int CheckLogID column.
        /// </summary>
        public void FillCheckLogIDTempTable(DataTable CheckLogIDs)
        {
            dm.BulkInsert(CheckLogIDs, "#CheckLogIDs");
        }

        public int InsertPayCheckPDF(byte[] PDF, int PageCount, int BatchID, string UserAdded)
        {
            object obj = dm.ExecuteSPScalar("PAY_Checks_PDF_Insert", "@PDF", PDF, "@PageCount", PageCount, "@BatchID", BatchID, "@UserAdded", UserAdded);
            // Returns -1 when the procedure yields no value or NULL, so callers can test for a
            // missing new ID.
            return (int)IsBlank(obj, -1);
        }

        /// <summary>
        /// SessionID defaults to -1 when the caller has no session to pass; the procedure's result
        /// is returned with -1 for a missing value.
        /// </summary>
        public int UpdatePayCheckPDF(byte[] PDF, int PageCount, int BatchID, int PDFID, int SessionPageCount, string UserAdded, int SessionID = -1)
        {
            object obj = dm.ExecuteSPScalar("PAY_Checks_PDF_Update",
                "@PDFID", PDFID,
                "@PDF", PDF,
                "PDFPageCount", PageCount,
                "@SessionPageCount", SessionPageCount,
                "@BatchID", BatchID,
                "@UserAdded", UserAdded,
                "@SessionID", SessionID);
            return (int)IsBlank(obj, -1);
        }
        #endregion

        #region Invoice PDFs

        public bool DoesInvoicePDFTableExist()
        {
            string sql = "SELECT COUNT(*) FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[tblAR_Invoices_PDFs]') AND type IN (N'U')";
            return (int)this.IsBlank(dm.ExecuteScalar(sql), 0) > 0;
        }

        public int CountOfOldInvoicePDFs()
        {
            string sql = "SELECT COUNT(*) FROM dbo.tblAR_Invoices_Attachments WHERE IsInvoice = 1";
            return (int)this.IsBlank(dm.ExecuteScalar(sql), 0);
        }

        /// <summary>
        /// Loads the requested numbers into #InvoiceNumbers, then calls a procedure with no
        /// parameters, so its input reaches it only through that temp table on this connection. The
        /// procedure must return two result sets: PDFs (ID, PDF) and per-invoice rows
        /// (InvoiceNumber, PDFID, PageNumber, PageCount). These rows are nested into one PdfDataRow
        /// per PDF.
        /// </summary>
        public List<PdfDataRow> SelectInvoicePDFChunks(int[] InvoiceNumbers, bool IgnoreInvalidInvoices = false)
        {
            List<PdfDataRow> list = new List<PdfDataRow>();

            //create invoice number table
            DataTable InvoiceNumberTable = new DataTable();
            // The column is an int, matching the temp table's single InvoiceNumber column, so the
            // bulk insert lines up.
            InvoiceNumberTable.Columns.Add("InvoiceNumber", typeof(int));
            foreach (int InvoiceNumber in InvoiceNumbers) { InvoiceNumberTable.Rows.Add(InvoiceNumber); }

            //1. create temp table
            this.CreateInvoiceNumberTempTable();

            //2. fill temp table
            this.FillInvoiceNumberTempTable(InvoiceNumberTable);

            //3. use stored procedure
            DataSet ds = new DataSet();
            dm.ExecuteSPFill(ds, "AR_Invoices_PDF_Select_Multi");
            // Anything other than exactly two result sets is rejected before the tables are
            // indexed.
            if (ds.Tables.Count != 2) { throw new Exception("AR_Invoices_PDF_Select_Multi failed to return a proper dataset."); }
            ds.Tables[0].TableName = "PDFs"; ds.Tables[1].TableName = "InvSes";

            //exception if any invoice not found unless IgnoreInvalidInvoices is set to true
            if (!IgnoreInvalidInvoices)
            {
                DataTable dt1 = ds.Tables[1];
                // Every requested number must appear in the second result set. For example, a
                // request for {101, 102} that returns rows only for 101 throws on 102. Duplicate
                // requested numbers are simply checked twice.
                foreach (int InvNum in InvoiceNumbers)
                {
                    bool exists = false;
                    foreach (DataRow dr in dt1.Rows)
                    {
                        if ((int)dr["InvoiceNumber"] == InvNum) { exists = true; break; }
                    }
                    if (!exists) { throw new Exception("No PDF associated for InvoiceNumber " + InvNum.ToString() + "."); }
                }
            }

            // By default the relation also adds a unique constraint on PDFs.ID and a foreign key
            // on InvSes.PDFID. A child row whose PDFID has no parent, or a repeated parent ID,
            // makes this line throw.
            ds.Relations.Add(new DataRelation("PDFs", ds.Tables[0].Columns["ID"], ds.Tables[1].Columns["PDFID"]));

            DataTable dt = ds.Tables[0];
            foreach (DataRow dr in dt.Rows)
            {
                PdfDataRow pdr = new PdfDataRow((int)dr["ID"], (byte[])dr["PDF"]);
                // Gives the invoice rows that point at this PDF; a PDF with no matching rows gets
                // an empty Details list.
                DataRow[] InvSes = dr.GetChildRows(ds.Relations[0]);
                foreach (DataRow dr1 in InvSes)
                {
                    pdr.Details.Add(new PdfDetailRow() { ID = (int)dr1["InvoiceNumber"], PageCount = (int)dr1["PageCount"], PageNumber = (int)dr1["PageNumber"] });
                }
                list.Add(pdr);
            }

            return list;
        }

        /// <summary>
        /// The single-invoice version uses its own procedure, takes the first row only, and throws
        /// when none is found.
        /// </summary>
        public PdfDataRow SelectInvoicePDFChunk(int InvoiceNumber)
        {
            DataTable dt = new DataTable();
            dm.ExecuteSPFill(dt, "AR_Invoices_PDF_Select", "@InvoiceNumber", InvoiceNumber);
            if (dt.Rows.Count == 0)
            {
                throw new Exception("No PDF associated for InvoiceNumber " + InvoiceNumber + ".");
            }
            return new PdfDataRow(0, (byte[])dt.Rows[0]["PDF"], InvoiceNumber, (int)dt.Rows[0]["PageNumber"], (int)dt.Rows[0]["PageCount"]);
        }

        public DataTable SelectInvoicePDFFonts(string FontsUsed)
        {
            DataTable dt = new DataTable();
            dm.ExecuteFillParams(dt, "SELECT Font,FontName FROM dbo.tblAR_Invoices_PDFs_Fonts WHERE CHARINDEX(N'''' + REPLACE(FontName,N'''',N'''''') + N'''', @FontsUsed) > 0", "@FontsUsed", FontsUsed);
            return dt;
        }

        public DataTable SelectAllInvoicePDFFonts()
        {
            DataTable dt = new DataTable();
            dm.ExecuteFill(dt, "SELECT Font,FontName FROM dbo.tblAR_Invoices_PDFs_Fonts");
            return dt;
        }

        public DataTable SelectExistingInvoicePDF()
        {
            DataTable dt = new DataTable();
            dm.ExecuteFill(dt, "SELECT TOP 1 ID,PDF,PageCount FROM dbo.tblAR_Invoices_PDFs ORDER BY ID DESC");
            return dt;
        }

        public DataTable SelectOldInvoicePDFs(int Amount)
        {
            DataTable dt = new DataTable();
            // Amount is placed directly into TOP, so it must be non-negative. No ORDER BY is
            // given, so which rows come back is not fixed.
            dm.ExecuteFill(dt, "SELECT TOP " + Amount + " InvoiceNumber,Attachment FROM dbo.tblAR_Invoices_Attachments WHERE IsInvoice = 1");
            return dt;
        }

        public void DeleteOldInvoicePDF(int InvoiceNumber)
        {
            // Only rows flagged IsInvoice = 1 are removed, the same filter that the count and
            // select use.
            dm.ExecuteNonQuery("DELETE dbo.tblAR_Invoices_Attachments WHERE InvoiceNumber = {0} AND IsInvoice = 1", InvoiceNumber);
        }

        public void InsertInvoicePDFFont(byte[] FontData, string FontName)
        {
            dm.ExecuteNonQueryParams("INSERT dbo.tblAR_Invoices_PDFs_Fonts (Font,FontName,FontSize) VALUES (@Font,@FontName," + FontData.Length.ToString() + ")",
                                        "@Font", FontData, "@FontName", FontName);
        }

        public void UpdateInvoicePDFFont(byte[] FontData, string FontName)
        {
            dm.ExecuteNonQueryParams("UPDATE dbo.tblAR_Invoices_PDFs_Fonts SET Font = @Font,FontSize = " + FontData.Length.ToString() + " WHERE FontName = @FontName",
                                        "@Font", FontData, "@FontName", FontName);
        }

        /// <summary>
        /// Works like the check-log version: it truncates #InvoiceNumbers if this session already
        /// has it and otherwise creates it, so SelectInvoicePDFChunks can be called repeatedly on
        /// one instance.
        /// </summary>
        public void CreateInvoiceNumberTempTable()
        {
            if ((int)IsBlank(dm.ExecuteScalar("SELECT CASE WHEN object_id('tempdb..#InvoiceNumbers') IS NOT NULL THEN 1 ELSE 0 END"), 0) == 1)
            {
                dm.ExecuteNonQuery("TRUNCATE TABLE #InvoiceNumbers");
            }
            else
            {
                dm.ExecuteNonQuery("CREATE TABLE #InvoiceNumbers ([InvoiceNumber] [int] NOT NULL)");
            }
        }

        public void FillInvoiceNumberTempTable(DataTable InvoiceNumbers)
        {
            dm.BulkInsert(InvoiceNumbers, "#InvoiceNumbers");
        }

        public int InsertInvoicePDF(byte[] PDF, int PageCount, string UserAdded)
        {
            object obj = dm.ExecuteSPScalar("AR_Invoices_PDF_Insert", "@PDF", PDF, "@PageCount", PageCount, "@UserAdded", UserAdded);
            return (int)IsBlank(obj, -1);
        }

        /// <summary>
        /// Unlike the pay-check update, no batch ID is sent; the other arguments and the -1
        /// fallback are the same.
        /// </summary>
        public int UpdateInvoicePDF(byte[] PDF, int PageCount, int PDFID, int SessionPageCount, string UserAdded, int SessionID = -1)
        {
            object obj = dm.ExecuteSPScalar("AR_Invoices_PDF_Update"
                , "@PDFID", PDFID
                , "@PDF", PDF
                , "PDFPageCount", PageCount
                , "@SessionPageCount", SessionPageCount
                , "@UserAdded", UserAdded
                , "@SessionID", SessionID);
            return (int)IsBlank(obj, -1);
        }
        #endregion

        #region W2 PDFs

        /// <summary>
        /// A COUNT above zero means a user table with that name exists in the dbo schema.
        /// </summary>
        public bool DoesW2PDFTableExist()
        {
            string sql = "SELECT COUNT(*) FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[tblPAY_Employees_W2_PDFs]') AND type IN (N'U')";
            return (int)this.IsBlank(dm.ExecuteScalar(sql), 0) > 0;
        }

        public int CountOfOldW2PDFs()
        {
            string sql = "SELECT COUNT(*) FROM dbo.tblPAY_Employees_W2_Attachments";
            return (int)this.IsBlank(dm.ExecuteScalar(sql), 0);
        }

        /// <summary>
        /// Throws when the procedure returns no rows; otherwise builds the result from the first
        /// row only, with the W2 ID as the detail ID.
        /// </summary>
        public PdfDataRow SelectW2PDFChunk(int W2ID)
        {
            DataTable dt = new DataTable();
            dm.ExecuteSPFill(dt, "PAY_Employees_W2_PDF_Select", "@W2ID", W2ID);
            if (dt.Rows.Count == 0)
            {
                throw new Exception("No PDF associated for W2 ID " + W2ID + ".");
            }
            return new PdfDataRow(0, (byte[])dt.Rows[0]["PDF"], W2ID, (int)dt.Rows[0]["PageNumber"], (int)dt.Rows[0]["PageCount"]);
        }

        public DataTable SelectW2PDFFonts(string FontsUsed)
        {
            DataTable dt = new DataTable();
            dm.ExecuteFillParams(dt, "SELECT Font,FontName FROM dbo.tblPAY_Employees_W2_PDFs_Fonts WHERE CHARINDEX(N'''' + REPLACE(FontName,N'''',N'''''') + N'''', @FontsUsed) > 0", "@FontsUsed", FontsUsed);
            return dt;
        }

        public DataTable SelectAllW2PDFFonts()
        {
            DataTable dt = new DataTable();
            dm.ExecuteFill(dt, "SELECT Font,FontName FROM dbo.tblPAY_Employees_W2_PDFs_Fonts");
            return dt;
        }

        public DataTable SelectExistingW2PDF()
        {
            DataTable dt = new DataTable();
            dm.ExecuteFill(dt, "SELECT TOP 1 ID,PDF,PageCount FROM dbo.tblPAY_Employees_W2_PDFs ORDER BY ID DESC");
            return dt;
        }

        public DataTable SelectOldW2PDFs(int Amount)
        {
            DataTable dt = new DataTable();
            // As with invoices, TOP without ORDER BY returns an unspecified subset of at most
            // Amount attachments.
            dm.ExecuteFill(dt, "SELECT TOP " + Amount + " W2ID,Attachment FROM dbo.tblPAY_Employees_W2_Attachments");
            return dt;
        }

        public void DeleteOldW2PDF(int W2ID)
        {
            // Deletes every attachment row for the W2 ID; no other table is touched.
            dm.ExecuteNonQuery("DELETE dbo.tblPAY_Employees_W2_Attachments WHERE W2ID = {0}", W2ID);
        }

        public void InsertW2PDFFont(byte[] FontData, string FontName)
        {
            dm.ExecuteNonQueryParams("INSERT dbo.tblPAY_Employees_W2_PDFs_Fonts (Font,FontName,FontSize) VALUES (@Font,@FontName," + FontData.Length.ToString() + ")",
                                        "@Font", FontData, "@FontName", FontName);
        }

        public void UpdateW2PDFFont(byte[] FontData, string FontName)
        {
            dm.ExecuteNonQueryParams("UPDATE dbo.tblPAY_Employees_W2_PDFs_Fonts SET Font = @Font,FontSize = " + FontData.Length.ToString() + " WHERE FontName = @FontName",
                                        "@Font", FontData, "@FontName", FontName);
        }

        public void CreateW2IDTempTable()
        {
            if ((int)IsBlank(dm.ExecuteScalar("SELECT CASE WHEN object_id('tempdb..#W2IDs') IS NOT NULL THEN 1 ELSE 0 END"), 0) == 1)
            {
                dm.ExecuteNonQuery("TRUNCATE TABLE #W2IDs");
            }
            else
            {
                // The W2 temp table's column is named ID, not W2ID, so DataTables passed to
                // FillW2IDTempTable must fit that column.
                dm.ExecuteNonQuery("CREATE TABLE #W2IDs ([ID] [int] NOT NULL)");
            }
        }

        public void FillW2IDTempTable(DataTable W2IDs)
        {
            dm.BulkInsert(W2IDs, "#W2IDs");
        }

        /// <summary>
        /// Returns the scalar from the insert procedure, or -1 if it is null or DBNull.
        /// </summary>
        public int InsertW2PDF(byte[] PDF, int PageCount, string UserAdded)
        {
            object obj = dm.ExecuteSPScalar("PAY_Employees_W2_PDF_Insert", "@PDF", PDF, "@PageCount", PageCount, "@UserAdded", UserAdded);
            return (int)IsBlank(obj, -1);
        }

        public int UpdateW2PDF(byte[] PDF, int PageCount, int PDFID, int SessionPageCount, string UserAdded, int SessionID = -1)
        {
            object obj = dm.ExecuteSPScalar("PAY_Employees_W2_PDF_Update"
                , "@PDFID", PDFID
                , "@PDF", PDF
                , "PDFPageCount", PageCount
                , "@SessionPageCount", SessionPageCount
                , "@UserAdded", UserAdded
                , "@SessionID", SessionID);
            return (int)IsBlank(obj, -1);
        }
        #endregion

        #region Common

        /// <summary>
        /// Begin, commit and rollback all act on the shared connection, so every call between begin
        /// and commit or rollback runs inside the same transaction.
        /// </summary>
        public void BeginTransaction()
        {
            dm.BeginTransaction();
        }

        public void CommitTransaction()
        {
            dm.CommitTransaction();
        }

        public void RollbackTransaction()
        {
            dm.RollbackTransaction();
        }

        /// <summary>
        /// Releases the shared connection; after this, no other method on the instance can be used.
        /// </summary>
        public void Dispose()
        {
            dm.Dispose();
        }

        /// <summary>
        /// Treats null, DBNull and empty strings as blank and returns defaultVal for them; any
        /// other value, including 0 and whitespace-only strings, is returned unchanged. The default
        /// must be boxed as the type the caller will cast to, such as 0 for an int cast.
        /// </summary>
        private object IsBlank(object obj, object defaultVal)
        {
            if (obj == null || obj == DBNull.Value || (obj is string && string.IsNullOrEmpty(obj.ToString()) == true)) { return defaultVal; } else { return obj; }
        }

        /// <summary>
        /// Uses the same blank test as the overload above but returns the test result instead of a
        /// substituted value.
        /// </summary>
        private bool IsBlank(object obj)
        {
            return obj == null || obj == DBNull.Value || (obj is string && string.IsNullOrEmpty(obj.ToString()) == true);
        }
        #endregion
    }
}
