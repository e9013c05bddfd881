' Holds the record type for cfCockpitData rows, one per year, card, indicator and optionally
' Gemeinde, carrying target, actual and twelve monthly values. Save validates the key fields,
' looks up an existing row with the same key, and then either edits it through Db.RecEdit or adds
' one through Db.RecAdd, passing column names and values as parallel string arrays. The other
' Karten methods read and delete the same table by its column names, and CopySollwerte writes
' through this Save.
Imports gecko.lib.Data
Imports gecko.lib.Runtime

Namespace Controlling
Partial Public Class Karten
    ''' <summary>
    ''' Table name used by Save and by the existence check in Delete.
    ''' </summary>
    Private Const cTableName As String = "cfCockpitData"

    Public Class Item
        ''' <summary>
        ''' Wird für Grunddaten nicht benötigt!
        ''' </summary>
        Public ID As String
        Public BuchJahr As String
        Public Controllingkarte As String
        Public Indikator As String
        Public Gemeinde As String
        Public Einheit As String
        Public WertSoll As Double
        Public WertIST As Double
        ''' <summary>
        ''' Index 0 maps to column MONAT01 through index 11 to MONAT12.
        ''' </summary>
        Public WertMonat() As Double

        Public Sub New()
            ID = String.Empty
            BuchJahr = String.Empty
            Controllingkarte = String.Empty
            Indikator = String.Empty
            Gemeinde = String.Empty
            Einheit = String.Empty
            WertSoll = 0.0
            WertIST = 0.0
            ' ReDim WertMonat(11) creates twelve zero entries, so a new item saves all months as 0
            ' unless they are set.
            ReDim WertMonat(11)
        End Sub

        ''' <summary>
        ''' Returns an empty string on success or an error message. A single existing record
        ''' matching year, card, indicator and Gemeinde (or no Gemeinde, if not set) is edited;
        ''' otherwise a new record is added.
        ''' </summary>
        Public Function Save(ByVal boolAddAutoValue As Boolean, ByVal benutzerID As String, ByVal connectString As String) As String

            ' A value of "-" counts as undefined, like an empty string; Gemeinde and Einheit are
            ' not checked.
            If BuchJahr.Length = 0 Or BuchJahr = "-" Then
                Return "JAHR nicht definiert"
            ElseIf Controllingkarte.Length = 0 Or Controllingkarte = "-" Then
                Return "CKARTE nicht definiert"
            ElseIf Indikator.Length = 0 Or Indikator = "-" Then
                Return "CINDIKATOR nicht definiert"

            End If

            ' A new ID is only needed for an insert. For an edit it is replaced below by the
            ' stored ID.
            If ID.Length = 0 Then
                ID = gecko.lib.Data.Db.GetNewID
            End If
            If WertSoll.ToString.ToLower = "n. def." Then
                WertSoll = 0 'Fehlerhaft!
            End If
            If WertIST.ToString.ToLower = "n. def." Then
                WertIST = 0 'Fehlerhaft!
            End If
            For iMonat As Integer = 0 To WertMonat.Length - 1
                If WertMonat(iMonat).ToString.ToLower = "n. def." Then
                    WertMonat(iMonat) = 0 'Fehlerhaft!
                End If
            Next

            'Es ist nur ein Satz als Record je Jahr/CKarte/Indikator erlaubt:
            Dim colRecords As ArrayList
            Dim boolInsertMode As Boolean = False
            Dim sSQL As String
            ' With boolAddAutoValue the lookup reads SOLL so an existing row keeps its stored
            ' target value; otherwise it reads only the ID.
            If boolAddAutoValue Then
                sSQL = "Select SOLL From cfCockpitData"
            Else
                sSQL = "Select ID From cfCockpitData"
            End If

            sSQL &= " Where CKARTE='" & Replace(Controllingkarte, "'", "''") & "'"
            sSQL &= " And CINDIKATOR='" & Replace(Indikator, "'", "''") & "'"
            sSQL &= " And JAHR='" & Replace(BuchJahr, "'", "''") & "'"
            ' Without Gemeinde only the rows without a Gemeinde match, so no Gemeinde's row is edited.
            If Gemeinde.Length <> 0 Then
                sSQL &= " And GEMEINDE='" & Replace(Gemeinde, "'", "''") & "'"
            Else
                sSQL &= " And (GEMEINDE Is Null Or GEMEINDE='')"
            End If

            colRecords = gecko.lib.Data.Db.LoadDataArray(sSQL, connectString)
            ' Only exactly one match sets boolInsertMode, which selects RecEdit below; no match,
            ' several matches or a failed load leave it False, so a new row is added with the ID
            ' generated above.
            If (colRecords IsNot Nothing AndAlso colRecords.Count = 1) Then
                boolInsertMode = True
                If boolAddAutoValue Then
                    If Check.IsDouble(colRecords(0)) Then
                        WertSoll = CDbl(colRecords(0))
                    End If
                    ' The ID query reuses the same Where clause by cutting the "Select SOLL"
                    ' prefix, e.g. "Select SOLL From cfCockpitData Where ..." becomes "Select ID
                    ' From cfCockpitData Where ..."; the cut relies on sSQL starting exactly with
                    ' that prefix.
                    Dim colIDs As ArrayList = gecko.lib.Data.Db.LoadDataArray("Select ID" & sSQL.Substring("Select SOLL".Length), connectString)
                    If (colIDs IsNot Nothing AndAlso colIDs.Count = 1) Then
                        ID = Check.IsVar(colIDs(0))
                    End If
                Else
                    ' Without boolAddAutoValue the single loaded value is the stored ID, which
                    ' replaces the generated one so the edit targets that row.
                    ID = Check.IsVar(colRecords(0))
                End If
            End If

            'Attributes:
            Dim sAttWhere(2) As String
            Dim sAttWhereValue(2) As String
            ' Where columns and their values are parallel arrays. Gemeinde adds a fourth pair only
            ' when it is set; without it the record found above is edited by its ID.
            If Gemeinde.Length = 0 Then
                sAttWhere(0) = "ID"
                sAttWhere(1) = "CKARTE"
                sAttWhere(2) = "CINDIKATOR"
            Else
                ReDim sAttWhere(3)
                ReDim sAttWhereValue(3)
                sAttWhere(0) = "JAHR"
                sAttWhere(1) = "CKARTE"
                sAttWhere(2) = "CINDIKATOR"
                sAttWhere(3) = "GEMEINDE"
            End If
            sAttWhereValue(0) = BuchJahr
            sAttWhereValue(1) = Controllingkarte
            sAttWhereValue(2) = Indikator
            If Gemeinde.Length <> 0 Then
                sAttWhereValue(3) = Gemeinde
            Else
                ' Here index 0 holds ID instead of the year, matching sAttWhere(0) = "ID" set
                ' above.
                sAttWhereValue(0) = ID
            End If

            ' Nineteen columns are written without Gemeinde (indices 0 to 18); with Gemeinde the
            ' arrays grow to twenty so GEMEINDE lands at index 19. Names and values must stay
            ' aligned by index.
            Dim sAtt(18) As String
            Dim sAttValue(18) As String
            If Gemeinde.Length = 0 Then
                sAtt(0) = "ID"
                sAtt(1) = "JAHR"
                sAtt(2) = "CKARTE"
                sAtt(3) = "CINDIKATOR"
                sAtt(4) = "ME"
                sAtt(5) = "IST"
                sAtt(6) = "SOLL"
                sAtt(7) = "MONAT01"
                sAtt(8) = "MONAT02"
                sAtt(9) = "MONAT03"
                sAtt(10) = "MONAT04"
                sAtt(11) = "MONAT05"
                sAtt(12) = "MONAT06"
                sAtt(13) = "MONAT07"
                sAtt(14) = "MONAT08"
                sAtt(15) = "MONAT09"
                sAtt(16) = "MONAT10"
                sAtt(17) = "MONAT11"
                sAtt(18) = "MONAT12"
            Else
                ReDim sAtt(19)
                ReDim sAttValue(19)
                sAtt(0) = "ID"
                sAtt(1) = "JAHR"
                sAtt(2) = "CKARTE"
                sAtt(3) = "CINDIKATOR"
                sAtt(4) = "ME"
                sAtt(5) = "IST"
                sAtt(6) = "SOLL"
                sAtt(7) = "MONAT01"
                sAtt(8) = "MONAT02"
                sAtt(9) = "MONAT03"
                sAtt(10) = "MONAT04"
                sAtt(11) = "MONAT05"
                sAtt(12) = "MONAT06"
                sAtt(13) = "MONAT07"
                sAtt(14) = "MONAT08"
                sAtt(15) = "MONAT09"
                sAtt(16) = "MONAT10"
                sAtt(17) = "MONAT11"
                sAtt(18) = "MONAT12"
                sAtt(19) = "GEMEINDE"
            End If
            sAttValue(0) = ID
            sAttValue(1) = BuchJahr
            sAttValue(2) = Controllingkarte
            sAttValue(3) = Indikator
            sAttValue(4) = Einheit
            ' Numbers are passed as text from Double.ToString, which formats with the current
            ' culture.
            sAttValue(5) = WertIST.ToString
            sAttValue(6) = WertSoll.ToString
            ' Monthly value m goes to index 7 + m, e.g. WertMonat(0) to MONAT01 at index 7.
            sAttValue(7) = WertMonat(0).ToString
            sAttValue(8) = WertMonat(1).ToString
            sAttValue(9) = WertMonat(2).ToString
            sAttValue(10) = WertMonat(3).ToString
            sAttValue(11) = WertMonat(4).ToString
            sAttValue(12) = WertMonat(5).ToString
            sAttValue(13) = WertMonat(6).ToString
            sAttValue(14) = WertMonat(7).ToString
            sAttValue(15) = WertMonat(8).ToString
            sAttValue(16) = WertMonat(9).ToString
            sAttValue(17) = WertMonat(10).ToString
            sAttValue(18) = WertMonat(11).ToString
            If Gemeinde.Length <> 0 Then
                sAttValue(19) = Gemeinde
            End If

            Dim sErr As String = ""
            If boolInsertMode Then
                ' Both calls receive the full column set, so an edit also overwrites IST, SOLL and
                ' all twelve months with this item's values.
                sErr = Db.RecEdit(cTableName, sAtt, sAttValue, sAttWhere, sAttWhereValue, benutzerID, connectString)
            Else
                sErr = Db.RecAdd(cTableName, sAtt, sAttValue, benutzerID, connectString)
            End If

            ' The result from RecEdit or RecAdd is returned unchanged; callers such as
            ' CopySollwerte treat any non-empty text as failure.
            Return sErr

        End Function

    End Class

End Class
End Namespace
