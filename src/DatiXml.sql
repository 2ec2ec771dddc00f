-- Database DatiXml per SQLite (sqlite3 DatiXml.db < DatiXml.sql).
-- cImportaFT legge DestinatarioFT, CodiciIva e CodiciPagamento con select * per posizione:
-- l'ordine delle colonne conta. Abilitata in Generali la aggiunge il programma al primo uso.
CREATE TABLE Generali (
    CodiceDitta TEXT PRIMARY KEY,
    banca TEXT,
    IBAN TEXT,
    IdPaese TEXT,
    IdCodice TEXT,
    CodiceFiscale TEXT,
    Denominazione TEXT,
    Nome TEXT,
    Cognome TEXT,
    RegimeFiscale TEXT,
    Indirizzo TEXT,
    NumeroCivico TEXT,
    CAP TEXT,
    Comune TEXT,
    Provincia TEXT,
    Nazione TEXT,
    ProgressivoInvio INTEGER DEFAULT 0,
    PercorsoXml TEXT,
    RFIdPaese TEXT,
    RFIdCodice TEXT,
    RFDenominazione TEXT,
    TIIdPaese TEXT,
    TIIdCodice TEXT,
    TIDenominazione TEXT,
    SoggettoEmittente TEXT
);

CREATE TABLE DestinatarioFT (
    Id INTEGER PRIMARY KEY,
    CodClienteInterno TEXT,
    IdPaese TEXT,
    IdCodice TEXT,
    CodiceFiscale TEXT,
    Denominazione TEXT,
    Nome TEXT,
    Cognome TEXT,
    Titolo TEXT,
    CodEORI TEXT,
    Indirizzo TEXT,
    NumeroCivico TEXT,
    CAP TEXT,
    Comune TEXT,
    Provincia TEXT,
    Nazione TEXT,
    CodiceDestinatario TEXT,
    PECDestinatario TEXT,
    Note TEXT,
    SOIndirizzo TEXT,
    SONumeroCivico TEXT,
    SOCAP TEXT,
    SOComune TEXT,
    SOProvincia TEXT,
    SONazione TEXT,
    RFIdPaese TEXT,
    RFIdCodice TEXT,
    RFDenominazione TEXT,
    RFNome TEXT,
    RFCognome TEXT,
    Convenzione TEXT,
    DataConvenzione DATE,
    Contratto TEXT,
    DataContratto DATE,
    CodiceCommessaConvenzione TEXT,
    CUP TEXT,
    CIG TEXT
);

CREATE TABLE CodiciIva (
    CodIva TEXT PRIMARY KEY,
    RiferimentoNormativo TEXT,
    Aliquota REAL,
    Natura TEXT
);

CREATE TABLE CodiciPagamento (
    CodPag TEXT PRIMARY KEY,
    CondizioniPagamento TEXT,
    ModalitaPagamento TEXT
);
