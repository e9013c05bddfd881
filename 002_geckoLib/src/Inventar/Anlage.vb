Imports gecko.[lib].Data
Imports gecko.[lib].Runtime.gFormat
Imports gecko.[lib].Runtime.Extrakt
Imports System.Text.RegularExpressions

Namespace Inventar
Public Class Anlage

#Region "Structures"

    ''' <summary>
    ''' Integer codes stored in the Inventar TYP column. Types 1 and 7 form the balance-carrying
    ''' pair: Item.Saldoføhrung, the SALDO flag written by Save and the Zugang booking in Save all
    ''' test exactly these two codes. No code 4 is defined.
    ''' </summary>
    Public Structure TYP
        ''' <summary>
        ''' A VB Structure must declare at least one instance member, because constants are shared.
        ''' This field satisfies that rule so the structure can hold the constants.
        ''' </summary>
        Dim dummy As String
        Public Const MitSaldoführung As Integer = 1
        Public Const OhneSaldoführung As Integer = 2
        Public Const InBau As Integer = 3
        Public Const Leasing As Integer = 5
        Public Const Entwicklungsprojekt As Integer = 6
        Public Const Investitionseinnahme As Integer = 7
        Public Const Budgetiert As Integer = 8
    End Structure

    ''' <summary>
    ''' Column names of the Inventar table, used by Item.Save to build its key and field arrays.
    ''' Save also writes several columns by literal name, such as VERS, VERSNR, BPER, GRDM2,
    ''' GRDPREIS, LIEFERANT, ME, PREIS, BEITRAG, INSTALLATION, NOTIZ and ABGJAHR, which have no
    ''' constant here.
    ''' </summary>
    Public Structure DefTbl
        Private Dummy As String
        Public Const AREAID As String = "AREAID"
        Public Const ID As String = "ID"
        Public Const ZNR As String = "ZNR"
        Public Const TYP As String = "TYP"
        Public Const SALDO As String = "SALDO"

        Public Const BEZ As String = "BEZ"
        Public Const GRUPPE As String = "GRUPPE"
        Public Const HAUPTGRUPPE As String = "HAUPTGRUPPE"
        Public Const STANDORT As String = "STANDORT"
        Public Const EINGANG As String = "EINGANG"
        Public Const AWERT As String = "AWERT"
        Public Const VWERT As String = "VWERT"
        Public Const WWERT As String = "WWERT"
        Public Const BWERT As String = "BWERT"

        Public Const KONTO As String = "KONTO"
        Public Const KLASSE As String = "KLASSE"
        ''' <summary>
        ''' Item.CollectData reads the KATEGORIE column, but Save does not write it back, so this
        ''' value only flows from the table into the item.
        ''' </summary>
        Public Const KATEGORIE_TOREMOVE As String = "KATEGORIE"
        Public Const KOST As String = "KOST"
        Public Const APER As String = "APER"
        Public Const ABGANG As String = "ABGANG"
        Public Const GRDWERT As String = "GRDWERT"
        Public Const MENGE As String = "MENGE"

        Public Const PARZNR As String = "PARZNR"
        Public Const GEBID As String = "GEBID"
        Public Const GEBNR As String = "GEBNR"

        Public Const InventarID As String = "InventarID"
        Public Const BENUTZER As String = "BENUTZER"
        Public Const MDATUM As String = "MDATUM"
    End Structure

    ''' <summary>
    ''' Key column names for rows tied to an asset position. Besides their own AREAID/ID identity,
    ''' these rows carry the ANLAGE and ZNR pair of the position they belong to.
    ''' </summary>
    Public Structure DefTblItem
        Private Dummy As String
        Public Const AREAID As String = "AREAID"
        Public Const ID As String = "ID"
        Public Const ANLAGE As String = "ANLAGE"
        Public Const ZNR As String = "ZNR"
    End Structure

    ''' <summary>
    ''' Save compares the year of BilanzierungPer against this value. From this year on it asks
    ''' Kontierung.Kategorie1 for the Zugang accounts, otherwise Klasse1. Example: 01.07.2019 uses
    ''' Kategorie1, 31.12.2018 uses Klasse1.
    ''' </summary>
    Public Const iFirstYearHRM2 As Integer = 2019
    ''' <summary>
    ''' Used by Delete (RecDel) and by Item.Save. Most queries in this class spell "Inventar"
    ''' literally instead, so a table rename must touch both.
    ''' </summary>
    Private Const cTableName As String = "Inventar"
    ''' <summary>
    ''' Position number of an asset's base row. Delete, Rename, Copy and PositionenUmbuchen treat an
    ''' empty ZNR or "000" as the whole asset. GetPositionen leaves this row out of the position
    ''' list.
    ''' </summary>
    Public Const defZNR As String = "000"
    ''' <summary>
    ''' Each inRange constant is a complete SQL IN list, parentheses and quotes included, appended
    ''' directly after "TYP IN". The first two hold asset type codes from TYP; the others hold
    ''' booking type codes of InventarBuch.
    ''' </summary>
    Public Const inRangeAnlagenMitBudgetBuchung As String = "('1','3','7')"
    Public Const inRangeAnlagenMitSaldoführung As String = "('1','7')"
    ''' <summary>
    ''' Booking types summed for the cost-accounting (KORE) values. Buchwert and
    ''' NettoinvestitionenKORE decide per type whether a total adds or subtracts.
    ''' </summary>
    Public Const inRangeKoreWerte As String = "('AZ','AR','WA','WB','PA','RA','AK','KS','KA')"
    ''' <summary>
    ''' Booking types summed for the financial-accounting (FIBU) book value. It shares its first six
    ''' codes with the KORE list and differs only in the depreciation and X codes.
    ''' </summary>
    Public Const inRangeFibuWerte As String = "('AZ','AR','WA','WB','PA','RA','AF','AS','XA','XB')"
    ''' <summary>
    ''' Depreciation types for the financial book, used by Abschreibungen.
    ''' ZusatzabschreibungenFiBuSQL sums AS alone.
    ''' </summary>
    Public Const inRangeFibuAbschreibung As String = "('AF','AS')"
    ''' <summary>
    ''' Depreciation types for the KORE book, used by Abschreibungen. LetzteKalkAbschreibung sums AK
    ''' alone.
    ''' </summary>
    Public Const inRangeKoreAbschreibung As String = "('AK','KS','KA')"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Maps a type code given as text to a display label. Every non-matching input yields
    ''' String.Empty rather than an error.
    ''' </summary>
    Public Shared ReadOnly Property AnlageTypName(ByVal strTypID As String) As String
        Get
            '    Anlagentyp:
            '  1 = Anlage mit Saldoführung
            '  2 = Anlage ohne Saldoführung
            '  3 = Anlage in Bau
            '  5 = geleaste Anlage
            '  7 = Investitionseinnahme
            '  8 = budgetierte Anlage

            Dim iAnlIndex As Integer = 0
            ' Non-integer input leaves the index at 0. Code 0, code 6 (Entwicklungsprojekt) and
            ' any other unlisted number all fall through to the empty string. Example: "5" gives
            ' "Geleaste Anlagen".
            If Runtime.Check.IsInteger(strTypID) Then
                iAnlIndex = CInt(strTypID)
            End If

            If iAnlIndex = 1 Then
                Return "Anlagen mit Bestandesführung"
            ElseIf iAnlIndex = 2 Then
                Return "Anlagen ohne Bestandesführung"
            ElseIf iAnlIndex = 8 Then
                Return "Budgetierte Anlagen"
            ElseIf iAnlIndex = 3 Then
                Return "Anlagen in Bau"
            ElseIf iAnlIndex = 5 Then
                Return "Geleaste Anlagen"
            ElseIf iAnlIndex = 7 Then
                Return "Investitionseinnahme"
            End If
            Return String.Empty
        End Get
    End Property

#End Region

#Region "Functions"

    Public Shared Function GetPositionen(ByVal pAnlageID As String,
                                         ByVal pAreaID As String,
                                         ByVal pSortColumn As String,
                                         ByVal connectString As String) As DataTable
        ' The sort text is spliced into ORDER BY. It is accepted only as word-character or dotted
        ' column names, each optionally followed by asc or desc and separated by commas. Anything
        ' else, including an empty string, falls back to "ZNR". Example: "BEZ desc, ZNR" passes,
        ' while "BEZ;" becomes "ZNR".
        If pSortColumn.Length = 0 OrElse Not Regex.IsMatch(pSortColumn, "^[\w.]+( (asc|desc))?(, ?[\w.]+( (asc|desc))?)*$", RegexOptions.IgnoreCase) Then
            pSortColumn = "ZNR"
        ElseIf pSortColumn = "VWERT" Then
            pSortColumn &= " Desc"
        End If

        Dim dt As DataTable
        Dim strSql As String = "SELECT ZNR, BEZ, GEBNR"
        strSql &= " From Inventar"
        strSql &= " WHERE ID='" & pAnlageID.Replace("'", "''") & "'"
        ' Leaving out ZNR '000' means only the sub-positions of the asset are listed. Rows with LC
        ' 'J' are dropped, as in the other Inventar reads of this class.
        strSql &= " And ZNR<>'000'"
        strSql &= " And AREAID='" & pAreaID & "'"
        strSql &= " And LC<>'J'"
        strSql &= " Order By " & pSortColumn
        dt = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)
        Return dt
    End Function

    ''' <summary>
    ''' Returns an item only when exactly one Inventar row carries this GEBID. Zero matches and
    ''' several matches both return Nothing, so the caller cannot tell them apart.
    ''' </summary>
    Public Shared Function FindItemByGebäudeID(ByVal pGebäudeID As String,
                                              ByVal connectString As String) As Anlage.Item
        Dim strFilter As String = "GEBID='" & pGebäudeID.Replace("'", "''") & "'"
        Dim objItems As New Anlage.Items
        objItems.Read(strFilter, "", connectString)
        If objItems.List.Count = 1 Then
            Return objItems.List(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' True when at least one row with LC other than 'J' matches. A non-empty ZNR is padded first,
    ''' so "7" becomes "007". An empty ZNR drops the position filter and checks whether the asset ID
    ''' exists at all. A Nothing load result counts as not existing.
    ''' </summary>
    Public Shared ReadOnly Property IsExisting(ByVal strAnlageID As String,
                                               ByVal strAnlageZNR As String,
                                               ByVal strAreaID As String,
                                               ByVal connectString As String) As Boolean
        Get
            If strAnlageZNR.Length <> 0 Then
                strAnlageZNR = strAnlageZNR.PadLeft(3, CChar("0"))
            End If

            Dim strSql As String = "Select LC From Inventar"
            strSql &= " Where ID='" & strAnlageID & "'"
            If strAnlageZNR.Length <> 0 Then
                strSql &= " And ZNR='" & strAnlageZNR & "'"
            End If
            strSql &= " And AREAID='" & strAreaID & "'"
            strSql &= " And LC<>'J'"

            Dim al As ArrayList
            al = Db.LoadDataArray(strSql, connectString)
            If al IsNot Nothing Then
                If al.Count <> 0 Then
                    Return True
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Next free position number: 0 when the asset has no rows, otherwise the last ZNR of the
    ''' ascending list plus one. It returns -1 when the load gives Nothing or the last value is
    ''' empty. Example: rows 000, 001 and 005 give 6. ZNR is stored padded to three digits, so text
    ''' order equals numeric order. The result is an Integer that the caller must pad itself.
    ''' </summary>
    Public Shared Function NextZNR(ByVal strAnlageID As String,
                                   ByVal strAreaID As String,
                                   ByVal connectString As String) As Integer
        NextZNR = -1

        Dim strSql As String = "Select ZNR From Inventar"
        strSql &= " Where ID='" & strAnlageID & "'"
        strSql &= " And AREAID='" & strAreaID & "'"
        strSql &= " And LC<>'J'"
        strSql &= " Order By ZNR Asc"

        Dim al As ArrayList
        al = Db.LoadDataArray(strSql, connectString)
        If al IsNot Nothing Then
            If al.Count = 0 Then
                Return 0
            End If
            Dim strValue As String = String.Empty
            ' Each pass overwrites strValue, so only the final, highest ZNR is kept.
            For i As Integer = 0 To al.Count - 1
                strValue = CStr(Runtime.Check.IsVar(al(i)))
            Next
            If strValue.Length <> 0 Then
                ' CInt throws on a non-numeric ZNR, so the asset's positions are expected to hold
                ' digits only.
                NextZNR = CInt(strValue) + 1
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes ABGANG on every position of the asset, since there is no ZNR filter. The result is
    ''' the error text of the update; as throughout this class, an empty string means success.
    ''' </summary>
    Public Shared Function SetStatus(ByVal strAnlageID As String,
                                     ByVal strPerDatum As String,
                                     ByVal boolReaktivierePositionen As Boolean,
                                     ByVal strAreaID As String,
                                     ByVal connectString As String) As String

        ' A missing or invalid date falls back to today, so deactivation always writes a date. The
        ' date is ignored when reactivating.
        If Runtime.Check.IsDate(strPerDatum) = False Then
            strPerDatum = Date.Today.ToString
        End If
        strPerDatum = FormatDate(strPerDatum, "")

        Dim strSql As String = "Update Inventar"
        ' Reactivation writes '-' rather than an empty value. This is the same placeholder used
        ' for cleared origin and building references.
        If boolReaktivierePositionen Then
            'Reactivate
            strSql &= " Set ABGANG='-'"
        Else
            'Desactivate
            strSql &= " Set ABGANG='" & strPerDatum & "'"
        End If

        strSql &= " Where ID='" & strAnlageID & "'"
        strSql &= " And AREAID='" & strAreaID & "'"

        Dim strError As String = Db.DbsExecuteNoneQuery(strSql, connectString)
        Return strError
    End Function

    ''' <summary>
    ''' Sets REFANLAGE on all positions of the receiving asset. An empty sender clears both
    ''' REFANLAGE and REFZNR to '-'. A given sender sets only REFANLAGE and leaves REFZNR untouched.
    ''' Copy uses the empty form to drop an origin carried over from the source.
    ''' </summary>
    Public Shared Function SetAnlagenHerkunft(ByVal strAnlageEmpfängerID As String,
                                              ByVal strAnlageSenderID As String,
                                              ByVal strAreaID As String,
                                              ByVal connectString As String) As String

        Dim strSql As String = "Update Inventar"
        If strAnlageSenderID.Length = 0 Then
            strSql &= " Set REFANLAGE='-', REFZNR='-'"
        Else
            strSql &= " Set REFANLAGE='" & strAnlageSenderID & "'"
        End If
        strSql &= " Where ID='" & strAnlageEmpfängerID & "'"
        strSql &= " And AREAID='" & strAreaID & "'"
        Dim strError As String = Db.DbsExecuteNoneQuery(strSql, connectString)
        Return strError
    End Function

    Public Shared ReadOnly Property IsDesaktiviert(ByVal strAnlageID As String,
                                                   ByVal strAnlageZNR As String,
                                                   ByVal strAreaID As String,
                                                   ByVal connectString As String) As Boolean
        Get
            ' The ZNR is padded unconditionally, so an empty ZNR becomes "000" and checks the base
            ' row.
            strAnlageZNR = strAnlageZNR.PadLeft(3, CChar("0"))

            Dim al As ArrayList
            Dim strSql As String = "Select ABGANG From Inventar"
            strSql &= " Where ID='" & strAnlageID & "'"
            strSql &= " And ZNR='" & strAnlageZNR & "'"
            strSql &= " And AREAID='" & strAreaID & "'"
            strSql &= " And LC<>'J'"
            al = Db.LoadDataArray(strSql, connectString)
            ' AndAlso short-circuits, so al(0) is read only when exactly one row came back. A
            ' duplicate key or a missing row both return False.
            If al IsNot Nothing AndAlso al.Count = 1 AndAlso Runtime.Check.IsVar(al(0)).Length <> 0 Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Only type 1 (MitSaldoführung) counts here. Unlike Item.Saldoführung, a type 7 position
    ''' returns False. Only the first returned value is compared, against the text "1".
    ''' </summary>
    Public Shared ReadOnly Property HasBestandesführung(ByVal strAnlageID As String,
                                                        ByVal strAnlageZNR As String,
                                                        ByVal strAreaID As String,
                                                        ByVal connectString As String) As Boolean
        Get
            strAnlageZNR = strAnlageZNR.PadLeft(3, CChar("0"))

            Dim al As ArrayList
            Dim strSql As String = "Select TYP From Inventar"
            strSql &= " Where ID='" & strAnlageID & "'"
            strSql &= " And ZNR='" & strAnlageZNR & "'"
            strSql &= " And AREAID='" & strAreaID & "'"
            strSql &= " And LC<>'J'"
            al = Db.LoadDataArray(strSql, connectString)
            If al IsNot Nothing AndAlso al.Count <> 0 Then
                Dim strTyp As String = Runtime.Check.IsVar(al(0))
                If strTyp = TYP.MitSaldoführung.ToString Then
                    Return True
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Same padded-ZNR lookup as HasBestandesführung, but compares the first TYP value against "7",
    ''' the code for Investitionseinnahme.
    ''' </summary>
    Public Shared ReadOnly Property IstInvestitionseinahme(ByVal strAnlageID As String,
                                                           ByVal strAnlageZNR As String,
                                                           ByVal strAreaID As String,
                                                           ByVal connectString As String) As Boolean
        Get
            strAnlageZNR = strAnlageZNR.PadLeft(3, CChar("0"))

            Dim al As ArrayList
            Dim strSql As String = "SELECT TYP FROM Inventar"
            strSql &= " WHERE ID='" & strAnlageID & "'"
            strSql &= " AND ZNR='" & strAnlageZNR & "'"
            strSql &= " AND AREAID='" & strAreaID & "'"
            strSql &= " And LC<>'J'"
            al = Db.LoadDataArray(strSql, connectString)
            If al IsNot Nothing AndAlso al.Count <> 0 Then
                Dim strTyp As String = Runtime.Check.IsVar(al(0))
                If strTyp = TYP.Investitionseinnahme.ToString Then
                    Return True
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Totals AK bookings per JAHR and orders the years descending, so the latest year with any AK
    ''' booking is the first row. Its TOTAL is returned and earlier years are ignored. Example: AK
    ''' 1200 in 2022 and 1500 in 2023 give 1500. No booking gives 0. The ZNR is used as given,
    ''' without padding.
    ''' </summary>
    Public Shared ReadOnly Property LetzteKalkAbschreibung(ByVal strAnlageID As String,
                                                           ByVal strAnlageZNR As String,
                                                           ByVal strAreaID As String,
                                                           ByVal connectString As String) As Double
        Get
            Dim dblWert As Double = 0.0
            Dim dr As DataRow
            Dim strSql As String = "SELECT JAHR, Sum(BETRAG) As TOTAL From InventarBuch"
            strSql &= " WHERE ANLAGE='" & strAnlageID & "'"
            strSql &= " And ZNR='" & strAnlageZNR & "'"
            strSql &= " And AREAID='" & strAreaID & "'"
            strSql &= " And TYP='AK'"
            strSql &= " And LC<>'J'"
            strSql &= " Group By JAHR"
            strSql &= " Order By JAHR Desc"
            dr = Db.GetDataRow(strSql, connectString, Db.ConnectionType.Missing)
            If dr IsNot Nothing AndAlso Runtime.Check.IsDouble(dr("TOTAL")) Then
                dblWert = CDbl(dr("TOTAL"))
            End If
            Return dblWert
        End Get
    End Property

    ''' <summary>
    ''' Remaining life counted from the first depreciation year: first year plus useful life minus
    ''' the current year. Example: 2020 + 10 − 2025 = 5. The result is not clamped and turns
    ''' negative once the life has passed.
    ''' </summary>
    Public Shared ReadOnly Property Restlaufzeit(ByVal nutzungsdauer As Integer,
                                                 ByVal firstYearAbschreibung As Integer,
                                                 ByVal currentYear As Integer) As Integer
        Get
            Dim iRestlaufzeit As Integer = firstYearAbschreibung + nutzungsdauer - currentYear
            Return iRestlaufzeit
        End Get
    End Property

    ''' <summary>
    ''' Text-based variant that counts from the year of the acquisition date and never returns less
    ''' than 0. Example: laufZeit "8", acquisition in 2018 and currentYear "2023" give 8 − 5 = 3.
    ''' With "2030" the raw −4 becomes 0. A non-integer or zero life, or an invalid date, also gives
    ''' 0. currentYear must be numeric, because CInt is applied to it without a check.
    ''' </summary>
    Public Shared ReadOnly Property Restlaufzeit(ByVal laufZeit As String,
                                                 ByVal datumAnschaffung As String,
                                                 ByVal currentYear As String) As Integer
        Get
            Dim iRestlaufzeit As Integer = 0
            If Runtime.Check.IsInteger(laufZeit) Then
                Dim iLaufzeit As Integer = CInt(laufZeit)
                If iLaufzeit <> 0 AndAlso Runtime.Check.IsDate(datumAnschaffung) Then
                    Dim strJahr As String = Runtime.Extrakt.Datum(datumAnschaffung, "y")
                    Dim iJahre As Integer = CInt(currentYear) - CInt(strJahr)
                    Dim iRest As Integer = iLaufzeit - iJahre
                    If iRest >= 0 Then
                        iRestlaufzeit = iRest
                    End If
                End If
            End If
            Return iRestlaufzeit
        End Get
    End Property

    ''' <summary>
    ''' Sums BWERT over all positions of the asset, the "000" row included. The SUM query yields one
    ''' value. A non-numeric value, as when no row matches, is skipped, so the result stays 0.
    ''' </summary>
    Public Shared ReadOnly Property Bilanzwert(ByVal strAnlageID As String,
                                               ByVal strAreaID As String,
                                               ByVal connectString As String) As Double
        Get
            Dim al As ArrayList
            Dim dblWert As Double = 0.0
            Dim strSql As String = "SELECT Sum(BWERT) As TOTAL"
            strSql &= " FROM Inventar"
            strSql &= " WHERE ID='" & strAnlageID & "'"
            strSql &= " And AREAID='" & strAreaID & "'"
            strSql &= " And LC<>'J'"
            al = Db.LoadDataArray(strSql, connectString)
            If al IsNot Nothing Then
                For i As Integer = 0 To al.Count - 1
                    If Runtime.Check.IsDouble(al(i)) Then
                        dblWert += CDbl(al(i))
                    End If
                Next
            End If
            Return dblWert
        End Get
    End Property

    ''' <summary>
    ''' Batch counterpart of Bilanzwert. One grouped query per area returns ID and TOTAL for every
    ''' asset, and CalcBilanzwert then filters it in memory instead of querying once per asset.
    ''' </summary>
    Public Shared Function GetBilanzwerte(ByVal strAreaID As String,
                                          ByVal connectString As String) As DataTable
        Dim dt As DataTable
        Dim strSql As String = "SELECT ID, Sum(BWERT) As TOTAL"
        strSql &= " FROM Inventar"
        strSql &= " WHERE AREAID='" & strAreaID & "'"
        strSql &= " And LC<>'J'"
        strSql &= " GROUP BY ID"
        dt = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)
        Return dt
    End Function

    ''' <summary>
    ''' Looks up one asset in a table from GetBilanzwerte with DataTable.Select. A Nothing table or
    ''' an unknown ID gives 0.
    ''' </summary>
    Public Shared Function CalcBilanzwert(ByVal dtBilanzwerte As DataTable,
                                          ByVal anlageID As String) As Double
        Dim dblWert As Double = 0.0
        If dtBilanzwerte IsNot Nothing Then
            Dim strFilter As String = "ID='" & anlageID & "'"
            Dim rows() As DataRow = dtBilanzwerte.Select(strFilter)
            For Each dr As DataRow In rows
                If Runtime.Check.IsDouble(dr("TOTAL")) Then
                    dblWert += CDbl(dr("TOTAL"))
                End If
            Next
        End If
        Return dblWert
    End Function

    ''' <summary>
    ''' Book value from InventarBuch. Bookings up to perJahr (all years when perJahr is empty) are
    ''' summed per type. AZ, WA, XA, RA and KA are then added and every other type in the chosen
    ''' range is subtracted. Example for FIBU: AZ 10000, AF 2000 and AR 500 give 7500. An empty ZNR
    ''' drops the position filter and covers the whole asset.
    ''' </summary>
    Public Shared ReadOnly Property Buchwert(ByVal strAnlageID As String,
                                             ByVal strAnlageZNR As String,
                                             ByVal bWertKore As Boolean,
                                             ByVal perJahr As String,
                                             ByVal vorAbschreibungen As Boolean,
                                             ByVal strAreaID As String,
                                             ByVal connectString As String) As Double
        Get
            Dim dblBuchwert As Double = 0.0
            Dim dt As DataTable
            Dim strSql As String = "SELECT TYP"
            strSql &= ", SUM(BETRAG) AS TOTAL"
            strSql &= " FROM InventarBuch"
            strSql &= " WHERE ANLAGE='" & strAnlageID & "'"
            If strAnlageZNR.Length <> 0 Then
                strSql &= " AND ZNR='" & strAnlageZNR & "'"
            End If
            strSql &= " AND AREAID='" & strAreaID & "'"
            If bWertKore Then
                strSql &= " AND TYP IN " & inRangeKoreWerte
            Else
                strSql &= " AND TYP IN " & inRangeFibuWerte
            End If
            ' JAHR is compared as text. With four-digit years, text order matches numeric order.
            If perJahr.Length <> 0 Then
                strSql &= " AND JAHR<='" & perJahr & "'"
            End If
            strSql &= " AND LC<>'J'"
            strSql &= " GROUP BY TYP"
            dt = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    Dim strTyp As String = Runtime.Check.IsVar(dr("TYP"))
                    Dim dblBetrag As Double = 0.0
                    If Runtime.Check.IsDouble(dr("TOTAL")) Then
                        dblBetrag = CDbl(dr("TOTAL"))
                    End If
                    ' Every returned type not listed in the first Case is deducted. A code added
                    ' to the inRange lists therefore reduces the value unless it is also added
                    ' here.
                    Select Case strTyp
                        Case "AZ", "WA", "XA", "RA", "KA"
                            dblBuchwert += dblBetrag
                        Case Else
                            dblBuchwert -= dblBetrag
                    End Select
                Next
                ' Adds back only the depreciation booked in perJahr itself, because
                ' pKumulierteWerte is False. This gives the value before that year's depreciation.
                ' Example: 7500 after 2000 AF in perJahr becomes 9500.
                If vorAbschreibungen Then
                    dblBuchwert += Abschreibungen(strAnlageID, strAnlageZNR, perJahr, False, bWertKore, strAreaID, connectString)
                End If
            End If
            Return dblBuchwert
        End Get
    End Property

    ''' <summary>
    ''' Depreciation total of one position, either for pJahr alone or, with pKumulierteWerte, for
    ''' all years up to pJahr. bKoreWerte selects AK/KS/KA instead of AF/AS.
    ''' </summary>
    Public Shared ReadOnly Property Abschreibungen(ByVal strAnlageID As String,
                                                   ByVal strAnlageZNR As String,
                                                   ByVal pJahr As String,
                                                   ByVal pKumulierteWerte As Boolean,
                                                   ByVal bKoreWerte As Boolean,
                                                   ByVal strAreaID As String,
                                                   ByVal connectString As String) As Double
        Get
            Dim dblWert As Double = 0.0
            Dim dt As DataTable
            Dim strSql As String = "SELECT Sum(BETRAG) As TOTAL From InventarBuch"
            strSql &= " WHERE ANLAGE='" & strAnlageID & "'"
            strSql &= " And ZNR='" & strAnlageZNR & "'"
            strSql &= " And AREAID='" & strAreaID & "'"
            If bKoreWerte Then
                strSql &= " And TYP In " & inRangeKoreAbschreibung
            Else
                strSql &= " And TYP In " & inRangeFibuAbschreibung
            End If
            If pKumulierteWerte Then
                strSql &= " And JAHR<='" & pJahr & "'"
            Else
                strSql &= " And JAHR='" & pJahr & "'"
            End If
            strSql &= " And LC<>'J'"
            dt = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)
            If dt IsNot Nothing Then
                ' SUM yields a single row. The numeric check keeps the result at 0 when no booking
                ' matches and TOTAL is NULL.
                For Each dr As DataRow In dt.Rows
                    If Runtime.Check.IsDouble(dr("TOTAL")) Then
                        dblWert += CDbl(dr("TOTAL"))
                    End If
                Next
            End If
            Return dblWert
        End Get
    End Property

    ''' <summary>
    ''' Builds the AS query in one of three shapes. With no year and no asset, it groups by JAHR,
    ''' ANLAGE and ZNR. With a year but no asset, it filters that year and groups by ANLAGE and ZNR.
    ''' Otherwise it sums one position for one year. The selected columns and the GROUP BY must
    ''' change together, because a grouped query only allows grouped columns next to the SUM.
    ''' </summary>
    Private Shared ReadOnly Property ZusatzabschreibungenFiBuSQL(ByVal pJahr As String,
                                                                ByVal strAreaID As String,
                                                                Optional ByVal strAnlageID As String = "",
                                                                Optional ByVal strAnlageZNR As String = "") As String
        Get
            Dim strSql As String = "SELECT "
            If pJahr.Length = 0 And strAnlageID.Length = 0 Then
                strSql &= "JAHR, ANLAGE, ZNR, "
            ElseIf pJahr.Length <> 0 And strAnlageID.Length = 0 Then
                strSql &= "ANLAGE, ZNR, "
            End If
            strSql &= " SUM(BETRAG) AS TOTAL"
            strSql &= " FROM InventarBuch"
            strSql &= " WHERE AREAID='" & strAreaID & "'"
            strSql &= " AND TYP='AS'"
            strSql &= " AND LC<>'J'"
            If pJahr.Length = 0 And strAnlageID.Length = 0 Then
                strSql &= " GROUP BY JAHR, ANLAGE,ZNR"
            ElseIf pJahr.Length <> 0 And strAnlageID.Length = 0 Then
                strSql &= " AND JAHR='" & pJahr & "'"
                strSql &= " GROUP BY ANLAGE,ZNR"
            Else
                strSql &= " AND JAHR='" & pJahr & "'"
                strSql &= " AND ANLAGE='" & strAnlageID & "'"
                strSql &= " AND ZNR='" & strAnlageZNR & "'"
            End If
            Return strSql
        End Get
    End Property

    ''' <summary>
    ''' Uses the fully grouped shape, so the table carries the JAHR, ANLAGE and ZNR columns that
    ''' CalcZusatzabschreibungenFIBU filters on.
    ''' </summary>
    Public Shared Function GetZusatzabschreibungenFIBU(ByVal strAreaID As String,
                                                       ByVal connectString As String) As DataTable
        Dim dt As DataTable
        Dim strSql As String = ZusatzabschreibungenFiBuSQL("", strAreaID, "", "")
        dt = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)
        Return dt
    End Function

    ''' <summary>
    ''' Extra depreciation of one position in exactly one year, taken from a
    ''' GetZusatzabschreibungenFIBU table. Because that table is grouped per year, asset and
    ''' position, at most one row normally matches, but all matches are added. Example: a row
    ''' 2023/A1/001 with TOTAL 800 gives 800 for pJahr "2023" and 0 for "2022".
    ''' </summary>
    Public Shared Function CalcZusatzabschreibungenFIBU(ByVal dt As DataTable,
                                                        ByVal strAnlageID As String,
                                                        ByVal strAnlageZNR As String,
                                                        ByVal pJahr As String) As Double
        Dim dblWert As Double = 0.0
        If dt IsNot Nothing Then
            Dim strFilter As String = "ANLAGE='" & strAnlageID & "'"
            strFilter &= " And ZNR='" & strAnlageZNR & "'"
            strFilter &= " And JAHR='" & pJahr & "'"
            Dim rows() As DataRow = dt.Select(strFilter)
            For Each dr As DataRow In rows
                If Runtime.Check.IsDouble(dr("TOTAL")) Then
                    dblWert += CDbl(dr("TOTAL"))
                End If
            Next
        End If
        Return dblWert
    End Function

    ''' <summary>
    ''' Net KORE investment starting from the caller's balance value. KORE bookings up to perJahr
    ''' adjust it: WA, RA and KA raise it, and AR, WB, PA and KS lower it. Example: Bilanzwert 50000
    ''' with WA 3000 and AR 1000 gives 52000. An empty ZNR or an empty year drops that filter.
    ''' </summary>
    Public Shared ReadOnly Property NettoinvestitionenKORE(ByVal strAnlageID As String,
                                                           ByVal strAnlageZNR As String,
                                                           ByVal pBilanzwert As Double,
                                                           ByVal perJahr As String,
                                                           ByVal strAreaID As String,
                                                           ByVal connectString As String) As Double
        Get
            Dim dblWert As Double = pBilanzwert
            Dim dt As DataTable
            Dim strSql As String = "Select TYP, Sum(BETRAG) As TOTAL From InventarBuch"
            strSql &= " WHERE ANLAGE='" & strAnlageID & "'"
            If strAnlageZNR.Length <> 0 Then
                strSql &= " And ZNR='" & strAnlageZNR & "'"
            End If
            strSql &= " And AREAID='" & strAreaID & "'"
            strSql &= " And TYP In " & inRangeKoreWerte
            If perJahr.Length <> 0 Then
                strSql &= " And JAHR<='" & perJahr & "'"
            End If
            strSql &= " And LC<>'J'"
            strSql &= " Group By TYP"
            dt = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    Dim strTyp As String = Runtime.Check.IsVar(dr("TYP"))
                    Dim dblBetrag As Double = 0.0
                    If Runtime.Check.IsDouble(dr("TOTAL")) Then
                        dblBetrag = CDbl(dr("TOTAL"))
                    End If
                    Select Case strTyp
                        ' These empty branches match AZ and AK and do nothing, so those totals
                        ' leave the starting value unchanged.
                        Case "AZ"
                        Case "AK"
                        Case "WA", "RA", "KA"
                            dblWert += dblBetrag
                        Case "AR", "WB", "PA", "KS"
                            dblWert += dblBetrag * -1
                    End Select
                Next
            End If
            Return dblWert
        End Get
    End Property

    ''' <summary>
    ''' Batch counterpart of NettoinvestitionenKORE: one query per area, grouped by TYP, JAHR,
    ''' ANLAGE and ZNR. Because years stay separate, a type can appear in several rows for one
    ''' position.
    ''' </summary>
    Public Shared Function GetNettoinvestitionenKORE(ByVal strAreaID As String,
                                                     ByVal connectString As String) As DataTable
        Dim dt As DataTable
        Dim strSql As String = "SELECT ANLAGE, ZNR"
        strSql &= ", TYP, JAHR, Sum(BETRAG) As TOTAL"
        strSql &= " FROM InventarBuch"
        strSql &= " WHERE AREAID='" & strAreaID & "'"
        strSql &= " And TYP In " & inRangeKoreWerte
        strSql &= " And LC<>'J'"
        strSql &= " GROUP BY TYP, JAHR, ANLAGE,ZNR"
        dt = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)
        Return dt
    End Function

    ''' <summary>
    ''' Same arithmetic as NettoinvestitionenKORE over a preloaded table. JAHR&lt;=perJahr selects
    ''' several yearly rows per type. Each row is added or subtracted on its own, which sums to the
    ''' same result as the grouped query.
    ''' </summary>
    Public Shared Function CalcNettoinvestitionenKORE(ByVal dt As DataTable,
                                                      ByVal strAnlageID As String,
                                                      ByVal strAnlageZNR As String,
                                                      ByVal pBilanzwert As Double,
                                                      ByVal perJahr As String) As Double
        Dim dblWert As Double = pBilanzwert
        If dt IsNot Nothing Then
            Dim strFilter As String = "ANLAGE='" & strAnlageID & "'"
            If strAnlageZNR.Length <> 0 Then
                strFilter &= " And ZNR='" & strAnlageZNR & "'"
            End If
            If perJahr.Length <> 0 Then
                strFilter &= " And JAHR<='" & perJahr & "'"
            End If
            Dim rows() As DataRow = dt.Select(strFilter)
            For Each dr As DataRow In rows
                Dim strTyp As String = Runtime.Check.IsVar(dr("TYP"))
                Dim dblBetrag As Double = 0.0
                If Runtime.Check.IsDouble(dr("TOTAL")) Then
                    dblBetrag = CDbl(dr("TOTAL"))
                End If
                Select Case strTyp
                    Case "AZ"
                    Case "AK"
                    Case "WA", "RA", "KA"
                        dblWert += dblBetrag
                    Case "AR", "WB", "PA", "KS"
                        dblWert += dblBetrag * -1
                End Select
            Next
        End If
        Return dblWert
    End Function

    ''' <summary>
    ''' The rate is given in percent and divided by 100. Methods 1 and 2 charge interest on the full
    ''' capital, and any other method on half of it. Example: 100000 at 4 percent gives 4000 with
    ''' method 1 and 2000 with method 3. A zero rate gives 0 whatever the method.
    ''' </summary>
    Public Shared ReadOnly Property KalkZinsen(ByVal methode As Integer,
                                               ByVal pKapital As Double,
                                               ByVal sngZinsSatz As Double) As Double
        Get
            Dim dblZinsen As Double = 0.0
            sngZinsSatz /= 100.0
            If sngZinsSatz <> 0.0 Then
                If methode = CInt("1") Then
                    dblZinsen = pKapital * sngZinsSatz
                ElseIf methode = CInt("2") Then
                    dblZinsen = pKapital * sngZinsSatz
                Else
                    dblZinsen = pKapital / 2.0 * sngZinsSatz
                End If
            End If
            Return dblZinsen
        End Get
    End Property

    ''' <summary>
    ''' Interest on land value, with the rate in percent. Example: 250000 at 2 percent gives 5000. A
    ''' zero rate gives 0.
    ''' </summary>
    Public Shared ReadOnly Property KalkZinsenGrd(ByVal dblGrundstücksWert As Double,
                                                  ByVal sngZinsSatz As Double) As Double
        Get
            Dim dblZinsen As Double = 0.0
            sngZinsSatz /= 100.0
            If sngZinsSatz <> 0.0 Then
                dblZinsen = dblGrundstücksWert * sngZinsSatz
            End If
            Return dblZinsen
        End Get
    End Property

    ''' <summary>
    ''' True when the position has any booking other than AZ with LC not 'J'. A Nothing load result
    ''' also gives True, so only a confirmed empty list means no bookings. Item.Save uses this to
    ''' decide whether an existing AZ booking may still be rewritten.
    ''' </summary>
    Public Shared ReadOnly Property HasBuchungen(ByVal strAnlageID As String,
                                                 ByVal strAnlageZNR As String,
                                                 ByVal strAreaID As String,
                                                 ByVal connectString As String) As Boolean
        Get
            strAnlageZNR = strAnlageZNR.PadLeft(3, CChar("0"))

            Dim al As ArrayList
            Dim strSql As String = "SELECT LC FROM InventarBuch"
            strSql &= " WHERE ANLAGE='" & strAnlageID & "'"
            strSql &= " And ZNR='" & strAnlageZNR & "'"
            strSql &= " And AREAID='" & strAreaID & "'"
            strSql &= " And TYP<>'AZ'"
            strSql &= " And LC<>'J'"
            al = Db.LoadDataArray(strSql, connectString)
            If al IsNot Nothing AndAlso al.Count = 0 Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' True when the position already has an AZ booking. As in HasBuchungen, a Nothing load result
    ''' gives True. Item.Save relies on this to create the Zugang booking only once.
    ''' </summary>
    Public Shared ReadOnly Property HasAnlageZugang(ByVal strAnlageID As String,
                                                    ByVal strAnlageZNR As String,
                                                    ByVal strAreaID As String,
                                                    ByVal connectString As String) As Boolean
        Get
            strAnlageZNR = strAnlageZNR.PadLeft(3, CChar("0"))

            Dim al As ArrayList
            Dim strSql As String = "SELECT LC From InventarBuch"
            strSql &= " WHERE ANLAGE='" & strAnlageID & "'"
            strSql &= " And ZNR='" & strAnlageZNR & "'"
            strSql &= " And AREAID='" & strAreaID & "'"
            strSql &= " And TYP='AZ'"
            strSql &= " And LC<>'J'"
            al = Db.LoadDataArray(strSql, connectString)
            If al IsNot Nothing AndAlso al.Count = 0 Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Shared ReadOnly Property GebäudeID(ByVal strAnlageID As String,
                                              ByVal strAnlageZNR As String,
                                              ByVal strAreaID As String,
                                              ByVal connectString As String) As String
        Get
            ' An empty ZNR reads the base row "000". A given ZNR is used as passed, without
            ' padding.
            If strAnlageZNR.Length = 0 Then
                strAnlageZNR = defZNR
            End If
            Dim strValue As String = GetValue("GEBID", strAnlageID, strAnlageZNR, strAreaID, connectString)
            Return strValue
        End Get
    End Property

    Public Shared ReadOnly Property Bezeichnung(ByVal strAnlageID As String,
                                                ByVal strAnlageZNR As String,
                                                ByVal strAreaID As String,
                                                ByVal connectString As String) As String
        Get
            ' The ZNR is passed through unchanged, so callers supply it in its stored three-digit
            ' form.
            Dim strValue As String = GetValue("BEZ", strAnlageID, strAnlageZNR, strAreaID, connectString)
            Return strValue
        End Get
    End Property

    ''' <summary>
    ''' The column name is spliced into the SELECT list. The method returns "" unless exactly one
    ''' row is found, so a missing position and a duplicate key look the same.
    ''' </summary>
    Private Shared Function GetValue(ByVal strColumnBEZ As String,
                                     ByVal strAnlageID As String,
                                     ByVal strAnlageZNR As String,
                                     ByVal strAreaID As String,
                                     ByVal connectString As String) As String
        Dim al As ArrayList
        Dim strSql As String = "Select " & strColumnBEZ & " From Inventar"
        strSql &= " Where ID='" & strAnlageID & "'"
        strSql &= " And ZNR='" & strAnlageZNR & "'"
        strSql &= " And AREAID='" & strAreaID & "'"
        strSql &= " And LC<>'J'"
        al = Db.LoadDataArray(strSql, connectString)
        If al IsNot Nothing AndAlso al.Count = 1 Then
            Return Runtime.Check.IsVar(al(0))
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Deletes one position, or the whole asset when the ZNR is empty or "000". Each existing
    ''' dependent table is cleared first, then Inventar. The result holds a user message in element
    ''' 0 and the database error in element 1; both are empty on success. The first failure stops
    ''' the run and leaves earlier deletions in place.
    ''' </summary>
    Public Shared Function Delete(ByVal strAnlageID As String,
                                  ByVal pAnlageZNR As String,
                                  ByVal strAreaID As String,
                                  ByVal connectString As String) As String()
        Dim strError As String
        Dim strSql As String
        Dim strResult() As String = {"", ""}

        If strAreaID.Length = 0 Then
            strResult(0) = "AREAID Anlage nicht definiert."
            Return strResult
        End If
        If strAnlageID.Length = 0 Then
            strResult(0) = "ID Anlage nicht definiert."
            Return strResult
        End If
        ' Padding makes "1" match the stored "001". An empty ZNR stays empty and means the whole
        ' asset.
        If pAnlageZNR.Length <> 0 Then
            pAnlageZNR = pAnlageZNR.PadLeft(3, CChar("0"))
        End If

        Dim tables() As String = GetDependingTables()
        For i As Integer = 0 To tables.Length - 1
            If Db.TableExists(tables(i), connectString, Nothing) Then
                ' QmsPendenz is keyed by GENR/GEZNR and limited to entries with GEBEREICH 'OBJ'
                ' and MODUL 'ANBU'. The other tables use ANLAGE/ZNR.
                If tables(i) = "QmsPendenz" Then
                    strSql = "DELETE FROM " & tables(i)
                    strSql &= " WHERE GENR='" & strAnlageID & "'"
                    If pAnlageZNR.Length <> 0 AndAlso pAnlageZNR <> defZNR Then
                        strSql &= " And GEZNR='" & pAnlageZNR & "'"
                    End If
                    strSql &= " And GEBEREICH='OBJ'"
                    strSql &= " And MODUL='ANBU'"
                    strSql &= " And AREAID='" & strAreaID & "'"
                Else
                    strSql = "DELETE FROM " & tables(i)
                    strSql &= " WHERE AREAID='" & strAreaID & "'"
                    strSql &= " And ANLAGE='" & strAnlageID & "'"
                    If pAnlageZNR.Length <> 0 AndAlso pAnlageZNR <> defZNR Then
                        strSql &= " And ZNR='" & pAnlageZNR & "'"
                    End If
                End If
                strError = Db.DbsExecuteNoneQuery(strSql, connectString)
                If strError.Length <> 0 Then
                    strResult(0) = "Anlage konnte in der Tabelle " & tables(i) & " nicht gelöscht werden."
                    strResult(1) = strError
                    Return strResult
                End If
            End If
        Next

        Dim lwKey(1) As String
        Dim lwValue(1) As String
        ' The keys set the scope of the Inventar deletion. AREAID and ID alone cover all
        ' positions, while adding ZNR limits it to one. ReDim without Preserve replaces the
        ' two-slot arrays before the three keys are filled in.
        If pAnlageZNR.Length = 0 Or pAnlageZNR = defZNR Then
            lwKey(0) = "AREAID"
            lwKey(1) = "ID"
            lwValue(0) = strAreaID
            lwValue(1) = strAnlageID
        Else
            ReDim lwKey(2)
            ReDim lwValue(2)
            lwKey(0) = "AREAID"
            lwKey(1) = "ID"
            lwKey(2) = "ZNR"
            lwValue(0) = strAreaID
            lwValue(1) = strAnlageID
            lwValue(2) = pAnlageZNR
        End If
        strError = Db.RecDel(cTableName, lwKey, lwValue, connectString)
        If strError.Length <> 0 Then
            strResult(0) = "Anlage konnte in der Tabelle Inventar nicht gelöscht werden."
            strResult(1) = strError
        End If
        Return strResult
    End Function

    ''' <summary>
    ''' Renames an asset in three stages: each existing dependent table, then REFANLAGE of assets
    ''' referring to it, and finally Inventar itself. No ZNR is filtered, so all positions move
    ''' together. The first failing step returns its message and error, and the earlier updates
    ''' remain applied.
    ''' </summary>
    Public Shared Function Rename(ByVal strID_Old As String,
                                  ByVal strID_New As String,
                                  ByVal strAreaID As String,
                                  ByVal connectString As String) As String()
        Dim strError As String
        Dim strSql As String
        Dim strResult() As String = {"", ""}

        If strAreaID.Length = 0 Then
            strResult(0) = "AREAID Anlage nicht definiert."
            Return strResult
        End If
        If strID_Old.Length = 0 Then
            strResult(0) = "ID Anlage ALT nicht definiert."
            Return strResult
        End If
        If strID_New.Length = 0 Then
            strResult(0) = "ID Anlage NEU nicht definiert."
            Return strResult
        End If
        ' IsExisting receives "000", so the check looks at the base row of the new ID.
        If IsExisting(strID_New, defZNR, strAreaID, connectString) Then
            strResult(0) = "Anlage " & strID_New & " besteht bereits."
            Return strResult
        End If

        Dim tables() As String = GetDependingTables()
        For i As Integer = 0 To tables.Length - 1
            If Db.TableExists(tables(i), connectString, Nothing) Then
                If tables(i) = "QmsPendenz" Then
                    strSql = "UPDATE " & tables(i)
                    strSql &= " Set GENR='" & strID_New & "'"
                    strSql &= " Where GENR='" & strID_Old & "'"
                    strSql &= " And GEBEREICH='OBJ'"
                    strSql &= " And MODUL='ANBU'"
                    strSql &= " And AREAID='" & strAreaID & "'"
                Else
                    strSql = "UPDATE " & tables(i)
                    strSql &= " SET ANLAGE='" & strID_New & "'"
                    strSql &= " WHERE ANLAGE='" & strID_Old & "'"
                    strSql &= " And AREAID='" & strAreaID & "'"
                End If
                strError = Db.DbsExecuteNoneQuery(strSql, connectString)
                If strError.Length <> 0 Then
                    strResult(0) = "Rename: ID konnte in der Tabelle " & tables(i) & " nicht aktualisiert werden."
                    strResult(1) = strError
                    Return strResult
                End If
            End If
        Next

        ' Assets whose origin is the old ID get the new ID, so their reference still points at the
        ' renamed asset.
        strSql = "Update Inventar"
        strSql &= " Set REFANLAGE='" & strID_New & "'"
        strSql &= " Where REFANLAGE='" & strID_Old & "'"
        strSql &= " And AREAID='" & strAreaID & "'"
        strError = Db.DbsExecuteNoneQuery(strSql, connectString)
        If strError.Length <> 0 Then
            strResult(0) = "Rename: REFANLAGE konnte in der Tabelle Inventar nicht aktualisiert werden."
            strResult(1) = strError
            Return strResult
        End If

        strSql = "Update Inventar"
        strSql &= " Set ID='" & strID_New & "'"
        strSql &= " Where ID='" & strID_Old & "'"
        strSql &= " And AREAID='" & strAreaID & "'"
        strError = Db.DbsExecuteNoneQuery(strSql, connectString)
        If strError.Length <> 0 Then
            strResult(0) = "Rename: ID konnte in der Tabelle Inventar nicht aktualisiert werden."
            strResult(1) = strError
        End If
        Return strResult
    End Function

    ''' <summary>
    ''' Replaces an inventory account on one position. InventarBuch rows holding the old account in
    ''' KONTO or HKTO get the new one, and then Inventar.KONTO is set. Each argument must be
    ''' non-empty. The ZNR is used without padding.
    ''' </summary>
    Public Shared Function RenameBestandeskonto(ByVal anlageID As String,
                                                ByVal anlageZNR As String,
                                                ByVal strKonto_Old As String,
                                                ByVal strKonto_New As String,
                                                ByVal strAreaID As String,
                                                ByVal connectString As String) As String()
        Dim strError As String
        Dim strSql As String
        Dim strResult() As String = {"", ""}

        If strAreaID.Length = 0 Then
            strResult(0) = "AREAID Anlage nicht definiert."
            Return strResult
        End If
        If anlageID.Length = 0 Then
            strResult(0) = "ID Anlage nicht definiert."
            Return strResult
        End If
        If anlageZNR.Length = 0 Then
            strResult(0) = "ZNR Anlage nicht definiert."
            Return strResult
        End If
        If strKonto_Old.Length = 0 Then
            strResult(0) = "Bestandeskonto ALT nicht definiert."
            Return strResult
        End If
        If strKonto_New.Length = 0 Then
            strResult(0) = "Bestandeskonto NEU nicht definiert."
            Return strResult
        End If

        ' Each column has its own UPDATE. A row with the old account in both KONTO and HKTO is
        ' therefore changed in both passes.
        Dim columns() As String = {"KONTO", "HKTO"}
        For i As Integer = 0 To columns.Length - 1
            strSql = "UPDATE InventarBuch"
            strSql &= " SET " & columns(i) & "='" & strKonto_New & "'"
            strSql &= " WHERE " & columns(i) & "='" & strKonto_Old & "'"
            strSql &= " And ANLAGE='" & anlageID & "'"
            strSql &= " And ZNR='" & anlageZNR & "'"
            strSql &= " And AREAID='" & strAreaID & "'"
            strError = Db.DbsExecuteNoneQuery(strSql, connectString)
            If strError.Length <> 0 Then
                strResult(0) = "Rename: " & columns(i) & " konnte in der Tabelle InventarBuch nicht aktualisiert werden."
                strResult(1) = strError
                Return strResult
            End If
        Next

        strSql = "Update Inventar"
        strSql &= " Set KONTO='" & strKonto_New & "'"
        strSql &= " Where ID='" & anlageID & "'"
        strSql &= " And ZNR='" & anlageZNR & "'"
        strSql &= " And AREAID='" & strAreaID & "'"
        strError = Db.DbsExecuteNoneQuery(strSql, connectString)
        If strError.Length <> 0 Then
            strResult(0) = "Rename: KONTO konnte in der Tabelle Inventar nicht aktualisiert werden."
            strResult(1) = strError
        End If
        Return strResult
    End Function

    ''' <summary>
    ''' Links a position to a building. When a GebäudeID is given, it is stored together with the
    ''' passed number and parcel unchanged. Otherwise the building number must exist and resolve to
    ''' an ID, whose parcel is then looked up; '-' is stored when the building has none. Returns the
    ''' error text, which is empty on success.
    ''' </summary>
    Public Shared Function SetGebäudeReferenz(ByVal anlageID As String,
                                              ByVal anlageZNR As String,
                                              ByVal strAreaID As String,
                                              ByVal pGebäudeID As String,
                                              ByVal pGebäudeNr As String,
                                              ByVal pParzelleID As String,
                                              ByVal connectString As String) As String
        If strAreaID.Length = 0 Then
            Return "AREAID Anlage nicht definiert."
        End If
        If anlageID.Length = 0 Then
            Return "ID Anlage nicht definiert."
        End If
        If anlageZNR.Length = 0 Then
            Return "ZNR Anlage nicht definiert."
        End If

        If pGebäudeID.Length = 0 Then
            If Karteien.Gebäude.AssekuranzNrIsExisting(pGebäudeNr, connectString) = False Then
                Return "Gebäude-Nr. " & pGebäudeNr & " existiert nicht. Vorgang abgebrochen."
            End If
            pGebäudeID = Karteien.Gebäude.GetIdByGebäudeNr(pGebäudeNr, "", "", connectString)
            If pGebäudeID.Length <> 0 Then
                pParzelleID = Karteien.Gebäude.ParzelleID(pGebäudeID, connectString)
                If pParzelleID.Length = 0 Then
                    pParzelleID = "-"
                End If
            Else
                ' Existence of the number was confirmed just above, so an empty ID from
                ' GetIdByGebäudeNr is reported as a duplicate number.
                Return "GEBID konnte nicht eindeutig ermittelt werden. Gebäude-Nr. " & pGebäudeNr & " mehrfach vorhanden."
            End If
        End If

        Dim strSql As String = "UPDATE Inventar"
        strSql &= " SET GEBID='" & pGebäudeID & "'"
        strSql &= ", GEBNR='" & pGebäudeNr & "'"
        strSql &= ", PARZNR='" & pParzelleID & "'"
        strSql &= " WHERE ID='" & anlageID & "'"
        strSql &= " And ZNR='" & anlageZNR & "'"
        strSql &= " And AREAID='" & strAreaID & "'"
        Dim strError As String = Db.DbsExecuteNoneQuery(strSql, connectString)
        Return strError
    End Function

    Public Shared Function RemoveGebäudeReferenz(ByVal anlageID As String,
                                                 ByVal anlageZNR As String,
                                                 ByVal strAreaID As String,
                                                 ByVal connectString As String) As String
        If strAreaID.Length = 0 Then
            Return "AREAID Anlage nicht definiert."
        End If
        If anlageID.Length = 0 Then
            Return "ID Anlage nicht definiert."
        End If
        If anlageZNR.Length = 0 Then
            Return "ZNR Anlage nicht definiert."
        End If

        ' '-' in GEBID, GEBNR and PARZNR is the placeholder this class uses for an absent building
        ' link.
        Dim strSql As String = "UPDATE Inventar"
        strSql &= " SET GEBID='-'"
        strSql &= ", GEBNR='-'"
        strSql &= ", PARZNR='-'"
        strSql &= " WHERE ID='" & anlageID & "'"
        strSql &= " And ZNR='" & anlageZNR & "'"
        strSql &= " And AREAID='" & strAreaID & "'"
        Dim strError As String = Db.DbsExecuteNoneQuery(strSql, connectString)
        Return strError
    End Function

    ''' <summary>
    ''' Duplicates an asset's base row under a new ID. The row is loaded, InventarNr is changed and
    ''' Save is called with BucheAnlagenzugang True and no building lookup. A type 1 or 7 copy
    ''' therefore gets its own AZ booking when it has none. Sub-positions and bookings of the source
    ''' are not copied.
    ''' </summary>
    Public Shared Function Copy(ByVal strID_OLD As String,
                                ByVal strID_New As String,
                                ByVal benutzerLogin As String,
                                ByVal strAreaID As String,
                                ByVal connectString As String) As String()
        Dim strFilter As String
        Dim objItems As Anlage.Items
        Dim strError As String
        Dim objItem As Anlage.Item
        Dim strResult() As String = {"", ""}

        If strID_OLD.Length = 0 Then
            strResult(0) = "ID Anlage OLD nicht definiert."
            Return strResult
        End If
        If strID_New.Length = 0 Then
            strResult(0) = "ID Anlage NEW nicht definiert."
            Return strResult
        End If
        If IsExisting(strID_New, defZNR, strAreaID, connectString) Then
            strResult(0) = "Anlage '" & strID_New & "' bereits vorhanden."
            Return strResult
        End If

        objItems = New Anlage.Items
        strFilter = "Inventar.ID='" & strID_OLD & "'"
        strFilter &= " And Inventar.ZNR='000'"
        strFilter &= " And Inventar.AREAID='" & strAreaID & "'"
        objItems.Read(strFilter, "", connectString)
        ' A Nothing list is reported as a reader failure. Any count other than one, including
        ' zero, stops as "not unique".
        If objItems.List Is Nothing Then
            strResult(0) = "iDataReader konnte nicht erstellt werden. Aktion abgebrochen."
        ElseIf objItems.List.Count <> 1 Then
            strResult(0) = "Objekt nicht eindeutig. Aktion abgebrochen."
        Else
            objItem = New Anlage.Item
            objItem = objItems.List(0)
            ' Only the ID changes, so the key Save checks is the new asset's key rather than the
            ' source row's.
            objItem.InventarNr = strID_New
            strError = objItem.Save(True, False, benutzerLogin, connectString)
            If strError.Length <> 0 Then
                strResult(0) = "Anlage konnte nicht kopiert werden."
                strResult(1) = strError
                Return strResult
            End If
            ' The copied REFANLAGE came from the source row. Passing an empty sender sets
            ' REFANLAGE and REFZNR of the new asset to '-'.
            strError = SetAnlagenHerkunft(strID_New, "", strAreaID, connectString)
            If strError.Length <> 0 Then
                strResult(0) = "Anlagenherkunft konnte nicht gelöscht werden."
                strResult(1) = strError
                Return strResult
            End If
        End If
        Return strResult
    End Function

    ''' <summary>
    ''' Moves the listed positions of one asset to a new asset ID and renumbers them from "000" in
    ''' list order. Example: "004" and "007" become "000" and "001". Dependent tables other than
    ''' QmsPendenz are updated per position, then REFANLAGE references, then the Inventar rows.
    ''' </summary>
    Public Shared Function PositionenUmbuchen(ByVal strID_Old As String,
                                              ByVal strID_New As String,
                                              ByVal alPositionen As ArrayList,
                                              ByVal strAreaID As String,
                                              ByVal connectString As String) As String()
        Dim alNeuePositionen As ArrayList
        Dim strError As String
        Dim strSql As String
        Dim strResult() As String = {"", ""}

        If strAreaID.Length = 0 Then
            strResult(0) = "AREAID Anlage nicht definiert."
            Return strResult
        End If
        If strID_Old.Length = 0 Then
            strResult(0) = "ID Anlage ALT nicht definiert."
            Return strResult
        End If
        If strID_New.Length = 0 Then
            strResult(0) = "ID Anlage NEU nicht definiert."
            Return strResult
        End If
        If alPositionen Is Nothing Then
            strResult(0) = "Keine Positionsliste definiert."
            Return strResult
        End If
        If alPositionen.Count = 0 Then
            strResult(0) = "Die Positionsliste enthält keine Datensätze."
            Return strResult
        End If
        ' The target must be a new asset, so positions cannot be merged into an existing one.
        If IsExisting(strID_New, defZNR, strAreaID, connectString) Then
            strResult(0) = "Anlage " & strID_New & " besteht bereits."
            Return strResult
        End If

        alNeuePositionen = New ArrayList
        ' Index 0 becomes "000" and index 1 becomes "001", so the first listed position becomes
        ' the base row of the new asset.
        For i As Integer = 0 To alPositionen.Count - 1
            alNeuePositionen.Add(i.ToString.PadLeft(3, CChar("0")))
        Next

        Dim tables() As String = GetDependingTables()
        For i As Integer = 0 To tables.Length - 1
            If Db.TableExists(tables(i), connectString, Nothing) Then
                For j As Integer = 0 To alNeuePositionen.Count - 1
                    If tables(i) = "QmsPendenz" Then
                        ' QmsPendenz is keyed by GENR/GEZNR rather than ANLAGE/ZNR and stays
                        ' unchanged when positions move.
                        Continue For
                    End If
                    strSql = "UPDATE " & tables(i)
                    strSql &= " SET ANLAGE='" & strID_New & "'"
                    strSql &= ", ZNR='" & Runtime.Check.IsVar(alNeuePositionen(j)) & "'"
                    strSql &= " WHERE ANLAGE='" & strID_Old & "'"
                    ' Old ZNR values are used as given in the list, so they must already be in
                    ' stored three-digit form.
                    strSql &= " And ZNR='" & Runtime.Check.IsVar(alPositionen(j)) & "'"
                    strSql &= " And AREAID='" & strAreaID & "'"
                    strError = Db.DbsExecuteNoneQuery(strSql, connectString)
                    If strError.Length <> 0 Then
                        strResult(0) = "Umbuchen: Position " & Runtime.Check.IsVar(alPositionen(j)) & " konnte in der Tabelle " & tables(i) & " nicht aktualisiert werden."
                        strResult(1) = strError
                        Return strResult
                    End If
                Next
            End If
        Next

        For j As Integer = 0 To alNeuePositionen.Count - 1
            strSql = "UPDATE Inventar"
            strSql &= " SET REFANLAGE='" & strID_New & "'"
            ' Only referring rows whose own ZNR equals the moved position's old number get the new
            ' REFANLAGE.
            strSql &= " WHERE REFANLAGE='" & strID_Old & "'"
            strSql &= " And ZNR='" & Runtime.Check.IsVar(alPositionen(j)) & "'"
            strSql &= " And AREAID='" & strAreaID & "'"
            strError = Db.DbsExecuteNoneQuery(strSql, connectString)
            If strError.Length <> 0 Then
                strResult(0) = "Umbuchen: Position " & Runtime.Check.IsVar(alPositionen(j)) & " konnte in der Tabelle Inventar nicht aktualisiert werden."
                strResult(1) = strError
                Return strResult
            End If

            strSql = "UPDATE Inventar"
            strSql &= " SET ID='" & strID_New & "'"
            strSql &= ", ZNR='" & Runtime.Check.IsVar(alNeuePositionen(j)) & "'"
            strSql &= " WHERE ID='" & strID_Old & "'"
            strSql &= " And ZNR='" & Runtime.Check.IsVar(alPositionen(j)) & "'"
            strSql &= " And AREAID='" & strAreaID & "'"
            strError = Db.DbsExecuteNoneQuery(strSql, connectString)
            If strError.Length <> 0 Then
                strResult(0) = "Umbuchen: Position " & Runtime.Check.IsVar(alPositionen(j)) & " konnte in der Tabelle Inventar nicht aktualisiert werden."
                strResult(1) = strError
            End If
        Next
        Return strResult
    End Function

    ''' <summary>
    ''' Tables holding rows tied to an asset, in the order Delete, Rename and PositionenUmbuchen
    ''' process them. Each caller checks that a table exists before touching it. QmsPendenz is
    ''' matched by name because its key columns differ.
    ''' </summary>
    Private Shared Function GetDependingTables() As String()
        Dim tables(4) As String
        tables(0) = "InventarBuch"
        tables(1) = "InventarHist"
        tables(2) = "InventarDok"
        tables(3) = "Portal_Handbuch"
        tables(4) = "QmsPendenz"
        Return tables
    End Function

#End Region

#Region "Classes"

    ''' <summary>
    ''' One Inventar row as an object. Instances come from Items.Read through the DataRow
    ''' constructor, or start empty and are filled by callers. Save validates the item, applies
    ''' defaults, writes the row and, on request, handles the AZ Zugang booking.
    ''' </summary>
    Public Class Item

#Region "Private Fields"

        Private _areaID As String = String.Empty
        Private _id As String = String.Empty
        Private _znr As String = String.Empty

        Private _bez As String = String.Empty
        Private _gruppe As String = String.Empty
        Private _hauptGruppe As String = String.Empty
        Private _klasse As String = String.Empty
        Private _kategorie1 As String = String.Empty
        ''' <summary>
        ''' Holds a TYP code. It is 0 when the stored TYP was not an integer.
        ''' </summary>
        Private _inventarTYP As Integer = 0
        Private _standort As String = String.Empty
        ''' <summary>
        ''' Stored as text. Save normalises a valid date to dd.MM.yyyy before writing.
        ''' </summary>
        Private _anschaffungsDatum As String = String.Empty

        Private _anschaffungsWert As Double = 0.0
        Private _beiträge As Double = 0.0

        Private _installationsKosten As Double = 0.0

        Private _verkehrsWert As Double = 0.0
        Private _versicherungsWert As Double = 0.0

        Private _versicherung As String = String.Empty
        Private _versicherungsNr As String = String.Empty
        Private _konto As String = String.Empty
        Private _lieferant As String = String.Empty

        Private _bilanzwert As Double = 0.0

        Private _bilanzierungPer As String = String.Empty

        Private _ersteAbschreibungPer As String = String.Empty

        Private _koreKonto As String = String.Empty

        Private _grundstückFläche As Double = 0.0
        Private _grundstückPreisProM2 As Double = 0.0
        Private _grundstückWert As Double = 0.0

        Private _menge As Double = 0.0
        Private _einheit As String = String.Empty
        Private _preis As Double = 0.0
        Private _desaktiviertPer As String = String.Empty

        Private _notiz As String = ""

        Private _parzelleID As String = ""
        Private _gebäudeID As String = ""
        Private _gebäudeVersNr As String = ""

        Private _mutiertAm As String = ""
        Private _mutiertDurch As String = ""

#End Region

#Region "Properties"

        Public Property AreaID As String
            Get
                Return _areaID
            End Get
            Set(value As String)
                _areaID = value
            End Set
        End Property

        Public Property InventarNr As String
            Get
                Return _id
            End Get
            Set(value As String)
                _id = value
            End Set
        End Property

        Public Property InventarZNR As String
            Get
                ' The getter pads to three digits, so "7" reads as "007". The field keeps the raw
                ' value until Save pads it in place.
                Return _znr.PadLeft(3, "0"c)
            End Get
            Set(value As String)
                _znr = value
            End Set
        End Property

        Public Property Bezeichnung As String
            Get
                Return _bez
            End Get
            Set(value As String)
                _bez = value
            End Set
        End Property

        Public Property HauptGruppe As String
            Get
                Return _hauptGruppe
            End Get
            Set(value As String)
                _hauptGruppe = value
            End Set
        End Property

        Public Property Gruppe As String
            Get
                Return _gruppe
            End Get
            Set(value As String)
                _gruppe = value
            End Set
        End Property

        Public Property Klasse As String
            Get
                Return _klasse
            End Get
            Set(value As String)
                _klasse = value
            End Set
        End Property

        ''' <summary>
        ''' Loaded from KATEGORIE. It has no setter and is not part of Save's field list.
        ''' </summary>
        Public ReadOnly Property Kategorie As String
            Get
                Return _kategorie1
            End Get
        End Property

        Public Property InventarTYP As Integer
            Get
                Return _inventarTYP
            End Get
            Set(value As Integer)
                _inventarTYP = value
            End Set
        End Property

        Public ReadOnly Property Saldoführung As Boolean
            Get
                ' True for types 1 and 7. For this pair Save writes SALDO '1' and books the
                ' Zugang.
                If _inventarTYP = 1 Or
                   _inventarTYP = 7 Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Public Property Standort As String
            Get
                Return _standort
            End Get
            Set(value As String)
                _standort = value
            End Set
        End Property

        Public Property Anschaffungsdatum As String
            Get
                Return _anschaffungsDatum
            End Get
            Set(value As String)
                _anschaffungsDatum = value
            End Set
        End Property

        Public Property Anschaffungswert As Double
            Get
                Return _anschaffungsWert
            End Get
            Set(value As Double)
                _anschaffungsWert = value
            End Set
        End Property

        Public Property Beiträge As Double
            Get
                Return _beiträge
            End Get
            Set(value As Double)
                _beiträge = value
            End Set
        End Property

        Public Property Installationskosten As Double
            Get
                Return _installationsKosten
            End Get
            Set(value As Double)
                _installationsKosten = value
            End Set
        End Property

        Public Property Verkehrswert As Double
            Get
                Return _verkehrsWert
            End Get
            Set(value As Double)
                _verkehrsWert = value
            End Set
        End Property

        Public Property Versicherungswert As Double
            Get
                Return _versicherungsWert
            End Get
            Set(value As Double)
                _versicherungsWert = value
            End Set
        End Property

        Public Property Versicherung As String
            Get
                Return _versicherung
            End Get
            Set(value As String)
                _versicherung = value
            End Set
        End Property

        Public Property VersicherungsNr As String
            Get
                Return _versicherungsNr
            End Get
            Set(value As String)
                _versicherungsNr = value
            End Set
        End Property

        Public Property Lieferant As String
            Get
                Return _lieferant
            End Get
            Set(value As String)
                _lieferant = value
            End Set
        End Property

        Public Property BestandesKonto As String
            Get
                Return _konto
            End Get
            Set(value As String)
                _konto = value
            End Set
        End Property

        Public Property KoreKontierung As String
            Get
                Return _koreKonto
            End Get
            Set(value As String)
                _koreKonto = value
            End Set
        End Property

        Public Property BilanzierungPer As String
            Get
                Return _bilanzierungPer
            End Get
            Set(value As String)
                _bilanzierungPer = value
            End Set
        End Property

        Public Property Bilanzwert As Double
            Get
                Return _bilanzwert
            End Get
            Set(value As Double)
                _bilanzwert = value
            End Set
        End Property

        Public Property ErsteAbschreibungPer As String
            Get
                Return _ersteAbschreibungPer
            End Get
            Set(value As String)
                _ersteAbschreibungPer = value
            End Set
        End Property

        Public Property GrundstückFläche As Double
            Get
                Return _grundstückFläche
            End Get
            Set(value As Double)
                _grundstückFläche = value
            End Set
        End Property

        Public Property GrundstückPreisProM2 As Double
            Get
                Return _grundstückPreisProM2
            End Get
            Set(value As Double)
                _grundstückPreisProM2 = value
            End Set
        End Property

        ''' <summary>
        ''' Computed on each read as area times price per m². Example: 1200 m² at 350 gives 420000.
        ''' Save writes the same product to GRDWERT.
        ''' </summary>
        Public ReadOnly Property GrundstückWert As Double
            Get
                Return _grundstückFläche * _grundstückPreisProM2
            End Get
        End Property

        Public Property Menge As Double
            Get
                Return _menge
            End Get
            Set(value As Double)
                _menge = value
            End Set
        End Property

        Public Property Einheit As String
            Get
                Return _einheit
            End Get
            Set(value As String)
                _einheit = value
            End Set
        End Property

        Public Property Preis As Double
            Get
                Return _preis
            End Get
            Set(value As Double)
                _preis = value
            End Set
        End Property

        Public Property ParzelleID As String
            Get
                Return _parzelleID
            End Get
            Set(value As String)
                _parzelleID = value
            End Set
        End Property

        Public Property GebäudeID As String
            Get
                Return _gebäudeID
            End Get
            Set(value As String)
                _gebäudeID = value
            End Set
        End Property

        Public Property GebäudeVersNr As String
            Get
                Return _gebäudeVersNr
            End Get
            Set(value As String)
                _gebäudeVersNr = value
            End Set
        End Property

        Public Property Notizen As String
            Get
                Return _notiz
            End Get
            Set(value As String)
                _notiz = value
            End Set
        End Property

        Public Property DesaktiviertAm As String
            Get
                Return _desaktiviertPer
            End Get
            Set(value As String)
                _desaktiviertPer = value
            End Set
        End Property

        ''' <summary>
        ''' Filled from MDATUM and BENUTZER on load and cannot be set. Save passes benutzerID to the
        ''' record calls instead.
        ''' </summary>
        Public ReadOnly Property MutiertAm As String
            Get
                Return _mutiertAm
            End Get
        End Property

        Public ReadOnly Property MutiertDurch As String
            Get
                Return _mutiertDurch
            End Get
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Fields start as empty strings and zeros, which the checks and defaults in Save rely on.
        ''' </summary>
        Public Sub New()
            ' keine Aktion
        End Sub

        ''' <summary>
        ''' Friend means only code in this assembly, such as Items.Read, can build an item from a
        ''' row.
        ''' </summary>
        Friend Sub New(ByVal dr As DataRow)
            Me.CollectData(dr)
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Copies an Inventar row into the fields. Every column named here must exist in the row,
        ''' which Items.Read provides by selecting *. WWERT feeds the Verkehrswert and VWERT the
        ''' Versicherungswert. Numeric columns that fail the check keep their default of 0.
        ''' </summary>
        Private Sub CollectData(ByVal dr As DataRow)
            _areaID = Runtime.Check.IsVar(dr("AREAID"))
            _id = Runtime.Check.IsVar(dr("ID"))
            _znr = Runtime.Check.IsVar(dr("ZNR"))

            _bez = Runtime.Check.IsVar(dr("BEZ"))
            _inventarTYP = 0
            If Runtime.Check.IsInteger(dr("TYP")) Then
                _inventarTYP = CInt(dr("TYP"))
            End If
            _gruppe = Runtime.Check.IsVar(dr("GRUPPE"))
            _standort = Runtime.Check.IsVar(dr("STANDORT"))
            _anschaffungsDatum = Runtime.Check.IsVar(dr("EINGANG"))
            If Runtime.Check.IsDouble(dr("AWERT")) Then
                _anschaffungsWert = CDbl(dr("AWERT"))
            End If
            If Runtime.Check.IsDouble(dr("WWERT")) Then
                _verkehrsWert = CDbl(dr("WWERT"))
            End If
            If Runtime.Check.IsDouble(dr("VWERT")) Then
                _versicherungsWert = CDbl(dr("VWERT"))
            End If
            If Runtime.Check.IsDouble(dr("BWERT")) Then
                _bilanzwert = CDbl(dr("BWERT"))
            End If
            _versicherung = Runtime.Check.IsVar(dr("VERS"))
            _versicherungsNr = Runtime.Check.IsVar(dr("VERSNR"))
            _klasse = Runtime.Check.IsVar(dr("KLASSE"))
            _kategorie1 = Runtime.Check.IsVar(dr("KATEGORIE"))
            _koreKonto = Runtime.Check.IsVar(dr("KOST"))
            _lieferant = Runtime.Check.IsVar(dr("LIEFERANT"))
            _konto = Runtime.Check.IsVar(dr("KONTO"))
            _bilanzierungPer = Runtime.Check.IsVar(dr("BPER"))
            _ersteAbschreibungPer = Runtime.Check.IsVar(dr("APER"))
            _notiz = Runtime.Check.IsVar(dr("NOTIZ"))
            _parzelleID = Runtime.Check.IsVar(dr("PARZNR"))
            _gebäudeID = Runtime.Check.IsVar(dr("GEBID"))
            _gebäudeVersNr = Runtime.Check.IsVar(dr("GEBNR"))
            _hauptGruppe = Runtime.Check.IsVar(dr("HAUPTGRUPPE"))
            If Runtime.Check.IsDouble(dr("GRDM2")) Then
                _grundstückFläche = CDbl(dr("GRDM2"))
            End If
            If Runtime.Check.IsDouble(dr("GRDPREIS")) Then
                _grundstückPreisProM2 = CDbl(dr("GRDPREIS"))
            End If
            If Runtime.Check.IsDouble(dr("MENGE")) Then
                _menge = CDbl(dr("MENGE"))
            End If
            _einheit = Runtime.Check.IsVar(dr("ME"))
            If Runtime.Check.IsDouble(dr("PREIS")) Then
                _preis = CDbl(dr("PREIS"))
            End If
            _desaktiviertPer = Runtime.Check.IsVar(dr("ABGANG"))
            If Runtime.Check.IsDouble(dr("BEITRAG")) Then
                _beiträge = CDbl(dr("BEITRAG"))
            End If
            If Runtime.Check.IsDouble(dr("INSTALLATION")) Then
                _installationsKosten = CDbl(dr("INSTALLATION"))
            End If
            _mutiertAm = Runtime.Check.IsVar(dr("MDATUM"))
            _mutiertDurch = Runtime.Check.IsVar(dr("BENUTZER"))
        End Sub

        ''' <summary>
        ''' Writes the item to Inventar and returns an error text or "". With BucheAnlagenzugang, a
        ''' type 1 or 7 position also gets its AZ Zugang booking created, or rewritten while nothing
        ''' else is booked; other types lose their AZ booking. pCheckGebäudeNr re-resolves the
        ''' building and parcel from the building number. The defaults below change the fields in
        ''' place.
        ''' </summary>
        Public Function Save(ByVal BucheAnlagenzugang As Boolean,
                             ByVal pCheckGebäudeNr As Boolean,
                             ByVal benutzerID As String,
                             ByVal connectString As String) As String

            ' The three key parts are required. An empty one returns before any default is applied
            ' or anything is written.
            If _areaID.Length = 0 Then Return "AREAID nicht definiert"
            If _id.Length = 0 Then Return "ID nicht definiert"
            If _znr.Length = 0 Then Return "_ZNR nicht definiert"
            _znr = _znr.PadLeft(3, CChar("0"))

            ' A missing description falls back to the ID.
            If _bez.Length = 0 Then _bez = _id

            If Runtime.Check.IsDate(_anschaffungsDatum) Then
                _anschaffungsDatum = CDate(_anschaffungsDatum).ToString("dd.MM.yyyy")
            End If

            ' The defaults cascade. BilanzierungPer takes the normalised acquisition date.
            ' ErsteAbschreibungPer then takes BilanzierungPer, except when a Zugang is booked for
            ' type 1 or 7, where the block further down sets it to the end of the following year.
            If _bilanzierungPer.Length = 0 Then
                _bilanzierungPer = _anschaffungsDatum
            End If

            If _ersteAbschreibungPer.Length = 0 AndAlso Not (BucheAnlagenzugang AndAlso Saldoführung) Then
                _ersteAbschreibungPer = _bilanzierungPer
            End If
            ' A Verkehrswert of exactly 0 counts as unset and is replaced by the acquisition
            ' value.
            If _verkehrsWert = 0.0 Then _verkehrsWert = _anschaffungsWert

            ' NOTIZ is cut to 255 characters before storage.
            If _notiz.Length > 255 Then
                _notiz = _notiz.Substring(0, 255)
            End If

            ' With the check requested and a building number present, the stored GebäudeID and
            ' parcel are replaced by the ones found for that number. A number that does not
            ' resolve aborts the save before any write.
            If pCheckGebäudeNr = True _
            And _gebäudeVersNr.Length <> 0 Then
                _gebäudeID = Karteien.Gebäude.GetIdByGebäudeNr(_gebäudeVersNr, String.Empty, String.Empty, connectString)
                If _gebäudeID.Length <> 0 Then
                    _parzelleID = Karteien.Gebäude.ParzelleID(_gebäudeID, connectString)
                Else
                    Return "GEBID konnte nicht eindeutig ermittelt werden. Gebäude-Nr. " & _gebäudeVersNr & " mehrfach vorhanden."
                End If
            End If

            Dim strError As String = String.Empty

            ' The key arrays identify the row by AREAID, ID and ZNR. lwField and lwFieldValue are
            ' parallel arrays of 36 entries. A new column needs the ReDim bound raised and the
            ' same index used in both arrays.
            Dim lwKey(2) As String
            Dim lwValue(2) As String
            Dim lwField() As String
            Dim lwFieldValue() As String

            lwKey(0) = DefTbl.AREAID
            lwKey(1) = DefTbl.ID
            lwKey(2) = DefTbl.ZNR

            lwValue(0) = _areaID
            lwValue(1) = _id
            lwValue(2) = _znr

            ReDim lwField(35)
            ReDim lwFieldValue(35)
            lwField(0) = DefTbl.AREAID
            lwField(1) = DefTbl.ID
            lwField(2) = DefTbl.ZNR
            lwField(3) = DefTbl.BEZ
            lwField(4) = DefTbl.GRUPPE
            lwField(5) = DefTbl.STANDORT
            lwField(6) = DefTbl.EINGANG
            lwField(7) = DefTbl.AWERT
            lwField(8) = DefTbl.WWERT
            lwField(9) = DefTbl.VWERT
            lwField(10) = "VERS"
            lwField(11) = "VERSNR"
            lwField(12) = DefTbl.KLASSE
            lwField(13) = DefTbl.KOST
            lwField(14) = DefTbl.BWERT
            lwField(15) = "BPER"  'Bilanzierung per
            lwField(16) = DefTbl.APER  'Erste Abschreibungszeitpunkt

            lwField(17) = DefTbl.SALDO
            lwField(18) = "GRDM2"
            lwField(19) = "GRDPREIS"
            lwField(20) = DefTbl.GRDWERT
            lwField(21) = DefTbl.TYP
            lwField(22) = DefTbl.KONTO
            lwField(23) = "LIEFERANT"
            lwField(24) = DefTbl.MENGE
            lwField(25) = "ME"
            lwField(26) = "PREIS"
            lwField(27) = DefTbl.ABGANG
            lwField(28) = "BEITRAG"
            lwField(29) = DefTbl.HAUPTGRUPPE
            lwField(30) = "INSTALLATION"
            lwField(31) = "NOTIZ"
            lwField(32) = "ABGJAHR"
            lwField(33) = DefTbl.PARZNR
            lwField(34) = DefTbl.GEBID
            lwField(35) = DefTbl.GEBNR

            lwFieldValue(0) = _areaID
            lwFieldValue(1) = _id
            lwFieldValue(2) = _znr
            lwFieldValue(3) = _bez
            lwFieldValue(4) = _gruppe
            lwFieldValue(5) = _standort
            lwFieldValue(6) = _anschaffungsDatum
            lwFieldValue(7) = _anschaffungsWert.ToString
            lwFieldValue(8) = _verkehrsWert.ToString
            lwFieldValue(9) = _versicherungsWert.ToString
            lwFieldValue(10) = _versicherung
            lwFieldValue(11) = _versicherungsNr

            ' This block must run before lwFieldValue(15) and (16) are filled, because it may
            ' change BilanzierungPer and ErsteAbschreibungPer. Example: BilanzierungPer 15.03.2020
            ' with no valid first depreciation date gives ErsteAbschreibungPer formatted from
            ' "31.12.2021".
            If (BucheAnlagenzugang) Then
                If (_inventarTYP = TYP.MitSaldoführung Or _inventarTYP = TYP.Investitionseinnahme) Then
                    ' Bilanzierung per immer setzen (Wert vom User übernehmen)
                    If (Runtime.Check.IsDate(_bilanzierungPer) = False) Then
                        _bilanzierungPer = _anschaffungsDatum
                    End If

                    ' Erste Abschreibung, wenn noch nicht definiert.
                    If (Runtime.Check.IsDate(_ersteAbschreibungPer) = False) AndAlso Runtime.Check.IsDate(_bilanzierungPer) Then
                        Dim bilanzierungPer_Date As Date = CDate(_bilanzierungPer)
                        _ersteAbschreibungPer = FormatDate(String.Concat("31.12.", (bilanzierungPer_Date.Year + 1).ToString), "")
                    End If
                End If
            End If

            lwFieldValue(12) = _klasse
            lwFieldValue(13) = _koreKonto
            lwFieldValue(14) = _bilanzwert.ToString
            lwFieldValue(15) = _bilanzierungPer
            lwFieldValue(16) = _ersteAbschreibungPer
            lwFieldValue(17) = "0"
            ' SALDO is '1' for types 1 and 7 and '0' otherwise. Kontierung.ToTable without an
            ' asset ID selects only SALDO '1' rows.
            If _inventarTYP = TYP.MitSaldoführung Or _inventarTYP = TYP.Investitionseinnahme Then lwFieldValue(17) = "1"
            lwFieldValue(18) = _grundstückFläche.ToString
            lwFieldValue(19) = _grundstückPreisProM2.ToString
            ' GRDWERT is derived here with the same product that GrundstückWert returns, so it
            ' always matches area times price.
            lwFieldValue(20) = (_grundstückFläche * _grundstückPreisProM2).ToString
            lwFieldValue(21) = _inventarTYP.ToString
            lwFieldValue(22) = _konto
            lwFieldValue(23) = _lieferant
            lwFieldValue(24) = _menge.ToString
            lwFieldValue(25) = _einheit
            lwFieldValue(26) = _preis.ToString
            lwFieldValue(27) = _desaktiviertPer
            lwFieldValue(28) = _beiträge.ToString
            lwFieldValue(29) = _hauptGruppe
            lwFieldValue(30) = _installationsKosten.ToString
            lwFieldValue(31) = _notiz

            ' ABGJAHR holds the year of the disposal date, for example "2024" for 30.06.2024. It
            ' is '-' when ABGANG is not a date, such as the '-' that SetStatus writes on
            ' reactivation.
            lwFieldValue(32) = "-"
            If Runtime.Check.IsDate(_desaktiviertPer) Then
                lwFieldValue(32) = CDate(_desaktiviertPer).ToString("yyyy")
            End If

            lwFieldValue(33) = _parzelleID
            lwFieldValue(34) = _gebäudeID
            lwFieldValue(35) = _gebäudeVersNr

            ' When Db.RecIsAdded returns True the row goes through RecEdit, otherwise through
            ' RecAdd. An edit error returns at once, and an add error returns through the check
            ' below.
            If Db.RecIsAdded(cTableName, lwKey, lwValue, connectString, Nothing) = True Then
                strError = Db.RecEdit(cTableName,
                                      lwField, lwFieldValue, lwKey, lwValue,
                                      benutzerID,
                                      connectString,
                                      False)
                If strError.Length <> 0 Then
                    Return strError
                End If
            Else
                strError = Db.RecAdd(cTableName, lwField, lwFieldValue, benutzerID, connectString, False)
            End If

            If strError.Length <> 0 Then
                Return strError
            End If

            '### Anlagenzugang buchen
            If BucheAnlagenzugang = True Then
                '  1 = Anlage mit Saldoführung
                '  7 = Investitionseinnahme
                If _inventarTYP = TYP.MitSaldoführung _
                Or _inventarTYP = TYP.Investitionseinnahme Then
                    'nur buchen, wenn noch nicht gebucht, sonst Buchwert aktualisieren
                    If Anlage.HasAnlageZugang(_id, _znr, _areaID, connectString) = False Then

                        ' BilanzierungPer in or after iFirstYearHRM2 selects Kategorie1. Anything
                        ' earlier, or an invalid date, selects Klasse1. The flag reaches
                        ' Kontierung.CollectData, where it chooses NDAUERHRM2 as the useful life.
                        Dim useSchemaEntreprise As Boolean = False
                        If Runtime.Check.IsDate(_bilanzierungPer) Then
                            If Convert.ToDateTime(_bilanzierungPer).Year >= iFirstYearHRM2 Then
                                useSchemaEntreprise = True
                            End If
                        End If

                        Dim ConfItem As Kontierung.Item = Nothing
                        Dim objKontierung As New Kontierung(_areaID, connectString)
                        If useSchemaEntreprise Then
                            ConfItem = objKontierung.Kategorie1("AZ", _id, _znr)
                        Else
                            ConfItem = objKontierung.Klasse1("AZ", _id, _znr)
                        End If

                        ' Nothing means the Kontierung query did not return exactly one row for
                        ' this position. One example is a KLASSE with no InventarKlasse entry in
                        ' the area, which the inner join drops.
                        If ConfItem Is Nothing Then
                            Return "Die Kontierungstabelle konnte nicht korrekt aufbereitet werden. Aktion abgebrochen."
                        End If

                        'Nicht kontierte Klassen nicht buchen
                        If ConfItem.Sollkonto.Length <> 0 Then
                            ' The AZ booking amount is the balance value. The debit is the
                            ' position's inventory account and the credit is the class account
                            ' that ToTable selects for AZ (KONTO1). The booking is saved with
                            ' Verbucht "J".
                            Dim objBuchung As New Buchung.Item
                            objBuchung.BuchungsID = String.Empty
                            objBuchung.BuchungsTYP = "AZ"
                            objBuchung.BuchungsDatum = _bilanzierungPer
                            objBuchung.AreaID = _areaID
                            objBuchung.InventarNR = _id
                            objBuchung.InventarZNR = _znr
                            objBuchung.Betrag = _bilanzwert
                            'Bestandeskonto
                            objBuchung.KontoSoll = _konto
                            objBuchung.KontoHaben = ConfItem.Sollkonto

                            objBuchung.Kostenstelle = _koreKonto
                            objBuchung.BuchungsText = String.Concat("Anlagezugang ", _bez)
                            objBuchung.Verbucht = "J"

                            strError = objBuchung.Save(benutzerID, connectString)
                            If strError.Length <> 0 Then
                                Return strError
                            End If
                        End If
                    Else
                        ' An existing AZ booking is rewritten only while no other booking exists.
                        ' Once other entries are booked, later saves no longer change its amount,
                        ' account or date. DATSORT and JAHR are derived from the same
                        ' BilanzierungPer, so sorting and yearly sums follow the new date.
                        If Anlage.HasBuchungen(_id, _znr, _areaID, connectString) = False Then
                            Dim strSql As String = "UPDATE InventarBuch"
                            strSql &= " SET KONTO='" & _konto & "'"
                            strSql &= ", BETRAG=" & _bilanzwert.ToString
                            strSql &= ", BUCHDT='" & _bilanzierungPer & "'"
                            strSql &= ", DATSORT='" & ConvDatum(_bilanzierungPer, True) & "'"
                            strSql &= ", JAHR='" & Runtime.Extrakt.Datum(_bilanzierungPer, "y") & "'"

                            strSql &= " WHERE ANLAGE='" & _id & "'"
                            strSql &= " AND ZNR='" & _znr & "'"
                            strSql &= " AND AREAID='" & _areaID & "'"

                            strSql &= " AND TYP='AZ'"
                            strError = Db.DbsExecuteNoneQuery(strSql, connectString)
                            If strError.Length <> 0 Then
                                Return strError
                            End If
                        End If
                    End If
                Else
                    ' kein Anlagezugang: vorhandene Zugangsbuchung entfernen
                    Dim strSql As String = "DELETE FROM InventarBuch"
                    ' This branch runs only when BucheAnlagenzugang is set. Saving a type other
                    ' than 1 or 7 with that flag removes the position's AZ rows and leaves its
                    ' other bookings. Without the flag, no booking is touched.
                    strSql &= " WHERE ANLAGE='" & _id & "'"
                    strSql &= " AND ZNR='" & _znr & "'"
                    strSql &= " AND AREAID='" & _areaID & "'"

                    strSql &= " AND TYP='AZ'"
                    strError = Db.DbsExecuteNoneQuery(strSql, connectString)
                    If strError.Length <> 0 Then
                        Return strError
                    End If
                End If
            End If
            Return String.Empty
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Typed list over CollectionBase. The indexer casts each element to Item. Add is Friend, so
    ''' outside code can read and replace entries but only this assembly can append.
    ''' </summary>
    Public Class ItemsCollection
        Inherits CollectionBase
        Default Public Property Item(ByVal index As Integer) As Item
            Get
                Return DirectCast(MyBase.List(index), Item)
            End Get
            Set(ByVal value As Item)
                MyBase.List(index) = value
            End Set
        End Property

        Friend Function Add(ByVal value As Item) As Integer
            Return MyBase.List.Add(value)
        End Function
    End Class

    ''' <summary>
    ''' Read appends to the existing collection, so calling it twice on one instance accumulates
    ''' rows.
    ''' </summary>
    Public Class Items
        Private _items As ItemsCollection 'output

        Public Property List As ItemsCollection
            Get
                Return _items
            End Get
            Set(value As ItemsCollection)
                _items = value
            End Set
        End Property

        Public Sub New()
            _items = New ItemsCollection
        End Sub

        ''' <summary>
        ''' The filter becomes a raw WHERE clause and the sort an ORDER BY, which defaults to
        ''' ID,ZNR. Unlike the shared reads of Anlage, no LC condition is added, so callers include
        ''' one when needed. A Nothing table leaves the list unchanged.
        ''' </summary>
        Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
            Dim tb As DataTable
            Dim strOrder As String = sortExpression
            If strOrder.Length = 0 Then
                strOrder = "ID,ZNR"
            End If

            Dim strSql As String = "SELECT * FROM Inventar"
            If filterExpression.Length <> 0 Then
                strSql &= " WHERE " & filterExpression
            End If
            strSql &= " ORDER BY " & strOrder
            tb = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)
            If tb IsNot Nothing Then
                Dim r As DataRow
                Dim a As Anlage.Item
                For Each r In tb.Rows
                    a = New Anlage.Item(r)
                    List.Add(a)
                Next
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Account assignment for one area. It joins an Inventar position with its InventarKlasse row
    ''' and turns the result into an Item holding accounts, depreciation method and rate, useful
    ''' life and interest settings for one booking type. The area and connection are fixed at
    ''' construction and used by every query.
    ''' </summary>
    Public Class Kontierung
        Private mConnectString As String
        Private mAreaID As String

        ''' <summary>
        ''' Fields keep their defaults (empty text, 0, False) when the row has no usable value.
        ''' </summary>
        Public Class Item
            Public Sollkonto As String = String.Empty
            Public Gegenkonto As String = String.Empty
            Public Bestandeskonto As String = String.Empty
            Public Kostenstelle1 As String = String.Empty
            Public AbschreibungsMethode As String = String.Empty
            Public AbschreibungsSatz As Double = 0.0
            Public Nutzungsdauer As Integer = 0

            Public ZinsKonto As String = String.Empty
            Public ZinsGegenkonto As String = String.Empty
            Public ZinsMethode As Integer = 0
            Public Zinssatz1 As Double = 0.0

            Public KontoÜberabschreibung As String = String.Empty
            Public AbschreibungUnterNull As Boolean = False
        End Class

        Public Sub New(ByVal strAreaID As String,
                       ByVal connectString As String)
            mAreaID = strAreaID
            mConnectString = connectString
        End Sub

        Public Function Klasse1(ByVal buchungsTyp As String,
                                ByVal strAnlageID As String,
                                ByVal strAnlageZNR As String) As Item

            ' Passes useSchemaHRM2 False, so the useful life comes from NDAUER only.
            Dim objItem As Item = CollectItem(buchungsTyp, strAnlageID, strAnlageZNR, False)
            Return objItem
        End Function

        Public Function Kategorie1(ByVal buchungsTyp As String,
                                   ByVal strAnlageID As String,
                                   ByVal strAnlageZNR As String) As Item

            ' Passes useSchemaHRM2 True, so an integer NDAUERHRM2 takes precedence over NDAUER.
            ' This is the only difference from Klasse1.
            Dim objItem As Item = CollectItem(buchungsTyp, strAnlageID, strAnlageZNR, True)
            Return objItem
        End Function

        ''' <summary>
        ''' Runs ToTable for one position and builds an Item only from exactly one row; zero or
        ''' several rows return Nothing. No account table is passed to CollectData here. For AK, the
        ''' counter-accounts of the cost and interest accounts are therefore fetched afterwards
        ''' through Karteien.Finanzkonto.GegenKonto.
        ''' </summary>
        Private Function CollectItem(ByVal buchungsTyp As String,
                                     ByVal strAnlageID As String,
                                     ByVal strAnlageZNR As String,
                                     ByVal useSchemaHRM2 As Boolean) As Item

            Dim dt As DataTable = ToTable(buchungsTyp, strAnlageID, strAnlageZNR)
            If dt IsNot Nothing Then
                If dt.Rows.Count = 1 Then
                    Dim objItem As Item = CollectData(buchungsTyp, useSchemaHRM2, dt.Rows(0), Nothing)

                    If buchungsTyp = "AF" Then
                        'Nichts
                    ElseIf buchungsTyp = "AK" Then
                        objItem.Gegenkonto = Karteien.Finanzkonto.GegenKonto(objItem.Sollkonto, mConnectString)
                        objItem.ZinsGegenkonto = Karteien.Finanzkonto.GegenKonto(objItem.ZinsKonto, mConnectString)
                    End If
                    Return objItem
                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Shared, so batch callers can build items from ToTable rows without an instance.
        ''' abfrageFinanzkonten, when given, is a table with ID and FIBUKTO columns that maps
        ''' accounts to their financial accounts in memory. A Nothing row returns an item with all
        ''' defaults.
        ''' </summary>
        Public Shared Function CollectData(ByVal buchungsTyp As String,
                                           ByVal useSchemaHRM2 As Boolean,
                                           ByVal dr As DataRow,
                                           Optional ByVal abfrageFinanzkonten As DataTable = Nothing) As Kontierung.Item

            Dim objItem As New Item

            If dr IsNot Nothing Then
                objItem.Bestandeskonto = Runtime.Check.IsVar(dr.Item("BESTANDESKONTO"))
                objItem.Kostenstelle1 = Runtime.Check.IsVar(dr.Item("KOST"))

                objItem.Sollkonto = Runtime.Check.IsVar(dr.Item("KONTO"))
                ' For AF the counter-account is the position's own inventory account. Other types
                ' take it from the account table when one is supplied.
                If buchungsTyp = "AF" Then
                    objItem.Gegenkonto = objItem.Bestandeskonto
                Else
                    If abfrageFinanzkonten IsNot Nothing Then
                        Dim strFilter As String = "ID='" & objItem.Sollkonto & "'"
                        Dim drFk() As DataRow = abfrageFinanzkonten.Select(strFilter)
                        If drFk.Length <> 0 Then
                            objItem.Gegenkonto = Runtime.Check.IsVar(drFk(0)("FIBUKTO"))
                        End If
                        strFilter = "ID='" & objItem.ZinsKonto & "'"
                        drFk = abfrageFinanzkonten.Select(strFilter)
                        If drFk.Length <> 0 Then
                            objItem.ZinsKonto = Runtime.Check.IsVar(drFk(0)("FIBUKTO"))
                        End If
                    End If
                End If
                objItem.AbschreibungsMethode = Runtime.Check.IsVar(dr.Item("AART"))
                ' An empty method is stored as "0".
                If objItem.AbschreibungsMethode.Length = 0 Then objItem.AbschreibungsMethode = "0"

                'Nutzungsdauer
                Dim nutzungsdauer As Integer = 0
                If Runtime.Check.IsInteger(dr.Item("NDAUER")) Then
                    nutzungsdauer = CInt(dr("NDAUER"))
                End If

                ' Anlagen per Jahr>=2019. Nutzungsdauer aus dem Feld NDAUERHRM2 in der Abfrage entnehmen.
                If useSchemaHRM2 = True AndAlso Runtime.Check.IsInteger(dr.Item("NDAUERHRM2")) Then
                    objItem.Nutzungsdauer = CInt(dr("NDAUERHRM2"))
                End If

                ' NDAUER is the fallback whenever no HRM2 value was taken or that value is 0.
                ' Example: NDAUER 10 and NDAUERHRM2 8 give 8 with the flag and 10 without.
                If objItem.Nutzungsdauer = 0 Then
                    objItem.Nutzungsdauer = nutzungsdauer
                End If

                ' The rate columns match what ToTable selects per type. FSATZ exists only for AF.
                ' KSATZ, KONTO4, ZINSMETHODE and ZSATZ exist only for AK.
                If buchungsTyp = "AF" Then
                    If Runtime.Check.IsDouble(dr.Item("FSATZ")) Then
                        objItem.AbschreibungsSatz = CDbl(dr.Item("FSATZ"))
                    End If

                ElseIf buchungsTyp = "AK" Then
                    If Runtime.Check.IsDouble(dr.Item("KSATZ")) Then
                        objItem.AbschreibungsSatz = CDbl(dr.Item("KSATZ"))
                    End If
                    objItem.ZinsKonto = Runtime.Check.IsVar(dr.Item("KONTO4"))
                    If abfrageFinanzkonten IsNot Nothing Then
                        Dim strFilter As String = "ID='" & objItem.ZinsKonto & "'"
                        Dim drFk() As DataRow = abfrageFinanzkonten.Select(strFilter)
                        If drFk.Length <> 0 Then
                            objItem.ZinsGegenkonto = Runtime.Check.IsVar(drFk(0)("FIBUKTO"))
                        End If
                    End If
                    If Runtime.Check.IsInteger(dr.Item("ZINSMETHODE")) Then
                        objItem.ZinsMethode = CInt(dr.Item("ZINSMETHODE"))
                    End If
                    If Runtime.Check.IsDouble(dr.Item("ZSATZ")) Then
                        objItem.Zinssatz1 = CDbl(dr.Item("ZSATZ"))
                    End If
                End If
                objItem.KontoÜberabschreibung = Runtime.Check.IsVar(dr.Item("KONTO5"))
                ' Only the exact text "1" enables depreciation below zero.
                If Runtime.Check.IsVar(dr.Item("RWUNTERNULL")) = "1" Then
                    objItem.AbschreibungUnterNull = True
                End If
            End If
            Return objItem
        End Function

        ''' <summary>
        ''' Queries the Inventar–InventarKlasse join for the area. Without an asset ID it returns
        ''' every SALDO '1' position with extra value columns, ordered by ID and ZNR. With an ID it
        ''' returns only the named position. The booking type decides which class account is exposed
        ''' as KONTO.
        ''' </summary>
        Public Function ToTable(ByVal buchungsTyp As String,
                                Optional ByVal strAnlageID As String = "",
                                Optional ByVal strAnlageZNR As String = "") As DataTable

            'KONTO
            Dim strDefKto As String = "KONTO2"

            ' AZ, AR, WA, WB, XA, XB, RA and PA use KONTO1. AK, KA and KS use KONTO3. Any other
            ' type, such as AF or AS, keeps KONTO2. Example: "KS" yields InventarKlasse.KONTO3 AS
            ' KONTO.
            If buchungsTyp = "AZ" Or buchungsTyp = "AR" _
            Or buchungsTyp = "WA" Or buchungsTyp = "WB" _
            Or buchungsTyp = "XA" Or buchungsTyp = "XB" Then
                strDefKto = "KONTO1"
            ElseIf buchungsTyp = "RA" Or buchungsTyp = "PA" Then
                strDefKto = "KONTO1"
            ElseIf buchungsTyp = "AK" Or buchungsTyp = "KA" _
            Or buchungsTyp = "KS" Then
                strDefKto = "KONTO3"
            End If

            Dim strSql As String = "SELECT Inventar.ID"
            strSql &= ", Inventar.ZNR"
            strSql &= ", Inventar.KOST"
            strSql &= ", Inventar.KLASSE"

            ' The position's own account is aliased BESTANDESKONTO so it does not clash with the
            ' class account aliased KONTO. CollectData reads both by these names.
            strSql &= ", Inventar.KONTO AS BESTANDESKONTO"

            If strAnlageID.Length = 0 Then
                strSql &= ", Inventar.TYP"
                strSql &= ", Inventar.APER"
                strSql &= ", Inventar.ABGANG"
                strSql &= ", Inventar.BWERT"
                strSql &= ", Inventar.AWERT"
                strSql &= ", Inventar.GRDWERT"
            End If

            strSql &= ", InventarKlasse." & strDefKto & " AS KONTO"
            strSql &= ", InventarKlasse.AART"

            If buchungsTyp = "AF" Then
                strSql &= ", InventarKlasse.FSATZ"
            ElseIf buchungsTyp = "AK" Then
                strSql &= ", InventarKlasse.KSATZ"
                strSql &= ", InventarKlasse.KONTO4"
                strSql &= ", InventarKlasse.ZINSMETHODE"
                strSql &= ", InventarKlasse.ZSATZ"
            End If
            strSql &= ", InventarKlasse.NDAUER"
            strSql &= ", InventarKlasse.NDAUERHRM2"
            strSql &= ", InventarKlasse.RWUNTERNULL"
            strSql &= ", InventarKlasse.KONTO5"

            strSql &= " FROM Inventar"

            ' Inner join: a position whose KLASSE has no class row in the same area is missing
            ' from the result.
            strSql &= " INNER JOIN InventarKlasse ON ("
            strSql &= "Inventar.AREAID=InventarKlasse.AREAID"
            strSql &= " AND Inventar.KLASSE=InventarKlasse.ID)"

            strSql &= " WHERE Inventar.AREAID='" & mAreaID & "'"

            ' The SALDO filter applies only to the batch read. A named position is returned
            ' whatever its type.
            If strAnlageID.Length = 0 Then
                strSql &= " AND Inventar.SALDO='1'"
                strSql &= " ORDER BY Inventar.ID, Inventar.ZNR"
            Else
                strSql &= " AND Inventar.ID='" & strAnlageID & "'"
                strSql &= " AND Inventar.ZNR='" & strAnlageZNR & "'"
            End If

            Dim dt As DataTable
            dt = Db.GetDataTable(strSql, mConnectString, Db.ConnectionType.Missing)
            Return dt
        End Function

    End Class

#End Region

End Class
End Namespace
