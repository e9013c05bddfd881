Imports gecko.runtime.DataLayer

Namespace Karteien
    ''' <summary>
    ''' Work schedule (table SollStd, key ID + JAHR). An employee's schedule for a year is the
    ''' STDPLAN of his StammJahr row (TYP 'M').
    ''' </summary>
    Public Class Stundenplan
        Private Shared pt As ProviderType = ProviderType.SqlServer

        ''' <summary>
        ''' The schedule's time rules that the time-stamp check reads (SollStd PZMINMITTAG, PZMAXSTD,
        ''' PZBEGIN/PZENDE, BZBEGIN1/BZENDE1, BZBEGIN2/BZENDE2). Times are "hh:mm" text; "" = not set.
        ''' </summary>
        Public Class Item
            Public Property PzMinMittag As Integer = 0
            Public Property PzMaxStunden As Integer = 0
            Public Property BetriebszeitStart As String = ""
            Public Property BetriebszeitEnde As String = ""
            Public Property BlockzeitVormittagStart As String = ""
            Public Property BlockzeitVormittagEnde As String = ""
            Public Property BlockzeitNachmittagStart As String = ""
            Public Property BlockzeitNachmittagEnde As String = ""
        End Class

        ''' <summary>
        ''' Target hours of one month (SollStd.MONAT01..12) of the employee's schedule for the year;
        ''' 0 when the employee has no schedule that year or the month holds no number.
        ''' </summary>
        Public Shared Function Monatssoll(ByVal mitarbeiterID As String, ByVal jahr As String, ByVal monat As Integer, ByVal connectString As String) As Double
            If monat < 1 Or monat > 12 Then Return 0
            Dim ph As String = GetParameterPlaceholder(connectString, pt)
            Dim whereCols As New List(Of GetDataColumnResult)
            Dim sql As String = "SELECT SollStd.MONAT" & monat.ToString.PadLeft(2, "0"c)
            sql &= " FROM SollStd INNER JOIN StammJahr ON (SollStd.ID=StammJahr.STDPLAN"
            sql &= " AND SollStd.JAHR=StammJahr.JAHR AND StammJahr.TYP='M')"
            whereCols.Add(GetDataColumn("ID", mitarbeiterID, False))
            sql &= " WHERE StammJahr.ID=" & ph & If(ph = "@", "ID", "")
            whereCols.Add(GetDataColumn("JAHR", jahr, False))
            sql &= " AND StammJahr.JAHR=" & ph & If(ph = "@", "JAHR", "")
            sql &= " AND StammJahr.LC<>'J'"
            Dim value As String = GetSingleStringValue(sql, CollectKeyColumns(whereCols), connectString, pt, "", Nothing)
            If gecko.runtime.Validation.IsDouble(value) Then Return Convert.ToDouble(value)
            Return 0
        End Function
    End Class
End Namespace
