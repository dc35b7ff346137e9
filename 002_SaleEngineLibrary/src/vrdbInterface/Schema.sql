-- Schema del database degli archivi (SQLite), applicato da InterfacciaDB a un file senza tabelle.
CREATE TABLE AliquoteIva (
    Aliquota REAL PRIMARY KEY,
    Descrizione TEXT NOT NULL,
    AliquotaPrezzoLibero INTEGER NOT NULL DEFAULT 0
);
CREATE TABLE CentriDiProduzione (
    Codice TEXT PRIMARY KEY,
    Descrizione TEXT NOT NULL,
    IndirizzoIP TEXT,
    PortaTCP INTEGER NOT NULL DEFAULT 9100,
    NumCopie INTEGER NOT NULL DEFAULT 1
);
CREATE TABLE Reparti (
    CodiceReparto TEXT PRIMARY KEY,
    DescrizioneReparto TEXT NOT NULL,
    AliquotaIva REAL NOT NULL,
    MaxImpostazionePrezzo REAL,
    CodiceCProd TEXT,
    PreFincaSuCentroDiProduzione INTEGER NOT NULL DEFAULT 0
);
CREATE TABLE Articoli (
    CodiceArticolo TEXT PRIMARY KEY,
    AlfaArticolo TEXT NOT NULL,
    CodiceReparto TEXT NOT NULL,
    TimeRestrictedStart TEXT,
    TimeRestrictedStop TEXT,
    AgeResticted INTEGER,
    DataScadenza TEXT,
    Attivo INTEGER NOT NULL DEFAULT 1,
    UnitaMisura TEXT,
    Tipologia INTEGER NOT NULL DEFAULT 0,
    GestisciQta INTEGER,
    GestisciVarianti INTEGER,
    QtaInMagazino REAL,
    SottoScorta REAL,
    PrezzoDaPercRicarico INTEGER,
    QtaRiordino REAL,
    NumeroDecimali INTEGER,
    Note TEXT
);
CREATE TABLE PrezziDiVendita (
    CodiceArticolo TEXT NOT NULL,
    Listino INTEGER NOT NULL DEFAULT 1,
    PrezzoDiVendita REAL NOT NULL,
    PrezzoDiVenditaPredefinito INTEGER NOT NULL DEFAULT 0,
    PRIMARY KEY (CodiceArticolo, Listino)
);
CREATE TABLE CodiciEAN (
    CodiceEAN TEXT PRIMARY KEY,
    CodiceArticolo TEXT NOT NULL,
    AlfaEAN TEXT,
    QtaInMagazino REAL,
    QtaRiordino REAL,
    SottoScorta REAL
);
CREATE TABLE Vuoti (
    CodiceArticolo TEXT NOT NULL,
    CodiceVuoto TEXT NOT NULL,
    AlfaVuoto TEXT NOT NULL,
    ValoreDelVuoto REAL NOT NULL,
    PRIMARY KEY (CodiceArticolo, CodiceVuoto)
);
CREATE TABLE VariantiArticoli (
    CodiceVariante TEXT PRIMARY KEY,
    AlfaVariante TEXT NOT NULL,
    ModificatorePrezzo REAL NOT NULL DEFAULT 0
);
CREATE TABLE Tender (
    CodiceTender TEXT PRIMARY KEY,
    AlfaTender TEXT NOT NULL,
    Tipologia INTEGER NOT NULL DEFAULT 0
);
CREATE TABLE CausaliCassetto (
    id INTEGER PRIMARY KEY,
    AlfaCausale TEXT NOT NULL,
    CodiceTender TEXT NOT NULL,
    TipoCausale INTEGER NOT NULL
);
CREATE TABLE Modificatori (
    Codice TEXT PRIMARY KEY,
    Descrizione TEXT NOT NULL,
    Tipologia INTEGER NOT NULL,
    Segno TEXT NOT NULL,
    ValorePredefinito REAL NOT NULL DEFAULT 0
);
CREATE TABLE Operatori (
    Codice TEXT PRIMARY KEY,
    Descrizione TEXT NOT NULL,
    PWD TEXT,
    Livello INTEGER NOT NULL DEFAULT 0,
    Attivo INTEGER,
    AutorizzaAnnulloSct INTEGER,
    AutorizzaAperturaCassetto INTEGER,
    AutorizzaCorrezione INTEGER,
    AutorizzaMaggManuali INTEGER,
    AutorizzaPrezziAlternativi INTEGER,
    AutorizzaScontiManuali INTEGER,
    AutorizzaSospensioneSct INTEGER,
    AutorizzaSupLimitiTender INTEGER
);
CREATE TABLE Clienti (
    idCliente INTEGER PRIMARY KEY,
    CognomeRagSoc TEXT NOT NULL,
    Nome TEXT,
    PartitaIva TEXT,
    CodiceFiscale TEXT,
    Indirizzo TEXT,
    Civico TEXT,
    CAP TEXT,
    Citta TEXT,
    Provincia TEXT,
    Nazionalita TEXT
);
CREATE TABLE CartePrepagate (
    Barcode TEXT PRIMARY KEY,
    Cognome_Ragsoc TEXT,
    Nome TEXT,
    Saldo REAL NOT NULL DEFAULT 0
);
CREATE TABLE LinkCartePrepagate_Articoli (
    Barcode TEXT NOT NULL,
    CodiceArticolo TEXT NOT NULL,
    TipoLegame INTEGER NOT NULL,
    Residuo REAL NOT NULL,
    PRIMARY KEY (Barcode, CodiceArticolo, TipoLegame)
);
CREATE TABLE MovimentiCredito (
    DataOra TEXT NOT NULL,
    Importo REAL NOT NULL
);
CREATE TABLE Palmari (
    IdPalmare TEXT PRIMARY KEY,
    DataOraRegistrazione TEXT NOT NULL
);
CREATE TABLE Casse_SLAVE (
    SN TEXT PRIMARY KEY,
    ECRNumber INTEGER NOT NULL,
    HostName TEXT,
    PreferredIPForDataRecive TEXT,
    IpServer TEXT,
    DataOraRegistrazione TEXT NOT NULL,
    DataOraUltimaModifica TEXT NOT NULL
);
INSERT INTO AliquoteIva (Aliquota, Descrizione, AliquotaPrezzoLibero) VALUES (22, 'IVA 22%', 1), (10, 'IVA 10%', 0), (5, 'IVA 5%', 0), (4, 'IVA 4%', 0), (0, 'Esente', 0);
-- La forma di pagamento "1" è quella che la cassa usa quando non se ne digita un'altra (contanti).
INSERT INTO Tender (CodiceTender, AlfaTender, Tipologia) VALUES ('1', 'CONTANTI', 0);
