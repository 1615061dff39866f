CREATE TABLE IF NOT EXISTS ERacuni (
    ID INTEGER PRIMARY KEY AUTOINCREMENT,
    IDDokument INTEGER,
    VrstaDokumenta INTEGER,
    NazivSender TEXT,
    OIBSender TEXT,
    MailSender TEXT,
    NazivPrimatelj TEXT,
    OIBPrimatelj TEXT,
    MailPrimatelj TEXT,
    BrojDokumenta TEXT,
    DatumDokumenta DATETIME,
    FileName TEXT,
    ElectronicID TEXT,
    StatusDokumenta INTEGER,
    DatumObrade DATETIME,
    Privitci TEXT
);

-- The columns of ERacuni.TablicaDokumenti, in its order. The partner columns hold the sender of
-- a received document (VrstaDokumenta < 0) and the recipient of any other.
CREATE VIEW IF NOT EXISTS ERacuniView AS
SELECT ID, IDDokument, VrstaDokumenta, StatusDokumenta, DatumObrade,
    NazivSender AS NAZIV_SENDER, OIBSender AS OIB_SENDER, MailSender AS MAIL_SENDER,
    NazivPrimatelj AS NAZIV_PRIMATELJ, OIBPrimatelj AS OIB_PRIMATELJ, MailPrimatelj AS MAIL_PRIMATELJ,
    BrojDokumenta AS BROJ_RACUNA,
    date(DatumDokumenta) AS DATUM_RACUNA, time(DatumDokumenta) AS VRIJEME_RACUNA,
    FileName AS FILE_NAME, ElectronicID, Privitci, DatumDokumenta,
    CASE WHEN VrstaDokumenta < 0 THEN NazivSender ELSE NazivPrimatelj END AS KolonaNaziv,
    CASE WHEN VrstaDokumenta < 0 THEN OIBSender ELSE OIBPrimatelj END AS KolonaOIB,
    CASE WHEN VrstaDokumenta < 0 THEN MailSender ELSE MailPrimatelj END AS KolonaMail
FROM ERacuni;
