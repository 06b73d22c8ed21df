/*
 * Gives the PDF utility its SQL Server reads and writes for three kinds of stored documents: pay
 * checks, AR invoices and W2s. For each kind, SqlDataManager can test that the storage table
 * exists, read the newest combined file, insert or rewrite combined files with their detail rows,
 * read and blank older single-document attachments, and load and save font bytes. Writes run under
 * the transaction opened by BeginTransaction, which first creates the session temp tables #temp
 * and #Nxt that the insert and update batches read; CommitTransaction drops them. DataFactory
 * keeps connection settings and hands out IDataManager instances through IDataFactory.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

namespace MelroVex.PdfUtil {
    /// <summary>
    /// Holds one open connection for its whole life. The write methods attach the stored
    /// transaction to their command, while several read methods leave Transaction unset. SqlClient
    /// refuses to run a command on a connection with a pending local transaction unless that
    /// transaction is attached to it, so the methods without it belong before BeginTransaction or
    /// after a commit or rollback.
    /// </summary>
    internal class SqlDataManager : IDisposable {
        /// <summary>
        /// Null until BeginTransaction runs. Setting a command's Transaction to null is allowed, so
        /// the write methods also run outside a transaction, each statement then committing on its
        /// own.
        /// </summary>
        private SqlTransaction trans;
        private SqlConnection conn;
        /// <summary>
        /// Every method replaces this shared field with a fresh command before using it, so no
        /// text, parameters or timeout carry over from an earlier call. Only UpdatePayCheckPDF and
        /// UpdateW2PDF reuse a command within one call.
        /// </summary>
        private SqlCommand cmd;

        /// <summary>
        /// Opens the connection at once, so an unreachable server or a rejected login fails here
        /// rather than at the first query.
        /// </summary>
        public SqlDataManager(string ServerName, string DatabaseName, string UserName = "", string Password = "") {
            SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder();
            builder.DataSource = ServerName;
            builder.InitialCatalog = DatabaseName;
            // Both values must be empty for Windows integrated security; if either one is given,
            // the SQL login path is used even when the other is empty.
            if (UserName.Length == 0 && Password.Length == 0) {
                builder.IntegratedSecurity = true;
            } else {
                builder.UserID = UserName;
                builder.Password = Password;
            }
            conn = new SqlConnection(builder.ConnectionString);
            conn.Open();
        }

        /// <summary>
        /// Tells callers whether the database has the PayCheckPDF storage table; the create methods
        /// refuse to run without it. The CASE returns 1 or 0 as an int, which Convert.ToByte
        /// accepts, and no transaction is attached.
        /// </summary>
        public bool DoesPayCheckPDFTableExist() {
            byte exists;
            cmd = new SqlCommand();
            cmd.Connection = conn;

            cmd.CommandText = @"SELECT CASE WHEN EXISTS
                                (
                                      SELECT *
                                      FROM INFORMATION_SCHEMA.TABLES
                                      WHERE TABLE_NAME = 'PayCheckPDF'
                                ) THEN 1
                                ELSE 0
                                END";
            exists = Convert.ToByte(cmd.ExecuteScalar());

            return exists == 1;
        }

        /// <summary>
        /// Finds the stored combined file holding one check and the page range its detail row
        /// gives. Only the first matching row is read, and row order is not fixed by the query.
        /// With no detail row the returned PdfDataRow keeps a null Pdf and no details, which
        /// GetPayCheckPDF reports as an error.
        /// </summary>
        public PdfDataRow SelectPayCheckPDFChunk(int CheckLogID) {
            PdfDataRow pdfData;
            cmd = new SqlCommand();
            cmd.Connection = conn;

            cmd.CommandText = @"SELECT p.PDF, s.PageNumber, s.PageCount
                                FROM PayCheckPDF p
                                INNER JOIN PayCheckPDFDetail s ON s.PayCheckPDFID = p.ID
                                WHERE s.InvoiceNumber = @CheckLogID";
            // The parameter is typed Int, so the number is compared as an integer and never pasted
            // into the SQL text.
            cmd.Parameters.Add("@CheckLogID", SqlDbType.Int).Value = CheckLogID;

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                pdfData = new PdfDataRow();
                if (reader.Read()) {
                    pdfData.Pdf = (byte[])reader.GetValue(0);
                    // GetInt32 throws if PageNumber or PageCount is NULL, so both columns must
                    // hold values for this check's detail row.
                    pdfData.Details.Add(new PdfDetailRow(CheckLogID, reader.GetInt32(1), reader.GetInt32(2)));
                }
            }
                
            return pdfData;
        }

        /// <summary>
        /// Returns the stored bytes of one font. ExecuteScalar yields null when no row matches, and
        /// casting null to byte[] keeps it null; a stored NULL arrives as DBNull and makes the cast
        /// throw.
        /// </summary>
        public byte[] SelectPayCheckPDFFont(string name) {
            byte[] buffer;
            cmd = new SqlCommand();
            cmd.Connection = conn;

            cmd.CommandText = @"SELECT Font
                                FROM PayCheckPDFFonts
                                WHERE FontName = @name";
            cmd.Parameters.Add("@name", SqlDbType.NVarChar).Value = name;

            buffer = (byte[])cmd.ExecuteScalar();

            return buffer;
        }

        /// <summary>
        /// Adds a font row under the current transaction. Nothing here checks whether the name
        /// already exists, so the caller chooses between this and UpdatePayCheckPDFFont by the
        /// font's isNew flag.
        /// </summary>
        public void InsertPayCheckPDFFont(byte[] Font, string name) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;

            cmd.CommandText = @"INSERT INTO PayCheckPDFFonts (Font, FontName)
                                VALUES (@Font, @FontName)";
            cmd.Parameters.Add("@Font", SqlDbType.VarBinary).Value = Font;
            cmd.Parameters.Add("@FontName", SqlDbType.NVarChar).Value = name;

            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Overwrites the bytes of every row with this font name. With no matching row the
        /// statement changes nothing and raises no error.
        /// </summary>
        public void UpdatePayCheckPDFFont(byte[] Font, string name) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;

            cmd.CommandText = @"UPDATE PayCheckPDFFonts
                                SET Font = @Font
                                WHERE FontName = @FontName";
            cmd.Parameters.Add("@Font", SqlDbType.VarBinary).Value = Font;
            cmd.Parameters.Add("@FontName", SqlDbType.NVarChar).Value = name;

            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Reads the newest combined file, the one with the highest ID, which is the file new pages
        /// are appended to. The join keeps it only when it has a detail row at PageNumber 0, whose
        /// number becomes FirstCheckLogID; LastCheckLogID is always NULL. The command runs under
        /// the transaction, so inside ConvertPayCheckPDFs it sees files saved earlier in the same
        /// transaction.
        /// </summary>
        public DataTable SelectExistingPayCheckPDF() {
            DataTable dt = new DataTable();
            DataRow dr;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            // Timeout is in seconds: 900 allows up to fifteen minutes for this read.
            cmd.CommandTimeout = 900;

            cmd.CommandText = @"SELECT p.ID, p.PDF, p.Created, p.PageCount, i.InvoiceNumber AS FirstCheckLogID, NULL AS LastCheckLogID
                                FROM PayCheckPDF p
                                INNER JOIN PayCheckPDFDetail i ON i.PayCheckPDFID = p.ID AND i.PageNumber = 0
                                WHERE p.ID = (SELECT MAX(ID) FROM PayCheckPDF)";

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                // Read moves onto the first row if one exists; HasRows then tells whether the
                // query returned any row, so the empty case is chosen without a second query.
                reader.Read();
                dt.Columns.Add("ID", typeof(int));
                dt.Columns.Add("PDF", typeof(byte[]));
                dt.Columns.Add("Created", typeof(DateTime));
                dt.Columns.Add("PageCount", typeof(int));
                dt.Columns.Add("FirstCheckLogID", typeof(int));
                dt.Columns.Add("LastCheckLogID", typeof(int));

                // Exactly one row is added either way. Callers test the PDF column for DBNull to
                // decide between appending to this file and starting the first file; the empty row
                // also carries PageCount 0 and FirstCheckLogID -1.
                if (reader.HasRows) {
                    dr = dt.NewRow();
                    dr["ID"] = reader.GetInt32(0);
                    dr["PDF"] = (byte[])reader.GetValue(1);
                    dr["Created"] = reader.GetSqlValue(2);
                    dr["PageCount"] = reader.GetInt32(3);
                    dr["FirstCheckLogID"] = reader.GetInt32(4);
                    dr["LastCheckLogID"] = reader.GetValue(5);
                    dt.Rows.Add(dr);
                } else {
                    dr = dt.NewRow();
                    dr["ID"] = DBNull.Value;
                    dr["PDF"] = DBNull.Value;
                    dr["Created"] = DBNull.Value;
                    dr["PageCount"] = 0;
                    dr["FirstCheckLogID"] = -1;
                    dr["LastCheckLogID"] = DBNull.Value;
                    dt.Rows.Add(dr);
                }
            }

            return dt;
        }

        public int InsertPayCheckPDF(byte[] PDF, int PageCount, int BatchID, string userName) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 300;

            cmd.CommandText = @"DECLARE @ID INT
                                INSERT INTO PayCheckPDF (PDF, Created, PageCount, CreatedBy)
                                VALUES (@PDF, GETDATE(), @PageCount, @userName)
                                SET @ID = SCOPE_IDENTITY()
                                INSERT INTO PayCheckPDFDetail(PayCheckPDFID, InvoiceNumber, PageNumber, PageCount, ClientNumber, BatchID)
                                SELECT @ID, n.InvoiceNumber, NULL, NULL, cl.ClientNumber, @BatchID
                                FROM #temp n
                                INNER JOIN CheckLog cl ON cl.ID = n.InvoiceNumber
                                SELECT @ID";

            cmd.Parameters.Add("@PDF", SqlDbType.VarBinary).Value = PDF;
            cmd.Parameters.Add("@PageCount", SqlDbType.Int).Value = PageCount;
            cmd.Parameters.Add("@BatchID", SqlDbType.Int).Value = BatchID;
            cmd.Parameters.Add("@userName", SqlDbType.NVarChar).Value = userName;

            // @ID is declared INT, so the scalar arrives boxed as an int and the direct unbox
            // succeeds.
            return (Int32)cmd.ExecuteScalar();
        }

        /// <summary>
        /// Stores the combined file under a caller-chosen ID instead of a generated one and links
        /// the #temp numbers to it in the same way. The result is pdfID as given; nothing is read
        /// back.
        /// </summary>
        public int InsertPayCheckPDF(byte[] PDF, int PageCount, int BatchID, string userName, int pdfID) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 300;

            cmd.CommandText = @"INSERT INTO PayCheckPDF (ID, PDF, Created, PageCount, CreatedBy)
                                VALUES (@pdfID, @PDF, GETDATE(), @PageCount, @userName)
                                INSERT INTO PayCheckPDFDetail(PayCheckPDFID, InvoiceNumber, PageNumber, PageCount, ClientNumber, BatchID)
                                SELECT @pdfID, n.InvoiceNumber, NULL, NULL, cl.ClientNumber, @BatchID
                                FROM #temp n
                                INNER JOIN CheckLog cl ON cl.ID = n.InvoiceNumber";

            cmd.Parameters.Add("@PDF", SqlDbType.VarBinary).Value = PDF;
            cmd.Parameters.Add("@PageCount", SqlDbType.Int).Value = PageCount;
            cmd.Parameters.Add("@BatchID", SqlDbType.Int).Value = BatchID;
            cmd.Parameters.Add("@pdfID", SqlDbType.Int).Value = pdfID;
            cmd.Parameters.Add("@userName", SqlDbType.NVarChar).Value = userName;

            cmd.ExecuteNonQuery();

            return pdfID;
        }

        /// <summary>
        /// Rewrites an existing combined file in place, replacing its bytes, time stamp, page count
        /// and user, and adds detail rows for the #temp numbers, so a growing file keeps its old
        /// detail rows and gains new ones. The converters pass -1 as nextPayCheckPDFID and skip the
        /// extra block below; CreatePayCheckPDFs passes the ID returned by its previous save.
        /// </summary>
        public int UpdatePayCheckPDF(byte[] PDF, int PageCount, int BatchID, int ID, int LastPageCount, string userName, int nextPayCheckPDFID) {
            Int32 pdfID;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 300;

            cmd.CommandText = @"UPDATE PayCheckPDF
                                SET PDF = @PDF, Created = GETDATE(), PageCount = @PageCount, CreatedBy = @userName
                                WHERE ID = @ID
                                INSERT INTO PayCheckPDFDetail (PayCheckPDFID, InvoiceNumber, PageNumber, PageCount, ClientNumber, BatchID)
                                SELECT
                                    @ID,
                                    n.InvoiceNumber,
                                    NULL,
                                    NULL,
                                    cl.ClientNumber,
                                    @BatchID
                                FROM #temp n
                                INNER JOIN CheckLog cl ON cl.ID = n.InvoiceNumber";
            // The extra block empties #Nxt, fills it with the ID of each Reports row whose F
            // equals a number in #tempCheckLogID (that number stored in the PageCount column, Type
            // 1), points those rows' PayCheckPDFID at @Max, and finally gives Reports rows with F
            // equal to @ID the PayCheckPDFID @ID while clearing their CheckLogID. It reads
            // #tempCheckLogID, so CreateCheckLogIDTempTable must already have run on this
            // connection.
            cmd.CommandText += nextPayCheckPDFID == -1 ? "" : @" TRUNCATE TABLE #Nxt
	                            INSERT INTO #Nxt(ID, PageCount, [Type])
	                            SELECT i.ID,x.InvoiceNumber,1 FROM Reports i INNER JOIN #tempCheckLogID x ON x.CheckLogID = i.F
	                            UPDATE i SET i.PayCheckPDFID = @Max FROM Reports i INNER JOIN #Nxt x ON x.type = 1 AND i.F = x.PageCount
	                            UPDATE Reports set PayCheckPDFID= @ID, CheckLogID = NULL WHERE F = @ID AND CheckLogID IS NOT NULL";
                                
            cmd.Parameters.Add("@PDF", SqlDbType.VarBinary).Value = PDF;
            cmd.Parameters.Add("@PageCount", SqlDbType.Int).Value = PageCount;
            cmd.Parameters.Add("@BatchID", SqlDbType.Int).Value = BatchID;
            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            cmd.Parameters.Add("@LastPageCount", SqlDbType.Int).Value = LastPageCount;
            cmd.Parameters.Add("@userName", SqlDbType.NVarChar).Value = userName;
            cmd.Parameters.Add("@Max", SqlDbType.Int).Value = nextPayCheckPDFID;

            cmd.ExecuteNonQuery();

            // The same command runs a second query, so the earlier parameters stay attached next
            // to @PayCheckID; SQL Server accepts declared parameters the text does not use. The
            // scalar is the ID passed in while that row exists; a missing row gives null, and
            // unboxing null throws a NullReferenceException.
            cmd.CommandText = @"SELECT ID FROm PayCheckPDF WHERE ID=@PayCheckID";
            cmd.Parameters.Add("@PayCheckID", SqlDbType.Int).Value = ID;

            pdfID = (Int32)cmd.ExecuteScalar();

            return pdfID;
        }

        /// <summary>
        /// Lists pay check attachments not yet moved into a combined file: PDF format, not
        /// e-mailed, RepKey PAY, no PayCheckPDFID, non-empty and with a positive CheckLogID. Every
        /// qualifying row is loaded into the DataTable at once, within a one-hour timeout.
        /// </summary>
        public DataTable SelectOldPayCheckPDFs(int quantity) {
            DataTable dt;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"SELECT Attachment, CheckLogID
                                FROM Reports
                                WHERE DocumentFormat = 'PDF'
                                AND EmailID IS NULL
                                AND RepKey = 'PAY'
                                AND PayCheckPDFID IS NULL
                                AND Attachment != 0x
                                AND CheckLogID > 0";

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                dt = new DataTable();
                dt.Load(reader);
            }

            return dt;
        }

        /// <summary>
        /// Returns the attachment of a Reports row with this CheckLogID, with no RepKey or format
        /// filter; if several rows share the ID, which one comes back is not fixed. No row gives
        /// null, which ConvertPayCheckPDFs treats as a check to skip.
        /// </summary>
        public byte[] SelectOldPayCheckPDF(int CheckLogID) {
            byte[] buffer;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"SELECT
                                    Attachment
                                FROM Reports
                                WHERE CheckLogID = @CheckLogID";
            cmd.Parameters.Add("@CheckLogID", SqlDbType.Int).Value = CheckLogID;

            buffer = (byte[])cmd.ExecuteScalar();

            return buffer;
        }

        /// <summary>
        /// Counts with the same filter as SelectOldPayCheckPDFs; ConvertPayCheckPDFs uses it only
        /// as the total in progress text. No transaction is attached, so it runs before any is
        /// opened.
        /// </summary>
        public int CountOfOldPayCheckPDFs() {
            int count;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"SELECT Count(CheckLogID)
                                FROM Reports
                                WHERE DocumentFormat = 'PDF'
                                AND EmailID IS NULL
                                AND RepKey = 'PAY'
                                AND PayCheckPDFID IS NULL
                                AND Attachment != 0x
                                AND CheckLogID > 0";

            // COUNT returns int, so the direct unbox matches the scalar's type.
            count = (int)cmd.ExecuteScalar();

            return count;
        }

        /// <summary>
        /// Removes the Reports row of one check only while it is still an unconverted, non-empty
        /// PDF attachment and no ReportBatchLog row points at it; the LEFT JOIN with b.ID IS NULL
        /// keeps just rows without such a link. Unlike the select and count, it does not filter on
        /// RepKey.
        /// </summary>
        public void DeleteOldPayCheckPDF(int CheckLogID) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"DELETE r
                                FROM Reports r
                                LEFT JOIN ReportBatchLog b ON b.ReportID = r.ID
                                WHERE r.CheckLogID = @CheckLogID
                                AND r.DocumentFormat = 'PDF'
                                AND r.EmailID IS NULL
                                AND r.PayCheckPDFID IS NULL
                                AND r.Attachment != 0x
                                AND b.ID IS NULL";
            cmd.Parameters.Add("@CheckLogID", SqlDbType.Int).Value = CheckLogID;

            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Sets the attachment of every qualifying PAY row in one batch to an empty binary instead
        /// of removing rows. The Attachment != 0x test in the other queries then skips these rows,
        /// so once committed the batch leaves the count and the work lists.
        /// </summary>
        public void DeleteOldPDFsInBatch(int batchID) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"UPDATE Reports
                                SET Attachment = 0x
                                WHERE DocumentFormat = 'PDF'
                                AND EmailID IS NULL
                                AND PayCheckPDFID IS NULL
                                AND RepKey = 'PAY'
                                AND ReportBatchLogID = @batchID";
            cmd.Parameters.Add("@batchID", SqlDbType.Int).Value = batchID;

            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Loads every stored font name with its bytes. The create and convert methods put these
        /// into a dictionary keyed by FontName, where a name stored twice would make Dictionary.Add
        /// throw.
        /// </summary>
        public DataTable SelectAllPayCheckPDFFonts() {
            DataTable dt;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"SELECT FontName, Font FROM PayCheckPDFFonts";

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                dt = new DataTable();
                dt.Load(reader);
            }

            return dt;
        }

        public DataTable SelectPayCheckPDFFonts(List<string> fonts) {
            DataTable dt;
            cmd = new SqlCommand();
            cmd.Connection = conn;

            cmd.CommandText = @"SELECT FontName, Font
                                FROM PayCheckPDFFonts
                                WHERE FontName IN(";
            for (int i = 0; i < fonts.Count - 1; i++) {
                cmd.CommandText += "@font" + i + ",";
                cmd.Parameters.Add("@font" + i, SqlDbType.NVarChar).Value = fonts[i];
            }
            cmd.CommandText += "@font" + (fonts.Count - 1) + ")";
            cmd.Parameters.Add("@font" + (fonts.Count - 1), SqlDbType.NVarChar).Value = fonts[fonts.Count - 1];

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                dt = new DataTable();
                dt.Load(reader);
            }

            return dt;
        }

        /// <summary>
        /// Returns each ReportBatchLogID, renamed BatchLogID, that still has an unconverted,
        /// non-empty PAY attachment and has no PayCheckPDFDetail row carrying that BatchID. A batch
        /// already written to a combined file, even partly, is therefore not offered again, and
        /// DISTINCT gives one row per batch.
        /// </summary>
        public DataTable SelectBatchesThatHavePDFs() {
            DataTable dt;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"SELECT DISTINCT r.ReportBatchLogID AS BatchLogID
                                FROM Reports r
                                WHERE r.DocumentFormat = 'PDF'
                                AND r.EmailID IS NULL
                                AND r.PayCheckPDFID IS NULL
                                AND r.RepKey = 'PAY'
                                AND r.Attachment != 0x
                                AND NOT EXISTS(
	                                SELECT *
	                                FROM PayCheckPDFDetail p
	                                WHERE p.BatchID = r.ReportBatchLogID
                                )";

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                dt = new DataTable();
                dt.Load(reader);
            }

            return dt;
        }

        /// <summary>
        /// Lists the CheckLogIDs of one batch's unconverted attachments under the transaction.
        /// Unlike the all-batch queries it does not require CheckLogID &gt; 0, and a CheckLogID
        /// stored on several rows comes back once per row.
        /// </summary>
        public DataTable SelectCheckLogIDsForBatch(int batchID) {
            DataTable dt;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"SELECT CheckLogID
                                FROM Reports
                                WHERE DocumentFormat = 'PDF'
                                AND EmailID IS NULL
                                AND PayCheckPDFID IS NULL
                                AND RepKey = 'PAY'
                                AND Attachment != 0x
                                AND ReportBatchLogID = @batchID";
            cmd.Parameters.Add("@batchID", SqlDbType.Int).Value = batchID;

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                dt = new DataTable();
                dt.Load(reader);
            }

            return dt;
        }

        // AR Invoices
        public bool DoesInvoicePDFTableExist() {
            // Same existence test as for pay checks, here for the InvoicePDF table.
            byte exists;
            cmd = new SqlCommand();
            cmd.Connection = conn;

            cmd.CommandText = @"SELECT CASE WHEN EXISTS
                                (
                                      SELECT *
                                      FROM INFORMATION_SCHEMA.TABLES
                                      WHERE TABLE_NAME = 'InvoicePDF'
                                ) THEN 1
                                ELSE 0
                                END";
            exists = Convert.ToByte(cmd.ExecuteScalar());

            return exists == 1;
        }

        /// <summary>
        /// Invoice counterpart of SelectPayCheckPDFChunk: one combined file and page range for one
        /// invoice number, taken from the first matching detail row, with a null Pdf and no details
        /// when none exists.
        /// </summary>
        public PdfDataRow SelectInvoicePDFChunk(int InvoiceNumber) {
            PdfDataRow pdfData;
            cmd = new SqlCommand();
            cmd.Connection = conn;

            cmd.CommandText = @"SELECT p.PDF, s.PageNumber, s.PageCount
                                FROM InvoicePDF p
                                INNER JOIN InvoicePDFDetail s ON s.InvoicePDFID = p.ID
                                WHERE s.InvoiceNumber = @InvoiceNumber";
            cmd.Parameters.Add("@InvoiceNumber", SqlDbType.Int).Value = InvoiceNumber;

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                pdfData = new PdfDataRow();
                if (reader.Read()) {
                    pdfData.Pdf = (byte[])reader.GetValue(0);
                    pdfData.Details.Add(new PdfDetailRow(InvoiceNumber, reader.GetInt32(1), reader.GetInt32(2)));
                }
            }

            return pdfData;
        }

        /// <summary>
        /// Fetches the detail rows of many invoices in one query and groups them by the combined
        /// file that holds them, so the caller inflates and opens each stored PDF once. Row order
        /// inside a file is not fixed by the query.
        /// </summary>
        public List<PdfDataRow> SelectInvoicePDFChunks(int[] InvoiceNumbers, bool ignoreInvalidInvoices) {
            int PDFID = -1;
            List<PdfDataRow> pdfDatas = new List<PdfDataRow>();
            PdfDataRow pdfData = null;
            cmd = new SqlCommand();
            cmd.Connection = conn;

            cmd.CommandText = @"SELECT
                                    p.PDF,
                                    s.InvoicePDFID,
                                    s.InvoiceNumber,
                                    s.PageNumber,
                                    s.PageCount
                                FROM InvoicePDF p
                                INNER JOIN InvoicePDFDetail s ON s.InvoicePDFID = p.ID
                                WHERE s.InvoiceNumber IN(";
            // The IN list is built as in SelectPayCheckPDFFonts, one Int parameter per number. An
            // empty array reads InvoiceNumbers[-1] and throws before the query runs.
            for (int i = 0; i < InvoiceNumbers.Length - 1; i++) {
                cmd.CommandText += "@item" + i + ",";
                cmd.Parameters.Add("@item" + i, SqlDbType.Int).Value = InvoiceNumbers[i];
            }
            cmd.CommandText += "@item" + (InvoiceNumbers.Length - 1) + ")";
            cmd.Parameters.Add("@item" + (InvoiceNumbers.Length - 1), SqlDbType.Int).Value = InvoiceNumbers[InvoiceNumbers.Length-1];
            // Sorting by InvoicePDFID puts all rows of one stored file next to each other, which
            // the grouping loop depends on.
            cmd.CommandText += " ORDER BY s.InvoicePDFID";

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                while (reader.Read()) {
                    // PDFID starts at -1, so the first row always opens a group. Example: invoices
                    // 5, 7 and 9, where 5 and 9 sit in file 2 and 7 in file 3, give two groups:
                    // file 2 with details 5 and 9, then file 3 with detail 7. Only the first row
                    // of each group copies the PDF bytes.
                    if (PDFID != reader.GetInt32(1)) {
                        pdfData = new PdfDataRow();
                        pdfData.Pdf = (byte[])reader.GetValue(0);
                        pdfDatas.Add(pdfData);
                        PDFID = reader.GetInt32(1);
                    }
                    pdfData.Details.Add(new PdfDetailRow() { ID = reader.GetInt32(2), PageNumber = reader.GetInt32(3), PageCount = reader.GetInt32(4) });
                }
            }
            // Unless told to ignore them, every requested number must appear among the details of
            // some group; one missing number throws after the query, and the message names none of
            // them. Each number is searched through every group, so the work grows with requested
            // numbers times detail rows.
            if (ignoreInvalidInvoices == false) {
                foreach (Int32 item in InvoiceNumbers) {
                    bool found = false;
                    foreach (PdfDataRow row in pdfDatas) {
                        foreach (PdfDetailRow details in row.Details) {
                            if (details.ID == item) {
                                found = true;
                                break;
                            }
                        }
                        if (found) {
                            break;
                        }
                    }
                    if (found != true) {
                        throw new Exception("One or more of the invoice numbers requested do not exist in the system.");
                    }
                }
            }

            return pdfDatas;
        }

        /// <summary>
        /// Returns the stored bytes of one invoice font, or null when no row has that name.
        /// </summary>
        public byte[] SelectInvoicePDFFont(string name) {
            byte[] buffer;
            cmd = new SqlCommand();
            cmd.Connection = conn;

            cmd.CommandText = @"SELECT Font
                                FROM InvoicePDFFonts
                                WHERE FontName = @name";
            cmd.Parameters.Add("@name", SqlDbType.NVarChar).Value = name;

            buffer = (byte[])cmd.ExecuteScalar();

            return buffer;
        }

        /// <summary>
        /// Adds an invoice font row under the current transaction without checking for an existing
        /// name.
        /// </summary>
        public void InsertInvoicePDFFont(byte[] Font, string name) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;

            cmd.CommandText = @"INSERT INTO InvoicePDFFonts (Font, FontName)
                                VALUES (@Font, @FontName)";
            cmd.Parameters.Add("@Font", SqlDbType.VarBinary).Value = Font;
            cmd.Parameters.Add("@FontName", SqlDbType.NVarChar).Value = name;

            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Overwrites every invoice font row with this name; a missing name changes nothing.
        /// </summary>
        public void UpdateInvoicePDFFont(byte[] Font, string name) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;

            cmd.CommandText = @"UPDATE InvoicePDFFonts
                                SET Font = @Font
                                WHERE FontName = @FontName";
            cmd.Parameters.Add("@Font", SqlDbType.VarBinary).Value = Font;
            cmd.Parameters.Add("@FontName", SqlDbType.NVarChar).Value = name;

            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Same shape as the pay check version, but without a last-number column and without the
        /// transaction attached, so it must run when none is open; CreateInvoicePDFs and
        /// ConvertInvoicePDFs both call it before BeginTransaction.
        /// </summary>
        public DataTable SelectExistingInvoicePDF() {
            DataTable dt = new DataTable();
            DataRow dr;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.CommandTimeout = 900;

            cmd.CommandText = @"SELECT p.ID, p.PDF, p.Created, p.PageCount, i.InvoiceNumber AS FirstInvoiceNumber, NULL AS LastInvoiceNumber
                                FROM InvoicePDF p
                                INNER JOIN InvoicePDFDetail i ON i.InvoicePDFID = p.ID AND i.PageNumber = 0
                                WHERE p.ID = (SELECT MAX(ID) FROM InvoicePDF)";

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                reader.Read();
                dt.Columns.Add("ID", typeof(int));
                dt.Columns.Add("PDF", typeof(byte[]));
                dt.Columns.Add("Created", typeof(DateTime));
                dt.Columns.Add("PageCount", typeof(int));
                dt.Columns.Add("FirstInvoiceNumber", typeof(int));

                if (reader.HasRows) {
                    dr = dt.NewRow();
                    dr["ID"] = reader.GetInt32(0);
                    dr["PDF"] = (byte[])reader.GetValue(1);
                    dr["Created"] = reader.GetSqlValue(2);
                    dr["PageCount"] = reader.GetInt32(3);
                    dr["FirstInvoiceNumber"] = reader.GetInt32(4);
                    dt.Rows.Add(dr);
                } else {
                    dr = dt.NewRow();
                    dr["ID"] = DBNull.Value;
                    dr["PDF"] = DBNull.Value;
                    dr["Created"] = DBNull.Value;
                    dr["PageCount"] = 0;
                    dr["FirstInvoiceNumber"] = -1;
                    dt.Rows.Add(dr);
                }
            }

            return dt;
        }

        public int InsertInvoicePDF(byte[] PDF, int PageCount, string userName) {
            int fID;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 300;

            cmd.CommandText = @"DECLARE @ID INT
                                INSERT INTO InvoicePDF (PDF, Created, PageCount, CreatedBy)
                                VALUES (@PDF, GETDATE(), @PageCount, @userName)
                                SELECT @ID=ID FROM InvoicePDF WHERE ID = SCOPE_IDENTITY()
                                INSERT INTO InvoicePDFDetail(InvoicePDFID, InvoiceNumber, PageNumber, PageCount, ClientNumber, InvoiceFile, InvoiceSeq)
                                SELECT @ID, n.InvoiceNumber, NULL, NULL, i.ClientNumber, i.InvoiceFile, i.InvoiceSeq
                                FROM #temp n
                                INNER JOIN InvoiceHeader i ON i.ID = n.InvoiceNumber
                                SELECT @ID";

            cmd.Parameters.Add("@PDF", SqlDbType.VarBinary).Value = PDF;
            cmd.Parameters.Add("@PageCount", SqlDbType.Int).Value = PageCount;
            cmd.Parameters.Add("@userName", SqlDbType.VarChar).Value = userName;

            // @ID is an INT variable, so the scalar unboxes directly to int.
            fID = (Int32)cmd.ExecuteScalar();

            return fID;

        }

        /// <summary>
        /// Stores the invoice file under a caller-chosen ID and links the #temp numbers to it,
        /// returning pdfID as given.
        /// </summary>
        public int InsertInvoicePDF(byte[] PDF, int PageCount, string userName, int pdfID) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 300;

            cmd.CommandText = @"INSERT INTO InvoicePDF (ID, PDF, Created, PageCount, CreatedBy)
                                VALUES (@pdfID, @PDF, GETDATE(), @PageCount, @userName)
                                INSERT INTO InvoicePDFDetail(InvoicePDFID, InvoiceNumber, PageNumber, PageCount, ClientNumber,InvoiceFile,InvoiceSeq)
                                SELECT @pdfID, n.InvoiceNumber, NULL, NULL, i.ClientNumber,i.InvoiceFile,i.InvoiceSeq
                                FROM #temp n
                                INNER JOIN InvoiceHeader i ON i.ID = n.InvoiceNumber";

            cmd.Parameters.Add("@PDF", SqlDbType.VarBinary).Value = PDF;
            cmd.Parameters.Add("@PageCount", SqlDbType.Int).Value = PageCount;
            cmd.Parameters.Add("@pdfID", SqlDbType.Int).Value = pdfID;
            cmd.Parameters.Add("@userName", SqlDbType.NVarChar).Value = userName;

            cmd.ExecuteNonQuery();

            return pdfID;
        }

        /// <summary>
        /// Rewrites an existing invoice file in place and adds detail rows for the #temp numbers.
        /// No extra block is appended and nothing is read back: the result is the InvoicePDFID
        /// argument, which CreateInvoicePDFs keeps as its next ID.
        /// </summary>
        public int UpdateInvoicePDF(byte[] PDF, int PageCount, int InvoicePDFID, int LastPageCount, string userName, int nextInvoicePDFID) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 300;

            cmd.CommandText = @"UPDATE InvoicePDF
                                SET PDF = @PDF, Created = GETDATE(), PageCount = @PageCount, CreatedBy = @userName
                                WHERE ID = @InvoicePDFID
                                INSERT INTO InvoicePDFDetail(InvoicePDFID, InvoiceNumber, PageNumber, PageCount, ClientNumber,InvoiceFile,InvoiceSeq)
                                SELECT
                                    @InvoicePDFID,
                                    n.InvoiceNumber,
                                    NULL,
                                    NULL,
                                    i.ClientNumber,
                                    i.InvoiceFile,
                                    i.InvoiceSeq
                                FROM #temp n
                                INNER JOIN InvoiceHeader i ON i.ID = n.InvoiceNumber";

            cmd.Parameters.Add("@PDF", SqlDbType.VarBinary).Value = PDF;
            cmd.Parameters.Add("@PageCount", SqlDbType.Int).Value = PageCount;
            cmd.Parameters.Add("@InvoicePDFID", SqlDbType.Int).Value = InvoicePDFID;
            cmd.Parameters.Add("@userName", SqlDbType.NVarChar).Value = userName;

            cmd.ExecuteNonQuery();

            return InvoicePDFID;
        }

        /// <summary>
        /// Reads every invoice attachment in [Electronic Invoice PDF] that is non-empty and not yet
        /// linked to an InvoicePDFID, under the transaction. ConvertInvoicePDFs blanks each row it
        /// takes in the same transaction, so a later call in that transaction no longer returns it.
        /// </summary>
        public DataTable SelectOldInvoicePDFs(int quantity) {
            DataTable dt;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"SELECT
                                    Attachment,
                                    InvoiceNumber
                                FROM [Electronic Invoice PDF]
                                WHERE InvoicePDFID IS NULL
                                AND Attachment != 0x";

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                dt = new DataTable();
                dt.Load(reader);
            }

            return dt;
        }

        /// <summary>
        /// Returns the attachment of one invoice number, or null when no row has it.
        /// </summary>
        public byte[] SelectOldInvoicePDF(int InvoiceNumber) {
            byte[] buffer;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"SELECT
                                    Attachment
                                FROM [Electronic Invoice PDF]
                                WHERE InvoiceNumber = @InvoiceNumber";
            cmd.Parameters.Add("@InvoiceNumber", SqlDbType.Int).Value = InvoiceNumber;

            buffer = (byte[])cmd.ExecuteScalar();

            return buffer;
        }

        /// <summary>
        /// Counts with the same filter as SelectOldInvoicePDFs. No transaction is attached, which
        /// fits ConvertInvoicePDFs: it calls this before its first transaction and again in its
        /// loop condition, after each commit.
        /// </summary>
        public int CountOfOldInvoicePDFs() {
            int count;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"SELECT Count(InvoiceNumber)
                                FROM [Electronic Invoice PDF]
                                WHERE Attachment != 0x
                                AND InvoicePDFID IS NULL";

            count = (int)cmd.ExecuteScalar();

            return count;
        }

        /// <summary>
        /// Blanks the attachment instead of removing the row. The row then drops out of the select
        /// and the count, which is how ConvertInvoicePDFs marks an invoice as taken. The
        /// double-quoted name is read as an identifier because SqlClient connections run with
        /// QUOTED_IDENTIFIER on.
        /// </summary>
        public void DeleteOldInvoicePDF(int InvoiceNumber) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = "UPDATE \"Electronic Invoice PDF\" SET Attachment = 0x WHERE InvoiceNumber = @InvoiceNumber";
            cmd.Parameters.Add("@InvoiceNumber", SqlDbType.Int).Value = InvoiceNumber;

            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Loads every stored invoice font; names must be distinct for the callers' dictionaries.
        /// </summary>
        public DataTable SelectAllInvoicePDFFonts() {
            DataTable dt;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"SELECT FontName, Font FROM InvoicePDFFonts";

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                dt = new DataTable();
                dt.Load(reader);
            }

            return dt;
        }

        /// <summary>
        /// Same parameterised IN list as SelectPayCheckPDFFonts; the list needs at least one name.
        /// </summary>
        public DataTable SelectInvoicePDFFonts(List<string> fonts) {
            DataTable dt;
            cmd = new SqlCommand();
            cmd.Connection = conn;

            cmd.CommandText = @"SELECT FontName, Font
                                FROM InvoicePDFFonts
                                WHERE FontName IN(";
            for (int i = 0; i < fonts.Count - 1; i++) {
                cmd.CommandText += "@font" + i + ",";
                cmd.Parameters.Add("@font" + i, SqlDbType.NVarChar).Value = fonts[i];
            }
            cmd.CommandText += "@font" + (fonts.Count - 1) + ")";
            cmd.Parameters.Add("@font" + (fonts.Count - 1), SqlDbType.NVarChar).Value = fonts[fonts.Count - 1];

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                dt = new DataTable();
                dt.Load(reader);
            }

            return dt;
        }

        /// <summary>
        /// W2 counterpart of the chunk read, matched on W2Number in W2PDFDetail; with no detail row
        /// the result has a null Pdf.
        /// </summary>
        public PdfDataRow SelectW2PDFChunk(int W2ID) {
            PdfDataRow pdfData;
            cmd = new SqlCommand();
            cmd.Connection = conn;

            cmd.CommandText = "SELECT p.PDF, s.PageNumber, s.PageCount FROM W2PDF p INNER JOIN W2PDFDetail s ON s.W2PDFID = p.ID WHERE s.W2Number = @W2ID";
            cmd.Parameters.Add("@W2ID", SqlDbType.Int).Value = W2ID;

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                pdfData = new PdfDataRow();
                if (reader.Read()) {
                    pdfData.Pdf = (byte[])reader.GetValue(0);
                    pdfData.Details.Add(new PdfDetailRow(W2ID, reader.GetInt32(1), reader.GetInt32(2)));
                }
            }

            return pdfData;
        }

        // W2s
        public bool DoesW2PDFTableExist() {
            // Same existence test, for the W2PDF table.
            byte exists;
            cmd = new SqlCommand();
            cmd.Connection = conn;

            cmd.CommandText = @"SELECT CASE WHEN EXISTS
                                (
                                      SELECT *
                                      FROM INFORMATION_SCHEMA.TABLES
                                      WHERE TABLE_NAME = 'W2PDF'
                                ) THEN 1
                                ELSE 0
                                END";
            exists = Convert.ToByte(cmd.ExecuteScalar());

            return exists == 1;
        }

        /// <summary>
        /// Returns one W2 font's bytes, or null when the name is absent.
        /// </summary>
        public byte[] SelectW2PDFFont(string name) {
            byte[] buffer;
            cmd = new SqlCommand();
            cmd.Connection = conn;

            cmd.CommandText = "SELECT Font FROM W2PDFFonts WHERE FontName = @name";
            cmd.Parameters.Add("@name", SqlDbType.NVarChar).Value = name;

            buffer = (byte[])cmd.ExecuteScalar();

            return buffer;
        }

        /// <summary>
        /// Adds a W2 font row under the current transaction without checking for an existing name.
        /// </summary>
        public void InsertW2PDFFont(byte[] Font, string name) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;

            cmd.CommandText = "INSERT INTO W2PDFFonts (Font, FontName) VALUES (@Font, @FontName)";
            cmd.Parameters.Add("@Font", SqlDbType.VarBinary).Value = Font;
            cmd.Parameters.Add("@FontName", SqlDbType.NVarChar).Value = name;

            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Overwrites every W2 font row with this name; a missing name changes nothing.
        /// </summary>
        public void UpdateW2PDFFont(byte[] Font, string name) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;

            cmd.CommandText = "UPDATE W2PDFFonts SET Font = @Font WHERE FontName = @FontName";
            cmd.Parameters.Add("@Font", SqlDbType.VarBinary).Value = Font;
            cmd.Parameters.Add("@FontName", SqlDbType.NVarChar).Value = name;

            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Same shape as the pay check version with FirstW2ID and LastW2ID, and without the
        /// transaction attached, so it runs before BeginTransaction.
        /// </summary>
        public DataTable SelectExistingW2PDF() {
            DataTable dt = new DataTable();
            DataRow dr;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.CommandTimeout = 900;

            cmd.CommandText = @"SELECT p.ID, p.PDF, p.Created, p.PageCount, i.W2Number AS FirstW2ID, NULL AS LastW2ID FROM W2PDF p INNER JOIN W2PDFDetail i ON i.W2PDFID = p.ID AND i.PageNumber = 0 WHERE p.ID = (SELECT MAX(ID) FROM W2PDF)";

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                reader.Read();
                dt.Columns.Add("ID", typeof(int));
                dt.Columns.Add("PDF", typeof(byte[]));
                dt.Columns.Add("Created", typeof(DateTime));
                dt.Columns.Add("PageCount", typeof(int));
                dt.Columns.Add("FirstW2ID", typeof(int));
                dt.Columns.Add("LastW2ID", typeof(int));

                if (reader.HasRows) {
                    dr = dt.NewRow();
                    dr["ID"] = reader.GetInt32(0);
                    dr["PDF"] = (byte[])reader.GetValue(1);
                    dr["Created"] = reader.GetSqlValue(2);
                    dr["PageCount"] = reader.GetInt32(3);
                    dr["FirstW2ID"] = reader.GetInt32(4);
                    dr["LastW2ID"] = reader.GetValue(5);
                    dt.Rows.Add(dr);
                } else {
                    dr = dt.NewRow();
                    dr["ID"] = DBNull.Value;
                    dr["PDF"] = DBNull.Value;
                    dr["Created"] = DBNull.Value;
                    dr["PageCount"] = 0;
                    dr["FirstW2ID"] = -1;
                    dr["LastW2ID"] = DBNull.Value;
                    dt.Rows.Add(dr);
                }
            }

            return dt;
        }

        /// <summary>
        /// Writes the W2 file and one detail row per W2ID in #temp; there is no join, so no #temp
        /// row is dropped for lack of a matching record. SCOPE_IDENTITY() is used directly in the
        /// statements instead of a variable.
        /// </summary>
        public int InsertW2PDF(byte[] PDF, int PageCount, string userName) {
            int fID;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 300;

            cmd.CommandText = @"INSERT INTO W2PDF (PDF, Created, PageCount, CreatedBy) VALUES (@PDF, GETDATE(), @PageCount, @userName); " +
                              "INSERT INTO W2PDFDetail(W2PDFID, W2Number, PageNumber, PageCount) SELECT SCOPE_IDENTITY(), n.W2ID, NULL, NULL FROM #temp n; SELECT SCOPE_IDENTITY()";

            cmd.Parameters.Add("@PDF", SqlDbType.VarBinary).Value = PDF;
            cmd.Parameters.Add("@PageCount", SqlDbType.Int).Value = PageCount;
            cmd.Parameters.Add("@userName", SqlDbType.VarChar).Value = userName;

            // SCOPE_IDENTITY() returns a numeric value, not an int, so Convert.ToInt32 is used
            // where a direct unbox would throw.
            fID = Convert.ToInt32(cmd.ExecuteScalar());

            return fID;
        }

        /// <summary>
        /// Rewrites an existing W2 file in place and adds detail rows for the #temp numbers. The
        /// result is re-read from W2PDFDetail by W2PDFID, so it equals the ID passed in whenever at
        /// least one detail row exists for it; with none, the scalar is null and the unbox throws.
        /// </summary>
        public int UpdateW2PDF(byte[] PDF, int PageCount, int W2PDFID, int LastPageCount, string userName, int nextW2Max) {
            int nW2PDFID;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 300;

            cmd.CommandText = @"UPDATE W2PDF " +
                              "SET PDF = @PDF, Created = GETDATE(), PageCount = @PageCount, CreatedBy = @userName " +
                              "WHERE ID = @W2PDFID; " +
                              "INSERT INTO W2PDFDetail(W2PDFID, W2Number, PageNumber, PageCount) " +
                              "SELECT @W2PDFID, n.W2ID, NULL, NULL " +
                              "FROM #temp n; ";
            // When nextW2Max is not -1, this block empties #Nxt, copies the ID and F of the
            // Reports row whose ID is @Max into it with Type 2, sets that row's W2PDFID to @Max,
            // then clears W2ID on Reports rows whose W2PDFID is already @W2PDFID.
            cmd.CommandText += nextW2Max == -1 ? "" : "TRUNCATE TABLE #Nxt INSERT INTO #Nxt(ID, PageCount, [Type]) SELECT i.ID, i.F,2 FROM Reports i WHERE ID = @Max UPDATE i SET i.W2PDFID = @Max FROM Reports i INNER JOIN #Nxt x ON i.ID = x.ID UPDATE Reports set W2PDFID= @W2PDFID, W2ID = NULL WHERE W2ID IS NOT NULL AND W2PDFID = @W2PDFID";

            cmd.Parameters.Add("@PDF", SqlDbType.VarBinary).Value = PDF;
            cmd.Parameters.Add("@PageCount", SqlDbType.Int).Value = PageCount;
            cmd.Parameters.Add("@W2PDFID", SqlDbType.Int).Value = W2PDFID;
            cmd.Parameters.Add("@LastPageCount", SqlDbType.Int).Value = LastPageCount;
            cmd.Parameters.Add("@userName", SqlDbType.NVarChar).Value = userName;
            cmd.Parameters.Add("@Max", SqlDbType.Int).Value = nextW2Max;

            cmd.ExecuteNonQuery();

            // Reuses the command, so the earlier parameters remain attached alongside @W2Number.
            cmd.CommandText = @"SELECT W2PDFID FROM W2PDFDetail WHERE W2PDFID=@W2Number";
            cmd.Parameters.Add("@W2Number", SqlDbType.Int).Value = W2PDFID;

            nW2PDFID = (Int32)cmd.ExecuteScalar();


            return nW2PDFID;
        }

        /// <summary>
        /// Lists W2 attachments not yet moved: PDF format, not e-mailed, RepKey W2, no W2PDFID,
        /// non-empty and with a positive W2ID, all loaded at once under the transaction.
        /// </summary>
        public DataTable SelectOldW2PDFs(int quantity) {
            DataTable dt;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"SELECT Attachment, W2ID FROM Reports WHERE DocumentFormat = 'PDF' AND EmailID IS NULL AND RepKey = 'W2' AND W2PDFID IS NULL AND Attachment != 0x AND W2ID > 0";

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                dt = new DataTable();
                dt.Load(reader);
            }

            return dt;
        }

        /// <summary>
        /// Returns the attachment of a Reports row with this W2ID, with no RepKey filter, or null
        /// when none matches.
        /// </summary>
        public byte[] SelectOldW2PDF(int W2ID) {
            byte[] buffer;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"SELECT
                                    Attachment
                                FROM Reports
                                WHERE W2ID = @W2ID";
            cmd.Parameters.Add("@W2ID", SqlDbType.Int).Value = W2ID;

            buffer = (byte[])cmd.ExecuteScalar();

            return buffer;
        }

        /// <summary>
        /// Counts with the same filter as SelectOldW2PDFs and no transaction, for the start total
        /// and loop condition of ConvertW2PDFs.
        /// </summary>
        public int CountOfOldW2PDFs() {
            int count;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"SELECT
                                    Count(W2ID)
                                FROM Reports
                                WHERE DocumentFormat = 'PDF'
                                AND EmailID IS NULL
                                AND RepKey = 'W2'
                                AND W2PDFID IS NULL
                                AND Attachment != 0x
                                AND W2ID > 0";

            count = (int)cmd.ExecuteScalar();

            return count;
        }

        /// <summary>
        /// Blanks every Reports attachment with this W2ID, with no RepKey or format filter, so
        /// those rows leave the W2 select and count.
        /// </summary>
        public void DeleteOldW2PDF(int W2ID) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = "UPDATE Reports SET Attachment = 0x WHERE W2ID = @W2ID";
            cmd.Parameters.Add("@W2ID", SqlDbType.Int).Value = W2ID;

            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Loads every stored W2 font; names must be distinct for the callers' dictionaries.
        /// </summary>
        public DataTable SelectAllW2PDFFonts() {
            DataTable dt;
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.CommandTimeout = 3600;

            cmd.CommandText = @"SELECT FontName, Font FROM W2PDFFonts";

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                dt = new DataTable();
                dt.Load(reader);
            }

            return dt;
        }

        /// <summary>
        /// Same parameterised IN list as the other font lookups; the list needs at least one name.
        /// </summary>
        public DataTable SelectW2PDFFonts(List<string> fonts) {
            DataTable dt;
            cmd = new SqlCommand();
            cmd.Connection = conn;

            cmd.CommandText = "SELECT FontName, Font FROM W2PDFFonts WHERE FontName IN(";
            for (int i = 0; i < fonts.Count - 1; i++) {
                cmd.CommandText += "@font" + i + ",";
                cmd.Parameters.Add("@font" + i, SqlDbType.NVarChar).Value = fonts[i];
            }
            cmd.CommandText += "@font" + (fonts.Count - 1) + ")";
            cmd.Parameters.Add("@font" + (fonts.Count - 1), SqlDbType.NVarChar).Value = fonts[fonts.Count - 1];

            using (SqlDataReader reader = cmd.ExecuteReader()) {
                dt = new DataTable();
                dt.Load(reader);
            }

            return dt;
        }

        /// <summary>
        /// SELECT INTO creates the session table #tempCheckLogID with #temp's columns and copies
        /// its rows, so #temp must already exist, which BeginTransaction ensures.
        /// </summary>
        public void CreateCheckLogIDTempTable() {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;

            cmd.CommandText = "SELECT * INTO #tempCheckLogID FROM #temp";

            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Inserts each CheckLogID of the table with one round trip per row. One parameter is
        /// reused and its Value is set from the row before each execute; SourceColumn and
        /// UpdatedRowSource only matter to a DataAdapter, so the Value assignment is what binds the
        /// data. An empty table inserts nothing.
        /// </summary>
        public void FillCheckLogIDTempTable(DataTable table) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;

            cmd.CommandText = "INSERT INTO #tempCheckLogID(CheckLogID) SELECT @CheckLogID";
            cmd.Parameters.Add("@CheckLogID", SqlDbType.Int).SourceColumn = "CheckLogID";

            cmd.UpdatedRowSource = UpdateRowSource.None;

            foreach (DataRow row in table.Rows) {
                cmd.Parameters["@CheckLogID"].Value = row["CheckLogID"];

                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates #tempInvoiceNumber from #temp's layout and rows in the same way; #temp must
        /// exist.
        /// </summary>
        public void CreateInvoiceNumberTempTable() {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;

            cmd.CommandText = "SELECT * INTO #tempInvoiceNumber FROM #temp";

            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Inserts the InvoiceNumber column of each row, one execute per row; an empty table
        /// inserts nothing.
        /// </summary>
        public void FillInvoiceNumberTempTable(DataTable table) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;

            cmd.CommandText = "INSERT INTO #tempInvoiceNumber(InvoiceNumber) SELECT @InvoiceNumber";
            cmd.Parameters.Add("@InvoiceNumber", SqlDbType.Int).SourceColumn = "InvoiceNumber";

            cmd.UpdatedRowSource = UpdateRowSource.None;

            foreach (DataRow row in table.Rows) {
                cmd.Parameters["@InvoiceNumber"].Value = row["InvoiceNumber"];

                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates #tempW2ID from #temp's layout and rows; #temp must exist.
        /// </summary>
        public void CreateW2IDTempTable() {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;

            cmd.CommandText = "SELECT * INTO #tempW2ID FROM #temp";

            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Inserts each row's ID column as a W2ID, one execute per row. The callers build their
        /// tables with a column named ID, which this method reads.
        /// </summary>
        public void FillW2IDTempTable(DataTable table) {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;

            cmd.CommandText = "INSERT INTO #tempW2ID(W2ID) SELECT @W2ID";
            cmd.Parameters.Add("@W2ID", SqlDbType.Int).SourceColumn = "ID";

            foreach (DataRow row in table.Rows) {
                cmd.Parameters["@W2ID"].Value = row["ID"];

                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates the session temp tables before opening the transaction, then keeps the
        /// transaction for the write methods. #temp holds one InvoiceNumber per row with a primary
        /// key, so a number can appear only once.
        /// </summary>
        public void BeginTransaction() {
            cmd = new SqlCommand();
            cmd.Connection = conn;

            cmd.CommandText = @"CREATE TABLE #temp(InvoiceNumber int PRIMARY KEY)
                                CREATE TABLE #Nxt(PageCount int, ID int,[Type] int)";
            cmd.ExecuteNonQuery();

            // The tables above were created outside this transaction, so a rollback leaves them in
            // place; calling BeginTransaction again while they still exist fails on CREATE TABLE.
            trans = conn.BeginTransaction();
        }

        /// <summary>
        /// Drops #temp and #Nxt inside the transaction, guarded by an existence test on #temp only,
        /// and then commits, so a later BeginTransaction on this connection can create them again.
        /// The other session temp tables are not dropped here.
        /// </summary>
        public void CommitTransaction() {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;

            cmd.CommandText = @"IF OBJECT_ID(N'tempdb..#temp') IS NOT NULL
	                            BEGIN 
		                            DROP TABLE #temp 
		                            DROP TABLE #Nxt 
	                            END";
            cmd.ExecuteNonQuery();

            trans.Commit();
        }

        /// <summary>
        /// Undoes every statement run under the transaction since BeginTransaction, including font
        /// writes, inserted or rewritten files and blanked attachments.
        /// </summary>
        public void RollbackTransaction() {
            cmd = new SqlCommand();
            cmd.Connection = conn;
            cmd.Transaction = trans;
            trans.Rollback();
        }

        /// <summary>
        /// Closes the connection when open. Closing a connection with a pending transaction rolls
        /// that transaction back.
        /// </summary>
        public void Dispose() {
            if (conn.State == ConnectionState.Open) {
                conn.Close();
            }
        }
    }

    /// <summary>
    /// Keeps four connection settings and passes them unchanged to a new DataManager on every
    /// CreateDataManager call, so each Util operation gets its own manager and disposes it itself.
    /// </summary>
    public class DataFactory : IDataFactory {
        private string serverName;
        private string databaseName;
        private string userName;
        private string password;

        public DataFactory(string ServerName, string DatabaseName, string UserName = "", string Password = "") {
            serverName = ServerName;
            databaseName = DatabaseName;
            userName = UserName;
            password = Password;
        }

        public IDataManager CreateDataManager() {

            return new DataManager(serverName, databaseName, userName, password);
        }
    }

    /// <summary>
    /// The set of operations Util uses; Util reaches the database only through this interface, so
    /// any IDataFactory can supply the managers.
    /// </summary>
    public interface IDataManager : IDisposable {
        bool DoesPayCheckPDFTableExist();
        bool DoesInvoicePDFTableExist();
        PdfDataRow SelectInvoicePDFChunk(int InvoiceNumber);
        List<PdfDataRow> SelectInvoicePDFChunks(int[] InvoiceNumbers, bool ignoreInvalidInvoices);
        void InsertInvoicePDFFont(byte[] Font, string name);
        void UpdateInvoicePDFFont(byte[] Font, string name);
        DataTable SelectExistingInvoicePDF();
        int InsertInvoicePDF(byte[] PDF, int PageCount, string userName);
        int UpdateInvoicePDF(byte[] PDF, int PageCount, int InvoicePDFID, int LastPageCount, string userName, int nextInvoicePDFID);
        DataTable SelectOldInvoicePDFs(int quantity);
        int CountOfOldInvoicePDFs();
        void DeleteOldInvoicePDF(int InvoiceNumber);
        DataTable SelectAllInvoicePDFFonts();
        DataTable SelectInvoicePDFFonts(string FontsUsed);
        bool DoesW2PDFTableExist();
        PdfDataRow SelectW2PDFChunk(int W2ID);
        void InsertW2PDFFont(byte[] Font, string name);
        void UpdateW2PDFFont(byte[] Font, string name);
        DataTable SelectExistingW2PDF();
        int InsertW2PDF(byte[] PDF, int PageCount, string userName);
        int UpdateW2PDF(byte[] PDF, int PageCount, int W2PDFID, int LastPageCount, string userName, int nextW2Max);
        DataTable SelectOldW2PDFs(int quantity);
        int CountOfOldW2PDFs();
        void DeleteOldW2PDF(int W2ID);
        DataTable SelectAllW2PDFFonts();
        DataTable SelectW2PDFFonts(string FontsUsed);
        void CreateCheckLogIDTempTable();
        void FillCheckLogIDTempTable(DataTable table);
        void CreateInvoiceNumberTempTable();
        void FillInvoiceNumberTempTable(DataTable table);
        void CreateW2IDTempTable();
        void FillW2IDTempTable(DataTable table);
        PdfDataRow SelectPayCheckPDFChunk(int CheckLogID);
        void InsertPayCheckPDFFont(byte[] Font, string name);
        void UpdatePayCheckPDFFont(byte[] Font, string name);
        DataTable SelectExistingPayCheckPDF();
        int InsertPayCheckPDF(byte[] PDF, int PageCount, int BatchID, string userName);
        int UpdatePayCheckPDF(byte[] PDF, int PageCount, int BatchID, int ID, int LastPageCount, string userName, int nextPayCheckPDFID);
        byte[] SelectOldPayCheckPDF(int CheckLogID);
        int CountOfOldPayCheckPDFs();
        void DeleteOldPDFsInBatch(int batchID);
        DataTable SelectAllPayCheckPDFFonts();
        DataTable SelectPayCheckPDFFonts(string FontsUsed);
        DataTable SelectBatchesThatHavePDFs();
        DataTable SelectCheckLogIDsForBatch(int batchID);
        void BeginTransaction();
        void CommitTransaction();
        void RollbackTransaction();
    }

    /// <summary>
    /// Util calls CreateDataManager once per public operation.
    /// </summary>
    public interface IDataFactory {
        IDataManager CreateDataManager();
    }
}
