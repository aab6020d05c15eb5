-- Stand-in for the QuickBooks company file that SystemSettings.QuickBooksInterface writes through
-- ODBC (MariaDB): the lists its lookups read and the three tables its INSERTs write, all as plain text.
-- Table names are spelt as the code's SQL spells them; MariaDB on Linux tells their case apart.
DROP TABLE IF EXISTS Customer, Item, TaxCode, Terms, Vendor, Employee, Account, ItemService, PayrollItemWage,
    BillItemLine, InvoiceLine, TimeTracking;

CREATE TABLE Customer (ListID varchar(50) PRIMARY KEY, Name text NOT NULL, FullName text, ParentRefListID text);
CREATE TABLE Item (ListID varchar(50) PRIMARY KEY, Name text NOT NULL, FullName text NOT NULL);
CREATE TABLE TaxCode (ListID varchar(50) PRIMARY KEY, Name text NOT NULL);
CREATE TABLE Terms (ListID varchar(50) PRIMARY KEY, Name text NOT NULL);
CREATE TABLE Vendor (ListID varchar(50) PRIMARY KEY, Name text NOT NULL);
CREATE TABLE Employee (ListID varchar(50) PRIMARY KEY, Name text NOT NULL);
CREATE TABLE Account (ListID varchar(50) PRIMARY KEY, Name text NOT NULL);
CREATE TABLE ItemService (ListID varchar(50) PRIMARY KEY, Name text NOT NULL);
CREATE TABLE PayrollItemWage (ListID varchar(50) PRIMARY KEY, Name text NOT NULL);

CREATE TABLE BillItemLine (VendorRefListID text, APAccountRefListID text, TxnDate text, DueDate text, RefNumber text,
    TermsRefListID text, Memo text, ItemLineItemRefListID text, ItemLineDesc text, ItemLineQuantity text, ItemLineCost text,
    ItemLineAmount text, ItemLineCustomerRefListID text, ItemLineTaxCodeRefListID text, ExchangeRate text, FQSaveToCache text);
CREATE TABLE InvoiceLine (CustomerRefListID text, ARAccountRefListID text, TxnDate text, RefNumber text,
    BillAddressAddr1 text, BillAddressAddr2 text, BillAddressAddr3 text, BillAddressAddr4 text, BillAddressPostalCode text,
    ShipAddressAddr1 text, ShipAddressAddr2 text, ShipAddressAddr3 text, ShipAddressAddr4 text, ShipAddressPostalCode text,
    PONumber text, TermsRefListID text, ShipDate text, Memo text, InvoiceLineItemRefListID text, InvoiceLineTaxCodeRefListID text,
    InvoiceLineDesc text, InvoiceLineQuantity text, InvoiceLineRate text, InvoiceLineAmount text, ExchangeRate text, FQSaveToCache text);
CREATE TABLE TimeTracking (EntityRefListID text, DurationMinutes text, TxnDate text, CustomerRefListID text,
    ItemServiceRefListID text, PayrollItemWageRefListID text);
