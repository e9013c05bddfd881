' Keeps the dwelling records of a building register: code constants and pick lists for the user
' interface, SQL reads and writes against the Wohnung table, and an object model of Item, Items
' and ItemsCollection. A record travels from Items.Read, which joins Wohnung with Gebaeude and
' GebEingang, through Item.CollectData into an Item, and back out through Item.Save, which hands
' column and value arrays to DataLayer.UpdateRow. Several operations also touch the BauDwelling
' table, where the same dwelling is keyed by WHGID instead of ID. Rows are removed softly by
' setting LC to 'J', and many reads and updates add LC<>'J' so those rows are skipped. Every
' database call passes the shared provider type pt.
Imports gecko.runtime

Namespace Karteien
Public Class Wohnung
#Region "DbDefinition"
    ''' <summary>
    ''' Rent-type codes stored in KOSTENMIETE; "0" doubles as the empty choice in Kostenmieten1 and
    ''' as the value Save and CollectData fall back to.
    ''' </summary>
    Public Structure Kostenmiete
        ''' <summary>
        ''' A Visual Basic Structure must declare at least one instance member, so this field lets
        ''' the structure serve purely as a holder of constants.
        ''' </summary>
        Public Dummy As String
        Public Const Keine As String = "0"
        Public Const b As String = "1"
        Public Const WEG As String = "2"
        Public Const WFG As String = "3"
    End Structure

    ''' <summary>
    ''' Dwelling status codes stored in WSTAT; Aufgehoben, NichtRealisiert and Annulliert are the
    ''' three codes listed in inRangeWohnungNotExisting and are dropped by GetItems.
    ''' </summary>
    Structure Status
        Public Dummy As String
        Public Const Projektiert As String = "3001"
        Public Const Bewilligt As String = "3002"
        Public Const InBau As String = "3003"
        Public Const Bestehend As String = "3004"
        Public Const NichtNutzbar As String = "3005"
        Public Const Aufgehoben As String = "3007"
        Public Const NichtRealisiert As String = "3008"
        Public Const Annulliert As String = "3009"
    End Structure

    ''' <summary>
    ''' Codes stored in WKCHE and offered by Kocdalvetotungen.
    ''' </summary>
    Public Structure Kocdalvetotung
        Public Dummy As String
        Public Const Keine As String = "7300"
        Public Const Küche As String = "7301"
        Public Const Kochnische As String = "7302"
    End Structure

    ''' <summary>
    ''' Codes stored in WNART; BewohntDauernd is not offered by Nutzungsarten and CollectData turns
    ''' it into Erstwohnung on read.
    ''' </summary>
    Public Structure Nutzungsart
        Public Dummy As String
        Public Const Erstwohnung As String = "3010"
        Public Const BewohntDauernd As String = "3015"
        Public Const Zweitwohnung As String = "3020"
        Public Const Zweckentfremdet As String = "3030"
        Public Const Unbewohnbar As String = "3070"
        Public Const ErwerbsOderAusbildungszwecke As String = "3031"
        Public Const Privathaushalt As String = "3032"
        Public Const NichtMeldepflichtigePersonen As String = "3033"
        Public Const Leerstehend As String = "3034"
        Public Const Alpwirtschaftlich As String = "3035"
        Public Const PersonalUnterbringung As String = "3036"
        Public Const Dienstwohnung As String = "3037"
        Public Const Kollektivhaushalt As String = "3038"
    End Structure

    ''' <summary>
    ''' Only the two fixed floor codes are named here; all other floors are a two-character prefix
    ''' followed by a two-digit number, as decoded in StockwerksName.
    ''' </summary>
    Public Structure STWK
        Public Dummy As String
        Public Const Parterre As String = "3100"
        Public Const Maisonnette2 As String = "3300"
    End Structure

    ''' <summary>
    ''' Column names of the Wohnung table, used to build SQL and to index DataRows; the constant
    ''' WNART1 holds the column name "WNART", so the constant name and the column name differ.
    ''' </summary>
    Public Structure DefTbl
        Private Dummy As String
        Public Const ID As String = "ID"
        Public Const GEBID As String = "GEBID"
        Public Const GEBNR As String = "GEBNR"
        Public Const EGID As String = "EGID"
        Public Const EDID As String = "EDID"
        Public Const EINGID As String = "EINGID"
        Public Const EWID As String = "EWID"
        Public Const WHGNR As String = "WHGNR"
        Public Const WSTAT As String = "WSTAT"

        Public Const WSTWK As String = "WSTWK"
        Public Const WSTWKNR As String = "WSTWKNR"

        Public Const WBEZ As String = "WBEZ"
        Public Const WAZIM As String = "WAZIM"
        Public Const WAREA As String = "WAREA"
        Public Const AMTLWHGNR As String = "AMTLWHGNR"
        Public Const WEINR As String = "WEINR"
        Public Const WKCHE As String = "WKCHE"

        Public Const WNART1 As String = "WNART"
        Public Const WNARTSCE As String = "WNARTSCE"
        Public Const WNARTDAT As String = "WNARTDAT"

        Public Const WBAUJ As String = "WBAUJ"
        Public Const WABBJ As String = "WABBJ"
        Public Const GDENR As String = "GDENR"
        Public Const WBAWID As String = "WBAWID"
        Public Const QUELLE As String = "QUELLE"
        Public Const WEXPORT As String = "WEXPORT"
        Public Const KOSTENMIETE As String = "KOSTENMIETE"
        Public Const NETTOMIETZINS As String = "NETTOMIETZINS"
        Public Const VWERT As String = "VWERT"
        Public Const LC As String = "LC"
    End Structure
#End Region

#Region "Consts"
    ''' <summary>
    ''' Width to which apartment numbers are zero-padded so that text sorting matches number order,
    ''' e.g. "5" becomes "005".
    ''' </summary>
    Private Const cLengthWhgNr As Integer = 3
    Private Const mTableName As String = "Wohnung"
#End Region

#Region "Properties and methods"
    ''' <summary>
    ''' Appended directly after NOT IN in GetItems, so it must stay a complete parenthesised SQL
    ''' list; its values match Status.Aufgehoben, Status.NichtRealisiert and Status.Annulliert and
    ''' must be kept in step with them.
    ''' </summary>
    Public Const inRangeWohnungNotExisting As String = "('3007', '3008', '3009')"
    ''' <summary>
    ''' The Kostenmiete codes other than Keine, written as a parenthesised SQL list.
    ''' </summary>
    Public Const inRangeKostenmieten As String = "('1','2','3')"

    ''' <summary>
    ''' Provider type handed to each DataLayer call in this file, fixed to SQL Server.
    ''' </summary>
    Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

    ''' <summary>
    ''' Turns a value into text that can sit between single quotes in a SQL literal: Nothing becomes
    ''' an empty string and each single quote is doubled, so "d'Or" becomes "d''Or".
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Builds the status pick list in display order; without forMerkmalskatalog4 it holds five
    ''' entries, and the flag inserts Bewilligt, NichtNutzbar and NichtRealisiert at their places
    ''' for eight in all.
    ''' </summary>
    Public Shared Function GetStatus(ByVal forMerkmalskatalog4 As Boolean) As ArrayList
        Dim myList As ArrayList = New ArrayList

        myList.Add(New myItems(Wohnung.Status.Projektiert, "Projektiert"))
        If forMerkmalskatalog4 Then
            myList.Add(New myItems(Wohnung.Status.Bewilligt, "Bewilligt"))
        End If
        myList.Add(New myItems(Wohnung.Status.InBau, "Im Bau"))
        myList.Add(New myItems(Wohnung.Status.Bestehend, "Bestehend"))
        If forMerkmalskatalog4 Then
            myList.Add(New myItems(Wohnung.Status.NichtNutzbar, "Nicht nutzbar"))
        End If
        myList.Add(New myItems(Wohnung.Status.Aufgehoben, "Aufgehoben"))
        If forMerkmalskatalog4 Then
            myList.Add(New myItems(Wohnung.Status.NichtRealisiert, "Nicht realisiert"))
        End If
        myList.Add(New myItems(Wohnung.Status.Annulliert, "Annulliert/Ungültig"))

        Return myList
    End Function

    ''' <summary>
    ''' Returns "" for any code not listed, including Nothing; pShortVersion drops the leading
    ''' "Wohnung " part, e.g. "3004" gives "Wohnung bestehend" or just "Bestehend", while Annulliert
    ''' shortens to "Annulliert" without the "/ungültig" part.
    ''' </summary>
    Public Shared ReadOnly Property StatusName(ByVal strCodeStatus As String, Optional pShortVersion As Boolean = False) As String
        Get
            Dim myValue As String = ""

            If strCodeStatus = Wohnung.Status.Projektiert Then
                myValue = "Wohnung projektiert"
                If pShortVersion Then
                    myValue = "Projektiert"
                End If
            ElseIf strCodeStatus = Wohnung.Status.Bewilligt Then
                myValue = "Wohnung bewilligt"
                If pShortVersion Then
                    myValue = "Bewilligt"
                End If
            ElseIf strCodeStatus = Wohnung.Status.InBau Then
                myValue = "Wohnung im Bau"
                If pShortVersion Then
                    myValue = "Im Bau"
                End If
            ElseIf strCodeStatus = Wohnung.Status.Bestehend Then
                myValue = "Wohnung bestehend"
                If pShortVersion Then
                    myValue = "Bestehend"
                End If
            ElseIf strCodeStatus = Wohnung.Status.NichtNutzbar Then
                myValue = "Wohnung nicht nutzbar"
                If pShortVersion Then
                    myValue = "Nicht nutzbar"
                End If
            ElseIf strCodeStatus = Wohnung.Status.Aufgehoben Then
                myValue = "Wohnung aufgehoben"
                If pShortVersion Then
                    myValue = "Aufgehoben"
                End If
            ElseIf strCodeStatus = Wohnung.Status.NichtRealisiert Then
                myValue = "Wohnung nicht realisiert"
                If pShortVersion Then
                    myValue = "Nicht realisiert"
                End If
            ElseIf strCodeStatus = Wohnung.Status.Annulliert Then
                myValue = "Wohnung annulliert/ungültig"
                If pShortVersion Then
                    myValue = "Annulliert"
                End If
            End If

            Return myValue
        End Get
    End Property

    ''' <summary>
    ''' Derives a dwelling status from a building status by matching Gebäude.Status constants; a
    ''' demolished building (Abgebrochen) yields Aufgehoben, and an unmatched building status yields
    ''' "".
    ''' </summary>
    Public Shared ReadOnly Property StatusCd(ByVal gebäudeStatus As String, Optional returnFriendlyName As Boolean = False) As String
        Get
            Dim myValue As String = ""

            If gebäudeStatus = Gebäude.Status.Projektiert Then
                myValue = Wohnung.Status.Projektiert
            ElseIf gebäudeStatus = Gebäude.Status.Bewilligt Then
                myValue = Wohnung.Status.Bewilligt
            ElseIf gebäudeStatus = Gebäude.Status.Inbau Then
                myValue = Wohnung.Status.InBau
            ElseIf gebäudeStatus = Gebäude.Status.Bestehend Then
                myValue = Wohnung.Status.Bestehend
            ElseIf gebäudeStatus = Gebäude.Status.NichtNutzbar Then
                myValue = Wohnung.Status.NichtNutzbar
            ElseIf gebäudeStatus = Gebäude.Status.Abgebrochen Then
                myValue = Wohnung.Status.Aufgehoben
            ElseIf gebäudeStatus = Gebäude.Status.NichtRealisiert Then
                myValue = Wohnung.Status.NichtRealisiert
            ElseIf gebäudeStatus = Gebäude.Status.Annulliert Then
                myValue = Wohnung.Status.Annulliert
            End If

            ' Length is converted to Boolean, so any non-empty code counts as true; the friendly
            ' name is the short StatusName, e.g. a building status Abgebrochen with
            ' returnFriendlyName gives "Aufgehoben".
            If myValue.Length Then
                If returnFriendlyName Then
                    myValue = Wohnung.StatusName(myValue, True)
                End If
            End If

            Return myValue
        End Get
    End Property

    ''' <summary>
    ''' Looks up the dwelling key from building ID, entrance ID and EWID, considering only rows not
    ''' soft-deleted; what comes back when no row matches is decided by
    ''' DataLayer.GetSingleStringValue.
    ''' </summary>
    Public Shared ReadOnly Property ID(ByVal strGebäudeID As String, ByVal strEingangsID As String, ByVal strEWID As String, ByVal connectString As String) As String
        Get
            Dim strSql As String = "SELECT ID FROM Wohnung"
            strSql &= " WHERE GEBID='" & SqlText(strGebäudeID) & "'"
            strSql &= " AND EINGID='" & SqlText(strEingangsID) & "'"
            strSql &= " AND EWID='" & SqlText(strEWID) & "'"
            ' LC='J' is the soft-delete mark that Deaktivieren sets, so deactivated dwellings are
            ' never found by this lookup.
            strSql &= " AND LC<>'J'"

            Dim myValue As String
            myValue = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)

            Return myValue
        End Get
    End Property

    ''' <summary>
    ''' Decodes a four-character floor code by its first two characters and last two digits: "3100"
    ''' gives "Parterre", "3300" gives "Maisonnette", "3102" gives "2. Stockwerk", "3401" and "3201"
    ''' both give "1. Untergeschoss", and "3305" gives "5. Stock Maisonnette". Nothing, other
    ''' lengths and unknown prefixes give "".
    ''' </summary>
    Public Shared ReadOnly Property StockwerksName(ByVal strCodeStockwerk As String) As String
        Get
            Dim strName As String = ""

            If strCodeStockwerk IsNot Nothing Then
                If strCodeStockwerk = "3100" Then
                    strName = "Parterre"
                ElseIf strCodeStockwerk = "3300" Then
                    strName = "Maisonnette"
                ElseIf strCodeStockwerk.Length = 4 Then
                    If strCodeStockwerk.Substring(0, 2) = "31" Then
                        ' CInt drops the leading zero of the two-digit part, so "02" reads as 2;
                        ' the last two characters must be digits, as CInt throws otherwise.
                        strName = CInt(strCodeStockwerk.Substring(2, 2)).ToString & ". Stockwerk"
                    ElseIf strCodeStockwerk.Substring(0, 2) = "34" Then
                        strName = CInt(strCodeStockwerk.Substring(2, 2)).ToString & ". Untergeschoss"
                    ElseIf strCodeStockwerk.Substring(0, 2) = "32" Then
                        strName = CInt(strCodeStockwerk.Substring(2, 2)).ToString & ". Untergeschoss"
                    ElseIf strCodeStockwerk.Substring(0, 2) = "33" Then
                        strName = CInt(strCodeStockwerk.Substring(2, 2)).ToString & ". Stock Maisonnette"
                    End If
                End If
            End If

            Return strName
        End Get
    End Property

    ''' <summary>
    ''' Builds the floor pick list; entries such as "31xx" stand for a whole range whose two-digit
    ''' number is kept apart (see GetStockwerkNr2). The order here must match the indexes returned
    ''' by GetIndexStockwerkAuswahl: with forMerkmalskatalog4 it is "...", Parterre, Maisonnette,
    ''' 31xx, 34xx; without it is "...", Parterre, 31xx, 32xx, Maisonnette, 33xx.
    ''' </summary>
    Public Shared Function GetStockwerke(forMerkmalskatalog4 As Boolean) As ArrayList
        Dim myList As ArrayList = New ArrayList()

        ' The empty code at index 0 is the "nothing chosen" entry; GetIndexStockwerkAuswahl
        ' returns 0 for an empty code to select it.
        myList.Add(New myItems("", "..."))
        myList.Add(New myItems(STWK.Parterre, Wohnung.StockwerksName(STWK.Parterre)))

        If forMerkmalskatalog4 Then

            myList.Add(New myItems(STWK.Maisonnette2, "Mehrgeschossige Wohnung (Maisonnette)"))
            myList.Add(New myItems("31xx", "1. - 99. Stock"))
            myList.Add(New myItems("34xx", "1. - 19. Untergeschoss"))

        Else
            myList.Add(New myItems("31xx", "1. - 49. Stock"))
            myList.Add(New myItems("32xx", "1. - 9. Untergeschoss"))

            myList.Add(New myItems(STWK.Maisonnette2, Wohnung.StockwerksName(STWK.Maisonnette2)))
            myList.Add(New myItems("33xx", "Maisonnette, 1. - 49. Stock"))

        End If
        Return myList
    End Function

    ''' <summary>
    ''' Extracts the two-digit floor number from a range code, e.g. "3102" gives "02". Nothing,
    ''' empty, Parterre and Maisonnette give "" because they carry no separate number.
    ''' </summary>
    Public Shared Function GetStockwerkNr2(code As String) As String
        Dim strNr2 As String = String.Empty

        If code Is Nothing OrElse code.Length = 0 Then
            Return strNr2
        End If

        If code = "3100" Or
           code = "3300" Then
            Return strNr2
        End If

        ' A code shorter than four characters makes Substring throw; the exception is swallowed
        ' and "" is returned, so "31" also gives "".
        Try
            Dim pNr2 As String
            pNr2 = code.Substring(2, 2)
            strNr2 = pNr2
        Catch
            'on error goto next statement
        End Try

        Return strNr2
    End Function

    ''' <summary>
    ''' Maps a floor code to its position in the list built by GetStockwerke with the same flag. The
    ''' code must not be Nothing, since Length is read before any check.
    ''' </summary>
    Public Shared Function GetIndexStockwerkAuswahl(code As String, forMerkmalskatalog4 As Boolean) As Integer
        Dim index As Integer = 0

        If code.Length = 0 Then
            Return index
        End If

        If code = Wohnung.STWK.Parterre Then
            Return 1
        ElseIf code = STWK.Maisonnette2 Then
            If forMerkmalskatalog4 Then
                Return 2
            Else
                Return 4
            End If
        End If

        ' Only the second character decides the range: "3102" gives 3 with forMerkmalskatalog4 and
        ' 2 without, "3401" gives 4 with the flag, "3201" gives 3 and "3305" gives 5 without it.
        ' Any other digit, or a code too short for Substring, ends at 0, the "..." entry.
        Try
            Dim pNr1 As Integer
            pNr1 = CInt(code.Substring(1, 1))
            If forMerkmalskatalog4 Then
                If pNr1 = 1 Then
                    Return 3
                ElseIf pNr1 = 4 Then
                    Return 4
                End If
            Else
                If pNr1 = 1 Then
                    index = 2
                ElseIf pNr1 = 2 Then
                    index = 3
                ElseIf pNr1 = 3 Then
                    index = 5
                End If
            End If
        Catch
            'on error goto next statement
        End Try

        Return index
    End Function
    ''' <summary>
    ''' Kitchen pick list as key/value pairs; the empty key with "..." comes first so nothing is
    ''' chosen by default.
    ''' </summary>
    Public Shared Function Kocdalvetotungen() As List(Of System.Collections.Generic.KeyValuePair(Of String, String))
        Dim m As New List(Of System.Collections.Generic.KeyValuePair(Of String, String))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("", "..."))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Kocdalvetotung.Keine, "Weder Küche noch Kochnische"))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Kocdalvetotung.Küche, "Küche (mind 4 m2)"))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Kocdalvetotung.Kochnische, "Kochnische (unter 4 m2)"))
        Return m
    End Function

    ''' <summary>
    ''' Usage-type pick list with an empty first entry; BewohntDauernd is left out, and Unbewohnbar
    ''' is placed last although its code is not the highest.
    ''' </summary>
    Public Shared Function Nutzungsarten() As List(Of System.Collections.Generic.KeyValuePair(Of String, String))
        Dim m As New List(Of System.Collections.Generic.KeyValuePair(Of String, String))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("", "..."))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Nutzungsart.Erstwohnung, "Erstwohnung (Art. 3 RHG)"))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Nutzungsart.Zweitwohnung, "Zweitwohnung"))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Nutzungsart.Zweckentfremdet, "Zweckentfremdet (anderes als zum Wohnen)"))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Nutzungsart.ErwerbsOderAusbildungszwecke, "Zu Erwerbs- oder Ausbildungszwecken"))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Nutzungsart.Privathaushalt, "Privathaushalt mit Erstwohnung im gleichen Gebäude"))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Nutzungsart.NichtMeldepflichtigePersonen, "Von nicht meldepflichten Personen"))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Nutzungsart.Leerstehend, "Leerstehend seit höstens zwei Jahren"))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Nutzungsart.Alpwirtschaftlich, "Alpwirtschftliche Zwecke"))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Nutzungsart.PersonalUnterbringung, "Unterbringung von Personal"))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Nutzungsart.Dienstwohnung, "Dienstwohnung"))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Nutzungsart.Kollektivhaushalt, "Kollektivhaushalt (Art. 2 RHV)"))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Nutzungsart.Unbewohnbar, "Unbewohnbar"))
        Return m
    End Function

    ''' <summary>
    ''' Rent-type pick list; the placeholder key is "0" rather than "", so a stored
    ''' Kostenmiete.Keine value shows as "...".
    ''' </summary>
    Public Shared Function Kostenmieten1() As List(Of System.Collections.Generic.KeyValuePair(Of String, String))
        Dim m As New List(Of System.Collections.Generic.KeyValuePair(Of String, String))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("0", "..."))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Kostenmiete.b, "Kostenmiete"))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Kostenmiete.WEG, "WEG-Wohnung"))
        m.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Wohnung.Kostenmiete.WFG, "WFG-Wohnung"))
        Return m
    End Function

    ''' <summary>
    ''' Reads WHGNR of one non-deleted dwelling by its ID through the three-argument GetValue.
    ''' </summary>
    Public Shared ReadOnly Property WohnungsNrGecko(ByVal strWohnungID As String, ByVal connectString As String) As String
        Get
            Return GetValue(Wohnung.DefTbl.WHGNR, strWohnungID, connectString)
        End Get
    End Property

    ''' <summary>
    ''' Reads EWID of one non-deleted dwelling by its ID through the three-argument GetValue.
    ''' </summary>
    Public Shared ReadOnly Property EWID(ByVal strWohnungID As String, ByVal connectString As String) As String
        Get
            Return GetValue(Wohnung.DefTbl.EWID, strWohnungID, connectString)
        End Get
    End Property

    ''' <summary>
    ''' The column name is joined into the SQL text without quoting, so only DefTbl constants are
    ''' passed in here; the ID itself goes through SqlText.
    ''' </summary>
    Private Shared Function GetValue(ByVal strColumnBEZ As String, ByVal strWohnungID As String, ByVal connectString As String) As String
        Dim strSql As String = "SELECT " & strColumnBEZ & " FROM Wohnung"
        strSql &= " WHERE ID='" & SqlText(strWohnungID) & "'"
        strSql &= " AND LC<>'J'"

        Dim myValue As String
        myValue = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)

        Return myValue
    End Function

    ''' <summary>
    ''' Reads WEXPORT for the dwelling picked by building ID and apartment number; the four-argument
    ''' GetValue overload is chosen by argument count.
    ''' </summary>
    Public Shared ReadOnly Property DatumPublikation(ByVal strGebäudeID As String, ByVal strWohnungsNr As String, ByVal connectString As String) As String
        Get
            Return GetValue(Wohnung.DefTbl.WEXPORT, strGebäudeID, strWohnungsNr, connectString)
        End Get
    End Property

    ''' <summary>
    ''' Selects by building and apartment number instead of by key; the column name is again placed
    ''' in the SQL unquoted.
    ''' </summary>
    Private Shared Function GetValue(ByVal strColumnBEZ As String, ByVal strGebID As String, ByVal strWohnungsNr As String, ByVal connectString As String) As String
        Dim strSql As String = "SELECT " & strColumnBEZ & " FROM Wohnung"
        strSql &= " WHERE GEBID='" & SqlText(strGebID) & "'"
        strSql &= " AND WHGNR='" & SqlText(strWohnungsNr) & "'"
        strSql &= " AND LC<>'J'"

        Dim myValue As String
        myValue = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)

        Return myValue
    End Function

    ''' <summary>
    ''' Renumbers a dwelling in BauDwelling and then in Wohnung. Returns "" on success, or a German
    ''' message for an empty argument, or the first database error. Arguments must not be Nothing,
    ''' since Length is read directly.
    ''' </summary>
    Public Shared Function SetNewWohnungsNr(ByVal strGebäudeID As String _
                                            , ByVal strWohnungsID As String _
                                            , ByVal strWhgNr_New As String _
                                            , ByVal connectString As String) _
                                            As String
        If strGebäudeID.Length = 0 Then
            Return "GEBID nicht definiert"
        End If

        If strWohnungsID.Length = 0 Then
            Return "ID Wohnung nicht definiert"
        End If

        If strWhgNr_New.Length = 0 Then
            Return "WHGNR neu nicht definiert"
        End If

        ' BauDwelling is processed before Wohnung; an error returns at once, so an update already
        ' made to BauDwelling stays in place.
        Dim myTables() As String = {"BauDwelling", Wohnung.mTableName}

        For i As Integer = 0 To myTables.Length - 1
            ' A table that DataLayer.DbTableExists does not report is skipped without error, so
            ' the method can still succeed when BauDwelling is absent.
            If DataLayer.DbTableExists(myTables(i), connectString, pt, "LC") Then
                Dim strSql As String = "UPDATE " & myTables(i)

                ' The two tables key the dwelling differently: Wohnung by ID, BauDwelling by
                ' WHGID; both also restrict to the building and to rows not soft-deleted.
                If myTables(i) = Wohnung.mTableName Then
                    strSql &= " SET WHGNR='" & SqlText(strWhgNr_New) & "'"
                    strSql &= " WHERE GEBID='" & SqlText(strGebäudeID) & "'"
                    strSql &= " And ID='" & SqlText(strWohnungsID) & "'"
                Else
                    strSql &= " SET WHGNR='" & SqlText(strWhgNr_New) & "'"
                    strSql &= " WHERE GEBID='" & SqlText(strGebäudeID) & "'"
                    strSql &= " And WHGID='" & SqlText(strWohnungsID) & "'"
                End If
                strSql &= " And LC<>'J'"

                Dim opRes As DataLayer.DbOperationResult
                opRes = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                ' ErrorMessage.Length converts to Boolean, so any non-empty message counts as a
                ' failure.
                If opRes.ErrorMessage.Length Then
                    Return opRes.ErrorMessage
                End If
            End If
        Next


        Return ""
    End Function

    ''' <summary>
    ''' Moves a dwelling to another entrance in BauDwelling and Wohnung, setting both EINGID and
    ''' EDID. Returns "" on success or the first message or database error. All string arguments
    ''' must not be Nothing.
    ''' </summary>
    Public Shared Function SetNewEingang(ByVal strGebäudeID As String, ByVal strEingangsID_Bisher As String,
                                         ByVal strWohnungsID As String, ByVal strEingangsID_New As String,
                                         ByVal strEingangsNr_New As String, ByVal strEingangsEDID_New As String,
                                         ByVal connectString As String) As String
        If strGebäudeID.Length = 0 Then
            Return "GEBID nicht definiert"
        End If

        If strEingangsID_Bisher.Length = 0 Then
            Return "EINGID Bisher nicht definiert"
        End If

        If strWohnungsID.Length = 0 Then
            Return "ID Wohnung nicht definiert"
        End If

        If strEingangsNr_New.Length = 0 Then
            Return "EINGNR neu nicht definiert"
        End If

        ' When only the new entrance number is known, the entrance ID is looked up through
        ' GebEingang.GetIdByEingangsNr for this building; an empty result stops the method before
        ' any table is changed.
        If strEingangsID_New.Length = 0 Then
            strEingangsID_New = GebEingang.GetIdByEingangsNr(strGebäudeID, strEingangsNr_New, connectString)
            If strEingangsID_New.Length = 0 Then
                Return "ID des neuen Gebäudeeinganges konnte anhand der Eingangs-Nr. nicht eindeutig ermittelt werden."
            End If
        End If

        ' A missing EDID is read from the new entrance; if that is empty too, "-" is stored, so
        ' EDID is never written blank by this method.
        If strEingangsEDID_New.Length = 0 Then
            strEingangsEDID_New = GebEingang.EDID(strEingangsID_New, connectString)
            If strEingangsEDID_New.Length = 0 Then
                strEingangsEDID_New = "-"
            End If
        End If

        Dim myTables() As String = {"BauDwelling", Wohnung.mTableName}

        ' Same table order as SetNewWohnungsNr; unlike it, these updates carry no building or LC
        ' condition and match on the dwelling key alone.
        For i As Integer = 0 To myTables.Length - 1
            If DataLayer.DbTableExists(myTables(i), connectString, pt, "LC") Then
                Dim strSql As String = "UPDATE " & myTables(i)

                If myTables(i) = Wohnung.mTableName Then
                    strSql &= " SET EINGID='" & SqlText(strEingangsID_New) & "'"
                    strSql &= ", EDID='" & SqlText(strEingangsEDID_New) & "'"
                    strSql &= " WHERE ID='" & SqlText(strWohnungsID) & "'"
                Else
                    strSql &= " SET EINGID='" & SqlText(strEingangsID_New) & "'"
                    strSql &= ", EDID='" & SqlText(strEingangsEDID_New) & "'"
                    strSql &= " WHERE WHGID='" & SqlText(strWohnungsID) & "'"
                End If

                Dim opRes As DataLayer.DbOperationResult
                opRes = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                If opRes.ErrorMessage.Length Then
                    Return opRes.ErrorMessage
                End If
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Reads one dwelling through Items.Read filtered on Wohnung.ID; returns Nothing unless exactly
    ''' one row comes back, which also happens for a soft-deleted dwelling or one whose entrance row
    ''' is missing or deactivated.
    ''' </summary>
    Public Shared Function GetItem(wohnungsId As String, connectString As String) As Item
        Dim filter As String = "Wohnung.ID='" & SqlText(wohnungsId) & "'"
        Dim items As Items = New Items()
        items.Read(filter, "", connectString, False)
        If items IsNot Nothing Then
            If items.List.Count = 1 Then
                Return items.List.Item(0)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the dwellings of a building as a DataTable ordered by zero-padded apartment number,
    ''' limited to one entrance when eingangsID is non-empty. Returns Nothing for an empty building
    ''' ID or when no table comes back. eingangsID must not be Nothing.
    ''' </summary>
    Public Shared Function GetItemsForEntrance(gebäudeID As String, eingangsID As String,
                                               connectString As String,
                                               Optional includeDeletedDwelllings As Boolean = False) As DataTable
        If gebäudeID.Length = 0 Then
            Return Nothing
        End If

        Dim myTable As DataTable
        Dim strSql As String

        strSql = "SELECT ID"
        strSql &= ", WHGNR"
        strSql &= ", WSTWK"
        strSql &= ", EWID"
        strSql &= ", WSTAT"
        strSql &= ", EDID"
        strSql &= ", WBEZ"
        strSql &= ", KOSTENMIETE"

        ' LC is only selected when deleted dwellings are wanted; the marking loop below reads
        ' dr("LC"), so it relies on this column being present.
        If includeDeletedDwelllings Then
            strSql &= ", LC"
        End If

        strSql &= " FROM Wohnung"
        strSql &= " WHERE GEBID='" & SqlText(gebäudeID) & "'"

        If eingangsID.Length Then
            strSql &= " AND EINGID='" & SqlText(eingangsID) & "'"
        End If

        If Not includeDeletedDwelllings Then
            strSql &= " AND LC<>'J'"
        End If

        strSql &= " ORDER BY WHGNR"
        myTable = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)

        If myTable Is Nothing Then
            Return Nothing
        End If

        ' WHGNR values are padded and sorted again in memory because the database sorts them as
        ' stored: text "12" and "5" come back as "12","5", and padded to "012","005" they resort
        ' to "005","012".
        For Each dr As DataRow In myTable.Rows
            Dim strValue As String
            strValue = Format.ToString(dr("WHGNR"))
            dr("WHGNR") = strValue.PadLeft(cLengthWhgNr, "0"c)
        Next

        Dim oView As DataView
        oView = New DataView(myTable)
        oView.Sort = "WHGNR"
        myTable = oView.ToTable

        ' Deleted rows get "#" before the ID and " DEAKTIV" after the number so callers can tell
        ' them apart; this happens after sorting, so the suffix does not change the order.
        If includeDeletedDwelllings Then
            For Each dr As DataRow In myTable.Rows
                Dim strNr As String
                strNr = Format.ToString(dr("WHGNR"))
                Dim strLc As String
                strLc = Format.ToString(dr("LC"))

                If strLc.ToUpper = "J" Then
                    dr("ID") = "#" & Format.ToString(dr("ID"))
                    dr("WHGNR") = dr("WHGNR").ToString & " DEAKTIV"
                End If
            Next
        End If

        Return myTable
    End Function
    ''' <summary>
    ''' Builds a display table of a building's existing dwellings: rows whose status is in
    ''' inRangeWohnungNotExisting are left out, each Item becomes one row with formatted values, and
    ''' the rows are ordered by a computed SortOrder that is removed before returning.
    ''' </summary>
    Public Shared Function GetItems(ByVal gebäudeID As String, ByVal connectString As String) As DataTable
        Dim mDataLayoutTable As DataTable = New DataTable
        With mDataLayoutTable
            .Columns.Add("Eingang", Type.GetType("System.String"))
            .Columns.Add("Nr", Type.GetType("System.String"))
            .Columns.Add("EWID", Type.GetType("System.Int32"))
            .Columns.Add("Stockwerk", Type.GetType("System.String"))
            .Columns.Add("Zimmer", Type.GetType("System.Int32"))
            .Columns.Add("m2", Type.GetType("System.Single"))
            .Columns.Add("Status", Type.GetType("System.String"))
            .Columns.Add("SortOrder", Type.GetType("System.Int64"))
        End With

        Dim strFilter As String
        strFilter = "Wohnung.GEBID='" & SqlText(gebäudeID) & "'"
        ' The IN list constant is appended as it stands, so it must remain a valid parenthesised
        ' list.
        strFilter &= " And Wohnung.WSTAT NOT IN " & inRangeWohnungNotExisting

        Dim oltmp As Items = New Items
        oltmp.Read(strFilter, "", connectString, False)

        For Each itm As Item In oltmp.List
            Dim dummy_row As DataRow
            dummy_row = mDataLayoutTable.NewRow
            dummy_row("Eingang") = itm.Adresse
            dummy_row("Nr") = itm.WohnungsNrGecko

            ' A non-integer EWID is shown as 0 because the column is typed Int32 and would reject
            ' the text.
            If Validation.IsGanzzahl(itm.EWID) Then
                dummy_row("EWID") = itm.EWID
            Else
                dummy_row("EWID") = "0"
            End If

            dummy_row("Stockwerk") = StockwerksName(itm.Stockwerk)
            dummy_row("Zimmer") = itm.AnzahlZimmer.ToString
            ' Fläche is formatted as whole-number text with group separators before it goes into
            ' the Single column, so the decimals of the stored area do not reach the table.
            dummy_row("m2") = itm.Fläche.ToString("#,##0")
            dummy_row("Status") = Wohnung.StatusName(itm.Status, True)
            ' The sort key orders rows by entrance number, then floor code, then apartment number,
            ' as described at GetSortNumber; rows with non-numeric parts get Int64.MaxValue and
            ' end up last.
            dummy_row("SortOrder") = GetSortNumber(itm.EingangEINGNR, itm.WohnungsNrGecko, itm.Stockwerk)

            mDataLayoutTable.Rows.Add(dummy_row)
        Next

        Dim myView = New DataView(mDataLayoutTable)
        myView.Sort = "SortOrder"

        Dim myTable As DataTable
        myTable = myView.ToTable()
        ' SortOrder only serves the DataView sort; it is removed after ToTable so callers see only
        ' the display columns, and AcceptChanges marks the remaining rows as unchanged.
        myTable.Columns.Remove("SortOrder")
        myTable.AcceptChanges()
        Return myTable
    End Function

    ''' <summary>
    ''' The entrance, floor code and padded apartment number are joined into one sortable number.
    ''' For example, entrance "1", floor "3102" and number "5" give "01"+"3102"+"005", which is
    ''' 13102005. With an empty floor the same input gives 1005, so rows without a floor sort before
    ''' rows with one. Text that is not numeric gives Int64.MaxValue, so such rows sort last.
    ''' </summary>
    Public Shared Function GetSortNumber(eingangsNr As String, wohnungsNr As String, stockwerk As String) As Int64
        Dim strNumber As String
        strNumber = eingangsNr.PadLeft(2, "0"c) & stockwerk & wohnungsNr.PadLeft(3, "0"c)

        Dim sortNumber As Int64
        If Int64.TryParse(strNumber, sortNumber) Then
            Return sortNumber
        End If
        Return Int64.MaxValue
    End Function

    ''' <summary>
    ''' Soft-deletes a dwelling by setting LC='J'. Returns a two-element array: index 0 holds a user
    ''' message, index 1 the database error text; both are "" on success. strWohnungID must not be
    ''' Nothing.
    ''' </summary>
    Public Shared Function Deaktivieren(ByVal strWohnungID As String, ByVal connectString As String) As String()
        Dim opRes As DataLayer.DbOperationResult
        Dim strError(1) As String
        strError(0) = "" ' general error message
        strError(1) = "" ' technical error message

        If strWohnungID.Length = 0 Then
            strError(0) = "Wohnung: ID nicht definiert"
            Return strError
        End If

        Dim strSql As String
        ' BauDwelling is marked first; if that update fails, the method returns before the Wohnung
        ' row is touched.
        strSql = "UPDATE BauDwelling"
        strSql &= " SET LC='J'"
        strSql &= " WHERE WHGID='" & SqlText(strWohnungID) & "'"

        opRes = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)

        If opRes.ErrorMessage.Length Then
            strError(0) = "Löschcode konnte in der Tabelle BauDwelling nicht gesetzt werden."
            strError(1) = opRes.ErrorMessage
            Return strError
        End If

        strSql = "UPDATE " & Wohnung.mTableName
        strSql &= " SET LC='J'"
        strSql &= " WHERE ID='" & SqlText(strWohnungID) & "'"

        opRes = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)

        If opRes.ErrorMessage.Length Then
            strError(0) = "Löschcode konnte in der Tabelle " & Wohnung.mTableName & " nicht gesetzt werden."
            strError(1) = opRes.ErrorMessage
            Return strError
        End If

        Return strError
    End Function


    ''' <summary>
    ''' Undoes Deaktivieren by setting LC='N', with the same two-element result array. Here the
    ''' Wohnung row is reset first and BauDwelling second, the reverse of Deaktivieren's order.
    ''' </summary>
    Public Shared Function Reaktivieren(ByVal strWohnungID As String, ByVal connectString As String) As String()
        Dim opRes As DataLayer.DbOperationResult
        Dim strError(1) As String
        strError(0) = "" ' general error message
        strError(1) = "" ' technical error message

        If strWohnungID.Length = 0 Then
            strError(0) = "Wohnung: ID nicht definiert"
            Return strError
        End If

        Dim strSql As String
        strSql = "UPDATE " & Wohnung.mTableName
        strSql &= " SET LC='N'"
        strSql &= " WHERE ID='" & SqlText(strWohnungID) & "'"

        opRes = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)

        If opRes.ErrorMessage.Length Then
            strError(0) = "Löschcode konnte in der Tabelle " & Wohnung.mTableName & " nicht zurückgesetzt werden."
            strError(1) = opRes.ErrorMessage
            Return strError
        End If

        strSql = "UPDATE BauDwelling"
        strSql &= " SET LC='N'"
        strSql &= " WHERE WHGID='" & SqlText(strWohnungID) & "'"

        opRes = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)

        If opRes.ErrorMessage.Length Then
            strError(0) = "Löschcode konnte in der Tabelle BauDwelling nicht zurückgesetzt werden."
            strError(1) = opRes.ErrorMessage
            Return strError
        End If

        Return strError
    End Function

    ''' <summary>
    ''' Removes the Wohnung row for good, using the same two-element result array as Deaktivieren.
    ''' The row is only deleted when HasReferenzItems finds no non-deleted BauDwelling row pointing
    ''' at it.
    ''' </summary>
    Public Shared Function Delete(ByVal strWohnungID As String, ByVal connectString As String) As String()
        Dim strSql As String
        Dim opRes As DataLayer.DbOperationResult
        Dim strError(1) As String
        strError(0) = "" ' general error message
        strError(1) = "" ' technical error message

        If strWohnungID.Length = 0 Then
            strError(0) = "Wohnung: ID nicht definiert"
            Return strError
        End If

        ' strSql is reused to hold the name of the referencing table; a non-empty name aborts the
        ' deletion with a message naming that table.
        strSql = HasReferenzItems(strWohnungID, connectString)
        If strSql.Length Then
            strError(0) = "Bei dieser Wohnung sind Referenzen in der Tabelle '" & strSql & "' vorhanden. Satz kann nicht entfernt werden."
            Return strError
        End If

        Dim pID() As String = {"ID"}
        Dim keyValues() As String = {strWohnungID}

        opRes = DataLayer.DeleteRow(Wohnung.mTableName, pID, keyValues, connectString, pt)

        If opRes.ErrorMessage.Length Then
            strError(0) = "Wohnung konnte in der Datenbank nicht gelöscht werden."
            strError(1) = opRes.ErrorMessage
            Return strError
        End If

        Return strError
    End Function

    ''' <summary>
    ''' Returns the name of the first table in myTables that still holds a non-deleted row with this
    ''' WHGID, or "" if none does or the table does not exist.
    ''' </summary>
    Private Shared Function HasReferenzItems(ByVal strWohnungID As String, ByVal connectString As String) As String
        Dim myTables() As String = {"BauDwelling"}

        For i As Integer = 0 To myTables.Length - 1
            If DataLayer.DbTableExists(myTables(i), connectString, pt, "LC") Then
                Dim strSql As String = "SELECT TOP 1 LC FROM " & myTables(i)
                strSql &= " WHERE WHGID='" & SqlText(strWohnungID) & "'"
                strSql &= " AND LC<>'J'"

                Dim strLC As String
                strLC = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
                ' The check is on the length of the LC value read, so a referencing row counts
                ' only when its LC is non-empty.
                If strLC.Length Then
                    Return myTables(i)
                End If
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Reads the WBAWID column of one non-deleted dwelling by its key.
    ''' </summary>
    Public Shared ReadOnly Property WBAWID(ByVal wohnungsID As String, ByVal connectString As String) As String
        Get
            Dim myValue As String

            Dim strSql As String = "SELECT WBAWID FROM Wohnung"
            strSql &= " WHERE ID='" & SqlText(wohnungsID) & "'"
            strSql &= " AND LC<>'J'"

            myValue = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)

            Return myValue
        End Get
    End Property

    ''' <summary>
    ''' Proposes the next apartment number for a building: the largest integer WHGNR plus one, or
    ''' "1" when the building has no rows or no integer numbers. The query has no LC condition, so
    ''' numbers held by deactivated dwellings also count.
    ''' </summary>
    Public Shared ReadOnly Property NextWhgNrGecko(ByVal gebäudeID As String, ByVal connectString As String) As String
        Get
            Dim myValue As String = "1"

            Dim strSql As String = "SELECT WHGNR FROM Wohnung"
            strSql &= " WHERE GEBID='" & SqlText(gebäudeID) & "'"
            strSql &= " ORDER BY WHGNR DESC"

            Dim dt As DataTable
            dt = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)

            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                Return myValue
            End If

            Dim alnr As ArrayList = New ArrayList
            For Each dr As DataRow In dt.Rows
                If Validation.IsGanzzahl(dr("WHGNR")) Then
                    ' Padding to three characters lets the string sort below order digit strings
                    ' by value: "2","10","7" become "002","010","007".
                    alnr.Add(dr("WHGNR").ToString.PadLeft(Wohnung.cLengthWhgNr, "0"c))
                End If
            Next

            If alnr.Count = 0 Then
                Return myValue
            End If

            ' After sorting, the last element is the largest; in the example above that is "010",
            ' which CInt reads as 10, so the result is "11".
            alnr.Sort()
            Dim strvalue As String = Format.ToString(alnr.Item(alnr.Count - 1))
            Dim newNr As Integer = CInt(strvalue) + 1
            myValue = newNr.ToString
            Return myValue
        End Get
    End Property

    ''' <summary>
    ''' The highest value that parses as Long is taken and increased by 1. When no query result
    ''' comes back or no value parses, the result is "100000000".
    ''' </summary>
    Public Shared ReadOnly Property NextWBAWID(ByVal connectString As String) As String
        Get
            Dim myValue As String = "100000000"

            Dim strSql As String = "SELECT WBAWID FROM Wohnung"
            strSql &= " ORDER BY WBAWID DESC"

            Dim dt As DataTable
            dt = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)

            If dt Is Nothing Then
                Return myValue
            End If

            ' found makes the first parseable value replace the default even when it is below
            ' 100000000.
            Dim found As Boolean = False
            For Each dr As DataRow In dt.Rows
                If Validation.IsLong(dr("WBAWID")) Then
                    Dim lngValue As Long = CLng(dr("WBAWID")) + 1
                    ' With values "5" and "3", the first gives 6 and sets found; the second gives
                    ' 4, which is not greater, so the result is "6".
                    If found = False OrElse lngValue > CLng(myValue) Then myValue = lngValue.ToString
                    found = True
                End If
            Next


            Return myValue
        End Get
    End Property

    ''' <summary>
    ''' Stores an external dwelling ID in WBAWID of a non-deleted dwelling and returns DataLayer's
    ''' error message, which is empty on success.
    ''' </summary>
    Public Shared Function SetWBAWID(ByVal wohnungsID As String, ByVal externalID As String, ByVal connectString As String) As String
        Dim strSql As String = "UPDATE Wohnung"
        strSql &= " SET WBAWID='" & SqlText(externalID) & "'"
        strSql &= " WHERE ID='" & SqlText(wohnungsID) & "'"
        strSql &= " AND LC<>'J'"

        Dim opRes As DataLayer.DbOperationResult
        opRes = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)

        Return opRes.ErrorMessage
    End Function

    ''' <summary>
    ''' Writes EWID, EDID and EGID first to Wohnung by ID and then to BauDwelling by WHGID, both
    ''' only for non-deleted rows; a failure in the first update returns before the second runs.
    ''' </summary>
    Public Shared Function UpdateEWID(ByVal wohnungsID As String, ByVal egid As String,
                                      ByVal edid As String, ByVal ewid As String,
                                      ByVal connectString As String) As String
        Dim strSql As String = "UPDATE Wohnung"
        strSql &= " SET EWID='" & SqlText(ewid) & "'"
        strSql &= ", EDID='" & SqlText(edid) & "'"
        strSql &= ", EGID='" & SqlText(egid) & "'"
        strSql &= " WHERE ID='" & SqlText(wohnungsID) & "'"
        strSql &= " AND LC<>'J'"

        Dim opRes As DataLayer.DbOperationResult
        opRes = DataLayer.ExecuteSqlCommand(strSql, connectString, Wohnung.pt)
        If opRes.ErrorMessage.Length Then
            Return opRes.ErrorMessage
        End If

        strSql = "UPDATE BauDwelling"
        strSql &= " SET EGID='" & SqlText(egid) & "'"
        strSql &= ", EDID='" & SqlText(edid) & "'"
        strSql &= ", EWID='" & SqlText(ewid) & "'"
        strSql &= " WHERE WHGID='" & SqlText(wohnungsID) & "'"
        strSql &= " AND LC<>'J'"

        opRes = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)

        Return opRes.ErrorMessage
    End Function

    ''' <summary>
    ''' Sets WSTAT of a non-deleted dwelling and returns the database error text. A non-zero jahr is
    ''' also written, but only as WBAUJ for Bestehend or as WABBJ for Aufgehoben; with any other
    ''' status, or jahr 0, no year column changes.
    ''' </summary>
    Public Shared Function UpdateStatus(ByVal wohnungsID As String, ByVal setStatus As String,
                                        ByVal connectString As String, Optional ByVal jahr As Integer = 0) As String
        Dim strSql As String = "UPDATE Wohnung"
        strSql &= " SET WSTAT='" & SqlText(setStatus) & "'"

        If setStatus = Wohnung.Status.Bestehend And Not jahr = 0 Then
            strSql &= ", WBAUJ='" & jahr.ToString & "'"
        ElseIf setStatus = Wohnung.Status.Aufgehoben And Not jahr = 0 Then
            strSql &= ", WABBJ='" & jahr.ToString & "'"
        End If

        strSql &= " WHERE ID='" & SqlText(wohnungsID) & "'"
        strSql &= " AND LC<>'J'"

        Dim opRes As DataLayer.DbOperationResult
        opRes = DataLayer.ExecuteSqlCommand(strSql, connectString, Wohnung.pt)

        Return opRes.ErrorMessage
    End Function

#Region "Item, Items, ItemsCollection"
    ''' <summary>
    ''' One dwelling in memory, combining Wohnung columns with building and entrance columns from
    ''' the join in Items.Read. GebäudeStatus, GebäudeParzelleID, Adresse, EingangStatus and
    ''' LastMutation are read-only because only CollectData fills them and Save does not write them
    ''' back.
    ''' </summary>
    Public Class Item
        Private _gebäudeID As String = String.Empty
        Private _gebäudeEGID As String = String.Empty
        Private _gebäudeVERSNR As String = String.Empty
        Private _gebäudeSTATUS As String = String.Empty
        Private _gebäudePARZNR As String = String.Empty
        Private _eingangID As String = String.Empty
        Private _eingangEDID As String = String.Empty
        Private _eingangEINGNR As String = String.Empty
        Private _eingangSTATUS As String = String.Empty
        Private _adresse As String = String.Empty
        Private _wohnungsID As String = String.Empty
        Private _wohnungsNrGecko As String = String.Empty
        Private _wohnungsNrAmtlich As String = String.Empty
        Private _externalDwellingID As String = String.Empty
        Private _ewid As String = String.Empty
        Private _datenQuelle As String = String.Empty
        Private _bezeichnung As String = String.Empty
        Private _stockwerk As String = String.Empty
        ''' <summary>
        ''' Default floor number kept when the WSTWKNR column does not exist in the table.
        ''' </summary>
        Private _stockwerkNr As Short = 1
        Private _küche As String = String.Empty
        Private _zimmer As Integer = 0
        Private _eingangsNrPhysisch As String = String.Empty
        Private _fläche As Single = 0
        Private _status As String = String.Empty
        Private _jahrAbbruch As String = ""
        Private _jahrBau As String = ""
        Private _gemeindeNr As String = ""
        Private _nutzungsart As String = ""
        Private _nutzungsartInformationsquelle As String = ""
        Private _nutzungsartAktualisierungsdatum As String = ""
        Private _plausibilitätsStatus As String = ""
        ''' <summary>
        ''' Default matches Kostenmiete.Keine, the value Save and CollectData use for "no rent
        ''' type".
        ''' </summary>
        Private _kostenMiete As String = "0"
        Private _mietZinsNetto As Double = 0
        Private _mutiertDurch As String = ""
        Private _mutiertAm As String = ""

        Property GebäudeID() As String
            Get
                Return _gebäudeID
            End Get
            Set(ByVal Value As String)
                _gebäudeID = Value
            End Set
        End Property

        Property GebäudeEGID() As String
            Get
                Return _gebäudeEGID
            End Get
            Set(ByVal Value As String)
                _gebäudeEGID = Value
            End Set
        End Property

        Property GebäudeVersNr() As String
            Get
                Return _gebäudeVERSNR
            End Get
            Set(ByVal Value As String)
                _gebäudeVERSNR = Value
            End Set
        End Property

        ReadOnly Property GebäudeStatus As String
            Get
                Return _gebäudeSTATUS
            End Get
        End Property

        ReadOnly Property GebäudeParzelleID As String
            Get
                Return _gebäudePARZNR
            End Get
        End Property

        Property EingangID As String
            Set(value As String)
                _eingangID = value
            End Set
            Get
                Return _eingangID
            End Get
        End Property

        ''' <summary>
        ''' Integer text is normalised through CInt, so "007" is stored as "7"; other text is stored
        ''' unchanged.
        ''' </summary>
        Property EingangEDID As String
            Set(value As String)
                If Validation.IsGanzzahl(value) Then
                    value = CInt(value).ToString
                End If
                _eingangEDID = value
            End Set
            Get
                Return _eingangEDID
            End Get
        End Property

        Property EingangEINGNR As String
            Set(value As String)
                _eingangEINGNR = value
            End Set
            Get
                Return _eingangEINGNR
            End Get
        End Property

        ReadOnly Property Adresse As String
            Get
                Return _adresse
            End Get
        End Property

        ReadOnly Property EingangStatus As String
            Get
                Return _eingangSTATUS
            End Get
        End Property

        Property WohnungsID As String
            Set(value As String)
                _wohnungsID = value
            End Set
            Get
                Return _wohnungsID
            End Get
        End Property

        Property WohnungsNrGecko As String
            Set(value As String)
                _wohnungsNrGecko = value
            End Set
            Get
                Return _wohnungsNrGecko
            End Get
        End Property

        Property WohnungsNrAmtlich As String
            Set(value As String)
                _wohnungsNrAmtlich = value
            End Set
            Get
                Return _wohnungsNrAmtlich
            End Get
        End Property

        Property EWID As String
            Set(value As String)
                _ewid = value
            End Set
            Get
                Return _ewid
            End Get
        End Property

        Property ExternalDwellingID As String
            Set(value As String)
                _externalDwellingID = value
            End Set
            Get
                Return _externalDwellingID
            End Get
        End Property

        Property Bezeichnung As String
            Set(ByVal Value As String)
                _bezeichnung = Value
            End Set
            Get
                Return _bezeichnung
            End Get
        End Property

        Property EingangsNrPhysisch As String
            Set(ByVal Value As String)
                _eingangsNrPhysisch = Value
            End Set
            Get
                Return _eingangsNrPhysisch
            End Get
        End Property

        Property Datenquelle As String
            Set(value As String)
                _datenQuelle = value
            End Set
            Get
                Return _datenQuelle
            End Get
        End Property

        Property Stockwerk As String
            Set(ByVal Value As String)
                _stockwerk = Value
            End Set
            Get
                Return _stockwerk
            End Get
        End Property

        Property StockwerkNr As Short
            Set(value As Short)
                _stockwerkNr = value
            End Set
            Get
                Return _stockwerkNr
            End Get
        End Property

        Property Küche As String
            Set(ByVal Value As String)
                _küche = Value
            End Set
            Get
                Return _küche
            End Get
        End Property

        Property AnzahlZimmer As Integer
            Set(ByVal Value As Integer)
                _zimmer = Value
            End Set
            Get
                Return _zimmer
            End Get
        End Property

        Property Fläche As Single
            Set(ByVal Value As Single)
                _fläche = Value
            End Set
            Get
                Return _fläche
            End Get
        End Property

        Property JahrAbbruch As String
            Set(ByVal Value As String)
                _jahrAbbruch = Value
            End Set
            Get
                ' A stored "0" means no year and is shown as ""; Save still writes the raw field,
                ' so a "0" set here is saved as "0".
                If _jahrAbbruch = "0" Then
                    Return ""
                End If
                Return _jahrAbbruch
            End Get
        End Property

        Property JahrBau As String
            Set(ByVal Value As String)
                _jahrBau = Value
            End Set
            Get
                ' Same "0"-means-empty rule as JahrAbbruch, applied to the construction year.
                If _jahrBau = "0" Then
                    Return ""
                End If
                Return _jahrBau
            End Get
        End Property

        Property Nutzungsart As String
            Set
                _nutzungsart = Value
            End Set
            Get
                Return _nutzungsart
            End Get
        End Property

        Property NutzungsartInformationsquelle As String
            Set
                _nutzungsartInformationsquelle = Value
            End Set
            Get
                Return _nutzungsartInformationsquelle
            End Get
        End Property

        Property NutzungsartAktualisierungsdatum As String
            Set
                _nutzungsartAktualisierungsdatum = Value
            End Set
            Get
                Return _nutzungsartAktualisierungsdatum
            End Get
        End Property

        Property GemeindeNr As String
            Set(value As String)
                _gemeindeNr = value
            End Set
            Get
                Return _gemeindeNr
            End Get
        End Property

        Property Kostenmiete As String
            Set(ByVal Value As String)
                _kostenMiete = Value
            End Set
            Get
                Return _kostenMiete
            End Get
        End Property

        Property Mietzins As Double
            Set(ByVal Value As Double)
                _mietZinsNetto = Value
            End Set
            Get
                Return _mietZinsNetto
            End Get
        End Property

        Property Status As String
            Set(ByVal Value As String)
                _status = Value
            End Set
            Get
                Return _status
            End Get
        End Property

        Property PlausibilitätsStatus As String
            Set(ByVal Value As String)
                _plausibilitätsStatus = Value
            End Set
            Get
                Return _plausibilitätsStatus
            End Get
        End Property

        ''' <summary>
        ''' Joins modification date and user with " / "; with neither known the result is " / ".
        ''' </summary>
        ReadOnly Property LastMutation As String
            Get
                Return _mutiertAm & " / " & _mutiertDurch
            End Get
        End Property

        ''' <summary>
        ''' Used for new dwellings; Save assigns a new GUID as ID when none has been set.
        ''' </summary>
        Sub New()
            'nop
        End Sub

        ''' <summary>
        ''' Used by Items.Read; columnStockwerkNrExists says whether the query selected WSTWKNR,
        ''' since that column may be absent from the table.
        ''' </summary>
        Friend Sub New(dr As DataRow, columnStockwerkNrExists As Boolean)
            CollectData(dr, columnStockwerkNrExists)
        End Sub

        ''' <summary>
        ''' Reads every column by name, so the row must carry all columns selected in Items.Read,
        ''' including GSTAT, PARZNR, EINGNR, DSTAT, GSTR, GEINR, MDATUM and BENUTZER; the DataRow
        ''' indexer throws for a column that is missing.
        ''' </summary>
        Private Sub CollectData(dr As DataRow, columnStockwerkNrExists As Boolean)
            Me._gebäudeID = Format.ToString(dr(Wohnung.DefTbl.GEBID))
            Me._gebäudeEGID = Format.ToString(dr(Wohnung.DefTbl.EGID))
            Me._gebäudeVERSNR = Format.ToString(dr(Wohnung.DefTbl.GEBNR))
            Me._gebäudeSTATUS = Format.ToString(dr("GSTAT"))
            Me._gebäudePARZNR = Format.ToString(dr("PARZNR"))

            Me._eingangID = Format.ToString(dr(Wohnung.DefTbl.EINGID))
            Me._eingangEDID = Format.ToString(dr(Wohnung.DefTbl.EDID))
            ' EDID is stored as the text of Validation.ToInteger's result rather than the raw
            ' column value.
            Me._eingangEDID = Validation.ToInteger(Me._eingangEDID).ToString
            Me._eingangEINGNR = Format.ToString(dr("EINGNR"))
            Me._eingangSTATUS = Format.ToString(dr("DSTAT"))
            ' An entrance without its own status inherits the building status.
            If Me._eingangSTATUS.Length = 0 Then
                Me._eingangSTATUS = Me._gebäudeSTATUS
            End If

            ' The address is built from the entrance's street and house number with a space
            ' between them; when both are empty it is a single space.
            Me._adresse = Format.ToString(dr("GSTR")) & " " & Format.ToString(dr("GEINR"))

            Me._wohnungsID = Format.ToString(dr(Wohnung.DefTbl.ID))
            Me._externalDwellingID = Format.ToString(dr(Wohnung.DefTbl.WBAWID))
            Me._wohnungsNrGecko = Format.ToString(dr(Wohnung.DefTbl.WHGNR))
            Me._wohnungsNrAmtlich = Format.ToString(dr(Wohnung.DefTbl.AMTLWHGNR))

            Me._ewid = Format.ToString(dr(Wohnung.DefTbl.EWID))
            Me._bezeichnung = Format.ToString(dr(Wohnung.DefTbl.WBEZ))
            Me._eingangsNrPhysisch = Format.ToString(dr(Wohnung.DefTbl.WEINR))
            Me._stockwerk = Format.ToString(dr(Wohnung.DefTbl.WSTWK))

            If columnStockwerkNrExists Then
                Me._stockwerkNr = Validation.TryToParse(dr(DefTbl.WSTWKNR))
            End If

            Me._küche = Format.ToString(dr(Wohnung.DefTbl.WKCHE))
            Me._jahrAbbruch = Format.ToString(dr(Wohnung.DefTbl.WABBJ))
            Me._jahrBau = Format.ToString(dr(Wohnung.DefTbl.WBAUJ))
            Me._nutzungsart = Format.ToString(dr(Wohnung.DefTbl.WNART1))
            ' Code 3015 (BewohntDauernd) is read as 3010 (Erstwohnung), which is the only one of
            ' the two that Nutzungsarten offers; a later Save writes 3010 back.
            If Me._nutzungsart = "3015" Then
                Me._nutzungsart = "3010"
            End If
            Me._nutzungsartInformationsquelle = Format.ToString(dr(Wohnung.DefTbl.WNARTSCE))
            Me._nutzungsartAktualisierungsdatum = Format.ToString(dr(Wohnung.DefTbl.WNARTDAT))
            Me._gemeindeNr = Format.ToString(dr(Wohnung.DefTbl.GDENR))
            Me._zimmer = Validation.ToInteger(dr(Wohnung.DefTbl.WAZIM))
            Me._fläche = Validation.ToSingle(dr(Wohnung.DefTbl.WAREA))
            Dim strValue As String = Format.ToString(dr(Wohnung.DefTbl.KOSTENMIETE))
            ' An empty KOSTENMIETE becomes "0" so it matches the placeholder key of Kostenmieten1.
            If strValue.Length = 0 Then
                Me._kostenMiete = "0"
            Else
                Me._kostenMiete = strValue
            End If
            Me._mietZinsNetto = Validation.ToDouble(dr(Wohnung.DefTbl.NETTOMIETZINS))

            Me._datenQuelle = Format.ToString(dr(Wohnung.DefTbl.QUELLE))
            Me._status = Format.ToString(dr(Wohnung.DefTbl.WSTAT))
            Me._mutiertAm = Format.ToString(dr("MDATUM"))
            Me._mutiertDurch = Format.ToString(dr("BENUTZER"))
        End Sub

        ''' <summary>
        ''' Writes this dwelling to the Wohnung table keyed by ID and returns DataLayer's error
        ''' message, or a German message when a required field is empty. The request decides which
        ''' extra columns are written.
        ''' </summary>
        Public Function Save(ByVal request As SaveRequest, benutzerID As String, connectString As String) As String
            ' The ID is assigned before the checks below, so even a Save that fails validation
            ' leaves a new GUID in this Item.
            If _wohnungsID.Length = 0 Then
                _wohnungsID = FormatValue.NewGUID
            End If

            If _gebäudeID.Length = 0 Then
                Return "ID Gebäude nicht definiert"
            End If

            If _eingangID.Length = 0 Then
                Return "ID Eingang nicht definiert"
            End If

            If _wohnungsNrGecko.Length = 0 Then
                Return "Nr Wohnung nicht definiert"
            End If

            ' Defaults fill fields the table expects: EWID "0" and data source "MAN"; the physical
            ' entrance number is cut to its first four characters.
            If _ewid.Length = 0 Then
                _ewid = "0"
            End If

            If _jahrBau Is Nothing Then
                _jahrBau = ""
            End If

            If _jahrAbbruch Is Nothing Then
                _jahrAbbruch = ""
            End If

            If _eingangsNrPhysisch.Length > 4 Then
                _eingangsNrPhysisch = _eingangsNrPhysisch.Substring(0, 4)
            End If

            If _datenQuelle.Length = 0 Then
                _datenQuelle = "MAN"
            End If

            ' WSTWKNR is only written when the column exists, checked on every Save.
            Dim useWSTWKNR As Boolean = False
            If DataLayer.DbFieldExists(Wohnung.mTableName, Wohnung.DefTbl.WSTWKNR, connectString, Wohnung.pt) Then
                useWSTWKNR = True
            End If

            Dim pKeyCol() As String = {Wohnung.DefTbl.ID}
            Dim pKeyVal() As String = {Me._wohnungsID}

            ' Visual Basic array bounds are upper indexes: (20) gives 21 slots, (21) gives 22 and
            ' (19) gives 20. The request ReDim below runs after the WSTWKNR one and overrides it,
            ' so import saves always use 20 slots and webservice-4 saves always use 22.
            Dim pColNam(20) As String
            Dim pColVal(20) As String
            If useWSTWKNR Then
                ReDim pColNam(21)
                ReDim pColVal(21)
            End If

            ' Imports write 20 columns ending in GDENR; webservice-4 saves add WNARTSCE and
            ' WNARTDAT. Neither passes KOSTENMIETE, NETTOMIETZINS or WSTWKNR to UpdateRow, and
            ' None passes no GDENR, WNARTSCE or WNARTDAT.
            If request = SaveRequest.SaveFromBfsImportFileOrWebservice2 Then
                ReDim pColNam(19)
                ReDim pColVal(19)
            ElseIf request = SaveRequest.SaveFromBfsWebservice4 Then
                ReDim pColNam(21)
                ReDim pColVal(21)
            End If

            ' Names and values are paired by index, so pColNam(i) and pColVal(i) must always refer
            ' to the same column; indexes 0 to 18 are the same for every request.
            pColNam(0) = Wohnung.DefTbl.WHGNR
            pColNam(1) = Wohnung.DefTbl.EWID
            pColNam(2) = Wohnung.DefTbl.WBEZ
            pColNam(3) = Wohnung.DefTbl.WSTWK
            pColNam(4) = Wohnung.DefTbl.WKCHE
            pColNam(5) = Wohnung.DefTbl.WAZIM
            pColNam(6) = Wohnung.DefTbl.WAREA
            pColNam(7) = Wohnung.DefTbl.WEINR
            pColNam(8) = Wohnung.DefTbl.QUELLE
            pColNam(9) = Wohnung.DefTbl.GEBID
            pColNam(10) = Wohnung.DefTbl.EGID
            pColNam(11) = Wohnung.DefTbl.GEBNR
            pColNam(12) = Wohnung.DefTbl.EINGID
            pColNam(13) = Wohnung.DefTbl.EDID
            pColNam(14) = Wohnung.DefTbl.WSTAT
            pColNam(15) = Wohnung.DefTbl.WABBJ
            pColNam(16) = Wohnung.DefTbl.WBAUJ
            pColNam(17) = Wohnung.DefTbl.WNART1
            pColNam(18) = Wohnung.DefTbl.AMTLWHGNR
            If request = SaveRequest.SaveFromBfsImportFileOrWebservice2 Then
                pColNam(19) = Wohnung.DefTbl.GDENR
            ElseIf request = SaveRequest.SaveFromBfsWebservice4 Then
                pColNam(19) = Wohnung.DefTbl.GDENR
                pColNam(20) = Wohnung.DefTbl.WNARTSCE
                pColNam(21) = Wohnung.DefTbl.WNARTDAT
            Else
                pColNam(19) = Wohnung.DefTbl.KOSTENMIETE
                pColNam(20) = Wohnung.DefTbl.NETTOMIETZINS
                If useWSTWKNR Then
                    pColNam(21) = DefTbl.WSTWKNR
                End If
            End If

            pColVal(0) = _wohnungsNrGecko
            pColVal(1) = _ewid
            pColVal(2) = _bezeichnung
            pColVal(3) = _stockwerk
            pColVal(4) = _küche
            pColVal(5) = _zimmer.ToString
            pColVal(6) = _fläche.ToString
            pColVal(7) = _eingangsNrPhysisch
            pColVal(8) = _datenQuelle

            pColVal(9) = _gebäudeID
            pColVal(10) = _gebäudeEGID
            pColVal(11) = _gebäudeVERSNR
            pColVal(12) = _eingangID
            pColVal(13) = _eingangEDID
            pColVal(14) = _status
            pColVal(15) = _jahrAbbruch
            pColVal(16) = _jahrBau
            pColVal(17) = _nutzungsart
            pColVal(18) = _wohnungsNrAmtlich
            If request = SaveRequest.SaveFromBfsImportFileOrWebservice2 Then
                pColVal(19) = _gemeindeNr
            ElseIf request = SaveRequest.SaveFromBfsWebservice4 Then
                pColVal(19) = _gemeindeNr
                pColVal(20) = _nutzungsartInformationsquelle
                pColVal(21) = _nutzungsartAktualisierungsdatum
            Else
                ' Non-integer rent-type text is saved as "0" and integer text is normalised by
                ' CInt, e.g. "02" becomes "2" and "abc" becomes "0".
                pColVal(19) = "0"
                If Validation.IsGanzzahl(_kostenMiete) Then
                    pColVal(19) = CInt(_kostenMiete).ToString
                End If
                pColVal(20) = _mietZinsNetto.ToString
                If useWSTWKNR Then
                    pColVal(21) = _stockwerkNr.ToString
                End If
            End If

            Dim opRes As DataLayer.DbOperationResult
            ' The single key column ID with this Item's ID selects the row, and benutzerID is
            ' passed along with the values.
            opRes = DataLayer.UpdateRow(Wohnung.mTableName, pKeyCol, pKeyVal, pColNam, pColVal, benutzerID, connectString, Wohnung.pt, False, False)
            Return opRes.ErrorMessage
        End Function

        ''' <summary>
        ''' Selects the column set used by Save; None is the normal user save that writes rent
        ''' fields and the floor number.
        ''' </summary>
        Public Enum SaveRequest
            None = 0
            SaveFromBfsImportFileOrWebservice2 = 1
            SaveFromBfsWebservice4 = 2
        End Enum
    End Class

    ''' <summary>
    ''' Holds the dwellings loaded by Read in an ItemsCollection exposed through List.
    ''' </summary>
    Public Class Items
        Private _items As ItemsCollection

        Property List() As ItemsCollection
            Get
                Return _items
            End Get
            Set(ByVal Value As ItemsCollection)
                _items = Value
            End Set
        End Property

        Sub New()
            _items = New ItemsCollection
        End Sub

        ''' <summary>
        ''' Builds one SELECT joining Wohnung, GebEingang and Gebaeude and appends an Item per row
        ''' to List. Read does not clear List, so a second call adds to the items already there.
        ''' filterExpression and sortExpression are inserted as raw SQL, so they must be complete,
        ''' table-qualified expressions such as "Wohnung.ID='...'".
        ''' </summary>
        Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String, Optional ByVal includeDeletedDwelllings As Boolean = False)
            Dim useWSTWKNR As Boolean = False
            Dim tblName As String = Wohnung.mTableName
            Dim tblWhgNam As String = "Gebaeude"
            Dim tblStiegNam As String = "GebEingang"

            ' Without a sort expression the rows are ordered by Wohnung.WHGNR as stored.
            Dim strSort As String = sortExpression
            If strSort.Length = 0 Then
                strSort = tblName & "." & DefTbl.WHGNR
            End If

            If DataLayer.DbFieldExists(tblName, DefTbl.WSTWKNR, connectString, Wohnung.pt) Then
                useWSTWKNR = True
            End If

            Dim myTable As DataTable
            Dim strSQL As String
            strSQL = "SELECT "

            strSQL &= tblName & "." & DefTbl.ID
            strSQL &= ", " & tblName & "." & DefTbl.WHGNR
            strSQL &= ", " & tblName & "." & DefTbl.AMTLWHGNR
            strSQL &= ", " & tblName & "." & DefTbl.EWID
            strSQL &= ", " & tblName & "." & DefTbl.WBEZ
            strSQL &= ", " & tblName & "." & DefTbl.WEINR
            strSQL &= ", " & tblName & "." & DefTbl.WSTWK
            If useWSTWKNR Then
                strSQL &= ", " & tblName & "." & DefTbl.WSTWKNR
            End If
            strSQL &= ", " & tblName & "." & DefTbl.WKCHE
            strSQL &= ", " & tblName & "." & DefTbl.WAZIM
            strSQL &= ", " & tblName & "." & DefTbl.WAREA
            strSQL &= ", " & tblName & "." & DefTbl.QUELLE
            strSQL &= ", " & tblName & "." & DefTbl.WSTAT
            strSQL &= ", " & tblName & "." & DefTbl.WABBJ
            strSQL &= ", " & tblName & "." & DefTbl.WBAUJ
            strSQL &= ", " & tblName & "." & DefTbl.WNART1
            strSQL &= ", " & tblName & "." & DefTbl.WNARTSCE
            strSQL &= ", " & tblName & "." & DefTbl.WNARTDAT

            strSQL &= ", " & tblName & "." & DefTbl.GDENR
            strSQL &= ", " & tblName & "." & DefTbl.WBAWID
            strSQL &= ", " & tblName & "." & DefTbl.KOSTENMIETE
            strSQL &= ", " & tblName & "." & DefTbl.NETTOMIETZINS

            strSQL &= ", " & tblName & "." & "MDATUM"
            strSQL &= ", " & tblName & "." & "BENUTZER"

            ' The building ID is aliased as GEBID and, below, the entrance ID as EINGID, so
            ' CollectData finds them under Wohnung's own column names while the values come from
            ' the joined tables.
            strSQL &= ", " & tblWhgNam & "." & DefTbl.ID & " AS GEBID"
            strSQL &= ", " & tblWhgNam & "." & DefTbl.EGID
            strSQL &= ", " & tblWhgNam & "." & DefTbl.GEBNR
            strSQL &= ", " & tblWhgNam & "." & "GSTAT"
            strSQL &= ", " & tblWhgNam & "." & "PARZNR"

            strSQL &= ", " & tblStiegNam & "." & Wohnung.DefTbl.ID & " AS EINGID"
            strSQL &= ", " & tblStiegNam & "." & Wohnung.DefTbl.EDID
            strSQL &= ", " & tblStiegNam & "." & "EINGNR"
            strSQL &= ", " & tblStiegNam & "." & "DSTAT"
            strSQL &= ", " & tblStiegNam & "." & "GSTR"
            strSQL &= ", " & tblStiegNam & "." & "GEINR"

            strSQL &= " FROM " & tblName

            ' The entrance is left-joined, but the WHERE clause requires GebEingang.LC<>'J'; a
            ' comparison with a missing LC is not true in SQL, so dwellings whose entrance row is
            ' missing or deactivated are not returned.
            strSQL &= " LEFT JOIN " & tblStiegNam
            strSQL &= " ON (" & tblName & "." & Wohnung.DefTbl.EINGID & "="
            strSQL &= tblStiegNam & "." & Wohnung.DefTbl.ID & ")"

            ' The inner join drops dwellings whose GEBID has no Gebaeude row.
            strSQL &= " INNER JOIN " & tblWhgNam
            strSQL &= " ON (" & tblName & "." & Wohnung.DefTbl.GEBID & "="
            strSQL &= tblWhgNam & "." & Wohnung.DefTbl.ID & ")"

            strSQL &= " WHERE " & tblStiegNam & "." & Wohnung.DefTbl.LC & "<>'J'"

            ' Only the dwelling's own LC is relaxed by includeDeletedDwelllings; the entrance
            ' condition above always applies.
            If Not includeDeletedDwelllings Then
                strSQL &= " AND " & tblName & "." & Wohnung.DefTbl.LC & "<>'J'"
            End If

            If filterExpression.Length Then
                strSQL &= " AND " & filterExpression
            End If

            strSQL &= " ORDER BY " & strSort

            myTable = DataLayer.GetData(strSQL, Nothing, connectString, Wohnung.pt, "", Nothing)

            If Not myTable Is Nothing Then

                For Each dr As DataRow In myTable.Rows
                    Dim myItem As Item = New Item(dr, useWSTWKNR)
                    Me.List.Add(myItem)
                Next

            End If
        End Sub

    End Class

    ''' <summary>
    ''' A typed list of Item on top of CollectionBase; the indexer casts the stored objects back to
    ''' Item.
    ''' </summary>
    Public Class ItemsCollection
        Inherits CollectionBase

        Public Default Property Item(ByVal Index As Integer) As Item
            Get
                Return CType(Me.List.Item(Index), Item)
            End Get
            Set(ByVal Value As Item)
                Me.List.Item(Index) = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the zero-based index the item was stored at.
        ''' </summary>
        Public Function Add(ByVal value As Item) As Integer
            Return Me.List.Add(value)
        End Function

        ''' <summary>
        ''' Linear search through the items of an Items instance for the first one whose EWID equals
        ''' the given text exactly; returns Nothing when no item matches. infrastructure must not be
        ''' Nothing.
        ''' </summary>
        Public Shared Function Find(ewid As String, infrastructure As Items) As Item
            Dim Al As ArrayList = infrastructure.List.InnerList
            Dim i As Integer
            For i = 0 To Al.Count - 1
                Dim pItem As Item = CType(Al(i), Item)
                If pItem.EWID = ewid Then
                    Return pItem
                End If
            Next

            Return Nothing
        End Function

    End Class
#End Region
#End Region
End Class
End Namespace
