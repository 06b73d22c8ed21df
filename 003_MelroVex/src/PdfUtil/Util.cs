/*
 * Stores pay check, AR invoice and W2 PDFs as pages inside shared combined PDF files and pulls one
 * document's pages back out. The Create methods read split PDF files from disk, find each page's
 * ID from its dictionary entry or a text marker, tag the page and append it to the newest stored
 * file until that file reaches the page limit, then deflate the result and save it through
 * IDataManager inside a transaction. The Convert methods move older single-document attachments
 * into combined files the same way. The Get methods copy the pages tagged with one ID into a new
 * document and attach or remove fonts.
 */
using System;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;
using System.IO;
using System.Data;
using PdfSharp.Pdf.Content;
using PdfSharp.Pdf.Content.Objects;
using System.Runtime;

namespace MelroVex.PdfUtil {
    public class Util {
        /// <summary>
        /// Page limit of a combined file, compared against PageCount. A file stops taking new
        /// documents once it holds 121 pages or more, but the pages of the document being added
        /// still go in, so a file can end up longer.
        /// </summary>
        private const int MAXFILESIZE = 121;
        /// <summary>
        /// Marker text that the input PDFs place just before a document's ID in the page content;
        /// GetItemFromPage reads the number after it and ReplaceItemInPage cuts it out.
        /// </summary>
        private const string SEARCHKEY = "!#&@$^%-*+_#";
        /// <summary>
        /// A single-byte encoding, so one character stands for one content-stream byte;
        /// ReplaceItemInPage relies on that to cut by byte positions through a string.
        /// </summary>
        private static System.Text.Encoding ansi = System.Text.Encoding.GetEncoding("windows-1252");

        /// <summary>
        /// Progress text. When nothing is subscribed, most methods write the same text to the
        /// console instead, but GetInvoicePDFs and GetInvoicePDFsNoFonts then report nothing.
        /// </summary>
        public delegate void StatusChangedEventHandler(string status);
        public event StatusChangedEventHandler StatusChanged;

        /// <summary>
        /// Source of a fresh IDataManager for each public operation, disposed at the end of that
        /// operation's using block.
        /// </summary>
        private IDataFactory dataFactory;

        public IDataFactory DataFactory { get { return dataFactory; } }

        public Util(IDataFactory DataFactory) {
            dataFactory = DataFactory;
        }

        /// <summary>
        /// Builds the default DataFactory, passing the settings through unchanged.
        /// </summary>
        public Util(string ServerName, string DatabaseName, string UserName = "", string Password = "") {
            dataFactory = new DataFactory(ServerName, DatabaseName, UserName, Password);
        }

        /// <summary>
        /// Reads input files FilePath.1 to FilePath.Amount in order and stores their pages into
        /// combined pay check files, one transaction per input file. An input file is deleted only
        /// after its transaction commits; a failed delete is ignored, while any other error rolls
        /// back the current file and rethrows, leaving it and later files on disk.
        /// </summary>
        public void CreatePayCheckPDFs(string FilePath, int BatchNumber, int Amount, string UserName) {
            using (IDataManager dm = dataFactory.CreateDataManager()) {
                if (dm.DoesPayCheckPDFTableExist() == false) {
                    throw new Exception("Please update your database to continue with the creation of PAY Check PDFs.");
                }

                int pdfCount = 1;
                // Stored fonts are loaded once and shared by every combined document through
                // pdfo.Fonts; after each input file all of them are written back.
                System.Data.DataTable PdfFontsTable = dm.SelectAllPayCheckPDFFonts();
                System.Collections.Generic.Dictionary<string, PdfSharp.Pdf.DBFont> PdfFonts = new System.Collections.Generic.Dictionary<string, PdfSharp.Pdf.DBFont>();
                for (int i = 0; i < PdfFontsTable.Rows.Count; i++) {
                    PdfFonts.Add((string)PdfFontsTable.Rows[i]["FontName"], new DBFont((string)PdfFontsTable.Rows[i]["FontName"], (byte[])PdfFontsTable.Rows[i]["Font"], false));
                }

                // These carry over between input files: a check whose pages continue at the start
                // of the next file still counts as the same check, and each save hands the ID
                // returned by the previous save to UpdatePayCheckPDF.
                int lastItem = -1, currentItem, nextPdfid = -1;
                for (; pdfCount <= Amount; pdfCount++) {
                    PdfDocument pdf = PdfReader.Open(FilePath + "." + pdfCount, PdfDocumentOpenMode.Import);
                    try {
                        MemoryStream pdfByteStream = null;
                        // The newest stored file is read before the transaction opens. If it has
                        // PDF bytes, the first pass reopens it for appending; otherwise a new
                        // document is started.
                        DataTable pdfData = dm.SelectExistingPayCheckPDF();
                        if (pdfData.Rows.Count > 0 && pdfData.Rows[0]["PDF"] != DBNull.Value) {
                            pdfByteStream = Decode((byte[])pdfData.Rows[0]["PDF"]);
                        }
                        dm.BeginTransaction();
                        try {
                            // j advances only inside the inner while, so each pass of this loop
                            // saves one combined file and the next pass starts at the first page
                            // not yet stored.
                            for (int j = 0; j < pdf.PageCount;) {
                                // Only the first pass can reopen the stored file: after an update
                                // pdfByteStream is set to null, and after an insert it was already
                                // null, so every later pass starts a new document.
                                PdfDocument pdfo = pdfByteStream == null ? new PdfDocument() : PdfReader.Open(pdfByteStream, PdfDocumentOpenMode.Modify);
                                try {
                                    if (pdfByteStream == null) {
                                        pdfo.Version = 14;
                                        pdfo.Info.Title = "Pay Check";
                                        pdfo.Info.Creator = "WinTeam";
                                        pdfo.Info.Author = "WinTeam";
                                        pdfo.Info.Elements.SetString("/Producer", "WinTeam");
                                    } else {
                                        // The stream has been read into pdfo by now and is closed,
                                        // but the variable stays non-null; the null tests below
                                        // use it as the flag for appending to an existing file.
                                        pdfByteStream.Close();
                                        pdfByteStream.Dispose();
                                    }

                                    // Each pass collects the distinct CheckLogIDs it stores; the
                                    // HashSet keeps a check spanning several pages to one row in
                                    // checkLogIdTable.
                                    var checkLogIdCollection = new System.Collections.Generic.HashSet<int>();
                                    var checkLogIdTable = new DataTable();
                                    checkLogIdTable.Columns.Add("CheckLogID", typeof(int));

                                    int newPageCount = pdfo.PageCount;
                                    // A reopened file must have the page count recorded for it. A
                                    // mismatch means the bytes and the row disagree, and the throw
                                    // rolls back the whole input file.
                                    if (pdfByteStream != null && newPageCount != (int)pdfData.Rows[0]["PageCount"]) {
                                        throw new Exception("Paycheck PDF file (" + (int)pdfData.Rows[0]["ID"] + ") is corrupt.");
                                    }
                                    // The newest file is full, and this page does not go on with
                                    // its last check. Dropping the stream makes the next pass start
                                    // a fresh document. j is unchanged, so no page is lost.
                                    if (newPageCount >= MAXFILESIZE && lastItem != GetItemFromPage(pdf.Pages[j], "CheckLogID")) {
                                        pdfByteStream = null;
                                        continue;
                                    }
                                    pdfo.Fonts = PdfFonts;
                                    currentItem = GetItemFromPage(pdf.Pages[j], "CheckLogID");
                                    // Pages are added while the file is under the limit, and past
                                    // it only while the next page belongs to the check just added.
                                    // Example: the stored file holds 119 pages and check 500 has
                                    // four pages; pages 120 and 121 go in under the limit, the
                                    // other two follow because lastItem equals currentItem, and
                                    // the file closes at 123 pages when the next page belongs to
                                    // another check.
                                    while (j < pdf.PageCount && (newPageCount < MAXFILESIZE || lastItem == currentItem)) {
                                        lastItem = currentItem;
                                        if (j + 1 < pdf.PageCount) {
                                            currentItem = GetItemFromPage(pdf.Pages[j + 1], "CheckLogID");
                                        } else {
                                            // -1 marks that no next page exists; it never equals a
                                            // valid ID, since any ID below 0 is rejected just
                                            // below.
                                            currentItem = -1;
                                        }
                                        // GetItemFromPage returns -1 when a page has neither a
                                        // dictionary entry nor a readable marker, so a page
                                        // without an ID stops the whole input file; the message
                                        // gives a 1-based page number.
                                        if (lastItem < 0) {
                                            throw new Exception("Specified PDF is missing CheckLogID on page " + (j + 1) + ".");
                                        }
                                        if (!checkLogIdCollection.Contains(lastItem)) {
                                            checkLogIdCollection.Add(lastItem);
                                            checkLogIdTable.Rows.Add(lastItem);
                                        }
                                        // The marker text is cut from the page content and the ID
                                        // stored in the page dictionary before import, and the
                                        // imported copy gets the entry again, so later reads find
                                        // the ID without parsing text.
                                        ReplaceItemInPage(pdf.Pages[j], "CheckLogID", lastItem);
                                        pdfo.Pages.Add(pdf.Pages[j++]).Elements["/CheckLogID"] = new PdfInteger(lastItem);
                                        newPageCount = pdfo.PageCount;
                                        // The page count in the message is j after its increment,
                                        // so it counts pages stored so far from this input file.
                                        if (StatusChanged != null) {
                                            StatusChanged("BatchID: " + BatchNumber + " (" + pdfCount + " of " + Amount + ") Processed " + j + " page(s) of " + pdf.PageCount);
                                        } else {
                                            System.Console.WriteLine("BatchID: " + BatchNumber + " (" + pdfCount + " of " + Amount + ") Processed " + j + " page(s) of " + pdf.PageCount);
                                        }
                                    }
                                    // The finished document is compressed by pdfo.Compress, saved
                                    // to memory and deflated again by Encode, the form Decode
                                    // expects when the file is read back.
                                    pdfo.Compress(true, true, true);
                                    byte[] data = null;
                                    using (MemoryStream pdfByteStreamNew = new MemoryStream()) {
                                        pdfo.Save(pdfByteStreamNew);
                                        data = pdfByteStreamNew.ToArray();
                                    }
                                    data = Encode(data);
                                    // The CheckLogIDs of this pass go to the session temp table
                                    // before the save call, all in the same transaction.
                                    dm.CreateCheckLogIDTempTable();
                                    dm.FillCheckLogIDTempTable(checkLogIdTable);
                                    // A null stream means this pass built a new document, so a row
                                    // is inserted; otherwise the reopened file's row is rewritten,
                                    // with the growth in pages passed as LastPageCount. Example: a
                                    // file stored with 100 pages that now has 121 passes 21.
                                    // Either way the returned ID becomes nextPdfid for the
                                    // following update.
                                    if (pdfByteStream == null) {
                                        nextPdfid = dm.InsertPayCheckPDF(data, pdfo.PageCount, BatchNumber, UserName);
                                    } else {
                                        nextPdfid = dm.UpdatePayCheckPDF(data, pdfo.PageCount, BatchNumber, (int)pdfData.Rows[0]["ID"], pdfo.PageCount - (int)pdfData.Rows[0]["PageCount"], UserName, nextPdfid);
                                        pdfByteStream = null;
                                    }
                                    GC.Collect();
                                } finally {
                                    if (pdfo != null) {
                                        pdfo.Dispose();
                                    }
                                }
                            }
                            // Runs once per input file, after all its passes. changed is set
                            // before the test, so every font already stored is updated, and each
                            // new font is inserted once and then marked as stored so later input
                            // files update it instead.
                            foreach (string key in PdfFonts.Keys) {
                                DBFont temp = PdfFonts[key];
                                temp.changed = true;
                                if (temp.isNew) {
                                    dm.InsertPayCheckPDFFont(temp.FontData, temp.name);
                                    temp.isNew = false;
                                } else if (temp.changed) {
                                    dm.UpdatePayCheckPDFFont(temp.FontData, temp.name);
                                }
                            }
                            dm.CommitTransaction();
                        } catch {
                            dm.RollbackTransaction();
                            throw;
                        }
                    } finally {
                        if (pdf != null) {
                            pdf.Dispose();
                        }
                    }
                    // Deletion happens only after a commit, because an exception leaves the loop
                    // before reaching it.
                    if (System.IO.File.Exists(FilePath + "." + pdfCount)) {
                        try {
                            System.IO.File.Delete(FilePath + "." + pdfCount);
                        } catch {
                        }
                    }
                }
            }
            // Reported after the manager is disposed, so the connection is already closed when
            // subscribers see it.
            if (StatusChanged != null) {
                StatusChanged("Finished");
            } else {
                System.Console.WriteLine("Finished");
            }
        }

        /// <summary>
        /// Moves pay check attachments still kept per check in Reports into combined files, batch
        /// by batch with one transaction per batch, and returns how many checks were moved. The
        /// batch query runs before the table test, so with no batches it throws even where the
        /// PayCheckPDF table is missing; with batches but no table it returns 0 without work.
        /// </summary>
        public int ConvertPayCheckPDFs() {
            int convertedDocuments = 0;
            int checkIndex;
            
            using (IDataManager dm = dataFactory.CreateDataManager()) {
                System.Data.DataTable pdfBatchIDs = dm.SelectBatchesThatHavePDFs();
                if (pdfBatchIDs.Rows.Count == 0) {
                    throw new Exception("No existing PDFs available to convert.");
                }
                if (dm.DoesPayCheckPDFTableExist() == false) {
                    return 0;
                }

                // Used only as the overall total in progress messages.
                int countOfOldPayCheckPDFs = dm.CountOfOldPayCheckPDFs();
                System.Data.DataTable PdfFontsTable = dm.SelectAllPayCheckPDFFonts();
                System.Collections.Generic.Dictionary<string, PdfSharp.Pdf.DBFont> PdfFonts = new System.Collections.Generic.Dictionary<string, PdfSharp.Pdf.DBFont>();
                for (int i = 0; i < PdfFontsTable.Rows.Count; i++) {
                    PdfFonts.Add((string)PdfFontsTable.Rows[i]["FontName"], new DBFont((string)PdfFontsTable.Rows[i]["FontName"], (byte[])PdfFontsTable.Rows[i]["Font"], false));
                }

                // 1-based position of the current batch in progress text; it advances after each
                // committed batch.
                var pdfNumberOfRecords = 1;
                foreach (DataRow pdfBatchID in pdfBatchIDs.Rows) {
                    dm.BeginTransaction();
                    checkIndex = 0;
                    try {
                        MemoryStream pdfByteStream = null;
                        // Read inside the batch's transaction, which this method attaches, so it
                        // sees the file saved for the previous batch.
                        System.Data.DataTable pdfData = dm.SelectExistingPayCheckPDF();
                        if (pdfData.Rows.Count > 0 && pdfData.Rows[0]["PDF"] != DBNull.Value) {
                            pdfByteStream = Decode((byte[])pdfData.Rows[0]["PDF"]);
                        }
                        var checkLogIdTable = new DataTable();
                        checkLogIdTable.Columns.Add("CheckLogID", typeof(int));
                        // The batch's CheckLogIDs are listed once; checkIndex walks through them
                        // across all passes of the batch.
                        System.Data.DataTable checkLogIdTableListing = dm.SelectCheckLogIDsForBatch((int)pdfBatchID["BatchLogID"]);
                        // checkIndex moves forward only inside the while loop. Each pass saves one
                        // combined file.
                        for (checkIndex = 0; checkIndex < checkLogIdTableListing.Rows.Count;) {
                            // Only the first pass of a batch can reopen the newest stored file;
                            // every later pass starts a new document.
                            PdfDocument pdfo = pdfByteStream == null ? new PdfDocument() : PdfReader.Open(pdfByteStream, PdfDocumentOpenMode.Modify);
                            try {
                                if (pdfByteStream == null) {
                                    pdfo.Version = 14;
                                    pdfo.Info.Title = "Pay Check";
                                    pdfo.Info.Creator = "WinTeam";
                                    pdfo.Info.Author = "WinTeam";
                                    pdfo.Info.Elements.SetString("/Producer", "WinTeam");
                                } else {
                                    pdfByteStream.Close();
                                    pdfByteStream.Dispose();
                                }
                                var newPageCount = pdfo.PageCount;
                                if (pdfByteStream != null && newPageCount != (int)pdfData.Rows[0]["PageCount"]) {
                                    throw new Exception("Paycheck PDF file (" + (int)pdfData.Rows[0]["ID"] + ") is corrupt.");
                                }
                                // Unlike the create loop, a full file is left whatever the next
                                // check is; continue starts the next pass with a new document and
                                // checkIndex unchanged.
                                if (newPageCount >= MAXFILESIZE) {
                                    pdfByteStream = null;
                                    continue;
                                }
                                pdfo.Fonts = PdfFonts;

                                // Whole checks are added while the file is under the limit; the
                                // test runs before each check, so the last one can take it past
                                // 121. Example: at 118 pages a five-page check is added in full,
                                // giving 123, and the pass ends.
                                while (checkIndex < checkLogIdTableListing.Rows.Count && (newPageCount < MAXFILESIZE)) {
                                    int CheckLogID = (int)checkLogIdTableListing.Rows[checkIndex]["CheckLogID"];
                                    byte[] buffer = dm.SelectOldPayCheckPDF(CheckLogID);
                                    // A CheckLogID with no Reports row gives null; it is skipped
                                    // and not counted as converted.
                                    if (buffer == null) {
                                        checkIndex++;
                                        continue;
                                    }
                                    var sourceByteStream = new MemoryStream();
                                    sourceByteStream.Write(buffer, 0, buffer.Length);
                                    // The attachment is opened from memory in import mode so its
                                    // pages can be copied into pdfo.
                                    PdfDocument sourcePdf = PdfReader.Open(sourceByteStream, PdfDocumentOpenMode.Import);
                                    try {
                                        for (int j = 0; j < sourcePdf.PageCount; j++) {
                                            pdfo.Pages.Add(sourcePdf.Pages[j]);
                                            // Each copied page is tagged with the CheckLogID right
                                            // after it is added, the same entry the create path
                                            // writes and AddPagesFromPDF reads.
                                            pdfo.Pages[pdfo.PageCount - 1].Elements["/CheckLogID"] = new PdfInteger(CheckLogID);
                                        }
                                    } finally {
                                        if (sourcePdf != null) {
                                            sourcePdf.Dispose();
                                        }
                                    }

                                    checkLogIdTable.Rows.Add(CheckLogID);
                                    newPageCount = pdfo.PageCount;
                                    checkIndex++;
                                    // Counts across all batches and becomes the method's result.
                                    convertedDocuments++;
                                    if (StatusChanged != null) {
                                        StatusChanged("BatchID: " + pdfBatchID["BatchLogID"] + " (" + pdfNumberOfRecords + " of " + pdfBatchIDs.Rows.Count + ") Processed " + checkIndex + " checks of " + checkLogIdTableListing.Rows.Count + " (" + convertedDocuments + " total of " + countOfOldPayCheckPDFs + ")");
                                    } else {
                                        System.Console.WriteLine("BatchID: " + pdfBatchID["BatchLogID"] + " (" + pdfNumberOfRecords + " of " + pdfBatchIDs.Rows.Count + ") Processed " + checkIndex + " checks of " + checkLogIdTableListing.Rows.Count + " (" + convertedDocuments + " total of " + countOfOldPayCheckPDFs + ")");
                                    }
                                }
                                pdfo.Compress(true, true, true);
                                byte[] data = null;
                                using (MemoryStream pdfByteStreamNew = new MemoryStream()) {
                                    pdfo.Save(pdfByteStreamNew);
                                    data = pdfByteStreamNew.ToArray();
                                }
                                data = Encode(data);
                                dm.CreateCheckLogIDTempTable();
                                dm.FillCheckLogIDTempTable(checkLogIdTable);
                                if (pdfByteStream == null) {
                                    dm.InsertPayCheckPDF(data, pdfo.PageCount, (int)pdfBatchID["BatchLogID"], "PDF Conversion");
                                } else {
                                    // -1 as the last argument skips the extra block in
                                    // UpdatePayCheckPDF; the returned ID is not needed here.
                                    dm.UpdatePayCheckPDF(data, pdfo.PageCount, (int)pdfBatchID["BatchLogID"], (int)pdfData.Rows[0]["ID"], pdfo.PageCount - (int)pdfData.Rows[0]["PageCount"], "PDF Conversion", -1);
                                    pdfByteStream = null;
                                }
                                // Cleared after each save so the next pass's detail rows hold only
                                // its own checks.
                                checkLogIdTable.Clear();
                            } finally {
                                if (pdfo != null) {
                                    pdfo.Dispose();
                                }
                            }
                        }

                        // After all passes, the batch's attachments are blanked in the same
                        // transaction; together with the new detail rows this keeps the batch out
                        // of later SelectBatchesThatHavePDFs results.
                        dm.DeleteOldPDFsInBatch((int)pdfBatchID["BatchLogID"]);

                        foreach (string key in PdfFonts.Keys) {
                            DBFont temp = PdfFonts[key];
                            temp.changed = true;
                            if (temp.isNew) {
                                dm.InsertPayCheckPDFFont(temp.FontData, temp.name);
                                temp.isNew = false;
                            } else if (temp.changed) {
                                dm.UpdatePayCheckPDFFont(temp.FontData, temp.name);
                            }
                        }

                        dm.CommitTransaction();
                    } catch {
                        // A failure undoes every file written for this batch and the blanking,
                        // then the exception goes on and later batches are not tried.
                        dm.RollbackTransaction();
                        throw;
                    }
                    pdfNumberOfRecords++;
                }
            }
            if (StatusChanged != null) {
                StatusChanged("Finished");
            } else {
                System.Console.WriteLine("Finished");
            }

            return convertedDocuments;
        }

        /// <summary>
        /// Rebuilds one check as its own PDF: the detail row names the stored file and page range,
        /// the file is inflated and opened for import, and the pages tagged with this CheckLogID
        /// are copied into a new document. Only the fonts those pages use are loaded and attached
        /// before saving. It throws when no detail row exists or no page in the range carries the
        /// ID.
        /// </summary>
        public byte[] GetPayCheckPDF(int CheckLogID) {
            using (IDataManager dm = dataFactory.CreateDataManager()) {
                PdfDataRow chunk = dm.SelectPayCheckPDFChunk(CheckLogID);
                if (chunk.Pdf == null) {
                    throw new Exception("No PDF associated with this CheckLogID.");
                }
                using (PdfDocument firstReportPdfDocument = PdfReader.Open(Decode(chunk.Pdf), PdfDocumentOpenMode.Import)) {
                    using (PdfDocument pdf = new PdfDocument()) {
                        pdf.Version = 14;
                        pdf.Info.Title = "Paycheck";
                        pdf.Info.Creator = "WinTeam";
                        pdf.Info.Author = "WinTeam";
                        pdf.Info.Elements.SetString("/Producer", "WinTeam");

                        AddPagesFromPDF(firstReportPdfDocument, pdf, CheckLogID, chunk.PageNumber, chunk.PageCount, "CheckLogID");
                        if (pdf.PageCount == 0) {
                            throw new Exception("Could not find associated PDF for this CheckLogID.");
                        }
                        // FontsUsed names the fonts referenced by the copied pages, so only those
                        // rows are fetched.
                        System.Data.DataTable PdfFontsTable = dm.SelectPayCheckPDFFonts(pdf.FontsUsed);
                        System.Collections.Generic.Dictionary<string, PdfDictionary> PdfFonts = new System.Collections.Generic.Dictionary<string, PdfDictionary>();
                        for (int i = 0; i < PdfFontsTable.Rows.Count; i++) {
                            PdfFonts.Add((string)PdfFontsTable.Rows[i]["FontName"], DBFont.FontExisting((byte[])PdfFontsTable.Rows[i]["Font"]));
                        }
                        pdf.AddFonts(PdfFonts);
                        using (MemoryStream pdfByteStream = new MemoryStream()) {
                            pdf.Save(pdfByteStream, true);
                            return pdfByteStream.ToArray();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same page extraction as GetPayCheckPDF, but the result is saved with fonts removed, so
        /// no font query runs.
        /// </summary>
        public byte[] GetPayCheckPDFNoFonts(int CheckLogID) {
            using (IDataManager dm = dataFactory.CreateDataManager()) {
                PdfDataRow chunk = dm.SelectPayCheckPDFChunk(CheckLogID);
                if (chunk.Pdf == null) {
                    throw new Exception("No PDF associated with this CheckLogID.");
                }
                using (PdfDocument firstReportPdfDocument = PdfReader.Open(Decode(chunk.Pdf), PdfDocumentOpenMode.Import)) {
                    using (PdfDocument pdf = new PdfDocument()) {
                        pdf.Version = 14;
                        pdf.Info.Title = "Paycheck";
                        pdf.Info.Creator = "WinTeam";
                        pdf.Info.Author = "WinTeam";
                        pdf.Info.Elements.SetString("/Producer", "WinTeam");

                        AddPagesFromPDF(firstReportPdfDocument, pdf, CheckLogID, chunk.PageNumber, chunk.PageCount, "CheckLogID");
                        if (pdf.PageCount == 0) {
                            throw new Exception("Could not find associated PDF for this CheckLogID.");
                        }
                        pdf.RemoveFonts();
                        using (MemoryStream pdfByteStream = new MemoryStream()) {
                            pdf.Save(pdfByteStream, true);
                            return pdfByteStream.ToArray();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Invoice counterpart of CreatePayCheckPDFs: the same numbered input files, per-file
        /// transaction, page limit and rule that one invoice's pages stay in one stored file, with
        /// InvoiceNumber as the page ID and the invoice tables for storage and fonts.
        /// </summary>
        public void CreateInvoicePDFs(string FilePath, int Amount, string UserName) {
            using (IDataManager dm = dataFactory.CreateDataManager()) {
                if (dm.DoesInvoicePDFTableExist() == false) {
                    throw new Exception("Please update your database to continue with the creation of AR Invoice PDFs.");
                }

                int pdfCount = 1;
                System.Data.DataTable PdfFontsTable = dm.SelectAllInvoicePDFFonts();
                System.Collections.Generic.Dictionary<string, PdfSharp.Pdf.DBFont> PdfFonts = new System.Collections.Generic.Dictionary<string, PdfSharp.Pdf.DBFont>();
                for (int i = 0; i < PdfFontsTable.Rows.Count; i++) {
                    PdfFonts.Add((string)PdfFontsTable.Rows[i]["FontName"], new DBFont((string)PdfFontsTable.Rows[i]["FontName"], (byte[])PdfFontsTable.Rows[i]["Font"], false));
                }

                // Carried across input files, as in the pay check version; nextPdfid is the ID
                // returned by the previous save.
                int lastItem = -1, currentItem, nextPdfid = -1;
                for (; pdfCount <= Amount; pdfCount++) {
                    PdfDocument pdf = PdfReader.Open(FilePath + "." + pdfCount, PdfDocumentOpenMode.Import);
                    try {
                        MemoryStream pdfByteStream = null;
                        // Read before BeginTransaction, which this method needs because
                        // SelectExistingInvoicePDF attaches no transaction.
                        System.Data.DataTable pdfData = dm.SelectExistingInvoicePDF();
                        if (pdfData.Rows.Count > 0 && pdfData.Rows[0]["PDF"] != DBNull.Value) {
                            pdfByteStream = Decode((byte[])pdfData.Rows[0]["PDF"]);
                        }
                        dm.BeginTransaction();
                        try {
                            for (int j = 0; j < pdf.PageCount;) {
                                PdfDocument pdfo = pdfByteStream == null ? new PdfDocument() : PdfReader.Open(pdfByteStream, PdfDocumentOpenMode.Modify);
                                try {
                                    if (pdfByteStream == null) {
                                        pdfo.Version = 14;
                                        pdfo.Info.Title = "Invoice";
                                        pdfo.Info.Creator = "WinTeam";
                                        pdfo.Info.Author = "WinTeam";
                                        pdfo.Info.Elements.SetString("/Producer", "WinTeam");
                                    } else {
                                        pdfByteStream.Close();
                                        pdfByteStream.Dispose();
                                    }

                                    var invoiceNumberCollection = new System.Collections.Generic.HashSet<int>();
                                    var invoiceNumberTable = new DataTable();
                                    invoiceNumberTable.Columns.Add("InvoiceNumber", typeof(int));

                                    int newPageCount = pdfo.PageCount;
                                    // A reopened file whose page count differs from its row rolls
                                    // back the whole input file.
                                    if (pdfByteStream != null && newPageCount != (int)pdfData.Rows[0]["PageCount"]) {
                                        throw new Exception("Invoice PDF file (" + (int)pdfData.Rows[0]["ID"] + ") is corrupt.");
                                    }
                                    // A full stored file is left only when this page starts a new
                                    // invoice; a page continuing the last invoice still goes into
                                    // it.
                                    if (newPageCount >= MAXFILESIZE && lastItem != GetItemFromPage(pdf.Pages[j], "InvoiceNumber")) {
                                        pdfByteStream = null;
                                        continue;
                                    }
                                    pdfo.Fonts = PdfFonts;
                                    currentItem = GetItemFromPage(pdf.Pages[j], "InvoiceNumber");
                                    // Same rule as the pay check loop: under the limit any page is
                                    // added, and past it only pages of the invoice just added.
                                    while (j < pdf.PageCount && (newPageCount < MAXFILESIZE || lastItem == currentItem)) {
                                        lastItem = currentItem;
                                        if (j + 1 < pdf.PageCount) {
                                            currentItem = GetItemFromPage(pdf.Pages[j + 1], "InvoiceNumber");
                                        } else {
                                            currentItem = -1;
                                        }
                                        // A page without an InvoiceNumber stops the whole input
                                        // file; the message gives a 1-based page number.
                                        if (lastItem < 0) {
                                            throw new Exception("Specified PDF is missing InvoiceNumber on page " + (j + 1) + ".");
                                        }
                                        if (!invoiceNumberCollection.Contains(lastItem)) {
                                            invoiceNumberCollection.Add(lastItem);
                                            invoiceNumberTable.Rows.Add(lastItem);
                                        }
                                        // The marker is cut from the content and the ID stored as
                                        // a page entry before the page is imported.
                                        ReplaceItemInPage(pdf.Pages[j], "InvoiceNumber", lastItem);
                                        pdfo.Pages.Add(pdf.Pages[j++]).Elements["/InvoiceNumber"] = new PdfInteger(lastItem);
                                        newPageCount = pdfo.PageCount;
                                        if (StatusChanged != null) {
                                            StatusChanged("PDFs (" + pdfCount + " of " + Amount + ") Processed " + j + " page(s) of " + pdf.PageCount);
                                        } else {
                                            System.Console.WriteLine("PDFs (" + pdfCount + " of " + Amount + ") Processed " + j + " page(s) of " + pdf.PageCount);
                                        }
                                    }
                                    pdfo.Compress(true, true, true);
                                    byte[] data = null;
                                    using (MemoryStream pdfByteStreamNew = new MemoryStream()) {
                                        pdfo.Save(pdfByteStreamNew);
                                        data = pdfByteStreamNew.ToArray();
                                    }
                                    data = Encode(data);
                                    dm.CreateInvoiceNumberTempTable();
                                    dm.FillInvoiceNumberTempTable(invoiceNumberTable);
                                    if (pdfByteStream == null) {
                                        nextPdfid = dm.InsertInvoicePDF(data, pdfo.PageCount, UserName);
                                    } else {
                                        // UpdateInvoicePDF returns the ID it was given, which
                                        // becomes nextPdfid.
                                        nextPdfid = dm.UpdateInvoicePDF(data, pdfo.PageCount, (int)pdfData.Rows[0]["ID"], pdfo.PageCount - (int)pdfData.Rows[0]["PageCount"], UserName, nextPdfid);
                                        pdfByteStream = null;
                                    }
                                    GC.Collect();
                                } finally {
                                    if (pdfo != null) {
                                        pdfo.Dispose();
                                    }
                                }
                            }
                            // Runs once per input file: new fonts are inserted once and marked as
                            // stored, all others are updated because changed is set before the
                            // test.
                            foreach (string key in PdfFonts.Keys) {
                                DBFont temp = PdfFonts[key];
                                temp.changed = true;
                                if (temp.isNew) {
                                    dm.InsertInvoicePDFFont(temp.FontData, temp.name);
                                    temp.isNew = false;
                                } else if (temp.changed) {
                                    dm.UpdateInvoicePDFFont(temp.FontData, temp.name);
                                }
                            }
                            dm.CommitTransaction();
                        } catch {
                            dm.RollbackTransaction();
                            throw;
                        }
                    } finally {
                        if (pdf != null) {
                            pdf.Dispose();
                        }
                    }
                    if (System.IO.File.Exists(FilePath + "." + pdfCount)) {
                        try {
                            System.IO.File.Delete(FilePath + "." + pdfCount);
                        } catch {
                        }
                    }
                }
            }
            if (StatusChanged != null) {
                StatusChanged("Finished");
            } else {
                System.Console.WriteLine("Finished");
            }
        }

        /// <summary>
        /// Packs all unconverted invoice attachments into combined files, one transaction per file.
        /// The loop repeats until the database count reaches 0 or the starting count is converted.
        /// </summary>
        public int ConvertInvoicePDFs() {
            // Counts moved invoices and becomes the result; it is also compared with the starting
            // count to end the loop.
            int convertedDocuments = 0;
            using (IDataManager dm = dataFactory.CreateDataManager()) {
                // The starting count caps the work: at most this many invoices are moved in one
                // call, even if more become eligible while it runs.
                int countOfOldInvoicePDFs = dm.CountOfOldInvoicePDFs();
                if (countOfOldInvoicePDFs == 0) {
                    throw new Exception("No existing PDFs available to convert.");
                }
                if (dm.DoesInvoicePDFTableExist() == false) {
                    return 0;
                }
                System.Data.DataTable PdfFontsTable = dm.SelectAllInvoicePDFFonts();
                System.Collections.Generic.Dictionary<string, PdfSharp.Pdf.DBFont> PdfFonts = new System.Collections.Generic.Dictionary<string, PdfSharp.Pdf.DBFont>();
                for (int i = 0; i < PdfFontsTable.Rows.Count; i++) {
                    PdfFonts.Add((string)PdfFontsTable.Rows[i]["FontName"], new DBFont((string)PdfFontsTable.Rows[i]["FontName"], (byte[])PdfFontsTable.Rows[i]["Font"], false));
                }
                var invoiceNumberTable = new DataTable();
                invoiceNumberTable.Columns.Add("InvoiceNumber", typeof(int));
                // The newest stored file is read once, before the loop and outside any
                // transaction; only the first pass can append to it.
                MemoryStream pdfByteStream = null;
                System.Data.DataTable pdfData = dm.SelectExistingInvoicePDF();
                if (pdfData.Rows.Count > 0 && pdfData.Rows[0]["PDF"] != DBNull.Value) {
                    pdfByteStream = Decode((byte[])pdfData.Rows[0]["PDF"]);
                }
                // Each pass fills one combined file in its own transaction. A continue inside this
                // do body jumps to the while condition, so a full stored file just leads to
                // another pass with a new document while work remains.
                do {
                    PdfDocument pdfo = pdfByteStream == null ? new PdfDocument() : PdfReader.Open(pdfByteStream, PdfDocumentOpenMode.Modify);
                    try {
                        if (pdfByteStream == null) {
                            pdfo.Version = 14;
                            pdfo.Info.Title = "Invoice";
                            pdfo.Info.Creator = "WinTeam";
                            pdfo.Info.Author = "WinTeam";
                            pdfo.Info.Elements.SetString("/Producer", "WinTeam");
                        } else {
                            pdfByteStream.Close();
                            pdfByteStream.Dispose();
                        }

                        int newPageCount = pdfo.PageCount;
                        // A reopened file must have its recorded page count, or the method throws
                        // before any transaction opens.
                        if (pdfByteStream != null && newPageCount != (int)pdfData.Rows[0]["PageCount"]) {
                            throw new Exception("Invoice PDF file (" + (int)pdfData.Rows[0]["ID"] + ") is corrupt.");
                        }
                        if (newPageCount >= MAXFILESIZE) {
                            pdfByteStream = null;
                            continue;
                        }

                        pdfo.Fonts = PdfFonts;

                        // The transaction opens after the full-file test, so a skipped pass opens
                        // none.
                        dm.BeginTransaction();
                        try {
                            while (pdfo.PageCount < MAXFILESIZE && convertedDocuments < countOfOldInvoicePDFs) {
                                // Asks for at most 10 rows or the pages left before the limit,
                                // whichever is smaller. Example: at 115 pages the argument is 6;
                                // at 50 pages it is 10.
                                System.Data.DataTable InvoiceTable = dm.SelectOldInvoicePDFs(MAXFILESIZE - pdfo.PageCount > 10 ? 10 : MAXFILESIZE - pdfo.PageCount);
                                // The page limit is tested before each invoice and all pages of
                                // that invoice are then added, so the last invoice can take the
                                // file past 121.
                                for (int i = 0; i < InvoiceTable.Rows.Count && pdfo.PageCount < MAXFILESIZE; i++) {
                                    // The query's Attachment != 0x filter excludes NULL, so the
                                    // cell holds a byte array here.
                                    byte[] buffer = (byte[])InvoiceTable.Rows[i]["Attachment"];
                                    int InvoiceNumber = (int)InvoiceTable.Rows[i]["InvoiceNumber"];
                                    MemoryStream pdfByteStreamSingle = new MemoryStream();
                                    pdfByteStreamSingle.Write(buffer, 0, buffer.Length);
                                    PdfDocument pdfSingle = PdfReader.Open(pdfByteStreamSingle, PdfDocumentOpenMode.Import);
                                    try {
                                        for (int j = 0; j < pdfSingle.PageCount; j++) {
                                            pdfo.Pages.Add(pdfSingle.Pages[j]);
                                            // Each page is tagged with the invoice number right
                                            // after it is added, the entry AddPagesFromPDF later
                                            // matches.
                                            pdfo.Pages[pdfo.PageCount - 1].Elements["/InvoiceNumber"] = new PdfInteger(InvoiceNumber);
                                        }
                                    } finally {
                                        if (pdfSingle != null) {
                                            pdfSingle.Dispose();
                                        }
                                    }
                                    invoiceNumberTable.Rows.Add(InvoiceNumber);
                                    // Blanking the attachment in the same transaction keeps later
                                    // SelectOldInvoicePDFs calls in this pass from returning the
                                    // invoice again, and a rollback restores it if the pass fails.
                                    dm.DeleteOldInvoicePDF(InvoiceNumber);
                                    convertedDocuments++;
                                    if (StatusChanged != null) {
                                        StatusChanged("Processed " + convertedDocuments + " Invoices of " + countOfOldInvoicePDFs + ".");
                                    } else {
                                        System.Console.WriteLine("Processed " + convertedDocuments + " Invoices of " + countOfOldInvoicePDFs + ".");
                                    }
                                }
                            }
                            pdfo.Compress(true, true, true);
                            byte[] data = null;
                            using (MemoryStream pdfByteStreamNew = new MemoryStream()) {
                                pdfo.Save(pdfByteStreamNew);
                                data = pdfByteStreamNew.ToArray();
                            }
                            data = Encode(data);
                            dm.CreateInvoiceNumberTempTable();
                            dm.FillInvoiceNumberTempTable(invoiceNumberTable);
                            // Only a pass that reopened the stored file updates it; every other
                            // pass inserts a new file.
                            if (pdfByteStream == null) {
                                dm.InsertInvoicePDF(data, pdfo.PageCount, "PDF Conversion");
                            } else {
                                dm.UpdateInvoicePDF(data, pdfo.PageCount, (int)pdfData.Rows[0]["ID"], pdfo.PageCount - (int)pdfData.Rows[0]["PageCount"], "PDF Conversion", -1);
                                pdfByteStream = null;
                            }
                            // Fonts are written after every pass; changed is set before the test,
                            // so all fonts not new are updated each time.
                            foreach (string key in PdfFonts.Keys) {
                                DBFont temp = PdfFonts[key];
                                temp.changed = true;
                                if (temp.isNew) {
                                    dm.InsertInvoicePDFFont(temp.FontData, temp.name);
                                    temp.isNew = false;
                                } else if (temp.changed) {
                                    dm.UpdateInvoicePDFFont(temp.FontData, temp.name);
                                }
                            }
                            dm.CommitTransaction();
                        } catch {
                            dm.RollbackTransaction();
                            throw;
                        }
                        // Cleared after commit so the next pass's detail rows hold only its own
                        // invoices.
                        invoiceNumberTable.Clear();
                    } finally {
                        if (pdfo != null) {
                            pdfo.Dispose();
                        }
                    }
                } while (convertedDocuments < countOfOldInvoicePDFs && dm.CountOfOldInvoicePDFs() > 0);
            }
            if (StatusChanged != null) {
                StatusChanged("Finished");
            } else {
                System.Console.WriteLine("Finished");
            }

            return convertedDocuments;
        }

        /// <summary>
        /// Builds one PDF from one or more invoices. A single number takes the single-chunk path,
        /// which does not check ignoreInvalidInvoices. More numbers fetch all detail rows in one
        /// query, grouped by stored file, so each file is inflated and opened once and its invoices
        /// copied in the order the query returned them. The fonts the copied pages use are then
        /// loaded and attached before saving.
        /// </summary>
        public byte[] GetInvoicePDFs(int[] InvoiceNumbers, bool ignoreInvalidInvoices = false) {
            using (IDataManager dm = dataFactory.CreateDataManager()) {
                using (PdfDocument pdf = new PdfDocument()) {
                    pdf.Version = 14;
                    pdf.Info.Title = "Invoice";
                    pdf.Info.Creator = "WinTeam";
                    pdf.Info.Author = "WinTeam";
                    pdf.Info.Elements.SetString("/Producer", "WinTeam");
                    // 1-based position of the invoice being added, for progress text.
                    int iterator = 1;
                    if (InvoiceNumbers.Length == 1) {
                        PdfDataRow chunk = dm.SelectInvoicePDFChunk(InvoiceNumbers[0]);
                        using (PdfDocument firstReportPdfDocument = PdfReader.Open(Decode(chunk.Pdf), PdfDocumentOpenMode.Import)) {
                            AddPagesFromPDF(firstReportPdfDocument, pdf, InvoiceNumbers[0], chunk.PageNumber, chunk.PageCount, "InvoiceNumber");
                        }
                    } else {
                        System.Collections.Generic.List<PdfDataRow> Rows = dm.SelectInvoicePDFChunks(InvoiceNumbers, ignoreInvalidInvoices);
                        // Sum of detail rows across all groups, used only as the total in progress
                        // text.
                        int totalCount = 0;
                        foreach (PdfDataRow row in Rows) {
                            totalCount += row.Details.Count;
                        }
                        foreach (PdfDataRow row in Rows) {
                            // Each stored file is inflated and opened once per group and disposed
                            // in the finally block even if copying throws.
                            PdfDocument LoopPdfDocument = PdfReader.Open(Decode(row.Pdf), PdfDocumentOpenMode.Import);
                            try {
                                foreach (PdfDetailRow details in row.Details) {
                                    if (this.StatusChanged != null) {
                                        this.StatusChanged("Adding Invoice Number " + details.ID + " to PDF. (" + iterator + " of " + totalCount + ")");
                                    }
                                    iterator++;
                                    // Copies only pages tagged with this invoice number inside its
                                    // recorded range; no match adds nothing.
                                    AddPagesFromPDF(LoopPdfDocument, pdf, details.ID, details.PageNumber, details.PageCount, "InvoiceNumber");
                                }
                            } finally {
                                if (LoopPdfDocument != null) {
                                    LoopPdfDocument.Dispose();
                                }
                            }
                        }
                    }

                    System.Collections.Generic.Dictionary<string, PdfDictionary> Fonts = new System.Collections.Generic.Dictionary<string, PdfDictionary>();
                    System.Data.DataTable FontTable = dm.SelectInvoicePDFFonts(pdf.FontsUsed);
                    // The counter is reused from 0 to walk the font rows.
                    iterator = 0;
                    for (; iterator < FontTable.Rows.Count; iterator++) {
                        Fonts.Add((string)FontTable.Rows[iterator]["FontName"], DBFont.FontExisting((byte[])FontTable.Rows[iterator]["Font"]));
                    }
                    pdf.AddFonts(Fonts);

                    using (MemoryStream pdfByteStream = new MemoryStream()) {
                        pdf.Save(pdfByteStream, true);
                        if (this.StatusChanged != null) {
                            this.StatusChanged("Finished creating PDF.");
                        }
                        return pdfByteStream.ToArray();
                    }
                }
            }
        }

        /// <summary>
        /// Same page collection as GetInvoicePDFs, but the result is saved with fonts removed, so
        /// no font query runs.
        /// </summary>
        public byte[] GetInvoicePDFsNoFonts(int[] InvoiceNumbers, bool ignoreInvalidInvoices = false) {
            using (IDataManager dm = dataFactory.CreateDataManager()) {
                using (PdfDocument pdf = new PdfDocument()) {
                    pdf.Version = 14;
                    pdf.Info.Title = "Invoice";
                    pdf.Info.Creator = "WinTeam";
                    pdf.Info.Author = "WinTeam";
                    pdf.Info.Elements.SetString("/Producer", "WinTeam");
                    int iterator = 1;
                    if (InvoiceNumbers.Length == 1) {
                        PdfDataRow chunk = dm.SelectInvoicePDFChunk(InvoiceNumbers[0]);
                        using (PdfDocument firstReportPdfDocument = PdfReader.Open(Decode(chunk.Pdf), PdfDocumentOpenMode.Import)) {
                            AddPagesFromPDF(firstReportPdfDocument, pdf, InvoiceNumbers[0], chunk.PageNumber, chunk.PageCount, "InvoiceNumber");
                        }
                    } else {
                        System.Collections.Generic.List<PdfDataRow> Rows = dm.SelectInvoicePDFChunks(InvoiceNumbers, ignoreInvalidInvoices);
                        int totalCount = 0;
                        foreach (PdfDataRow row in Rows) {
                            totalCount += row.Details.Count;
                        }
                        foreach (PdfDataRow row in Rows) {
                            PdfDocument LoopPdfDocument = PdfReader.Open(Decode(row.Pdf), PdfDocumentOpenMode.Import);
                            try {
                                foreach (PdfDetailRow details in row.Details) {
                                    if (this.StatusChanged != null) {
                                        this.StatusChanged("Adding Invoice Number " + details.ID + " to PDF. (" + iterator + " of " + totalCount + ")");
                                    }
                                    iterator++;
                                    AddPagesFromPDF(LoopPdfDocument, pdf, details.ID, details.PageNumber, details.PageCount, "InvoiceNumber");
                                }
                            } finally {
                                if (LoopPdfDocument != null) {
                                    LoopPdfDocument.Dispose();
                                }

                            }
                        }
                    }
                    pdf.RemoveFonts();

                    using (MemoryStream pdfByteStream = new MemoryStream()) {
                        pdf.Save(pdfByteStream, true);
                        if (this.StatusChanged != null) {
                            this.StatusChanged("Finished creating PDF.");
                        }
                        return pdfByteStream.ToArray();
                    }
                }
            }
        }

        /// <summary>
        /// W2 version of the create loop for one input file at FilePath, with W2ID as the page ID.
        /// The whole file is one transaction and is deleted only after it commits; a failed delete
        /// is ignored.
        /// </summary>
        public void CreateW2PDFs(string FilePath, string UserName) {
            using (IDataManager dm = dataFactory.CreateDataManager()) {
                if (dm.DoesW2PDFTableExist() == false) {
                    throw new Exception("Please update your database to continue with the creation of W2 PDFs.");
                }

                System.Data.DataTable PdfFontsTable = dm.SelectAllW2PDFFonts();
                System.Collections.Generic.Dictionary<string, PdfSharp.Pdf.DBFont> PdfFonts = new System.Collections.Generic.Dictionary<string, PdfSharp.Pdf.DBFont>();
                for (int i = 0; i < PdfFontsTable.Rows.Count; i++) {
                    PdfFonts.Add((string)PdfFontsTable.Rows[i]["FontName"], new DBFont((string)PdfFontsTable.Rows[i]["FontName"], (byte[])PdfFontsTable.Rows[i]["Font"], false));
                }

                // nextW2Max holds the ID returned by the previous save and is passed to the next
                // UpdateW2PDF.
                int lastItem = -1, currentItem, nextW2Max = -1;
                PdfDocument pdf = PdfReader.Open(FilePath, PdfDocumentOpenMode.Import);
                try {
                    MemoryStream pdfByteStream = null;
                    DataTable pdfData = dm.SelectExistingW2PDF();
                    if (pdfData.Rows.Count > 0 && pdfData.Rows[0]["PDF"] != DBNull.Value) {
                        pdfByteStream = Decode((byte[])pdfData.Rows[0]["PDF"]);
                    }
                    // Opened after SelectExistingW2PDF, which attaches no transaction and so has
                    // to run before one is open.
                    dm.BeginTransaction();
                    try {
                        for (int j = 0; j < pdf.PageCount;) {
                            PdfDocument pdfo = pdfByteStream == null ? new PdfDocument() : PdfReader.Open(pdfByteStream, PdfDocumentOpenMode.Modify);
                            try {
                                if (pdfByteStream == null) {
                                    pdfo.Version = 14;
                                    pdfo.Info.Title = "Invoice";
                                    pdfo.Info.Creator = "WinTeam";
                                    pdfo.Info.Author = "WinTeam";
                                    pdfo.Info.Elements.SetString("/Producer", "WinTeam");
                                } else {
                                    pdfByteStream.Close();
                                    pdfByteStream.Dispose();
                                }

                                var w2IdCollection = new System.Collections.Generic.HashSet<int>();
                                var w2IdTable = new DataTable();
                                w2IdTable.Columns.Add("ID", typeof(int));

                                int newPageCount = pdfo.PageCount;
                                if (pdfByteStream != null && newPageCount != (int)pdfData.Rows[0]["PageCount"]) {
                                    throw new Exception("W2 PDF file (" + (int)pdfData.Rows[0]["ID"] + ") is corrupt.");
                                }
                                // Here a full stored file is always left, without checking whether
                                // the page continues the last W2.
                                if (newPageCount >= MAXFILESIZE) {
                                    pdfByteStream = null;
                                    continue;
                                }
                                pdfo.Fonts = PdfFonts;
                                currentItem = GetItemFromPage(pdf.Pages[j], "W2ID");
                                // Same rule as the other create loops: past the limit, pages are
                                // added only while they belong to the W2 just added.
                                while (j < pdf.PageCount && (newPageCount < MAXFILESIZE || lastItem == currentItem)) {
                                    lastItem = currentItem;
                                    if (j + 1 < pdf.PageCount) {
                                        currentItem = GetItemFromPage(pdf.Pages[j + 1], "W2ID");
                                    } else {
                                        currentItem = -1;
                                    }
                                    // A page without a W2ID stops the whole file; the message
                                    // gives a 1-based page number.
                                    if (lastItem < 0) {
                                        throw new Exception("Specified PDF is missing W2ID on page " + (j + 1) + ".");
                                    }
                                    if (!w2IdCollection.Contains(lastItem)) {
                                        w2IdCollection.Add(lastItem);
                                        w2IdTable.Rows.Add(lastItem);
                                    }
                                    ReplaceItemInPage(pdf.Pages[j], "W2ID", lastItem);
                                    // The W2ID entry is written on the imported page so later
                                    // reads need no text parsing.
                                    pdfo.Pages.Add(pdf.Pages[j++]).Elements["/W2ID"] = new PdfInteger(lastItem);
                                    newPageCount = pdfo.PageCount;
                                    if (StatusChanged != null) {
                                        StatusChanged("Processed " + j + " page(s) of " + pdf.PageCount);
                                    } else {
                                        System.Console.WriteLine("Processed " + j + " page(s) of " + pdf.PageCount);
                                    }
                                }
                                pdfo.Compress(true, true, true);
                                byte[] data = null;
                                using (MemoryStream pdfByteStreamNew = new MemoryStream()) {
                                    pdfo.Save(pdfByteStreamNew);
                                    data = pdfByteStreamNew.ToArray();
                                }
                                data = Encode(data);
                                dm.CreateW2IDTempTable();
                                dm.FillW2IDTempTable(w2IdTable);
                                if (pdfByteStream == null) {
                                    // InsertW2PDF returns the converted SCOPE_IDENTITY value,
                                    // which becomes nextW2Max.
                                    nextW2Max = dm.InsertW2PDF(data, pdfo.PageCount, UserName);
                                } else {
                                    nextW2Max = dm.UpdateW2PDF(data, pdfo.PageCount, (int)pdfData.Rows[0]["ID"], pdfo.PageCount - (int)pdfData.Rows[0]["PageCount"], UserName, nextW2Max);
                                    pdfByteStream = null;
                                }
                                GC.Collect();
                            } finally {
                                if (pdfo != null) {
                                    pdfo.Dispose();
                                }
                            }
                        }
                        // Runs once after all passes: new fonts are inserted once, all others
                        // updated because changed is set before the test.
                        foreach (string key in PdfFonts.Keys) {
                            DBFont temp = PdfFonts[key];
                            temp.changed = true;
                            if (temp.isNew) {
                                dm.InsertW2PDFFont(temp.FontData, temp.name);
                                temp.isNew = false;
                            } else if (temp.changed) {
                                dm.UpdateW2PDFFont(temp.FontData, temp.name);
                            }
                        }

                        dm.CommitTransaction();
                    } catch {
                        dm.RollbackTransaction();
                        throw;
                    }
                } finally {
                    if (pdf != null) {
                        pdf.Dispose();
                    }
                }
                if (System.IO.File.Exists(FilePath)) {
                    try {
                        System.IO.File.Delete(FilePath);
                    } catch {
                    }
                }
            }
            if (StatusChanged != null) {
                StatusChanged("Finished");
            } else {
                System.Console.WriteLine("Finished");
            }
        }

        /// <summary>
        /// W2 version of ConvertInvoicePDFs, using the same 10-per-query cap, page limit and
        /// repeat-until-zero (or starting count) loop.
        /// </summary>
        public int ConvertW2PDFs() {
            // Counts moved W2s and becomes the result; it also ends the loop once it reaches the
            // starting count.
            int convertedDocuments = 0;
            using (IDataManager dm = dataFactory.CreateDataManager()) {
                // The starting count caps the work for this call; zero throws before the table
                // test.
                int countOfOldW2PDFs = dm.CountOfOldW2PDFs();
                if (countOfOldW2PDFs == 0) {
                    throw new Exception("No existing PDFs available to convert.");
                }
                if (dm.DoesW2PDFTableExist() == false) {
                    return 0;
                }
                System.Data.DataTable PdfFontsTable = dm.SelectAllW2PDFFonts();
                System.Collections.Generic.Dictionary<string, PdfSharp.Pdf.DBFont> PdfFonts = new System.Collections.Generic.Dictionary<string, PdfSharp.Pdf.DBFont>();
                for (int i = 0; i < PdfFontsTable.Rows.Count; i++) {
                    PdfFonts.Add((string)PdfFontsTable.Rows[i]["FontName"], new DBFont((string)PdfFontsTable.Rows[i]["FontName"], (byte[])PdfFontsTable.Rows[i]["Font"], false));
                }
                // The ID column name matches what FillW2IDTempTable reads.
                var w2IdTable = new DataTable();
                w2IdTable.Columns.Add("ID", typeof(int));
                MemoryStream pdfByteStream = null;
                System.Data.DataTable pdfData = dm.SelectExistingW2PDF();
                if (pdfData.Rows.Count > 0 && pdfData.Rows[0]["PDF"] != DBNull.Value) {
                    pdfByteStream = Decode((byte[])pdfData.Rows[0]["PDF"]);
                }
                // One combined file per pass in its own transaction; a continue here jumps to the
                // while condition and starts another pass with a new document.
                do {
                    PdfDocument pdfo = pdfByteStream == null ? new PdfDocument() : PdfReader.Open(pdfByteStream, PdfDocumentOpenMode.Modify);
                    try {
                        if (pdfByteStream == null) {
                            pdfo.Version = 14;
                            pdfo.Info.Title = "Invoice";
                            pdfo.Info.Creator = "WinTeam";
                            pdfo.Info.Author = "WinTeam";
                            pdfo.Info.Elements.SetString("/Producer", "WinTeam");
                        } else {
                            pdfByteStream.Close();
                            pdfByteStream.Dispose();
                        }

                        int newPageCount = pdfo.PageCount;
                        if (pdfByteStream != null && newPageCount != (int)pdfData.Rows[0]["PageCount"]) {
                            throw new Exception("W2 PDF file (" + (int)pdfData.Rows[0]["ID"] + ") is corrupt.");
                        }
                        // A full stored file is left and the next pass starts fresh; no
                        // transaction has been opened yet.
                        if (newPageCount >= MAXFILESIZE) {
                            pdfByteStream = null;
                            continue;
                        }

                        pdfo.Fonts = PdfFonts;
                        dm.BeginTransaction();
                        try {
                            while (pdfo.PageCount < MAXFILESIZE && convertedDocuments < countOfOldW2PDFs) {
                                // At most 10 rows or the pages left before the limit. Example: at
                                // 118 pages the argument is 3.
                                System.Data.DataTable currentTable = dm.SelectOldW2PDFs(MAXFILESIZE - pdfo.PageCount > 10 ? 10 : MAXFILESIZE - pdfo.PageCount);
                                // The limit is tested before each W2 and all its pages are added,
                                // so the last W2 can take the file past 121.
                                for (int i = 0; i < currentTable.Rows.Count && pdfo.PageCount < MAXFILESIZE; i++) {
                                    byte[] buffer = (byte[])currentTable.Rows[i]["Attachment"];
                                    int ID = (int)currentTable.Rows[i]["W2ID"];
                                    MemoryStream pdfByteStreamSingle = new MemoryStream();
                                    pdfByteStreamSingle.Write(buffer, 0, buffer.Length);
                                    PdfDocument pdfSingle = PdfReader.Open(pdfByteStreamSingle, PdfDocumentOpenMode.Import);
                                    try {
                                        for (int j = 0; j < pdfSingle.PageCount; j++) {
                                            pdfo.Pages.Add(pdfSingle.Pages[j]);
                                            // Each copied page gets the W2ID entry that GetW2PDF
                                            // later matches.
                                            pdfo.Pages[pdfo.PageCount - 1].Elements["/W2ID"] = new PdfInteger(ID);
                                        }
                                    } finally {
                                        if (pdfSingle != null) {
                                            pdfSingle.Dispose();
                                        }
                                    }
                                    w2IdTable.Rows.Add(ID);
                                    // Blanking in the same transaction keeps the next
                                    // SelectOldW2PDFs call in this pass from returning the W2
                                    // again.
                                    dm.DeleteOldW2PDF(ID);
                                    convertedDocuments++;
                                    if (StatusChanged != null) {
                                        StatusChanged("Processed " + convertedDocuments + " W2s of " + countOfOldW2PDFs + ".");
                                    } else {
                                        System.Console.WriteLine("Processed " + convertedDocuments + " W2s of " + countOfOldW2PDFs + ".");
                                    }
                                }
                            }
                            pdfo.Compress(true, true, true);
                            byte[] data = null;
                            using (MemoryStream pdfByteStreamNew = new MemoryStream()) {
                                pdfo.Save(pdfByteStreamNew);
                                data = pdfByteStreamNew.ToArray();
                            }
                            data = Encode(data);
                            dm.CreateW2IDTempTable();
                            dm.FillW2IDTempTable(w2IdTable);
                            if (pdfByteStream == null) {
                                dm.InsertW2PDF(data, pdfo.PageCount, "PDF Conversion");
                            } else {
                                dm.UpdateW2PDF(data, pdfo.PageCount, (int)pdfData.Rows[0]["ID"], pdfo.PageCount - (int)pdfData.Rows[0]["PageCount"], "PDF Conversion", -1);
                                pdfByteStream = null;
                            }
                            foreach (string key in PdfFonts.Keys) {
                                DBFont temp = PdfFonts[key];
                                temp.changed = true;
                                if (temp.isNew) {
                                    dm.InsertW2PDFFont(temp.FontData, temp.name);
                                    temp.isNew = false;
                                } else if (temp.changed) {
                                    dm.UpdateW2PDFFont(temp.FontData, temp.name);
                                }
                            }

                            dm.CommitTransaction();
                        } catch {
                            dm.RollbackTransaction();
                            throw;
                        }
                        // Cleared after commit so the next pass's detail rows hold only its own
                        // W2s.
                        w2IdTable.Clear();
                    } finally {
                        if (pdfo != null) {
                            pdfo.Dispose();
                        }
                    }
                } while (convertedDocuments < countOfOldW2PDFs && dm.CountOfOldW2PDFs() > 0);
            }
            if (StatusChanged != null) {
                StatusChanged("Finished");
            } else {
                System.Console.WriteLine("Finished");
            }

            return convertedDocuments;
        }

        /// <summary>
        /// Rebuilds one W2 as its own PDF from its stored file and page range, attaches the fonts
        /// the copied pages use, and throws when no detail row exists or no page in the range
        /// carries the W2ID.
        /// </summary>
        public byte[] GetW2PDF(int W2ID) {
            using (IDataManager dm = dataFactory.CreateDataManager()) {
                PdfDataRow chunk = dm.SelectW2PDFChunk(W2ID);
                if (chunk.Pdf == null) {
                    throw new Exception("No PDF associated with this W2ID.");
                }
                using (PdfDocument firstReportPdfDocument = PdfReader.Open(Decode(chunk.Pdf), PdfDocumentOpenMode.Import)) {
                    using (PdfDocument pdf = new PdfDocument()) {
                        pdf.Version = 14;
                        pdf.Info.Title = "W2";
                        pdf.Info.Creator = "WinTeam";
                        pdf.Info.Author = "WinTeam";
                        pdf.Info.Elements.SetString("/Producer", "WinTeam");
                        AddPagesFromPDF(firstReportPdfDocument, pdf, W2ID, chunk.PageNumber, chunk.PageCount, "W2ID");
                        if (pdf.PageCount == 0) {
                            throw new Exception("Could not find associated PDF for this W2ID.");
                        }
                        System.Data.DataTable PdfFontsTable = dm.SelectW2PDFFonts(pdf.FontsUsed);
                        System.Collections.Generic.Dictionary<string, PdfDictionary> PdfFonts = new System.Collections.Generic.Dictionary<string, PdfDictionary>();
                        for (int i = 0; i < PdfFontsTable.Rows.Count; i++) {
                            PdfFonts.Add((string)PdfFontsTable.Rows[i]["FontName"], DBFont.FontExisting((byte[])PdfFontsTable.Rows[i]["Font"]));
                        }
                        pdf.AddFonts(PdfFonts);
                        using (MemoryStream pdfByteStream = new MemoryStream()) {
                            pdf.Save(pdfByteStream, true);
                            return pdfByteStream.ToArray();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Copies the pages of one document from a stored file into pdfo. It scans pageCount pages
        /// from pageNumber, finds the first page whose entry equals id, adds it and the pages right
        /// after it until one carries another ID or the range ends, then stops. Example: a range of
        /// pages 10 to 12 tagged 7, 8, 8 with id 8 adds pages 11 and 12. Every page examined must
        /// carry the entry, else it throws; no match adds nothing.
        /// </summary>
        private void AddPagesFromPDF(PdfDocument pdf, PdfDocument pdfo, int id, int pageNumber, int pageCount, string element) {
            for (int i = pageNumber; i < pageNumber + pageCount; i++) {
                // The entry name is built with a leading slash, as PDF dictionary keys are
                // written.
                if (!pdf.Pages[i].Elements.ContainsKey("/" + element)) {
                    throw new Exception("PDF is missing " + element + ".");
                }
                if (((PdfInteger)pdf.Pages[i].Elements["/" + element]).Value == id) {
                    pdfo.AddPage(pdf.Pages[i]);
                    for (int j = i + 1; j < pageNumber + pageCount; j++) {
                        if (!pdf.Pages[j].Elements.ContainsKey("/" + element)) {
                            throw new Exception("PDF is missing " + element + ".");
                        }
                        if (((PdfInteger)pdf.Pages[j].Elements["/" + element]).Value != id) {
                            break;
                        }
                        pdfo.AddPage(pdf.Pages[j]);
                    }
                    break;
                }
            }
        }

        /// <summary>
        /// Reads a page's ID, preferring the dictionary entry written by an earlier run. Otherwise
        /// it reads the content line by line for the first line starting with the marker and
        /// converts the rest of that line to an int. A remainder that does not convert, or no
        /// marker at all, gives -1, which callers treat as a missing ID.
        /// </summary>
        private int GetItemFromPage(PdfPage page, string item) {
            if (page.Elements.ContainsKey("/" + item)) {
                return ((PdfInteger)page.Elements["/" + item]).Value;
            }

            string text = null;
            CParser parser = new CParser(page);
            while (!parser.EOF) {
                text = parser.ReadLine();
                if (text.StartsWith(SEARCHKEY)) {
                    try {
                        return System.Convert.ToInt32(text.Substring(SEARCHKEY.Length));
                    } catch {
                        return -1;
                    }
                }
            }

            return -1;
        }

        /// <summary>
        /// Cuts the marker and the ID text after it from the page content, then records the ID as a
        /// page dictionary entry. If no marker is found, the content is left alone and only the
        /// entry is set.
        /// </summary>
        private void ReplaceItemInPage(PdfPage page, string item, int ID) {
            CParser parser = new CParser(page);
            COperator op = null;
            int start = 0, end = 0;
            string text = "";
            // start keeps the parser position after the previous operator, so it marks where the
            // marker operator begins.
            while ((op = parser.ReadNextOperator()) != null) {
                text = op.ToText();
                if (text.StartsWith(SEARCHKEY)) {
                    end = parser.Position;
                    // end grows over the operators after the marker until a Td or TD (text
                    // positioning) or ET (end of text) operator, so only the marker's own text run
                    // is removed.
                    while ((op = parser.ReadNextOperator()) != null) {
                        if (op.OpCode.OpCodeName == OpCodeName.Td || op.OpCode.OpCodeName == OpCodeName.TD || op.OpCode.OpCodeName == OpCodeName.ET) break;
                        text += op.ToText();
                        end = parser.Position;
                    }
                    // The content bytes are turned into a string and back with the single-byte
                    // encoding, so string indexes equal byte positions; end - start characters are
                    // removed beginning two before start, and the result becomes the page's
                    // unfiltered stream.
                    page.Content.Stream.UnfilteredValue = ansi.GetBytes(ansi.GetString(parser.Content).Remove(start - 2, end - start));
                    break;
                }
                start = parser.Position;
            }
            // The entry is set even when no marker was removed, so every processed page carries
            // its ID.
            page.Elements["/" + item] = new PdfInteger(ID);
        }

        /// <summary>
        /// Inflates bytes written by Encode into a new stream; the Inflater is made with noHeader
        /// false, so it expects the zlib header Encode writes. If inflating fails, the original
        /// bytes are returned as a stream instead, so data stored without compression still opens.
        /// </summary>
        public static System.IO.MemoryStream Decode(byte[] data) {
            System.IO.MemoryStream source = new System.IO.MemoryStream(data);
            System.IO.MemoryStream destination = new System.IO.MemoryStream();
            try {
                PdfSharp.SharpZipLib.Zip.Compression.Streams.InflaterInputStream inputStream = new PdfSharp.SharpZipLib.Zip.Compression.Streams.InflaterInputStream(source, new PdfSharp.SharpZipLib.Zip.Compression.Inflater(false));
                int length;
                byte[] buffer = new byte[32768];
                do {
                    length = inputStream.Read(buffer, 0, buffer.Length);
                    if (length > 0) {
                        destination.Write(buffer, 0, length);
                    }
                } while (length > 0);
                inputStream.Close();
                destination.Flush();
            } catch {
                destination = source;
            }

            return destination;
        }

        /// <summary>
        /// Writes the inflated bytes to fileName, replacing any existing file. On failure the
        /// partial output is dropped with SetLength(0) and the raw bytes are written instead; both
        /// streams are closed by their using blocks.
        /// </summary>
        public static void Decode(byte[] data, string fileName) {
            using (FileStream destination = System.IO.File.Open(fileName, FileMode.Create, FileAccess.ReadWrite)) {
                using (MemoryStream source = new MemoryStream(data)) {
                    try {
                        PdfSharp.SharpZipLib.Zip.Compression.Streams.InflaterInputStream inputStream = new PdfSharp.SharpZipLib.Zip.Compression.Streams.InflaterInputStream(source, new PdfSharp.SharpZipLib.Zip.Compression.Inflater(false));
                        int length;
                        byte[] buffer = new byte[32768];
                        do {
                            length = inputStream.Read(buffer, 0, buffer.Length);
                            if (length > 0) {
                                destination.Write(buffer, 0, length);
                            }
                        } while (length > 0);
                        inputStream.Close();
                    } catch {
                        destination.SetLength(0);
                        destination.Position = 0;
                        destination.Write(data, 0, data.Length);
                    }
                    destination.Flush();
                    destination.Close();
                }
            }
        }

        /// <summary>
        /// Deflates at level 9 with a zlib header, the format Decode reads. Finish writes the
        /// compressed tail before the bytes are taken, and ToArray still returns the content even
        /// if Close has closed destination, since a MemoryStream keeps its buffer after closing.
        /// </summary>
        public static byte[] Encode(byte[] data) {
            using (System.IO.MemoryStream destination = new System.IO.MemoryStream()) {
                PdfSharp.SharpZipLib.Zip.Compression.Streams.DeflaterOutputStream outputStream = new PdfSharp.SharpZipLib.Zip.Compression.Streams.DeflaterOutputStream(destination, new PdfSharp.SharpZipLib.Zip.Compression.Deflater(9, false));
                outputStream.Write(data, 0, data.Length);
                outputStream.Finish();
                // Capacity is cut to the used length so the buffer holds no spare space.
                destination.Capacity = (int)destination.Length;
                outputStream.Close();

                return destination.ToArray();
            }
        }

        /// <summary>
        /// Streams the input through the deflater in 1 KB reads and always closes and disposes the
        /// input, so the caller gives up that stream. A read error ends the loop quietly, and the
        /// bytes read so far are still compressed and returned.
        /// </summary>
        public static byte[] Encode(System.IO.Stream data) {
            using (System.IO.MemoryStream destination = new System.IO.MemoryStream()) {
                PdfSharp.SharpZipLib.Zip.Compression.Streams.DeflaterOutputStream outputStream = new PdfSharp.SharpZipLib.Zip.Compression.Streams.DeflaterOutputStream(destination, new PdfSharp.SharpZipLib.Zip.Compression.Deflater(9, false));

                byte[] buffer = new byte[1024];
                int length;

                try {
                    length = 0;
                    do {
                        length = data.Read(buffer, 0, buffer.Length);
                        if (length > 0) {
                            outputStream.Write(buffer, 0, length);
                        }
                    } while (length > 0);
                } catch {
                } finally {
                    if (data != null) {
                        data.Close();
                        data.Dispose();
                    }
                }
                outputStream.Finish();
                destination.Capacity = (int)destination.Length;
                outputStream.Close();

                return destination.ToArray();
            }
        }
    }
}
