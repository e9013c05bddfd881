Namespace Registerkontrolle
Public Class Pflegestufen
    ''' <summary>
    ''' The table name used by Item.Save; the queries in this class spell it out in their SQL text
    ''' instead.
    ''' </summary>
    Const m_tableName As String = "PendenzPflegeStufen"

#Region "shared..."
    ''' <summary>
    ''' Returns every care level row whose LC is not 'J', which is the table Pflegeansatz can filter
    ''' in memory.
    ''' </summary>
    Public Shared Function GetItems(ByVal connectString As String) As DataTable
        Dim sSql As String = "SELECT ADRESSE_ID, STUFE, ANSATZ FROM PendenzPflegeStufen"
        sSql &= " Where LC<>'J'"

        Dim dt As DataTable = Data.Db.GetDataTable(sSql, connectString, Data.Db.ConnectionType.Missing)
        Return dt
    End Function
    ''' <summary>
    ''' Returns the rate for a provider and care level, or 0 when the level is not numeric, no row
    ''' matches or ANSATZ is not numeric. With dt given it filters that table in memory; otherwise
    ''' it queries the database.
    ''' </summary>
    Public Shared ReadOnly Property Pflegeansatz(ByVal adressID As String, ByVal strPflegeStufe As String, ByVal dt As DataTable, ByVal connectString As String) As Single
        Get
            Pflegeansatz = 0.0
            If Runtime.Check.IsNumeric(strPflegeStufe) = True Then
                ' CInt rounds a fractional level, e.g. "2.7" becomes 3, before it is used in the
                ' filter.
                Dim iPflegeStufe As Integer = CInt(strPflegeStufe)
                ' The in-memory branch avoids one query per call when a caller checks many rates
                ' against the table from GetItems.
                If dt Is Nothing Then
                    Dim sSql As String = "SELECT ANSATZ FROM PendenzPflegeStufen"
                    sSql &= " WHERE ADRESSE_ID='" & SqlText(adressID) & "'"
                    sSql &= " And STUFE=" & iPflegeStufe.ToString
                    sSql &= " And LC<>'J'"

                    Dim al As ArrayList = Data.Db.LoadDataArray(sSql, connectString)
                    ' Pflegeansatz is still 0.0 here, so every early Return yields zero.
                    If al Is Nothing Then Return Pflegeansatz
                    If al.Count = 0 Then Return Pflegeansatz

                    Dim ansatz As String = Runtime.Check.IsVar(al.Item(0))
                    If Runtime.Check.IsNumeric(ansatz) = False Then Return Pflegeansatz

                    Pflegeansatz = CSng(ansatz)
                Else
                    ' DataTable.Select uses the same doubled-quote escaping, e.g. ADRESSE_ID='A1'
                    ' And STUFE=2. The LC filter is not repeated, since GetItems already applied
                    ' it.
                    Dim sFilter As String = "ADRESSE_ID='" & SqlText(adressID) & "'"
                    sFilter &= " And STUFE=" & iPflegeStufe.ToString

                    Dim dr() As DataRow = dt.Select(sFilter)
                    If dr Is Nothing Then Return Pflegeansatz
                    If dr.Length = 0 Then Return Pflegeansatz

                    ' With several matches only the first row's ANSATZ is used.
                    Dim ansatz As String = Runtime.Check.IsVar(dr(0)("ANSATZ"))
                    If Runtime.Check.IsNumeric(ansatz) = False Then Return Pflegeansatz

                    Pflegeansatz = CSng(ansatz)
                End If
            End If
        End Get
    End Property

    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function
#End Region

#Region "Pflegestufen.Item..."
    ''' <summary>
    ''' One care level rate for one provider address, keyed in the table by ADRESSE_ID and STUFE.
    ''' </summary>
    Public Class Item
        Private _adressID As String = ""
        Private _pflegeStufe As Integer = 0
        Private _ansatz As Single = 0.0
        Private _mutiertAm As String = ""
        Private _mutiertDurch As String = ""

        ''' <summary>
        ''' Maps to the ADRESSE_ID column and forms the key together with PflegeStufe.
        ''' </summary>
        Public Property Leistungserbringer() As String
            'ERFASSUNG VON:
            '- PSD (PendenzPflegeStufen)
            'ICH habe mich dazu entschlossen, die Informationen über Pflegeansätze von PSD
            'NICHT in der neuen DB zu führen, sondern in PSD zu belassen. Grund:
            '- Vertraulichkeit der Informationen gewährleisten
            'Details:
            '- Fremdschlüssel von PendenzPflegeStufen zur Adresse (Leistungserbringer)
            '- Vertrag laufe im kontext Personen
            '- Pflegeansätze werde nur bei "Quali"-Personen geführt
            Get
                Return _adressID
            End Get
            Set(ByVal Value As String)
                _adressID = Value
            End Set
        End Property
        Public Property PflegeStufe() As Integer
            Get
                Return _pflegeStufe
            End Get
            Set(ByVal Value As Integer)
                _pflegeStufe = Value
            End Set
        End Property
        Public Property Ansatz() As Single
            Get
                Return _ansatz
            End Get
            Set(ByVal Value As Single)
                _ansatz = Value
            End Set
        End Property
        Public ReadOnly Property MutiertAm() As String
            Get
                Return _mutiertAm
            End Get
        End Property
        Public ReadOnly Property MutiertDurch() As String
            Get
                Return _mutiertDurch
            End Get
        End Property
#Region "new, collect..."
        Public Sub New()
            'do nothing
        End Sub
        ''' <summary>
        ''' Friend, so only this assembly builds items from an open reader positioned on a row.
        ''' </summary>
        Friend Sub New(ByVal dr As IDataReader)
            CollectData(dr)
        End Sub
        ''' <summary>
        ''' Level and rate fall back to 0 when the column text is not numeric, rather than failing
        ''' the conversion.
        ''' </summary>
        Private Sub CollectData(ByVal dr As IDataReader)
            _adressID = Runtime.Check.IsVar(dr("ADRESSE_ID"))
            _pflegeStufe = 0
            Dim t As String = Runtime.Check.IsVar(dr("STUFE"))
            If Runtime.Check.IsNumeric(t) = True Then
                _pflegeStufe = CInt(t)
            End If
            _ansatz = 0.0
            t = Runtime.Check.IsVar(dr("ANSATZ"))
            If Runtime.Check.IsNumeric(t) = True Then
                _ansatz = CSng(t)
            End If
            _mutiertAm = Runtime.Check.IsVar(dr("MDATUM"))
            _mutiertDurch = Runtime.Check.IsVar(dr("BENUTZER"))
        End Sub
#End Region
#Region "save functions.."
        ''' <summary>
        ''' Updates the row for this address and level if it exists, otherwise inserts it; returns
        ''' "" or the database message.
        ''' </summary>
        Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
            If _adressID.Length = 0 Then Return "ID Kontakt (Leistungserbringer) nicht definiert"
            ' Level 0 is the unset default from the constructor and from non-numeric reads, so it
            ' is rejected rather than saved.
            If _pflegeStufe = 0 Then Return "STUFE nicht definiert"

            Dim saKeyFields() As String = {"ADRESSE_ID", "STUFE"}
            Dim saKeyValue() As String = {_adressID, _pflegeStufe.ToString}
            Dim saFields() As String = {"ADRESSE_ID", "STUFE", "ANSATZ"}
            Dim saValues() As String = {_adressID, _pflegeStufe.ToString, _ansatz.ToString}

            Dim s As String
            ' The level and the rate are written as text through ToString, so the rate follows the
            ' current culture's decimal separator.
            If Data.Db.RecIsAdded(Pflegestufen.m_tableName, saKeyFields, saKeyValue, connectString, Nothing) = True Then
                s = Data.Db.RecEdit(Pflegestufen.m_tableName, saFields, saValues, saKeyFields, saKeyValue, benutzerID, connectString, False)
            Else
                s = Data.Db.RecAdd(Pflegestufen.m_tableName, saFields, saValues, benutzerID, connectString, False)
            End If

            Return s
        End Function
#End Region
    End Class
#End Region

End Class
End Namespace
