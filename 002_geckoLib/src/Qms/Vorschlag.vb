#Region "Imports"

Imports gecko.lib.Runtime.Check
Imports gecko.lib.Data
Imports gecko.lib.Runtime

#End Region

Namespace Qms
    Public Class Vorschlag

#Region "properties"

        ''' <summary>
        ''' Same check as Meldung.IsExisting but on MeldungIdee. Returns True for any row with the
        ''' ID, including rows whose LC is 'J', and False for no rows or a Nothing list.
        ''' </summary>
        Public Shared ReadOnly Property IsExisting(ByVal strID As String, ByVal connectString As String) As Boolean
            Get
                Dim sbSQL As String = "Select LC From MeldungIdee"
                sbSQL += " Where ID='" & Replace(strID, "'", "''") & "'"
                Dim arList As ArrayList = Db.LoadDataArray(sbSQL, connectString)
                If arList Is Nothing OrElse arList.Count = 0 Then
                    Return False
                End If
                Return True
            End Get
        End Property

#End Region

#Region "methods"

        ''' <summary>
        ''' Removes the MeldungIdee row by ID and returns the text from Db.RecDel unchanged, as a
        ''' single string rather than a two-slot array. An empty ID returns a fixed message without
        ''' touching the database.
        ''' </summary>
        Public Shared Function Delete(ByVal strID As String, ByVal connectString As String) As String
            If strID.Length = 0 Then Return "ID nicht definiert"

            Dim colKey(0) As String
            Dim value(0) As String
            colKey(0) = "ID"
            value(0) = strID

            Dim strMessage As String = Db.RecDel("MeldungIdee", colKey, value, connectString)
            Return strMessage
        End Function

        ''' <summary>
        ''' Soft delete: sets LC to 'J', which Items.Read filters out, while IsExisting and Delete
        ''' still see the row.
        ''' </summary>
        Public Shared Function SetDeleted(ByVal strID As String, ByVal connectString As String) As String
            If strID.Length = 0 Then Return "ID nicht definiert"

            Dim sbSQL As String = "Update MeldungIdee"
            sbSQL += " Set LC='J'"
            sbSQL += " Where ID='" & Replace(strID, "'", "''") & "'"

            Dim strMessage As String = Db.DbsExecuteNoneQuery(sbSQL, connectString)
            Return strMessage
        End Function

        ''' <summary>
        ''' Uses the same numbering rule as Meldung.GetNewBelegID but counts over MeldungIdee only,
        ''' so both tables can issue the same number in one year. A year with no usable BELEG yields
        ''' a counter of 001.
        ''' </summary>
        Public Shared Function GetNewBelegID(ByVal datum As String,
                                             ByVal connectString As String) As String

            Dim jahr As String = Extrakt.Datum(datum, "y")
            Dim beleg As String = "000"

            Dim sbSQL As String = "Select BELEG From MeldungIdee"
            sbSQL += " Where JAHR='" & Replace(jahr, "'", "''") & "'"
            sbSQL += " Order By Beleg Desc"

            Dim arItems As ArrayList = Db.LoadDataArray(sbSQL, connectString)
            If Not arItems Is Nothing Then
                Dim i As Integer
                Dim x As String
                For i = 0 To arItems.Count - 1
                    x = IsVar(arItems(i))
                    ' The first five characters are taken as year and hyphen. Because of the
                    ' descending sort, the first row whose remaining tail is numeric wins.
                    If x.Length > 5 Then
                        x = x.Substring(5)
                        If IsNumeric(x) = True Then
                            beleg = x
                            Exit For
                        End If
                    End If
                Next
            End If
            Return jahr & "-" & (CInt(beleg) + 1).ToString.PadLeft(3, Convert.ToChar("0"))
        End Function

#End Region

#Region "classes"

        ''' <summary>
        ''' One idea record of MeldungIdee, filled by the caller or by CollectData. Save writes its
        ''' defaults back into the fields.
        ''' </summary>
        Public Class Item

            Public ID As String = String.Empty
            Public BelegID As String = String.Empty
            Public Datum As String = String.Empty
            Public Status As String = "N"
            Public Verbucht As String = "N"

            ''' <summary>
            ''' Read from BENUTZER and MDATUM only; Save does not write them.
            ''' </summary>
            Public MutiertAm As String
            Public MutiertDurch As String

            Public User_FullName As String = String.Empty
            Public User_Firma As String = String.Empty
            Public User_Strasse As String = String.Empty
            Public User_PLZ As String = String.Empty
            Public User_Ortschaft As String = String.Empty
            Public User_Email As String = String.Empty
            Public User_Anrede As String = String.Empty
            Public User_Telefon As String = String.Empty

            Public Zustand As String = String.Empty
            Public Idee As String = String.Empty
            Public Vorteil As String = String.Empty
            Public Ertrag As String = String.Empty
            Public Team As String = String.Empty

            Public Sub New()
                MyBase.New()
            End Sub 'New

            ''' <summary>
            ''' Built by Items.Read for each row. Every column read in CollectData must exist in the
            ''' row, or DataRow.Item throws.
            ''' </summary>
            Friend Sub New(ByVal dr As DataRow)
                MyBase.New()
                CollectData(dr)
            End Sub 'New

            ''' <summary>
            ''' Copies each column through IsVar into its field, addressing the columns by literal
            ''' name.
            ''' </summary>
            Private Sub CollectData(ByVal dr As DataRow)
                ID = IsVar(dr.Item("ID"))
                Datum = IsVar(dr.Item("DATUM"))
                Status = IsVar(dr.Item("STATUS"))
                Verbucht = IsVar(dr.Item("VERBUCHT"))
                BelegID = IsVar(dr.Item("BELEG"))
                MutiertDurch = IsVar(dr.Item("BENUTZER"))
                MutiertAm = IsVar(dr.Item("MDATUM"))

                User_FullName = IsVar(dr.Item("NAME"))
                User_Strasse = IsVar(dr.Item("STRASSE"))
                User_PLZ = IsVar(dr.Item("PLZ"))
                User_Ortschaft = IsVar(dr.Item("ORT"))
                User_Email = IsVar(dr.Item("EMAIL"))
                User_Telefon = IsVar(dr.Item("TEL"))
                User_Anrede = IsVar(dr.Item("ANREDE"))

                Zustand = IsVar(dr.Item("ZUSTAND"))
                Idee = IsVar(dr.Item("IDEE"))
                Vorteil = IsVar(dr.Item("VORTEIL"))
                Ertrag = IsVar(dr.Item("ERTRAG"))
                Team = IsVar(dr.Item("TEAM"))

            End Sub

            ''' <summary>
            ''' Completes the item and writes it to MeldungIdee, inserting or updating by ID.
            ''' Returns a fixed message if the date or ID checks fail; otherwise it returns the text
            ''' from Db.RecAdd or Db.RecEdit.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String,
                                     ByVal connectString As String) As String

                Dim isNew As Boolean = False

                ' An unparsable Datum becomes today's date as dd.MM.yyyy, before the document
                ' number and the date columns are derived from it.
                If IsDate(Datum) = False Then
                    Datum = DateTime.Today.ToString("dd.MM.yyyy")
                End If

                If IsDate(Datum) = False Then Return "DATUM nicht definiert"

                ' Empty, "-" or "--" get a new ID from Db.GetNewID and skip the existence check;
                ' an ID over 40 characters stops the save.
                If ID.Length = 0 Or ID = "-" Or ID = "--" Then
                    ID = Db.GetNewID
                    If ID.Length = 0 Then Return "ID konnte nicht vergeben werden."
                    If ID.Length > 40 Then Return "ID länger als 40 Zeichen."
                    isNew = True
                End If

                If BelegID.Length = 0 Then BelegID = GetNewBelegID(Datum, connectString)

                ' Every empty text field is set to "-" in the item itself, so after Save the
                ' object holds "-" wherever the caller left nothing.
                If User_FullName.Length = 0 Then User_FullName = "-"
                If User_Firma.Length = 0 Then User_Firma = "-"
                If User_Strasse.Length = 0 Then User_Strasse = "-"
                If User_PLZ.Length = 0 Then User_PLZ = "-"
                If User_Ortschaft.Length = 0 Then User_Ortschaft = "-"
                If User_Telefon.Length = 0 Then User_Telefon = "-"
                If User_Email.Length = 0 Then User_Email = "-"
                If User_Anrede.Length = 0 Then User_Anrede = "-"

                If Zustand.Length = 0 Then Zustand = "-"
                If Idee.Length = 0 Then Idee = "-"
                If Ertrag.Length = 0 Then Ertrag = "-"
                If Vorteil.Length = 0 Then Vorteil = "-"
                If Team.Length = 0 Then Team = "-"

                Dim colKeyNames() As String
                Dim colKeyValues() As String
                Dim colNames() As String
                Dim colValues() As String

                Dim sbSql As String

                colKeyNames = New String(0) {}
                colKeyValues = New String(0) {}
                colKeyNames(0) = "ID"
                colKeyValues(0) = ID

                ' Parallel arrays with 21 slots (0 to 20); colValues(i) is written to the column
                ' colNames(i).
                colNames = New String(20) {}
                colValues = New String(20) {}

                colNames(0) = "ID"
                colNames(1) = "DATUM"
                colNames(2) = "TEAM"
                colNames(3) = "ZUSTAND"
                colNames(4) = "IDEE"
                colNames(5) = "VORTEIL"
                colNames(6) = "ERTRAG"
                colNames(7) = "BEILAGE"
                colNames(8) = "ANREDE"
                colNames(9) = "NAME"
                colNames(10) = "STRASSE"
                colNames(11) = "PLZ"
                colNames(12) = "ORT"
                colNames(13) = "EMAIL"
                colNames(14) = "TEL"
                colNames(15) = "VERBUCHT"
                colNames(16) = "STATUS"
                colNames(17) = "DATSORT"
                colNames(18) = "JAHR"
                colNames(19) = "MONAT"
                colNames(20) = "BELEG"

                colValues(0) = ID
                colValues(1) = Datum
                colValues(2) = Team
                colValues(3) = Zustand
                colValues(4) = Idee
                colValues(5) = Vorteil
                colValues(6) = Ertrag
                ' BEILAGE is always written as "-".
                colValues(7) = "-"
                colValues(8) = User_Anrede
                colValues(9) = User_FullName
                colValues(10) = User_Strasse
                colValues(11) = User_PLZ
                colValues(12) = User_Ortschaft
                colValues(13) = User_Email
                colValues(14) = User_Telefon
                colValues(15) = Verbucht.ToUpper
                colValues(16) = Status
                ' DATSORT, JAHR and MONAT follow Datum on every save.
                colValues(17) = gFormat.ConvDatum(Datum, True)
                colValues(18) = Extrakt.Datum(Datum, "y")
                colValues(19) = Extrakt.Datum(Datum, "m")
                colValues(20) = BelegID

                ' A new ID goes straight to insert. A given ID is inserted if RecIsAdded does not
                ' find it; otherwise that row is edited.
                If isNew = True Then
                    sbSql = Db.RecAdd("MeldungIdee", colNames, colValues, benutzerID, connectString, False)
                Else
                    If Db.RecIsAdded("MeldungIdee", colKeyNames, colKeyValues, connectString, Nothing) = False Then
                        sbSql = Db.RecAdd("MeldungIdee", colNames, colValues, benutzerID, connectString, False)
                    Else
                        sbSql = Db.RecEdit("MeldungIdee", colNames, colValues, colKeyNames, colKeyValues, benutzerID, connectString, False)
                    End If
                End If

                Return sbSql
            End Function 'Save

        End Class

        ''' <summary>
        ''' Holds the MeldungIdee items loaded by Read in List.
        ''' </summary>
        Public Class Items

            Private _items As New ItemsCollection

            Public Sub New()
                MyBase.New()
            End Sub

            Public Property List As ItemsCollection
                Get
                    Return _items
                End Get
                Set
                    _items = Value
                End Set
            End Property

            ''' <summary>
            ''' Works like Meldung.Items.Read but with no group filter. Rows with LC='J' (and, in
            ''' SQL, rows with NULL in LC) are left out. filterExpression and sortExpression go in
            ''' as raw SQL, and results are appended to List.
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String,
                            ByVal sortExpression As String, ByVal connectString As String)

                Dim sbSQL As String
                Dim sortItem As String

                sortItem = sortExpression
                ' Without a sort expression, the highest document numbers come first.
                If sortItem.Length = 0 Then sortItem = "BELEG Desc"

                sbSQL = "Select * From MeldungIdee"
                sbSQL += " Where LC<>'J'"
                If filterExpression.Length <> 0 Then sbSQL += " And " & filterExpression
                sbSQL += " Order By " & sortItem

                Dim dTbl As DataTable = Db.GetDataTable(sbSQL, connectString, Db.ConnectionType.Missing)
                If dTbl Is Nothing = False Then
                    Dim dr As DataRow
                    Dim sr As Item
                    For Each dr In dTbl.Rows
                        sr = New Item(dr)
                        List.Add(sr)
                    Next
                End If
            End Sub 'Read

        End Class

        ''' <summary>
        ''' CollectionBase list typed to this Item. Only code in this assembly can append, through
        ''' the Friend Add.
        ''' </summary>
        Public Class ItemsCollection
            Inherits CollectionBase

            Public Sub New()
                MyBase.New()
            End Sub

            Default Public Property Item(ByVal index As Integer) As Item
                Get
                    Return CType(List(index), Item)
                End Get
                Set
                    List(index) = Value
                End Set
            End Property

            Friend Function Add(ByVal value As Item) As Integer
                Return (List.Add(value))
            End Function 'Add

        End Class

#End Region

    End Class
End Namespace
