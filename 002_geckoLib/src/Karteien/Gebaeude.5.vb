Imports gecko.runtime.DataLayer

Namespace Karteien
Partial Public Class Gebäude


    Partial Public Class Migration

        ''' <summary>
        ''' Für Migration Gebäude (BAB) auf Version 4:
        ''' - Heizenergie, Warmwasserenergie von alten Energiecodes auf neue Energiequellen
        ''' </summary>
        Public Shared Function GwrMerkmaleVersion4(ByVal connectString As String) As String

            ' Prüfen, ob Tabelle und Feld auf neuem Stand ist.
            Dim exists = DbFieldExists(mTableName, DefTbl.GVOL, connectString, pt)
            ' The migration checks for the GVOL column first. If it is missing, nothing has been
            ' written yet, and the caller gets this message as the return value instead of an
            ' error.
            If Not exists Then
                Dim msg As String = "Um die GWR Merkmale Version 4 zu ergänzen, müssen Sie vorgängig die Datenbank aktualisieren."
                Return msg
            End If

            Dim sql As String
            Dim result As DbOperationResult

            ' Order matters. This statement turns '-' and '--' heating into Heizung.Keine, so
            ' every later statement that filters on GHEIZ <> Keine skips buildings without
            ' heating.
            sql = "UPDATE Gebaeude"
            sql &= " SET " & DefTbl.GWAERZH1 & "='" & WärmeerzeugerHeizungCd.Kein & "'"
            sql &= ", " & DefTbl.GENH1 & "='" & EnergiequelleCd.Keine & "'"
            sql &= ", " & DefTbl.GHEIZ1 & "=" & 0
            sql &= ", " & DefTbl.GWAERZW1 & "='-'"
            sql &= ", " & DefTbl.GENW1 & "='-'"
            sql &= ", " & DefTbl.GWW1 & "=" & 0

            sql &= ", " & DefTbl.GWAERZH2 & "='" & WärmeerzeugerHeizungCd.Kein & "'"
            sql &= ", " & DefTbl.GENH2 & "='" & EnergiequelleCd.Keine & "'"
            sql &= ", " & DefTbl.GHEIZ2 & "=" & 0
            sql &= ", " & DefTbl.GWAERZW2 & "='-'"
            sql &= ", " & DefTbl.GENW2 & "='-'"
            sql &= ", " & DefTbl.GWW2 & "=" & 0

            sql &= ", " & DefTbl.GHEIZ & "='" & Heizung.Keine & "'"
            ' Both old energy fields get the same value 7200. 7200 is not in alt, so the GENHZ =
            ' GENWW loop leaves these rows alone. The GENHZ <> GENWW statements exclude them as
            ' well.
            sql &= ", " & DefTbl.GENHZ & "='" & EnergieCd_Old.Keine & "'"
            sql &= ", " & DefTbl.GENWW & "='" & EnergieCd_Old.Keine & "'"
            sql &= ", " & DefTbl.GWWV & "=" & 0

            sql &= " WHERE " & DefTbl.GHEIZ & " IN ('" & Heizung.Keine & "','-','--')"
            result = ExecuteSqlCommand(sql, connectString, pt)
            ' An empty ErrorMessage means success. On the first failure the method returns at
            ' once. Nothing here undoes the statements that already ran, so the table can be left
            ' partly migrated.
            If result.ErrorMessage.Length <> 0 Then
                Return result.ErrorMessage
            End If

            ' This handles buildings that used the same old energy for heating and hot water. Slot
            ' 1 becomes the heating generator, and its hot-water flag takes the old GWWV value.
            sql = "UPDATE Gebaeude"
            sql &= " SET " & DefTbl.GHEIZ1 & "=1"
            ' GWWV is not quoted, so it is a column reference and each row copies its own value.
            sql &= ", " & DefTbl.GWW1 & "=" & DefTbl.GWWV
            sql &= " WHERE " & DefTbl.GHEIZ & "<>'" & Heizung.Keine & "'"
            sql &= " AND " & DefTbl.GENHZ & "=" & DefTbl.GENWW
            result = ExecuteSqlCommand(sql, connectString, pt)
            If result.ErrorMessage.Length <> 0 Then
                Return result.ErrorMessage
            End If

            ' alt runs parallel to neu: alt(i) is replaced by neu(i). Kohle and Andere both map to
            ' Andere1, and Wärmepumpe maps to Erdwärmesonde.
            Dim alt As String() = {EnergieCd_Old.Gas,               ' "7203"
                                       EnergieCd_Old.Heizöl,        ' "7201"
                                       EnergieCd_Old.Elektrizität,  ' "7204"
                                       EnergieCd_Old.Wärmepumpe,    ' "7206"
                                       EnergieCd_Old.Holz,          ' "7205"
                                       EnergieCd_Old.Fernwärme,     ' "7208"
                                       EnergieCd_Old.Sonnenkollektor1,   ' "7207"
                                       EnergieCd_Old.Kohle,         ' "7202"
                                       EnergieCd_Old.Andere}        ' "7209"

            ' neu must match alt in length and order. The loop runs to alt.Length - 1 and indexes
            ' neu with the same i. A shorter neu throws IndexOutOfRangeException, and a reordered
            ' one writes the wrong codes.
            Dim neu As String() = {EnergiequelleCd.Gas1,           ' "7520"
                                       EnergiequelleCd.Heizöl,     ' "7530"
                                       EnergiequelleCd.Elektrizität,    ' "7560"
                                       EnergiequelleCd.Erdwärmesonde,   ' "7511"
                                       EnergiequelleCd.HolzAllgemein,   ' "7540"
                                       EnergiequelleCd.Fernwärme1,  ' "7580"
                                       EnergiequelleCd.Sonne1,      ' "7570"
                                       EnergiequelleCd.Andere1,     ' "7599"
                                       EnergiequelleCd.Andere1 '"7599"
                                  }

            ' Zwei Heizungen

            ' Zwei Heizungen, Zentral
            For i = 0 To alt.Length - 1
                ' No GHEIZ filter is needed here, because buildings without heating now hold 7200
                ' in both fields. Example: GENHZ = GENWW = '7201' gives GENH1 = '7530' and GENW1 =
                ' '-'.
                sql = "UPDATE Gebaeude"
                sql &= " SET " & DefTbl.GENH1 & "='" & neu(i) & "'"
                sql &= ", " & DefTbl.GENW1 & "='-'"
                sql &= " WHERE " & DefTbl.GENHZ & "='" & alt(i) & "'"
                sql &= " AND " & DefTbl.GENHZ & "=" & DefTbl.GENWW

                result = ExecuteSqlCommand(sql, connectString, pt)
                If result.ErrorMessage.Length <> 0 Then
                    Return result.ErrorMessage
                End If
            Next

            ' This handles buildings with different old energies for heating and hot water. Slot 1
            ' is flagged for both, and slot 2 is not flagged for hot water. The GWW1 = 1 set here
            ' is what selects rows for the REPLACE further down, so this statement must run first.
            sql = "UPDATE Gebaeude"
            sql &= " SET " & DefTbl.GHEIZ1 & "=1"
            sql &= ", " & DefTbl.GWW1 & "=1"

            sql &= ", " & DefTbl.GWW2 & "=0"
            sql &= " WHERE " & DefTbl.GHEIZ & "<>'" & Heizung.Keine & "'"
            sql &= " AND " & DefTbl.GENHZ & "<>" & DefTbl.GENWW
            result = ExecuteSqlCommand(sql, connectString, pt)
            If result.ErrorMessage.Length <> 0 Then
                Return result.ErrorMessage
            End If


            ' This is a separate copy of the alt/neu mapping for hot water. Editing one pair of
            ' arrays does not change the other.
            Dim altWW As String() = {EnergieCd_Old.Gas,
                                        EnergieCd_Old.Heizöl,
                                        EnergieCd_Old.Elektrizität,
                                        EnergieCd_Old.Wärmepumpe,
                                        EnergieCd_Old.Holz,
                                        EnergieCd_Old.Fernwärme,
                                        EnergieCd_Old.Sonnenkollektor1,
                                        EnergieCd_Old.Kohle,
                                        EnergieCd_Old.Andere}


            ' The same index rule as for neu applies: neuWW must match altWW in length and order.
            Dim neuWW As String() = {EnergiequelleCd.Gas1,
                                        EnergiequelleCd.Heizöl,
                                        EnergiequelleCd.Elektrizität,
                                        EnergiequelleCd.Erdwärmesonde,
                                        EnergiequelleCd.HolzAllgemein,
                                        EnergiequelleCd.Fernwärme1,
                                        EnergiequelleCd.Sonne1,
                                        EnergiequelleCd.Andere1,
                                        EnergiequelleCd.Andere1}

            ' Zwei Heizungen, Warmwasser andere
            For i = 0 To altWW.Length - 1
                sql = "UPDATE Gebaeude"
                ' This copies the slot-2 heating generator code (74xx) into the slot-1 hot-water
                ' generator. The value stays a heating code until the REPLACE below converts it.
                sql &= " SET " & DefTbl.GWAERZW1 & "=" & DefTbl.GWAERZH2
                sql &= ", " & DefTbl.GENW1 & "='" & neuWW(i) & "'"
                ' This matches on the old hot-water energy GENWW, not on GENHZ.
                sql &= " WHERE " & DefTbl.GENWW & "='" & altWW(i) & "'"
                sql &= " AND " & DefTbl.GENHZ & "<>" & DefTbl.GENWW

                result = ExecuteSqlCommand(sql, connectString, pt)
                If result.ErrorMessage.Length <> 0 Then
                    Return result.ErrorMessage
                End If

                sql = "UPDATE Gebaeude"
                sql &= " SET " & DefTbl.GENH1 & "='" & neu(i) & "'"
                sql &= " WHERE " & DefTbl.GENHZ & "='" & alt(i) & "'"
                sql &= " AND " & DefTbl.GENHZ & "<>" & DefTbl.GENWW

                result = ExecuteSqlCommand(sql, connectString, pt)
                If result.ErrorMessage.Length <> 0 Then
                    Return result.ErrorMessage
                End If
            Next

            ' This must run after the copy above and after GWW1 = 1 has been set. REPLACE changes
            ' every '74' substring, turning heating generator codes into hot-water codes. For
            ' example, '7410' becomes '7610' and '7499' becomes '7699', while '-' stays as it is.
            sql = "UPDATE Gebaeude"
            sql &= " SET " & DefTbl.GWAERZW1 & "= REPLACE(" & DefTbl.GWAERZW1 & ",'74','76')"
            sql &= ", " & DefTbl.GWAERZW2 & "= REPLACE(" & DefTbl.GWAERZW2 & ",'74','76')"
            sql &= " WHERE " & DefTbl.GHEIZ & "<>'" & Heizung.Keine & "'"
            sql &= " AND " & DefTbl.GENHZ & "<>" & DefTbl.GENWW
            sql &= " AND " & DefTbl.GWW1 & "=1"
            result = ExecuteSqlCommand(sql, connectString, pt)
            If result.ErrorMessage.Length <> 0 Then
                Return result.ErrorMessage
            End If

            ' An empty string tells the caller that every statement succeeded.
            Return String.Empty
        End Function

    End Class


    '*** Neue Strukturen

    '<Aenderung name="Gebaeude" date="20180128" number="1">
    '  <Field typ="Insert" name="GWAERZW" type="String" table="Gebaeude"/>
    '</Aenderung>


    ''' <summary>
    ''' Tabellendefinition
    ''' </summary>
    ''' <remarks>
    ''' Akz, Prod: Kein Prod-Eintrag
    ''' Struktur: Kein Prod-Eintrag
    ''' </remarks>
    Public Structure DefTbl

        ' Dummy-Feld
        Private Dummy As String

        Public Const ID = "ID"                              ' int
        Public Const OBJEKT_ID = "OBJEKT_ID"                ' VarChar 16
        Public Const GBEZ = "GBEZ"                          ' VarChar 30 (Strasse) / VarChar 60 (Gebaeudename)
        Public Const GEBNR = "GEBNR"                        ' VarChar 8
        Public Const EGID = "EGID"                          '**NEU ** VarChar 9
        Public Const PARZNR = "PARZNR"                      ' VarChar 8
        Public Const GEGRID = "GEGRID"                      ' VarChar 12
        Public Const GPARZ = "GPARZ"                        ' VarChar 4
        Public Const GGBKR = "GGBKR"                        ' VarChar 2
        Public Const GKAT = "GKAT"                          ' VarChar 10
        Public Const GKLASSE = "GKLASSE"                    ' VarChar 10
        Public Const GKODX = "GKODX"                        ' Real
        Public Const GKODY = "GKODY"                        ' Real
        Public Const GKODE = "GKODE"                        ' Real
        Public Const GKODN = "GKODN"                        ' Real
        Public Const GKSCE = "GKSCE"                        ' VarChar 9 - Koordinatensystem (EPSG:2056)
        Public Const GSTAT = "GSTAT"                        ' VarChar 10
        Public Const EPROID = "EPROID"                      ' int
        Public Const GBAUJ = "GBAUJ"                        ' int - Baujahr
        Public Const GBAUM = "GBAUM"                        ' int - Baumonat
        Public Const GRENJ = "GRENJ"                        ' Renovationsjahr
        Public Const GABBJ = "GABBJ"                        ' Abbruchjahr
        Public Const GBAGID = "GBAGID"                      ' VarChar 50 - BAGID
        Public Const GAREA = "GAREA"                        ' Real
        Public Const GASTW = "GASTW"                        ' int
        Public Const GSCHUTZZR = "GSCHUTZZR"                ' int - Anzahl Schutzzräume
        Public Const GAZZI = "GAZZI"                        ' int
        Public Const GEBF = "GEBF"                          ' Real - Energiebezugsfläche (m2)
        ''' <summary>
        ''' GwrMerkmaleVersion4 uses the presence of this column to decide whether the database has
        ''' been updated. Renaming it makes the migration refuse to run.
        ''' </summary>
        Public Const GVOL = "GVOL"                          '** NEU ** Real - Volumen (m3)
        Public Const GVOLNORM = "GVOLNORM"                  '** NEU ** int Code - Volumen-Norm
        Public Const GVOLSCE = "GVOLSCE"                    '** NEU ** VarChar 20 - Quelle
        Public Const GHEIZ = "GHEIZ"                        ' VarChar 10
        Public Const GENHZ = "GENHZ"                        ' VarChar 10
        Public Const GENWW = "GENWW"                        ' VarChar 10
        Public Const GWWV = "GWWV"                          ' VarChar 10 - mit Energiebezug
        ''' <summary>
        ''' The constant name and the column name differ here, and the SQL uses the value "GWAERZ1".
        ''' Changing the value changes the column that the migration writes.
        ''' </summary>
        Public Const GWAERZH1 = "GWAERZ1"                   ' VarChar 4 - gleiche Basis für alle (muss einbezogen werden)
        ''' <summary>
        ''' As above, the column is "GHEN1", not "GENH1".
        ''' </summary>
        Public Const GENH1 = "GHEN1"                        ' VarChar 4 - gleiche Basis für alle (muss einbezogen werden)
        Public Const GWAERSCEH1 = "GWAERSCEH1"              ' VarChar 20 - Informationsquelle
        Public Const GWAERDATH1 = "GWAERDATH1"              ' DateTime - Informationsdatum
        Public Const GWAERZW1 = "GWAERZW1"                  ' VarChar 4 - gleiche Basis für alle (muss einbezogen werden)
        Public Const GENW1 = "GENW1"                        ' VarChar 4 - gleiche Basis für alle (muss einbezogen werden)
        Public Const GWAERSCEW1 = "GWAERSCEW1"              ' VarChar 20 - Informationsquelle
        Public Const GWAERDATW1 = "GWAERDATW1"             ' DateTime - Informationsdatum
        Public Const GHEIZ1 = "GHEIZ1"                      ' int 0 oder 1
        Public Const GWW1 = "GWW1"                          ' int 0 oder 1
        ''' <summary>
        ''' The column is "GWAERZ2". The migration copies this column into GWAERZW1 for buildings
        ''' with different heating and hot-water energies.
        ''' </summary>
        Public Const GWAERZH2 = "GWAERZ2"                   ' VarChar 4 - gleiche Basis für alle (muss einbezogen werden)
        ''' <summary>
        ''' The column is "GHEN2", not "GENH2".
        ''' </summary>
        Public Const GENH2 = "GHEN2"                        ' VarChar 4 - gleiche Basis für alle (muss einbezogen werden)
        Public Const GWAERSCEH2 = "GWAERSCEH2"              ' VarChar 20 - Informationsquelle
        Public Const GWAERDATH2 = "GWAERDATH2"              ' DateTime - Informationsdatum
        Public Const GWAERZW2 = "GWAERZW2"                  ' VarChar 4 - gleiche Basis für alle (muss einbezogen werden)
        Public Const GENW2 = "GENW2"                        ' VarChar 4 - gleiche Basis für alle (muss einbezogen werden)
        Public Const GHEIZ2 = "GHEIZ2"                      ' int 0 oder 1
        Public Const GWW2 = "GWW2"                          ' int 0 oder 1
        Public Const GWAERSCEW2 = "GWAERSCEW2"              ' VarChar 20 - Informationsquelle
        Public Const GWAERDATW2 = "GWAERDATW2"              ' DateTime - Informationsdatum
        Public Const GDENR = "GDENR"                        ' int
        Public Const GANZWHG = "GANZWHG"                    ' int - Anzahl Wohnungen
        Public Const GANZDOM = "GANZDOM"                    ' int - Anzahl dominante Ausnutzung
        Public Const GPLAUS = "GPLAUS"                      ' VarChar 100
        Public Const GEXPORT = "GEXPORT"                    ' int
        Public Const AREAID = "AREAID"                      ' int

        '// Transaktionsfelder - aus Tabelle Object
        Public Const BENUTZER = "BENUTZER"                  ' VarChar 8
        Public Const MDATUM = "MDATUM"                      ' DateTime
        Public Const LC = "LC"                              ' Bigint

    End Structure


    ''' <summary>
    ''' Energieträger (alte Codes)
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Structure EnergieCd_Old

        ''' <summary>
        ''' A Visual Basic structure must have at least one instance member, and the constants alone
        ''' would not compile. The same holds for the Dummy fields in the other code structures.
        ''' </summary>
        Public Dummy As String

        ''' <summary>
        ''' The migration writes Keine to GENHZ and GENWW for buildings without heating. Because
        ''' Keine is not in the alt arrays, those rows never get a new energy source from the loops.
        ''' </summary>
        Public Const Keine = "7200"
        Public Const Heizöl = "7201"
        Public Const Kohle = "7202"
        Public Const Gas = "7203"
        Public Const Elektrizität = "7204"
        Public Const Holz = "7205"
        Public Const Wärmepumpe = "7206"
        Public Const Sonnenkollektor1 = "7207"
        Public Const Fernwärme = "7208"
        Public Const Andere = "7209"

    End Structure


    ''' <summary>
    ''' Haupteingang
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Structure Haupteingang

        Public GebäudeID As String
        Public GebäudeEingangID As String
        Public StrassenID As String
        Public StrassenName As String
        Public HausNr As String
        Public Adresse As String

    End Structure


    '*** Einige Spezifische Codliste mit Code = Beschreibungstext

    ' Nur weil die Werte nebenbeinander gehören und benachbar gespeichert sind!

    ''' <summary>
    ''' Heizung: Name des Heizungssystems
    ''' </summary>
    ''' <remarks>
    ''' Code <-> Beschreibungstext
    ''' </remarks>
    Public Structure Heizung
        Public Dummy As String
        ''' <summary>
        ''' The migration normalises '-' and '--' in GHEIZ to this value. Every later migration step
        ''' excludes rows holding it.
        ''' </summary>
        Public Const Keine = "7100"
        Public Const Einzelofen = "7101"
        Public Const Etage = "7102"
        Public Const Zentral = "7103"
        Public Const ZentralMehrereGebäude = "7104"
        Public Const Fernwärme = "7105"
        Public Const Andere = "7109"
    End Structure


    ''' <summary>
    ''' Energiequelle Wärmeerzeuger: Name der Energieträger - neu an Norm SIA381/4 :2009 angeglichen (Standard Minergie)
    ''' </summary>
    ''' <remarks>
    ''' Akz, Prod: Kein Prod-Eintrag
    ''' Struktur: Kein Prod-Eintrag
    ''' </remarks>
    Public Structure EnergiequelleCd

        Public Dummy As String

        ''' <summary>
        ''' The migration writes Keine to GENH1 and GENH2 for buildings without heating. Old energy
        ''' codes are mapped onto the other values of this list.
        ''' </summary>
        Public Const Keine = "7500"              '** Alle Typen von Wärmeerzeugern
        '** Zusammengeführt: Luft-oder-Wasser alle Typen
        Public Const Luft = "7501"
        '** Zusammengeführt: Boden oder Grundwasser
        Public Const Erdwärme = "7510"                     ' Nur Wärmepumpen
        Public Const Erdwärmesonde = "7511"                ' Nur Wärmepumpen
        Public Const Erdregister = "7512"                  ' Nur Wärmepumpen
        Public Const Wasser = "7513"         '** Zusammengeführt: Fluss-oder-See, Abwasser, Thermalquelle
        '** Zusammengeführt: alle Typen von Wärmeerzeugern, Cogeneration, Boiler
        Public Const Gas1 = "7520"   ' Gass, Biogas, Flüssiggas (für alle Typen)
        '** Zusammengeführt: alle Typen von Wärmeerzeugern, Cogeneration, Boiler
        Public Const Heizöl = "7530"
        '** Zusammengeführt: alle Typen von Wärmeerzeugern, Cogeneration, Boiler
        Public Const HolzAllgemein = "7540"
        Public Const HolzStück = "7541"
        Public Const HolzPellet = "7542"
        Public Const HolzSchnitzel = "7543"
        '** Zusammengeführt: Kälte, Procédés, Produktion (Nur für Wärmeerzeuger)
        Public Const Abwärme = "7550"
        '** Zusammengeführt: alle Typen von Wärmeerzeugern, Cogeneration, Boilers
        Public Const Elektrizität = "7560"   ' Strom
        ' Nur Kollektor für Wämreerzeuger
        Public Const Sonne1 = "7570"
        '** Zusammengeführt: alle Typen von Wärmeerzeugern, Boilers
        Public Const Fernwärme1 = "7580"      ' Nah- oder Fernwärme
        Public Const FernwärmeHoch = "7581"
        Public Const FernwärmeNieder = "7582"

        '** Hilfscodes
        Public Const Unbestimmt1 = "7598"   ' Quelle ist unbestimmt (für alle Typen von WÄmreerzeugern und Warmwasser-Boilern)
        Public Const Andere1 = "7599"      ' Quelle ist eine andere (für alle Typen von WÄmreerzeugern und Warmwasser-Boilern, Cogeneration)

    End Structure


    ''' <summary>
    ''' Informationsquellen
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Structure InformationsQuelleCd

        Public Dummy As String

        Public Const AmtlicheVermessung = "851"

        Public Const AmtlicheSchatzung = "852"

        Public Const Gebäudeversicherung = "853"

        Public Const Feuerungskontrolle = "855"

        Public Const Eigentümer = "857"

        Public Const Energieausweis = "858"

        Public Const Andere = "859"   '** Hier werden alle anderen zusammengezogen (auch Mieter und Bewohner)

        Public Const Volkszählung = "860"

        Public Const Kanton = "864"

        Public Const Baubewilligung = "869"

        Public Const TLM = "870"

        ''' <summary>
        ''' This has the same value as TLM, so a stored 870 matches both constants.
        ''' </summary>
        Public Const Versorgungswerk = "870"

        Public Const Minergie = "871"

        Public Const NichtBestimmbar = "878"

    End Structure


    ''' <summary>
    ''' Heizung: Installationsart
    ''' </summary>
    ''' <remarks>
    '''  Kein Prod-Eintrag
    ''' </remarks>
    Public Structure InstallationsartCd1
        Public Dummy As String
        Public Const Keine_ALT = "7700"
        Public Const Zentral = "7701"
        Public Const Wohnraum_ALT = "7702"
    End Structure


    ''' <summary>
    ''' Volumenerhebungds-Norm
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Structure VolumenNormCd
        Public Dummy As String
        Public Const SIA116 = "961"
        Public Const SIA416 = "962"
        Public Const Unbekannt = "969"
    End Structure

    '<Aenderung name="Gebaeude" date="20190129" number="2">
    ' Kategorie 1010 (Provisorische Wohnunterkünfte) aus Katalog entfernen.
    ' Unterkategoriencodes im GBAUP können usprünglich vorkommen, dürfen jetzt aber nicht mehr verwendet werden.
    ' Mangels Bezeichnung im Geoadmin heisst die Kategorie neu "Notwohngelegenheit"
    ' z.B: 1011, 1012, 1013, 1020, 1030, 1040, 1050, 1060, 1080
    '</Aenderung>

    ''' <summary>
    ''' Kategorien
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Structure Kategorie

        Public Dummy As String

        Public Const ProvUnterkunft = "1010"     ' Für Gebäudeinventor noch relevant

        Public Const AusschliesslicheWohnnutzung = "1020"

        Public Const Einfamilienhaus = "1021"

        Public Const Mehrfamilienhaus = "1025"

        Public Const WohngebäudeMitNebennutzung = "1030"

        Public Const GebäudeMitTeilwWohnnutzung = "1040"

        Public Const GebäudeOhneWohnnutzung = "1060"

        Public Const Sonderbau = "1080"

    End Structure


    ''' <summary>
    ''' Klassen der besonderen Wohngebäude (Kat 103) und der Gebäude ohne Wohnanteil (Kat 106)
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Structure Klasse

        Public Dummy As String

        '** Gebäude mit Wohnungen speziellen Typs
        Public Const GebEineWhg = "1110"

        Public Const GebZweiWhg = "1121"

        Public Const GebMehrWhg = "1122"

        Public Const GebFürGemeinschaften = "1130"

        '** Gebäude ohne Wohnungen
        Public Const Hotelgebäude = "1211"
        Public Const Beherbergung = "1212"
        Public Const Bürogebäude = "1220"
        Public Const Handelsgebäude1 = "1230" ' Gemischte Nutzung (Detailisten, Märkte, Kaufhäuser, Baumärkte etc.
        Public Const Restaurant = "1231"
        Public Const VerkehrUndNachrichten = "1241"             ' Bahnhof, Busbahnhof, Post, Verteier- und Klärwerk
        Public Const Garage = "1242"
        Public Const Industrie = "1251"
        Public Const Lager = "1252"
        Public Const Kultur = "1261"
        Public Const Museum = "1262"
        Public Const Ausbildung = "1263"
        Public Const Gesundheit = "1264"
        Public Const Sport = "1265"
        Public Const Landwirtschaft = "1271"
        Public Const Kirche = "1272"
        Public Const Denkmal = "1273"
        Public Const Sonstiges1 = "1274"      ' Friedhof, Gefängniss
        Public Const Strafvollzug = "1275"
        Public Const Tierhaltung = "1276"
        Public Const Pflanzenbau = "1277"
        Public Const LandwirtschaftSonstiges = "1278"

    End Structure


    ''' <summary>
    ''' Objekt- und Baustatus
    ''' </summary>
    ''' <remarks>
    ''' NICHT für Objekt selbst.
    ''' Neu auch als "Bauphase" definiert
    ''' </remarks>
    Public Structure Status

        Public Dummy As String

        Public Const Projektiert = "1001"

        Public Const Bewilligt = "1002"

        Public Const InBau = "1003"

        Public Const Bestehend = "1004"

        Public Const NichtNutzbar = "1005"

        Public Const Abgebrochen = "1007"

        Public Const NichtRealisiert = "1008"

        Public Const Annulliert = "1009"

    End Structure


    ''' <summary>
    ''' Wärmeerzeuger der Beheizung (grundsätzlich mit Code 1000)
    ''' </summary>
    ''' <remarks>
    ''' Akz, Prod: Kein Prod-Eintrag
    ''' Struktur: Kein Prod-Eintrag
    ''' </remarks>
    Public Structure WärmeerzeugerHeizungCd

        Public Dummy As String

        ''' <summary>
        ''' Heating generator codes are 74xx. The migration derives hot-water codes by replacing
        ''' '74' with '76', so entries here line up with WärmeerzeugerWarmwasserCd by their last two
        ''' digits, e.g. Wärmepumpe 7410 and 7610.
        ''' </summary>
        Public Const Kein = "7400"

        ' Generisch + GWAERSCEH

        Public Const Wärmepumpe = "7410"
        Public Const WärmepumpeMehrereGebäude = "7411"

        Public Const Solaranlage = "7420"
        Public Const SolaranlageMehrereGebäude = "7421"

        Public Const HeizkesselGenerisch = "7430"       ' In Eigenentwicklung - deshalb hier eingefügt - unterscheiden.
        Public Const HeizkesselGenerischMehrereGebäude = "7431"
        Public Const HeizkesselKeineKondensation = "7432"
        Public Const HeizkesselKeineKondensationMehrereGebäude = "7433"
        ''' <summary>
        ''' This has the same value as HeizkesselGenerischMehrereGebäude, so a comparison with
        ''' either constant matches the same rows.
        ''' </summary>
        Public Const HeizkesselKondensation_ALT = "7431"
        Public Const HeizkesselKondensation = "7434"
        Public Const HeizkesselKondensationMehrereGebäude = "7435"
        Public Const Ofen = "7436"

        Public Const Wärmekraftkoppelung = "7440"       ' In Eigenentwicklung - deshalb hier eingefügt - unterscheiden.
        Public Const WärmekraftkoppelungMehrereGebäude = "7441"

        Public Const Elektrospeicher = "7450"
        Public Const ElektrospeicherMehrereGebäude = "7451"
        ''' <summary>
        ''' This has the same value as ElektrospeicherMehrereGebäude, so a comparison with either
        ''' constant matches the same rows.
        ''' </summary>
        Public Const ElektroDirect_ALT = "7451"       'In Eigenentwicklung - deshalb hier eingefügt - unterscheiden
        Public Const ElektroDirect = "7452"

        Public Const Wärmetauscher = "7460"       ' In Eigenentwicklung - deshalb hier eingefügt - unterscheiden.
        Public Const WärmetauscherMehrereGebäude = "7461"

        Public Const Andere = "7499"

    End Structure


    ''' <summary>
    ''' Wärmeerzeuger des Warmwasserbedarfs (grundsätzlich mit Code 1000)
    ''' </summary>
    ''' <remarks>
    ''' Akz, Prod: Kein Prod-Eintrag
    ''' Struktur: Kein Prod-Eintrag
    ''' </remarks>
    Public Structure WärmeerzeugerWarmwasserCd

        Public Dummy As String

        ''' <summary>
        ''' These codes pair with WärmeerzeugerHeizungCd by their last two digits; see the REPLACE
        ''' in GwrMerkmaleVersion4.
        ''' </summary>
        Public Const Kein = "7600"

        ' Generisch + GWAERSCEW

        Public Const Wärmepumpe = "7610"

        Public Const Solaranlage = "7620"

        Public Const HeizkesselGenerisch = "7630"       ' In Eigenentwicklung - deshalb hier eingefügt - unterscheiden.

        Public Const HeizkesselKeineKondensation = "7632"

        Public Const HeizkesselKondensation = "7634"

        Public Const Wärmekraftkoppelung = "7640"       ' In Eigenentwicklung - deshalb hier eingefügt - unterscheiden.

        Public Const Elektroboiler = "7650"

        Public Const Kleinboiler = "7651"

        Public Const Wärmetauscher = "7660"

        Public Const Andere = "7699"       ' Hier werden HeizkesselGenerisch + Wärmekraftkoppelung zusammengezogen, da keine Datenquelle vorhanden wäre. (Code 1000)

    End Structure

End Class
End Namespace
