-- A company database as the E-mail Engine reads and writes it: its version, the e-mail queue,
-- the invoice an e-mail was sent for, the invoices' attachments and the invoices' combined PDF.
CREATE TABLE dbo.tblSYS_WinTeamD_Version (
    Version int NOT NULL,
    BuildVersion int NOT NULL
)
GO
CREATE TABLE dbo.tblSYS_Emails (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FromEmail varchar(75) NULL,
    ToEmail varchar(500) NULL,
    CCEmail varchar(500) NULL,
    BCCEmail varchar(500) NULL,
    Subject varchar(250) NULL,
    Body text NULL,
    SendStatus tinyint NULL,
    DateAdded datetime NOT NULL DEFAULT GETDATE(),
    DateSent datetime NULL,
    ErrorMessage varchar(1000) NULL
)
GO
CREATE TABLE dbo.tblAR_Customers_Communication_History (
    EmailID int NOT NULL,
    InvoiceNumber int NOT NULL,
    DeliveryMethodID int NOT NULL
)
GO
CREATE TABLE dbo.tblAR_Invoices_Attachments (
    InvoiceNumber int NOT NULL,
    FileName varchar(255) NOT NULL,
    FileExtension varchar(10) NULL,
    Attachment varbinary(max) NULL,
    OriginalFileSize int NOT NULL DEFAULT 0,
    IsInvoice bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE dbo.tblAR_INVOICES (
    InvoiceNumber int NOT NULL PRIMARY KEY,
    PDFID int NULL
)
GO
