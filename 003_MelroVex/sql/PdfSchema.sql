-- Combined PDFs of a company database, as MelroVex's DataManager reads and writes them:
-- pay checks, invoices and W-2s, each a table of combined PDFs, a table of the pages each
-- document has in them, and a font table (each font program stored once, by name).
-- tblAR_INVOICES and tblAR_Invoices_Attachments come from 001_EmailEngine/sql/Company.sql.
-- Insert and Update take the documents of the call from the caller's # table
-- (#CheckLogIDs, #InvoiceNumbers, #W2IDs) and record for each the combined PDF's ID and the
-- page range the call added (zero-based PageNumber, PageCount); the PDF's pages inside that
-- range carry the document's ID. Both return the PDF's ID, which the caller hands to its next
-- Update as @SessionID: when it names the same PDF, a document whose range ran to the old end
-- goes on into the new pages, so its range grows instead of a new one being added. The
-- Selects give a document's newest range.

CREATE TABLE dbo.tblPAY_CHECKS (
    CheckLogID int NOT NULL PRIMARY KEY,
    BatchLogID int NOT NULL
)
GO
CREATE TABLE dbo.tblPAY_CHECKS_Attachments (
    CheckLogID int NOT NULL PRIMARY KEY,
    Attachment varbinary(max) NULL
)
GO
CREATE TABLE dbo.tblPAY_Checks_PDFs (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PDF varbinary(max) NOT NULL,
    PageCount int NOT NULL,
    FileSize int NOT NULL,
    UserAdded varchar(50) NULL,
    DateAdded datetime NOT NULL DEFAULT GETDATE()
)
GO
CREATE TABLE dbo.tblPAY_Checks_PDFs_Checks (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CheckLogID int NOT NULL,
    PDFID int NOT NULL,
    BatchID int NOT NULL,
    PageNumber int NOT NULL,
    PageCount int NOT NULL
)
GO
CREATE TABLE dbo.tblPAY_CHECKS_PDFs_Fonts (
    FontName nvarchar(255) NOT NULL PRIMARY KEY,
    Font varbinary(max) NOT NULL,
    FontSize int NOT NULL
)
GO
CREATE TABLE dbo.tblAR_Invoices_PDFs (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PDF varbinary(max) NOT NULL,
    PageCount int NOT NULL,
    FileSize int NOT NULL,
    UserAdded varchar(50) NULL,
    DateAdded datetime NOT NULL DEFAULT GETDATE()
)
GO
CREATE TABLE dbo.tblAR_Invoices_PDFs_Invoices (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    InvoiceNumber int NOT NULL,
    PDFID int NOT NULL,
    PageNumber int NOT NULL,
    PageCount int NOT NULL
)
GO
CREATE TABLE dbo.tblAR_Invoices_PDFs_Fonts (
    FontName nvarchar(255) NOT NULL PRIMARY KEY,
    Font varbinary(max) NOT NULL,
    FontSize int NOT NULL
)
GO
CREATE TABLE dbo.tblPAY_Employees_W2_Attachments (
    W2ID int NOT NULL PRIMARY KEY,
    Attachment varbinary(max) NULL
)
GO
CREATE TABLE dbo.tblPAY_Employees_W2_PDFs (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PDF varbinary(max) NOT NULL,
    PageCount int NOT NULL,
    FileSize int NOT NULL,
    UserAdded varchar(50) NULL,
    DateAdded datetime NOT NULL DEFAULT GETDATE()
)
GO
CREATE TABLE dbo.tblPAY_Employees_W2_PDFs_W2s (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    W2ID int NOT NULL,
    PDFID int NOT NULL,
    PageNumber int NOT NULL,
    PageCount int NOT NULL
)
GO
CREATE TABLE dbo.tblPAY_Employees_W2_PDFs_Fonts (
    FontName nvarchar(255) NOT NULL PRIMARY KEY,
    Font varbinary(max) NOT NULL,
    FontSize int NOT NULL
)
GO

-- Pay checks

CREATE PROCEDURE dbo.PAY_Checks_PDF_Select @CheckLogID int
AS
SELECT TOP 1 pdf.PDF, chk.PageNumber, chk.PageCount
FROM dbo.tblPAY_Checks_PDFs_Checks AS chk INNER JOIN dbo.tblPAY_Checks_PDFs AS pdf ON chk.PDFID = pdf.ID
WHERE chk.CheckLogID = @CheckLogID
ORDER BY chk.ID DESC
GO
CREATE PROCEDURE dbo.PAY_Checks_PDF_Insert @PDF varbinary(max), @PageCount int, @BatchID int, @UserAdded varchar(50)
AS
SET NOCOUNT ON
DECLARE @PDFID int
INSERT INTO dbo.tblPAY_Checks_PDFs (PDF, PageCount, FileSize, UserAdded) VALUES (@PDF, @PageCount, DATALENGTH(@PDF), @UserAdded)
SET @PDFID = SCOPE_IDENTITY()
INSERT INTO dbo.tblPAY_Checks_PDFs_Checks (CheckLogID, PDFID, BatchID, PageNumber, PageCount)
SELECT CheckLogID, @PDFID, @BatchID, 0, @PageCount FROM #CheckLogIDs
SELECT @PDFID
GO
CREATE PROCEDURE dbo.PAY_Checks_PDF_Update @PDFID int, @PDF varbinary(max), @PDFPageCount int, @SessionPageCount int, @BatchID int, @UserAdded varchar(50), @SessionID int = -1
AS
SET NOCOUNT ON
UPDATE dbo.tblPAY_Checks_PDFs SET PDF = @PDF, PageCount = @PDFPageCount, FileSize = DATALENGTH(@PDF) WHERE ID = @PDFID
IF @SessionID = @PDFID
    UPDATE dbo.tblPAY_Checks_PDFs_Checks SET PageCount = PageCount + @SessionPageCount
    WHERE PDFID = @PDFID AND PageNumber + PageCount = @PDFPageCount - @SessionPageCount AND CheckLogID IN (SELECT CheckLogID FROM #CheckLogIDs)
INSERT INTO dbo.tblPAY_Checks_PDFs_Checks (CheckLogID, PDFID, BatchID, PageNumber, PageCount)
SELECT CheckLogID, @PDFID, @BatchID, @PDFPageCount - @SessionPageCount, @SessionPageCount FROM #CheckLogIDs
WHERE CheckLogID NOT IN (SELECT CheckLogID FROM dbo.tblPAY_Checks_PDFs_Checks WHERE PDFID = @PDFID AND PageNumber + PageCount = @PDFPageCount)
SELECT @PDFID
GO

-- Invoices: each invoice's tblAR_INVOICES.PDFID names its newest combined PDF.

CREATE PROCEDURE dbo.AR_Invoices_PDF_Select @InvoiceNumber int
AS
SELECT TOP 1 pdf.PDF, inv.PageNumber, inv.PageCount
FROM dbo.tblAR_Invoices_PDFs_Invoices AS inv INNER JOIN dbo.tblAR_Invoices_PDFs AS pdf ON inv.PDFID = pdf.ID
WHERE inv.InvoiceNumber = @InvoiceNumber
ORDER BY inv.ID DESC
GO
-- The invoices of #InvoiceNumbers: the PDFs holding them, then each invoice's newest range.
CREATE PROCEDURE dbo.AR_Invoices_PDF_Select_Multi
AS
SELECT pdf.ID, pdf.PDF FROM dbo.tblAR_Invoices_PDFs AS pdf
WHERE pdf.ID IN (SELECT PDFID FROM dbo.tblAR_Invoices_PDFs_Invoices WHERE ID IN
    (SELECT MAX(ID) FROM dbo.tblAR_Invoices_PDFs_Invoices WHERE InvoiceNumber IN (SELECT InvoiceNumber FROM #InvoiceNumbers) GROUP BY InvoiceNumber))
ORDER BY pdf.ID
SELECT inv.InvoiceNumber, inv.PDFID, inv.PageNumber, inv.PageCount FROM dbo.tblAR_Invoices_PDFs_Invoices AS inv
WHERE inv.ID IN (SELECT MAX(ID) FROM dbo.tblAR_Invoices_PDFs_Invoices WHERE InvoiceNumber IN (SELECT InvoiceNumber FROM #InvoiceNumbers) GROUP BY InvoiceNumber)
ORDER BY inv.PDFID, inv.PageNumber, inv.ID
GO
CREATE PROCEDURE dbo.AR_Invoices_PDF_Insert @PDF varbinary(max), @PageCount int, @UserAdded varchar(50)
AS
SET NOCOUNT ON
DECLARE @PDFID int
INSERT INTO dbo.tblAR_Invoices_PDFs (PDF, PageCount, FileSize, UserAdded) VALUES (@PDF, @PageCount, DATALENGTH(@PDF), @UserAdded)
SET @PDFID = SCOPE_IDENTITY()
INSERT INTO dbo.tblAR_Invoices_PDFs_Invoices (InvoiceNumber, PDFID, PageNumber, PageCount)
SELECT InvoiceNumber, @PDFID, 0, @PageCount FROM #InvoiceNumbers
UPDATE dbo.tblAR_INVOICES SET PDFID = @PDFID WHERE InvoiceNumber IN (SELECT InvoiceNumber FROM #InvoiceNumbers)
SELECT @PDFID
GO
CREATE PROCEDURE dbo.AR_Invoices_PDF_Update @PDFID int, @PDF varbinary(max), @PDFPageCount int, @SessionPageCount int, @UserAdded varchar(50), @SessionID int = -1
AS
SET NOCOUNT ON
UPDATE dbo.tblAR_Invoices_PDFs SET PDF = @PDF, PageCount = @PDFPageCount, FileSize = DATALENGTH(@PDF) WHERE ID = @PDFID
IF @SessionID = @PDFID
    UPDATE dbo.tblAR_Invoices_PDFs_Invoices SET PageCount = PageCount + @SessionPageCount
    WHERE PDFID = @PDFID AND PageNumber + PageCount = @PDFPageCount - @SessionPageCount AND InvoiceNumber IN (SELECT InvoiceNumber FROM #InvoiceNumbers)
INSERT INTO dbo.tblAR_Invoices_PDFs_Invoices (InvoiceNumber, PDFID, PageNumber, PageCount)
SELECT InvoiceNumber, @PDFID, @PDFPageCount - @SessionPageCount, @SessionPageCount FROM #InvoiceNumbers
WHERE InvoiceNumber NOT IN (SELECT InvoiceNumber FROM dbo.tblAR_Invoices_PDFs_Invoices WHERE PDFID = @PDFID AND PageNumber + PageCount = @PDFPageCount)
UPDATE dbo.tblAR_INVOICES SET PDFID = @PDFID WHERE InvoiceNumber IN (SELECT InvoiceNumber FROM #InvoiceNumbers)
SELECT @PDFID
GO

-- W-2s

CREATE PROCEDURE dbo.PAY_Employees_W2_PDF_Select @W2ID int
AS
SELECT TOP 1 pdf.PDF, w2.PageNumber, w2.PageCount
FROM dbo.tblPAY_Employees_W2_PDFs_W2s AS w2 INNER JOIN dbo.tblPAY_Employees_W2_PDFs AS pdf ON w2.PDFID = pdf.ID
WHERE w2.W2ID = @W2ID
ORDER BY w2.ID DESC
GO
CREATE PROCEDURE dbo.PAY_Employees_W2_PDF_Insert @PDF varbinary(max), @PageCount int, @UserAdded varchar(50)
AS
SET NOCOUNT ON
DECLARE @PDFID int
INSERT INTO dbo.tblPAY_Employees_W2_PDFs (PDF, PageCount, FileSize, UserAdded) VALUES (@PDF, @PageCount, DATALENGTH(@PDF), @UserAdded)
SET @PDFID = SCOPE_IDENTITY()
INSERT INTO dbo.tblPAY_Employees_W2_PDFs_W2s (W2ID, PDFID, PageNumber, PageCount)
SELECT ID, @PDFID, 0, @PageCount FROM #W2IDs
SELECT @PDFID
GO
CREATE PROCEDURE dbo.PAY_Employees_W2_PDF_Update @PDFID int, @PDF varbinary(max), @PDFPageCount int, @SessionPageCount int, @UserAdded varchar(50), @SessionID int = -1
AS
SET NOCOUNT ON
UPDATE dbo.tblPAY_Employees_W2_PDFs SET PDF = @PDF, PageCount = @PDFPageCount, FileSize = DATALENGTH(@PDF) WHERE ID = @PDFID
IF @SessionID = @PDFID
    UPDATE dbo.tblPAY_Employees_W2_PDFs_W2s SET PageCount = PageCount + @SessionPageCount
    WHERE PDFID = @PDFID AND PageNumber + PageCount = @PDFPageCount - @SessionPageCount AND W2ID IN (SELECT ID FROM #W2IDs)
INSERT INTO dbo.tblPAY_Employees_W2_PDFs_W2s (W2ID, PDFID, PageNumber, PageCount)
SELECT ID, @PDFID, @PDFPageCount - @SessionPageCount, @SessionPageCount FROM #W2IDs
WHERE ID NOT IN (SELECT W2ID FROM dbo.tblPAY_Employees_W2_PDFs_W2s WHERE PDFID = @PDFID AND PageNumber + PageCount = @PDFPageCount)
SELECT @PDFID
GO
