-- The tables and columns the site reads and writes; laid by start.sh when the database is missing.
CREATE TABLE DAT_Service_UserName (UserName TEXT, Password TEXT);
CREATE TABLE DAT_Service_Token (UserName TEXT, Token TEXT, Expexpires DATETIME);
CREATE TABLE DAT_service_ordre (CustomerOrderNumber TEXT);
CREATE TABLE tbl_oss_upload_ftp (id INTEGER PRIMARY KEY, Ordrenummer TEXT, OSSKundenr TEXT, Projectname TEXT, Kundeordrenr TEXT,
  OpretDato DATETIME, SalgsDato DATETIME, Fejlbeskrivelse TEXT, FejlKode TEXT, Model TEXT, Type TEXT, Producent TEXT, Imei TEXT,
  Serialnr TEXT, Laasekode TEXT, Tilbehor TEXT, Forsikringsnr TEXT, Forsikringselskab TEXT, ForsikringsEmail TEXT, Maxpris TEXT,
  Selvrisiko TEXT, EjerNavn TEXT, EjerAdresse TEXT, EjerPostnr TEXT, EjerBy TEXT, EjerTlf TEXT, EjerEmail TEXT, Garanti TEXT,
  Returslutkunde TEXT, Kunderefnr TEXT, Shopnavn TEXT, ShopAdresse TEXT, ShopPostnr TEXT, ShopBy TEXT, ShopTlf TEXT, ShopEmail TEXT,
  Levnavn TEXT, levadresse TEXT, levco TEXT, levpostnr TEXT, levby TEXT, LeveringEmail TEXT, Komentar TEXT);
CREATE TABLE tbl_repairOrder (Ordrenummer TEXT, aftalenr TEXT, Fejlbeskrivelse TEXT, Salgsdato DATETIME, ImeiInd TEXT, ImeiUd TEXT,
  laasekode TEXT, SerialnrInd TEXT, Forsikring BIT, Selvrisiko TEXT, Policenr TEXT, Forsikringselskab TEXT, EjerNavn TEXT,
  EjerAdresse TEXT, EjerPost TEXT, EjerBy TEXT, EjerEmail TEXT, EjerMobil TEXT, BetalingsForm TEXT, Butik TEXT, ButikAdresse TEXT,
  ButikPost TEXT, ButikBy TEXT, ButikEmail TEXT, ButikOrdreNummer TEXT, Levertil TEXT, LeverTilAdresse TEXT, LeverTilPost TEXT,
  LeverTilBy TEXT, Udførtarb TEXT, PakkenrUd TEXT, Betalesaf TEXT, Totalpris DECIMAL);
CREATE TABLE tbl_repairOrder_status (Ordrenummer TEXT, Status INT, UrlsStatus TEXT, beskrivelse TEXT, status_date TEXT);
CREATE TABLE Tilbud (tilbudnr INTEGER PRIMARY KEY, OrderNr TEXT, Tilbudtekst TEXT);
CREATE TABLE Skadebilleder (id INTEGER PRIMARY KEY, Ordrenr TEXT, Guid TEXT);
CREATE TABLE Tbl_repairorder_lineparts (Ordrenummer TEXT, varenummer TEXT, varetekst TEXT, antal TEXT, Garanti TEXT);
CREATE TABLE ExternData (id INTEGER PRIMARY KEY, Ordrenummer TEXT, Vendernr TEXT, EdiHentet TEXT, dato DATETIME, Remark TEXT,
  Producent TEXT, Model TEXT, Nokiaprod TEXT, Tilbehør TEXT);
CREATE TABLE tbl_LorvaNo_pakkeliste (id INTEGER PRIMARY KEY, Ordrenummer TEXT, ButikOrdreNummer TEXT, Levertil TEXT,
  EdiHentet TEXT, dato DATETIME);
CREATE TABLE LorvaNo_Serivceorder (CustomerOrderNumber TEXT, CustFaultDescription TEXT, OrderDate DATETIME, PurchaseDate DATETIME,
  ImeiNumber TEXT, LOCK_CODE TEXT, ObjectName TEXT, BrandName TEXT, ModelCode TEXT, SerialNumber TEXT, OrderType TEXT,
  INSURANCE_CASE_NO TEXT, Name TEXT, Address TEXT, PostalCode TEXT, Town TEXT, EmailAddress TEXT, MobilePhoneNr TEXT,
  DeliveryMethod TEXT, FromScCode TEXT);
CREATE TABLE CUSTTABLE (OSSNUMBER TEXT, NAME TEXT, ADDRESS1 TEXT, ZIPCITY TEXT, EMAIL TEXT);
CREATE TABLE DAT_service_Status (id INTEGER PRIMARY KEY, Ordrenummer TEXT, DatOrdrenummer TEXT, StatusNo TEXT, StatusDate TEXT,
  StatusDescription TEXT, WorkDescCode TEXT, WorkDescription TEXT, ParcelNo TEXT, OrderResult TEXT, NewIMEI TEXT, OfferPrice TEXT,
  OfferPayBy TEXT, OfferDescription TEXT, ImageLink TEXT);
CREATE TABLE DAT_service_Status_parts (Statusid INT, partNo TEXT, partDescription TEXT, partQty TEXT, Warranty TEXT);
CREATE TABLE ExternStatus (Ordrenummer TEXT, EventDateTime TEXT, EventType TEXT, EventInformation TEXT, Externordrenr TEXT);
CREATE TABLE Bruger (Initialer TEXT, Navn TEXT, Niveau INT);
CREATE TABLE GLS_Login (GLSType TEXT, UserName TEXT, Password TEXT, Customerid TEXT, Contactid TEXT);
CREATE TABLE Afdeling (AfdelingsKode TEXT, AfdelingsNavn TEXT, AfdelingsAdresse TEXT, Afdelingspost TEXT, AfdelingsBy TEXT);
CREATE TABLE PakkeNummer (id INTEGER PRIMARY KEY, pakkenr TEXT, Postdk_nummer TEXT, Post_type TEXT, Dato DATETIME, Brugt TEXT,
  EDI TEXT, SCID TEXT, Akut_type TEXT, AkutOrdrenr TEXT, Afding TEXT, tek TEXT, Email TEXT, SMS TEXT, SMSnr TEXT, Sendt_til TEXT,
  Sendt_til_adresse TEXT, Sendt_til_post TEXT, Sendt_til_by TEXT, Sendt_til_land TEXT, Sendt_fra TEXT, Sendt_fra_adresse TEXT,
  Sendt_fra_post TEXT, Sendt_fra_by TEXT, Sendt_fra_land TEXT);
CREATE TABLE SSCC_nr (SSCC INT);
INSERT INTO SSCC_nr (SSCC) VALUES (1);
CREATE TABLE DAT_service_Offerreply (id INTEGER PRIMARY KEY, Offerreply TEXT, Price TEXT, DateTime DATETIME, Comment TEXT);
CREATE TABLE Booking (Afdeling INT, dato DATETIME, tid DATETIME);
