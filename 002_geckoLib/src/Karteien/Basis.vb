' Builds and runs the lookup SQL shared by the Kartei classes. typeOfKartei picks the table and
' its second key column, and the caller's group, area and BEREICH values become WHERE conditions.
' IsExisting and GetValue assemble the same filters and differ in the selected column and in how
' the result is read. SqlSelect only returns a list query for the caller to run. Each string value
' passes through SqlText before it is spliced in, and each query skips rows whose LC is J.
Namespace Karteien
  Public Class Basis
    Private Shared pt As gecko.runtime.DataLayer.ProviderType = gecko.runtime.DataLayer.ProviderType.SqlServer
    ''' <summary>
    ''' Anlagenklasse maps to InventarKlasse keyed by ID alone, InternCode to MyInternCode with
    ''' GRUPPE, Stamm to Stamm with TYP, and Bereich to Bereich with MODUL.
    ''' </summary>
    Friend Enum typeOfKartei
      Anlagenklasse
      InternCode
      Stamm
      Bereich
    End Enum

    ''' <summary>
    ''' Doubles each single quote so the value fits inside a quoted SQL literal; for example, a'b
    ''' becomes a''b. Nothing yields an empty string.
    ''' </summary>
    Friend Shared Function SqlText(ByVal value As String) As String
      If value Is Nothing Then
        Return ""
      End If
      Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns True when GetSingleStringValue returns a non-empty LC for a matching row. For a
    ''' typed table the group column is always compared, even when gruppeID is empty, so a call
    ''' without a group looks for rows whose group column is empty.
    ''' </summary>
    Friend Shared ReadOnly Property IsExisting(ByVal karteiTyp As typeOfKartei, ByVal strID As String, ByVal strAreaID As String, ByVal connectString As String,
                                      Optional ByVal gruppeID As String = "", Optional ByVal bereichID As String = "") As Boolean
      Get
        'strmID = MODUL/TYP/GRUPPE
        'Bedingungen prüfen
        Dim strTableName As String = ""
        Dim strColumnID As String = "ID"
        Dim strColumnStateID As String = ""
        Select Case karteiTyp
          Case typeOfKartei.Anlagenklasse
            strTableName = "InventarKlasse"
          Case typeOfKartei.InternCode 'ID+GRUPPE sind Index
            strTableName = "MyInternCode"
            strColumnStateID = "GRUPPE"

          Case typeOfKartei.Stamm 'ID+TYP+SPRACHENID sind Index
            strTableName = "Stamm"
            strColumnStateID = "TYP"

          Case typeOfKartei.Bereich ' ID+MODUL sind Index
            strTableName = "Bereich"
            strColumnStateID = "MODUL"


        End Select
        Dim strSQL As String = "SELECT LC From " & strTableName

        strSQL &= " WHERE " & strColumnID & "='" & SqlText(strID) & "'"
        If strColumnStateID.Length <> 0 Then
          strSQL &= " And " & strColumnStateID & "='" & SqlText(gruppeID) & "'"
        End If
        If strAreaID.Length <> 0 Then
          strSQL &= " And AREAID='" & SqlText(strAreaID) & "'"
        End If
        ' For Stamm, group E always filters on BEREICH, even with an empty bereichID. Other groups
        ' add BEREICH only when one is given, so group C with no area matches that ID in any
        ' BEREICH.
        If karteiTyp = typeOfKartei.Stamm Then
          If gruppeID = "E" Then
            strSQL &= " And BEREICH='" & SqlText(bereichID) & "'"
          ElseIf bereichID.Length <> 0 Then
            strSQL &= " And BEREICH='" & SqlText(bereichID) & "'"
          End If
        End If
        strSQL &= " And LC<>'J'"
        Dim strResult As String = gecko.runtime.DataLayer.GetSingleStringValue(strSQL, Nothing, connectString, pt, "", Nothing)
        If strResult.Length = 0 Then
          Return False
        Else
          Return True
        End If
      End Get
    End Property

    ''' <summary>
    ''' Returns the named column of a matching row as text. strColumnBEZ is inserted without
    ''' escaping, so it must be a column name. The filters match IsExisting except for the PFSTUFE
    ''' case.
    ''' </summary>
    Friend Shared Function GetValue(ByVal karteiTyp As typeOfKartei, ByVal strColumnBEZ As String, ByVal strID As String, ByVal strAreaID As String, ByVal connectString As String,
                                    Optional ByVal gruppeID As String = "", Optional ByVal bereichID As String = "") As String
      'strmID = MODUL/TYP/GRUPPE
      'Bedingungen prüfen
      Dim strTableName As String = ""
      Dim strColumnID As String = "ID"
      Dim strColumnStateID As String = ""
      Select Case karteiTyp
        Case typeOfKartei.Anlagenklasse
          strTableName = "InventarKlasse"
        Case typeOfKartei.InternCode 'ID+GRUPPE sind Index
          strTableName = "MyInternCode"
          strColumnStateID = "GRUPPE"

        Case typeOfKartei.Stamm 'ID+TYP+SPRACHENID sind Index
          strTableName = "Stamm"
          strColumnStateID = "TYP"

        Case typeOfKartei.Bereich ' ID+MODUL sind Index
          strTableName = "Bereich"
          strColumnStateID = "MODUL"


      End Select
      Dim strSQL As String = "SELECT " & strColumnBEZ & " FROM " & strTableName
      ' For InternCode group PFSTUFE the ID is also tried left-padded to two digits: ID 5 matches
      ' 5 or 05, while ID 12 pads to itself and matches only 12.
      If karteiTyp = typeOfKartei.InternCode And gruppeID = "PFSTUFE" Then
        Dim strTmp As String = "('" & SqlText(strID) & "','" & SqlText(strID.PadLeft(2, "0"c)) & "')"
        strSQL &= " WHERE ID In " & strTmp
      Else
        strSQL &= " WHERE " & strColumnID & "='" & SqlText(strID) & "'"
      End If
      If strColumnStateID.Length <> 0 Then
        strSQL &= " And " & strColumnStateID & "='" & SqlText(gruppeID) & "'"
      End If
      If strAreaID.Length <> 0 Then
        strSQL &= " And AREAID='" & SqlText(strAreaID) & "'"
      End If
      If karteiTyp = typeOfKartei.Stamm Then
        If gruppeID = "E" Then
          strSQL &= " And BEREICH='" & SqlText(bereichID) & "'"
        ElseIf bereichID.Length <> 0 Then
          strSQL &= " And BEREICH='" & SqlText(bereichID) & "'"
        End If
      End If
      strSQL &= " And LC<>'J'"
      Dim strResult As String = gecko.runtime.DataLayer.GetSingleStringValue(strSQL, Nothing, connectString, pt, "", Nothing)
      Return strResult
    End Function

    ''' <summary>
    ''' Returns, without running it, a query listing ID, BEZ and the validity dates of one Stamm TYP
    ''' ordered by ID. BEREICH narrows the list only when given.
    ''' </summary>
    Public Shared Function SqlSelect(ByVal vTyp As String, Optional ByVal vBereichID As String = "") As String
      Dim strSqlCmd As String = "Select ID, BEZ, GULTIGVON, GULTIGBIS"
      strSqlCmd &= " From Stamm"
      strSqlCmd &= " Where TYP='" & SqlText(vTyp) & "'"
      If vBereichID.Length <> 0 Then
        strSqlCmd &= " And BEREICH='" & SqlText(vBereichID) & "'"
      End If
      strSqlCmd &= " And LC<>'J'"
      strSqlCmd &= " Order By ID"

      Return strSqlCmd
    End Function

  End Class

End Namespace
