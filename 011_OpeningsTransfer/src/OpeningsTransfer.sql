-- Schema of an openings exchange database (run by "New DB").
-- CAx_Openings: ID_Number, ExportedUniqueId and ImportedUniqueId must stay the first three columns (read by ordinal).
CREATE TABLE CAx_Openings (
  ID_Number INTEGER PRIMARY KEY AUTOINCREMENT,
  ExportedUniqueId TEXT UNIQUE,
  ImportedUniqueId TEXT,
  CAx_KZ TEXT,
  FromUser INT NULL,
  CategoryName TEXT,
  FamilyName TEXT,
  FamilySymbolName TEXT,
  LocationPoint TEXT,
  Rotation DOUBLE,
  FacingOrientation TEXT,
  HandOrientation TEXT,
  Par_Ebene_B TEXT,
  Par_Ebene_H DOUBLE,
  Par_Ebene_O TEXT,
  Par_OKB_zu_Achse DOUBLE,
  Par_OKB_zu_UK DOUBLE,
  Par_Tiefe DOUBLE,
  Par_Trassenbreite DOUBLE,
  Par_Trassenhöhe DOUBLE,
  Par_X_Überstand DOUBLE,
  Par_Y_Überstand DOUBLE,
  Par_Z_Überstand DOUBLE,
  Par_WsHoehe DOUBLE,
  Par_WsHoehewert DOUBLE,
  Par_WsTiefe DOUBLE,
  Par_WsBreite DOUBLE,
  Par_Versatz DOUBLE,
  Par_Offset DOUBLE,
  Par_Z_Niveauversatz DOUBLE,
  Par_Tiefe_Obj DOUBLE,
  Par_Breite_Obj DOUBLE,
  Par_Deckenhöhe DOUBLE,
  Par_Winkel_X DOUBLE,
  Par_Basis_Bauteil_Tragend BOOL,
  Par_Gewerk TEXT,
  Par_Nutzung TEXT,
  Par_BSK_Architektur TEXT,
  Par_BSK_Klasse TEXT,
  Par_Gebäudetechnik_Kommentar TEXT,
  Par_Gebäudetechnik_WWW_Verweis TEXT,
  Par_Architekt_Kommentar TEXT,
  Par_Architekt_WWW_Verweis TEXT,
  Par_Tragwerk_Kommentar TEXT,
  Par_Tragwerk_WWW_Verweis TEXT,
  Par_Kommentare TEXT,
  Par_Kommentar TEXT,
  LastWrite DATETIME,
  LastRead DATETIME,
  Deleted BOOL,
  Modified BOOL
);
CREATE TABLE CAx_Families (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  Category TEXT,
  FamilyName TEXT,
  RevitFamily BLOB
);
CREATE TABLE UserLog (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  Is_TgaUser BOOL,
  UserTime DATETIME
);
CREATE TABLE Members (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  UserName TEXT UNIQUE,
  Password TEXT
);
