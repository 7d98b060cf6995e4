-- The local e-invoice database. The calling program runs this file once on a new SQLite database
-- and sets kOpcijeLokalno.ConnectionString to it.

-- One row for each accepted send (ERacuniSlanjeRacuna.DodajRedakRacun).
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
    Privitci TEXT,
    Iznos NUMERIC,
    Valuta TEXT,
    eProvider TEXT,
    CopyIndicator INTEGER
);

-- The e-invoice extras of one document (ERacunEkstenzija.Spremi): one row per IDDokument and
-- VrstaDokument.
CREATE TABLE IF NOT EXISTS ERacuniDodatno (
    IDDokument INTEGER,
    VrstaDokument INTEGER,
    RefNarudzbenica TEXT,
    RefOtpremnica TEXT,
    RefPonuda TEXT,
    RefUgovor TEXT,
    RefPrimka TEXT,
    RefProjekt TEXT,
    RefKupac TEXT,
    RefDatum DATETIME,
    SifraFina TEXT,
    DeliveryID TEXT,
    DeliveryCity TEXT,
    DeliveryAdress TEXT,
    ProfileID TEXT,
    InvoiceTypeCode TEXT,
    HRObracunPDVPoNaplati TEXT
);
