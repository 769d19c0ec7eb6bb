-- MideDexShip.mdb: the shipments not yet closed by an end of day.
-- Make it with: sqlite3 MideDexShip.mdb < MideDexShip.sql
CREATE TABLE MSysProperties (Name TEXT PRIMARY KEY, Value TEXT);
INSERT INTO MSysProperties VALUES ('MideDexShip Version', '1.23.6');

CREATE TABLE PendingHeader (Barcode TEXT PRIMARY KEY, ShipDate DATETIME, BFShipperNo TEXT, ShipperNo TEXT,
  Void YESNO DEFAULT FALSE, TransmitID TEXT, TransmitType TEXT);
CREATE TABLE PendingShipFrom (Barcode TEXT PRIMARY KEY, ShipFrom TEXT, Attention TEXT, Address1 TEXT, Address2 TEXT,
  City TEXT, State TEXT, Zip TEXT, Country TEXT, [e-mail] TEXT, Phone TEXT);
CREATE TABLE PendingShipTo (Barcode TEXT PRIMARY KEY, ImportField TEXT, ShipperNo TEXT, ShipName TEXT, Attention TEXT,
  Address1 TEXT, Address2 TEXT, City TEXT, State TEXT, Zip TEXT, Country TEXT, [e-mail] TEXT, Phone TEXT);
CREATE TABLE PendingCharges (Barcode TEXT PRIMARY KEY, Weight DOUBLE, OverSized YESNO DEFAULT FALSE,
  PickupTag YESNO DEFAULT FALSE, HazMat YESNO DEFAULT FALSE, AOD YESNO DEFAULT FALSE, AOD_Option TEXT,
  COD YESNO DEFAULT FALSE, COD_SpecialCheck_Only YESNO DEFAULT FALSE, COD_Value CURRENCY, Declare_Value CURRENCY,
  PkgHandling CURRENCY, ApplyPkgHandling YESNO DEFAULT FALSE, Unboxed YESNO DEFAULT FALSE);
CREATE TABLE PendingReferences (Barcode TEXT PRIMARY KEY, Reference_1 TEXT, Reference_2 TEXT, Reference_3 TEXT,
  Reference_4 TEXT);

-- The other shipper numbers that this workstation ships for.
CREATE TABLE ValidShipNo (ShipperNo TEXT);
