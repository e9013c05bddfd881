Option Explicit On

Imports gecko.lib.Runtime
Imports gecko.lib.Data

Namespace Registerkontrolle
Public Class Geschäft

#Region "Constants"
    ''' <summary>
    ''' SQL list fragment of the two status codes 'A' and 'Z', in parentheses so it can follow an IN
    ''' keyword. StatusName maps these codes to Abgeschlossen and Annulliert.
    ''' </summary>
    Public Const gStatusInRange = "('A','Z')" 'von-bis

    ''' <summary>
    ''' Two-character ZNR that Kopieren uses as the fixed target ZNR and Teilen uses as the fixed
    ''' source ZNR. Elsewhere ZNR values are padded to two digits with PadLeft so they compare equal
    ''' to this form; "0" becomes "00" and "7" becomes "07".
    ''' </summary>
    Public Const gDefZNR As String = "00"
#End Region


#Region "General"

    ''' <summary>
    ''' Pendenz column names held as constants, so Save, Delete and the nested classes build their
    ''' key and column arrays from the same names instead of repeating literals.
    ''' </summary>
    Public Structure DefTbl
        ''' <summary>
        ''' A Visual Basic Structure must declare at least one instance member to compile, so this
        ''' field lets the constants live inside a Structure. Nothing in the class reads or writes
        ''' it.
        ''' </summary>
        Dim dummy As String
        Public Const BEREICH As String = "BEREICH"
        Public Const ID As String = "ID"
        Public Const ZNR As String = "ZNR"
        Public Const BEZ As String = "BEZ"
        Public Const FRIST As String = "FRIST"
        Public Const FRISTSORT As String = "FRISTSORT"
        Public Const STATUS As String = "STATUS"
    End Structure

    ''' <summary>
    ''' Builds the status selection list from the three codes SetStatus accepts, N, J and A, each
    ''' paired with its short StatusName text. The codes S and Z, which StatusName also knows, are
    ''' not offered here.
    ''' </summary>
    Public Shared Function LoadStatus() As ArrayList
        Dim result As New ArrayList
        ' The first two myItems arguments are the stored code and its display text. The third is
        ' left empty for every entry.
        result.Add(New myItems("N", StatusName("N"), ""))
        result.Add(New myItems("J", StatusName("J"), ""))
        result.Add(New myItems("A", StatusName("A"), ""))
        Return result
    End Function

    ''' <summary>
    ''' Maps a one-letter status code to display text. The short form is the default; the longer
    ''' plural form comes back when pShortVersion is False, so "J" gives "Erledigt" or
    ''' "Behandelte/Erledigte Fälle".
    ''' </summary>
    Public Shared ReadOnly Property StatusName(ByVal id As String, Optional ByVal pShortVersion As Boolean = True) As String
        Get
            If id = "N" Then
                If pShortVersion Then
                    Return "Pendent"
                Else
                    Return "Pendente Fälle"
                End If
            ElseIf id = "J" Then
                If pShortVersion Then
                    Return "Erledigt"
                Else
                    Return "Behandelte/Erledigte Fälle"
                End If
            ElseIf id = "S" Then
                If pShortVersion Then
                    Return "Sistiert"
                Else
                    Return "Sistierte/Zurückgestellte Fälle"
                End If
            ElseIf id = "Z" Then
                If pShortVersion Then
                    Return "Annulliert"
                Else
                    Return "Annullierte/Zurückgezogene Fälle"
                End If
            ElseIf id = "A" Then
                If pShortVersion Then
                    Return "Abgeschlossen"
                Else
                    Return "Abgeschlossene Fälle"
                End If
            End If

            ' Any code not handled above, including an empty string, yields an empty text rather
            ' than an error, so callers must treat "" as an unknown status.
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Reads the BEZ column of the Pendenz row identified by ID, ZNR and BEREICH through GetValue.
    ''' It returns an empty string when no row matches. CreateMailBodyMain uses it when no case name
    ''' is supplied.
    ''' </summary>
    Public Shared ReadOnly Property Bezeichnung(ByVal strFallID As String, ByVal strFallZNR As String, ByVal strFallBEREICH As String, ByVal connectString As String) As String
        Get
            Dim strValue As String = Geschäft.GetValue("BEZ", strFallID, strFallZNR, strFallBEREICH, connectString)

            Return strValue
        End Get
    End Property

    ''' <summary>
    ''' The column name is assembled from the index, so index 2 reads DATUM2. No range check is made
    ''' here, unlike UpdateDatum, so indexes 5 to 8 reach the columns in which Item stores Option1
    ''' to Option4 as "0" or "1".
    ''' </summary>
    Public Shared ReadOnly Property Datum(ByVal index As Integer, ByVal strFallID As String, ByVal strFallZNR As String, ByVal strFallBEREICH As String, ByVal connectString As String) As String
        Get
            Dim strValue As String = Geschäft.GetValue("DATUM" & index.ToString, strFallID, strFallZNR, strFallBEREICH, connectString)

            Return strValue
        End Get
    End Property

    ''' <summary>
    ''' Returns the raw STATUS code, such as "N". Pass it to StatusName to get display text.
    ''' </summary>
    Public Shared ReadOnly Property StatusAktuell(ByVal strFallID As String, ByVal strFallZNR As String, ByVal strFallBEREICH As String, ByVal connectString As String) As String
        Get
            Dim strValue As String = Geschäft.GetValue("STATUS", strFallID, strFallZNR, strFallBEREICH, connectString)

            Return strValue
        End Get
    End Property

    ''' <summary>
    ''' Returns the REGNR column, the same value Item exposes as RegistraturNrDMS.
    ''' </summary>
    Public Shared ReadOnly Property RegistraturNrDms(ByVal strFallID As String, ByVal strFallZNR As String, ByVal strFallBEREICH As String, ByVal connectString As String) As String
        Get
            Dim strValue As String = Geschäft.GetValue("REGNR", strFallID, strFallZNR, strFallBEREICH, connectString)

            Return strValue
        End Get
    End Property

    ''' <summary>
    ''' Returns PARZSTR1, the column Item loads into ParzelleID and CreateMail shows as Grundstück.
    ''' </summary>
    Public Shared ReadOnly Property Hauptparzelle(ByVal strFallID As String, ByVal strFallZNR As String, ByVal strFallBEREICH As String, ByVal connectString As String) As String
        Get
            Dim strValue As String = Geschäft.GetValue("PARZSTR1", strFallID, strFallZNR, strFallBEREICH, connectString)

            Return strValue
        End Get
    End Property

    ''' <summary>
    ''' Lookup behind the read-only properties above. It builds a one-column SELECT on Pendenz
    ''' filtered by ID, ZNR and BEREICH and returns the first value, or an empty string. The column
    ''' name and the key values are concatenated into the statement as given. ZNR is not padded
    ''' here, so "1" is compared as "1", not as "01".
    ''' </summary>
    Private Shared Function GetValue(ByVal strColumnBEZ As String, ByVal strFallID As String, ByVal strFallZNR As String, ByVal strFallBEREICH As String, ByVal connectString As String) As String
        Dim strSQL As String = "Select " & strColumnBEZ & " From Pendenz"
        strSQL += " Where ID='" & strFallID & "'"
        strSQL += " And ZNR='" & strFallZNR & "'"
        strSQL += " And BEREICH='" & strFallBEREICH & "'"

        ' LoadDataArray delivers the selected column's values as an ArrayList. Only the first
        ' element is used, so if several rows match, the rest are ignored.
        Dim result As ArrayList = gecko.lib.Data.Db.LoadDataArray(strSQL, connectString)
        If result IsNot Nothing Then
            ' Count is an Integer used as a condition, so any nonzero count is True. The same
            ' idiom with Count and Length appears throughout the class.
            If result.Count Then
                Dim value As String = Check.IsVar(result(0))
                Return value
            End If
        End If

        Return ""
    End Function


    ''' <summary>
    ''' Returns True only for the six BEREICH codes listed; any other code, including an empty one,
    ''' gives False. The Has functions below follow the same fixed-list pattern, so supporting a new
    ''' BEREICH means adding its code to each relevant list.
    ''' </summary>
    Public Shared Function HasObjektdaten(ByVal bereichID As String) As Boolean
        Select Case bereichID
            Case "HSV", "GGS", "NVS", "BG", "KR", "GV"
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' VM returns True directly. Every other code is passed to IsGruppeSozialhilfe, so WSH, ALBV
    ''' and MBH also report True here.
    ''' </summary>
    Public Shared Function HasKontoführung(ByVal bereichID As String) As Boolean
        Select Case bereichID
            Case "VM"
                Return True
            Case Else
                Return IsGruppeSozialhilfe(bereichID)
        End Select
    End Function

    ''' <summary>
    ''' True only for the seven listed codes; every other code gives False.
    ''' </summary>
    Public Shared Function HasRechtsmittel(ByVal bereichID As String) As Boolean
        Select Case bereichID
            Case "BG", "BE", "EF", "HSV", "GGS", "VM", "PP"
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' True only for the six listed codes, including EB2 next to EB; every other code gives False.
    ''' </summary>
    Public Shared Function HasBewilligung(ByVal bereichID As String) As Boolean
        Select Case bereichID
            Case "EB", "EB2", "BG", "EX", "RC", "PV"
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' The list is inverted: the codes named here return False, and every other code returns True,
    ''' including unknown or empty ones. A new BEREICH therefore has Subjektdaten unless it is added
    ''' to this list.
    ''' </summary>
    Public Shared Function HasSubjektdaten(ByVal bereichID As String) As Boolean
        Select Case bereichID
            Case "STI", "BE", "EX", "LE", "RC", "FR", "KR", "GV", "IB", "IK", "VS", "HSV", "GGS", "BG", "BGA", "BGP", "DOK", "OBJ", "PRJ", "QM"
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' True only for the nine listed codes; every other code gives False.
    ''' </summary>
    Public Shared Function HasZusatzdaten(ByVal bereichID As String) As Boolean
        Select Case bereichID
            Case "HSV", "VM", "AL", "ALIK", "IB", "IK", "GV", "STI", "PP"
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' True only for the nine listed codes; every other code gives False.
    ''' </summary>
    Public Shared Function HasHauptfrist(ByVal bereichID As String) As Boolean
        Select Case bereichID
            Case "VM", "FR", "AHV", "UV", "EX", "RC", "ALI", "STI", "PP"
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Defines the group of WSH, ALBV and MBH. HasKontoführung relies on it, so adding a code here
    ''' also changes that function's result.
    ''' </summary>
    Public Shared Function IsGruppeSozialhilfe(ByVal pBereichID As String) As Boolean
        Select Case pBereichID
            Case "WSH", "ALBV", "MBH"
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Reports whether sh_Dossier holds at least one row for the FALLID and BEREICH. ZNR is not
    ''' part of the filter, so a row for any ZNR of the case counts.
    ''' </summary>
    Public Shared Function HasDossierSH(ByVal bereichID As String, ByVal fallID As String, connectString As String) As Boolean
        Dim result As Boolean = False
        ' Checking TableExists first makes a database without sh_Dossier return False instead of
        ' querying a missing table.
        If gecko.lib.Data.Db.TableExists("sh_Dossier", connectString) Then
            Dim strSQL As String
            strSQL = "Select LC From sh_Dossier"
            strSQL += " WHERE FALLID='" & fallID & "'"
            strSQL += " And BEREICH='" & bereichID & "'"

            Dim ds As ArrayList = Db.LoadDataArray(strSQL, connectString)
            If ds IsNot Nothing Then
                If ds.Count Then
                    result = True
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' True only for address group G of EF, and for groups U, S and G of HSV or GGS. Every other
    ''' combination returns False.
    ''' </summary>
    Public Shared Function AdressenHasSubItems(ByVal pBereichID As String, ByVal pAdressGruppe As String) As Boolean
        Select Case pBereichID
            Case "EF"
                If pAdressGruppe = "G" Then
                    Return True
                End If

            Case "HSV", "GGS"
                ' Or evaluates all three comparisons. With plain string tests and no side effects,
                ' the result equals OrElse.
                If (pAdressGruppe = "U") Or (pAdressGruppe = "S") Or (pAdressGruppe = "G") Then
                    Return True
                End If
        End Select

        Return False
    End Function


    ''' <summary>
    ''' Reads DATUM5 of the HSV row for the case and returns True only when it holds "1". DATUM5 is
    ''' the column Item maps to Option1, so this equals Option1 of that row. BEREICH is fixed to HSV
    ''' whatever the caller's context.
    ''' </summary>
    Public Shared ReadOnly Property IsParzellierung(ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As Boolean
        Get
            Dim result As Boolean = False
            Dim strSQL As String = "Select DATUM5 From Pendenz"
            strSQL += " Where ID='" & fallID & "'"
            ' ZNR is padded before the lookup, so "3" matches the row stored under "03".
            strSQL += " And ZNR='" & fallZNR.PadLeft(2, "0"c) & "'"
            strSQL += " And BEREICH='HSV'"

            Dim ds As ArrayList = gecko.lib.Data.Db.LoadDataArray(strSQL, connectString)
            If ds IsNot Nothing Then
                If ds.Count Then
                    ' Any other content, including "0", "-" or an empty value, leaves the result
                    ' False, as does a missing row.
                    If Check.IsVar(ds(0)) = "1" Then
                        result = True
                    End If

                End If
            End If
            Return result
        End Get
    End Property


#End Region


#Region "Status"

    ''' <summary>
    ''' Writes a new STATUS into one Pendenz row and returns the text from DbsExecuteX, which is
    ''' empty on success. Only N, J and A are written. Any other value, such as S or Z, returns an
    ''' empty message without touching the database, which looks the same to the caller as a
    ''' successful update.
    ''' </summary>
    Public Shared Function SetStatus(ByVal strID As String, ByVal strZNR As String, ByVal bereichID As String, ByVal strNewStatus As String, ByVal connectString As String) As String
        Dim msg As String = String.Empty

        If strNewStatus = "N" Or strNewStatus = "J" Or strNewStatus = "A" Then
            Dim strSQL As String = "UPDATE Pendenz"
            strSQL += " Set STATUS='" & strNewStatus & "'"
            strSQL += " Where ID='" & strID & "'"
            strSQL += " And ZNR='" & strZNR.PadLeft(2, "0"c) & "'"
            strSQL += " And BEREICH='" & bereichID & "'"

            ' Throughout the class, an empty string from DbsExecuteX, DbsExecuteNoneQuery, RecAdd,
            ' RecEdit and RecDel is treated as success, and any text as an error message.
            msg = Db.DbsExecuteX(strSQL, connectString)
        End If

        Return msg
    End Function

#End Region


#Region "Geschäft"

#Region "Geschäft bearbeiten"

    ''' <summary>
    ''' Selects LC only to test whether a Pendenz row with these keys exists; the value itself is
    ''' ignored and any returned row yields True. ZNR is padded to two digits, so "5" finds "05".
    ''' </summary>
    Public Shared ReadOnly Property IsExisting(ByVal strID As String, ByVal strZNR As String, ByVal bereichID As String, ByVal connectString As String) As Boolean
        Get
            Dim strSQL As String = "Select LC From Pendenz"
            strSQL += " Where ID='" & strID & "'"
            strSQL += " And ZNR='" & strZNR.PadLeft(2, "0"c) & "'"
            strSQL += " And BEREICH='" & bereichID & "'"

            Dim result As ArrayList = gecko.lib.Data.Db.LoadDataArray(strSQL, connectString)
            If result IsNot Nothing Then
                If result.Count Then
                    Return True
                End If
            End If

            Return False
        End Get
    End Property


#Region "Rename"

    ''' <returns>ErrMsg is returned in result(0)</returns>
    Public Shared Function Rename(ByVal bereichID As String, ByVal fallID_OLD As String, ByVal fallID_NEW As String, ByVal params As gecko.lib.Karteien.Mandant.CurrentParameter, ByVal areaID As String, ByVal connectString As String) As String()
        ' Element 0 receives a German message naming the table that failed, and element 1 the
        ' database error. Both stay empty while all steps succeed, and at the end the array is
        ' replaced by the result of RenameDokumente.
        Dim result() As String = {"", ""}
        Dim errmsg As String = ""
        Dim strSQL As String

        Dim tblNames() As String

        ' Tables whose rows refer to the case by FALLID and BEREICH. No step of Rename filters by
        ' ZNR, so every ZNR of the old ID moves to the new ID together.
        tblNames = { _
            "PendenzJahr" _
            , "PendenzPos" _
            , "PendenzPosFolge" _
            , "PendenzParz" _
            , "PendenzParzMut" _
            , "PendenzAdr" _
            , "PendenzAdrParz" _
            , "PendenzSteuer" _
            , "PendenzTagebuch" _
            , "PendenzDok" _
            , "PendenzStatus" _
            , "Inkasso" _
            , "InkassoPos" _
            , "Besitzer" _
            , "PendenzRecht" _
            , "PendenzPflege" _
            , "sh_Dossier" _
            , "sh_FibuImport" _
            , "PendenzVern" _
        }

        ' Tables missing from the database are skipped. Each UPDATE is sent on its own: the loop
        ' returns at the first failing table, and the tables processed before it already carry the
        ' new ID.
        For i As Int32 = 0 To tblNames.Length - 1
            If Db.TableExists(tblNames(i), connectString) Then
                strSQL = "UPDATE " & tblNames(i)
                strSQL += " Set FALLID='" & fallID_NEW & "'"
                strSQL += " Where FALLID='" & fallID_OLD & "'"
                strSQL += " And BEREICH='" & bereichID & "'"
                errmsg = Db.DbsExecuteX(strSQL, connectString)
                If errmsg.Length Then
                    result(0) = "Rename: FALLID konnte in der Tabelle " & tblNames(i) & " nicht aktualisiert werden."
                    result(1) = errmsg
                    Return result
                End If
            End If
        Next

        ' These three tables keep the case key in a column named ID instead of FALLID, so they
        ' need their own loop with the other column name.
        tblNames = {"Akte", "AkteFlow", "AkteJour"}
        For i As Int32 = 0 To tblNames.Length - 1
            If Db.TableExists(tblNames(i), connectString) Then
                strSQL = "UPDATE " & tblNames(i)
                strSQL += " Set ID='" & fallID_NEW & "'"
                strSQL += " Where ID='" & fallID_OLD & "'"
                strSQL += " And BEREICH='" & bereichID & "'"
                errmsg = Db.DbsExecuteX(strSQL, connectString)
                If errmsg.Length Then
                    result(0) = "Rename: ID konnte in der Tabelle " & tblNames(i) & " nicht aktualisiert werden."
                    result(1) = errmsg
                    Return result
                End If
            End If
        Next

        ' Only FR cases touch GrabKonzession. That statement has no BEREICH condition, so every
        ' GrabKonzession row with the old FALLID changes.
        If bereichID = "FR" Then
            If Db.TableExists("GrabKonzession", connectString) Then
                strSQL = "UPDATE GrabKonzession"
                strSQL += " Set FALLID='" & fallID_NEW & "'"
                strSQL += " Where FALLID='" & fallID_OLD & "'"
                errmsg = Db.DbsExecuteX(strSQL, connectString)
                If errmsg.Length Then
                    result(0) = "Rename: FALLID konnte in der Tabelle GrabKonzession nicht aktualisiert werden."
                    result(1) = errmsg
                    Return result
                End If
            End If
        End If

        ' Notiz rows are matched by ID, with the BEREICH code held in ID2 and fixed MODUL and
        ' GRUPPE values. Notes with another MODUL or GRUPPE keep the old ID.
        If Db.TableExists("Notiz", connectString) Then
            strSQL = "UPDATE Notiz"
            strSQL += " SET ID='" & fallID_NEW & "'"
            strSQL += " WHERE ID='" & fallID_OLD & "'"
            strSQL += " And ID2='" & bereichID & "'"
            strSQL += " And MODUL='PEKO'"
            strSQL += " And GRUPPE='Pendenz'"

            errmsg = Db.DbsExecuteX(strSQL, connectString)
            If errmsg.Length Then
                result(0) = "Rename: ID konnte in der Tabelle Notiz nicht aktualisiert werden."
                result(1) = errmsg
                Return result
            End If
        End If

        ' Same FALLID and BEREICH update as the first loop, narrowed to rows with MODUL PEKO, so
        ' rows of other modules in these tables are not renamed.
        tblNames = {"Verfahren", "TraktandenPos"}
        For i As Int32 = 0 To tblNames.Length - 1
            If Db.TableExists(tblNames(i), connectString) Then
                strSQL = "UPDATE " & tblNames(i)
                strSQL += " Set FALLID='" & fallID_NEW & "'"
                strSQL += " Where FALLID='" & fallID_OLD & "'"
                strSQL += " And BEREICH='" & bereichID & "'"
                strSQL += " And MODUL='PEKO'"
                errmsg = Db.DbsExecuteX(strSQL, connectString)
                If errmsg.Length Then
                    result(0) = "Rename: FALLID konnte in der Tabelle " & tblNames(i) & " nicht aktualisiert werden."
                    result(1) = errmsg
                    Return result
                End If
            End If
        Next

        ' Faktura keeps the case ID in AUFTRAG. Only rows with MODUL PEKO and TYP E follow the
        ' rename.
        If Db.TableExists("Faktura", connectString) Then
            strSQL = "UPDATE Faktura"
            strSQL += " SET AUFTRAG='" & fallID_NEW & "'"
            strSQL += " WHERE AUFTRAG='" & fallID_OLD & "'"
            strSQL += " AND BEREICH='" & bereichID & "'"
            strSQL += " AND MODUL='PEKO'"
            strSQL += " AND TYP='E'"
            errmsg = Db.DbsExecuteX(strSQL, connectString)
            If errmsg.Length Then
                result(0) = "Rename: AUFTRAG konnte in der Tabelle Faktura nicht aktualisiert werden."
                result(1) = errmsg
                Return result
            End If
        End If

        ' These tables name their key columns GENR and GEBEREICH. The MODUL condition is appended
        ' only for QmsPendenz, so every Stunden row with the old GENR and the BEREICH changes
        ' regardless of module.
        tblNames = {"Stunden", "QmsPendenz"}
        For i As Int32 = 0 To tblNames.Length - 1
            If Db.TableExists(tblNames(i), connectString) Then
                strSQL = "UPDATE " & tblNames(i)
                strSQL += " Set GENR='" & fallID_NEW & "'"
                strSQL += " Where GENR='" & fallID_OLD & "'"
                strSQL += " And GEBEREICH='" & bereichID & "'"
                If tblNames(i) = "QmsPendenz" Then
                    strSQL += " And MODUL='PEKO'"
                End If
                errmsg = Db.DbsExecuteX(strSQL, connectString)
                If errmsg.Length Then
                    result(0) = "Rename: GENR konnte in der Tabelle " & tblNames(i) & " nicht aktualisiert werden."
                    result(1) = errmsg
                    Return result
                End If
            End If
        Next

        ' Runs only when an areaID is given and FibuBuchung exists. The booking rename goes
        ' through Buchung.RenameFallBuchungen, which receives the new ID before the old one, the
        ' reverse of this method's parameter order.
        If (areaID.Length) AndAlso Db.TableExists("FibuBuchung", connectString) Then
            errmsg = gecko.lib.Finanzbuchhaltung.Buchung.RenameFallBuchungen(bereichID, fallID_NEW, fallID_OLD, areaID, connectString)
            If errmsg.Length Then
                result(0) = "Rename: GENR konnte in der Tabelle FibuBuchung nicht aktualisiert werden."
                result(1) = errmsg
                Return result
            End If
        End If

        'Nach hinten, da REFID unter Umständen auf die gleiche BereichID zeigt
        strSQL = "UPDATE Pendenz"
        ' Every Pendenz row that points at the old case through REFID and REFBEREICH is redirected
        ' to the new ID, whatever that row's own BEREICH or ZNR.
        strSQL += " Set REFID='" & fallID_NEW & "'"
        strSQL += " Where REFID='" & fallID_OLD & "'"
        strSQL += " And REFBEREICH='" & bereichID & "'"
        errmsg = Db.DbsExecuteX(strSQL, connectString)
        If errmsg.Length Then
            result(0) = "Rename: REFID konnte in der Tabelle Pendenz nicht aktualisiert werden."
            result(1) = errmsg
            Return result
        End If

        ' The case rows themselves are renamed after all dependent tables, for every ZNR of the
        ' old ID.
        strSQL = "UPDATE Pendenz"
        strSQL += " Set ID='" & fallID_NEW & "'"
        strSQL += " Where ID='" & fallID_OLD & "'"
        strSQL += " And BEREICH='" & bereichID & "'"
        errmsg = Db.DbsExecuteX(strSQL, connectString)
        If errmsg.Length Then
            result(0) = "Rename: ID konnte in der Tabelle Pendenz nicht aktualisiert werden."
            result(1) = errmsg
            Return result
        End If

        ' Document renaming runs last, and its two-element array becomes the return value. What
        ' the caller receives after all database updates succeeded therefore comes from
        ' RenameDokumente.
        result = Dateien.RenameDokumente("PEKO", fallID_OLD, fallID_NEW, params, bereichID)
        Return result

    End Function

    ''' <returns>ErrMsg is returned in result(0)</returns>
    Public Shared Function Kopieren(ByVal pFallBereichID As String, ByVal fallID_From As String, ByVal fallZNR_From As String, ByVal fallID_To As String, ByVal benutzerID As String, ByVal connectString As String) As String()
        ' The copy always lands on ZNR gDefZNR ("00") under fallID_To, whatever fallZNR_From is.
        ' The source rows stay as they are.
        Dim strID As String = fallID_To
        Dim strZNR As String = gDefZNR

        Dim strDatum As String
        Dim errmsg As String
        Dim result() As String = {"", ""}

        ' FR cases are refused before any database work, with the message in element 0.
        If pFallBereichID = "FR" Then
            result(0) = "Grabkonzessionen können nicht kopiert werden."
            Return result
        End If


        ' An existing target with ID fallID_To and ZNR 00 stops the copy, so a copy never merges
        ' into rows of another case.
        If IsExisting(strID, strZNR, pFallBereichID, connectString) Then
            result(0) = "Dossier " & strID & " " & strZNR & " bereits vorhanden."
            Return result
        End If


        ' Only these six tables are copied. Other tables that Rename and Delete handle, such as
        ' PendenzDok, PendenzTagebuch or PendenzSteuer, get no rows for the new case.
        Dim TABLES() As String = {"Pendenz", "PendenzPos", "PendenzAdr", "PendenzParz", "PendenzAdrParz", "PendenzJahr"}


        ' SELECT INTO creates its target table and fails when that table already exists, so a
        ' TEMPFILE left behind by an earlier run is dropped first.
        If Db.DbTableExists("TEMPFILE", connectString) Then
            'DEL TEMPFILE
            Dim strDelStmt As String = "DROP TABLE TEMPFILE"
            errmsg = Db.DbsExecuteX(strDelStmt, connectString)
            If errmsg.Length Then
                result(0) = "Tabelle TEMPFILE konnte nicht gelöscht werden."
                result(1) = errmsg
                Return result
            End If
        End If


        ' Each table goes through four steps on the shared TEMPFILE: copy the source rows into it,
        ' rewrite their key and audit columns, insert them back into the original table, then drop
        ' TEMPFILE. A failure at any step returns at once, and tables finished earlier keep their
        ' copied rows.
        For i As Int32 = 0 To TABLES.Length - 1
            ' Pendenz names its case key ID, while the dependent tables use FALLID. The chosen
            ' column is used in all four statements of this pass.
            Dim strIdColumnFrom As String = "FALLID"
            If TABLES(i) = "Pendenz" Then
                strIdColumnFrom = "ID"
            End If

            'SEL INTO TEMPFILE
            Dim strSelStmt As String = "SELECT * INTO TEMPFILE" & " FROM " & TABLES(i)
            strSelStmt += " Where BEREICH='" & pFallBereichID & "'"
            strSelStmt += " And " & strIdColumnFrom & "='" & fallID_From & "'"
            strSelStmt += " And ZNR='" & fallZNR_From & "'"
            ' From PendenzPos, only rows with FOLGE 00 are copied; rows with any other FOLGE stay
            ' with the source case.
            If TABLES(i) = "PendenzPos" Then
                strSelStmt += " And FOLGE='00'"
            End If

            errmsg = Db.DbsExecuteX(strSelStmt, connectString)
            If errmsg.Length Then
                result(0) = "Tabelle " & TABLES(i) & " konnte nicht erstellt werden."
                result(1) = errmsg
                Return result
            End If

            ' Today's date, formatted by FormatDate, feeds MDATUM and, for Pendenz and PendenzPos,
            ' the restart dates and their DATSORT.
            strDatum = gFormat.FormatDate(Today, "")

            'UPD TEMPFILE
            strSelStmt = "UPDATE TEMPFILE"
            ' The UPDATE filters TEMPFILE by the source keys because the copied rows still hold
            ' them at this point. It moves the key column to fallID_To and ZNR to 00, and marks
            ' BENUTZER and LC.
            strSelStmt += " Set " & strIdColumnFrom & "='" & strID & "'"
            strSelStmt += ", ZNR='" & strZNR & "'"
            strSelStmt += ", MDATUM='" & strDatum & "'"
            strSelStmt += ", BENUTZER='" & benutzerID & "'"
            strSelStmt += ", LC='N'"
            ' The Pendenz copy starts over: DATUM1 and its sort key become today, JAHR is
            ' extracted from that date, STATUS becomes N, and DATUM2 to DATUM4 and RECHNR are
            ' reset to "-".
            If TABLES(i) = "Pendenz" Then
                strSelStmt += ", DATUM1='" & strDatum & "'"
                strSelStmt += ", DATSORT='" & gFormat.ConvDatum(strDatum, True) & "'"
                strSelStmt += ", JAHR='" & Extrakt.Datum(strDatum, "y") & "'"
                strSelStmt += ", STATUS='N'"
                strSelStmt += ", DATUM2='-', DATUM3='-', DATUM4='-', RECHNR='-'"
            ElseIf TABLES(i) = "PendenzPos" Then
                strSelStmt += ", DATUM='" & strDatum & "'"
                strSelStmt += ", DATSORT='" & gFormat.ConvDatum(strDatum, True) & "'"
            End If

            strSelStmt += " Where BEREICH='" & pFallBereichID & "'"
            strSelStmt += " And " & strIdColumnFrom & "='" & fallID_From & "'"
            strSelStmt += " And ZNR='" & fallZNR_From & "'"
            errmsg = Db.DbsExecuteNoneQuery(strSelStmt, connectString)
            If errmsg.Length Then
                result(0) = "Tabelle " & TABLES(i) & " konnte nicht aktualisiert werden."
                result(1) = errmsg
                Return result
            End If


            'INS TEMPFILE
            strSelStmt = "INSERT INTO " & TABLES(i)
            ' After the UPDATE, the rows in TEMPFILE carry the target keys, so filtering on them
            ' selects exactly the rewritten rows for the INSERT.
            strSelStmt += " SELECT * FROM TEMPFILE"
            strSelStmt += " Where BEREICH='" & pFallBereichID & "'"
            strSelStmt += " And " & strIdColumnFrom & "='" & strID & "'"
            strSelStmt += " And ZNR='" & strZNR & "'"
            errmsg = Db.DbsExecuteX(strSelStmt, connectString)
            If errmsg.Length Then
                result(0) = "Tabelle " & TABLES(i) & " konnte nicht erstellt werden."
                result(1) = errmsg
                Return result
            End If


            'DEL TEMPFILE
            Dim strDelStmt As String = "DROP TABLE TEMPFILE"
            ' Dropping TEMPFILE after each table frees the name for the next table's SELECT INTO.
            ' If the drop fails, the copy stops with the earlier tables already inserted.
            errmsg = Db.DbsExecuteX(strDelStmt, connectString)
            If errmsg.Length Then
                result(0) = "Tabelle TEMPFILE konnte nicht gelöscht werden."
                result(1) = errmsg
                Return result
            End If
        Next

        ' On success both elements are still empty strings.
        Return result

    End Function

#End Region

#Region "teilen"

    ''' <summary>
    ''' Return value of Teilen. ErrMsg is empty on success, and NewZNR then holds the two-digit ZNR
    ''' created for the split.
    ''' </summary>
    Public Structure TeilenResult
        Public ErrMsg As String
        Public NewZNR As String
    End Structure

    ''' <returns>ErrMsg is returned in result.ErrMsg</returns>
    Public Shared Function Teilen(ByVal strBereichID As String, ByVal strFallID As String, ByVal benutzerID As String, ByVal connectString As String) As TeilenResult
        Dim TeilenResult As TeilenResult
        ' Both fields start empty, so an early return carries only the error text and no ZNR.
        TeilenResult.ErrMsg = ""
        TeilenResult.NewZNR = ""

        Dim strSQL As String
        Dim errmsg As String

        ' Rows are always copied from ZNR 00, whichever ZNR was added last.
        Dim strOldZNR As String = gDefZNR
        Dim strNewZNR As String = String.Empty

        'ZNR ermitteln
        strSQL = "Select ZNR From Pendenz"
        strSQL += " Where BEREICH='" & strBereichID & "'"
        strSQL += " And ID='" & strFallID & "'"
        strSQL += " Order By ZNR Asc"
        ' All ZNR values of the case in ascending order. ZNR is compared as text, so "09" sorts
        ' before "10", which holds while every value has two digits.
        Dim result As ArrayList = Db.LoadDataArray(strSQL, connectString)
        If result IsNot Nothing Then
            If result.Count Then
                'ZNR des letzten Eintrages
                Dim val As String = String.Empty
                ' The loop keeps only the last value, the highest ZNR. With rows "00", "01" and
                ' "02", val ends as "02"; CInt gives 2, adding one gives 3, and PadLeft turns it
                ' into "03". From "99" the result is "100", three characters, because PadLeft only
                ' adds and never shortens.
                For i As Int32 = 0 To result.Count - 1
                    val = Check.IsVar(result(i))
                Next
                If val.Length Then
                    ' CInt raises an exception for a non-numeric ZNR, so such a value ends the
                    ' call with an exception rather than an ErrMsg.
                    Dim loZNR As Int32 = CInt(val)
                    loZNR = loZNR + 1
                    strNewZNR = loZNR.ToString.PadLeft(2, "0"c)
                End If
            End If
        End If

        ' No Pendenz rows for the case, or an empty last ZNR, leaves strNewZNR empty and ends the
        ' split with a message before anything is written.
        If strNewZNR.Length = 0 Then
            TeilenResult.ErrMsg = "Akte konnte nicht geteilt werden."
            Return TeilenResult
        End If

        ' The copy order starts with Pendenz, so the new Pendenz row exists before the date reset
        ' inside the loop first runs.
        Dim TABLES() As String = {"Pendenz", "PendenzAdr", "PendenzPos", "PendenzJahr", "PendenzParz", "PendenzAdrParz"}
        'Grabkonzessionen "FR"
        If strBereichID = "FR" Then
            ' ReDim Preserve grows the array from six to seven elements while keeping the first
            ' six names, and GrabKonzession takes the new last slot.
            ReDim Preserve TABLES(6)
            TABLES(6) = "GrabKonzession"
        End If

        ' SELECT INTO needs a target name that does not exist yet, so a leftover TEMPFILE is
        ' removed before the loop.
        If Db.DbTableExists("TEMPFILE", connectString) Then
            'DEL TEMPFILE
            Dim strDelStmt As String = "DROP TABLE TEMPFILE"
            errmsg = Db.DbsExecuteX(strDelStmt, connectString)
            If errmsg.Length Then
                TeilenResult.ErrMsg = errmsg
                Return TeilenResult
            End If
        End If


        For i As Int32 = 0 To TABLES.Length - 1
            ' Tables absent from this database are skipped, and the remaining ones are still
            ' copied.
            If Db.TableExists(TABLES(i), connectString) = False Then
                Continue For
            End If

            Dim strIdColumnFrom As String = "FALLID"
            If TABLES(i) = "Pendenz" Then
                strIdColumnFrom = "ID"
            End If

            'SEL INTO TEMPFILE
            strSQL = "SELECT * INTO TEMPFILE" & " FROM " & TABLES(i)
            strSQL += " Where " & strIdColumnFrom & "='" & strFallID & "'"
            strSQL += " And ZNR='" & strOldZNR & "'"
            ' GrabKonzession rows are matched without BEREICH in all three statements of the pass.
            If TABLES(i) <> "GrabKonzession" Then
                strSQL += " And BEREICH='" & strBereichID & "'"
            End If
            If TABLES(i) = "PendenzPos" Then
                ' Only PendenzPos rows with FOLGE 00 go along to the new ZNR.
                strSQL += " And FOLGE='00'"
            End If
            errmsg = Db.DbsExecuteX(strSQL, connectString)
            If errmsg.Length Then
                TeilenResult.ErrMsg = errmsg
                Return TeilenResult
            End If


            'UPD TEMPFILE
            strSQL = "UPDATE TEMPFILE"
            ' Only ZNR and the audit columns change, and the rows keep strFallID. The split case
            ' therefore shares its ID with the original and differs only in ZNR.
            strSQL += " Set ZNR='" & strNewZNR & "'"
            strSQL += ", MDATUM='" & gFormat.FormatDate(Today, "") & "'"
            strSQL += ", BENUTZER='" & benutzerID & "'"
            strSQL += ", LC='N'"
            strSQL += " Where " & strIdColumnFrom & "='" & strFallID & "'"
            strSQL += " And ZNR='" & strOldZNR & "'"
            If TABLES(i) <> "GrabKonzession" Then
                strSQL += " And BEREICH='" & strBereichID & "'"
            End If
            errmsg = Db.DbsExecuteX(strSQL, connectString)
            If errmsg.Length Then
                TeilenResult.ErrMsg = errmsg
                Return TeilenResult
            End If


            'INS TEMPFILE
            strSQL = "INSERT INTO " & TABLES(i)
            strSQL += " SELECT * FROM TEMPFILE"
            ' Filtering TEMPFILE on the new ZNR picks exactly the rows just rewritten.
            strSQL += " Where " & strIdColumnFrom & "='" & strFallID & "'"
            strSQL += " And ZNR='" & strNewZNR & "'"
            If TABLES(i) <> "GrabKonzession" Then
                strSQL += " And BEREICH='" & strBereichID & "'"
            End If
            errmsg = Db.DbsExecuteX(strSQL, connectString)
            If errmsg.Length Then
                TeilenResult.ErrMsg = errmsg
                Return TeilenResult
            End If


            'DEL TEMPFILE
            strSQL = "DROP TABLE TEMPFILE"
            errmsg = Db.DbsExecuteX(strSQL, connectString)
            If errmsg.Length Then
                TeilenResult.ErrMsg = errmsg
                Return TeilenResult
            End If

            'UPD Jahr
            If strBereichID <> "FR" Then
                ' This block sits inside the table loop, so for non-FR cases it runs after every
                ' table. The Pendenz row exists from the first pass on, and later passes write the
                ' same values again. The variable holds today's date as dd.MM.yyyy, and JAHR is
                ' extracted from it.
                Dim strYear As String = Date.Today.ToString("dd.MM.yyyy")

                ' Same restart as in Kopieren: DATUM1, DATSORT and JAHR follow today, STATUS
                ' returns to N, and DATUM2 to DATUM4 and RECHNR become "-".
                strSQL = "UPDATE Pendenz"
                strSQL += " Set DATUM1='" & strYear & "'"
                strSQL += ", DATSORT='" & gFormat.ConvDatum(strYear, True) & "'"
                strSQL += ", JAHR='" & Extrakt.Datum(strYear, "y") & "'"
                strSQL += ", STATUS='N'"
                strSQL += ", DATUM2='-', DATUM3='-', DATUM4='-', RECHNR='-'"
                strSQL += " Where BEREICH='" & strBereichID & "'"
                strSQL += " And ID='" & strFallID & "'"
                strSQL += " And ZNR='" & strNewZNR & "'"
                errmsg = Db.DbsExecuteX(strSQL, connectString)
                If errmsg.Length Then
                    TeilenResult.ErrMsg = errmsg
                    Return TeilenResult
                End If

                ' Copied PendenzPos rows get today's date and matching DATSORT. In the passes
                ' before PendenzPos has been copied, this statement matches no rows.
                strSQL = "UPDATE PendenzPos"
                strSQL += " Set DATUM='" & strYear & "'"
                strSQL += ", DATSORT='" & gFormat.ConvDatum(strYear, True) & "'"
                strSQL += " Where BEREICH='" & strBereichID & "'"
                strSQL += " And FALLID='" & strFallID & "'"
                strSQL += " And ZNR='" & strNewZNR & "'"
                errmsg = Db.DbsExecuteX(strSQL, connectString)
                If errmsg.Length Then
                    TeilenResult.ErrMsg = errmsg
                    Return TeilenResult
                End If
            End If
        Next

        ' NewZNR is filled only after all tables went through. A caller that sees a non-empty
        ' ErrMsg gets no ZNR, even though some tables may already hold rows under it.
        TeilenResult.NewZNR = strNewZNR
        Return TeilenResult

    End Function

#End Region

    ''' <returns>ErrMsg is returned in result(0)</returns>
    Public Shared Function Delete(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal areaID As String, ByVal connectString As String) As String()
        Dim errmsg As String
        Dim strSQL As String
        ' Same two-element convention as Rename: a German message in element 0, the database error
        ' in element 1, and both empty on success.
        Dim result() As String = {"", ""}

        ' The first empty key among ID, ZNR and BEREICH is reported, and nothing is deleted.
        If fallID.Length = 0 Then
            result(0) = "ID Fall nicht definiert."
            Return result
        ElseIf fallZNR.Length = 0 Then
            result(0) = "ZNR Fall nicht definiert."
            Return result
        ElseIf bereichID.Length = 0 Then
            result(0) = "BEREICH Fall nicht definiert."
            Return result
        End If
        ' From here on ZNR is used padded, so "3" deletes the rows stored under "03".
        fallZNR = fallZNR.PadLeft(2, "0"c)

        ' Dependent tables keyed by BEREICH, FALLID and ZNR. Unlike Rename, Delete works on one
        ' ZNR only, so other ZNR of the same ID keep their rows.
        Dim TABLES() As String = {"PendenzJahr", "PendenzPos", "PendenzPosFolge", _
                                  "PendenzParz", "PendenzParzMut", "PendenzAdr", "PendenzAdrParz", "PendenzSteuer", _
                                  "PendenzTagebuch", "PendenzDok", "PendenzStatus", "Inkasso", "InkassoPos", "Besitzer", _
                                  "PendenzRecht", "PendenzPflege", "PendenzVern"}

        For idx As Int32 = 0 To TABLES.Length - 1
            If Db.TableExists(TABLES(idx), connectString) = False Then
                Continue For
            End If

            strSQL = "DELETE FROM " & TABLES(idx)
            strSQL += " Where BEREICH='" & bereichID & "'"
            strSQL += " And FALLID='" & fallID & "'"
            strSQL += " And ZNR='" & fallZNR & "'"
            ' The loop stops at the first failure, and rows in tables handled before it are
            ' already gone.
            errmsg = Db.DbsExecuteNoneQuery(strSQL, connectString)
            If errmsg.Length Then
                result(0) = "Dossier konnte in der Tabelle " & TABLES(idx) & " nicht gelöscht werden."
                result(1) = errmsg
                Return result
            End If
        Next


        'Sozialhilfe
        If Db.TableExists("sh_Dossier", connectString) Then
            ' DossierID returns the sh_Dossier IDs that belong to the case, and empty entries in
            ' that array are skipped.
            Dim shDossierIds() As String = gecko.lib.Sozialhilfe.Dossier.DossierID(bereichID, fallID, fallZNR, connectString)
            For i As Int32 = 0 To shDossierIds.Length - 1
                If shDossierIds(i).Length Then
                    ' sh_Dossier comes last, after the tables that refer to it. sh_FibuImport is
                    ' keyed by DOSSIER_ID, and the others by ID.
                    Dim shTables() As String = {"sh_Bedarf", "sh_Einkommen", "sh_Massnahme", "sh_Personen", "sh_FibuImport", "sh_Dossier"}
                    For idx As Int32 = 0 To shTables.Length - 1
                        If Db.TableExists(shTables(idx), connectString) = False Then
                            Continue For
                        End If

                        strSQL = "DELETE FROM " & shTables(idx)
                        If shTables(idx) = "sh_FibuImport" Then
                            strSQL += " WHERE DOSSIER_ID='" & shDossierIds(i) & "'"
                        Else
                            strSQL += " WHERE ID='" & shDossierIds(i) & "'"
                        End If
                        errmsg = Db.DbsExecuteNoneQuery(strSQL, connectString)
                        If errmsg.Length Then
                            result(0) = "Dossier konnte in der Tabelle " & shTables(idx) & " nicht gelöscht werden."
                            result(1) = errmsg
                            Return result
                        End If
                    Next
                End If
            Next
        End If


        ' These tables keep the case key in ID rather than FALLID, filtered by ZNR as well.
        Dim tblNames() As String = {"Akte", "AkteFlow", "AkteJour"}

        For idx As Int32 = 0 To tblNames.Length - 1
            If Db.TableExists(tblNames(idx), connectString) Then
                strSQL = "DELETE FROM " & tblNames(idx)
                strSQL += " Where BEREICH='" & bereichID & "'"
                strSQL += " And ID='" & fallID & "'"
                strSQL += " And ZNR='" & fallZNR & "'"
                errmsg = Db.DbsExecuteNoneQuery(strSQL, connectString)
                If errmsg.Length Then
                    result(0) = "Dossier konnte in der Tabelle " & tblNames(idx) & " nicht gelöscht werden."
                    result(1) = errmsg
                    Return result
                End If
            End If
        Next

        ' Notes are removed through Notizen.Delete with module PEKO. No ZNR is passed to it,
        ' unlike the table deletes around it.
        errmsg = Notizen.Delete("PEKO", fallID, bereichID, "", connectString)
        If errmsg.Length Then
            result(0) = "Dossier konnte in der Tabelle Notiz nicht gelöscht werden."
            result(1) = errmsg
            Return result
        End If

        ' Only rows with MODUL PEKO for this ZNR are deleted.
        tblNames = {"Verfahren", "TraktandenPos"}
        For idx As Int32 = 0 To tblNames.Length - 1
            If Db.TableExists(tblNames(idx), connectString) Then
                strSQL = "DELETE FROM " & tblNames(idx)
                strSQL += " Where MODUL='PEKO'"
                strSQL += " And FALLID='" & fallID & "'"
                strSQL += " And ZNR='" & fallZNR & "'"
                strSQL += " And BEREICH='" & bereichID & "'"
                errmsg = Db.DbsExecuteNoneQuery(strSQL, connectString)
                If errmsg.Length Then
                    result(0) = "Dossier konnte in der Tabelle " & tblNames(idx) & " nicht gelöscht werden."
                    result(1) = errmsg
                    Return result
                End If
            End If
        Next

        ' Faktura rows of type E for the case are matched on AUFTRAG as in Rename, plus ZNR.
        If Db.TableExists("Faktura", connectString) Then
            strSQL = "DELETE FROM Faktura"
            strSQL += " WHERE MODUL='PEKO'"
            strSQL += " AND TYP='E'"
            strSQL += " AND AUFTRAG='" & fallID & "'"
            strSQL += " AND ZNR='" & fallZNR & "'"
            strSQL += " AND BEREICH='" & bereichID & "'"
            errmsg = Db.DbsExecuteNoneQuery(strSQL, connectString)
            If errmsg.Length Then
                result(0) = "Dossier konnte in der Tabelle Faktura nicht gelöscht werden."
                result(1) = errmsg
                Return result
            End If
        End If

        ' A one-element list run through the same loop pattern. QmsPendenz uses GENR, GEZNR and
        ' GEBEREICH as its key columns.
        tblNames = {"QmsPendenz"}
        For idx As Int32 = 0 To tblNames.Length - 1
            If Db.TableExists(tblNames(idx), connectString) Then
                strSQL = "DELETE FROM " & tblNames(idx)
                strSQL += " Where GENR='" & fallID & "'"
                strSQL += " And GEZNR='" & fallZNR & "'"
                strSQL += " And GEBEREICH='" & bereichID & "'"
                If tblNames(idx) = "QmsPendenz" Then
                    strSQL += " And MODUL='PEKO'"
                End If
                errmsg = Db.DbsExecuteNoneQuery(strSQL, connectString)
                If errmsg.Length Then
                    result(0) = "Dossier konnte in der Tabelle " & tblNames(idx) & " nicht gelöscht werden."
                    result(1) = errmsg
                    Return result
                End If
            End If
        Next


        ' For FR cases, GrabKonzession rows are matched by FALLID and ZNR only.
        If bereichID = "FR" Then
            If Db.TableExists("GrabKonzession", connectString) Then
                strSQL = "DELETE FROM GrabKonzession"
                strSQL += " Where FALLID='" & fallID & "'"
                strSQL += " And ZNR='" & fallZNR & "'"
                errmsg = Db.DbsExecuteNoneQuery(strSQL, connectString)
                If errmsg.Length Then
                    result(0) = "Dossier konnte in der Tabelle GrabKonzession nicht gelöscht werden."
                    result(1) = errmsg
                    Return result
                End If
            End If
        End If

        ' Bookings are deleted through Buchung.DeleteFallBuchungen only when an areaID is given
        ' and FibuBuchung exists.
        If (areaID.Length) AndAlso Db.TableExists("FibuBuchung", connectString) Then
            errmsg = gecko.lib.Finanzbuchhaltung.Buchung.DeleteFallBuchungen(bereichID, fallID, fallZNR, areaID, connectString)
            If errmsg.Length Then
                result(0) = "Dossier konnte in der Tabelle FibuBuchung nicht gelöscht werden."
                result(1) = errmsg
                Return result
            End If
        End If

        ' Other Pendenz rows that point at this case lose their reference and get "-" in REFID and
        ' REFBEREICH. ZNR is not compared, so references to any ZNR of the ID are cleared.
        strSQL = "UPDATE Pendenz"
        strSQL += " Set REFID='-', REFBEREICH='-'"
        strSQL += " Where REFID='" & fallID & "'"
        strSQL += " And REFBEREICH='" & bereichID & "'"
        errmsg = Db.DbsExecuteNoneQuery(strSQL, connectString)
        If errmsg.Length Then
            result(0) = "Referenzierte Dossiers konnten in der Tabelle Pendenz nicht gelöscht werden."
            result(1) = errmsg
            Return result
        End If


        ' The Pendenz row itself is removed last through RecDel, with the key columns taken from
        ' DefTbl and the values in the same order.
        Dim tmpColumns() As String = {DefTbl.BEREICH, DefTbl.ID, DefTbl.ZNR}
        Dim tmpValues() As String = {bereichID, fallID, fallZNR}
        errmsg = Db.RecDel("Pendenz", tmpColumns, tmpValues, connectString)
        ' Unlike the earlier steps, there is no early return here. The method falls through to the
        ' final Return with the message set.
        If errmsg.Length Then
            result(0) = "Dossier konnte in der Tabelle Pendenz nicht gelöscht werden."
            result(1) = errmsg
        End If

        Return result
    End Function

#End Region


#Region "ReferenzID Geschäft"


    ''' <summary>
    ''' True when the REFID column of the row is non-empty after Check.IsVar. A missing row returns
    ''' False.
    ''' </summary>
    Public Shared ReadOnly Property HasReferenzID(ByVal strID As String, ByVal strZNR As String, ByVal bereichID As String, ByVal connectString As String) As Boolean
        Get
            Dim strSQL As String = "Select REFID From Pendenz"
            strSQL += " Where ID='" & strID & "'"
            strSQL += " And ZNR='" & strZNR.PadLeft(2, "0"c) & "'"
            strSQL += " And BEREICH='" & bereichID & "'"

            ' Only the first returned value is examined; ZNR was padded above, so "2" looks up
            ' "02".
            Dim result As ArrayList = Db.LoadDataArray(strSQL, connectString)
            If result IsNot Nothing Then
                If result.Count Then
                    Dim value As String = Check.IsVar(result(0))
                    If value.Length Then
                        Return True
                    End If
                End If
            End If

            Return False
        End Get
    End Property


    ''' <returns>msg</returns>
    Public Shared Function UpdateReferenzID(ByVal fallID As String, ByVal fallZNR As String, ByVal bereichID As String, ByVal referenzID As String, ByVal referenzBereich As String, ByVal connectString As String) As String
        ' Same key validation as Delete: the first missing key returns its message without an
        ' update.
        If fallID.Length = 0 Then
            Return "ID nicht definiert"
        ElseIf fallZNR.Length = 0 Then
            Return "ZNR nicht definiert"
        ElseIf bereichID.Length = 0 Then
            Return "BEREICH nicht definiert"
        End If
        fallZNR = fallZNR.PadLeft(2, "0"c)

        ' Both reference columns are overwritten together. Passing empty strings writes empty
        ' values, not the "-" that Delete writes.
        Dim strSQL As String = "Update Pendenz"
        strSQL += " Set REFID='" & referenzID & "'"
        strSQL += ", REFBEREICH='" & referenzBereich & "'"
        strSQL += " Where ID='" & fallID & "'"
        strSQL += " And ZNR='" & fallZNR & "'"
        strSQL += " And BEREICH='" & bereichID & "'"

        Dim msg As String = gecko.lib.Data.Db.DbsExecuteX(strSQL, connectString)

        Return msg
    End Function


#End Region


#Region "Handänderung"

    ''' <returns>msg</returns>
    Public Shared Function UpdateHandänderung(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal betrag As Double, ByVal steuerbefreiungID As String, ByVal connectString As String) As String
        ' Same key validation as the other update methods; ZNR is padded before use.
        If fallID.Length = 0 Then
            Return "ID nicht definiert"
        ElseIf fallZNR.Length = 0 Then
            Return "ZNR nicht definiert"
        ElseIf bereichID.Length = 0 Then
            Return "BEREICH nicht definiert"
        End If
        fallZNR = fallZNR.PadLeft(2, "0"c)

        ' "-" and "--" count as no exemption, so they behave exactly like an empty
        ' steuerbefreiungID.
        If steuerbefreiungID = "-" Or steuerbefreiungID = "--" Then
            steuerbefreiungID = String.Empty
        End If

        'Bezeichnung der Befreiung
        Dim strBEZ As String = String.Empty
        If steuerbefreiungID.Length Then
            ' The exemption text is looked up in InternCode group HSTBEFREIUNG. An ID without text
            ' there also leaves strBEZ empty and is treated as no exemption.
            strBEZ = Karteien.InternCode.Bezeichnung("HSTBEFREIUNG", steuerbefreiungID, connectString)
        End If

        Dim strSQL As String = "Update Pendenz"
        ' Without an exemption text, INFO6 receives the amount. With one, INFO6 is set to 0 and
        ' INFO5 stores the text. For example, steuerbefreiungID "--" and betrag 1500 give INFO6 =
        ' 1500 with INFO5 left as it was.
        If strBEZ.Length = 0 Then
            strSQL += " Set INFO6 = " & CStr(betrag)
        Else
            strSQL += " Set INFO6 = 0"
            ' Single quotes in the text are doubled, so the value stays one SQL string literal.
            strSQL += ", INFO5='" & strBEZ.Replace("'", "''") & "'"
        End If
        strSQL += " Where BEREICH='" & bereichID & "'"
        strSQL += " And ID='" & fallID & "'"
        strSQL += " And ZNR='" & fallZNR & "'"

        Dim msg As String = gecko.lib.Data.Db.DbsExecuteX(strSQL, connectString)

        Return msg
    End Function


    ''' <returns>msg</returns>
    Public Shared Function UpdateDatum(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal pIndex As Int32, ByVal pDatum As String, ByVal connectString As String) As String
        If fallID.Length = 0 Then
            Return "ID nicht definiert"
        ElseIf fallZNR.Length = 0 Then
            Return "ZNR nicht definiert"
        ElseIf bereichID.Length = 0 Then
            Return "BEREICH nicht definiert"
        End If

        ' Only DATUM1 to DATUM4 may be set here; DATUM5 to DATUM8 hold Item's option flags. pIndex
        ' 5 returns "Index 5 für DATUM nicht korrekt".
        If pIndex < 1 Or pIndex > 4 Then
            Return "Index " & pIndex.ToString & " für DATUM nicht korrekt"
        End If
        ' The date is validated but written exactly as passed, without the dd.MM.yyyy
        ' normalization that Item's date setters apply.
        If Not Check.IsDate(pDatum) Then
            Return "Datum " & pDatum & " nicht korrekt"
        End If

        fallZNR = fallZNR.PadLeft(2, "0"c)

        Dim strSQL As String = "UPDATE Pendenz"
        ' The column name comes from the already validated index, so 2 updates DATUM2.
        strSQL += " Set DATUM" & pIndex.ToString & "='" & pDatum & "'"
        strSQL += " Where BEREICH='" & bereichID & "'"
        strSQL += " And ID='" & fallID & "'"
        strSQL += " And ZNR='" & fallZNR & "'"

        Dim msg As String = gecko.lib.Data.Db.DbsExecuteNoneQuery(strSQL, connectString)

        Return msg
    End Function

#End Region


#End Region


#Region "Mail"


    ''' <returns>Result(0)=Subject, Result(1)=Body</returns>
    Public Shared Function CreateMail(ByVal pFallID As String, ByVal pFallZNR As String, ByVal pFallBereichID As String, ByVal connectString As String) As String()
        ' Falls back to the word Geschäftsfall when the BEREICH has no group name. The name starts
        ' both the subject and the body heading.
        Dim fallBereichName As String = Akte.GruppenBezeichnung(pFallBereichID, False, False)
        If fallBereichName.Length = 0 Then fallBereichName = "Geschäftsfall"

        Dim subjectRegistername As String = ""

        'get header info and info text
        Dim al As New ArrayList
        Dim hInfo As New HeaderItem
        ' HeaderItem supplies this BEREICH's field labels. If Open fails, no info lines are
        ' collected and the body shows only the title and the addresses.
        If hInfo.Open(pFallBereichID, connectString) Then

            Dim filterExpression As String
            filterExpression = "Pendenz.BEREICH='" & pFallBereichID & "'"
            filterExpression += " And Pendenz.ID='" & pFallID & "'"
            filterExpression += " And Pendenz.ZNR='" & pFallZNR & "'"

            ' The case is loaded through Items.Read with a filter on all three keys. Exactly one
            ' row is required; otherwise al stays empty.
            Dim dtcFall As New Geschäft.Items
            dtcFall.Read(filterExpression, "", connectString)
            If dtcFall IsNot Nothing AndAlso dtcFall.List.Count = 1 Then
                Dim fallItem As Geschäft.Item = dtcFall.List(0)
                subjectRegistername = fallItem.Bezeichnung
                ' Each entry is a "label¦value" string that is split again after the loop. Most
                ' fields are added only when they hold a value.
                If fallItem.ParzelleID.Length Then al.Add("Grundstück¦" & fallItem.ParzelleID)
                If fallItem.RegistraturNrDMS.Length Then al.Add("Geschäfts-Nr.¦" & fallItem.RegistraturNrDMS)
                If fallItem.Aktenführer.Length Then al.Add("Aktenführer¦" & fallItem.Aktenführer)
                If fallItem.KontoNr.Length Then al.Add("Konto-Nr.¦" & fallItem.KontoNr)


                Dim s1 As String = fallItem.Datum1
                ' Zeit1 is appended unless it is empty or "00:00", the value Item.Save stores for
                ' no time. For example, "14:30" adds ", 14:30 Uhr".
                If (fallItem.Zeit1.Length <> 0) And (fallItem.Zeit1 <> "00:00") Then
                    s1 += ", " & fallItem.Zeit1 & " Uhr"
                End If
                ' The DATUM1 line is added whenever the case was found, even if its value or
                ' header label is empty.
                al.Add(hInfo.DATUM1 & "¦" & s1)

                ' The optional dates appear only when the header defines a label and the case has
                ' a value.
                If (hInfo.DATUM2.Length <> 0) And (fallItem.Datum2.Length <> 0) Then al.Add(hInfo.DATUM2 & "¦" & fallItem.Datum2)
                If (hInfo.DATUM3.Length <> 0) And (fallItem.Datum3.Length <> 0) Then al.Add(hInfo.DATUM3 & "¦" & fallItem.Datum3)
                If (hInfo.DATUM4.Length <> 0) And (fallItem.Datum4.Length <> 0) Then al.Add(hInfo.DATUM4 & "¦" & fallItem.Datum4)

                If (hInfo.INFO1.Length <> 0) And (fallItem.Info01.Length <> 0) Then al.Add(hInfo.INFO1 & "¦" & fallItem.Info01)

                ' The headers of DATUM5 to DATUM8 label the four option flags. Each set flag adds
                ' an entry with the CheckBox: prefix and an empty value, which the body renders as
                ' a full-width row.
                Dim hList() As String = {hInfo.DATUM5, hInfo.DATUM6, hInfo.DATUM7, hInfo.DATUM8}
                Dim cList() As Boolean = {fallItem.Option1, fallItem.Option2, fallItem.Option3, fallItem.Option4}
                For i As Int32 = 0 To hList.Length - 1
                    If (hList(i).Length <> 0) And (cList(i)) Then al.Add("CheckBox:" & hList(i) & "¦")
                Next

                ' hList is reused for the info headers. hList and iList are paired by index, so
                ' both must keep the same length and order.
                hList = {hInfo.INFO3, hInfo.INFO4, hInfo.INFO5, hInfo.INFO9, hInfo.INFO10}
                Dim iList() As String = {fallItem.Info03, fallItem.Info04, fallItem.Info05, fallItem.Info09, fallItem.Info10}
                For i As Int32 = 0 To hList.Length - 1
                    If (hList(i).Length <> 0) And (iList(i).Length <> 0) Then al.Add(hList(i) & "¦" & iList(i))
                Next

                ' TO cases add two fixed lines. Todesort joins Info11 and Info12 with a comma when
                ' Info12 is present.
                If pFallBereichID = "TO" Then
                    Dim s2 As String = fallItem.Info11
                    If fallItem.Info12.Length Then
                        s2 += ", " & fallItem.Info12
                    End If
                    al.Add("Todesort¦" & s2)
                    al.Add("Beisetzung¦" & fallItem.Info14)
                End If

            End If
        End If


        ' An empty al makes infoLabel and infoText Nothing, which tells CreateMailBodyMain to
        ' leave out the whole info block, including the Amtliche Nr line.
        Dim infoLabel(0) As String
        Dim infoText(0) As String
        If al.Count = 0 Then
            infoLabel = Nothing
            infoText = Nothing
        Else
            'label and text Fall
            ReDim infoLabel(al.Count - 1)
            ReDim infoText(al.Count - 1)

            For i As Int32 = 0 To al.Count - 1
                ' Only the first two parts of the split are used, so a value that itself contains
                ' ¦ is cut at that character.
                Dim v() As String = al(i).ToString.Split("¦"c)
                infoLabel(i) = v(0)
                infoText(i) = v(1)
            Next
        End If

        ' Element 0 is the subject, the BEREICH name plus the case ID; element 1 is the HTML body.
        ' An empty subjectRegistername makes CreateMailBodyMain look the name up itself.
        Dim subject() As String = {fallBereichName & " " & pFallID, CreateMailBodyMain(pFallID, pFallZNR, pFallBereichID, fallBereichName, subjectRegistername, infoLabel, infoText, connectString)}
        Return subject
    End Function


    ''' <returns>Result(0)=Subject, Result(1)=Body</returns>
    Public Shared Function CreateMailAufgabenkontrolle(ByVal fallID As String,
                                                       ByVal fallZNR As String,
                                                       ByVal fallBereich As String,
                                                       ByVal fallName As String,
                                                       ByVal aufgabeID As String,
                                                       ByVal aufgabeErledigtPer As String, ByVal boolAufgabeDeleted As Boolean,
                                                       ByVal infoLabel() As String, ByVal infoText() As String,
                                                       ByVal connectString As String) As String()

        ' Same array layout as CreateMail. The info arrays come from the caller, and Nothing for
        ' infoLabel drops the info block.
        Dim subject() As String = {"", ""}

        Dim fallBereichName As String = Akte.GruppenBezeichnung(fallBereich, False, False)
        If fallBereichName.Length = 0 Then fallBereichName = "Geschäftsfall"
        ' The task name from Verfahrensschritt.Bezeichnung appears in both the subject and the
        ' notice.
        Dim vsName As String = gecko.lib.Karteien.Verfahrensschritt.Bezeichnung("PEKO", fallBereich, aufgabeID, connectString)

        Dim subjectText As String = ""
        Dim msg As String = ""
        ' A deleted task produces a cancellation subject and notice. Otherwise the notice reports
        ' that the task was entered per aufgabeErledigtPer.
        If boolAufgabeDeleted Then
            subjectText = fallBereichName & " (STORNIERUNG " & vsName & ")"
            msg = "Die gemeldete Aufgabe <strong>" & vsName
            msg += "</strong> vom <STRONG>" & aufgabeErledigtPer & "</strong> wurde gelöscht/storniert."
        Else
            subjectText = fallBereichName & " (Meldung " & vsName & ")"
            msg = vsName & ":<br />"
            msg += "Diese Aufgabe wurde per <strong>" & aufgabeErledigtPer & "</strong> eingetragen."
        End If
        ' The shared body is built first, and the task notice is appended after it as a separate
        ' table. A deleted task gets a reddish background cell.
        Dim body As String = CreateMailBodyMain(fallID, fallZNR, fallBereich, fallBereichName, fallName, infoLabel, infoText, connectString)
        body += "<table><tr><td height='10px'></td></tr><tr>"
        If boolAufgabeDeleted Then
            body += "<td bgcolor='#f78181' style='padding:5px'>" & msg & "</td>"
        Else
            body += "<td>" & msg & "</td>"
        End If
        body += "</tr></table>"

        subject(0) = subjectText
        subject(1) = body
        Return subject
    End Function


    Private Shared Function CreateMailBodyMain(ByVal fallID As String, ByVal fallZNR As String, ByVal fallBereichID As String, ByVal fallBereichName As String, ByVal fallName As String, ByVal infoLabel() As String, ByVal infoText() As String, ByVal connectString As String) As String
        ' An empty fallName is replaced by the BEZ column through Bezeichnung, which costs one
        ' extra query.
        If fallName.Length = 0 Then
            fallName = Bezeichnung(fallID, fallZNR, fallBereichID, connectString)
        End If

        'get adressen
        Dim filterExpression As String
        filterExpression = "PendenzAdr.BEREICH='" & fallBereichID & "'"
        filterExpression += " And PendenzAdr.FALLID='" & fallID & "'"
        filterExpression += " And PendenzAdr.ZNR='" & fallZNR & "'"
        Dim dtcAdr As New Adressen.Items
        ' All addresses of the case are read with an empty sort argument. The group headings below
        ' depend on the order Read1 returns them in.
        dtcAdr.Read1(filterExpression, "", "", connectString, False)

        'create body
        Dim body As String = ""
        ' The body is one HTML table: a title row, a row with BEREICH name and case name, the
        ' optional info rows, then the address groups.
        body += "<table>"
        body += "<tr><td colspan=""2"""
        body += " style=""font-weight:bold;font-size:16px;line-height:120%"">M E L D U N G</td></tr>"
        body += "<tr><td colspan=""2"""
        body += " style=""padding:5px;background-color:#81BEF7;color:#333333;""><strong>"
        body += fallBereichName & ": " & fallName
        body += "</strong></td></tr>"

        ' infoText is indexed in step with infoLabel, so both arrays must have the same length.
        If infoLabel IsNot Nothing Then
            body += "<tr><td colspan='2' height='10px'></td></tr>"
            body += "<tr valign=""top"">"
            body += "<td><strong>Amtliche Nr:</strong></td>"
            body += "<td>" & fallID & "</td>"
            body += "</tr>"

            For i As Int32 = 0 To infoLabel.Length - 1
                If infoLabel(i).StartsWith("CheckBox:") Then
                    ' The CheckBox: prefix is replaced by an arrow entity and two non-breaking
                    ' spaces, and the row spans both columns with no value cell.
                    Dim v As String = infoLabel(i).Replace("CheckBox:", "&#8658;&nbsp;&nbsp;")
                    body += "<tr valign=""top"">"
                    body += "<td colspan=""2"">" & v & "</td>"
                    body += "</tr>"
                ElseIf infoText(i) <> String.Empty Then
                    body += "<tr valign=""top"">"
                    body += "<td><strong>" & infoLabel(i) & "</strong>:</td>"
                    body += "<td>" & infoText(i) & "</td>"
                    body += "</tr>"
                End If
            Next
        End If

        If dtcAdr.List.Count Then
            Dim savAdrGroup As String = ""
            For Each oitem As Adressen.Item In dtcAdr.List
                ' A group heading is written whenever the group differs from the previous address.
                ' Addresses of one group must be adjacent in the list to get a single heading.
                If oitem.AdressGruppe <> savAdrGroup Then
                    body += "<tr><td colspan='2' height='10px'></td></tr>"
                    body += "<tr valign=""top"">"
                    body += "<td colspan=""2""><strong>"
                    body += Adressen.GruppenBezeichnung(fallBereichID, oitem.AdressGruppe)
                    body += "</strong>:</td>"
                    body += "</tr>"
                End If
                body += "<tr valign=""top"">"
                body += "<td colspan=""2"">&#8226; " & oitem.NameAndAdresse
                ' For group S, the EWK number is shown when the address has a SubjektID.
                If oitem.AdressGruppe = "S" And oitem.SubjektID.Length <> 0 Then
                    body += " (EWK Nr.: " & oitem.SubjektID & ")"
                End If
                body += "</td>"
                body += "</tr>"
                savAdrGroup = oitem.AdressGruppe
            Next
        End If

        body += "</table>"

        Return body
    End Function

#End Region


    ''' <summary>
    ''' Reads register groups from MyInternCode under the group name REGGRP_ followed by the BEREICH
    ''' code; for VM that is REGGRP_VM. Results are ordered by ID.
    ''' </summary>
    Public Shared Function RegistergruppenToList(ByVal bereichID As String, connectString As String) As List(Of KeyValuePair(Of String, String))
        Dim strSQL As String
        strSQL = "Select ID, BEZ From MyInternCode"
        strSQL += " Where GRUPPE='REGGRP_" & bereichID & "'"
        strSQL += " Order By ID"

        Dim result As New List(Of KeyValuePair(Of String, String))
        ' The first entry is always an empty key with "...", so the list is never empty, even
        ' without database rows.
        result.Add(New KeyValuePair(Of String, String)("", "..."))

        ' When GetDataTable returns Nothing, only the placeholder entry is returned.
        Dim ds As DataTable = Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
        If ds IsNot Nothing Then
            For Each dr As DataRow In ds.Rows
                result.Add(New KeyValuePair(Of String, String)(Check.IsVar(dr.Item("ID")), Check.IsVar(dr.Item("BEZ"))))
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same query and placeholder as RegistergruppenToList, returned as myItems in an ArrayList.
    ''' </summary>
    Public Shared Function GetRegistergruppen(ByVal bereichID As String, connectString As String) As ArrayList
        Dim strSQL As String
        strSQL = "Select ID, BEZ From MyInternCode"
        strSQL += " Where GRUPPE='REGGRP_" & bereichID & "'"
        strSQL += " Order By ID"

        Dim al As New ArrayList
        al.Add(New myItems("", "...", ""))
        Dim ds As DataTable = Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
        If ds IsNot Nothing Then
            For Each dr As DataRow In ds.Rows
                al.Add(New myItems(Check.IsVar(dr.Item("ID")), Check.IsVar(dr.Item("BEZ")), ""))
            Next
        End If
        Return al
    End Function


#Region "Adressen"

    ''' <summary>
    ''' Appends rows to dtMain, which must already have ID and BEZ columns, and returns that same
    ''' table. When the query yields nothing, dtMain comes back unchanged.
    ''' </summary>
    Public Shared Function GetAdressen(ByVal fallID As String, ByVal fallZNR As String, ByVal fallBereich As String, ByVal dtMain As DataTable, ByVal connectString As String) As DataTable
        Dim strSQL As String
        strSQL = "Select Adresse.ID, Adresse.TODESDATUM, Adresse.BEZ1, Adresse.BEZ2, Adresse.STRASSE, Adresse.ORT"
        strSQL += " From PendenzAdr, Adresse"
        strSQL += " Where (PendenzAdr.ID = Adresse.ID)"
        strSQL += " And PendenzAdr.FALLID='" & fallID & "'"
        strSQL += " And PendenzAdr.ZNR='" & fallZNR & "'"
        strSQL += " And PendenzAdr.BEREICH='" & fallBereich & "'"

        Dim dt As DataTable = gecko.lib.Data.Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                Dim todesdatum As String = Check.IsVar(dr.Item("TODESDATUM"))
                'nur lebende Personen
                If todesdatum.Length = 0 Then
                    ' Only addresses with an empty TODESDATUM reach this point; each becomes one
                    ' new row of dtMain.
                    Dim drRow As DataRow = dtMain.NewRow
                    drRow.Item("ID") = dr.Item("ID")
                    ' BEZ joins BEZ1, STRASSE and ORT with ", ". An empty part still keeps its
                    ' separators, so a missing street gives two commas in a row.
                    drRow.Item("BEZ") = Check.IsVar(dr.Item("BEZ1")) & ", " & Check.IsVar(dr.Item("STRASSE")) & ", " & Check.IsVar(dr.Item("ORT"))
                    dtMain.Rows.Add(drRow)
                End If

            Next
        End If
        Return dtMain
    End Function

    ''' <returns>ID</returns>
    Public Shared Function AdressIdMainPartei(ByVal fallID As String, ByVal fallZNR As String, ByVal fallBereich As String, ByVal connectString As String) As String
        ' Returns the address ID of group S for the case.
        Dim result As String = AdressId(fallID, fallZNR, fallBereich, "S", connectString)
        Return result
    End Function

    ''' <returns>ID</returns>
    Public Shared Function AdressIdGegenpartei(ByVal fallID As String, ByVal fallZNR As String, ByVal fallBereich As String, ByVal connectString As String) As String
        ' Returns the address ID of group G for the case.
        Dim result As String = AdressId(fallID, fallZNR, fallBereich, "G", connectString)
        Return result
    End Function

    ''' <returns>ID</returns>
    Public Shared Function AdressIdMain(ByVal pAdressGruppe As String, ByVal fallID As String, ByVal fallZNR As String, ByVal fallBereich As String, ByVal connectString As String) As String
        ' Returns the address ID of any group the caller names.
        Dim result As String = AdressId(fallID, fallZNR, fallBereich, pAdressGruppe, connectString)
        Return result
    End Function

    ''' <returns>ID</returns>
    Private Shared Function AdressId(ByVal fallID As String, ByVal fallZNR As String, ByVal fallBereich As String, ByVal adressGruppe As String, ByVal connectString As String) As String
        ' Shared query behind the three public wrappers. ZNR is compared as passed, without
        ' padding.
        Dim strSQL As String
        strSQL = "Select ID From PendenzAdr"
        strSQL += " Where FALLID='" & fallID & "'"
        strSQL += " And ZNR='" & fallZNR & "'"
        strSQL += " And BEREICH='" & fallBereich & "'"
        strSQL += " And TYP='" & adressGruppe & "'"
        'DEFADR='J' zuerst
        strSQL += " Order By DEFADR Desc"

        ' Only the first row is taken, so with several addresses in a group the DEFADR order
        ' decides which ID is returned. No row gives an empty string.
        Dim ds As ArrayList = gecko.lib.Data.Db.LoadDataArray(strSQL, connectString)
        If ds IsNot Nothing Then
            If ds.Count Then
                Dim adresseID As String = Check.IsVar(ds(0))
                Return adresseID
            End If
        End If
        Return ""
    End Function

#End Region

    Public Shared Function IsReferenzTermin(ByVal folgeNr As String, itemHeader As HeaderItem) As String
        ' Pads folgeNr to two digits, so "3" becomes "03", to match the header's FOLGE values.
        Dim folgeNrX As String = folgeNr.PadLeft(2, Convert.ToChar("0"))
        Dim errMsg As String = ""

        ' A match with any of the four header steps returns the message, and no match returns an
        ' empty string. Callers test the length to decide whether the step may be edited here.
        If folgeNrX = itemHeader.FOLGE1 Or
           folgeNrX = itemHeader.FOLGE2 Or
           folgeNrX = itemHeader.FOLGE3 Or
           folgeNrX = itemHeader.FOLGE4 Then
            errMsg = "Wähle das Register 'Stammblatt', um diesen Schritt zu bearbeiten"
        End If

        Return errMsg
    End Function


#Region "Referenz Leistungserbringer"

    ''' <returns>idMain, ZNRMain</returns>
    Public Shared Function FindExistingFall(ByVal pBereichID As String, ByVal pAdressID As String, ByVal pAufnahmedatum As String, ByVal connectString As String) As String()
        ' Looks up PendenzAdr rows of group S for the address and BEREICH whose LC is not J.
        ' Exactly one match returns its FALLID and ZNR.
        Dim result() As String = {"", ""}
        Dim strSQL As String = "SELECT FALLID, ZNR"
        strSQL += " FROM PendenzAdr"
        strSQL += " WHERE BEREICH='" & pBereichID & "'"
        strSQL += " And ID='" & pAdressID & "'"
        strSQL += " And TYP='S'"
        strSQL += " And LC<>'J'"

        Dim dt As DataTable = Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
        If dt IsNot Nothing Then
            ' A single row is taken directly. Zero rows, or several rows with an empty
            ' pAufnahmedatum, leave both elements empty.
            If dt.Rows.Count = 1 Then
                Dim dr As DataRow = dt.Rows(0)
                result(0) = Check.IsVar(dr.Item("FALLID"))
                result(1) = Check.IsVar(dr.Item("ZNR"))

            ElseIf dt.Rows.Count > 1 And pAufnahmedatum.Length <> 0 Then
                'mehrere Fälle: den Fall mit dem gleichen Aufnahmedatum suchen
                strSQL = "SELECT PendenzAdr.FALLID, PendenzAdr.ZNR"
                ' Several rows are narrowed by joining Pendenz and requiring DATUM1 to equal
                ' pAufnahmedatum as text. Only a single remaining match is returned; two or more
                ' still give empty elements.
                strSQL += " FROM PendenzAdr,Pendenz"
                strSQL += " WHERE (PendenzAdr.BEREICH=Pendenz.BEREICH) And (PendenzAdr.FALLID=Pendenz.ID) And (PendenzAdr.ZNR=Pendenz.ZNR)"
                strSQL += " And PendenzAdr.BEREICH='" & pBereichID & "'"
                strSQL += " And PendenzAdr.ID='" & pAdressID & "'"
                strSQL += " And PendenzAdr.TYP='S'"
                strSQL += " And PendenzAdr.LC<>'J'"
                strSQL += " And Pendenz.DATUM1='" & pAufnahmedatum & "'"

                dt = Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
                If dt IsNot Nothing Then
                    If dt.Rows.Count = 1 Then
                        Dim dr As DataRow = dt.Rows(0)
                        result(0) = Check.IsVar(dr.Item("FALLID"))
                        result(1) = Check.IsVar(dr.Item("ZNR"))
                    End If
                End If
            End If
        End If

        Return result
    End Function

#End Region


    ''' <summary>
    ''' One Pendenz row in memory. Items.Read fills it through CollectData, callers change its
    ''' properties, and Save writes it back, inserting or updating by BEREICH, ID and ZNR.
    ''' </summary>
    Public Class Item

        Private _id As String = String.Empty
        Private _znr As String = String.Empty
        Private _bereich As String = String.Empty
        Private _gruppe As String = String.Empty
        Private _status As String = String.Empty
        Private _bez As String = String.Empty
        Private _gemeinde As String = String.Empty
        Private _registraturNrDMS As String = String.Empty
        Private _registraturNrHRM As String = String.Empty
        Private _aktenführer As String = String.Empty
        Private _rechnungsNr As String = String.Empty
        Private _fristBis As String = String.Empty
        Private _datum1 As String = String.Empty
        Private _datum2 As String = String.Empty
        Private _datum3 As String = String.Empty
        Private _datum4 As String = String.Empty
        Private _zeit1 As String = String.Empty
        Private _kontoNr As String = String.Empty
        Private _kostenträger As String = String.Empty
        Private _prozessID As String = String.Empty
        Private _parzelleID As String = ""

        Private _referenzID As String = String.Empty
        Private _referenzBEREICH As String = String.Empty

        Private _option1 As Boolean = False
        Private _option2 As Boolean = False
        Private _option3 As Boolean = False
        Private _option4 As Boolean = False

        Private _info1 As String = String.Empty
        Private _info2 As String = String.Empty
        Private _info3 As String = String.Empty
        Private _info4 As String = String.Empty
        Private _info5 As String = String.Empty
        ''' <summary>
        ''' INFO6 to INFO8 are held as Double and written with two decimals; all other INFO columns
        ''' are text.
        ''' </summary>
        Private _info6 As Double = 0
        Private _info7 As Double = 0
        Private _info8 As Double = 0
        Private _info9 As String = String.Empty
        Private _info10 As String = String.Empty

        Private _info11 As String = ""
        Private _info12 As String = ""
        Private _info13 As String = ""
        Private _info14 As String = ""

        'readonly
        Private _mutiertAm As String
        ''' <summary>
        ''' These two fields are not initialized, so they stay Nothing for an Item made with New().
        ''' Only CollectData fills them.
        ''' </summary>
        Private _mutiertDurch As String


        Public Property ID() As String
            Get
                Return _id
            End Get
            Set(ByVal value As String)
                _id = value
            End Set
        End Property
        Public Property ZNR() As String
            Get
                Return _znr
            End Get
            Set(ByVal value As String)
                _znr = value
            End Set
        End Property
        Public Property Bereich() As String
            Get
                Return _bereich
            End Get
            Set(ByVal value As String)
                _bereich = value
            End Set
        End Property
        Public Property Gruppe() As String
            Get
                Return _gruppe
            End Get
            Set(ByVal value As String)
                _gruppe = value
            End Set
        End Property
        Public Property Status() As String
            Get
                Return _status
            End Get
            Set(ByVal value As String)
                _status = value
            End Set
        End Property
        Public Property Bezeichnung() As String
            Get
                Return _bez
            End Get
            Set(ByVal value As String)
                _bez = value
            End Set
        End Property
        Public Property ParzelleID() As String
            Get
                Return _parzelleID
            End Get
            Set(ByVal value As String)
                _parzelleID = value
            End Set
        End Property
        Public Property Gemeinde() As String
            Get
                Return _gemeinde
            End Get
            Set(ByVal value As String)
                _gemeinde = value
            End Set
        End Property
        Public Property Aktenführer() As String
            Get
                Return _aktenführer
            End Get
            Set(ByVal value As String)
                _aktenführer = value
            End Set
        End Property
        Public Property RegistraturNrDMS() As String
            Get
                Return _registraturNrDMS
            End Get
            Set(ByVal value As String)
                _registraturNrDMS = value
            End Set
        End Property
        Public Property RegistraturNrHRM() As String
            Get
                Return _registraturNrHRM
            End Get
            Set(ByVal value As String)
                _registraturNrHRM = value
            End Set
        End Property
        Public Property KontoNr() As String
            Get
                Return _kontoNr
            End Get
            Set(ByVal value As String)
                _kontoNr = value
            End Set
        End Property
        Public Property ProzessID() As String
            Get
                Return _prozessID
            End Get
            Set(ByVal value As String)
                _prozessID = value
            End Set
        End Property
        Public Property Kostenträger() As String
            Get
                Return _kostenträger
            End Get
            Set(ByVal value As String)
                _kostenträger = value
            End Set
        End Property
        Public Property RechnungsNr() As String
            Get
                Return _rechnungsNr
            End Get
            Set(ByVal value As String)
                _rechnungsNr = value
            End Set
        End Property
        ''' <summary>
        ''' The setter stores a valid date as dd.MM.yyyy and anything else as an empty string.
        ''' CollectData writes the field directly and keeps the database text as it is.
        ''' </summary>
        Public Property FristBis() As String
            Get
                Return _fristBis
            End Get
            Set(ByVal value As String)
                If Check.IsDate(value) Then
                    _fristBis = Convert.ToDateTime(value).ToString("dd.MM.yyyy")
                Else
                    _fristBis = ""
                End If
            End Set
        End Property
        ''' <summary>
        ''' Same normalization as FristBis; Datum2 to Datum4 follow the same rule.
        ''' </summary>
        Public Property Datum1() As String
            Get
                Return _datum1
            End Get
            Set(ByVal value As String)
                If Check.IsDate(value) Then
                    _datum1 = Convert.ToDateTime(value).ToString("dd.MM.yyyy")
                Else
                    _datum1 = ""
                End If
            End Set
        End Property
        Public Property Datum2() As String
            Get
                Return _datum2
            End Get
            Set(ByVal value As String)
                If Check.IsDate(value) Then
                    _datum2 = Convert.ToDateTime(value).ToString("dd.MM.yyyy")
                Else
                    _datum2 = ""
                End If
            End Set
        End Property
        Public Property Datum3() As String
            Get
                Return _datum3
            End Get
            Set(ByVal value As String)
                If Check.IsDate(value) Then
                    _datum3 = Convert.ToDateTime(value).ToString("dd.MM.yyyy")
                Else
                    _datum3 = ""
                End If
            End Set
        End Property
        Public Property Datum4() As String
            Get
                Return _datum4
            End Get
            Set(ByVal value As String)
                If Check.IsDate(value) Then
                    _datum4 = Convert.ToDateTime(value).ToString("dd.MM.yyyy")
                Else
                    _datum4 = ""
                End If
            End Set
        End Property
        ''' <summary>
        ''' Stored as given. Save turns an empty value into "00:00" and passes any other value
        ''' through FormatZeit.
        ''' </summary>
        Public Property Zeit1() As String
            Get
                Return _zeit1
            End Get
            Set(ByVal value As String)
                _zeit1 = value
            End Set
        End Property
        ''' <summary>
        ''' Option1 to Option4 are persisted in DATUM5 to DATUM8 as "1" or "0".
        ''' </summary>
        Public Property Option1() As Boolean
            Get
                Return _option1
            End Get
            Set(ByVal value As Boolean)
                _option1 = value
            End Set
        End Property
        Public Property Option2() As Boolean
            Get
                Return _option2
            End Get
            Set(ByVal value As Boolean)
                _option2 = value
            End Set
        End Property
        Public Property Option3() As Boolean
            Get
                Return _option3
            End Get
            Set(ByVal value As Boolean)
                _option3 = value
            End Set
        End Property
        Public Property Option4() As Boolean
            Get
                Return _option4
            End Get
            Set(ByVal value As Boolean)
                _option4 = value
            End Set
        End Property
        Public Property Info01() As String
            Get
                Return _info1
            End Get
            Set(ByVal value As String)
                _info1 = value
            End Set
        End Property
        Public Property Info02() As String
            Get
                Return _info2
            End Get
            Set(ByVal value As String)
                _info2 = value
            End Set
        End Property
        Public Property Info03() As String
            Get
                Return _info3
            End Get
            Set(ByVal value As String)
                _info3 = value
            End Set
        End Property
        Public Property Info04() As String
            Get
                Return _info4
            End Get
            Set(ByVal value As String)
                _info4 = value
            End Set
        End Property
        Public Property Info05() As String
            Get
                Return _info5
            End Get
            Set(ByVal value As String)
                _info5 = value
            End Set
        End Property
        ''' <summary>
        ''' Info06 to Info08 are numeric; Save writes them with two decimals.
        ''' </summary>
        Public Property Info06() As Double
            Get
                Return _info6
            End Get
            Set(ByVal value As Double)
                _info6 = value
            End Set
        End Property
        Public Property Info07() As Double
            Get
                Return _info7
            End Get
            Set(ByVal value As Double)
                _info7 = value
            End Set
        End Property
        Public Property Info08() As Double
            Get
                Return _info8
            End Get
            Set(ByVal value As Double)
                _info8 = value
            End Set
        End Property
        Public Property Info09() As String
            Get
                Return _info9
            End Get
            Set(ByVal value As String)
                _info9 = value
            End Set
        End Property
        Public Property Info10() As String
            Get
                Return _info10
            End Get
            Set(ByVal value As String)
                _info10 = value
            End Set
        End Property
        Public Property Info11() As String
            Get
                Return _info11
            End Get
            Set(ByVal value As String)
                _info11 = value
            End Set
        End Property
        Public Property Info12() As String
            Get
                Return _info12
            End Get
            Set(ByVal value As String)
                _info12 = value
            End Set
        End Property
        Public Property Info13() As String
            Get
                Return _info13
            End Get
            Set(ByVal value As String)
                _info13 = value
            End Set
        End Property
        Public Property Info14() As String
            Get
                Return _info14
            End Get
            Set(ByVal value As String)
                _info14 = value
            End Set
        End Property
        ''' <summary>
        ''' ReferenzID together with ReferenzBEREICH identify another case. Delete of that case
        ''' replaces both with "-".
        ''' </summary>
        Public Property ReferenzID() As String
            Get
                Return _referenzID
            End Get
            Set(ByVal value As String)
                _referenzID = value
            End Set
        End Property
        Public Property ReferenzBEREICH() As String
            Get
                Return _referenzBEREICH
            End Get
            Set(ByVal value As String)
                _referenzBEREICH = value
            End Set
        End Property
        ''' <summary>
        ''' Filled from MDATUM and BENUTZER when loaded. Save does not send them itself but passes
        ''' benutzerID to RecAdd or RecEdit.
        ''' </summary>
        Public ReadOnly Property MutiertAm() As String
            Get
                Return _mutiertAm
            End Get
        End Property
        Public ReadOnly Property MutiertDurch() As String
            Get
                Return _mutiertDurch
            End Get
        End Property


        ''' <summary>
        ''' Parameterless constructor for a new case; all fields keep their declared defaults.
        ''' </summary>
        Sub New()
        End Sub

        ''' <summary>
        ''' Friend, so only code of this assembly, such as Items.Read, builds an Item from a row.
        ''' </summary>
        Friend Sub New(ByVal dr As System.Data.DataRow)
            CollectData(dr)
        End Sub


        ''' <summary>
        ''' The row must contain every column read here, as SELECT * FROM Pendenz provides;
        ''' DataRow.Item raises an exception for a missing column name. Values pass through
        ''' Check.IsVar into the fields, bypassing the setters' date normalization.
        ''' </summary>
        Private Sub CollectData(ByVal dr As System.Data.DataRow)
            _bereich = Check.IsVar(dr.Item("BEREICH"))
            _id = Check.IsVar(dr.Item("ID"))
            _znr = Check.IsVar(dr.Item("ZNR"))
            _bez = Check.IsVar(dr.Item("BEZ"))
            _status = Check.IsVar(dr.Item("STATUS"))
            _gruppe = Check.IsVar(dr.Item("GRUPPE"))
            _parzelleID = Check.IsVar(dr.Item("PARZSTR1"))

            _datum1 = Check.IsVar(dr.Item("DATUM1"))
            _datum2 = Check.IsVar(dr.Item("DATUM2"))
            _datum3 = Check.IsVar(dr.Item("DATUM3"))
            _datum4 = Check.IsVar(dr.Item("DATUM4"))
            _zeit1 = Check.IsVar(dr.Item("ZEIT1"))

            _info1 = Check.IsVar(dr.Item("INFO1"))
            _info2 = Check.IsVar(dr.Item("INFO2"))
            _info3 = Check.IsVar(dr.Item("INFO3"))
            _info4 = Check.IsVar(dr.Item("INFO4"))
            _info5 = Check.IsVar(dr.Item("INFO5"))
            _info9 = Check.IsVar(dr.Item("INFO9"))
            _info10 = Check.IsVar(dr.Item("INFO10"))
            _info11 = Check.IsVar(dr.Item("INFO11"))
            _info12 = Check.IsVar(dr.Item("INFO12"))
            _info13 = Check.IsVar(dr.Item("INFO13"))
            _info14 = Check.IsVar(dr.Item("INFO14"))

            ' The numeric fields start at 0 and take a value only when Check.IsNumeric accepts the
            ' text, so a blank INFO6 reads as 0.
            _info6 = 0
            _info7 = 0
            _info8 = 0
            Dim s As String = Check.IsVar(dr.Item("INFO6"))
            If Check.IsNumeric(s) Then _info6 = CDbl(s)
            s = Check.IsVar(dr.Item("INFO7"))
            If Check.IsNumeric(s) Then _info7 = CDbl(s)
            s = Check.IsVar(dr.Item("INFO8"))
            If Check.IsNumeric(s) Then _info8 = CDbl(s)

            '---------------------------------------------

            _option1 = False
            ' Only the exact text "1" sets an option. Anything else, including "-" or "0", leaves
            ' it False.
            If Check.IsVar(dr.Item("DATUM5")) = "1" Then _option1 = True

            _option2 = False
            If Check.IsVar(dr.Item("DATUM6")) = "1" Then _option2 = True

            _option3 = False
            If Check.IsVar(dr.Item("DATUM7")) = "1" Then _option3 = True

            _option4 = False
            If Check.IsVar(dr.Item("DATUM8")) = "1" Then _option4 = True

            '---------------------------------------------

            _gemeinde = Check.IsVar(dr.Item("GEMEINDE"))
            _registraturNrDMS = Check.IsVar(dr.Item("REGNR"))
            _registraturNrHRM = Check.IsVar(dr.Item("REGNRHRM"))
            ' REGORT feeds the Aktenführer property, and Save writes it back to the same column.
            _aktenführer = Check.IsVar(dr.Item("REGORT"))
            _kontoNr = Check.IsVar(dr.Item("KONTO"))
            _prozessID = Check.IsVar(dr.Item("PROZESS"))
            _kostenträger = Check.IsVar(dr.Item("KTR"))
            _rechnungsNr = Check.IsVar(dr.Item("RECHNR"))
            _fristBis = Check.IsVar(dr.Item("FRIST"))
            _referenzID = Check.IsVar(dr.Item("REFID"))
            _referenzBEREICH = Check.IsVar(dr.Item("REFBEREICH"))
            '---------------------------------------------

            _mutiertAm = Check.IsVar(dr.Item("MDATUM"))
            _mutiertDurch = Check.IsVar(dr.Item("BENUTZER"))
        End Sub


        ''' <summary>
        ''' Checks the three key fields in order and returns the first failure as a message.
        ''' Otherwise it returns the message from RecEdit or RecAdd, which is empty on success. Save
        ''' also changes the object itself: ZNR becomes two digits, an empty status becomes N,
        ''' over-long texts are cut, and Zeit1 is normalized.
        ''' </summary>
        Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
            If _id.Length = 0 Then
                Return "ID nicht definiert"
            ElseIf _znr.Length = 0 Then
                Return "ZNR nicht definiert"
            ElseIf _bereich.Length = 0 Then
                Return "BEREICH nicht definiert"
            End If
            _znr = _znr.PadLeft(2, CChar("0"))

            ' An Item saved without a status is stored as N, the code StatusName shows as Pendent.
            If _status.Length = 0 Then _status = "N"

            ' A RECHNR longer than 30 characters keeps only its first 30.
            If _rechnungsNr.Length > 30 Then
                _rechnungsNr = _rechnungsNr.Substring(0, 30)
            End If

            'Command exceeds tbl size
            If _info1.Length > 255 Then _info1 = _info1.Substring(0, 255)
            ' Each of these text fields is capped at 255 characters, so a 300-character INFO3
            ' loses its last 45.
            If _info3.Length > 255 Then _info3 = _info3.Substring(0, 255)
            If _info4.Length > 255 Then _info4 = _info4.Substring(0, 255)
            If _info5.Length > 255 Then _info5 = _info5.Substring(0, 255)
            If _info9.Length > 255 Then _info9 = _info9.Substring(0, 255)
            If _info10.Length > 255 Then _info10 = _info10.Substring(0, 255)

            If _info11.Length > 255 Then _info11 = _info11.Substring(0, 255)
            If _info12.Length > 255 Then _info12 = _info12.Substring(0, 255)
            If _info13.Length > 255 Then _info13 = _info13.Substring(0, 255)
            If _info14.Length > 255 Then _info14 = _info14.Substring(0, 255)


            ' An empty time is stored as "00:00", the value CreateMail treats as no time.
            If _zeit1.Length = 0 Then
                _zeit1 = "00:00"
            Else
                _zeit1 = gFormat.FormatZeit(_zeit1)
            End If

            ' This key decides between editing and adding, and is passed to RecEdit as the WHERE
            ' part.
            Dim strIDColumn() As String = {DefTbl.BEREICH, DefTbl.ID, DefTbl.ZNR}
            Dim strIDValue() As String = {_bereich, _id, _znr}

            ' Parallel arrays with upper bound 43, so 44 entries each. A column name and its value
            ' must share an index, so adding a column means raising both bounds and filling both
            ' arrays.
            Dim strColumn(43) As String
            Dim strValue(43) As String

            strColumn(0) = DefTbl.ID
            strColumn(1) = DefTbl.ZNR
            strColumn(2) = "GRUPPE"
            strColumn(3) = DefTbl.BEZ

            strColumn(4) = "DATUM1"
            strColumn(5) = "DATUM2"
            strColumn(6) = "DATUM3"
            strColumn(7) = "DATUM4"

            strColumn(8) = "INFO1"
            strColumn(9) = "INFO2"
            strColumn(10) = "INFO3"
            strColumn(11) = "INFO4"
            strColumn(12) = "INFO5"
            strColumn(13) = "INFO6"
            strColumn(14) = "INFO7"
            strColumn(15) = "INFO8"
            strColumn(16) = "INFO9"
            strColumn(17) = "INFO10"

            'Option 1 bis 4
            strColumn(18) = "DATUM5"
            strColumn(19) = "DATUM6"
            strColumn(20) = "DATUM7"
            strColumn(21) = "DATUM8"

            strColumn(22) = DefTbl.BEREICH
            strColumn(23) = "GEMEINDE"
            strColumn(24) = "REGNR"
            strColumn(25) = "REGNRHRM"
            strColumn(26) = "REGORT"
            strColumn(27) = "PROZESS"
            strColumn(28) = "KTR"
            strColumn(29) = "RECHNR"
            strColumn(30) = DefTbl.FRIST
            strColumn(31) = DefTbl.STATUS

            strColumn(32) = "DATSORT"
            strColumn(33) = "JAHR"
            strColumn(34) = DefTbl.FRISTSORT

            strColumn(35) = "REFID"
            strColumn(36) = "REFBEREICH"

            strColumn(37) = "PARZSTR1"

            strColumn(38) = "KONTO"
            strColumn(39) = "ZEIT1"
            strColumn(40) = "INFO11"
            strColumn(41) = "INFO12"
            strColumn(42) = "INFO13"
            strColumn(43) = "INFO14"

            strValue(0) = _id
            strValue(1) = _znr
            strValue(2) = _gruppe
            strValue(3) = _bez

            strValue(4) = _datum1
            strValue(5) = _datum2
            strValue(6) = _datum3
            strValue(7) = _datum4

            strValue(8) = _info1
            strValue(9) = _info2
            strValue(10) = _info3
            strValue(11) = _info4
            strValue(12) = _info5
            ' Fixed two decimals, so 1234.5 becomes "1234.50", using the current culture's decimal
            ' separator.
            strValue(13) = _info6.ToString("0.00")
            strValue(14) = _info7.ToString("0.00")
            strValue(15) = _info8.ToString("0.00")
            strValue(16) = _info9
            strValue(17) = _info10

            ' Options are written as "1" or "0", the form CollectData reads back.
            strValue(18) = "0"
            If _option1 Then strValue(18) = "1"
            strValue(19) = "0"
            If _option2 Then strValue(19) = "1"
            strValue(20) = "0"
            If _option3 Then strValue(20) = "1"
            strValue(21) = "0"
            If _option4 Then strValue(21) = "1"

            strValue(22) = _bereich
            strValue(23) = _gemeinde
            strValue(24) = _registraturNrDMS
            strValue(25) = _registraturNrHRM
            strValue(26) = _aktenführer
            strValue(27) = _prozessID
            strValue(28) = _kostenträger
            strValue(29) = _rechnungsNr
            strValue(30) = _fristBis
            strValue(31) = _status

            ' DATSORT and JAHR are recomputed from Datum1 on every save, so they follow any change
            ' of Datum1.
            strValue(32) = gFormat.ConvDatum(_datum1, True)
            strValue(33) = Extrakt.Datum(_datum1, "y")
            ' FRISTSORT gets "-" when FristBis holds no valid date, including the empty string the
            ' setter stores for invalid input.
            If Check.IsDate(_fristBis) Then
                strValue(34) = gFormat.ConvDatum(_fristBis, True)
            Else
                strValue(34) = "-"
            End If

            strValue(35) = _referenzID
            strValue(36) = _referenzBEREICH

            strValue(37) = _parzelleID

            strValue(38) = _kontoNr

            strValue(39) = _zeit1
            strValue(40) = _info11
            strValue(41) = _info12
            strValue(42) = _info13
            strValue(43) = _info14


            Dim errmsg As String

            ' RecIsAdded on BEREICH, ID and ZNR decides between RecEdit and RecAdd; benutzerID
            ' goes to both.
            If Db.RecIsAdded("Pendenz", strIDColumn, strIDValue, connectString) Then
                errmsg = Db.RecEdit("Pendenz", strColumn, strValue, strIDColumn, strIDValue, benutzerID, connectString, False)
            Else
                errmsg = Db.RecAdd("Pendenz", strColumn, strValue, benutzerID, connectString, False)
            End If

            Return errmsg

        End Function

    End Class


    Public Class Items
        ''' <summary>
        ''' Starts as an empty collection, which Read appends to.
        ''' </summary>
        Private _items As New ItemsCollection

        Public Property List() As ItemsCollection
            Get
                Return _items
            End Get
            Set(ByVal value As ItemsCollection)
                _items = value
            End Set
        End Property

        ''' <summary>
        ''' filterExpression is inserted after WHERE as raw SQL, so it must already be a complete
        ''' condition; an empty one loads every Pendenz row. Rows are appended, so calling Read
        ''' twice on one instance doubles the list.
        ''' </summary>
        Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
            Dim strSort As String = sortExpression
            ' The default order is BEREICH, then ID and ZNR ascending; a given sortExpression
            ' replaces it entirely.
            If strSort.Length = 0 Then
                strSort = "BEREICH"
                strSort += ", ID ASC"
                strSort += ", ZNR ASC"
            End If

            Dim strSQL As String = "SELECT * FROM Pendenz"
            If filterExpression.Length Then
                strSQL += " WHERE " & filterExpression
            End If
            strSQL += " ORDER BY " & strSort

            Dim dt As DataTable
            dt = gecko.lib.Data.Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    Dim x As New Item(dr)
                    Me.List.Add(x)
                Next
            End If
        End Sub

    End Class


    ''' <summary>
    ''' Typed wrapper over CollectionBase. The indexer casts stored objects to Geschäft.Item, and
    ''' Add is Friend, so only this assembly fills the collection.
    ''' </summary>
    Public Class ItemsCollection
        Inherits System.Collections.CollectionBase


        Public Default Property Item(ByVal index As Integer) As Geschäft.Item
            Get
                Return CType(List.Item(index), Geschäft.Item)
            End Get
            Set(ByVal value As Geschäft.Item)
                List.Item(index) = value
            End Set
        End Property

        Friend Function Add(ByVal value As Geschäft.Item) As Integer
            Return (List.Add(value))
        End Function
    End Class


#Region "Steuerregister"


    ''' <summary>
    ''' Yearly tax data of a case in PendenzSteuer. Shared lookups return amounts per case or per
    ''' year, Data deletes rows and writes the open amount into Pendenz, and Item with Items edits
    ''' single rows.
    ''' </summary>
    Public Class Steuerregister


        ''' <summary>
        ''' Pairs the case keys with the amounts of one PendenzSteuer row; the year overload of
        ''' GetRegisterInfo returns an array of these.
        ''' </summary>
        Public Structure Infos
            Public FallID As String
            Public FallZNR As String
            Public Info As Geschäft.Steuerregister.Info
        End Structure

        ''' <summary>
        ''' Amounts read from PendenzSteuer. A column that isn't numeric leaves its amount at 0.
        ''' </summary>
        Public Structure Info
            Public OP As Double
            Public Verzugszins As Double
            Public Vergütungszins As Double
            Public Abschreibungen As Double
            Public Ordnungsbussen As Double
            Public Rückerstattung As Double
        End Structure

        ''' <summary>
        ''' Shared by all callers. Each call of the year overload that finds rows assigns a new
        ''' array to it and returns that array. An array returned earlier keeps its contents, and
        ''' calls that return Nothing leave the field as it was.
        ''' </summary>
        Public Shared Einträge(0) As Infos

        ''' <summary>
        ''' Returns the six amounts for one case and year. They all stay 0 when any key is empty or
        ''' no row matches. ZNR is padded first.
        ''' </summary>
        Public Shared Function GetRegisterInfo(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal jahr As String, ByVal connectString As String) As Info
            Dim result As New Info
            result.OP = 0
            result.Abschreibungen = 0
            result.Ordnungsbussen = 0
            result.Vergütungszins = 0
            result.Verzugszins = 0
            result.Rückerstattung = 0

            If fallID.Length = 0 Or
               fallZNR.Length = 0 Or
               bereichID.Length = 0 Or
               jahr.Length = 0 Then
                Return result
            End If
            fallZNR = fallZNR.PadLeft(2, "0"c)


            Dim strSQL As String
            strSQL = "Select BETRAGOP, VERZUGSZINS, VERGUETUNGSZINS,"
            strSQL += " BUSSEN, ABSCHREIBUNGEN, RUECKERSTATTUNG"
            strSQL += " From PendenzSteuer"
            strSQL += " Where BEREICH='" & bereichID & "'"
            strSQL += " And FALLID='" & fallID & "'"
            strSQL += " And ZNR='" & fallZNR & "'"
            strSQL += " And JAHR='" & jahr & "'"

            ' Only the row GetDataRow returns is used; Nothing keeps the zeros set above.
            Dim dr As System.Data.DataRow = gecko.lib.Data.Db.GetDataRow(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
            If dr IsNot Nothing Then
                Dim s As String = Check.IsVar(dr.Item("BETRAGOP"))
                If Check.IsNumeric(s) Then result.OP = CDbl(s)

                s = Check.IsVar(dr.Item("VERZUGSZINS"))
                If Check.IsNumeric(s) Then result.Verzugszins = CDbl(s)

                s = Check.IsVar(dr.Item("VERGUETUNGSZINS"))
                If Check.IsNumeric(s) Then result.Vergütungszins = CDbl(s)

                s = Check.IsVar(dr.Item("BUSSEN"))
                If Check.IsNumeric(s) Then result.Ordnungsbussen = CDbl(s)

                s = Check.IsVar(dr.Item("ABSCHREIBUNGEN"))
                If Check.IsNumeric(s) Then result.Abschreibungen = CDbl(s)

                s = Check.IsVar(dr.Item("RUECKERSTATTUNG"))
                If Check.IsNumeric(s) Then result.Rückerstattung = CDbl(s)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns all entries of one BEREICH and year. Nothing comes back for an empty argument or
        ''' no rows, so callers must test for Nothing rather than for an empty array.
        ''' </summary>
        Public Shared Function GetRegisterInfo(ByVal bereichID As String, ByVal jahr As String, ByVal connectString As String) As Infos()
            If bereichID.Length = 0 Or jahr.Length = 0 Then Return Nothing

            Dim strSQL As String
            strSQL = "Select FALLID, ZNR, BETRAGOP, VERZUGSZINS, VERGUETUNGSZINS,"
            strSQL += " BUSSEN, ABSCHREIBUNGEN, RUECKERSTATTUNG"
            strSQL += " From PendenzSteuer"
            strSQL += " Where BEREICH='" & bereichID & "'"
            strSQL += " And JAHR='" & jahr & "'"

            Dim ds As DataTable = gecko.lib.Data.Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
            If ds Is Nothing Then Return Nothing
            If ds.Rows.Count = 0 Then Return Nothing


            ' ReDim sizes the array to the row count, so three rows give indexes 0 to 2, and i
            ' walks it in row order.
            ReDim Einträge(ds.Rows.Count - 1)
            Dim i As Int32 = 0
            For Each dr As DataRow In ds.Rows
                Einträge(i).FallID = Check.IsVar(dr.Item("FALLID"))
                Einträge(i).FallZNR = Check.IsVar(dr.Item("ZNR"))

                ' Each entry is zeroed before parsing, so non-numeric columns end as 0 in the new
                ' array.
                Einträge(i).Info.OP = 0
                Einträge(i).Info.Abschreibungen = 0
                Einträge(i).Info.Ordnungsbussen = 0
                Einträge(i).Info.Vergütungszins = 0
                Einträge(i).Info.Verzugszins = 0
                Einträge(i).Info.Rückerstattung = 0

                Dim s As String = Check.IsVar(dr.Item("BETRAGOP"))
                If Check.IsNumeric(s) Then Einträge(i).Info.OP = CDbl(s)

                s = Check.IsVar(dr.Item("VERZUGSZINS"))
                If Check.IsNumeric(s) Then Einträge(i).Info.Verzugszins = CDbl(s)

                s = Check.IsVar(dr.Item("VERGUETUNGSZINS"))
                If Check.IsNumeric(s) Then Einträge(i).Info.Vergütungszins = CDbl(s)

                s = Check.IsVar(dr.Item("BUSSEN"))
                If Check.IsNumeric(s) Then Einträge(i).Info.Ordnungsbussen = CDbl(s)

                s = Check.IsVar(dr.Item("ABSCHREIBUNGEN"))
                If Check.IsNumeric(s) Then Einträge(i).Info.Abschreibungen = CDbl(s)

                s = Check.IsVar(dr.Item("RUECKERSTATTUNG"))
                If Check.IsNumeric(s) Then Einträge(i).Info.Rückerstattung = CDbl(s)

                i += 1
            Next

            Return Einträge
        End Function

        ''' <summary>
        ''' Write operations on PendenzSteuer and Pendenz that work without loading an Item.
        ''' </summary>
        Public Class Data
            ''' <summary>
            ''' Checks the four keys in order, pads ZNR, and deletes the PendenzSteuer rows of that
            ''' year through RecDel.
            ''' </summary>
            Public Shared Function Delete(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal jahr As String, ByVal connectString As String) As String
                If fallID.Length = 0 Then
                    Return "ID nicht definiert"
                ElseIf fallZNR.Length = 0 Then
                    Return "ZNR nicht definiert"
                ElseIf bereichID.Length = 0 Then
                    Return "BEREICH nicht definiert"
                ElseIf jahr.Length = 0 Then
                    Return "JAHR nicht definiert"
                End If
                fallZNR = fallZNR.PadLeft(2, "0"c)

                Dim strColumn(3) As String
                Dim strValue(3) As String

                strColumn(0) = "FALLID"
                strColumn(1) = "ZNR"
                strColumn(2) = "BEREICH"
                strColumn(3) = "JAHR"

                strValue(0) = fallID
                strValue(1) = fallZNR
                strValue(2) = bereichID
                strValue(3) = jahr

                Dim errmsg As String = Db.RecDel("PendenzSteuer", strColumn, strValue, connectString)
                Return errmsg
            End Function

            ''' <summary>
            ''' Writes the amount into INFO8 of the Pendenz row, the column Item exposes as Info08.
            ''' The value goes into the statement unquoted through CStr.
            ''' </summary>
            Public Shared Function UpdateOP(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal betragOP As Double, ByVal connectString As String) As String
                If fallID.Length = 0 Then
                    Return "ID nicht definiert"
                ElseIf fallZNR.Length = 0 Then
                    Return "ZNR nicht definiert"
                ElseIf bereichID.Length = 0 Then
                    Return "BEREICH nicht definiert"
                End If
                fallZNR = fallZNR.PadLeft(2, "0"c)

                Dim strSQL As String = "Update Pendenz"
                strSQL += " Set INFO8 = " & CStr(betragOP)
                strSQL += " Where BEREICH='" & bereichID & "'"
                strSQL += " And ID='" & fallID & "'"
                strSQL += " And ZNR='" & fallZNR & "'"

                Dim msg As String = gecko.lib.Data.Db.DbsExecuteX(strSQL, connectString)
                Return msg
            End Function
        End Class

        ''' <summary>
        ''' One PendenzSteuer row, keyed by BEREICH, FALLID, ZNR and JAHR.
        ''' </summary>
        Public Class Item

            Private _bereich As String = String.Empty
            Private _id As String = String.Empty
            Private _znr As String = String.Empty
            Private _jahr As String = String.Empty
            Private _betrag As Double = 0
            Private _betragOP As Double = 0
            Private _betragVerzugszinsen As Double = 0
            Private _betragVergütungszinsen As Double = 0
            Private _betragAbschreibungen As Double = 0
            Private _betragOrdnungsbussen As Double = 0
            Private _betragRückerstattung As Double = 0
            Private _konto As String = String.Empty
            Private _rechnungsNr As String = String.Empty
            Private _notiz As String = String.Empty

            'readonly
            Private _mutiertAm As String
            Private _mutiertDurch As String

            Public Property FallBereich() As String
                Get
                    Return Me._bereich
                End Get
                Set(ByVal value As String)
                    Me._bereich = value
                End Set
            End Property
            Public Property FallID() As String
                Get
                    Return Me._id
                End Get
                Set(ByVal value As String)
                    Me._id = value
                End Set
            End Property
            Public Property FallZNR() As String
                Get
                    Return Me._znr
                End Get
                Set(ByVal value As String)
                    Me._znr = value
                End Set
            End Property
            Public Property Jahr() As String
                Get
                    Return Me._jahr
                End Get
                Set(ByVal value As String)
                    Me._jahr = value
                End Set
            End Property
            Public Property DebitorenKonto() As String
                Get
                    Return Me._konto
                End Get
                Set(ByVal value As String)
                    Me._konto = value
                End Set
            End Property
            Public Property RechnungsNr() As String
                Get
                    Return Me._rechnungsNr
                End Get
                Set(ByVal value As String)
                    Me._rechnungsNr = value
                End Set
            End Property
            Public Property Notizen() As String
                Get
                    Return Me._notiz
                End Get
                Set(ByVal value As String)
                    Me._notiz = value
                End Set
            End Property

            Public Property SteuerTotal() As Double
                Get
                    Return Me._betrag
                End Get
                Set(ByVal value As Double)
                    Me._betrag = value
                End Set
            End Property
            Public Property SteuerOP() As Double
                Get
                    Return Me._betragOP
                End Get
                Set(ByVal value As Double)
                    Me._betragOP = value
                End Set
            End Property
            Public Property Verzugszinsen() As Double
                Get
                    Return Me._betragVerzugszinsen
                End Get
                Set(ByVal value As Double)
                    Me._betragVerzugszinsen = value
                End Set
            End Property
            Public Property Vergütungszinsen() As Double
                Get
                    Return Me._betragVergütungszinsen
                End Get
                Set(ByVal value As Double)
                    Me._betragVergütungszinsen = value
                End Set
            End Property
            Public Property Abschreibungen() As Double
                Get
                    Return Me._betragAbschreibungen
                End Get
                Set(ByVal value As Double)
                    Me._betragAbschreibungen = value
                End Set
            End Property
            Public Property Ordnungsbussen() As Double
                Get
                    Return Me._betragOrdnungsbussen
                End Get
                Set(ByVal value As Double)
                    Me._betragOrdnungsbussen = value
                End Set
            End Property
            Public Property Rückerstattung() As Double
                Get
                    Return Me._betragRückerstattung
                End Get
                Set(ByVal value As Double)
                    Me._betragRückerstattung = value
                End Set
            End Property


            ''' <summary>
            ''' Unlike the other Item classes, these audit properties are writable, but Save does
            ''' not send them.
            ''' </summary>
            Public Property MutiertAm() As String
                Get
                    Return Me._mutiertAm
                End Get
                Set(ByVal value As String)
                    Me._mutiertAm = value
                End Set
            End Property
            Public Property MutiertDurch() As String
                Get
                    Return Me._mutiertDurch
                End Get
                Set(ByVal value As String)
                    Me._mutiertDurch = value
                End Set
            End Property

            ''' <summary>
            ''' Sets every field to its empty value or 0; the audit fields stay Nothing.
            ''' </summary>
            Sub New()
                Me._bereich = String.Empty
                Me._id = String.Empty
                Me._znr = String.Empty
                Me._jahr = String.Empty

                Me._betrag = 0
                Me._betragOP = 0
                Me._betragVerzugszinsen = 0
                Me._betragVergütungszinsen = 0
                Me._betragAbschreibungen = 0
                Me._betragOrdnungsbussen = 0
                Me._betragRückerstattung = 0

                Me._konto = String.Empty
                Me._rechnungsNr = String.Empty
                Me._notiz = String.Empty
            End Sub
            ''' <summary>
            ''' Resets every field to its empty value before CollectData fills them from the row.
            ''' </summary>
            Friend Sub New(ByVal dr As System.Data.DataRow)
                Me._bereich = String.Empty
                Me._id = String.Empty
                Me._znr = String.Empty
                Me._jahr = String.Empty

                Me._betrag = 0
                Me._betragOP = 0
                Me._betragVerzugszinsen = 0
                Me._betragVergütungszinsen = 0
                Me._betragAbschreibungen = 0
                Me._betragOrdnungsbussen = 0
                Me._betragRückerstattung = 0

                Me._konto = String.Empty
                Me._rechnungsNr = String.Empty
                Me._notiz = String.Empty

                Me.CollectData(dr)
            End Sub

            ''' <summary>
            ''' Columns missing from the row raise an exception, and amounts stay 0 when not
            ''' numeric. BETRAG feeds SteuerTotal.
            ''' </summary>
            Private Sub CollectData(ByVal dr As System.Data.DataRow)
                Me._bereich = Check.IsVar(dr.Item("BEREICH"))
                Me._id = Check.IsVar(dr.Item("FALLID"))
                Me._znr = Check.IsVar(dr.Item("ZNR"))
                Me._jahr = Check.IsVar(dr.Item("JAHR"))

                Me._konto = Check.IsVar(dr.Item("KONTO"))
                Me._rechnungsNr = Check.IsVar(dr.Item("RECHNR"))
                Me._notiz = Check.IsVar(dr.Item("NOTIZ"))

                Dim s As String = Check.IsVar(dr.Item("BETRAG"))
                If Check.IsNumeric(s) Then Me._betrag = CDbl(s)

                s = Check.IsVar(dr.Item("BETRAGOP"))
                If Check.IsNumeric(s) Then Me._betragOP = CDbl(s)

                s = Check.IsVar(dr.Item("VERZUGSZINS"))
                If Check.IsNumeric(s) Then Me._betragVerzugszinsen = CDbl(s)

                s = Check.IsVar(dr.Item("VERGUETUNGSZINS"))
                If Check.IsNumeric(s) Then Me._betragVergütungszinsen = CDbl(s)

                s = Check.IsVar(dr.Item("ABSCHREIBUNGEN"))
                If Check.IsNumeric(s) Then Me._betragAbschreibungen = CDbl(s)

                s = Check.IsVar(dr.Item("BUSSEN"))
                If Check.IsNumeric(s) Then Me._betragOrdnungsbussen = CDbl(s)

                s = Check.IsVar(dr.Item("RUECKERSTATTUNG"))
                If Check.IsNumeric(s) Then Me._betragRückerstattung = CDbl(s)


                '- mut
                Me._mutiertAm = Check.IsVar(dr.Item("MDATUM"))
                Me._mutiertDurch = Check.IsVar(dr.Item("BENUTZER"))
            End Sub

            ''' <summary>
            ''' Checks the keys in BEREICH, ID, ZNR, JAHR order. It then pads ZNR and turns an empty
            ''' note, account or invoice number into "-" before writing.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
                If Me._bereich.Length = 0 Then
                    Return "BEREICH nicht definiert"
                ElseIf Me._id.Length = 0 Then
                    Return "ID nicht definiert"
                ElseIf Me._znr.Length = 0 Then
                    Return "ZNR nicht definiert"
                ElseIf Me._jahr.Length = 0 Then
                    Return "JAHR nicht definiert"
                End If

                Me._znr = Me._znr.PadLeft(2, CChar("0"))



                If Me._notiz.Length = 0 Then Me._notiz = "-"
                If Me._konto.Length = 0 Then Me._konto = "-"
                If Me._rechnungsNr.Length = 0 Then Me._rechnungsNr = "-"

                ' A four-column key including JAHR, so each year of a case is its own row.
                Dim strIDColumn(3) As String
                Dim strIDValue(3) As String

                Dim strColumn(13) As String
                Dim strValue(13) As String


                strIDColumn(0) = "BEREICH"
                strIDColumn(1) = "FALLID"
                strIDColumn(2) = "ZNR"
                strIDColumn(3) = "JAHR"

                strIDValue(0) = Me._bereich
                strIDValue(1) = Me._id
                strIDValue(2) = Me._znr
                strIDValue(3) = Me._jahr


                strColumn(0) = "BEREICH"
                strColumn(1) = "FALLID"
                strColumn(2) = "ZNR"
                strColumn(3) = "JAHR"

                strColumn(4) = "BETRAG"
                strColumn(5) = "BETRAGOP"
                strColumn(6) = "VERZUGSZINS"
                strColumn(7) = "VERGUETUNGSZINS"
                strColumn(8) = "ABSCHREIBUNGEN"
                strColumn(9) = "BUSSEN"
                strColumn(10) = "RUECKERSTATTUNG"

                strColumn(11) = "KONTO"
                strColumn(12) = "RECHNR"
                strColumn(13) = "NOTIZ"

                strValue(0) = Me._bereich
                strValue(1) = Me._id
                strValue(2) = Me._znr
                strValue(3) = Me._jahr

                ' Amounts use the default ToString format, unlike the fixed two decimals of
                ' Geschäft.Item.
                strValue(4) = Me._betrag.ToString
                strValue(5) = Me._betragOP.ToString
                strValue(6) = Me._betragVerzugszinsen.ToString
                strValue(7) = Me._betragVergütungszinsen.ToString
                strValue(8) = Me._betragAbschreibungen.ToString
                strValue(9) = Me._betragOrdnungsbussen.ToString
                strValue(10) = Me._betragRückerstattung.ToString

                strValue(11) = Me._konto
                strValue(12) = Me._rechnungsNr
                strValue(13) = Me._notiz


                Dim errmsg As String

                ' Edit when a row with the four keys exists, otherwise add.
                If Db.RecIsAdded("PendenzSteuer", strIDColumn, strIDValue, connectString) Then
                    errmsg = Db.RecEdit("PendenzSteuer", strColumn, strValue, strIDColumn, strIDValue, benutzerID, connectString, False)
                Else
                    errmsg = Db.RecAdd("PendenzSteuer", strColumn, strValue, benutzerID, connectString, False)
                End If

                Return errmsg
            End Function
        End Class
        Public Class Items
            ''' <summary>
            ''' Starts empty, and Read appends to it.
            ''' </summary>
            Private _items As New ItemsCollection

            Public Property List() As ItemsCollection
                Get
                    Return Me._items
                End Get
                Set(ByVal value As ItemsCollection)
                    Me._items = value
                End Set
            End Property

            ''' <summary>
            ''' The default order is JAHR descending, newest year first. The filter is raw SQL after
            ''' Where, and rows are appended to List.
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
                Dim strSort As String = sortExpression
                If strSort.Length = 0 Then strSort = "JAHR Desc"

                Dim strSQL As String = "Select * From PendenzSteuer"
                If filterExpression.Length Then strSQL += " Where " & filterExpression
                strSQL += " Order By " & strSort

                Dim dt As DataTable = gecko.lib.Data.Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
                If dt IsNot Nothing Then
                    For Each dr As DataRow In dt.Rows
                        Dim x As New Item(dr)
                        Me.List.Add(x)
                    Next
                End If

            End Sub

        End Class
        ''' <summary>
        ''' Typed CollectionBase wrapper for Steuerregister.Item, filled only through the Friend
        ''' Add.
        ''' </summary>
        Public Class ItemsCollection
            Inherits System.Collections.CollectionBase


            Public Default Property Item(ByVal index As Integer) As Steuerregister.Item
                Get
                    Return CType(List.Item(index), Steuerregister.Item)
                End Get
                Set(ByVal value As Steuerregister.Item)
                    List.Item(index) = value
                End Set
            End Property

            Friend Function Add(ByVal value As Steuerregister.Item) As Integer
                Return (List.Add(value))
            End Function
        End Class

    End Class

#End Region


    ''' <summary>
    ''' Journal entries in PendenzTagebuch, keyed by their own ID, plus a fixed list of reasons.
    ''' </summary>
    Public Class Tagebuch

#Region "Steuerbegründungen"

        ''' <summary>
        ''' Returns a fixed list of myItems. Key and display text are equal except for Kaufsrecht,
        ''' Persondienstbarkeit and Sacheinlage, which show longer texts.
        ''' </summary>
        Public Shared Function Steuerbegründungen_TODELETE() As ArrayList
            Dim result As New ArrayList
            result.Add(New myItems("Kauf", "Kauf", ""))
            result.Add(New myItems("Abtretung", "Abtretung", ""))
            result.Add(New myItems("Austritt", "Austritt", ""))
            result.Add(New myItems("Baurecht", "Baurecht", ""))
            result.Add(New myItems("Ehevertrag", "Ehevertrag", ""))
            result.Add(New myItems("Enteignung", "Enteignung", ""))
            result.Add(New myItems("Erbgang", "Erbgang", ""))
            result.Add(New myItems("Erbteilung", "Erbteilung", ""))
            result.Add(New myItems("Erbvorbezug", "Erbvorbezug", ""))
            result.Add(New myItems("Flächenberichtigung", "Flächenberichtigung", ""))
            result.Add(New myItems("Fusion", "Fusion", ""))
            result.Add(New myItems("Gesellschaftsvertrag", "Gesellschaftsvertrag", ""))
            result.Add(New myItems("Kaufsrecht", "Ausübung Kaufsrecht", ""))
            result.Add(New myItems("Namensänderung", "Namensänderung", ""))
            result.Add(New myItems("Parzellierung", "Parzellierung", ""))
            result.Add(New myItems("Persondienstbarkeit", "Personaldienstbarkeit", ""))
            result.Add(New myItems("Realteilung", "Realteilung", ""))
            result.Add(New myItems("Sacheinlage", "Sacheinlage, Sachübernahme", ""))
            result.Add(New myItems("Schatzungsänderung", "Schatzungsänderung", ""))
            result.Add(New myItems("Schenkung", "Schenkung", ""))
            result.Add(New myItems("Steigerung", "Steigerung", ""))
            result.Add(New myItems("Stockwerkbegründung", "Stockwerkbegründung", ""))
            result.Add(New myItems("Tausch", "Tausch", ""))
            result.Add(New myItems("Umwandlung", "Umwandlung", ""))
            result.Add(New myItems("Urteil", "Urteil", ""))
            Return result
        End Function

#End Region

        Public Class Data

            ''' <summary>
            ''' Returns the ID only when exactly one journal row exists for the case; none or
            ''' several give an empty string. ZNR is padded first.
            ''' </summary>
            Public Shared ReadOnly Property GetItemID(ByVal strFallID As String, ByVal strZNR As String, ByVal bereichID As String, ByVal connectString As String) As String
                Get
                    Dim result As String = ""
                    Dim strSQL As String
                    strSQL = "Select ID From PendenzTagebuch"
                    strSQL += " Where FALLID='" & strFallID & "'"
                    strSQL += " And ZNR='" & strZNR.PadLeft(2, "0"c) & "'"
                    strSQL += " And BEREICH='" & bereichID & "'"

                    Dim dd As ArrayList = gecko.lib.Data.Db.LoadDataArray(strSQL, connectString)
                    If dd IsNot Nothing Then
                        If dd.Count = 1 Then
                            result = Check.IsVar(dd(0))
                        End If
                    End If

                    Return result
                End Get
            End Property

            ''' <summary>
            ''' Deletes one journal row by its own ID. An empty ID returns a message without
            ''' touching the table.
            ''' </summary>
            Public Shared Function Delete(ByVal itemID As String, ByVal connectString As String) As String
                If itemID.Length = 0 Then
                    Return "ID nicht definiert"
                End If

                Dim strColumn(0) As String
                Dim strValue(0) As String

                strColumn(0) = DefTbl.ID
                strValue(0) = itemID

                Dim errmsg As String = Db.RecDel("PendenzTagebuch", strColumn, strValue, connectString)
                Return errmsg
            End Function

        End Class


        ''' <summary>
        ''' One PendenzTagebuch row. Save creates its ID on the first save.
        ''' </summary>
        Public Class Item

            Private _itemID As String = String.Empty
            Private _bereich As String = String.Empty
            Private _fallID As String = String.Empty
            Private _znr As String = String.Empty
            Private _tagebuchEintrag As String = String.Empty
            Private _tagebuchBeleg As String = String.Empty
            Private _kaufpreis As Double = 0
            Private _mobiliarwert As Double = 0
            Private _handänderungswert As Double = 0
            Private _ansatz As Double = 0
            Private _vertragsDatum As String = String.Empty
            Private _beginnDatum As String = String.Empty

            Private _steuerBegründung As String = String.Empty
            Private _steuerBefreiung As String = String.Empty
            Private _notiz As String = String.Empty
            Private _ggstFrei As String = String.Empty
            Private _ggstAufschub As String = String.Empty

            'readonly
            Private _mutiertAm As String
            Private _mutiertDurch As String

            Public Property ID() As String
                Get
                    Return Me._itemID
                End Get
                Set(ByVal value As String)
                    Me._itemID = value
                End Set
            End Property
            Public Property FallBereich() As String
                Get
                    Return Me._bereich
                End Get
                Set(ByVal value As String)
                    Me._bereich = value
                End Set
            End Property
            Public Property FallID() As String
                Get
                    Return Me._fallID
                End Get
                Set(ByVal value As String)
                    Me._fallID = value
                End Set
            End Property
            Public Property FallZNR() As String
                Get
                    Return Me._znr
                End Get
                Set(ByVal value As String)
                    Me._znr = value
                End Set
            End Property

            Public Property TagebuchEintrag() As String
                Get
                    Return Me._tagebuchEintrag
                End Get
                Set(ByVal value As String)
                    Me._tagebuchEintrag = value
                End Set
            End Property
            Public Property TagebuchBeleg() As String
                Get
                    Return Me._tagebuchBeleg
                End Get
                Set(ByVal value As String)
                    Me._tagebuchBeleg = value
                End Set
            End Property

            Public Property VertragsDatum() As String
                Get
                    Return Me._vertragsDatum
                End Get
                Set(ByVal value As String)
                    Me._vertragsDatum = value
                End Set
            End Property
            ''' <summary>
            ''' Read from and written to the BEGINN column.
            ''' </summary>
            Public Property ÜbergangsDatum() As String
                Get
                    Return Me._beginnDatum
                End Get
                Set(ByVal value As String)
                    Me._beginnDatum = value
                End Set
            End Property

            ''' <summary>
            ''' Read from and written to the ART column.
            ''' </summary>
            Public Property Steuerbegründung() As String
                Get
                    Return Me._steuerBegründung
                End Get
                Set(ByVal value As String)
                    Me._steuerBegründung = value
                End Set
            End Property
            ''' <summary>
            ''' Read from and written to the BEFREIUNG column.
            ''' </summary>
            Public Property Steuerbefreiung() As String
                Get
                    Return Me._steuerBefreiung
                End Get
                Set(ByVal value As String)
                    Me._steuerBefreiung = value
                End Set
            End Property
            Public Property GGStFrei() As String
                Get
                    Return Me._ggstFrei
                End Get
                Set(ByVal value As String)
                    Me._ggstFrei = value
                End Set
            End Property
            Public Property GGStAufschub() As String
                Get
                    Return Me._ggstAufschub
                End Get
                Set(ByVal value As String)
                    Me._ggstAufschub = value
                End Set
            End Property
            Public Property Notizen() As String
                Get
                    Return Me._notiz
                End Get
                Set(ByVal value As String)
                    Me._notiz = value
                End Set
            End Property

            Public Property Kaufpreis() As Double
                Get
                    Return Me._kaufpreis
                End Get
                Set(ByVal value As Double)
                    Me._kaufpreis = value
                End Set
            End Property
            Public Property Mobiliarwert() As Double
                Get
                    Return Me._mobiliarwert
                End Get
                Set(ByVal value As Double)
                    Me._mobiliarwert = value
                End Set
            End Property

            Public Property Handänderungswert() As Double
                Get
                    Return Me._handänderungswert
                End Get
                Set(ByVal value As Double)
                    Me._handänderungswert = value
                End Set
            End Property

            Public Property Ansatz() As Double
                Get
                    Return Me._ansatz
                End Get
                Set(ByVal value As Double)
                    Me._ansatz = value
                End Set
            End Property

            Public ReadOnly Property MutiertAm() As String
                Get
                    Return Me._mutiertAm
                End Get
            End Property
            Public ReadOnly Property MutiertDurch() As String
                Get
                    Return Me._mutiertDurch
                End Get
            End Property

            Sub New()
                Me._itemID = String.Empty
                Me._bereich = String.Empty
                Me._fallID = String.Empty
                Me._znr = String.Empty
                Me._tagebuchEintrag = String.Empty
                Me._tagebuchBeleg = String.Empty
                Me._kaufpreis = 0
                Me._mobiliarwert = 0
                Me._handänderungswert = 0
                Me._ansatz = 0
                Me._vertragsDatum = String.Empty
                Me._beginnDatum = String.Empty
                Me._steuerBegründung = String.Empty
                Me._steuerBefreiung = String.Empty
                Me._notiz = String.Empty
                Me._ggstFrei = String.Empty
                Me._ggstAufschub = String.Empty
            End Sub
            ''' <summary>
            ''' Resets all fields, then fills them from the row.
            ''' </summary>
            Friend Sub New(ByVal dr As System.Data.DataRow)
                Me._itemID = String.Empty
                Me._bereich = String.Empty
                Me._fallID = String.Empty
                Me._znr = String.Empty
                Me._tagebuchEintrag = String.Empty
                Me._tagebuchBeleg = String.Empty
                Me._kaufpreis = 0
                Me._mobiliarwert = 0
                Me._handänderungswert = 0
                Me._ansatz = 0
                Me._vertragsDatum = String.Empty
                Me._beginnDatum = String.Empty
                Me._steuerBegründung = String.Empty
                Me._steuerBefreiung = String.Empty
                Me._notiz = String.Empty
                Me._ggstFrei = String.Empty
                Me._ggstAufschub = String.Empty

                Me.CollectData(dr)
            End Sub

            ''' <summary>
            ''' TBDATUM feeds TagebuchEintrag, the date Save uses for DATSORT.
            ''' </summary>
            Private Sub CollectData(ByVal dr As System.Data.DataRow)
                Me._itemID = Check.IsVar(dr.Item("ID"))
                Me._bereich = Check.IsVar(dr.Item("BEREICH"))
                Me._fallID = Check.IsVar(dr.Item("FALLID"))
                Me._znr = Check.IsVar(dr.Item("ZNR"))
                Me._tagebuchEintrag = Check.IsVar(dr.Item("TBDATUM"))
                Me._tagebuchBeleg = Check.IsVar(dr.Item("TBBELEG"))
                Me._vertragsDatum = Check.IsVar(dr.Item("VERTRAG"))
                Me._beginnDatum = Check.IsVar(dr.Item("BEGINN"))
                Me._notiz = Check.IsVar(dr.Item("NOTIZ"))

                Me._steuerBegründung = Check.IsVar(dr.Item("ART"))
                Me._steuerBefreiung = Check.IsVar(dr.Item("BEFREIUNG"))

                Me._ggstFrei = Check.IsVar(dr.Item("GGSTFREI"))
                Me._ggstAufschub = Check.IsVar(dr.Item("GGSTAUFSCHUB"))


                Dim s As String = Check.IsVar(dr.Item("KAUFPREIS"))
                If Check.IsNumeric(s) Then Me._kaufpreis = CDbl(s)

                s = Check.IsVar(dr.Item("MOBILIAR"))
                If Check.IsNumeric(s) Then Me._mobiliarwert = CDbl(s)

                s = Check.IsVar(dr.Item("HANDWERT"))
                If Check.IsNumeric(s) Then Me._handänderungswert = CDbl(s)

                s = Check.IsVar(dr.Item("ANSATZ"))
                If Check.IsNumeric(s) Then Me._ansatz = CDbl(s)

                '- mut
                Me._mutiertAm = Check.IsVar(dr.Item("MDATUM"))
                Me._mutiertDurch = Check.IsVar(dr.Item("BENUTZER"))
            End Sub

            ''' <summary>
            ''' Checks the keys, pads ZNR, and takes a new ID from Db.GetNewID when none is set. The
            ''' ID stays on the object, so saving again edits the same row instead of adding
            ''' another.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
                If Me._bereich.Length = 0 Then
                    Return "BEREICH nicht definiert"
                ElseIf Me._fallID.Length = 0 Then
                    Return "ID nicht definiert"
                ElseIf Me._znr.Length = 0 Then
                    Return "ZNR nicht definiert"
                End If
                Me._znr = Me._znr.PadLeft(2, CChar("0"))
                If Me._itemID.Length = 0 Then Me._itemID = Db.GetNewID

                ' Empty texts become "-", and an empty entry date becomes today as dd.MM.yyyy.
                If Me._notiz.Length = 0 Then Me._notiz = "-"
                If Me._tagebuchEintrag.Length = 0 Then Me._tagebuchEintrag = Date.Today.ToString("dd.MM.yyyy")
                If Me._tagebuchBeleg.Length = 0 Then Me._tagebuchBeleg = "-"
                If Me._vertragsDatum.Length = 0 Then Me._vertragsDatum = "-"
                If Me._beginnDatum.Length = 0 Then Me._beginnDatum = "-"

                If Me._ggstFrei.Length = 0 Then Me._ggstFrei = "-"
                If Me._ggstAufschub.Length = 0 Then Me._ggstAufschub = "-"
                If Me._steuerBegründung.Length = 0 Then Me._steuerBegründung = "-"
                If Me._steuerBefreiung.Length = 0 Then Me._steuerBefreiung = "-"


                ' Only ID is the key here, unlike the multi-column keys of Pendenz and
                ' PendenzSteuer.
                Dim strIDColumn(0) As String
                Dim strIDValue(0) As String

                Dim strColumn(17) As String
                Dim strValue(17) As String


                strIDColumn(0) = DefTbl.ID
                strIDValue(0) = Me._itemID


                strColumn(0) = DefTbl.ID
                strColumn(1) = DefTbl.BEREICH
                strColumn(2) = "FALLID"
                strColumn(3) = DefTbl.ZNR

                strColumn(4) = "TBDATUM"
                strColumn(5) = "TBBELEG"
                strColumn(6) = "VERTRAG"
                strColumn(7) = "BEGINN"
                strColumn(8) = "NOTIZ"

                strColumn(9) = "KAUFPREIS"
                strColumn(10) = "GGSTFREI"
                strColumn(11) = "GGSTAUFSCHUB"
                strColumn(12) = "ART"
                strColumn(13) = "BEFREIUNG"

                strColumn(14) = "HANDWERT"
                strColumn(15) = "MOBILIAR"
                strColumn(16) = "ANSATZ"

                strColumn(17) = "DATSORT"


                strValue(0) = Me._itemID
                strValue(1) = Me._bereich
                strValue(2) = Me._fallID
                strValue(3) = Me._znr

                strValue(4) = Me._tagebuchEintrag
                strValue(5) = Me._tagebuchBeleg
                strValue(6) = Me._vertragsDatum
                strValue(7) = Me._beginnDatum
                strValue(8) = Me._notiz

                ' The amounts use the default ToString format.
                strValue(9) = Me._kaufpreis.ToString

                strValue(10) = Me._ggstFrei
                strValue(11) = Me._ggstAufschub
                strValue(12) = Me._steuerBegründung
                strValue(13) = Me._steuerBefreiung

                strValue(14) = Me._handänderungswert.ToString
                strValue(15) = Me._mobiliarwert.ToString

                strValue(16) = Me._ansatz.ToString

                ' DATSORT follows the entry date on every save; Items.Read sorts by it by default.
                strValue(17) = gFormat.ConvDatum(Me._tagebuchEintrag, True)


                Dim errmsg As String

                If Db.RecIsAdded("PendenzTagebuch", strIDColumn, strIDValue, connectString) Then
                    errmsg = Db.RecEdit("PendenzTagebuch", strColumn, strValue, strIDColumn, strIDValue, benutzerID, connectString, False)
                Else
                    errmsg = Db.RecAdd("PendenzTagebuch", strColumn, strValue, benutzerID, connectString, False)
                End If

                Return errmsg
            End Function

        End Class

        Public Class Items
            Private _items As New ItemsCollection

            Public Property List() As ItemsCollection
                Get
                    Return Me._items
                End Get
                Set(ByVal value As ItemsCollection)
                    Me._items = value
                End Set
            End Property

            ''' <summary>
            ''' The default order is DATSORT descending, newest entries first. The filter is raw SQL
            ''' after Where.
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
                Dim strSort As String = sortExpression
                If strSort.Length = 0 Then strSort = "DATSORT Desc"

                Dim strSQL As String = "Select * From PendenzTagebuch"
                If filterExpression.Length Then strSQL += " Where " & filterExpression
                strSQL += " Order By " & strSort

                Dim dt As DataTable = gecko.lib.Data.Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
                If dt IsNot Nothing Then
                    For Each dr As DataRow In dt.Rows
                        Dim x As New Item(dr)
                        Me.List.Add(x)
                    Next
                End If

            End Sub
        End Class


        Public Class ItemsCollection
            Inherits System.Collections.CollectionBase


            Public Default Property Item(ByVal index As Integer) As Tagebuch.Item
                Get
                    Return CType(List.Item(index), Tagebuch.Item)
                End Get
                Set(ByVal value As Tagebuch.Item)
                    List.Item(index) = value
                End Set
            End Property

            Friend Function Add(ByVal value As Tagebuch.Item) As Integer
                Return (List.Add(value))
            End Function
        End Class


    End Class


    ''' <summary>
    ''' Periods per case in PendenzPflege. Save derives the end date, the day count, the year and
    ''' the month from the dates. Items.Read can join the case name and the Austritt date.
    ''' </summary>
    Public Class Pflegekosten
        Private Const m_tableName As String = "PendenzPflege"

        ''' <returns>Jahre</returns>
        Public Shared Function GetJahre(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As ArrayList
            ' Returns the distinct JAHR values of the case in ascending order; ZNR is used as
            ' passed.
            Dim result As New ArrayList

            Dim strSQL As String = "SELECT JAHR FROM PendenzPflege"
            strSQL += " WHERE BEREICH='" & bereichID & "'"
            strSQL += " AND FALLID='" & fallID & "'"
            strSQL += " AND ZNR='" & fallZNR & "'"
            strSQL += " Order By JAHR"

            Dim dd As ArrayList = gecko.lib.Data.Db.LoadDataArray(strSQL, connectString)
            If dd IsNot Nothing Then
                Dim savValue As String = ""
                ' The query sorts by JAHR, so equal values are adjacent. Comparing each value with
                ' the previous one drops duplicates: values X, X, Y yield X, Y.
                For i As Int32 = 0 To dd.Count - 1
                    Dim value As String = Check.IsVar(dd(i))
                    If value <> savValue Then
                        result.Add(value)
                    End If
                    savValue = value
                Next
            End If

            Return result
        End Function

        ''' <returns>ErrMsg</returns>
        Public Shared Function Delete(ByVal itemID As String, ByVal connectString As String) As String
            ' Deletes one row by its own ID; an empty ID returns a message.
            If itemID.Length = 0 Then Return "ID nicht definiert"

            Dim strIDColumn() As String = {DefTbl.ID}
            Dim strIDValue() As String = {itemID}

            Dim errmsg As String = gecko.lib.Data.Db.RecDel(m_tableName, strIDColumn, strIDValue, connectString)
            Return errmsg
        End Function


        Partial Public Class Item
            Private _id As String
            Private _bereich As String
            Private _fallID As String
            Private _fallZNR As String
            Private _datum As String
            Private _datumBis As String
            Private _betrag As Double
            ''' <summary>
            ''' Written only by Save and CollectData and exposed read-only as AnzahlTage.
            ''' </summary>
            Private _tage As Int32
            Private _ansatz As Double
            Private _pflegeStufe As Int32

            'readonly
            Private _mutiertAm As String
            Private _mutiertDurch As String

            'Leistungserbringer
            Private _fallName As String
            ''' <summary>
            ''' Keeps the default DateTime value unless a valid Austritt date is loaded with
            ''' joinLeistungserbringer.
            ''' </summary>
            Private _austrittPer As DateTime
            ''' <summary>
            ''' Month number of DatumBis, 1 to 12, set only when DatumBis parses as a date;
            ''' otherwise it stays 0.
            ''' </summary>
            Private _letzerAbrechnungsMonat As Int32 'Monat von DatumBis

            Public Property ID() As String
                Get
                    Return Me._id
                End Get
                Set(ByVal value As String)
                    Me._id = value
                End Set
            End Property

            Public Property FallBereich() As String
                Get
                    Return Me._bereich
                End Get
                Set(ByVal value As String)
                    Me._bereich = value
                End Set
            End Property
            Public Property FallID() As String
                Get
                    Return Me._fallID
                End Get
                Set(ByVal value As String)
                    Me._fallID = value
                End Set
            End Property
            Public Property FallZNR() As String
                Get
                    Return Me._fallZNR
                End Get
                Set(ByVal value As String)
                    Me._fallZNR = value
                End Set
            End Property
            Public Property DatumAb() As String
                Get
                    Return Me._datum
                End Get
                Set(ByVal value As String)
                    Me._datum = value
                End Set
            End Property
            Public Property DatumBis() As String
                Get
                    Return Me._datumBis
                End Get
                Set(ByVal value As String)
                    Me._datumBis = value
                End Set
            End Property
            Public ReadOnly Property AnzahlTage() As Int32
                Get
                    Return Me._tage
                End Get
            End Property
            Public Property PflegeStufe() As Int32
                Get
                    Return Me._pflegeStufe
                End Get
                Set(ByVal value As Int32)
                    Me._pflegeStufe = value
                End Set
            End Property
            Public Property Ansatz() As Double
                Get
                    Return Me._ansatz
                End Get
                Set(ByVal value As Double)
                    Me._ansatz = value
                End Set
            End Property
            Public Property Betrag() As Double
                Get
                    Return Me._betrag
                End Get
                Set(ByVal value As Double)
                    Me._betrag = value
                End Set
            End Property

            Public ReadOnly Property MutiertAm() As String
                Get
                    Return Me._mutiertAm
                End Get
            End Property
            Public ReadOnly Property MutiertDurch() As String
                Get
                    Return Me._mutiertDurch
                End Get
            End Property

            Public ReadOnly Property FallName() As String
                Get
                    Return Me._fallName
                End Get
            End Property
            Public ReadOnly Property AustrittPer() As DateTime
                Get
                    Return Me._austrittPer
                End Get
            End Property
            Public ReadOnly Property LetzerAbrechnungsMonat() As Int32
                Get
                    Return Me._letzerAbrechnungsMonat
                End Get
            End Property

            Sub New()
                Me._id = String.Empty
                Me._bereich = String.Empty
                Me._fallID = String.Empty
                Me._fallZNR = String.Empty
                Me._datum = String.Empty
                Me._datumBis = String.Empty
                Me._mutiertAm = String.Empty
                Me._mutiertDurch = String.Empty
                Me._fallName = String.Empty
            End Sub
            ''' <summary>
            ''' Me.New() sets the empty strings first, so fields that CollectData doesn't read still
            ''' hold defined values.
            ''' </summary>
            Friend Sub New(ByVal dr As System.Data.DataRow, ByVal joinLeistungserbringer As Boolean)
                Me.New()
                CollectData(dr, joinLeistungserbringer)
            End Sub

            ''' <summary>
            ''' With joinLeistungserbringer the row must also hold BEZ and Austritt, which
            ''' Items.Read supplies only in its join form.
            ''' </summary>
            Private Sub CollectData(ByVal dr As System.Data.DataRow, ByVal joinLeistungserbringer As Boolean)
                Me._id = Check.IsVar(dr.Item("ID"))

                Me._bereich = Check.IsVar(dr.Item("BEREICH"))
                Me._fallID = Check.IsVar(dr.Item("FALLID"))
                Me._fallZNR = Check.IsVar(dr.Item("ZNR"))

                Me._datum = Check.IsVar(dr.Item("DATUM"))
                Me._datumBis = Check.IsVar(dr.Item("DATUMBIS"))
                If Check.IsDate(Me._datumBis) Then
                    Me._letzerAbrechnungsMonat = CDate(Me._datumBis).Month
                End If

                Dim s As String = Check.IsVar(dr.Item("TAGE"))
                If Check.IsNumeric(s) Then Me._tage = CInt(s)

                s = Check.IsVar(dr.Item("STUFE"))
                If Check.IsNumeric(s) Then Me._pflegeStufe = CInt(s)

                s = Check.IsVar(dr.Item("ANSATZ"))
                If Check.IsNumeric(s) Then Me._ansatz = CDbl(s)

                s = Check.IsVar(dr.Item("BETRAG"))
                If Check.IsNumeric(s) Then Me._betrag = CDbl(s)


                Me._mutiertAm = Check.IsVar(dr.Item("MDATUM"))
                Me._mutiertDurch = Check.IsVar(dr.Item("BENUTZER"))

                If joinLeistungserbringer Then
                    'Leistungserbringer
                    Me._fallName = Check.IsVar(dr.Item("BEZ"))

                    s = Check.IsVar(dr.Item("Austritt"))
                    If Check.IsDate(s) Then Me._austrittPer = CDate(s)
                End If
            End Sub

            Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
                ' A new ID is assigned before validation, so even a failed Save leaves the object
                ' with an ID. The method returns the first failure or the RecEdit or RecAdd
                ' result.
                If Me._id.Length = 0 Then Me._id = Db.GetNewID
                If Me._bereich.Length = 0 Then
                    Return "BEREICH nicht definiert"
                ElseIf Me._fallID.Length = 0 Then
                    Return "ID nicht definiert"
                ElseIf Me._fallZNR.Length = 0 Then
                    Return "ZNR nicht definiert"
                ElseIf Me._datum.Length = 0 Then
                    Return "DATUM nicht definiert"
                End If


                ' DatumAb must be a date and is normalized to dd.MM.yyyy; otherwise Save stops
                ' with a message.
                If Check.IsDate(Me._datum) Then
                    Me._datum = CDate(Me._datum).ToString("dd.MM.yyyy")
                Else
                    Return "DATUM nicht korrekt"
                End If


                If Check.IsDate(Me._datumBis) Then
                    Me._datumBis = CDate(Me._datumBis).ToString("dd.MM.yyyy")
                Else
                    ' A missing or invalid DatumBis becomes the last day of DatumAb's month.
                    ' DaysInMonth accounts for leap years, so a DatumAb in February of a leap year
                    ' yields day 29.
                    Me._datumBis = New Date(CDate(Me._datum).Year, CDate(Me._datum).Month, Date.DaysInMonth(CDate(Me._datum).Year, CDate(Me._datum).Month)).ToString("dd.MM.yyyy")
                End If

                '--------------------------------------------------------------------------

                Dim ts As TimeSpan
                ' The day count is inclusive: from the 1st to the 31st of a month the difference
                ' is 30 days, stored as 31. A DatumBis one day before DatumAb gives 0.
                ts = CDate(Me._datumBis).Subtract(CDate(Me._datum))
                Me._tage = ts.Days + 1

                Me._fallZNR = Me._fallZNR.PadLeft(2, CChar("0"))


                Dim strIDColumn() As String = {DefTbl.ID}
                Dim strIDValue() As String = {Me._id}

                ' 14 entries, indexes 0 to 13, with names and values aligned by index.
                Dim strColumn(13) As String
                Dim strValue(13) As String


                strColumn(0) = DefTbl.ID
                strColumn(1) = DefTbl.BEREICH
                strColumn(2) = "FALLID"
                strColumn(3) = DefTbl.ZNR

                strColumn(4) = "DATUM"
                strColumn(5) = "DATSORT"
                strColumn(6) = "DATUMBIS"
                strColumn(7) = "DATSORTBIS"

                strColumn(8) = "TAGE"
                strColumn(9) = "STUFE"

                strColumn(10) = "ANSATZ"
                strColumn(11) = "BETRAG"

                strColumn(12) = "JAHR"
                strColumn(13) = "MONAT"


                strValue(0) = Me._id
                strValue(1) = Me._bereich
                strValue(2) = Me._fallID
                strValue(3) = Me._fallZNR

                strValue(4) = Me._datum
                strValue(5) = gFormat.ConvDatum(Me._datum, True)
                If Check.IsDate(Me._datumBis) Then
                    strValue(6) = Me._datumBis
                    strValue(7) = gFormat.ConvDatum(Me._datumBis, True)
                Else
                    strValue(6) = "-"
                    strValue(7) = "-"
                End If


                strValue(8) = Me._tage.ToString
                strValue(9) = Me._pflegeStufe.ToString

                strValue(10) = Me._ansatz.ToString
                strValue(11) = Me._betrag.ToString

                If Check.IsDate(Me._datumBis) Then
                    ' JAHR and MONAT come from DatumBis, so a row is filed under the month and
                    ' year in which its period ends.
                    strValue(12) = Extrakt.Datum(Me._datumBis, "y")
                    strValue(13) = Extrakt.Datum(Me._datumBis, "m")
                Else
                    strValue(12) = Extrakt.Datum(Me._datum, "y")
                    strValue(13) = Extrakt.Datum(Me._datum, "m")
                End If

                Dim errmsg As String

                ' Edit when the ID exists, otherwise add.
                If Db.RecIsAdded(m_tableName, strIDColumn, strIDValue, connectString) Then
                    errmsg = Db.RecEdit(m_tableName, strColumn, strValue, strIDColumn, strIDValue, benutzerID, connectString, False)
                Else
                    errmsg = Db.RecAdd(m_tableName, strColumn, strValue, benutzerID, connectString, False)
                End If

                Return errmsg
            End Function

        End Class
        Public Class Items
            Private _items As New ItemsCollection

            Public Property List() As ItemsCollection
                Get
                    Return Me._items
                End Get
                Set(ByVal value As ItemsCollection)
                    Me._items = value
                End Set
            End Property

            ''' <summary>
            ''' filterExpression is raw SQL, appended with And in the join form and after Where
            ''' otherwise. Column names shared by the joined tables must be qualified in it. The
            ''' default sort is qualified because Pendenz also has a DATSORT column.
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String, ByVal joinLeistungserbringer As Boolean, ByVal sortExpression As String, ByVal connectString As String)
                Dim strSort As String = sortExpression
                If strSort.Length = 0 Then strSort = "PendenzPflege.DATSORT"

                Dim strSQL As String
                strSQL = "SELECT PendenzPflege.*"

                If joinLeistungserbringer Then
                    'Leistungserbringer
                    strSQL += ", Pendenz.BEZ, Pendenz.DATUM2 As Austritt"
                    ' The join adds Pendenz.BEZ and Pendenz.DATUM2, as Austritt, and keeps only
                    ' cases with a G address. A case with several G addresses yields one row per
                    ' address.
                    strSQL += " From PendenzPflege, PendenzAdr, Pendenz"
                    strSQL += " Where (PendenzPflege.BEREICH=PendenzAdr.BEREICH) And (PendenzPflege.FALLID=PendenzAdr.FALLID)"
                    strSQL += " And (PendenzPflege.ZNR=PendenzAdr.ZNR)"
                    strSQL += " And (PendenzPflege.BEREICH=Pendenz.BEREICH) And (PendenzPflege.FALLID=Pendenz.ID)"
                    strSQL += " And (PendenzPflege.ZNR=Pendenz.ZNR)"
                    strSQL += " And PendenzAdr.TYP='G'"

                    If filterExpression.Length Then
                        strSQL += " And " & filterExpression
                    End If
                Else
                    'normal
                    strSQL += " From " & m_tableName

                    If filterExpression.Length Then
                        strSQL += " Where " & filterExpression
                    End If
                End If

                strSQL += " Order By " & strSort

                Dim dt As DataTable = gecko.lib.Data.Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
                If dt IsNot Nothing Then
                    For Each dr As DataRow In dt.Rows
                        ' Each row becomes an Item that is told whether the join columns are
                        ' present.
                        Dim x As New Item(dr, joinLeistungserbringer)
                        Me.List.Add(x)
                    Next
                End If


            End Sub

        End Class


        Public Class ItemsCollection
            Inherits System.Collections.CollectionBase


            Public Default Property Item(ByVal index As Integer) As Pflegekosten.Item
                Get
                    Return CType(List.Item(index), Pflegekosten.Item)
                End Get
                Set(ByVal value As Pflegekosten.Item)
                    List.Item(index) = value
                End Set
            End Property

            Friend Function Add(ByVal value As Pflegekosten.Item) As Integer
                Return (List.Add(value))
            End Function
        End Class

    End Class


    ''' <summary>
    ''' Rows of TYP E in PendenzVern, one per case and address ID, with send and return flags and
    ''' dates.
    ''' </summary>
    Public Class Vernehmlassung

        Private Const cTableName As String = "PendenzVern"


        ''' <summary>
        ''' Returns all columns, narrowed to one address when adressID is non-empty and ordered by
        ''' BEZ. The DataTable is returned as GetDataTable gives it, possibly Nothing.
        ''' </summary>
        Public Shared Function GetItems(ByVal fallBereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal adressID As String, ByVal connectString As String) As DataTable
            Dim strSQL As String = ""
            strSQL = "Select * From PendenzVern"
            strSQL += " Where BEREICH='" & fallBereichID & "'"
            strSQL += " And FALLID='" & fallID & "'"
            strSQL += " And ZNR='" & fallZNR & "'"
            strSQL += " And TYP='E'"
            If adressID.Length Then
                strSQL += " And ID='" & adressID & "'"
            End If
            strSQL += " Order By BEZ"

            Dim result As DataTable
            result = gecko.lib.Data.Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
            Return result
        End Function

        ''' <summary>
        ''' Same rows as the other overload, but with four renamed columns and nothing else.
        ''' </summary>
        Public Shared Function GetItems(ByVal fallBereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As DataTable
            Dim strSQL As String = ""
            strSQL = "Select BEZ As Amtsstelle, VERSANDT As [Versand am], "
            strSQL += " RETOURDT As [Stellungnahme], BUCHTXT As Bemerkungen"
            strSQL += " From PendenzVern"
            strSQL += " Where BEREICH='" & fallBereichID & "'"
            strSQL += " And FALLID='" & fallID & "'"
            strSQL += " And ZNR='" & fallZNR & "'"
            strSQL += " And TYP='E'"
            strSQL += " Order By BEZ"

            Dim result As DataTable
            result = gecko.lib.Data.Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
            Return result
        End Function

        ''' <summary>
        ''' Returns only the IDs, in the same BEZ order.
        ''' </summary>
        Public Shared Function GetList(ByVal fallBereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As ArrayList
            Dim strSQL As String = ""
            strSQL = "Select ID From PendenzVern"
            strSQL += " Where BEREICH='" & fallBereichID & "'"
            strSQL += " And FALLID='" & fallID & "'"
            strSQL += " And ZNR='" & fallZNR & "'"
            strSQL += " And TYP='E'"
            strSQL += " Order By BEZ"

            Dim result As ArrayList
            result = gecko.lib.Data.Db.LoadDataArray(strSQL, connectString)
            Return result
        End Function

        ''' <returns>ErrorMessage</returns>
        Public Shared Function Delete(ByVal fallBereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal adressID As String, ByVal connectString As String) As String
            ' All four keys are required, and TYP E is fixed in the key passed to RecDel.
            If fallBereichID.Length = 0 Then Return "BEREICH nicht definiert"
            If fallID.Length = 0 Then Return "FallID nicht definiert"
            If fallZNR.Length = 0 Then Return "FallZNR nicht definiert"
            If adressID.Length = 0 Then Return "ID Kontakt nicht definiert."


            Dim strIDColumn() As String = {DefTbl.BEREICH, "FALLID", DefTbl.ZNR, DefTbl.ID, "TYP"}
            Dim strIDValue() As String = {fallBereichID, fallID, fallZNR, adressID, "E"}

            Dim errflg As String = String.Empty
            errflg = gecko.lib.Data.Db.RecDel(cTableName, strIDColumn, strIDValue, connectString)
            Return errflg
        End Function

        ''' <returns>errmsg</returns>
        Public Shared Function AddAmtsstellen(ByVal pModulID As String, ByVal fallBereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal benutzerID As String, ByVal connectString As String) As String
            ' Loads the Amtsstelle entries for the module and BEREICH through Baurecht.GetItems
            ' and adds one PendenzVern row per entry that isn't there yet. For module PROJ the
            ' rows are stored under BEREICH PRJ, although the lookup above still used the original
            ' code.
            Dim errmsg As String = ""
            Dim dt As DataTable = gecko.lib.Karteien.Baurecht.GetItems(pModulID, fallBereichID, gecko.lib.Karteien.Baurecht.BaurechtCd.Amtsstelle, connectString)
            If dt IsNot Nothing Then
                If pModulID = "PROJ" Then
                    'Projekte verwenden den Bereich 'PRJ'
                    fallBereichID = "PRJ"
                End If
                For Each dr As DataRow In dt.Rows
                    Dim adressID As String = Check.IsVar(dr.Item("ID"))

                    Dim strIDColumn() As String = {DefTbl.BEREICH, "FALLID", DefTbl.ZNR, DefTbl.ID, "TYP"}
                    Dim strIDValue() As String = {fallBereichID, fallID, fallZNR, adressID, "E"}


                    Dim stringColumn(12) As String
                    Dim stringValue(12) As String
                    stringColumn(0) = DefTbl.BEREICH
                    stringColumn(1) = "FALLID"
                    stringColumn(2) = DefTbl.ZNR
                    stringColumn(3) = DefTbl.ID
                    stringColumn(4) = "TYP"

                    stringColumn(5) = DefTbl.BEZ
                    stringColumn(6) = "BEZ1"
                    stringColumn(7) = "STRASSE"
                    stringColumn(8) = "PLZ"
                    stringColumn(9) = "ORT"

                    stringColumn(10) = "EDATUM"
                    stringColumn(11) = "VERSAND"
                    stringColumn(12) = "RETOUR"

                    stringValue(0) = fallBereichID
                    stringValue(1) = fallID
                    stringValue(2) = fallZNR
                    stringValue(3) = adressID
                    stringValue(4) = "E"
                    ' BEZ is taken from the entry's BEZ, and the BEZ1 column from its BEZ2.
                    stringValue(5) = Check.IsVar(dr.Item("BEZ"))
                    stringValue(6) = Check.IsVar(dr.Item("BEZ2"))
                    stringValue(7) = Check.IsVar(dr.Item("STRASSE"))
                    stringValue(8) = Check.IsVar(dr.Item("PLZ"))
                    stringValue(9) = Check.IsVar(dr.Item("ORT"))
                    ' EDATUM is today, and VERSAND and RETOUR start as N.
                    stringValue(10) = gFormat.FormatDate(Today, "")
                    stringValue(11) = "N"
                    stringValue(12) = "N"

                    ' Existing rows are left unchanged. The first failed insert stops the loop,
                    ' and its message is returned.
                    If Db.RecIsAdded(cTableName, strIDColumn, strIDValue, connectString) Then
                    Else
                        errmsg = gecko.lib.Data.Db.RecAdd(cTableName, stringColumn, stringValue, benutzerID, connectString, False)
                        If errmsg.Length Then Exit For
                    End If
                Next
            End If

            Return errmsg
        End Function

        ''' <returns>errmsg</returns>
        Public Shared Function Update(ByVal fallBereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal adressID As String, ByVal datumVersand As String, ByVal datumRetour As String, ByVal notizen As String, ByVal verfahrensAusgang As String, ByVal benutzerID As String, ByVal connectString As String) As String
            ' With an empty adressID nothing is written, and an empty message is returned.
            Dim errmsg As String = String.Empty

            If adressID.Length Then
                ' Address data is copied into the row only when Adresse.GetItem finds the address.
                Dim item As gecko.lib.Karteien.Adresse.Item = gecko.lib.Karteien.Adresse.GetItem(adressID, connectString)

                Dim strIDFields() As String = {DefTbl.BEREICH, "FALLID", DefTbl.ZNR, DefTbl.ID, "TYP"}
                Dim strIDValues() As String = {fallBereichID, fallID, fallZNR, adressID, "E"}

                Dim strColumn(15) As String
                Dim strValue(15) As String
                ' Without an address, the arrays are re-created with 11 entries, 0 to 10, so the
                ' five address columns are neither written nor cleared. ReDim without Preserve is
                ' enough because filling starts afterwards.
                If item Is Nothing Then
                    ReDim strColumn(10)
                    ReDim strValue(10)
                End If

                strColumn(0) = DefTbl.BEREICH
                strColumn(1) = "FALLID"
                strColumn(2) = DefTbl.ZNR
                strColumn(3) = "TYP"
                strColumn(4) = DefTbl.ID
                strColumn(5) = "VERSANDT"
                strColumn(6) = "VERSAND"
                strColumn(7) = "RETOURDT"
                strColumn(8) = "RETOUR"
                strColumn(9) = "BUCHTXT"
                strColumn(10) = "AUSGANG"

                strValue(0) = fallBereichID
                strValue(1) = fallID
                strValue(2) = fallZNR
                strValue(3) = "E"
                strValue(4) = adressID

                ' A valid send date is stored as dd.MM.yyyy with VERSAND J; anything else stores
                ' "-" and N. The return date follows the same rule with RETOURDT and RETOUR.
                If Check.IsDate(datumVersand) Then
                    strValue(5) = CDate(datumVersand).ToString("dd.MM.yyyy")
                    strValue(6) = "J"
                Else
                    strValue(5) = "-"
                    strValue(6) = "N"
                End If

                If Check.IsDate(datumRetour) Then
                    strValue(7) = CDate(datumRetour).ToString("dd.MM.yyyy")
                    strValue(8) = "J"
                Else
                    strValue(7) = "-"
                    strValue(8) = "N"
                End If

                strValue(9) = notizen
                strValue(10) = verfahrensAusgang

                If item IsNot Nothing Then
                    strColumn(11) = DefTbl.BEZ
                    strColumn(12) = "BEZ1"
                    strColumn(13) = "STRASSE"
                    strColumn(14) = "PLZ"
                    strColumn(15) = "ORT"

                    strValue(11) = item.FullName
                    strValue(12) = item.Zusatz1
                    strValue(13) = item.Strasse
                    strValue(14) = item.PLZ
                    strValue(15) = item.Ort
                End If

                ' Edit when a row with BEREICH, FALLID, ZNR, ID and TYP E exists, otherwise add.
                If Db.RecIsAdded(cTableName, strIDFields, strIDValues, connectString) Then
                    errmsg = Db.RecEdit(cTableName, strColumn, strValue, strIDFields, strIDValues, benutzerID, connectString, False)
                Else
                    errmsg = Db.RecAdd(cTableName, strColumn, strValue, benutzerID, connectString, False)
                End If
            End If

            Return errmsg
        End Function

        ''' <returns>errmsg</returns>
        Public Shared Function UpdateDatumMitberichte(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal pDatum As String, ByVal connectString As String) As String
            Dim errmsg As String

            Dim strSQL As String = "UPDATE PendenzVern"
            ' Sets the send date on every TYP E row of the case still marked VERSAND N, and rows
            ' already sent keep their date. CDate raises an exception if pDatum isn't a date, and
            ' ZNR is used as passed.
            strSQL += " SET VERSANDT='" & CDate(pDatum).ToString("dd.MM.yyyy") & "'"
            strSQL += ", VERSAND='J'"
            strSQL += " WHERE BEREICH='" & bereichID & "'"
            strSQL += " And FALLID='" & fallID & "'"
            strSQL += " And ZNR='" & fallZNR & "'"
            strSQL += " And TYP='E'"
            strSQL += " And VERSAND='N'"
            errmsg = Db.DbsExecuteNoneQuery(strSQL, connectString)
            Return errmsg
        End Function

    End Class

End Class
End Namespace
