-- Stand-in for the accounting package's ODBC tables, not the real ones: only the tables and columns
-- that src/SystemSettings/QuickBooksInterface.vb names, as a SQLite database behind Debian's SQLite
-- ODBC driver (see setup.sh).
CREATE TABLE Customer (ListID TEXT, Name TEXT, ParentRefListID TEXT);
CREATE TABLE Item (ListID TEXT, FullName TEXT);
CREATE TABLE TaxCode (ListID TEXT, Name TEXT);
CREATE TABLE Terms (ListID TEXT, Name TEXT);
CREATE TABLE Vendor (ListID TEXT, Name TEXT);
CREATE TABLE Employee (ListID TEXT, Name TEXT);
CREATE TABLE Account (ListID TEXT, Name TEXT);
CREATE TABLE ItemService (ListID TEXT, Name TEXT);
CREATE TABLE PayrollItemWage (ListID TEXT, Name TEXT);
CREATE TABLE BillItemLine (VendorRefListID TEXT, APAccountRefListID TEXT, TxnDate TEXT, DueDate TEXT, RefNumber TEXT,
  TermsRefListID TEXT, Memo TEXT, ItemLineItemRefListID TEXT, ItemLineDesc TEXT, ItemLineQuantity REAL, ItemLineCost REAL,
  ItemLineAmount REAL, ItemLineCustomerRefListID TEXT, ItemLineTaxCodeRefListID TEXT, ExchangeRate REAL, FQSaveToCache INTEGER);
CREATE TABLE InvoiceLine (CustomerRefListID TEXT, ARAccountRefListID TEXT, TxnDate TEXT, RefNumber TEXT, BillAddressAddr1 TEXT,
  BillAddressAddr2 TEXT, BillAddressAddr3 TEXT, BillAddressAddr4 TEXT, BillAddressPostalCode TEXT, ShipAddressAddr1 TEXT,
  ShipAddressAddr2 TEXT, ShipAddressAddr3 TEXT, ShipAddressAddr4 TEXT, ShipAddressPostalCode TEXT, PONumber TEXT,
  TermsRefListID TEXT, ShipDate TEXT, Memo TEXT, InvoiceLineItemRefListID TEXT, InvoiceLineTaxCodeRefListID TEXT,
  InvoiceLineDesc TEXT, InvoiceLineQuantity REAL, InvoiceLineRate REAL, InvoiceLineAmount REAL, ExchangeRate REAL, FQSaveToCache INTEGER);
CREATE TABLE TimeTracking (EntityRefListID TEXT, DurationMinutes INTEGER, TxnDate TEXT, CustomerRefListID TEXT,
  ItemServiceRefListID TEXT, PayrollItemWageRefListID TEXT);
