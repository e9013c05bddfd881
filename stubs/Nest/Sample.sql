-- Sample data for the NEST stand-in database (stubs/Nest/Nest.sql must run first): two subjects
-- with their home addresses and one parcel with one owner, in the Schnittstelle views.
INSERT INTO Schnittstelle.VR_Subjekt_talrodor (ID_Subjekt, Subjektart_Cd, Name, Vorname, Anrede_Cd, Geburtsdatum) VALUES (101, 1, 'Muster', 'Hans', 1, '1970-05-13')
INSERT INTO Schnittstelle.VR_Subjekt_talrodor (ID_Subjekt, Subjektart_Cd, Name, Vorname, Anrede_Cd) VALUES (102, 1, 'Beispiel', 'Eva', 2)
INSERT INTO Schnittstelle.VR_Adresse_talrodor (ID_Subjekt, LaufNr_Adresse, AdressArt_Cd, Strasse, HausNr, PLZ, Ort, Kanton) VALUES (101, 1, 1, 'Dorfstrasse', '1', '6000', 'Luzern', 'LU')
INSERT INTO Schnittstelle.VR_Adresse_talrodor (ID_Subjekt, LaufNr_Adresse, AdressArt_Cd, Strasse, HausNr, PLZ, Ort, Kanton) VALUES (102, 1, 1, 'Seeweg', '2', '6000', 'Luzern', 'LU')
INSERT INTO Schnittstelle.VR_Grundstueck_talrodor (ID_Objekt, KatasterNr, KatasterBereich, Objekttyp_Cd, GesamtFlaeche, Strassenname, HausNr, Ortsname) VALUES (9001, 123, 1, 10, 500, 'Dorfstrasse', '1', 'Luzern')
INSERT INTO Schnittstelle.VR_Eigentum_talrodor (ID_Objekt, LaufNr_Eigentum, ID_Subjekt, AnteilZaehler, AnteilNenner, Eigentumsart_Cd) VALUES (9001, 1, 101, 1, 1, 1)
