-- Sample data for the GemoWin stand-in database (stubs/GemoWin/GemoWin.sql must run first): two
-- persons with their main addresses and one parcel with one owner.
INSERT INTO VwGmxSSTE_IF (PersNr, TbEwkPers_ID, KurzBEZ, Name, Vorname, Sex_CD, Strasse, HausNr, Plz, Ort, Adressart, Tod) VALUES ('P1', 'E1', 'Muster Hans', 'Muster', 'Hans', 'M', 'Dorfstrasse', '1', '6000', 'Luzern', 'MAIN', '0')
INSERT INTO VwGmxSSTE_IF (PersNr, TbEwkPers_ID, KurzBEZ, Name, Vorname, Sex_CD, Strasse, HausNr, Plz, Ort, Adressart, Tod) VALUES ('P2', 'E2', 'Beispiel Eva', 'Beispiel', 'Eva', 'F', 'Seeweg', '2', '6000', 'Luzern', 'MAIN', '0')
INSERT INTO VwGmx_OBJ (Parzellen_Nr, Grundbuchkreis, Objekt_Typ, Objekt_Strasse, Objekt_HausNr, Person_ID, Anteil, Name, Vorname, Anrede) VALUES ('123', '1', 'Grundstück', 'Dorfstrasse', '1', 'P1', '1/1', 'Muster', 'Hans', 'Herr')
