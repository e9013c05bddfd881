' Shared helpers for the Sozialhilfe area. They format a booking period, find a year from the
' DDATEXP dates of dossiers, check that each case area has both a payment account and a counter
' account, and turn birth-date text into a flag plus a date. CheckParameter reads each area
' through Buchhaltung.Kontierung and returns the message and the account set together in
' ParameterResult.
Namespace Sozialhilfe
Public Class Allgemein

  ''' <summary>
  ''' An empty ErrMsg means every checked area had both accounts; ErrMoreText is filled only
  ''' together with ErrMsg.
  ''' </summary>
  Structure ParameterResult
    Dim ErrMsg As String
    Dim ErrMoreText As String
    Dim Kontierung As gecko.lib.Sozialhilfe.Buchhaltung.sh_kontierung
  End Structure

  ''' <summary>
  ''' MMM gives the abbreviated month name of the current culture, so the text depends on the thread
  ''' culture.
  ''' </summary>
  Public Shared Function FormatBuchungsPeriode(ByVal pBuchungsDatum As Date) As String
    Return pBuchungsDatum.ToString("MMM yyyy")
  End Function
  ''' <summary>
  ''' Returns the year of the first valid DDATEXP among non-deleted dossiers sorted by JAHR
  ''' descending. Returns 0 when the query gives Nothing or none of the values is a date.
  ''' </summary>
  Public Shared Function LastErhebungsjahr(ByVal connectString As String) As Integer

    Dim intJahr As Integer = 0

    Dim arr As ArrayList
    Dim strSql As String

    ' The Oracle branch uses a ROWNUM subquery in place of TOP. ROWNUM<10 keeps at most nine rows,
    ' while the other branch keeps ten.
    If Runtime.Check.IsOracle(connectString) Then
      strSql = "SELECT DDATEXP FROM (SELECT DDATEXP FROM sh_Dossier"
      strSql += " WHERE LC<>'J'"
      strSql += " ORDER BY JAHR Desc)"
      strSql += " WHERE ROWNUM<10"
    Else
      strSql = "SELECT TOP 10 DDATEXP FROM sh_Dossier"
      strSql += " WHERE LC<>'J'"
      strSql += " ORDER BY JAHR Desc"
    End If

    arr = Data.Db.LoadDataArray(strSql, connectString)
    If arr Is Nothing = False Then
      For i As Integer = 0 To arr.Count - 1
        If Runtime.Check.IsDate(arr(i)) Then

          intJahr = CDate(arr(i)).Year
          Exit For

        End If
      Next
    End If

    Return intJahr

  End Function
  ''' <summary>
  ''' An empty pFallBereichID checks every Sozialhilfe case area (WSH, ALBV, MBH). The check stops at the first
  ''' entry missing an account.
  ''' </summary>
  Public Shared Function CheckParameter(ByVal pFallBereichID As String, ByVal connectString As String) As ParameterResult

    Dim FCheckParameter As New ParameterResult
    FCheckParameter.ErrMsg = ""
    FCheckParameter.ErrMoreText = ""

    Dim arr() As String
    Dim SHK As New Buchhaltung.sh_kontierung
    If pFallBereichID.Length = 0 Then
      arr = gecko.lib.Sicherheit.Zugriff.GetDependingRegistergruppen(gecko.lib.Sicherheit.Zugriff.Gruppe.FallSozialhilfe)
    Else
      ReDim arr(0)
      arr(0) = pFallBereichID
    End If
    For i As Integer = 0 To arr.Length - 1
      SHK = Buchhaltung.Kontierung(arr(i), connectString)
      If SHK.Konto_Zahlung.Length = 0 Or SHK.Gegenkonto.Length = 0 Then
        Dim strMsg As String
        strMsg = "Um Zahlungen (WSH, ALBV) zu übernehmen, muss das Finanzkonto bekannt sein."
        strMsg += " Wähle hierzu «Sozialhilfe|Finanzkonten» und hinterlege bei max. einem Konto im Eingabeldfeld «Zuordnung»"
        strMsg += " ob es sich um das Aufwandkonto für Zahlungen (WSH, ALBV, MUBE) handelt."

        If SHK.Konto_Zahlung.Length = 0 Then
          FCheckParameter.ErrMsg = arr(i) & ": Es ist kein Aufwandkonto bekannt."
        Else
          FCheckParameter.ErrMsg = arr(i) & ": Es ist kein Gegenkonto zum Aufwandkonto bekannt."
        End If
        FCheckParameter.ErrMoreText = strMsg

        Exit For
      End If

    Next

    ' Holds the last account set read. That is the failing area's on error, or the last area's
    ' when all pass. With an empty area list it stays the new default instance.
    FCheckParameter.Kontierung = SHK

    Return FCheckParameter

  End Function

  ''' <summary>
  ''' Geburtsdatum keeps the default Date value when HasGeburtsdatum is False, so callers check the
  ''' flag first.
  ''' </summary>
  Friend Structure CollectGeburtsDatumResult
    Dim HasGeburtsdatum As Boolean
    Dim Geburtsdatum As Date
  End Structure

  ''' <summary>
  ''' GEBDATUM as read (dd.MM.yyyy text, or "" for NULL): HasGeburtsdatum only for a valid date.
  ''' </summary>
  Friend Shared Function CollectGeburtsdatum(ByVal gebDatum As String) As CollectGeburtsDatumResult
    Dim result As New CollectGeburtsDatumResult
    result.HasGeburtsdatum = gecko.lib.Runtime.Check.IsDate(gebDatum)
    If result.HasGeburtsdatum Then result.Geburtsdatum = CDate(gebDatum)
    Return result
  End Function

End Class
End Namespace
