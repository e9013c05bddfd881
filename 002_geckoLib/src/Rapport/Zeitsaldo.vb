Namespace Rapport
''' <summary>
''' Flexitime (GLZ) balance of an employee per month, as Data.BucheVerfallGLZ reads it:
''' saldo(m) = IST + ÜberzeitBezogen - SOLL - GlzAbzug + GlzGutschrift, carried from Vortrag_Std_Glz.
''' IST, Abzug, Gutschrift and Bezogen come from Stunden.GetStundenSummeIST by the account's VCODE
''' (V,P,I,F,U,T presence and paid absence; K GLZ correction minus; G credit; B overtime taken);
''' SOLL from Data.MonatsSollPer at the month's last day.
''' </summary>
Public Class Zeitsaldo

    ''' <summary>
    ''' Provider type for the GetData and GetSingleStringValue calls in Read.
    ''' </summary>
    Private Shared pt As gecko.runtime.DataLayer.ProviderType = gecko.runtime.DataLayer.ProviderType.SqlServer

    ''' <summary>
    ''' Each monthly array has index 0 for January through 11 for December. Read fills them from
    ''' MONAT - 1 and from m - 1.
    ''' </summary>
    Public Class MitarbeiterSaldo
        Public MaxGLZ As Single
        Public Vortrag_Std_Glz As Single
        Public IST_LP_Monat_Std(11) As Single
        Public ÜberzeitBezogen_LP_Monat_Std(11) As Single
        Public SOLL_LP_Monat_Std(11) As Single
        Public GlzAbzug_LP_Monat(11) As Single
        Public GlzGutschrift_LP_Monat(11) As Single
    End Class

    ''' <summary>
    ''' Yearly target rows of the employee (validity from Stamm, pensum from StammJahr, calendar and
    ''' weekday hours from the work plan SollStd), as MonatsSollPer reads them, with parameters @ID and @JAHR.
    ''' </summary>
    Public Shared Function SqlMitarbeiterJahresSoll(mitarbeiterID As String, jahr As String, nurAktive As Boolean) As String
        Dim s As String = "SELECT Stamm.GULTIGVON, Stamm.GULTIGBIS, StammJahr.PENSUM, StammJahr.STDSOLL, SollStd.KALENDER,"
        s &= " SollStd.TAG1, SollStd.TAG2, SollStd.TAG3, SollStd.TAG4, SollStd.TAG5"
        ' The inner join on Stamm with TYP 'M' gives rows only for employees present in Stamm. The
        ' LEFT JOIN on SollStd keeps a year row that has no work plan, and its KALENDER and TAG
        ' columns then come back as DBNull.
        s &= " FROM (StammJahr INNER JOIN Stamm ON (Stamm.ID=StammJahr.ID AND Stamm.TYP='M'))"
        s &= " LEFT JOIN SollStd ON (SollStd.ID=StammJahr.STDPLAN AND SollStd.JAHR=StammJahr.JAHR)"
        s &= " WHERE StammJahr.TYP='M' AND StammJahr.ID=@ID AND StammJahr.JAHR=@JAHR"
        ' With nurAktive, year rows with LC = 'J' are excluded, the same filter Read applies.
        If nurAktive Then s &= " AND StammJahr.LC<>'J'"
        Return s
    End Function

    Public Shared Function Read(ressourceID As String, jahr As String, params As Karteien.Mandant.CurrentParameter, connectString As String) As MitarbeiterSaldo
        Dim saldo As New MitarbeiterSaldo
        ' The column names ID and JAHR bind @ID and @JAHR. Both the MAXGLZ query and the query for
        ' earlier years reuse this key array.
        Dim keys As DataColumn() = {gecko.runtime.DataLayer.CreateDataColumn("ID", ressourceID), gecko.runtime.DataLayer.CreateDataColumn("JAHR", jahr)}

        'Maximaler GLZ-Saldo: Jahresdaten, sonst Stundenplan x Pensum
        Dim strSql As String = "SELECT StammJahr.MAXGLZ AS MAXGLZ, StammJahr.PENSUM AS PENSUM, SollStd.MAXGLZ AS PLANMAXGLZ"
        strSql &= " FROM StammJahr LEFT JOIN SollStd ON (SollStd.ID=StammJahr.STDPLAN AND SollStd.JAHR=StammJahr.JAHR)"
        strSql &= " WHERE StammJahr.TYP='M' AND StammJahr.ID=@ID AND StammJahr.JAHR=@JAHR AND StammJahr.LC<>'J'"
        Dim dt As DataTable = gecko.runtime.DataLayer.GetData(strSql, keys, connectString, pt)
        ' When there is no active year row, MaxGLZ stays 0.
        If dt IsNot Nothing AndAlso dt.Rows.Count <> 0 Then
            Dim r As DataRow = dt.Rows(0)
            saldo.MaxGLZ = gecko.runtime.Validation.ToSingle(r("MAXGLZ"))
            ' Fallback: the plan's MAXGLZ is scaled by the pensum. With MAXGLZ 0, PENSUM 80 and
            ' plan MAXGLZ 50, the result is 50 * 80 / 100 = 40. With PENSUM empty or 0, 100 is
            ' used, giving 50.
            If saldo.MaxGLZ = 0 Then
                Dim pensum As Single = 100
                If gecko.runtime.Validation.IsSingle(r("PENSUM")) AndAlso CSng(r("PENSUM")) <> 0 Then pensum = CSng(r("PENSUM"))
                saldo.MaxGLZ = gecko.runtime.Validation.ToSingle(r("PLANMAXGLZ")) * pensum / 100
            End If
        End If

        'Laufende Periode
        Dim dtIst As DataTable = Stunden.GetStundenSummeIST(ressourceID, jahr, params, True, connectString)
        If dtIst IsNot Nothing Then
            For Each r As DataRow In dtIst.Rows
                ' Val turns a non-numeric MONAT into 0, so m becomes -1. That row is skipped, as
                ' is a month above 12.
                Dim m As Integer = CInt(Val(gecko.runtime.Format.ToString(r("MONAT")))) - 1
                If m < 0 OrElse m > 11 Then Continue For
                Dim menge As Single = gecko.runtime.Validation.ToSingle(r("IST"))
                ' VCODE is matched without regard to case. Codes not listed here add to no monthly
                ' array.
                Select Case gecko.runtime.Format.ToString(r("VCODE")).ToUpper
                    Case "V", "P", "I", "F", "U", "T" : saldo.IST_LP_Monat_Std(m) += menge
                    Case "K" : saldo.GlzAbzug_LP_Monat(m) += menge
                    Case "G" : saldo.GlzGutschrift_LP_Monat(m) += menge
                    Case "B" : saldo.ÜberzeitBezogen_LP_Monat_Std(m) += menge
                End Select
            Next
        End If
        ' Each target is taken at the month's last day; for February in a leap year the day is 29.
        ' A non-numeric jahr throws at CInt.
        For m As Integer = 1 To 12
            saldo.SOLL_LP_Monat_Std(m - 1) = Data.MonatsSollPer(ressourceID, New Date(CInt(jahr), m, Date.DaysInMonth(CInt(jahr), m)).ToString("dd.MM.yyyy"), params, connectString)
        Next

        'Vortrag: Eröffnungssaldo + Saldi der Vorjahre
        saldo.Vortrag_Std_Glz = gecko.runtime.Validation.ToSingle(gecko.runtime.DataLayer.GetSingleStringValue(
            "SELECT EsGLZ FROM Stamm WHERE TYP='M' AND ID=@ID", {gecko.runtime.DataLayer.CreateDataColumn("ID", ressourceID)}, connectString, pt))
        ' Actual hours are added only for the single preceding year.
        Dim vorjahr As String = (CInt(jahr) - 1).ToString
        dtIst = Stunden.GetStundenSummeIST(ressourceID, vorjahr, params, False, connectString)
        If dtIst IsNot Nothing Then
            For Each r As DataRow In dtIst.Rows
                Dim menge As Single = gecko.runtime.Validation.ToSingle(r("IST"))
                Select Case gecko.runtime.Format.ToString(r("VCODE")).ToUpper
                    ' The signs follow the monthly formula: presence, paid absence, B and G add,
                    ' and K subtracts.
                    Case "V", "P", "I", "F", "U", "T", "B", "G" : saldo.Vortrag_Std_Glz += menge
                    Case "K" : saldo.Vortrag_Std_Glz -= menge
                End Select
            Next
        End If
        ' For every active year row before jahr, the full target of all twelve months is
        ' subtracted from the carried balance.
        dt = gecko.runtime.DataLayer.GetData("SELECT JAHR FROM StammJahr WHERE TYP='M' AND ID=@ID AND JAHR<@JAHR AND LC<>'J'", keys, connectString, pt)
        If dt IsNot Nothing Then
            For Each r As DataRow In dt.Rows
                Dim j As Integer = CInt(Val(gecko.runtime.Format.ToString(r("JAHR"))))
                ' Val gives 0 for a non-numeric JAHR, so such rows fall below 1900 and are
                ' skipped.
                If j < 1900 Then Continue For
                For m As Integer = 1 To 12
                    saldo.Vortrag_Std_Glz -= Data.MonatsSollPer(ressourceID, New Date(j, m, Date.DaysInMonth(j, m)).ToString("dd.MM.yyyy"), params, connectString)
                Next
            Next
        End If

        ' Months with no matching rows keep 0 in IST, Abzug, Gutschrift and Bezogen.
        Return saldo
    End Function

End Class
End Namespace
