-- Stand-in schema of GemoWin's database (outside system), for running and testing the GemoWin
-- sync of gecko (002_geckoLib/src/Umsystem/GemoWin.vb) here. Not GemoWin's own schema: only the
-- two views GemoWin.vb reads, made as tables of the same name, with the columns it reads.
-- Config key [BAKO] pConnectExtData names this database (with Provider=SQLOLEDB).
CREATE TABLE VwGmxSSTE_IF (PersNr nvarchar(20), TbEwkPers_ID nvarchar(20), TbEwkPers_ID_FamVor nvarchar(20),
  TbAdrPerson_ID_Adr nvarchar(20), Adressart nvarchar(10), KurzBEZ nvarchar(200), Name nvarchar(100), Vorname nvarchar(100),
  Vornamen nvarchar(200), IF_Allianzname nvarchar(100), Anrede nvarchar(50), Titel nvarchar(50), Zusatz1 nvarchar(100),
  Postfach nvarchar(100), Tel1 nvarchar(30), Fax1 nvarchar(30), EMail nvarchar(100), AHV nvarchar(20), GEBDAT nvarchar(10),
  Strasse nvarchar(100), HausNr nvarchar(10), HausNrZusatz nvarchar(10), Plz nvarchar(10), Ort nvarchar(100),
  Sex_CD nvarchar(10), Tod nvarchar(1))
CREATE TABLE VwGmx_OBJ (Parzellen_Nr nvarchar(20), Grundbuchkreis nvarchar(20), Objekt_Typ nvarchar(50), Objekt_Art nvarchar(50),
  Objekt_Strasse nvarchar(100), Objekt_HausNr nvarchar(10), Objekt_Gueltig_ab nvarchar(10), Objekt_Gueltig_bis nvarchar(10),
  Person_ID nvarchar(20), Anteil nvarchar(20), Name nvarchar(100), Vorname nvarchar(100), Anrede nvarchar(50),
  Strasse nvarchar(100), Hausnr nvarchar(10), PLZ nvarchar(10), ORT nvarchar(100), Person_Gueltig_bis nvarchar(10))
