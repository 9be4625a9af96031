CREATE TABLE IF NOT EXISTS ERacuni (
    ID INTEGER PRIMARY KEY,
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
