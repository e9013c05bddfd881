' Builds DataColumn definitions for a fixed set of tables. Each column gets a non-nullable string
' type, a caption equal to its name, a maximum length looked up by table and column name, and an
' optional cleaned default value. CollectDataColumns pairs names with values by index and passes
' each pair to GetColumn. GetColumn checks shared column names first and hands Adresse and Jumbo
' columns to their own lookup helpers. Names matched nowhere keep the DataColumn default length.
Imports gecko.[lib].Runtime

Namespace Data
  Public Class DataMapping

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Element n of strFeldWert becomes the default of column strFeldName(n), so the value array
    ''' must be at least as long as the name array; an empty name array gives an empty column array.
    ''' </summary>
    Public Shared Function CollectDataColumns(tableName As String, strFeldName() As String, strFeldWert() As String) As DataColumn()
      Dim result(strFeldName.Length - 1) As DataColumn
      Dim n As Integer
      For n = 0 To strFeldName.Length - 1
        result(n) = GetColumn(tableName, strFeldName(n), strFeldWert(n))
      Next

      Return result
    End Function

    Public Shared Function GetColumn(tableName As String, columnName As String, Optional defValue As String = "") As DataColumn
      Dim dc As New DataColumn
      dc.DataType = Type.GetType("System.String")
      dc.AllowDBNull = False
      dc.Caption = columnName
      dc.ColumnName = columnName

      ' The shared audit and key columns are tested before the table name, so they get the same
      ' length in every table and never reach the table branches; for example LC in Adresse gets 1
      ' here and SetColumnsAdresse is not called.
      If columnName = "AREAID" Then
        dc.MaxLength = 20
      ElseIf columnName = "BENUTZER" Then
        dc.MaxLength = 150
      ElseIf columnName = "MDATUM" Then
        dc.MaxLength = 10
      ElseIf columnName = "LC" Then
        dc.MaxLength = 1
      ElseIf columnName = "ADRESSE_ID" Then
        dc.MaxLength = 40

      ElseIf tableName = "Portal_Users" Then
        If columnName = "ID" Or columnName = "RoleID" Then
          dc.MaxLength = 40
        ElseIf columnName = "ACCOUNT" Or columnName = "GRUPPE" Then
          dc.MaxLength = 20
        ElseIf columnName = "BEZ" Or columnName = "KENNWORT" Or columnName = "ApplicationName" Then
          dc.MaxLength = 50
        ElseIf columnName = "EMAIL" Then
          dc.MaxLength = 150
        ElseIf columnName = "LastRequest" Then
          dc.MaxLength = 255
        ElseIf columnName = "AUTHUSER" Or columnName = "WEBUSER" Then
          dc.MaxLength = 0
          ' AUTHUSER and WEBUSER are the only non-string columns produced here, so their default
          ' takes the Else branch below and is assigned untrimmed.
          dc.DataType = Type.GetType("System.Int16")
        End If
      ElseIf tableName = "Portal_UserRoles" Then
        If columnName = "UserID" Or columnName = "RoleID" Then
          dc.MaxLength = 40
        End If
      ElseIf tableName = "Adresse" Then
        ' The Adresse helper only changes MaxLength, so the string type set above is kept.
        dc = SetColumnsAdresse(columnName, dc)
      ElseIf tableName = "AdrKontakt" Then
        If columnName = "ID" Or columnName = "ID2" Then
          dc.MaxLength = 40
        End If
      ElseIf tableName = "Jumbo" Then
        dc = SetColumnsJumboplaner(columnName, dc)
      End If

      ' An empty defValue gives no default at all, but a whitespace-only one passes this test: "
      ' " trims to empty and becomes "-", as do "--" and "---"; any other string is trimmed and
      ' passed through gFormat.StripHochkomma.
      If defValue.Length <> 0 Then
        If dc.DataType.FullName = "System.String" Then
          Dim _value As String = defValue.Trim
          If _value.Length = 0 Or _value = "--" Or _value = "---" Then
            _value = "-"
          Else
            _value = gFormat.StripHochkomma(_value)
          End If

          dc.DefaultValue = _value
        Else
          dc.DefaultValue = defValue
        End If
      End If

      Return dc
    End Function

    ''' <summary>
    ''' Sets only MaxLength on the passed column and returns the same instance; a name listed in two
    ''' branches takes the first, so BEZ4 gets 20, not 50.
    ''' </summary>
    Private Shared Function SetColumnsAdresse(columnName As String, dc As DataColumn) As DataColumn

      If columnName = "ID" Or columnName = "REFID" Then
        dc.MaxLength = 40

      ElseIf columnName = "TYP" Or columnName = "VERSAND" _
          Or columnName = "KENNUNG" Then
        dc.MaxLength = 1

      ElseIf columnName = "USEPFADR" Then
        dc.MaxLength = 2

      ElseIf columnName = "KANTON" Then
        dc.MaxLength = 5

      ElseIf columnName = "GEBDATUM" Or columnName = "TODESDATUM" Or columnName = "GULTIGVON" _
      Or columnName = "GULTIGBIS" Or columnName = "POSTFACH" Then
        dc.MaxLength = 10

      ElseIf columnName = "PLZ" Or columnName = "PFPLZ" Then
        dc.MaxLength = 15

      ElseIf columnName = "VERSICHERTENNR" Or columnName = "AHVNR" Then
        dc.MaxLength = 16

      ElseIf columnName = "FAX" Or columnName = "TEL" _
      Or columnName = "NATEL" Or columnName = "BEZ4" Or columnName = "DEBITOR" Or columnName = "BRANCHE" _
      Or columnName = "KONZERN" Or columnName = "KONTO" Or columnName = "LAND" Or columnName = "NATION" _
      Or columnName = "SB1" Or columnName = "SB2" Or columnName = "ZIVILSTAND" Or columnName = "KONFESSION" _
      Or columnName = "AUFENTHALTSSTATUS" Or columnName = "ADRNREXT" Or columnName = "ADRNREXT2" Then
        dc.MaxLength = 20

      ElseIf columnName = "ORT" Or columnName = "PFORT" Or columnName = "NACHNAME" Or columnName = "RUFNAME" _
        Or columnName = "TITEL" Then
        dc.MaxLength = 30

      ElseIf columnName = "BEZ" Or columnName = "BEZ1" Or columnName = "BEZ3" _
      Or columnName = "BEZ4" Or columnName = "STRASSE" Or columnName = "HTML" Or columnName = "BANK" _
      Or columnName = "BANKKTO" Or columnName = "PCKONTO" Or columnName = "REFERENZ" _
      Or columnName = "FUNKTION" Or columnName = "HEIMATORT1" Or columnName = "HEIMATORT2" _
      Or columnName = "HEIMATORT3" Then
        dc.MaxLength = 50

      ElseIf columnName = "VORNAME" Then
        dc.MaxLength = 100

      ElseIf columnName = "EMAIL" Then
        dc.MaxLength = 150

      ElseIf columnName = "BEZ2" Or columnName = "INFO1" Or columnName = "INFO2" Or columnName = "POSTADR" _
      Or columnName = "INSTITUTION" Or columnName = "OLENTRYID" Then
        dc.MaxLength = 255

      ElseIf columnName = "NOTIZ" Then
        dc.MaxLength = 1073741823
      End If

      Return dc
    End Function

    ''' <summary>
    ''' Follows the same pattern as the Adresse lookup for Jumbo columns; any name not listed keeps
    ''' the length GetColumn gave it.
    ''' </summary>
    Private Shared Function SetColumnsJumboplaner(columnName As String, dc As DataColumn) As DataColumn

      If columnName = "ID" Or columnName = "USER_ID" Or columnName = "SERIEID" Then
        dc.MaxLength = 40
      ElseIf columnName = "BLOCK" Then
        dc.MaxLength = 1
      ElseIf columnName = "MONAT" Then
        dc.MaxLength = 2
      ElseIf columnName = "JAHR" Then
        dc.MaxLength = 4
      ElseIf columnName = "VON" Or columnName = "BIS" Then
        dc.MaxLength = 5
      ElseIf columnName = "DATUM" Or columnName = "DATSORT" Then
        dc.MaxLength = 10
      ElseIf columnName = "GRUPPE_ID" Then
        dc.MaxLength = 20
      ElseIf columnName = "NOTIZ" Or columnName = "OLENTRYID" Then
        dc.MaxLength = 255
      End If

      Return dc
    End Function

  End Class
End Namespace
