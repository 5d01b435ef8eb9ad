-- The tables that WAUpload reads and writes.
-- Central database (RetailDb): einvoiceapi, einvoiceacctoken, EInvoiceBills.
-- The shop's database (named in EInvoice.txt): SalesOtherDet, whose rows the billing program writes.
CREATE TABLE einvoiceapi (apikey nvarchar(200), Secretkey nvarchar(200));
CREATE TABLE einvoiceacctoken (AccessToken nvarchar(4000), TokenTime datetime);
CREATE TABLE EInvoiceBills (Companyid nvarchar(50), Entrefno nvarchar(50), UserName nvarchar(100), Password nvarchar(100),
    Gstin nvarchar(15), ackNo nvarchar(30), ackDt nvarchar(30));
CREATE TABLE SalesOtherDet (Entrefno nvarchar(50) PRIMARY KEY, irnNo nvarchar(100), ackNo nvarchar(30), ackdt nvarchar(30),
    signedQRCode nvarchar(3000), QRCodePath nvarchar(500), result ntext);
