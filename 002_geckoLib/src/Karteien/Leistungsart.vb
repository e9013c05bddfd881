Imports gecko.runtime

Namespace Karteien
    ''' <summary>
    ''' Leistungsart groups shared helpers for account rows in Stamm with TYP='K' within one
    ''' BEREICH. They look up single columns, classify accounts by VCODE, list absence accounts, and
    ''' copy, rename or delete accounts while keeping referencing tables in step. The nested Item,
    ''' Items and ItemsCollection classes load such rows and write one row back.
    ''' </summary>
    Public Class Leistungsart

        ''' <summary>
        ''' Maps each Item property to its Stamm column name, and Item.Save builds its key and
        ''' column arrays from these constants, so changing a value here changes which column Save
        ''' writes. A VB structure needs at least one instance field, which is why the private field
        ''' sits next to the constants.
        ''' </summary>
        Public Structure DefTbl
            Private Dummy As String
            Public Const TYP As String = "TYP"
            Public Const BEREICH As String = "BEREICH"
            Public Const ID As String = "ID"
            Public Const BEZ As String = "BEZ"
            Public Const FibuKonto As String = "FIBUKTO"
            Public Const Verrechnung As String = "VCODE"
            Public Const Gewichtung As String = "VSATZ"
            Public Const STATUS As String = "STATUS"
            Public Const Kontogruppe As String = "GRUPPE1"
            Public Const Zeitgruppe As String = "GRUPPE2"
            Public Const TAXID As String = "TAXID"
            Public Const KorePflichtig As String = "KORE"
            Public Const KoreKonto As String = "KONTO"
            Public Const Auftrag As String = "AUFTRAG"
            Public Const Lohnart As String = "LOHNKTO"
            Public Const Einheit As String = "ME"
            ''' <summary>
            ''' GültigAb points at GULTIGVON, the same column that CollectData reads into
            ''' _gültigVon, even though the two names differ.
            ''' </summary>
            Public Const GültigAb As String = "GULTIGVON"
            Public Const GültigBis As String = "GULTIGBIS"
            Public Const MDATUM As String = "MDATUM"
            Public Const BENUTZER As String = "BENUTZER"
        End Structure

        ''' <summary>
        ''' Item.Save writes STATUS as the text of this value when IstZeitart is set and "0"
        ''' otherwise. CollectData sets IstZeitart only when STATUS reads back as exactly this
        ''' number's text.
        ''' </summary>
        Public Enum StatusCd
            Zeitart = 2
        End Enum

        ''' <summary>
        ''' S and T are the TYP values of the group rows that CheckKontierungKore matches against
        ''' KORE, and N is the KORE value that Item.Save writes when none is set.
        ''' </summary>
        Public Enum KoreKontierung_Cd
            S
            T
            J
            N
        End Enum

        Public Enum KindOfKonto_Cd
            Alle
            Abwesenheiten
            Kompensation1
            Korrekturen1
            Leistungen
            ProduktiveLeistungen
        End Enum


        Public Const DefKonto As String = "999.xx"

        ''' <summary>
        ''' This provider type is passed to every DataLayer call in this class and its nested
        ''' classes. Because it is shared, changing it affects all of them at once.
        ''' </summary>
        Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

        ''' <summary>
        ''' Gibt Liste zur Auswahl der Verrechnungsart zurück
        ''' </summary>
        ''' <returns>ArrayList</returns>
        ''' <remarks></remarks>
        Public Shared Function GetLeistungsverrechnung() As ArrayList
            Dim itmLst As New ArrayList

            itmLst.Add(New myItems("V", "Verrechenbare Leistung"))
            itmLst.Add(New myItems("P", "Produktive Leistung nicht verrechenbar"))
            itmLst.Add(New myItems("I", "Interne, unproduktive Leistung"))
            itmLst.Add(New myItems("F", "Bezahlte Absenz (Krankheit, Unfall, usw.)"))
            itmLst.Add(New myItems("U", "Bezahlte Ferien und Urlaube"))
            itmLst.Add(New myItems("X", "Nicht bezahlte Absenz/Tätigkeit"))
            itmLst.Add(New myItems("Y", "Nicht bezahlte, verrechenbare Tätigkeit"))
            itmLst.Add(New myItems("K", "Korrektur Gleitzeitsaldo"))
            itmLst.Add(New myItems("G", "Gutschrift Arbeitszeitsaldo"))
            itmLst.Add(New myItems("C", "Kompensation GLZ durch Freizeit"))
            itmLst.Add(New myItems("B", "Kompensation Überzeit durch Freizeit"))
            itmLst.Add(New myItems("T", "Korrektur Saldo Überzeiten, Nachtarbeit usw."))

            Return itmLst
        End Function

        ''' <summary>
        ''' Füllt Items aus
        ''' </summary>
        ''' <param name="pBereichID"></param>
        ''' <param name="pItemID">ID des Eintrags</param>
        ''' <param name="bOnlyAktive">nur aktive Datensätze</param>
        ''' <param name="connectString"></param>
        ''' <returns></returns>
        Public Shared Function GetItem(ByVal pBereichID As String, ByVal pItemID As String, _
                                       ByVal bOnlyAktive As Boolean, ByVal connectString As String) As Item
            ' Returns Nothing when no row matches, or when bOnlyAktive is set and the row lies
            ' outside its validity window. Otherwise it returns the first row that Items.Read
            ' loads, and Read already restricts rows to TYP='K' and the given BEREICH.
            Dim retItem As Item = Nothing
            Dim itmLst As New Items(pBereichID)
            Dim strBed As String
            Dim kc As New List(Of DataLayer.GetDataColumnResult)

            ' The ID goes in as a parameter and is bound to the @ID placeholder in the filter text
            ' below.
            kc.Add(DataLayer.GetDataColumn("ID", pItemID, False))
            ' Produces "Stamm.ID=@ID". Read appends it with AND after its own TYP and BEREICH
            ' conditions, so the filter must not start with WHERE.
            strBed = String.Format("{0}.ID=@ID", "Stamm")
            itmLst.Read(strBed, "", connectString, DataLayer.CollectKeyColumns(kc))

            If Not itmLst.List Is Nothing Then
                If itmLst.List.Count <> 0 Then
                    ' Only the first row is used when several match. Read sorts by ID when no sort
                    ' is given.
                    retItem = itmLst.List(0)

                    ' The item is dropped if GültigVon is after today or GültigBis is before
                    ' today. A GültigBis of yesterday drops it, while one equal to today keeps it,
                    ' because a date-only value and Date.Today are both midnight and the test is
                    ' strict.
                    If bOnlyAktive Then

                        Dim bMustBeDeleted As Boolean = False

                        ' Values that are not dates, such as an empty string or the "-" that Save
                        ' writes for an open bound, skip the test, so an open bound never rejects
                        ' the item.
                        If Validation.IsDate(retItem.GültigVon) Then
                            If CDate(retItem.GültigVon) > Date.Today Then
                                bMustBeDeleted = True
                            End If
                        End If

                        If Validation.IsDate(retItem.GültigBis) Then
                            If CDate(retItem.GültigBis) < Date.Today Then
                                bMustBeDeleted = True
                            End If
                        End If

                        If bMustBeDeleted Then
                            retItem = Nothing
                        End If
                    End If
                End If
            End If
            Return retItem
        End Function


        ''' <summary>
        ''' Returns the ID, BEZ and validity columns of the area's F and U accounts that are not
        ''' marked LC='J', sorted by ID. It then removes the rows that Validation.RecIsGültig
        ''' rejects. Returns Nothing when GetData does.
        ''' </summary>
        Public Shared Function LoadAbwesenheitskonten(ByVal pBereichID As String, ByVal connectString As String) As DataTable
            Dim dt As DataTable
            Dim sqlStr As String
            Dim dr As DataRow

            sqlStr = "Select ID, BEZ, GULTIGVON, GULTIGBIS"
            sqlStr &= " From Stamm"
            sqlStr &= " Where TYP='K'"
            ' The area value is placed into the SQL text itself, so no key columns are passed to
            ' GetData below.
            sqlStr &= String.Format(" And BEREICH='{0}'", pBereichID)
            sqlStr &= " And VCODE In ('F','U')"
            ' The LC<>'J' condition appears in most queries of this class and keeps rows with LC
            ' 'J' out of every result.
            sqlStr &= " And LC<>'J'"
            sqlStr &= " Order By ID"

            dt = DataLayer.GetData(sqlStr, Nothing, connectString, pt, "", Nothing)

            If Not dt Is Nothing Then

                ' löschen aller Datensätze, die nicht mehr gültig sind
                For Each dr In dt.Rows
                    ' Delete only marks the row, so the loop keeps walking the same collection.
                    ' AcceptChanges afterwards commits the marks and removes those rows, leaving
                    ' the caller only rows that passed the check.
                    If Not Validation.RecIsGültig(dr, True, String.Empty) Then dr.Delete()
                Next
                dt.AcceptChanges()

            End If
            Return dt
        End Function

        ''' <summary>
        ''' Asks Basis whether a Stamm row with type K and this ID exists in the area, passing an
        ''' empty exclude value. Copy and Rename use this to test the target ID.
        ''' </summary>
        Public Shared ReadOnly Property IsExisting(ByVal strID As String, ByVal bereichID As String, ByVal connectString As String) As Boolean
            Get
                Dim TypeIDToExclude As String = ""
                Dim bExisting As Boolean

                bExisting = Basis.IsExisting(Basis.typeOfKartei.Stamm, strID, TypeIDToExclude, connectString, "K", bereichID)

                Return bExisting
            End Get
        End Property

        ''' <summary>
        ''' Returns two strings: [0] a message for the user and [1] the system message from Save,
        ''' both empty on success. The steps run in order: check the inputs, refuse an existing
        ''' target, read the source, require exactly one match, then save it under the new ID.
        ''' </summary>
        Public Shared Function Copy(ByVal strID_OLD As String, ByVal strID_New As String, _
                                    ByVal bereichID As String, ByVal benutzerLogin As String, _
                                    ByVal connectString As String) As String()
            Dim bedStr As String
            Dim lst As Items
            Dim strResult(1) As String
            Dim mySubFacility As Item
            Dim msgStr As String
            Dim kc As New List(Of DataLayer.GetDataColumnResult)

            strResult(0) = String.Empty
            strResult(1) = String.Empty

            If strID_OLD.Length = 0 Then
                strResult(0) = "ID Leistungsart OLD nicht definiert."
                Return strResult
            End If

            If strID_New.Length = 0 Then
                strResult(0) = "ID Leistungsart NEW nicht definiert."
                Return strResult
            End If

            If bereichID.Length = 0 Then
                strResult(0) = "ID Bereich nicht definiert."
                Return strResult
            End If

            ' The target is checked before anything is read or written, so a copy never goes to an
            ' ID that already exists in the area.
            If IsExisting(strID_New, bereichID, connectString) Then
                strResult(0) = String.Format("Leistungsart '{0}' bereits vorhanden.", strID_New)
                Return strResult
            End If

            lst = New Items(bereichID)

            kc.Add(DataLayer.GetDataColumn("ID", strID_OLD, False))
            bedStr = "Stamm.ID=@ID"
            lst.Read(bedStr, "", connectString, DataLayer.CollectKeyColumns(kc))
            If lst.List Is Nothing Then
                strResult(0) = "iDataReader konnte nicht erstellt werden. Aktion abgebrochen."
                Return strResult
            End If
            ' A source ID that matches no row, or more than one, in this area gives the "not
            ' unique" message and nothing is saved.
            If lst.List.Count <> 1 Then
                strResult(0) = "Objekt nicht eindeutig. Aktion abgebrochen."
            Else
                mySubFacility = New Item(bereichID)
                ' The loaded item keeps every field of the source, including its BEREICH. Only the
                ' ID changes, so Save writes the same content under the new key.
                mySubFacility = lst.List(0)
                mySubFacility.ID = strID_New
                ' Save fills defaults for an empty BEZ, VCODE or KORE and rewrites the validity
                ' dates, so the copy can differ from the source in those normalised fields.
                msgStr = mySubFacility.Save(benutzerLogin, connectString)

                If msgStr.Length <> 0 Then
                    strResult(0) = "Leistungsart konnte nicht kopiert werden."
                    strResult(1) = msgStr
                End If
            End If
            Return strResult
        End Function

        ''' <summary>
        ''' True, wenn auf Konto gebucht werden darf
        ''' </summary>
        ''' <param name="strID"></param>
        ''' <param name="bereichID"></param>
        ''' <param name="connectString"></param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property IsAnwesenheitskonto(ByVal strID As String, _
                                                            ByVal bereichID As String, _
                                                            ByVal connectString As String) As Boolean
            Get
                Dim strVerrechnung As String

                strVerrechnung = GetValue("VCODE", strID, bereichID, connectString)
                strVerrechnung = strVerrechnung.ToUpper

                If strVerrechnung = "V" Or _
                    strVerrechnung = "P" Or _
                        strVerrechnung = "I" Then
                    Return True
                End If

                Return False
            End Get
        End Property

        Public Shared ReadOnly Property IsAbwesenheitskonto(ByVal strID As String, _
                                                             ByVal bereichID As String, _
                                                             ByVal connectString As String) As Boolean
            Get
                Dim strVerrechnung As String

                ' Like IsAnwesenheitskonto, this uppercases VCODE. F and U return True.
                strVerrechnung = GetValue("VCODE", strID, bereichID, connectString)
                strVerrechnung = strVerrechnung.ToUpper

                If strVerrechnung = "F" Or strVerrechnung = "U" Then
                    Return True
                End If

                If (strVerrechnung = "C" Or strVerrechnung = "B") AndAlso False Then
                    Return True
                End If

                Return False
            End Get
        End Property

        ''' <summary>
        ''' Builds a ready-to-use SQL IN list from the IDs of the area's F and U accounts. For IDs
        ''' 100 and 200 it returns "('100','200')". It returns an empty string when there are none
        ''' or the query returns Nothing, so callers must check for empty before using it.
        ''' </summary>
        Public Shared ReadOnly Property KontoAbsenzen(ByVal bereichID As String, ByVal connectString As String) As String
            Get
                Dim retStr As String = ""
                Dim dt As DataTable
                Dim dr As DataRow

                Dim tmpStr As String
                Dim sqlStr As String

                sqlStr = "SELECT ID FROM Stamm"
                sqlStr &= " WHERE TYP='K'"
                sqlStr &= String.Format(" And BEREICH='{0}'", bereichID)
                sqlStr &= " And VCODE In ('F','U')"
                sqlStr &= " And LC<>'J'"
                sqlStr &= " Order By ID"

                dt = DataLayer.GetData(sqlStr, Nothing, connectString, pt, "", Nothing)

                If Not dt Is Nothing Then
                    For Each dr In dt.Rows
                        tmpStr = Format.ToString(dr("ID"))
                        ' IDs that are empty after conversion are left out, so they never produce
                        ' '' entries in the list.
                        If tmpStr.Length <> 0 Then
                            retStr &= String.Format("'{0}',", tmpStr)
                        End If
                    Next

                    ' Strips the trailing comma and adds parentheses. "'100','200'," has 12
                    ' characters, and Substring(0, 11) keeps "'100','200'".
                    If retStr.Length <> 0 Then retStr = "(" & retStr.Substring(0, retStr.Length - 1) & ")"
                End If

                Return retStr
            End Get
        End Property

        Public Shared ReadOnly Property Bezeichnung(ByVal strID As String, _
                                                    ByVal bereichID As String, _
                                                    ByVal connectString As String) As String
            Get
                ' Returns the BEZ column through the shared GetValue lookup, so it is scoped to
                ' type K and the given area.
                Return GetValue("BEZ", strID, bereichID, connectString)
            End Get
        End Property

        Public Shared ReadOnly Property VerrechnungsCode(ByVal strID As String, _
                                                         ByVal bereichID As String, _
                                                         ByVal connectString As String) As String
            Get
                Dim strValue As String

                ' Uppercased like the classification properties, so callers can compare against
                ' the uppercase codes from GetLeistungsverrechnung.
                strValue = GetValue("VCODE", strID, bereichID, connectString)

                Return strValue.ToUpper
            End Get
        End Property

        Public Shared ReadOnly Property KoreKontierung(ByVal strID As String, _
                                                         ByVal bereichID As String, _
                                                         ByVal connectString As String) As String
            Get
                Dim strValue As String

                ' KORE is returned uppercased, matching the uppercased value that Item.Save
                ' stores.
                strValue = GetValue("KORE", strID, bereichID, connectString)

                Return strValue.ToUpper
            End Get
        End Property


        Public Shared ReadOnly Property KoreKonto(ByVal strID As String, _
                                                  ByVal bereichID As String, _
                                                  ByVal connectString As String) As String
            Get
                Dim strValue As String = ""

                ' KONTO, AUFTRAG and ME are returned exactly as stored, with no uppercasing.
                strValue = GetValue("KONTO", strID, bereichID, connectString)

                Return strValue
            End Get
        End Property

        Public Shared ReadOnly Property Auftrag(ByVal strID As String, ByVal bereichID As String, ByVal connectString As String) As String
            Get
                Dim strValue As String

                strValue = GetValue("AUFTRAG", strID, bereichID, connectString)

                Return strValue
            End Get
        End Property

        Public Shared ReadOnly Property Mengeneinheit(ByVal strID As String, ByVal bereichID As String, ByVal connectString As String) As String
            Get
                Dim strValue As String

                ' ME has no field in Item, so this property is how the unit is read in this class.
                strValue = GetValue("ME", strID, bereichID, connectString)

                Return strValue
            End Get
        End Property


        ''' <summary>
        ''' Every single-column property above goes through here. It asks Basis for one column of
        ''' the Stamm row with type K, this ID and this area, passing an empty exclude value.
        ''' </summary>
        Private Shared Function GetValue(ByVal strColumnBEZ As String, ByVal strID As String, ByVal bereichID As String, ByVal connectString As String) As String
            Dim typeOfKarteiToExclude As String = ""
            Dim strValue As String = ""

            strValue = Basis.GetValue(Basis.typeOfKartei.Stamm, strColumnBEZ, strID, typeOfKarteiToExclude, connectString, "K", bereichID)

            Return strValue
        End Function

        ''' <summary>
        ''' Löschen eines Leistungsarts
        ''' </summary>
        ''' <param name="bereichID"></param>
        ''' <param name="strID">ID der Position</param>
        ''' <returns>Result: Column 0 [0]=Meldungstext; [1]=System-Message</returns>
        ''' <remarks>Achtung: SYSTEM-Attribut wird nicht beachtet</remarks>
        Public Shared Function Delete(ByVal bereichID As String, ByVal strID As String, _
                                     ByVal connectString As String) As String()

            ' Returns [0] a user message and [1] the database message, both empty on success.
            ' Inputs are checked first, then references, and only then is the row deleted by its
            ' full key TYP, BEREICH and ID.
            Dim retStr(1) As String
            Dim strKeyCol() As String
            Dim strKeyVal() As String
            Dim dbResultDel As DataLayer.DbOperationResult

            retStr(0) = String.Empty
            retStr(1) = String.Empty

            If bereichID.Length = 0 Then
                retStr(0) = "BEREICH Leistungsart nicht definiert."
                Return retStr
            End If

            If strID.Length = 0 Then
                retStr(0) = "ID Leistungsart nicht definiert."
                Return retStr
            End If

            ' An account still referenced in Stunden, Buchung or ZeitKarte is never deleted, and
            ' the message names the ID.
            If HasReferenzItems(bereichID, strID, connectString) Then
                retStr(0) = "Auf Leistungsart " & strID & ""
                retStr(0) &= " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
                Return retStr
            End If

            ' The key names and key values are parallel arrays: index i of one pairs with index i
            ' of the other, matching Item.Save's key.
            ReDim strKeyCol(2)
            strKeyCol(0) = "TYP"
            strKeyCol(1) = "BEREICH"
            strKeyCol(2) = "ID"

            ReDim strKeyVal(2)
            strKeyVal(0) = "K"
            strKeyVal(1) = bereichID
            strKeyVal(2) = strID

            dbResultDel = DataLayer.DeleteRow("Stamm", strKeyCol, strKeyVal, connectString, pt)
            If dbResultDel.ErrorMessage.Length <> 0 Then
                retStr(0) = strID & " konnte in der Datenbank nicht gelöscht werden."
                retStr(1) = dbResultDel.ErrorMessage
            End If

            Return retStr
        End Function

        ''' <summary>
        ''' For each of the three tables that DbTableExists reports, this runs a TOP 1 query for a
        ''' row not marked LC='J'. It returns True at the first hit and False only after all three
        ''' have been checked.
        ''' </summary>
        Private Shared Function HasReferenzItems(ByVal bereichID As String, ByVal strID As String, ByVal connectString As String) As Boolean
            Dim tblArr() As String = {"Stunden", "Buchung", "ZeitKarte"}
            Dim i As Integer
            Dim isReferencedTo As Boolean
            Dim strSql As String
            Dim tmpRes As String
            ' These key columns supply @ID and @BEREICH. The ZeitKarte query uses only @ID.
            Dim keyColumns() As DataColumn = DataLayer.CollectDataColumns("Stamm", New String() {"ID", "BEREICH"}, New String() {strID, bereichID})

            For i = 0 To tblArr.Length - 1

                isReferencedTo = False

                If DataLayer.DbTableExists(tblArr(i), connectString, pt, "LC") Then
                    strSql = "SELECT TOP 1 LC FROM " & tblArr(i)

                    ' ZeitKarte is matched on ZEITART with no area condition, so a ZeitKarte row
                    ' with the same ID counts as a reference whatever its area. The other tables
                    ' are matched on KONTO within the area.
                    If tblArr(i) = "ZeitKarte" Then
                        strSql &= " WHERE ZEITART=@ID"
                    Else
                        strSql &= " WHERE KONTO=@ID"
                        strSql &= " AND BEREICH=@BEREICH"
                    End If
                    strSql &= " AND LC<>'J'"

                    tmpRes = DataLayer.GetSingleStringValue(strSql, keyColumns, connectString, pt, "", Nothing)
                    ' A non-empty LC value from the first matching row counts as a reference.
                    If tmpRes.Length <> 0 Then
                        isReferencedTo = True
                    End If
                End If

                If isReferencedTo Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' Moves every reference from the old ID to the new one, then renames the K row or, when
        ''' merging into an existing ID, deletes the old one. It returns the same two-message array
        ''' as Delete and stops at the first failed update, so later steps do not run.
        ''' </summary>
        Public Shared Function Rename(ByVal strBereichID As String, _
                                  ByVal strID_Old As String, _
                                  ByVal strID_New As String, _
                                  ByVal checkIfExisting As Boolean, _
                                  ByVal connectString As String) As String()

            Dim retStr(1) As String
            Dim dbResult As DataLayer.DbOperationResult
            Dim bExistsNew As Boolean
            Dim sqlStr As String
            Dim tblArr() As String = {"Stunden", "Buchung", "ZeitKarte"}
            Dim i As Integer

            retStr(0) = String.Empty
            retStr(1) = String.Empty

            If strBereichID.Length = 0 Then
                retStr(0) = "BEREICH Leistungsart nicht definiert"
                Return retStr
            End If

            If strID_Old.Length = 0 Then
                retStr(0) = "ID Leistungsart ALT nicht definiert"
                Return retStr
            End If

            If strID_New.Length = 0 Then
                retStr(0) = "ID Leistungsart NEU nicht definiert"
                Return retStr
            End If

            ' in der Kartei/Stamm können mehrere Datensätze mit der gleichen ID existieren
            ' wenn wir checkIfExisting() verneinen, müssen wir nur einen Datensatz updaten
            ' und andere löschen
            bExistsNew = True
            ' With checkIfExisting, an existing new ID aborts. Without it, an existing new ID
            ' means a merge: references to A move to the existing B, and A's own row is deleted
            ' instead of being renamed.
            If checkIfExisting Then
                If IsExisting(strID_New, strBereichID, connectString) Then
                    retStr(0) = "Leistungsart " & strID_New & " besteht bereits."
                    Return retStr
                End If
            Else
                If IsExisting(strID_New, strBereichID, connectString) Then
                    bExistsNew = False
                End If
            End If

            ' One parameter set serves every update below. Each statement uses the subset of
            ' @ID_NEW, @ID_OLD and @BEREICH that it names.
            Dim keyColumns() As DataColumn = DataLayer.CollectDataColumns("Stamm", New String() {"ID_NEW", "ID_OLD", "BEREICH"}, New String() {strID_New, strID_Old, strBereichID})
            For i = 0 To tblArr.Length - 1

                If DataLayer.DbTableExists(tblArr(i), connectString, pt, "LC") Then
                    sqlStr = "UPDATE " & tblArr(i)

                    ' As in HasReferenzItems, ZeitKarte is updated by ZEITART alone, across all
                    ' areas. Stunden and Buchung are limited to this area.
                    If tblArr(i) = "ZeitKarte" Then
                        sqlStr &= " SET ZEITART=@ID_NEW"
                        sqlStr &= " WHERE ZEITART=@ID_OLD"
                    Else
                        sqlStr &= " SET KONTO=@ID_NEW"
                        sqlStr &= " WHERE KONTO=@ID_OLD"
                        sqlStr &= " AND BEREICH=@BEREICH"
                    End If

                    dbResult = DataLayer.ExecuteSqlCommand(sqlStr, connectString, pt, keyColumns)
                    If dbResult.ErrorMessage.Length <> 0 Then
                        retStr(0) = "Rename: KONTO konnte in der Tabelle " & tblArr(i) & " nicht aktualisiert werden."
                        retStr(1) = dbResult.ErrorMessage
                        Return retStr
                    End If
                End If
            Next

            ' Each optional table is updated only if DbTableExists reports it. The Stamm updates
            ' further down run without that check.
            If DataLayer.DbTableExists("MyInternCode", connectString, pt, "LC") Then
                sqlStr = "UPDATE MyInternCode"
                sqlStr &= " SET OPTION1=@ID_NEW"
                sqlStr &= " WHERE OPTION1=@ID_OLD"
                sqlStr &= " AND GRUPPE='ABWCODE'"
                dbResult = DataLayer.ExecuteSqlCommand(sqlStr, connectString, pt, keyColumns)
                If dbResult.ErrorMessage.Length <> 0 Then
                    retStr(0) = "Rename: OPTION1 konnte in der Tabelle MyInternCode nicht aktualisiert werden."
                    retStr(1) = dbResult.ErrorMessage
                    Return retStr
                End If
            End If

            If DataLayer.DbTableExists("Bereich", connectString, pt, "LC") Then
                sqlStr = "UPDATE Bereich"
                sqlStr &= " SET KONTO3=@ID_NEW"
                sqlStr &= " WHERE KONTO3=@ID_OLD"
                sqlStr &= " AND ID=@BEREICH"
                ' Only the Bereich row whose ID is this area and whose MODUL is BAKO or PEKO has
                ' its KONTO3 moved.
                sqlStr &= " AND MODUL IN ('BAKO','PEKO')"
                dbResult = DataLayer.ExecuteSqlCommand(sqlStr, connectString, pt, keyColumns)
                If dbResult.ErrorMessage.Length <> 0 Then
                    retStr(0) = "Rename: KONTO3 konnte in der Tabelle Bereich nicht aktualisiert werden."
                    retStr(1) = dbResult.ErrorMessage
                    Return retStr
                End If
            End If

            If DataLayer.DbTableExists("Settings", connectString, pt, "LC") Then
                sqlStr = "Update Settings"
                sqlStr &= " Set WERT=@ID_NEW"
                sqlStr &= " Where WERT=@ID_OLD"
                sqlStr &= " And REGISTER='Favoriten'"
                sqlStr &= " And EINTRAG='StammK'"
                dbResult = DataLayer.ExecuteSqlCommand(sqlStr, connectString, pt, keyColumns)
                If dbResult.ErrorMessage.Length <> 0 Then
                    retStr(0) = "Rename: WERT konnte in der Tabelle Settings nicht aktualisiert werden."
                    retStr(1) = dbResult.ErrorMessage
                    Return retStr
                End If
            End If

            ' Gruppe-1 anpassen
            sqlStr = "Update Stamm"
            sqlStr &= " Set GRUPPE1=@ID_NEW"
            sqlStr &= " Where GRUPPE1=@ID_OLD"
            ' GRUPPE1 is moved on Stamm rows of types E, N, G and D without an area condition, so
            ' those rows in any area that point at the old ID follow the rename.
            sqlStr &= " And TYP In ('E','N','G','D')"

            dbResult = DataLayer.ExecuteSqlCommand(sqlStr, connectString, pt, keyColumns)
            If dbResult.ErrorMessage.Length <> 0 Then
                retStr(0) = "Rename: GRUPPE1 konnte in der Tabelle Stamm nicht aktualisiert werden."
                retStr(1) = dbResult.ErrorMessage
                Return retStr
            End If

            ' The row is renamed in place when the new ID is free. The key conditions keep the
            ' rename to the old account's own K row in this area.
            If bExistsNew = True Then

                sqlStr = "Update Stamm"
                sqlStr &= " Set ID=@ID_NEW"
                sqlStr &= " Where ID=@ID_OLD"
                sqlStr &= " And BEREICH=@BEREICH"
                sqlStr &= " And TYP='K'"
                dbResult = DataLayer.ExecuteSqlCommand(sqlStr, connectString, pt, keyColumns)
                If dbResult.ErrorMessage.Length <> 0 Then
                    retStr(0) = "Rename: ID konnte in der Tabelle Stamm nicht aktualisiert werden."
                    retStr(1) = dbResult.ErrorMessage
                End If
            Else
                ' hier muss die Leistungsart gelöscht werden
                retStr = Delete(strBereichID, strID_Old, connectString)
            End If

            Return retStr
        End Function

        ''' <summary>
        ''' Setzt die Lohnarten bei allen Verrechneten Leistungen (VCODE In ('V','P','I'))
        ''' </summary>
        ''' <param name="bereichID">Bereich</param>
        ''' <param name="lohnArtToSet">zu setzende Lohnart</param>
        ''' <returns>Errormessage (leer, wenn kein Fehler)</returns>
        ''' <remarks></remarks>
        Public Shared Function SetStandardLohnart(ByVal bereichID As String, ByVal lohnArtToSet As String, ByVal areaID As String, ByVal connectString As String) As String
            Dim dbResult As DataLayer.DbOperationResult
            Dim sqlStr As String
            Dim kc As New List(Of DataLayer.GetDataColumnResult)

            kc.Add(DataLayer.GetDataColumn("LOHNKTO", lohnArtToSet, False))
            kc.Add(DataLayer.GetDataColumn("BEREICH", bereichID, False))
            kc.Add(DataLayer.GetDataColumn("AREAID", areaID, False))
            sqlStr = "Update Stamm"
            sqlStr &= " Set LOHNKTO=@LOHNKTO"
            sqlStr &= " Where TYP='K'"
            sqlStr &= " And BEREICH=@BEREICH"
            sqlStr &= " And VCODE In ('V', 'P', 'I')"
            sqlStr &= " And AREAID=@AREAID"
            sqlStr &= " And LC<>'J'"

            dbResult = DataLayer.ExecuteSqlCommand(sqlStr, connectString, pt, DataLayer.CollectKeyColumns(kc))

            Return dbResult.ErrorMessage
        End Function

        ''' <summary>
        ''' Checks each account of the area and AREAID that has a non-empty KONTO. It needs a group
        ''' row whose TYP equals the account's KORE and whose ID equals its KONTO. An account with
        ''' KORE 'S' and KONTO 4000 passes only if an S row with ID 4000 exists. The result lists
        ''' failing IDs, or is empty.
        ''' </summary>
        Public Shared Function CheckKontierungKore(ByVal bereichID As String, ByVal areaID As String, ByVal connectString As String) As String
            Dim resStr As String
            Dim gruppenDt As DataTable
            Dim zeitartenDt As DataTable
            Dim sqlStr As String
            Dim errStr As String
            Dim dr As DataRow
            Dim keyColumns() As DataColumn = DataLayer.CollectDataColumns("Stamm", New String() {"BEREICH", "AREAID"}, New String() {bereichID, areaID})

            ' Group rows are filtered by AREAID only, not by BEREICH, so S and T rows of every
            ' area under that AREAID are candidates.
            sqlStr = "Select TYP, ID From Stamm"
            sqlStr &= " Where TYP In ('S','T')"
            sqlStr &= " And AREAID=@AREAID"
            sqlStr &= " And LC<>'J'"
            sqlStr &= " Order By ID"
            gruppenDt = DataLayer.GetData(sqlStr, keyColumns, connectString, pt, "", Nothing)

            resStr = String.Empty

            sqlStr = "Select ID, KORE, KONTO From Stamm"
            sqlStr &= " Where TYP='K'"
            sqlStr &= " And BEREICH=@BEREICH"
            sqlStr &= " And AREAID=@AREAID"
            sqlStr &= " And LC<>'J'"
            sqlStr &= " Order By ID"

            zeitartenDt = DataLayer.GetData(sqlStr, keyColumns, connectString, pt, "", Nothing)

            If Not zeitartenDt Is Nothing Then

                errStr = String.Empty

                For Each dr In zeitartenDt.Rows
                    Dim filterExpr As String
                    Dim korePatt As String = Format.ToString(dr("KORE"))
                    Dim konto As String = Format.ToString(dr("KONTO"))
                    Dim drArr() As DataRow

                    ' Accounts with an empty KONTO are not checked. If the group query returned
                    ' Nothing, no account is reported.
                    If konto.Length <> 0 And gruppenDt IsNot Nothing Then
                        ' Because KORE becomes the TYP filter, an account with a KONTO and a KORE
                        ' other than S or T, such as N, never finds a group row and is always
                        ' reported.
                        filterExpr = String.Format("TYP='{0}'", korePatt)
                        filterExpr &= String.Format(" And ID='{0}'", konto)
                        drArr = gruppenDt.Select(filterExpr)

                        If drArr.Length = 0 Then
                            errStr &= Format.ToString(dr("ID")) & ", "
                        End If
                    End If
                Next

                If errStr.Length <> 0 Then
                    ' Removes the final ", " so that "100, 200, " becomes "100, 200" before the
                    ' heading line is added in front.
                    errStr = errStr.Substring(0, errStr.Length - 2)
                    errStr = "Fehlerhafte Leistungsarten:" & Environment.NewLine & errStr

                    resStr = errStr
                End If
            End If
            Return resStr
        End Function


#Region "Lokale Klasse Item, Items und ItemsCollection"

        ''' <summary>
        ''' Holds one K row in memory. It is created either with just an area, for a new row, or
        ''' from a DataRow loaded by Items.Read, and Save writes it back under the key TYP 'K',
        ''' BEREICH and ID.
        ''' </summary>
        Public Class Item
            Private _bereich As String = String.Empty
            ' enthält Code
            Private _id As String = String.Empty
            Private _bez As String = String.Empty
            ' Verrechnet auf Auftrag
            Private _auftrag As String = String.Empty
            Private _fibuKonto As String = String.Empty
            Private _taxID As String = String.Empty
            Private _lohnKonto As String = String.Empty
            Private _verrechnung As String = String.Empty
            ' wenn True, kann auf der Stempelarbeit dieser Leistungsart abgegeben werden
            Private _istZeitart As Boolean = False
            Private _kontoGruppe As String = String.Empty
            Private _zeitGruppe As String = String.Empty
            ' wenn J, muss für diese Leistungsart auch eine Kostenstelle angegeben werden
            Private _korePflichtig As String = String.Empty
            ' wird bei korePflichtig als Default nachgeführt
            Private _koreKonto As String = String.Empty
            ''' <summary>
            ''' The weighting is 1 on new items, and CollectData also falls back to 1 when VSATZ is
            ''' not a Single.
            ''' </summary>
            Private _verrechnungsSatz As Single = 1
            Private _gültigVon As String = String.Empty
            Private _gültigBis As String = String.Empty
            ''' <summary>
            ''' These are set only by CollectData, so they stay Nothing on an item built with the
            ''' area constructor. Save does not write them and passes the user to UpdateRow instead.
            ''' </summary>
            Private _mutiertAm As String
            Private _mutiertDurch As String

            ''' <summary>
            ''' Code-Bezeichnung
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property ID() As String
                Get
                    Return _id
                End Get
                Set(ByVal Value As String)
                    _id = Value
                End Set
            End Property

            Public Property Bezeichnung() As String
                Get
                    Return _bez
                End Get
                Set(ByVal Value As String)
                    _bez = Value
                End Set
            End Property

            Public Property BereichID() As String
                Get
                    Return _bereich
                End Get
                Set(ByVal Value As String)
                    _bereich = Value
                End Set
            End Property

            Public Property AuftragID() As String
                Get
                    Return _auftrag
                End Get
                Set(ByVal Value As String)
                    _auftrag = Value
                End Set
            End Property

            Public Property VerrechnungsCode() As String
                Get
                    Return _verrechnung
                End Get
                Set(ByVal value As String)
                    _verrechnung = value
                End Set
            End Property

            Public Property KorePflichtig() As String
                Get
                    Return _korePflichtig
                End Get
                Set(ByVal value As String)
                    _korePflichtig = value
                End Set
            End Property

            Public Property KoreKonto() As String
                Get
                    Return _koreKonto
                End Get
                Set(ByVal Value As String)
                    _koreKonto = Value
                End Set
            End Property

            Public Property FiBuKonto() As String
                Get
                    Return _fibuKonto
                End Get
                Set(ByVal value As String)
                    _fibuKonto = value
                End Set
            End Property

            Public Property TaxID() As String
                Get
                    Return _taxID
                End Get
                Set(ByVal value As String)
                    _taxID = value
                End Set
            End Property


            Public Property Lohnart() As String
                Get
                    Return _lohnKonto
                End Get
                Set(ByVal Value As String)
                    _lohnKonto = Value
                End Set
            End Property

            Public Property IstZeitart() As Boolean
                Get
                    Return _istZeitart
                End Get
                Set(ByVal Value As Boolean)
                    _istZeitart = Value
                End Set
            End Property

            Public Property KontoGruppe() As String
                Get
                    Return _kontoGruppe
                End Get
                Set(ByVal Value As String)
                    _kontoGruppe = Value
                End Set
            End Property

            Public Property ZeitGruppe() As String
                Get
                    Return _zeitGruppe
                End Get
                Set(ByVal Value As String)
                    _zeitGruppe = Value
                End Set
            End Property

            Public Property Verrechnungssatz() As Single
                Get
                    Return _verrechnungsSatz
                End Get
                Set(ByVal Value As Single)
                    _verrechnungsSatz = Value
                End Set
            End Property

            Public Property GültigVon() As String
                Get
                    Return _gültigVon
                End Get
                Set(ByVal Value As String)
                    _gültigVon = Value
                End Set
            End Property

            Public Property GültigBis() As String
                Get
                    Return _gültigBis
                End Get
                Set(ByVal Value As String)
                    _gültigBis = Value
                End Set
            End Property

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
            ''' Only the area is set. Save still refuses the item until an ID is assigned.
            ''' </summary>
            Public Sub New(ByVal bereichID As String)
                _bereich = bereichID
            End Sub

            ''' <summary>
            ''' The row must contain every column that CollectData reads. Items.Read selects all
            ''' columns of Stamm, so rows it supplies meet this.
            ''' </summary>
            Public Sub New(ByVal dr As DataRow)
                CollectData(dr)
            End Sub

            Private Sub CollectData(ByVal dr As DataRow)
                _id = Format.ToString(dr("ID"))
                _bez = Format.ToString(dr("BEZ"))
                _bereich = Format.ToString(dr("BEREICH"))
                _gültigVon = Format.ToString(dr("GULTIGVON"))
                _gültigBis = Format.ToString(dr("GULTIGBIS"))
                _fibuKonto = Format.ToString(dr("FIBUKTO"))
                _taxID = Format.ToString(dr("TAXID"))
                _lohnKonto = Format.ToString(dr("LOHNKTO"))
                _verrechnung = Format.ToString(dr("VCODE"))
                _korePflichtig = Format.ToString(dr("KORE"))
                _koreKonto = Format.ToString(dr("KONTO"))
                _auftrag = Format.ToString(dr("AUFTRAG"))
                _kontoGruppe = Format.ToString(dr("GRUPPE1"))
                _zeitGruppe = Format.ToString(dr("GRUPPE2"))

                ' STATUS is compared as text with the StatusCd.Zeitart number. Any other value,
                ' including empty, leaves IstZeitart False.
                If Format.ToString(dr("STATUS")) = CType(StatusCd.Zeitart, Integer).ToString Then
                    _istZeitart = True
                End If

                Verrechnungssatz = 1
                ' The stored weighting replaces the default 1 only when Validation.IsSingle
                ' accepts VSATZ.
                If Validation.IsSingle(dr("VSATZ")) Then
                    _verrechnungsSatz = CType(dr("VSATZ"), Single)
                End If

                _mutiertAm = Format.ToString(dr("MDATUM"))
                _mutiertDurch = Format.ToString(dr("BENUTZER"))
            End Sub

            ''' <summary>
            ''' Returns an error text, empty on success, which Copy tests by length. Before writing
            ''' it checks BEREICH and ID, fills defaults for BEZ, VCODE and KORE, normalises both
            ''' dates, and then writes all 14 columns through UpdateRow under the key TYP 'K',
            ''' BEREICH and ID.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
                Dim dbResult As DataLayer.DbOperationResult
                Dim colName(13) As String
                Dim colValue(13) As String
                Dim keyColumnNames(2) As String
                Dim keyColumnValues(2) As String

                ' Prüfen, ob abspeicherfähig

                If _bereich.Length = 0 Then
                    Return "BEREICH nicht definiert"
                End If

                If _id.Length = 0 Then
                    Return "ID nicht definiert"
                End If

                ' The defaults are written into the item's own fields, so after Save an item with
                ' ID 100 and no name shows Bezeichnung 100 and VerrechnungsCode P.
                If _bez.Length = 0 Then
                    _bez = _id
                End If

                If _verrechnung.Length = 0 Then
                    _verrechnung = "P"
                End If

                If _korePflichtig.Length = 0 Then
                    _korePflichtig = "N"
                End If

                ' A value that IsDate accepts is rewritten as two-digit day, two-digit month and
                ' four-digit year with dots. Anything else becomes "-", which GetItem's IsDate
                ' checks skip, so that bound stays open.
                If Not Validation.IsDate(_gültigVon) Then
                    _gültigVon = "-"
                Else
                    _gültigVon = Convert.ToDateTime(_gültigVon).ToString("dd.MM.yyyy")
                End If

                If Not Validation.IsDate(_gültigBis) Then
                    _gültigBis = "-"
                Else
                    _gültigBis = Convert.ToDateTime(_gültigBis).ToString("dd.MM.yyyy")
                End If

                ' Key setzen
                keyColumnNames(0) = DefTbl.TYP
                keyColumnNames(1) = DefTbl.BEREICH
                keyColumnNames(2) = DefTbl.ID
                keyColumnValues(0) = "K"
                keyColumnValues(1) = _bereich
                keyColumnValues(2) = _id

                ' ColumnNamen setzen
                colName(0) = DefTbl.BEZ
                colName(1) = DefTbl.FibuKonto
                colName(2) = DefTbl.Verrechnung
                colName(3) = DefTbl.Gewichtung
                colName(4) = DefTbl.Kontogruppe
                colName(5) = DefTbl.Zeitgruppe
                colName(6) = DefTbl.TAXID
                colName(7) = DefTbl.KorePflichtig
                colName(8) = DefTbl.KoreKonto
                colName(9) = DefTbl.Auftrag
                colName(10) = DefTbl.Lohnart
                colName(11) = DefTbl.GültigAb
                colName(12) = DefTbl.GültigBis
                colName(13) = DefTbl.STATUS

                ' ColumnWerte setzen
                colValue(0) = _bez
                colValue(1) = _fibuKonto
                colValue(2) = _verrechnung.ToUpper
                ' The weighting is turned into text with Single.ToString, which uses the current
                ' culture's number format.
                colValue(3) = _verrechnungsSatz.ToString
                colValue(4) = _kontoGruppe
                colValue(5) = _zeitGruppe
                colValue(6) = _taxID
                colValue(7) = _korePflichtig.ToUpper
                colValue(8) = _koreKonto
                colValue(9) = _auftrag
                colValue(10) = _lohnKonto
                colValue(11) = _gültigVon
                colValue(12) = _gültigBis
                ' STATUS is always written, as "0" or as the Zeitart number, so Save replaces any
                ' other STATUS value that was stored.
                colValue(13) = "0"

                If _istZeitart Then
                    colValue(13) = CType(StatusCd.Zeitart, Integer).ToString
                End If

                dbResult = DataLayer.UpdateRow("Stamm", keyColumnNames, keyColumnValues, colName, colValue, benutzerID, connectString, pt, False, False)

                Return dbResult.ErrorMessage
            End Function
        End Class

        ''' <summary>
        ''' Loads the K rows of one area into an ItemsCollection. The area is fixed in the
        ''' constructor and added to every query by Read.
        ''' </summary>
        Public Class Items
            Private _bereichID As String
            ''' <summary>
            ''' Read appends to this collection without clearing it, so calling Read twice on the
            ''' same Items object adds the rows twice.
            ''' </summary>
            Private _items As New ItemsCollection

            Public Property List() As ItemsCollection
                Get
                    Return _items
                End Get
                Set(ByVal Value As ItemsCollection)
                    _items = Value
                End Set
            End Property

            Public Sub New(ByVal bereichID As String)
                _bereichID = bereichID
            End Sub

            ''' <summary>
            ''' Daten lesen und DataReader zurückgeben
            ''' </summary>
            ''' <param name="filterExpression">Where-Bedingung</param>
            ''' <param name="sortExpression">Sortierreihenfolge</param>
            ''' <param name="keyColumns">Werte der Platzhalter (@Spaltenname) in filterExpression</param>
            ''' <remarks>Sortierreihenfolge muss in filterExpression aufgenommen werden
            ''' soll sie sich auf einen JOIN-Table beziehen</remarks>
            Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String, Optional ByVal keyColumns() As DataColumn = Nothing)
                Dim dt As DataTable
                Dim strOrderBy As String = sortExpression
                Dim strFrom As String
                Dim dr As DataRow
                Dim newItem As Item

                ' With no sort given, rows come back ordered by ID, which GetItem's first-row
                ' choice relies on.
                If strOrderBy.Length = 0 Then
                    strOrderBy = "ID"
                End If

                ' All columns are selected so that Item can read every field. The base conditions
                ' TYP='K' and the area always apply, and a filterExpression is added with AND, so
                ' it must be a bare condition whose @ placeholders match keyColumns.
                strFrom = "SELECT * FROM Stamm"
                strFrom &= " WHERE TYP='K'"
                strFrom &= String.Format(" AND BEREICH='{0}'", _bereichID)

                If filterExpression.Length <> 0 Then
                    strFrom &= " AND " & filterExpression
                End If

                If strOrderBy.Length <> 0 Then
                    strFrom &= " ORDER BY " & strOrderBy
                End If

                dt = DataLayer.GetData(strFrom, keyColumns, connectString, pt, "", Nothing)

                If Not dt Is Nothing Then

                    For Each dr In dt.Rows
                        newItem = New Item(dr)
                        ' Each row becomes a new Item and is added through ItemsCollection.Add.
                        List.Add(newItem)
                    Next
                End If

            End Sub
        End Class

        ''' <summary>
        ''' A typed list of Item on top of CollectionBase. Add is Friend, so only this assembly can
        ''' add items, while the indexer lets any caller read or replace entries.
        ''' </summary>
        Public Class ItemsCollection
            Inherits CollectionBase

            Default Public Property Item(ByVal index As Integer) As Item
                Get
                    ' The stored object is cast back to Item. Add and the setter accept only Item,
                    ' so the cast matches every stored entry.
                    Return CType(List(index), Item)
                End Get
                Set(ByVal value As Item)
                    List(index) = value
                End Set
            End Property

            Friend Function Add(ByVal value As Item) As Integer
                Return List.Add(value)
            End Function
        End Class

#End Region

    End Class
End Namespace
