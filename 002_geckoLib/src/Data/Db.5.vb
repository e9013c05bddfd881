' Supplies the default value for a database column, given its table and column names.
' Table-specific rules are checked first. Otherwise any numeric column defaults to "0", and every
' other column defaults to "-".
Imports gecko.runtime


Namespace Data

    Partial Public Class Db

#Region " Public shared Methods "


#Region "GetDefaultValue"
        ''' ----------------------------------------------------------------------
        ''' <summary>
        ''' Gibt den Default-Wert ein einem bestimmten Tabellefeld zurück
        ''' </summary>
        ''' <param name="strColumnName">Name des Datenbankfeldes</param>
        ''' <param name="strTableName">Name der Tabelle</param>
        ''' <returns>Default-Wert</returns>
        ''' ----------------------------------------------------------------------
#End Region
        Public Overloads Shared Function GetDefaultValue(ByVal strColumnName As String, ByVal strTableName As String) As String
            Dim strUpperCOLUMN_NAME As String
            Dim strUpperTABLE_NAME As String

            ' Both names are uppercased so matching ignores case; both arguments must be non-null,
            ' since ToUpper on Nothing throws.
            strUpperCOLUMN_NAME = strColumnName.ToUpper
            strUpperTABLE_NAME = strTableName.ToUpper

            ' A table match whose column test fails does not return here. It falls through to the
            ' numeric check below. For example, Adresse/VERSAND gives "0", but PenVern/VERSAND
            ' gives "N".
            Select Case strUpperTABLE_NAME
                Case "Mandant".ToUpper
                    If strUpperCOLUMN_NAME.ToUpper.StartsWith("FLAG") Then Return "0"
                Case "Adresse".ToUpper
                    If strUpperCOLUMN_NAME = "VERSAND" Then Return "0"

                Case "Faktura".ToUpper, "PendenzSteuer".ToUpper
                    If strUpperCOLUMN_NAME = "AKONTO" Then Return "0"
                Case "Besitzer".ToUpper, "ParzRechte".ToUpper
                    ' ANTEILNENNER and ANTEILZAEHLER default to "1" in every table that lists
                    ' them.
                    If strUpperCOLUMN_NAME = "ANTEILNENNER" Or strUpperCOLUMN_NAME = "ANTEILZAEHLER" Then Return "1"
                Case "PenAdr".ToUpper
                    If strUpperCOLUMN_NAME = "ANTEILNENNER" Or strUpperCOLUMN_NAME = "ANTEILZAEHLER" Then Return "1"
                    If strUpperCOLUMN_NAME = "DEFADR" Then Return "0"
                Case "PenVern".ToUpper, "PendenzVern".ToUpper
                    If strUpperCOLUMN_NAME = "INFORM" Or strUpperCOLUMN_NAME = "ANTEILNENNER" Or strUpperCOLUMN_NAME = "ANTEILZAEHLER" Then Return "1"
                    If strUpperCOLUMN_NAME = "VERSAND" Or strUpperCOLUMN_NAME = "RETOUR" Then Return "N"
                Case "PendenzAdr".ToUpper
                    If strUpperCOLUMN_NAME = "ANTEILNENNER" Or strUpperCOLUMN_NAME = "ANTEILZAEHLER" Then Return "1"
                    If strUpperCOLUMN_NAME = "DEFADR" Then Return "0"
                Case "PendenzAdrParz".ToUpper
                    If strUpperCOLUMN_NAME = "ANTEILNENNER" Or strUpperCOLUMN_NAME = "ANTEILZAEHLER" Then Return "1"

            End Select
            'Integer-Wert (DB_INTEGER) sind generell auf Null zu setzen
            If IsNumericDbField(strTableName, strColumnName) Then
                ' IsNumericDbField receives the names in their original casing, not the uppercased
                ' copies.
                Return "0"
            End If
            ' Reached only when no table rule matched and the column is not numeric, such as an
            ' unlisted text column.
            Return "-"

        End Function

#End Region

    End Class


End Namespace
