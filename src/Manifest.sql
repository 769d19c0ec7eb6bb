-- Manifest.mdb: the transmissions and the shipments of closed days.
-- Make it with: sqlite3 Manifest.mdb < Manifest.sql
CREATE TABLE MSysProperties (Name TEXT PRIMARY KEY, Value TEXT);
INSERT INTO MSysProperties VALUES ('MideDexShip Version', '1.23.6');

CREATE TABLE ElectronicTransmissions (TransmitID TEXT, TransmitType TEXT, CreatedTime DATETIME, ShipDate DATETIME,
  Workstation TEXT, ShipFromShipper TEXT, BillToShipper TEXT, Sequence LONG, TransmitTime DATETIME,
  TransmitWorkstation TEXT, TransmitMachineId TEXT, Completed DATETIME, FileName TEXT);

CREATE TABLE Header (Barcode TEXT PRIMARY KEY, ShipDate DATETIME, BFShipperNo TEXT, ShipperNo TEXT,
  Void YESNO DEFAULT FALSE, TransmitID TEXT, TransmitType TEXT);
CREATE TABLE ShipFrom (Barcode TEXT PRIMARY KEY, ShipFrom TEXT, Attention TEXT, Address1 TEXT, Address2 TEXT,
  City TEXT, State TEXT, Zip TEXT, Country TEXT, [e-mail] TEXT, Phone TEXT);
CREATE TABLE ShipTo (Barcode TEXT PRIMARY KEY, ImportField TEXT, ShipperNo TEXT, ShipName TEXT, Attention TEXT,
  Address1 TEXT, Address2 TEXT, City TEXT, State TEXT, Zip TEXT, Country TEXT, [e-mail] TEXT, Phone TEXT);
CREATE TABLE Charges (Barcode TEXT PRIMARY KEY, Weight DOUBLE, OverSized YESNO DEFAULT FALSE,
  PickupTag YESNO DEFAULT FALSE, HazMat YESNO DEFAULT FALSE, AOD YESNO DEFAULT FALSE, AOD_Option TEXT,
  COD YESNO DEFAULT FALSE, COD_SpecialCheck_Only YESNO DEFAULT FALSE, COD_Value CURRENCY, Declare_Value CURRENCY,
  PkgHandling CURRENCY, ApplyPkgHandling YESNO DEFAULT FALSE, Unboxed YESNO DEFAULT FALSE);
CREATE TABLE [References] (Barcode TEXT PRIMARY KEY, Reference_1 TEXT, Reference_2 TEXT, Reference_3 TEXT,
  Reference_4 TEXT);
