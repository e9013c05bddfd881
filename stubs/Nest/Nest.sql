-- Stand-in schema of NEST's database (outside system), for running and testing the NEST sync
-- of gecko (002_geckoLib/src/Umsystem/Nest.vb) here. Not NEST's own schema: only the objects
-- and columns that Nest.vb reads, release >= 2021 layout (one database, config key
-- [BAKO] pConnectNEST). NEST's views are made as tables of the same name.
--   Mandant BAKO FLAG1 <> 1 (default): the views in schema Schnittstelle.
--   Mandant BAKO FLAG1 = 1: the base tables in schemas Basis, Einwohner and Objekt.
-- The older layout (keys pConnectExtData/1/2) reads the same tables without a schema and the
-- views VR_NEST_Subjekt, _Adresse, _Einwohner, _Grundstueck, _Eigentum, _ObjZuord,
-- _EigZustell with the columns of the Schnittstelle views below.
-- Batches are separated by GO lines.
CREATE SCHEMA Schnittstelle
GO
CREATE SCHEMA Basis
GO
CREATE SCHEMA Einwohner
GO
CREATE SCHEMA Objekt
GO
CREATE TABLE Schnittstelle.VR_Subjekt_talrodor (ID_Subjekt int, Subjektart_Cd int, Name nvarchar(100), Vorname nvarchar(100),
  ZusatzName nvarchar(100), Titel nvarchar(50), Todesdatum datetime, Anrede_Cd int, Geburtsdatum datetime,
  Nationalitaet_Cd nvarchar(10), Zivilstand_Cd int, Versichertennummer nvarchar(20), LetzteMutation datetime)
CREATE TABLE Schnittstelle.VR_Adresse_talrodor (ID_Subjekt int, LaufNr_Adresse int, AdressArt_Cd int, Strasse nvarchar(100),
  HausNr nvarchar(10), HausNrZusatz nvarchar(10), AdrGueltigVon datetime, AdrGueltigBis datetime, PLZ nvarchar(10),
  Ort nvarchar(100), Nation_Cd nvarchar(10), Kanton nvarchar(2), LetzteMutation datetime)
CREATE TABLE Schnittstelle.VR_Einwohner_talrodor (ID_Subjekt int, RegisterNr nvarchar(20), Heimatort1 nvarchar(100),
  Heimatort2 nvarchar(100), Heimatort3 nvarchar(100))
CREATE TABLE Schnittstelle.VR_Grundstueck_talrodor (ID_Objekt int, KatasterNr int, KatasterBereich int, Objekttyp_Cd int,
  GesamtFlaeche decimal(12,2), Lage nvarchar(100), Strassenname nvarchar(100), HausNr nvarchar(10), HausNrZusatz nvarchar(10),
  Ortsname nvarchar(100), GueltigBis datetime)
CREATE TABLE Schnittstelle.VR_Eigentum_talrodor (ID_Objekt int, LaufNr_Eigentum int, ID_Subjekt int, GueltigVon datetime,
  GueltigBis datetime, AnteilZaehler int, AnteilNenner int, Eigentumsart_Cd int)
CREATE TABLE Schnittstelle.VR_ObjZuord_talrodor (ID_UeberObjekt int, ID_UnterObjekt int, GueltigVon datetime, GueltigBis datetime,
  ZuordSubjDingl int, AnteilZaehler int, AnteilNenner int)
CREATE TABLE Schnittstelle.VR_EigZustell_talrodor (ID_Objekt int, LaufNr_Eigentum int, SequenzNr int, Zustell_ID_Subjekt int,
  GueltigVon datetime, GueltigBis datetime)
GO
CREATE TABLE Basis.Subjekt (ID_Subjekt int, SubjektArt int, Name nvarchar(100), Vorname nvarchar(100), ZusatzName nvarchar(100),
  Titel nvarchar(50), SterbeDatum datetime, Anrede int, Geburtsdatum datetime, Nationalitaet nvarchar(10),
  Zivilstand int, Versichertennummer nvarchar(20), LastDate datetime)
CREATE TABLE Basis.Adresse (ID_Subjekt int, LaufNr_Adresse int, AdressArt int, Strasse nvarchar(100), HausNr nvarchar(10),
  HausNrZusatz nvarchar(10), GueltigVon datetime, GueltigBis datetime, ID_Ort int, LastDate datetime)
CREATE TABLE Basis.Ort (ID_Ort int, Postleitzahl nvarchar(10), Ortsname nvarchar(100), Nation nvarchar(10), Kanton nvarchar(2))
CREATE TABLE Basis.GEMEINDE (ID_Gemeinde int, Gemeindename nvarchar(100), Nachfolge_ID_Gemeinde int)
CREATE TABLE Einwohner.AHVNUMMER (ID_Subjekt int, LaufNr_AHVNummer int, RegisterNr nvarchar(20))
CREATE TABLE Einwohner.HEIMATORT (ID_Subjekt int, Reihenfolge int, ID_Gemeinde int, Entlassungsdatum datetime)
CREATE TABLE Objekt.Grundstueck (ID_Objekt int, KatasterNr int, KatasterBereich int, GesamtFlaeche decimal(12,2))
CREATE TABLE Objekt.Objekt (ID_Objekt int, ObjektTyp int, GueltigBis datetime)
CREATE TABLE Objekt.VR_ObjektStandort (ID_Objekt int, Bezeichnung nvarchar(100), Strassenname nvarchar(100), HausNr nvarchar(10),
  HausNrZusatz nvarchar(10), Ortsname nvarchar(100))
CREATE TABLE Objekt.Eigentum (ID_Objekt int, LaufNr_Eigentum int, ID_Subjekt int, GueltigVon datetime, GueltigBis datetime,
  AnteilZaehler int, AnteilNenner int, Zustell_ID_Subjekt int, EigentumsArt int)
CREATE TABLE Objekt.ObjektZuord (ID_UeberObjekt int, ID_UnterObjekt int, GueltigVon datetime, GueltigBis datetime,
  ZuordSubjDingl int, AnteilZaehler int, AnteilNenner int)
CREATE TABLE Objekt.VR_EigZustell_talrodor (ID_Objekt int, LaufNr_Eigentum int, SequenzNr int, Zustell_ID_Subjekt int,
  GueltigVon datetime, GueltigBis datetime)
GO
