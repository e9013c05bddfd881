' Reads and writes status entries for a case, identified by FALLID and ZNR plus BEREICH when the
' module is PEKO. The rows live in PenStatus for module BAKO and in PendenzStatus for every other
' module. Item.Save writes one row keyed by ID. For a PEKO "FR" extension it also pushes the new
' end date into two other components. GetItem, Baugesuch, IstEingetragen and the Ist* properties
' read which statuses are still open: LC is not 'J' and, for most checks, BIS is '-' or '--'.
' SetInaktiv and ResetEntscheid retire rows by setting LC to 'J', and ResetStatus closes open
' annulment or suspension rows by writing today's date into BIS.
Imports gecko.runtime


Namespace Akte

    ''' <summary>
    ''' Holds only shared members and nested types, so callers use it without an instance. Every
    ''' database call here passes the shared provider type pt and a caller-supplied connection
    ''' string. Write methods report failure as a message string and success as an empty string.
    ''' </summary>
    Public Class Status


        ''' <summary>
        ''' Status codes as stored in the ART column. StatusName, Save, IstEingetragen and
        ''' GetValueStatus compare against these values, so a new code must also be added to those
        ''' branches.
        ''' </summary>
        Public Structure Code
            Public Dummy As String
            Public Const Bewilligt As String = "BEWILLIGT"
            Public Const Abgelehnt As String = "ABGELEHNT"
            Public Const Annulliert As String = "ANNULLIERT"
            Public Const Sistiert As String = "SISTIERT"
            Public Const Verlängert As String = "VERLÄNGERT"
            Public Const Verfallen As String = "VERFALLEN"
        End Structure

        ''' <summary>
        ''' Same IN list that GetItem, GetValueStatus and ResetEntscheid spell out inline for a
        ''' decision, meaning either approval or rejection.
        ''' </summary>
        Public Const inRangeEntschieden As String = "('BEWILLIGT','ABGELEHNT')"

        ''' <summary>
        ''' Shared by every DataLayer call in this class, so changing it switches the provider for
        ''' all status queries at once.
        ''' </summary>
        Private Shared pt As gecko.runtime.DataLayer.ProviderType = gecko.runtime.DataLayer.ProviderType.SqlServer

        ''' <summary>
        ''' Maps a stored ART code to its German display label; ToTableFriendly uses it to rewrite
        ''' the Status column.
        ''' </summary>
        Public Shared ReadOnly Property StatusName(ByVal id As String) As String
            Get
                Select Case id
                    Case "BEWILLIGT"
                        Return "Geschäft bewilligt"
                    Case "ABGELEHNT"
                        Return "Geschäft abgelehnt"
                    Case "ANNULLIERT"
                        Return "Geschäft annulliert/zurückgezogen"
                    Case "SISTIERT"
                        Return "Geschäft sistiert/zurückgestellt"
                    Case "VERLÄNGERT"
                        Return "Bewilligung verlängert"
                    Case "VERFALLEN"
                        Return "Bewilligung verfallen/abgelaufen"
                    ' Unknown or empty codes give an empty label, so ToTableFriendly shows a blank
                    ' status for them rather than the raw code.
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Selector for GetItem. Entscheid covers both BEWILLIGT and ABGELEHNT, and every other
        ''' value maps to exactly one ART code.
        ''' </summary>
        Public Enum Codes
            Entscheid = 0
            Annulliert = 1
            Sistiert = 2
            BewilligungVerlängert = 3
            BewilligungVerfallen = 4
        End Enum

        ''' <summary>
        ''' Column names of both status tables. OrderByText also uses this list as the set of
        ''' columns a caller may sort by.
        ''' </summary>
        Public Structure DefTbl
            Public dummy As String
            Public Const ID As String = "ID"
            Public Const FALLID As String = "FALLID"
            Public Const ZNR As String = "ZNR"
            Public Const BEREICH As String = "BEREICH"
            Public Const ART As String = "ART"
            Public Const VON As String = "VON"
            Public Const BIS As String = "BIS"
            Public Const NOTIZ As String = "NOTIZ"
            Public Const JAHR As String = "JAHR"
            Public Const DATSORT As String = "DATSORT"
            Public Const BENUTZER As String = "BENUTZER"
            Public Const MDATUM As String = "MDATUM"
            ''' <summary>
            ''' Rows with LC = 'J' count as retired. Every reader in this class filters them out,
            ''' and SetInaktiv and ResetEntscheid set it.
            ''' </summary>
            Public Const LC As String = "LC"
        End Structure

        ''' <summary>
        ''' Mutable status record that GetItem fills and Save writes. All values, including dates,
        ''' are kept as strings.
        ''' </summary>
        Public Class Item
            Public ModulID As String = String.Empty
            Public ItemID As String = String.Empty
            Public StatusCode As String = String.Empty
            Public FallID As String = String.Empty
            Public FallZNR As String = String.Empty
            Public FallBEREICH As String = String.Empty
            Public DatumVON As String = String.Empty
            Public DatumBIS As String = String.Empty
            Public Notizen As String = String.Empty

            ''' <summary>
            ''' Validates the record, fills defaults into the instance's own fields, and writes the
            ''' row. Afterwards the caller's object holds the generated ItemID and any "-" or
            ''' today-date defaults.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String,
                                 ByVal connectString As String,
                                 Optional ByVal pUpdateFristen As Boolean = True) As String

                ' Validation stops at the first missing value and returns its message; nothing is
                ' written in that case.
                If ModulID.Length = 0 Then
                    Return "MODUL nicht definiert"
                End If
                If StatusCode.Length = 0 Then
                    Return "Status (ART) nicht definiert"
                End If
                ' Or evaluates both sides, which is harmless here because both are plain Length
                ' checks.
                If FallID.Length = 0 Or (FallZNR.Length = 0) Then
                    Return "FALLID oder ZNR nicht definiert"
                End If

                Dim tblNeu As Boolean = False

                ' Save picks PenStatus only for BAKO and PendenzStatus for every other module, the
                ' same as the readers below.
                Dim tbl As String = "PendenzStatus"
                If ModulID = "BAKO" Then
                    tbl = "PenStatus"
                End If
                ' PEKO rows are told apart by BEREICH, so a PEKO save without it is refused. The
                ' table stays PendenzStatus.
                If ModulID = "PEKO" Then
                    If FallBEREICH.Length = 0 Then
                        Return "BEREICH nicht definiert"
                    End If
                    tbl = "PendenzStatus"
                End If

                ' Notes and BIS use "-" for "no value". The open-status queries match BIS against
                ' '-' or '--', so an empty DatumBIS makes the entry count as still open.
                If Notizen.Length = 0 Then
                    Notizen = "-"
                End If

                ' An empty or invalid VON falls back to today in dd.MM.yyyy. This guarantees that
                ' the Convert.ToDateTime calls building JAHR and DATSORT get a parsable date.
                If DatumVON.Length = 0 Then
                    DatumVON = Date.Today.ToString("dd.MM.yyyy")
                Else
                    If validation.IsDate(DatumVON) = False Then
                        DatumVON = Date.Today.ToString("dd.MM.yyyy")
                    End If
                End If

                If DatumBIS.Length = 0 Then
                    DatumBIS = "-"
                End If

                tblNeu = False
                ' A blank ItemID gets a fresh GUID, so the row key written by UpdateRow is never
                ' empty and repeated saves of the same object target the same row.
                If ItemID.Length = 0 Then
                    ItemID = gecko.runtime.FormatValue.NewGUID
                    tblNeu = True
                End If

                ' Felder and Werte are parallel arrays; the value at each index goes into the
                ' column at the same index, so both must change together.
                Dim Felder() As String = {DefTbl.FALLID,
                                      DefTbl.ZNR,
                                      DefTbl.BEREICH,
                                      DefTbl.ART,
                                      DefTbl.VON,
                                      DefTbl.BIS,
                                      DefTbl.NOTIZ,
                                      DefTbl.JAHR,
                                      DefTbl.DATSORT}
                ' JAHR takes the year of VON, and DATSORT reorders VON from dd.MM.yyyy to
                ' yyyy.MM.dd. With year first, a plain string sort on DATSORT follows calendar
                ' order, which the ORDER BY DATSORT queries rely on.
                Dim Werte() As String = {FallID,
                                  FallZNR,
                                  FallBEREICH,
                                  StatusCode,
                                  DatumVON,
                                  DatumBIS,
                                  Notizen,
                                  Convert.ToDateTime(DatumVON).Year.ToString,
                                  Convert.ToDateTime(DatumVON).ToString("yyyy.MM.dd")}

                Dim result As gecko.runtime.DataLayer.DbOperationResult
                Dim kriterien() As String = {DefTbl.ID}
                Dim keys() As String = {ItemID}
                ' Writes the row identified by ID = ItemID in the module's table, passing the user
                ' ID and provider type. BEREICH is written for every module, not just PEKO.
                result = DataLayer.UpdateRow(tbl,
                                                     kriterien,
                                                     keys,
                                                     Felder,
                                                     Werte,
                                                     benutzerID,
                                                     connectString,
                                                     Status.pt,
                                                     False,
                                                     False)

                ' Returns early on a database error, so the deadline updates below only run after
                ' the status row was written.
                If Not result.ErrorMessage.Length = 0 Then Return result.ErrorMessage

                ' Only a PEKO save with pUpdateFristen set, BEREICH "FR" and code VERLÄNGERT
                ' propagates DatumBIS to the other components.
                If pUpdateFristen = True And ModulID = "PEKO" Then
                    If FallBEREICH = "FR" And StatusCode = Status.Code.Verlängert Then
                        Dim errMsg As String
                        ' If this update fails, its message is returned and the following
                        ' UpdateHauptfrist call is skipped. The status row saved above stays in
                        ' place either way.
                        errMsg = Registerkontrolle.Geschäft.UpdateDatum(FallBEREICH,
                                                                        FallID,
                                                                        FallZNR,
                                                                        2,
                                                                        DatumBIS,
                                                                        connectString)
                        ' Length is implicitly converted to Boolean here, so any non-empty message
                        ' counts as an error.
                        If errMsg.Length Then
                            Return errMsg
                        End If
                        errMsg = Auftragskontrolle.Auftrag.UpdateHauptfrist(ModulID,
                                                                            FallID,
                                                                            FallZNR,
                                                                            FallBEREICH,
                                                                            "Grabesruhe",
                                                                            DatumBIS,
                                                                            connectString)
                        If errMsg.Length Then
                            Return errMsg
                        End If

                    End If
                End If

                Return ""

            End Function
        End Class

        ''' <summary>
        ''' Loads one active status entry of the requested kind for a case, or Nothing when no row
        ''' matches.
        ''' </summary>
        Public Shared Function GetItem(ByVal modulID As String,
                                     ByVal fallID As String,
                                     ByVal fallZNR As String,
                                     ByVal fallBEREICH As String,
                                     ByVal pStatusCode As Codes,
                                     ByVal connectString As String) As Item

            Dim fallRow As DataRow

            Dim fall As Status.Item = Nothing

            ' Table choice follows the same BAKO rule as Save, so items read here come from the
            ' table they were written to.
            Dim tbl As String = "PendenzStatus"
            If modulID = "BAKO" Then
                tbl = "PenStatus"
            End If

            Dim where As String
            Dim tblSQL As String = "SELECT * FROM " & tbl
            where = " WHERE FALLID='" & SqlText(fallID) & "'" &
                    " AND ZNR='" & SqlText(fallZNR) & "'"
            ' BEREICH narrows the match only for PEKO; other modules match on FALLID and ZNR
            ' alone.
            If modulID = "PEKO" Then
                where &= " AND BEREICH='" & SqlText(fallBEREICH) & "'"
            End If
            ' For Sistiert only open entries (BIS '-' or '--') match, so a suspension closed by
            ' ResetStatus is not returned. The other codes match regardless of BIS.
            If pStatusCode = Codes.Entscheid Then
                where &= " AND ART IN ('BEWILLIGT','ABGELEHNT')"
            ElseIf pStatusCode = Codes.Annulliert Then
                where &= " AND ART='ANNULLIERT'"
            ElseIf pStatusCode = Codes.Sistiert Then
                where &= " AND ART='SISTIERT'"
                where &= " AND BIS IN ('-','--')"
            ElseIf pStatusCode = Codes.BewilligungVerlängert Then
                where &= " AND ART='VERLÄNGERT'"
            ElseIf pStatusCode = Codes.BewilligungVerfallen Then
                where &= " AND ART='VERFALLEN'"
            End If

            where &= " AND LC<>'J'"

            ' Only extensions are sorted, newest DATSORT first, because a case can hold several
            ' VERLÄNGERT rows and the latest one is wanted.
            If pStatusCode = Codes.BewilligungVerlängert Then
                where &= " ORDER BY DATSORT DESC"
            End If

            tblSQL &= where

            fallRow = gecko.runtime.DataLayer.GetDataRow(tblSQL,
                                                      Nothing,
                                                      connectString,
                                                      Status.pt,
                                                      False,
                                                      "",
                                                      Nothing)
            ' ModulID is not read back from the row, so the returned Item keeps an empty ModulID.
            ' Save refuses such an Item until the caller sets ModulID.
            If Not IsNothing(fallRow) Then
                fall = New Status.Item
                fall.ItemID = gecko.runtime.Format.ToString(fallRow(DefTbl.ID))
                fall.FallID = gecko.runtime.Format.ToString(fallRow(DefTbl.FALLID))
                fall.FallZNR = gecko.runtime.Format.ToString(fallRow(DefTbl.ZNR))
                fall.FallBEREICH = gecko.runtime.Format.ToString(fallRow(DefTbl.BEREICH))
                fall.StatusCode = gecko.runtime.Format.ToString(fallRow(DefTbl.ART))
                fall.DatumVON = gecko.runtime.Format.ToString(fallRow(DefTbl.VON))
                fall.DatumBIS = gecko.runtime.Format.ToString(fallRow(DefTbl.BIS))
                fall.Notizen = gecko.runtime.Format.ToString(fallRow(DefTbl.NOTIZ))
            End If

            Return fall

        End Function

        ''' <summary>
        ''' Result of Baugesuch. Inaktiv says whether an open blocking status exists; the two code
        ''' fields carry the values that status maps to, or empty strings.
        ''' </summary>
        Public Class StatusResult
            Public Inaktiv As Boolean
            Public StatusCdGWR As String
            Public StatusCdInternal As String
        End Class

        ''' <summary>
        ''' Checks the PenStatus table only, for the newest open entry whose code marks the case as
        ''' inactive, and maps that code to the two result codes.
        ''' </summary>
        Public Shared Function Baugesuch(ByVal fallID As String,
                                         ByVal fallZNR As String,
                                         ByVal connectString As String) As StatusResult

            Dim result As New StatusResult
            result.Inaktiv = False
            result.StatusCdGWR = ""
            result.StatusCdInternal = ""

            ' Fixed to PenStatus, the table Save uses for module BAKO; BEREICH is not part of the
            ' filter.
            Dim tbl As String = "PenStatus"

            Dim where As String
            Dim tblSQL As String = "SELECT ART"
            tblSQL &= " FROM " & tbl
            where = " WHERE FALLID='" & SqlText(fallID) & "'" &
                    " AND ZNR='" & SqlText(fallZNR) & "'"
            where &= " AND ART IN ('ABGELEHNT','SISTIERT','VERFALLEN','ANNULLIERT')"
            where &= " AND BIS IN ('-','--')"
            where &= " AND LC<>'J'"

            ' Newest DATSORT first, so the first row read decides the result when several blocking
            ' entries are open.
            Dim Sort As String = "DATSORT DESC"

            tblSQL &= where & " ORDER BY " & Sort

            Dim tblSta As DataTable = gecko.runtime.DataLayer.GetData(tblSQL,
                                                                      Nothing,
                                                                      connectString,
                                                                      Status.pt,
                                                                      "",
                                                                      Nothing)

            ' With no matching rows, or a Nothing table, the defaults remain: Inaktiv False and
            ' both codes empty.
            If tblSta IsNot Nothing Then
                For Each rowSta As DataRow In tblSta.Rows
                    Dim stCd As String = Format.ToString(rowSta("ART"))
                    ' The WHERE clause already limits ART to these four codes, so the first row
                    ' matches and the loop ends after it.
                    If stCd = "ABGELEHNT" Or stCd = "SISTIERT" Or stCd = "VERFALLEN" Or stCd = "ANNULLIERT" Then
                        result.Inaktiv = True
                        ' ABGELEHNT and VERFALLEN share internal code "E", while VERFALLEN and
                        ' ANNULLIERT share the same StatusCdGWR value. A reader can't recover the
                        ' exact ART from these codes alone.
                        If stCd = "ABGELEHNT" Then
                            result.StatusCdGWR = "6707"
                            result.StatusCdInternal = "E"
                        ElseIf stCd = "VERFALLEN" Then
                            result.StatusCdGWR = "6700"
                            result.StatusCdInternal = "E"
                        ElseIf stCd = "SISTIERT" Then
                            result.StatusCdGWR = "6706"
                            result.StatusCdInternal = "S"
                        ElseIf stCd = "ANNULLIERT" Then
                            result.StatusCdGWR = "6700"
                            result.StatusCdInternal = "Z"
                        End If
                        Exit For
                    End If
                Next
            End If

            Return result

        End Function

        ''' <summary>
        ''' Retires one row by its ID. It sets LC to 'J' and records the user and today's date in
        ''' BENUTZER and MDATUM, so every reader here ignores the row afterwards while it stays in
        ''' the table.
        ''' </summary>
        Public Shared Function SetInaktiv(ByVal modulID As String,
                                           ByVal itemID As String,
                                           ByVal benutzerLogin As String,
                                           ByVal connectString As String) As String

            Dim tbl As String = "PendenzStatus"
            If modulID = "BAKO" Then
                tbl = "PenStatus"
            End If

            ' ID is the only filter, so the module only selects the table. An ID from the wrong
            ' table updates nothing and still returns an empty message.
            Dim tblSQL As String = "UPDATE " & tbl
            tblSQL &= " SET LC='J'"
            tblSQL &= ", BENUTZER='" & SqlText(benutzerLogin) & "'"
            tblSQL &= ", MDATUM='" & Date.Today.ToString("dd.MM.yyyy") & "'"
            tblSQL &= " WHERE ID='" & SqlText(itemID) & "'"

            Dim result As gecko.runtime.DataLayer.DbOperationResult
            result = gecko.runtime.DataLayer.ExecuteSqlCommand(tblSQL,
                                                               connectString,
                                                               Status.pt)

            Return result.ErrorMessage

        End Function

        ''' <summary>
        ''' Physically removes every row of the given code for the case, including retired rows,
        ''' since LC is not filtered.
        ''' </summary>
        Public Shared Function Delete(ByVal modulID As String,
                                       ByVal pFallID As String,
                                       ByVal pFallZNR As String,
                                       ByVal pFallBereichID As String,
                                       ByVal pStatusCode As String,
                                       ByVal connectString As String) As String

            Dim tbl As String = "PendenzStatus"
            If modulID = "BAKO" Then
                tbl = "PenStatus"
            End If

            Dim tblSQL As String
            tblSQL = "DELETE FROM " & tbl
            tblSQL &= " WHERE FALLID='" & SqlText(pFallID) & "'"
            tblSQL &= " AND ZNR='" & SqlText(pFallZNR) & "'"
            ' Outside PEKO, pFallBereichID is ignored and rows of all BEREICH values for the case
            ' are deleted.
            If modulID = "PEKO" Then
                tblSQL &= " AND BEREICH='" & SqlText(pFallBereichID) & "'"
            End If
            tblSQL &= " AND ART='" & SqlText(pStatusCode) & "'"

            Dim result As gecko.runtime.DataLayer.DbOperationResult
            result = gecko.runtime.DataLayer.ExecuteSqlCommand(tblSQL,
                                                               connectString,
                                                               Status.pt)

            Return result.ErrorMessage

        End Function

        ''' <summary>
        ''' Guards against entering a status that is already open for the case. It returns the
        ''' German message for the first conflict found, or an empty string when the code may be
        ''' added.
        ''' </summary>
        Public Shared Function IstEingetragen(ByVal modulID As String,
                                                           ByVal fallID As String,
                                                           ByVal fallZNR As String,
                                                           ByVal fallBEREICH As String,
                                                           ByVal statusCode As String,
                                                           ByVal connectString As String) As String

            If statusCode = Status.Code.Sistiert Then
                If IstSistiert(modulID, fallID, fallZNR, fallBEREICH, connectString) = True Then
                    Return "Vorhandene Sistierung noch nicht erledigt."
                End If
            ElseIf statusCode = Status.Code.Bewilligt Or statusCode = Status.Code.Abgelehnt Then
                ' Approval and rejection are checked together, so after either one, neither can be
                ' entered until ResetEntscheid retires the decision.
                If IstBeschlossen(modulID, fallID, fallZNR, fallBEREICH, connectString) = True Then
                    Return "Beschluss (Bewilligung, Ablehnung) bereits eingetragen."
                End If
            ElseIf statusCode = Status.Code.Verfallen Then
                If IstVerfallen(modulID, fallID, fallZNR, fallBEREICH, connectString) = True Then
                    Return "Ablauf/Verfall der Bewilligung bereits eingetragen."
                End If
            ElseIf statusCode = Status.Code.Annulliert Then
                If IstAnnulliert(modulID, fallID, fallZNR, fallBEREICH, connectString) = True Then
                    Return "Dossier ist bereits annulliert/zurückgezogen."
                End If
            ElseIf statusCode = Status.Code.Verlängert Then
                If IstVerlängert(modulID, fallID, fallZNR, fallBEREICH, connectString) = True Then
                    Return "Bewilligung ist bereits verlängert."
                End If
            End If
            ' Codes not listed above, including empty ones, pass without a check.
            Return ""

        End Function

        ''' <summary>
        ''' Passing Bewilligt makes GetValueStatus match both BEWILLIGT and ABGELEHNT, so this is
        ''' true for any open decision.
        ''' </summary>
        Private Shared ReadOnly Property IstBeschlossen(ByVal modulID As String,
                                                             ByVal fallID As String,
                                                             ByVal fallZNR As String,
                                                             ByVal fallBEREICH As String,
                                                             ByVal connectString As String) As Boolean
            Get
                Return GetValueStatus(Status.Code.Bewilligt,
                                      modulID,
                                      fallID,
                                      fallZNR,
                                      fallBEREICH,
                                      connectString)
            End Get
        End Property

        ''' <summary>
        ''' True when an active BEWILLIGT row exists for the case. Unlike GetValueStatus, BIS is not
        ''' checked, only BEWILLIGT counts, and the key values are trimmed before matching.
        ''' </summary>
        Public Shared Function IstBewilligt(ByVal modulID As String,
                                     ByVal fallID As String,
                                     ByVal fallZNR As String,
                                     ByVal fallBEREICH As String,
                                     ByVal connectString As String) As Boolean

            Dim tableAlias As String = "PendenzStatus"
            If modulID = "BAKO" Then
                tableAlias = "PenStatus"
            End If

            Dim SQL As String
            SQL = "SELECT LC FROM " & tableAlias
            SQL &= " WHERE ART='BEWILLIGT'"
            SQL &= " AND FALLID='" & SqlText(fallID.Trim) & "'"
            SQL &= " AND ZNR='" & SqlText(fallZNR.Trim) & "'"
            If modulID = "PEKO" Then
                SQL &= " AND BEREICH='" & SqlText(fallBEREICH.Trim) & "'"
            End If
            SQL &= " AND LC<>'J'"
            ' Reads LC of the first matching row rather than a count. No match gives an empty
            ' string, which the check below treats as false.
            Dim camposResult As String = DataLayer.GetSingleStringValue(SQL,
                                                                        Nothing,
                                                                        connectString,
                                                                        Status.pt,
                                                                        "",
                                                                        Nothing)
            If (camposResult.Length = 0 Or camposResult = "0") Then
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Retires every approval or rejection of the case by setting LC to 'J'. IstBeschlossen
        ''' then returns false and a new decision can be entered.
        ''' </summary>
        Public Shared Function ResetEntscheid(ByVal modulID As String,
                                               ByVal fallID As String,
                                               ByVal fallZNR As String,
                                               ByVal fallBEREICH As String,
                                               ByVal benutzerLogin As String,
                                               ByVal connectString As String) As String

            Dim tbl As String = "PendenzStatus"
            If modulID = "BAKO" Then
                tbl = "PenStatus"
            End If

            ' Every module except BAKO needs a BEREICH here, even though only PEKO adds it to the
            ' filter below.
            If Not modulID = "BAKO" And fallBEREICH.Length = 0 Then
                Return "BEREICH nicht definiert."
            End If

            Dim tblSQL As String = "UPDATE " & tbl
            tblSQL &= " SET LC='J'"
            tblSQL &= ", BENUTZER='" & SqlText(benutzerLogin) & "'"
            tblSQL &= ", MDATUM='" & Date.Today.ToString("dd.MM.yyyy") & "'"
            ' LC is not filtered, so rows already retired are matched again and get a new BENUTZER
            ' and MDATUM.
            tblSQL &= " WHERE ART IN ('BEWILLIGT','ABGELEHNT')"
            tblSQL &= " AND FALLID='" & SqlText(fallID) & "'"
            tblSQL &= " AND ZNR='" & SqlText(fallZNR) & "'"
            If modulID = "PEKO" Then
                tblSQL &= " AND BEREICH='" & SqlText(fallBEREICH) & "'"
            End If

            Dim result As gecko.runtime.DataLayer.DbOperationResult
            result = gecko.runtime.DataLayer.ExecuteSqlCommand(tblSQL,
                                                               connectString,
                                                               Status.pt)

            Return result.ErrorMessage

        End Function

        ''' <summary>
        ''' Closes open annulment or suspension entries by setting BIS to today. Rows with BIS no
        ''' longer '-' or '--' drop out of GetValueStatus, Baugesuch and GetItem(Sistiert), while
        ''' ToTable still lists them.
        ''' </summary>
        Friend Shared Function ResetStatus(ByVal modulID As String,
                                             ByVal statusCode As String,
                                             ByVal fallID As String,
                                             ByVal fallZNR As String,
                                             ByVal fallBEREICH As String,
                                             ByVal benutzerLogin As String,
                                             ByVal connectString As String) As String

            ' Any other code is left untouched, and the method returns an empty string as if it
            ' had succeeded.
            If statusCode = Status.Code.Annulliert Or statusCode = Status.Code.Sistiert Then
                Dim tbl As String = "PendenzStatus"
                If modulID = "BAKO" Then
                    tbl = "PenStatus"
                End If

                Dim tblSQL As String = "UPDATE " & tbl
                tblSQL &= " SET BIS='" & Date.Today.ToString("dd.MM.yyyy") & "'"
                tblSQL &= ", BENUTZER='" & SqlText(benutzerLogin) & "'"
                tblSQL &= ", MDATUM='" & Date.Today.ToString("dd.MM.yyyy") & "'"
                ' BIS is not filtered, so rows closed earlier get their BIS overwritten with today
                ' as well.
                tblSQL &= " WHERE ART='" & SqlText(statusCode) & "'"
                tblSQL &= " AND FALLID='" & SqlText(fallID) & "'"
                tblSQL &= " AND ZNR='" & SqlText(fallZNR) & "'"
                tblSQL &= " AND LC<>'J'"
                If modulID = "PEKO" Then
                    tblSQL &= " And BEREICH='" & SqlText(fallBEREICH) & "'"
                End If

                Dim result As gecko.runtime.DataLayer.DbOperationResult
                result = gecko.runtime.DataLayer.ExecuteSqlCommand(tblSQL,
                                                                   connectString,
                                                                   Status.pt)
                Return result.ErrorMessage
            End If

            Return ""

        End Function

        ''' <summary>
        ''' True while an active annulment with open BIS exists for the case.
        ''' </summary>
        Public Shared ReadOnly Property IstAnnulliert(ByVal modulID As String,
                                                      ByVal fallID As String,
                                                      ByVal fallZNR As String,
                                                      ByVal fallBEREICH As String,
                                                      ByVal connectString As String) As Boolean
            Get
                Return GetValueStatus(Status.Code.Annulliert,
                                      modulID,
                                      fallID,
                                      fallZNR,
                                      fallBEREICH,
                                      connectString)
            End Get
        End Property

        ''' <summary>
        ''' True while an active expiry entry with open BIS exists for the case.
        ''' </summary>
        Public Shared ReadOnly Property IstVerfallen(ByVal modulID As String,
                                                      ByVal fallID As String,
                                                      ByVal fallZNR As String,
                                                      ByVal fallBEREICH As String,
                                                      ByVal connectString As String) As Boolean
            Get
                Return GetValueStatus(Status.Code.Verfallen,
                                      modulID,
                                      fallID,
                                      fallZNR,
                                      fallBEREICH,
                                      connectString)
            End Get
        End Property


        ''' <summary>
        ''' True while an active suspension with open BIS exists, that is, until ResetStatus closes
        ''' it.
        ''' </summary>
        Public Shared ReadOnly Property IstSistiert(ByVal modulID As String,
                                            ByVal fallID As String,
                                            ByVal fallZNR As String,
                                            ByVal fallBEREICH As String,
                                            ByVal connectString As String) As Boolean
            Get
                Return GetValueStatus(Status.Code.Sistiert,
                                      modulID,
                                      fallID,
                                      fallZNR,
                                      fallBEREICH,
                                      connectString)
            End Get
        End Property

        ''' <summary>
        ''' True while an active extension with open BIS exists. Save writes "-" into BIS when
        ''' DatumBIS is empty, so an extension saved without an end date counts here.
        ''' </summary>
        Public Shared ReadOnly Property IstVerlängert(ByVal modulID As String,
                                                      ByVal fallID As String,
                                                      ByVal fallZNR As String,
                                                      ByVal fallBEREICH As String,
                                                      ByVal connectString As String) As Boolean
            Get
                Return GetValueStatus(Status.Code.Verlängert,
                                      modulID,
                                      fallID,
                                      fallZNR,
                                      fallBEREICH,
                                      connectString)
            End Get
        End Property


        ''' <summary>
        ''' Shared check behind the Ist* properties. It counts active, open rows of one code for the
        ''' case, and the Bewilligt code stands for both decision codes.
        ''' </summary>
        Private Shared Function GetValueStatus(ByVal statusCode As String,
                                               ByVal modulID As String,
                                               ByVal fallID As String,
                                               ByVal fallZNR As String,
                                               ByVal fallBEREICH As String,
                                               ByVal connectString As String) As Boolean

            Dim tbl As String = "PendenzStatus"
            If modulID = "BAKO" Then
                tbl = "PenStatus"
            End If

            ' COUNT comes back as text. For example, two matching rows return "2", which gives
            ' True; "0" or an empty result gives False.
            Dim tblSQL As String = "SELECT COUNT(LC) FROM " & tbl
            tblSQL &= " WHERE FALLID='" & SqlText(fallID) & "'"
            tblSQL &= " AND ZNR='" & SqlText(fallZNR) & "'"
            If statusCode = Status.Code.Bewilligt Then
                tblSQL &= " AND ART IN ('BEWILLIGT','ABGELEHNT')"
            Else
                tblSQL &= " AND ART='" & SqlText(statusCode) & "'"
            End If
            ' Open means BIS is '-' or '--'. A row with an actual end date never counts, whatever
            ' that date is.
            tblSQL &= " AND BIS IN ('-','--')"
            If modulID = "PEKO" Then
                ' Unlike GetItem, BEREICH is trimmed here, so a PEKO value with surrounding spaces
                ' still matches the stored BEREICH.
                tblSQL &= " AND BEREICH='" & SqlText(fallBEREICH.Trim) & "'"
            End If
            tblSQL &= " AND LC<>'J'"

            Dim camposResult As String = DataLayer.GetSingleStringValue(tblSQL,
                                                                        Nothing,
                                                                        connectString,
                                                                        Status.pt,
                                                                        "",
                                                                        Nothing)
            If (camposResult.Length = 0 Or camposResult = "0") Then
                Return False
            End If

            Return True

        End Function


        ''' <summary>
        ''' Lists the key, code and date columns of every active status row in the module's table.
        ''' For PEKO the list is limited to one BEREICH, and other modules get all cases.
        ''' </summary>
        Public Shared Function ToSelectTable(ByVal modulID As String,
                                      ByVal bereichID As String,
                                      ByVal connectString As String) As DataTable

            Dim tbl As String = "PendenzStatus"
            If modulID = "BAKO" Then
                tbl = "PenStatus"
            End If

            Dim tblSQL As String
            tblSQL = "SELECT " & gecko.[lib].Akte.Status.DefTbl.FALLID
            tblSQL &= ", " & gecko.[lib].Akte.Status.DefTbl.ZNR
            tblSQL &= ", " & gecko.[lib].Akte.Status.DefTbl.ART
            tblSQL &= ", " & gecko.[lib].Akte.Status.DefTbl.VON
            tblSQL &= ", " & gecko.[lib].Akte.Status.DefTbl.BIS
            tblSQL &= " FROM " & tbl
            tblSQL &= " WHERE LC<>'J'"
            If modulID = "PEKO" Then
                tblSQL &= " AND BEREICH='" & SqlText(bereichID) & "'"
            End If
            Dim dbTable As DataTable = gecko.runtime.DataLayer.GetData(tblSQL,
                                                                       Nothing,
                                                                       connectString,
                                                                       Status.pt,
                                                                       "",
                                                                       Nothing)

            Return dbTable

        End Function

        ''' <summary>
        ''' Returns all active rows of one case with ID and notes, optionally sorted. sortBy only
        ''' takes effect when OrderByText accepts it.
        ''' </summary>
        Public Shared Function ToTable(ByVal modulID As String,
                                       ByVal fallID As String,
                                       ByVal fallZNR As String,
                                       ByVal bereichID As String,
                                       ByVal connectString As String,
                                       Optional ByVal sortBy As String = "") As DataTable

            Dim tbl As String = "PendenzStatus"
            If modulID = "BAKO" Then
                tbl = "PenStatus"
            End If

            Dim tblSQL As String
            tblSQL = "SELECT " & gecko.[lib].Akte.Status.DefTbl.ID
            tblSQL &= ", " & gecko.[lib].Akte.Status.DefTbl.FALLID
            tblSQL &= ", " & gecko.[lib].Akte.Status.DefTbl.ZNR
            tblSQL &= ", " & gecko.[lib].Akte.Status.DefTbl.ART
            tblSQL &= ", " & gecko.[lib].Akte.Status.DefTbl.VON
            tblSQL &= ", " & gecko.[lib].Akte.Status.DefTbl.BIS
            tblSQL &= ", " & gecko.[lib].Akte.Status.DefTbl.NOTIZ
            tblSQL &= " FROM " & tbl
            tblSQL &= " WHERE FALLID='" & SqlText(fallID) & "'"
            tblSQL &= " AND ZNR='" & SqlText(fallZNR) & "'"
            If modulID = "PEKO" Then
                tblSQL &= " AND BEREICH='" & SqlText(bereichID) & "'"
            End If
            tblSQL &= " AND LC<>'J'"
            ' A rejected sortBy yields an empty ORDER BY text, so the query still runs, just
            ' unsorted, and no error is reported.
            If Not sortBy.Length = 0 Then
                Dim orderBy As String = OrderByText(sortBy)
                If Not orderBy.Length = 0 Then
                    tblSQL &= " ORDER BY "
                    tblSQL &= orderBy
                End If
            End If

            Dim dbTable As DataTable = gecko.runtime.DataLayer.GetData(tblSQL,
                                                                       Nothing,
                                                                       connectString,
                                                                       Status.pt,
                                                                       "",
                                                                       Nothing)

            Return dbTable

        End Function

        ''' <summary>
        ''' Display version of a case's active status history, with renamed columns and German
        ''' labels instead of codes, sorted by DATSORT and then ART.
        ''' </summary>
        Public Shared ReadOnly Property ToTableFriendly(ByVal modulID As String,
                                                        ByVal fallBereichID As String,
                                                        ByVal fallID As String,
                                                        ByVal fallZNR As String,
                                                        ByVal connectString As String) As DataTable
            Get
                Dim tbl As String = "PendenzStatus"
                If modulID = "BAKO" Then
                    tbl = "PenStatus"
                End If

                Dim tblSQL As String = "Select ART As Status, Von As [per], Bis, NOTIZ As [Bemerkungen]"
                tblSQL &= " From " & tbl
                tblSQL &= " WHERE FALLID='" & SqlText(fallID) & "'"
                tblSQL &= " AND ZNR='" & SqlText(fallZNR) & "'"
                If modulID = "PEKO" Then
                    tblSQL &= " AND BEREICH='" & SqlText(fallBereichID) & "'"
                End If
                tblSQL &= " AND LC<>'J'"
                tblSQL &= " ORDER BY DATSORT, ART"

                Dim dbTable As DataTable = gecko.runtime.DataLayer.GetData(tblSQL,
                                                                           Nothing,
                                                                           connectString,
                                                                           Status.pt,
                                                                           "",
                                                                           Nothing)
                ' Overwrites the Status column in place after loading. Codes that StatusName does
                ' not know become empty strings.
                If Not dbTable Is Nothing Then
                    For Each row As DataRow In dbTable.Rows
                        Dim stCd As String = gecko.runtime.Format.ToString(row.Item("Status"))
                        row.Item("Status") = Status.StatusName(stCd)
                    Next
                End If

                Return dbTable

            End Get
        End Property

        ''' <summary>
        ''' Doubles each single quote so the value stays inside the quoted literal it is
        ''' concatenated into; for example a'b becomes a''b.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            Return Replace(value, "'", "''")
        End Function

        ''' <summary>
        ''' Turns a caller's sort list into an ORDER BY text built only from DefTbl column names and
        ''' ASC or DESC. Any item it cannot accept makes the whole result empty.
        ''' </summary>
        Private Shared Function OrderByText(ByVal sortBy As String) As String
            Dim spalten() As String = {DefTbl.ID, DefTbl.FALLID, DefTbl.ZNR, DefTbl.BEREICH, DefTbl.ART,
                                       DefTbl.VON, DefTbl.BIS, DefTbl.NOTIZ, DefTbl.JAHR, DefTbl.DATSORT,
                                       DefTbl.BENUTZER, DefTbl.MDATUM, DefTbl.LC}
            Dim teile As New System.Collections.Generic.List(Of String)
            ' Items are comma-separated. An empty item, as after a trailing comma in "ID,", has no
            ' words and rejects the whole list.
            For Each teil As String In sortBy.Split(","c)
                Dim worte() As String = teil.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                ' Each item must be a column name, optionally followed by a direction; three or
                ' more words reject the list.
                If worte.Length = 0 Or worte.Length > 2 Then Return ""
                ' Square brackets around the name are dropped, so "[ART]" and "ART" are treated
                ' the same.
                Dim spalte As String = worte(0).Trim("["c, "]"c)
                ' Matching ignores case, and the spelling from spalten is emitted. For example,
                ' "datsort desc, [art]" becomes "DATSORT DESC, ART".
                Dim idx As Integer = Array.FindIndex(spalten, Function(s) String.Equals(s, spalte, StringComparison.OrdinalIgnoreCase))
                If idx < 0 Then Return ""
                Dim eintrag As String = spalten(idx)
                ' Directions other than ASC or DESC reject the list; accepted ones are emitted in
                ' upper case.
                If worte.Length = 2 Then
                    If String.Equals(worte(1), "ASC", StringComparison.OrdinalIgnoreCase) Or
                       String.Equals(worte(1), "DESC", StringComparison.OrdinalIgnoreCase) Then
                        eintrag &= " " & worte(1).ToUpperInvariant()
                    Else
                        Return ""
                    End If
                End If
                teile.Add(eintrag)
            Next
            ' Items are joined with ", " in the caller's order, so earlier items have higher sort
            ' priority.
            Return String.Join(", ", teile)
        End Function

    End Class

End Namespace
