' Widens text columns in a fixed set of tables to minimum lengths, then moves dates earlier than
' 1900-01-01 in case-position tables up to that date. KumulativeÄnderungen runs the column checks
' in order, then calls KumulativeÄnderungResizePLZ, then KumulativeÄnderungCorrectDatumEingang. It
' stops at the first failure and returns a German message naming the table and field. An empty
' string means every step succeeded. The only shared state is the connection string, which is
' given to the constructor and passed to every Db call.
Imports gecko.lib.Data

Namespace Data
    Public Class UpdateKumule

        ''' <summary>
        ''' Set once by the constructor and passed unchanged to every Db helper call, so all work in
        ''' one instance goes to the same database.
        ''' </summary>
        Private m_connectString As String = ""

#Region ".ctor"

        Public Sub New(ByVal connectString As String)
            Me.m_connectString = connectString
        End Sub
#End Region

#Region "InputField Resize"

        ''' <summary>
        ''' Public entry point. Each column is grown only when Db.FieldSize reports less than the
        ''' target and is never shrunk, so a second run finds the columns already wide enough and
        ''' changes nothing. Example: SUBREGISTER at 50 is resized to 100; at 120 it is left alone.
        ''' Resizes done before a failure are not undone here.
        ''' </summary>
        Public Function KumulativeÄnderungen() As String
            Dim resp As String

            '** SubRegister
            Dim tbl As String = "Settings"
            ' A table that does not exist is skipped without an error, so databases that lack some
            ' of these tables still finish with an empty result.
            If Db.DbTableExists(tbl, m_connectString) Then
                '** SubRegister ändern
                Dim fld As String = "SUBREGISTER"
                If Db.FieldSize(tbl, fld, m_connectString) < 100 Then
                    If Not Db.DbFieldResize(tbl, fld, 100, m_connectString) Then
                        Return "Feld " & fld & " in Tabelle " & tbl & " konnte nicht erhöht werden."
                    End If
                End If

                '** Eintrag ändern
                fld = "EINTRAG"
                If Db.FieldSize(tbl, fld, m_connectString) < 100 Then
                    If Not Db.DbFieldResize(tbl, fld, 100, m_connectString) Then
                        Return "Feld " & fld & " in Tabelle " & tbl & " konnte nicht erhöht werden."
                    End If
                End If

                '** Wert ändern
                fld = "WERT"
                If Db.FieldSize(tbl, fld, m_connectString) < 100 Then
                    If Not Db.DbFieldResize(tbl, fld, 100, m_connectString) Then
                        Return "Feld " & fld & " in Tabelle " & tbl & " konnte nicht erhöht werden."
                    End If
                End If

                '** Anwender ändern
                fld = "ANWENDER"
                ' ANWENDER and BENUTZER have a target of 150, not the 100 used for the other
                ' Settings columns.
                If Db.FieldSize(tbl, fld, m_connectString) < 150 Then
                    If Not Db.DbFieldResize(tbl, fld, 150, m_connectString) Then
                        Return "Feld " & fld & " in Tabelle " & tbl & " konnte nicht erhöht werden."
                    End If
                End If
                '** Benutzer ändern
                fld = "BENUTZER"
                If Db.FieldSize(tbl, fld, m_connectString) < 150 Then
                    If Not Db.DbFieldResize(tbl, fld, 150, m_connectString) Then
                        Return "Feld " & fld & " in Tabelle " & tbl & " konnte nicht erhöht werden."
                    End If
                End If
            End If

            '** Stamm.GRUPPE1 erhöhen
            tbl = "Stamm"
            If Db.DbTableExists(tbl, m_connectString) Then
                Dim fld As String = "GRUPPE1"
                If Db.FieldSize(tbl, fld, m_connectString) < 40 Then
                    If Not Db.DbFieldResize(tbl, fld, 40, m_connectString) Then
                        Return "Feld " & fld & " in Tabelle " & tbl & " konnte nicht erhöht werden."
                    End If
                End If
            End If

            '** Grab.Koord1/2 erhöhen
            tbl = "Grab"
            If Db.DbTableExists(tbl, m_connectString) Then
                Dim fld As String = "KOORD1"
                If Db.FieldSize(tbl, fld, m_connectString) < 30 Then
                    If Not Db.DbFieldResize(tbl, fld, 30, m_connectString) Then
                        Return "Feld " & fld & " in Tabelle " & tbl & " konnte nicht erhöht werden."
                    End If
                End If
                fld = "KOORD2"
                If Db.FieldSize(tbl, fld, m_connectString) < 30 Then
                    If Not Db.DbFieldResize(tbl, fld, 30, m_connectString) Then
                        Return "Feld " & fld & " in Tabelle " & tbl & " konnte nicht erhöht werden."
                    End If
                End If
            End If

            '** DocFolder und Typ erhöhen
            Dim tables(3) As String
            tables(0) = "AdresseDok"
            tables(1) = "InventarDok"
            tables(2) = "PendenzDok"
            tables(3) = "PenDok"
            ' Each document table that exists gets TYP of at least 20 and DOCFNAME of at least
            ' 255. These messages lead with the table name, unlike the messages above.
            For i As Integer = 0 To tables.Length - 1
                If Db.DbTableExists(tables(i), m_connectString) Then
                    Dim fld As String = "TYP"
                    If Db.FieldSize(tables(i), fld, m_connectString) < 20 Then
                        If Not Db.DbFieldResize(tables(i), fld, 20, m_connectString) Then
                            Return "Tabelle " & tables(i) & ": Feld " & fld & " konnte nicht erhöht werden."
                        End If
                    End If
                    fld = "DOCFNAME"
                    If Db.FieldSize(tables(i), fld, m_connectString) < 255 Then
                        If Not Db.DbFieldResize(tables(i), fld, 255, m_connectString) Then
                            Return "Tabelle " & tables(i) & ": Feld " & fld & " konnte nicht erhöht werden."
                        End If
                    End If
                End If
            Next


            '** Bez1 anpassen
            Dim tables2(6) As String
            tables2(0) = "Adresse"
            tables2(1) = "PenAdr"
            tables2(2) = "PenEins"
            tables2(3) = "PenVern"
            tables2(4) = "PenRecht"
            tables2(5) = "PendenzRecht"
            tables2(6) = "PendenzAdr"
            For i As Integer = 0 To tables2.Length - 1
                If Db.DbTableExists(tables2(i), m_connectString) Then
                    Dim fld As String = "BEZ"
                    ' In Adresse the column is named BEZ1; every other table in this list uses
                    ' BEZ.
                    If tables2(i) = "Adresse" Then fld = "BEZ1"
                    If Db.FieldSize(tables2(i), fld, m_connectString) < 255 Then
                        If Not Db.DbFieldResize(tables2(i), fld, 255, m_connectString) Then
                            Return "Tabelle " & tables2(i) & ": Feld " & fld & " konnte nicht erhöht werden."
                        End If
                    End If
                End If
            Next

            ' The PLZ resizes run only after all earlier resizes have succeeded, and the date
            ' correction runs only after those. The first non-empty message is passed straight
            ' back to the caller.
            resp = KumulativeÄnderungResizePLZ()
            If resp.Length > 0 Then Return resp

            resp = KumulativeÄnderungCorrectDatumEingang()
            If resp.Length > 0 Then Return resp


            Return ""
        End Function

        ''' <summary>
        ''' Same check-then-grow pattern with a target of 15 for the PLZ columns: Adresse (PLZ,
        ''' PFPLZ), AdrKontakt, Inkasso (PLZ, PLZ2), PenAdr, PenEins, PenVern and Meldung. Returns
        ''' the first failure, or an empty string.
        ''' </summary>
        Private Function KumulativeÄnderungResizePLZ() As String
            If Db.DbTableExists("Adresse", m_connectString) Then
                Dim fld As String = "PLZ"
                Dim feldLänge As Integer = Db.FieldSize("Adresse", fld, m_connectString)
                ' Example: a PLZ column of length 10 is resized to 15; one of length 15 or more is
                ' left unchanged.
                If feldLänge < 15 Then
                    If Not Db.DbFieldResize("Adresse", "PLZ", 15, m_connectString) Then
                        Return "Tabelle Adresse: Feld PLZ konnte nicht erhöht werden."
                    End If
                End If
                fld = "PFPLZ"
                feldLänge = Db.FieldSize("Adresse", fld, m_connectString)
                If feldLänge < 15 Then
                    If Not Db.DbFieldResize("Adresse", "PFPLZ", 15, m_connectString) Then
                        Return "Tabelle Adresse: Feld PFPLZ konnte nicht erhöht werden."
                    End If
                End If
            End If

            If Db.DbTableExists("AdrKontakt", m_connectString) Then
                Dim fld As String = "PLZ"
                Dim feldLänge As Integer = Db.FieldSize("AdrKontakt", fld, m_connectString)
                If feldLänge < 15 Then
                    If Not Db.DbFieldResize("AdrKontakt", "PLZ", 15, m_connectString) Then
                        Return "Tabelle AdrKontakt: Feld PLZ konnte nicht erhöht werden."
                    End If
                End If
            End If

            If Db.DbTableExists("Inkasso", m_connectString) Then
                Dim fld As String = "PLZ"
                Dim feldLänge As Integer = Db.FieldSize("Inkasso", fld, m_connectString)
                If feldLänge < 15 Then
                    If Not Db.DbFieldResize("Inkasso", "PLZ", 15, m_connectString) Then
                        Return "Tabelle Inkasso: Feld PLZ konnte nicht erhöht werden."
                    End If
                End If
                fld = "PLZ2"
                feldLänge = Db.FieldSize("Inkasso", fld, m_connectString)
                If feldLänge < 15 Then
                    If Not Db.DbFieldResize("Inkasso", "PLZ2", 15, m_connectString) Then
                        Return "Tabelle Inkasso: Feld PLZ2 konnte nicht erhöht werden."
                    End If
                End If
            End If


            If Db.DbTableExists("PenAdr", m_connectString) Then
                Dim fld As String = "PLZ"
                Dim feldLänge As Integer = Db.FieldSize("PenAdr", fld, m_connectString)
                If feldLänge < 15 Then
                    If Not Db.DbFieldResize("PenAdr", "PLZ", 15, m_connectString) Then
                        Return "Tabelle PenAdr: Feld PLZ konnte nicht erhöht werden."
                    End If
                End If
            End If


            If Db.DbTableExists("PenEins", m_connectString) Then
                Dim fld As String = "PLZ"
                Dim feldLänge As Integer = Db.FieldSize("PenEins", fld, m_connectString)
                If feldLänge < 15 Then
                    If Not Db.DbFieldResize("PenEins", "PLZ", 15, m_connectString) Then
                        Return "Tabelle PenEins: Feld PLZ konnte nicht erhöht werden."
                    End If
                End If
            End If


            If Db.DbTableExists("PenVern", m_connectString) Then
                Dim fld As String = "PLZ"
                Dim feldLänge As Integer = Db.FieldSize("PenVern", fld, m_connectString)
                If feldLänge < 15 Then
                    If Not Db.DbFieldResize("PenVern", "PLZ", 15, m_connectString) Then
                        Return "Tabelle PenVern: Feld PLZ konnte nicht erhöht werden."
                    End If
                End If
            End If


            If Db.DbTableExists("Meldung", m_connectString) Then
                Dim fld As String = "PLZ"
                Dim feldLänge As Integer = Db.FieldSize("Meldung", fld, m_connectString)
                If feldLänge < 15 Then
                    If Not Db.DbFieldResize("Meldung", "PLZ", 15, m_connectString) Then
                        Return "Tabelle Meldung: Feld PLZ konnte nicht erhöht werden."
                    End If
                End If
            End If


            Return ""
        End Function

        ''' <summary>
        ''' For each FOLGE='00' position row whose DATUM parses as a date before the minimum, this
        ''' sets that row and its related header rows to 01.01.1900. It works on PenPos first (with
        ''' PenKopf and, if present, BauPRO), then on PendenzPos (with Pendenz). It returns the
        ''' first error text reported by the database.
        ''' </summary>
        Private Function KumulativeÄnderungCorrectDatumEingang() As String
            Dim fehler As String
            ' The comparison below is strict, so a date equal to this minimum is not touched.
            Dim datMinimum As New Date(1900, 1, 1)

            '** PenPos
            If Db.DbTableExists("PenPos", m_connectString) Then
                Dim sqlStmt = "Select FALLID, ZNR, DATUM From PenPos"
                sqlStmt += " Where FOLGE='00'"
                Dim dtPenPos As DataTable
                ' If the query result is Nothing, the method stops with a message and the
                ' PendenzPos section does not run.
                dtPenPos = Db.GetDataTable(sqlStmt, m_connectString, Db.ConnectionType.Missing)
                If dtPenPos Is Nothing Then
                    Return "DataTable Baugesuche konnte nicht erstellt werden."
                End If
                ' Cleared before the loop so the check after the loop sees only errors from this
                ' loop.
                fehler = ""
                Dim FallID As String
                Dim ZNr As String
                Dim sDatum As String
                For Each dr As DataRow In dtPenPos.Rows
                    FallID = Runtime.Check.IsVar(dr.Item("FALLID"))
                    ZNr = Runtime.Check.IsVar(dr.Item("ZNR"))
                    sDatum = Runtime.Check.IsVar(dr.Item("DATUM"))
                    ' IsDate is checked first and AndAlso short-circuits, so CDate runs only on
                    ' strings that parse. Example: "31.12.1899" is earlier than the minimum and is
                    ' updated; "01.01.1900" and non-date text are skipped.
                    If Runtime.Check.IsDate(sDatum) AndAlso CDate(sDatum) < datMinimum Then
                        '** PenPos corrigieren
                        sqlStmt = "UPDATE PenPos"
                        ' DATSORT holds the same date in year.month.day order, so it is set
                        ' together with DATUM to keep both columns in step.
                        sqlStmt += " SET DATUM='01.01.1900'"
                        sqlStmt += ", DATSORT='1900.01.01'"
                        ' Single quotes are doubled so that a key containing an apostrophe stays
                        ' inside the SQL string literal.
                        sqlStmt += " Where FALLID ='" & Replace(FallID, "'", "''") & "'"
                        sqlStmt += " And ZNR ='" & Replace(ZNr, "'", "''") & "'"
                        ' DbsExecuteX returns error text. Any non-empty result leaves the loop, so
                        ' later rows stay unprocessed while rows already updated keep their
                        ' changes.
                        fehler = Db.DbsExecuteX(sqlStmt, m_connectString)
                        If fehler.Length > 0 Then Exit For

                        '** PenKopf Eingang corrigieren
                        sqlStmt = "UPDATE PenKopf"
                        sqlStmt += " SET EINGANG='01.01.1900'"
                        ' The PenKopf row is matched by its ID against the position's FALLID,
                        ' together with ZNR.
                        sqlStmt += " Where ID ='" & Replace(FallID, "'", "''") & "'"
                        sqlStmt += " And ZNR ='" & Replace(ZNr, "'", "''") & "'"
                        fehler = Db.DbsExecuteX(sqlStmt, m_connectString)
                        If fehler.Length > 0 Then Exit For


                        '** BauPRO Eingang corrigieren: Eingang_dt und Eingang_Jahr
                        If Db.DbTableExists("BauPRO", m_connectString) Then
                            sqlStmt = "UPDATE BauPRO"
                            sqlStmt += " SET EINGANGDT='01.01.1900'"
                            sqlStmt += ", EINGJAHR='1900'"
                            sqlStmt += " Where FALLID ='" & Replace(FallID, "'", "''") & "'"
                            sqlStmt += " And ZNR ='" & Replace(ZNr, "'", "''") & "'"
                            fehler = Db.DbsExecuteX(sqlStmt, m_connectString)
                            If fehler.Length > 0 Then Exit For
                        End If

                    End If
                Next

                ' Returning here also skips the PendenzPos section when PenPos failed.
                If fehler.Length > 0 Then Return fehler
            End If


            '** Pendenz und PendenzPos
            If Db.DbTableExists("PendenzPos", m_connectString) Then
                ' Same procedure as for PenPos, but BEREICH is part of the key in every UPDATE
                ' below.
                Dim sqlStmt = "Select BEREICH, FALLID, ZNR, DATUM From PendenzPos"
                sqlStmt += " Where FOLGE='00'"
                Dim dtPendPos As DataTable
                dtPendPos = Db.GetDataTable(sqlStmt, m_connectString, Db.ConnectionType.Missing)
                If dtPendPos Is Nothing Then
                    Return "DataTable Fallbewirtschaftung konnte nicht erstellt werden."
                End If
                fehler = ""
                Dim FallBereich As String
                Dim FallID As String
                Dim ZNr As String
                Dim sDatum As String
                For Each dr As DataRow In dtPendPos.Rows
                    FallBereich = Runtime.Check.IsVar(dr.Item("BEREICH"))
                    FallID = Runtime.Check.IsVar(dr.Item("FALLID"))
                    ZNr = Runtime.Check.IsVar(dr.Item("ZNR"))
                    sDatum = Runtime.Check.IsVar(dr.Item("DATUM"))
                    If Runtime.Check.IsDate(sDatum) AndAlso CDate(sDatum) < datMinimum Then
                        '** PendenzPos corrigieren
                        sqlStmt = "UPDATE PendenzPos"
                        sqlStmt += " SET DATUM='01.01.1900'"
                        sqlStmt += ", DATSORT='1900.01.01'"
                        sqlStmt += " Where FALLID ='" & Replace(FallID, "'", "''") & "'"
                        sqlStmt += " And ZNR ='" & Replace(ZNr, "'", "''") & "'"
                        sqlStmt += " And BEREICH ='" & Replace(FallBereich, "'", "''") & "'"
                        fehler = Db.DbsExecuteX(sqlStmt, m_connectString)
                        If fehler.Length > 0 Then Exit For

                        '** Pendenz/Recht Datum erfassung corrigieren
                        sqlStmt = "UPDATE Pendenz"
                        sqlStmt += " SET DATUM1='01.01.1900'"
                        sqlStmt += " Where ID ='" & Replace(FallID, "'", "''") & "'"
                        sqlStmt += " And ZNR ='" & Replace(ZNr, "'", "''") & "'"
                        sqlStmt += " And BEREICH ='" & Replace(FallBereich, "'", "''") & "'"
                        fehler = Db.DbsExecuteX(sqlStmt, m_connectString)
                        If fehler.Length > 0 Then Exit For

                    End If
                Next

                If fehler.Length > 0 Then Return fehler
            End If

            Return ""
        End Function

#End Region

    End Class
End Namespace
