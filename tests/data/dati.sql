-- Righe di prova: la ditta 0001, due clienti, codici iva e di pagamento.
INSERT INTO Generali (CodiceDitta, banca, IBAN, IdPaese, IdCodice, CodiceFiscale, Denominazione, RegimeFiscale,
    Indirizzo, NumeroCivico, CAP, Comune, Provincia, Nazione, ProgressivoInvio, PercorsoXml)
VALUES ('0001', 'BANCA ESEMPIO', 'IT60X0542811101000000123456', 'IT', '12345678901', '12345678901',
    'FERRAMENTA ESEMPIO SRL', 'RF01', 'VIA MILANO', '5', '20121', 'MILANO', 'MI', 'IT', 0, '/tmp');
INSERT INTO DestinatarioFT (CodClienteInterno, IdPaese, IdCodice, CodiceFiscale, Denominazione, Indirizzo, CAP,
    Comune, Provincia, Nazione, CodiceDestinatario, Contratto, DataContratto, CodiceCommessaConvenzione)
VALUES ('C00001', 'IT', '01234567890', '80012345678', 'COMUNE DI ESEMPIO', 'PIAZZA GARIBALDI 1', '20100',
    'MILANO', 'MI', 'IT', 'UFABCD', 'CONTR-9', '2025-12-01', 'COMM-1');
INSERT INTO DestinatarioFT (CodClienteInterno, IdPaese, IdCodice, Nome, Cognome, CodiceDestinatario, PECDestinatario,
    SOIndirizzo, SOCAP, SOComune, SOProvincia, SONazione, RFIdPaese, RFIdCodice, RFDenominazione)
VALUES ('C00002', 'IT', '09876543210', 'MARIO', 'BIANCHI', '0000000', 'mario.bianchi@pec.it',
    'VIA ESTERO 3', '10100', 'TORINO', 'TO', 'IT', 'IT', '11122233344', 'RAPPRESENTANZE SRL');
INSERT INTO CodiciIva VALUES ('22', '', 22, '-'), ('10', '', 10, ''), ('04', '', 4, ''),
    ('90', 'Art. 15 DPR 633/72', 0, 'N1'), ('63', 'Art. 15 DPR 633/72', 0, 'N1');
INSERT INTO CodiciPagamento VALUES ('B30', 'TP02', 'MP05'), ('RD', 'TP02', 'MP01'), ('R3', 'TP01', 'MP05');
