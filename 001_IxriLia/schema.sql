-- Tables and columns that GmailSyncModule.vb and Abilitazioni.vb read or write (SQL Server syntax, one batch).
CREATE TABLE Studi (Codice nvarchar(20) PRIMARY KEY, PIVA nvarchar(20));
CREATE TABLE GmailSetup (
  Id int IDENTITY(1,1) PRIMARY KEY, CodStudio nvarchar(20), CalendarId nvarchar(255), Token nvarchar(max), SyncToken nvarchar(max),
  InseritaDa nvarchar(20), GiorniPassato int, GiorniFuturo int, Udienze bit, DateEsame bit, ScadPer bit, ImpPers bit, Cancellerie bit,
  SigleDaSincronizzare nvarchar(255), PraticaConflitti nvarchar(20), ModificaVelvirexLex bit, UdienzeModificateRinvio bit,
  UdienzeEliminateEseguite bit, EliminateEseguite bit, Reminder bit);
CREATE TABLE GmailSyncTable (IdConfigurazione int, IdScadenzaVelvirexLex int, IdScadenzaGmail varchar(255), DataSincronizzazione datetime);
CREATE TABLE Scadenze (
  Id int IDENTITY(1,1) PRIMARY KEY, CodStudio nvarchar(20), CodPrat nvarchar(20), Tipo int, Data datetime, DataProvenienza datetime,
  Ora datetime, OraFinita datetime, Tribunale nvarchar(20), Avv nvarchar(20), Motivo nvarchar(max), Eseguita bit, Istruzioni nvarchar(max),
  DataUltimaModifica datetime, Giudice nvarchar(20), Privato bit, SedeTrib nvarchar(100));
CREATE TABLE TipiScadenze (Codice int PRIMARY KEY, Descrizione nvarchar(100));
CREATE TABLE Giudice (Codice nvarchar(20) PRIMARY KEY, Giudice nvarchar(100));
CREATE TABLE OrganiGiud (Codice nvarchar(20) PRIMARY KEY, Organo nvarchar(255));
CREATE TABLE AnaPrat (
  CodStudio nvarchar(20), Codice nvarchar(20), NumeroRG nvarchar(50), NumeroGIP nvarchar(50), AvvContro1 nvarchar(100),
  AvvContro2 nvarchar(100), Cancelleria nvarchar(20), Avvocato nvarchar(20), PRIMARY KEY (CodStudio, Codice));
CREATE TABLE Parti (CodStudio nvarchar(20), Codice nvarchar(20), Parte nvarchar(255), PRIMARY KEY (CodStudio, Codice));
CREATE TABLE LinkerParti (CodStudio nvarchar(20), CodPrat nvarchar(20), CodParte nvarchar(20), IdRiga int, PRIMARY KEY (CodStudio, CodPrat, IdRiga));
CREATE TABLE ControParti (CodStudio nvarchar(20), Codice nvarchar(20), ControParte nvarchar(255), PRIMARY KEY (CodStudio, Codice));
CREATE TABLE LinkerControParti (CodStudio nvarchar(20), CodPrat nvarchar(20), CodControParte nvarchar(20), IdRiga int, PRIMARY KEY (CodStudio, CodPrat, IdRiga));
CREATE TABLE Paragenerali (CodStudio nvarchar(20) PRIMARY KEY, TestSigle nvarchar(1));
CREATE TABLE Abilitazioni (
  CodStudio nvarchar(20), Utente nvarchar(20), AgendaAbilitato bit, AgendaInserisci int, AgendaVediVaria int, AgendaElimina int,
  AgendaEsporta bit, AgendaVediPrivati bit, PRIMARY KEY (CodStudio, Utente));
