' Maps a balance account, an asset class and a cost-accounting account to one part of an HRM2
' code, and supplies the Stamm queries that feed it. GetKontoHRM2 works on a table the caller
' already loaded, while ExtraktFunktionFromKonto loads the TYP='Y' accounts itself. Both take the
' KATEGORIE of the single row whose ID matches and hand it to ResolveKontoHRM2. A non-empty
' KATEGORIE wins outright; otherwise a fixed rule chain on class and account picks a code, and
' firstPart selects the part before or after the dot.
Option Strict On
Option Explicit On

Imports gecko.lib.Data
Imports gecko.lib.Runtime

Namespace Inventar
''' <summary>
''' Die Klasse wickelt die Schweizer Gesetzgebung ab.
''' </summary>
''' <remarks></remarks>
Public Class HRM2
  ''' <summary>
  ''' Returns an empty string when the table is Nothing or the ID does not match exactly one row, so
  ''' a duplicate ID never yields a category. Quotes in the ID are doubled to keep the filter
  ''' expression valid.
  ''' </summary>
  Public Shared Function GetKontoHRM2(dt As DataTable, bestandeskontoID As String, anlagenKlasse As String, koreKonto As String, firstPart As Boolean) As String
    If dt Is Nothing Then
      Return ""
    End If
    Dim strFiltr As String = "ID='" & Replace(bestandeskontoID, "'", "''") & "'"
    Dim dr() As DataRow = dt.Select(strFiltr)
    If dr.Length = 1 Then
      Dim kategorie As String = Check.IsVar(dr(0)("KATEGORIE"))
      Dim hrm2 As String = ResolveKontoHRM2(kategorie, anlagenKlasse, koreKonto, firstPart)
      Return hrm2
    End If
    Return ""
  End Function
  ''' <summary>
  ''' Unlike GetKontoHRM2, a missing table or no unique match does not end in an empty result.
  ''' kategorie stays empty and the fallback rules still run, so class "507" yields "020" or "0220".
  ''' Queries the database on every call.
  ''' </summary>
  Public Shared Function ExtraktFunktionFromKonto(bestandeskontoID As String, anlagenKlasse As String, koreKonto As String, firstPart As Boolean, connectString As String) As String
    Dim kategorie As String = ""
    Dim dt As DataTable = GetAbfragetabelleFinanzkonten(connectString)
    If dt IsNot Nothing Then
      Dim dr() As DataRow = dt.Select("ID='" & Replace(bestandeskontoID, "'", "''") & "'")
      If dr.Length = 1 Then
        kategorie = Check.IsVar(dr(0)("KATEGORIE"))
      End If
    End If
    Dim hrm2 As String = ResolveKontoHRM2(kategorie, anlagenKlasse, koreKonto, firstPart)
    Return hrm2
  End Function
  ''' <summary>
  ''' Rules are tested top to bottom and the first match wins, so their order matters: koreKonto
  ''' "570200" with class "503" gives "100.7900", not "710.7200". A class starting with "6" gives an
  ''' empty string only if no earlier rule matched. Anything unmatched keeps the default "090.0290".
  ''' </summary>
  Private Shared Function ResolveKontoHRM2(kontoHRM2 As String, anlagenKlasse As String, koreKonto As String, firstPart As Boolean) As String
    Dim hrm2 As String = "090.0290"
    If kontoHRM2.Length <> 0 Then
      hrm2 = kontoHRM2
    ElseIf anlagenKlasse = "507" Then
      hrm2 = "020.0220"
    ElseIf koreKonto = "570200" Then
      hrm2 = "100.7900"
    ElseIf koreKonto.StartsWith("51051") Then
        hrm2 = "140.1500"
    ElseIf koreKonto.StartsWith("51052") Then
        hrm2 = "160.1620"
    ElseIf koreKonto = "530300" Then
        hrm2 = "340.1610"
    ElseIf anlagenKlasse = "575" Or koreKonto = "550300" Then
      hrm2 = "410.4120"
    ElseIf anlagenKlasse = "502" And koreKonto.StartsWith("560") Then
      hrm2 = "620.6150"
    ElseIf anlagenKlasse = "502" And koreKonto = "570800" Then
      hrm2 = "740.7710"
    ElseIf koreKonto = "570700" Then
      hrm2 = "701.7100"
    ElseIf anlagenKlasse = "503" Or koreKonto = "570500" Then
      hrm2 = "710.7200"
    ElseIf koreKonto.StartsWith("5704") Then
      hrm2 = "720.7300"
    ElseIf anlagenKlasse.StartsWith("6") Then
      hrm2 = ""
    End If
    ' Only an eight-character result is split. With firstPart, characters 0 to 2 are kept ("090"
    ' from "090.0290"); otherwise everything from position 4 is kept ("0290"). Results of any
    ' other length, including the empty string, are returned whole.
    If hrm2.Length = 8 Then
      If firstPart Then
        hrm2 = hrm2.Substring(0, 3)
      Else
        hrm2 = hrm2.Substring(4)
      End If
    End If
    Return hrm2
  End Function
  ''' <summary>
  ''' Restricted to TYP='Y' rows with GRUPPE3 'ANBU'; GetAbfragetabelleFinanzkonten runs the same
  ''' query without the group filter.
  ''' </summary>
  Public Shared Function GetBestandeskonten(connectString As String) As DataTable
    Dim dt As DataTable = Nothing
    Dim strSql As String
    strSql = " SELECT ID"
    strSql &= ", BEZ"
    strSql &= ", KATEGORIE"
    strSql &= ", GRUPPE5"
    strSql &= " FROM Stamm"
    strSql &= " WHERE TYP='Y'"
    strSql &= " AND GRUPPE3='ANBU'"
    dt = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)
    Return dt
  End Function
  Public Shared Function GetAbfragetabelleFinanzkonten(connectString As String) As DataTable
    Dim dt As DataTable = Nothing
    Dim strSql As String
    strSql = " SELECT ID"
    strSql &= ", BEZ"
    strSql &= ", KATEGORIE"
    strSql &= ", GRUPPE5"
    strSql &= " FROM Stamm"
    strSql &= " WHERE TYP='Y'"
    dt = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)
    Return dt
  End Function
  ''' <summary>
  ''' strGruppe holds the quoted IN list, so the query returns the S and T account types together
  ''' with their KONTO column.
  ''' </summary>
  Public Shared Function GetAbfragetabelleKoreKonten(connectString As String) As DataTable
    Dim dt As DataTable = Nothing
    Dim strGruppe As String = "'S'"
    strGruppe &= ",'T'"
    Dim strSql As String
    strSql = " SELECT ID"
    strSql &= ", BEZ"
    strSql &= ", TYP"
    strSql &= ", KONTO"
    strSql &= " FROM Stamm"
    strSql &= " WHERE TYP IN (" & strGruppe & ")"
    dt = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)
    Return dt
  End Function
End Class
End Namespace
