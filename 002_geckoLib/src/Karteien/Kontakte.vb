' Reads, formats, saves and deletes contact rows of the AdrKontakt table, each identified by the
' key ID, ID2 and GRUPPE. The read members build SQL text by concatenation, quote caller values
' with SqlText, fetch rows through DataLayer and pass the fields to FormatAdresse, which produces
' a one-line, long postal or short postal layout. Writes go through Item.Save and Delete. When the
' affected row is in group P, both then rewrite the POSTADR column of the Adresse table through
' UpdatePostAdresse, so that column follows the contact row. DefTbl and Gruppe supply the column
' names and group codes that the SQL, the row indexers and the key arrays use.
Imports gecko.runtime

Namespace Karteien
Public Class Kontakte
    ''' <summary>
    ''' Table name used by HasPostAdresse, Delete and Item.Save for DataLayer row operations. The
    ''' SELECT statements spell AdrKontakt literally, so a rename has to change both.
    ''' </summary>
    Private Const cTableName As String = "AdrKontakt"
    ''' <summary>
    ''' ID2 value that HasPostAdresse looks for together with group P.
    ''' </summary>
    Public Const ID2_Postadresse As String = "Postadresse"
    ''' <summary>
    ''' Provider type passed to every DataLayer call in this class.
    ''' </summary>
    Private Shared pt As gecko.runtime.DataLayer.ProviderType = DataLayer.ProviderType.SqlServer
#Region " Properties and Methods "
    ''' <summary>
    ''' Formats a contact from an already loaded table, such as the one GetAdressen returns for an
    ''' empty ID, which holds exactly the columns read here. Returns "" when dt is Nothing or no row
    ''' matches, and only the first matching row is used.
    ''' </summary>
    Public Shared ReadOnly Property Zusatzadresse(ByVal adressID As String, ByVal dt As DataTable) As String
        Get
            Dim strA As String = ""
            If Not dt Is Nothing Then
                Dim sfilter As String = "ID='" & adressID & "'"
                Dim rows() As DataRow = dt.Select(sfilter)
                If rows.Length <> 0 Then
                    Dim r As DataRow = rows(0)
                    Dim strAnrede As String = Format.ToString(r(DefTbl.ANREDE))
                    Dim strVorname As String = Format.ToString(r(DefTbl.VORNAME))
                    Dim strName As String = Format.ToString(r(DefTbl.BEZ))
                    Dim strZusatz As String = Format.ToString(r(DefTbl.ZUSATZ))
                    Dim strStrasse As String = Format.ToString(r(DefTbl.STRASSE))
                    Dim strPLZ As String = Format.ToString(r(DefTbl.PLZ))
                    Dim strOrtschaft As String = Format.ToString(r(DefTbl.ORT))
                    ' The two False flags select the single-line layout "Vorname Name, Zusatz,
                    ' Strasse, PLZ Ort"; that layout ignores Anrede.
                    strA = Kontakte.FormatAdresse(strAnrede, strVorname, strName, strZusatz, strStrasse, strPLZ, strOrtschaft, False, False)
                End If
            End If
            Return (strA)
        End Get
    End Property
    ''' <summary>
    ''' Database variant that reads only street, PLZ and ORT of the group P row, excluding rows with
    ''' LC 'J'. It returns Nothing for an empty ID but "" when no row is found.
    ''' </summary>
    Public Shared ReadOnly Property Zusatzadresse(ByVal adressID As String, ByVal connectString As String) As String
        Get
            If adressID.Length = 0 Then Return (Nothing)
            Dim sqlSelect As String = "SELECT "
            sqlSelect &= "AdrKontakt.STRASSE"
            sqlSelect &= ", AdrKontakt.PLZ"
            sqlSelect &= ", AdrKontakt.ORT"
            sqlSelect &= " FROM AdrKontakt"
            sqlSelect &= " WHERE AdrKontakt.ID='" & SqlText(adressID) & "'"
            sqlSelect &= " AND AdrKontakt.GRUPPE='P'"
            sqlSelect &= " AND AdrKontakt.LC<>'J'"
            Dim strA As String = ""
            Dim rw As DataRow = DataLayer.GetDataRow(sqlSelect, Nothing, connectString, pt, True, "", Nothing)
            If Not rw Is Nothing Then
                Dim sStr As String = Format.ToString(rw(DefTbl.STRASSE))
                ' Each part adds its own separator only when it is present, e.g. "Hauptstrasse 5",
                ' "3000", "Bern" gives "Hauptstrasse 5, 3000 Bern", and an empty street gives
                ' "3000 Bern". An empty ORT leaves a trailing space after PLZ.
                If sStr.Length <> 0 Then strA &= sStr & ", "
                sStr = Format.ToString(rw(DefTbl.PLZ))
                If sStr.Length <> 0 Then strA &= sStr & " "
                sStr = Format.ToString(rw(DefTbl.ORT))
                If sStr.Length <> 0 Then strA &= sStr
            End If
            Return (strA)
        End Get
    End Property
    ''' <summary>
    ''' With an empty ID it lists every group P contact using the columns the DataTable overload of
    ''' Zusatzadresse reads. Otherwise it returns all columns of the rows with that ID in any group.
    ''' </summary>
    Public Shared Function GetAdressen(ByVal pAdressID As String, ByVal connectString As String) As DataTable
        Dim strSql As String
        If pAdressID.Length = 0 Then
            strSql = "SELECT "
            strSql &= "ID"
            strSql &= ", BEZ"
            strSql &= ", VORNAME"
            strSql &= ", ZUSATZ"
            strSql &= ", STRASSE"
            strSql &= ", PLZ"
            strSql &= ", ORT"
            strSql &= ", ANREDE"
        Else
            strSql = "SELECT *"
        End If
        strSql &= " FROM AdrKontakt"
        If pAdressID.Length = 0 Then
            strSql &= " WHERE GRUPPE='P'"
        Else : strSql &= " WHERE ID='" & SqlText(pAdressID) & "'"
        End If
        ' This AND is appended after either WHERE branch, so both branches must end in a WHERE
        ' clause.
        strSql &= " AND LC<>'J'"
        Return (DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing))
    End Function
    ''' <summary>
    ''' GRUPPE is not filtered, so if the same ID and ID2 exist in several groups, more than one row
    ''' comes back.
    ''' </summary>
    Public Shared Function GetAdresse(ByVal pAdressID As String, ByVal pKontaktID As String, ByVal connectString As String) As DataTable
        Dim strSql As String = "SELECT * FROM AdrKontakt"
        strSql &= " WHERE ID='" & SqlText(pAdressID) & "'"
        strSql &= " AND ID2='" & SqlText(pKontaktID) & "'"
        strSql &= " AND LC<>'J'"
        Return (DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing))
    End Function
    ''' <summary>
    ''' Short postal one-liner, e.g. "Frau E. Beispiel, Weg 2, 3000 Bern". The salutation line in
    ''' element 1 is discarded.
    ''' </summary>
    Public Shared ReadOnly Property PostAdresseShort(ByVal adressID As String, ByVal pParams As Mandant.CurrentParameter, ByVal connectString As String) As String
        Get
            Dim PostAdr As String() = Kontakte.GetPostAdresse(adressID, "", True, True, pParams, connectString)
            Return (PostAdr(0))
        End Get
    End Property
    ''' <summary>
    ''' Element 0 is the formatted address and element 1 is the salutation line built by
    ''' Adresse.SetAnredezeile.
    ''' </summary>
    Public Shared ReadOnly Property PostAdresse(ByVal adressID As String, ByVal pAdressRefID As String, ByVal formatAsPostal As Boolean, ByVal pParams As Mandant.CurrentParameter, ByVal connectString As String) As String()
        Get
            Dim PostAdr As String() = Kontakte.GetPostAdresse(adressID, pAdressRefID, formatAsPostal, False, pParams, connectString)
            Return (PostAdr)
        End Get
    End Property
    ''' <summary>
    ''' Both elements stay "" for an empty ID or when no group P row is found. With a reference ID,
    ''' both IDs are fetched in one query, and the row of pAdressID is preferred over the reference
    ''' row.
    ''' </summary>
    Private Shared ReadOnly Property GetPostAdresse(ByVal pAdressID As String, ByVal pAdressRefID As String, ByVal formatAsPostal As Boolean,
                                                    ByVal formatPostalShort As Boolean,
                                                    ByVal pParams As Mandant.CurrentParameter, ByVal connectString As String) As String()
        Get
            ' strA(1) declares two elements, indices 0 and 1. strL is assigned but never read.
            Dim strA(1), strL As String
            strA(0) = ""
            strA(1) = ""
            ' Length is read on both ID arguments, so passing Nothing for either raises an
            ' exception; callers pass "" instead.
            If pAdressID.Length = 0 Then Return (strA)
            strL = ""
            Dim sqlSelect As String = "SELECT ID"
            sqlSelect &= ", BEZ"
            sqlSelect &= ", VORNAME"
            sqlSelect &= ", ZUSATZ"
            sqlSelect &= ", STRASSE"
            sqlSelect &= ", PLZ"
            sqlSelect &= ", ORT"
            sqlSelect &= ", ANREDE"
            sqlSelect &= " FROM AdrKontakt"
            sqlSelect &= " WHERE GRUPPE='P'"
            If pAdressRefID.Length = 0 Then
                sqlSelect &= " AND ID='" & SqlText(pAdressID) & "'"
            Else : sqlSelect &= " AND ID IN ('" & SqlText(pAdressID) & "','" & SqlText(pAdressRefID) & "')"
            End If
            Dim rw As DataRow = Nothing
            If pAdressRefID.Length = 0 Then
                ' Without a reference ID, the single row comes from GetDataRow.
                rw = DataLayer.GetDataRow(sqlSelect, Nothing, connectString, pt, False, "", Nothing)
            Else
                Dim dt As DataTable = DataLayer.GetData(sqlSelect, Nothing, connectString, pt, "", Nothing)
                If Not dt Is Nothing Then
                    ' A single row is taken as it is, even when it is the reference row. So the
                    ' reference address stands in when pAdressID has no group P row.
                    If dt.Rows.Count = 1 Then
                        rw = dt.Rows(0)
                    Else
                        For Each r As DataRow In dt.Rows
                            rw = r
                            Dim sID As String = Format.ToString(r(DefTbl.ID))
                            ' Exit For leaves rw on the row of pAdressID. If no row matches, rw
                            ' keeps the last row visited, and if there are no rows it stays
                            ' Nothing.
                            If sID = pAdressID Then Exit For
                        Next
                    End If
                End If
            End If
            If Not rw Is Nothing Then
                Dim strAnrede As String = Format.ToString(rw(DefTbl.ANREDE))
                Dim strVorname As String = Format.ToString(rw(DefTbl.VORNAME))
                Dim strName As String = Format.ToString(rw(DefTbl.BEZ))
                Dim strZusatz As String = Format.ToString(rw(DefTbl.ZUSATZ))
                Dim strStrasse As String = Format.ToString(rw(DefTbl.STRASSE))
                Dim strPLZ As String = Format.ToString(rw(DefTbl.PLZ))
                Dim strOrtschaft As String = Format.ToString(rw(DefTbl.ORT))
                strA(0) = Kontakte.FormatAdresse(strAnrede, strVorname, strName, strZusatz, strStrasse, strPLZ, strOrtschaft, formatAsPostal, formatPostalShort)
                ' Only Anrede and BEZ go into the salutation line; Vorname is not passed.
                strA(1) = Adresse.SetAnredezeile(strAnrede, strName, "", pParams, "")
            End If
            Return (strA)
        End Get
    End Property
    ''' <summary>
    ''' formatPostalShort matters only when formatAsPostal is True. In every layout each part is
    ''' appended only when it is non-empty, and the separators are attached to the parts that are
    ''' present.
    ''' </summary>
    Private Shared Function FormatAdresse(ByVal strAnrede As String, ByVal strVorname As String, ByVal strName As String, ByVal strZusatz As String,
                                         ByVal strStrasse As String, ByVal strPLZ As String, ByVal strOrtschaft As String, ByVal formatAsPostal As Boolean,
                                         ByVal formatPostalShort As Boolean) As String
        Dim strA As String = ""
        If formatAsPostal Then
            ' The short postal layout leaves out Zusatz. Example: "Frau", "E.", "Beispiel", street
            ' "Weg 2", PLZ "3000", ORT "Bern" gives "Frau E. Beispiel, Weg 2, 3000 Bern".
            If formatPostalShort Then
                If strAnrede.Length <> 0 Then
                    strA &= strAnrede & " "
                End If
                If strVorname.Length <> 0 Then
                    strA &= strVorname & " "
                End If
                If strName.Length <> 0 Then
                    ' If Name is empty but Vorname is not, the space after Vorname stays before
                    ' the next comma.
                    strA &= strName
                End If
                If strStrasse.Length <> 0 Then
                    strA &= ", " & strStrasse
                End If
                If strPLZ.Length <> 0 Then
                    ' A PLZ with an empty ORT leaves a trailing space.
                    strA &= ", " & strPLZ & " " & strOrtschaft
                ElseIf strOrtschaft.Length <> 0 Then
                    strA &= ", " & strOrtschaft
                End If
            Else
                ' Chr(11) is the vertical tab character, used here as the line separator of the
                ' long postal layout, and Vorname and Name share a line. The example above gives
                ' "Frau" VT "E. Beispiel" VT "Weg 2" VT "3000 Bern".
                Dim strCR As String = Chr(11)
                If strAnrede.Length <> 0 Then
                    strA &= strAnrede & strCR
                End If
                If strVorname.Length <> 0 Then
                    strA &= strVorname & " "
                End If
                If strName.Length <> 0 Then
                    strA &= strName & strCR
                End If
                If strZusatz.Length <> 0 Then
                    strA &= strZusatz & strCR
                End If
                If strStrasse.Length <> 0 Then
                    strA &= strStrasse & strCR
                End If
                ' The last line gets no separator. When PLZ and ORT are both empty, the text ends
                ' with the separator added after the previous line.
                If strPLZ.Length <> 0 Then
                    strA &= strPLZ & " " & strOrtschaft
                Else : strA &= strOrtschaft
                End If
            End If
        Else
            ' The single-line layout uses no Anrede and starts directly with Vorname and Name.
            If strVorname.Length <> 0 Then
                strA &= strVorname & " "
            End If
            If strName.Length <> 0 Then
                strA &= strName
            End If
            If strZusatz.Length <> 0 Then
                strA &= ", " & strZusatz
            End If
            If strStrasse.Length <> 0 Then
                strA &= ", " & strStrasse
            End If
            If strPLZ.Length <> 0 Then
                strA &= ", " & strPLZ & " " & strOrtschaft
            ElseIf strOrtschaft.Length <> 0 Then
                strA &= ", " & strOrtschaft
            End If
        End If
        Return (strA)
    End Function
    ''' <summary>
    ''' Returns False for an empty ID without querying. Otherwise it passes the full key (adressID,
    ''' "Postadresse", "P") to DataLayer.RowIsAdded and returns its answer unchanged.
    ''' </summary>
    Public Shared ReadOnly Property HasPostAdresse(ByVal adressID As String, ByVal connectString As String) As Boolean
        Get
            If adressID.Length = 0 Then Return (False)
            Dim pkeyName(2), pkeyValue(2) As String
            pkeyName(0) = DefTbl.ID
            pkeyName(1) = DefTbl.ID2
            pkeyName(2) = DefTbl.GRUPPE
            pkeyValue(0) = adressID
            pkeyValue(1) = ID2_Postadresse
            pkeyValue(2) = Kontakte.Gruppe.Postadresse
            Dim rtc As Boolean = DataLayer.RowIsAdded(Kontakte.cTableName, pkeyName, pkeyValue, connectString, pt, False)
            Return (rtc)
        End Get
    End Property
    ''' <summary>
    ''' Returns "" on success or a message otherwise. The key parts are checked in the order ID,
    ''' GRUPPE, ID2, so only the first missing one is reported.
    ''' </summary>
    Public Shared Function Delete(ByVal strAdressID As String, ByVal strGruppeID As String, ByVal strKontaktID As String, ByVal connectString As String) As String
        If strAdressID.Length = 0 Then
            Return ("Kontakt: ID nicht definiert")
        ElseIf strGruppeID.Length = 0 Then
            Return ("Kontakt: GRUPPE nicht definiert")
        ElseIf strKontaktID.Length = 0 Then
            Return ("Kontakt: ID2 nicht definiert")
        End If
        Dim PrimKeyName(2), PrimKeyValue(2) As String
        PrimKeyName(0) = DefTbl.ID
        PrimKeyName(1) = DefTbl.ID2
        PrimKeyName(2) = DefTbl.GRUPPE
        PrimKeyValue(0) = strAdressID
        PrimKeyValue(1) = strKontaktID
        PrimKeyValue(2) = strGruppeID
        Dim rt As DataLayer.DbOperationResult = DataLayer.DeleteRow(Kontakte.cTableName, PrimKeyName, PrimKeyValue, connectString, pt)
        ' If the delete reports an error, POSTADR is left untouched.
        If rt.ErrorMessage.Length <> 0 Then Return (rt.ErrorMessage)
        ' After a group P row is removed, POSTADR of the Adresse row is reset. The empty string
        ' becomes "-" in UpdatePostAdresse. These are two separate DataLayer calls, so if the
        ' second fails, the contact row stays deleted and its message is returned.
        If strGruppeID = Kontakte.Gruppe.Postadresse Then
            Dim strE As String = Kontakte.UpdatePostAdresse(strAdressID, String.Empty, connectString)
            If strE.Length <> 0 Then
                Return (strE)
            End If
        End If
        Return ("")
    End Function
    ''' <summary>
    ''' An empty value is stored as "-", and a value longer than 255 characters is cut to its first
    ''' 255. The SQL then quotes it via SqlText. Callers treat an empty ErrorMessage as success.
    ''' </summary>
    Private Shared Function UpdatePostAdresse(ByVal adressID As String, ByVal postAdresse As String, ByVal connectString As String) As String
        If postAdresse.Length = 0 Then
            postAdresse = "-"
        ElseIf postAdresse.Length > 255 Then
            postAdresse = postAdresse.Substring(0, 255)
        End If
        Dim sqlstr As String = "UPDATE Adresse"
        sqlstr &= " SET POSTADR='" & SqlText(postAdresse) & "'"
        sqlstr &= " WHERE ID='" & SqlText(adressID) & "'"
        Dim rt As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(sqlstr, connectString, pt)
        Return (rt.ErrorMessage)
    End Function
    ''' <summary>
    ''' Doubles each single quote so the value stays inside a SQL string literal, e.g. O'Neil
    ''' becomes O''Neil. Nothing is returned unchanged, and VB string concatenation then treats it
    ''' as "".
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function
#End Region
#Region "Item"
    ''' <summary>
    ''' In-memory contact record for Save. Every field starts as "", so the Length checks in Save
    ''' meet Nothing only if a caller assigns it.
    ''' </summary>
    Public Class Item
        Public AdressID As String = ""
        Public KontaktID As String = ""
        Public GruppeID As String = ""
        Public Name As String = ""
        Public Vorname As String = ""
        Public Zusatz As String = ""
        Public Strasse As String = ""
        Public PLZ As String = ""
        Public Ort As String = ""
        Public Kanton As String = ""
        Public Land As String = ""
        Public Telefon As String = ""
        Public Fax As String = ""
        Public Natel As String = ""
        Public Email As String = ""
        Public Anrede As String = ""
        Public ReferenzAdressID As String = ""
        ''' <summary>
        ''' Validates the key, trims and cleans the fields in place (the caller sees the changed
        ''' values afterwards) and writes them with UpdateRow on the key ID, ID2, GRUPPE. For group
        ''' P it then rebuilds POSTADR. Returns "" or the first message.
        ''' </summary>
        Public Function Save(ByVal vBenutzerID As String, ByVal connectString As String) As String
            If AdressID.Length = 0 Then
                Return ("Kontakt: ID nicht definiert")
            ElseIf GruppeID.Length = 0 Then
                Return ("Kontakt: GRUPPE nicht definiert")
            ElseIf KontaktID.Length = 0 Then
                Return ("Kontakt: ID2 nicht definiert")
            ElseIf GruppeID = Kontakte.Gruppe.Postadresse Then
            End If
            ' Substring(0, n) keeps the first n characters. The limits are Name 50, Zusatz 100,
            ' Strasse 50, PLZ 15, Ort 30, Kanton 5, Land 20, phone fields 20, Email 150, and
            ' below, Vorname 30.
            If Name.Length > 50 Then
                Name = Name.Substring(0, 50)
            End If
            If Zusatz.Length > 100 Then
                Zusatz = Zusatz.Substring(0, 100)
            End If
            If Strasse.Length > 50 Then
                Strasse = Strasse.Substring(0, 50)
            End If
            If PLZ.Length > 15 Then
                PLZ = PLZ.Substring(0, 15)
            End If
            If Ort.Length > 30 Then
                Ort = Ort.Substring(0, 30)
            End If
            If Kanton.Length > 5 Then
                Kanton = Kanton.Substring(0, 5)
            End If
            If Land.Length > 20 Then
                Land = Land.Substring(0, 20)
            End If
            If Telefon.Length > 20 Then
                Telefon = Telefon.Substring(0, 20)
            End If
            If Fax.Length > 20 Then
                Fax = Fax.Substring(0, 20)
            End If
            If Natel.Length > 20 Then
                Natel = Natel.Substring(0, 20)
            End If
            If Email.Length > 150 Then
                Email = Email.Substring(0, 150)
            End If
            ' Only Name, Zusatz, Strasse, Ort and Vorname get ´ in place of '. The other fields
            ' reach UpdateRow with apostrophes unchanged.
            Name = Name.Replace("'", "´")
            Zusatz = Zusatz.Replace("'", "´")
            Strasse = Strasse.Replace("'", "´")
            Ort = Ort.Replace("'", "´")
            ' Vorname is kept only for an empty, "Herr" or "Frau" Anrede. Any other Anrede clears
            ' Vorname, so it is saved empty and left out of POSTADR.
            If Anrede.Length = 0 Or Anrede = "Herr" Or Anrede = "Frau" Then
                If Vorname.Length > 30 Then
                    Vorname = Vorname.Substring(0, 30)
                End If
                Vorname = Vorname.Replace("'", "´")
            Else
                Vorname = ""
            End If
            Dim PrimKeyName, PrimKeyValue As String()
            PrimKeyName = New String(2) {}
            PrimKeyValue = New String(2) {}
            PrimKeyName(0) = DefTbl.ID
            PrimKeyName(1) = DefTbl.ID2
            PrimKeyName(2) = DefTbl.GRUPPE
            PrimKeyValue(0) = Me.AdressID
            PrimKeyValue(1) = Me.KontaktID
            PrimKeyValue(2) = Me.GruppeID
            Dim colNames, colValues As String()
            ' colNames and colValues pair up by position, so both arrays must keep the same order
            ' and length.
            colNames = New String() {DefTbl.BEZ, DefTbl.VORNAME, DefTbl.ZUSATZ,
                DefTbl.STRASSE, DefTbl.PLZ, DefTbl.ORT, DefTbl.KANTON, DefTbl.LAND, DefTbl.TEL, DefTbl.FAX, DefTbl.NATEL, DefTbl.EMAIL, DefTbl.ANREDE, DefTbl.REFID}
            colValues = New String() {Name, Vorname, Zusatz,
              Strasse, PLZ, Ort, Kanton, Land, Telefon, Fax, Natel, Email, Anrede, Me.ReferenzAdressID}
            Dim rt As DataLayer.DbOperationResult = DataLayer.UpdateRow(Kontakte.cTableName, PrimKeyName, PrimKeyValue, colNames, colValues, vBenutzerID, connectString, Kontakte.pt, False, False)
            If rt.ErrorMessage.Length <> 0 Then
                Return (rt.ErrorMessage)
            ElseIf Me.GruppeID = Kontakte.Gruppe.Postadresse Then
                Dim strA As String = ""
                If Anrede.Length <> 0 Then
                    strA = Anrede & Environment.NewLine
                End If
                If Vorname.Length = 0 Then
                    strA &= Name
                Else : strA &= Vorname & " " & Name
                End If
                If Zusatz.Length <> 0 Then
                    strA &= Environment.NewLine & Zusatz
                End If
                If Strasse.Length <> 0 Then
                    strA &= Environment.NewLine & Strasse
                End If
                If PLZ.Length <> 0 Then
                    strA &= Environment.NewLine & PLZ
                    If Ort.Length <> 0 Then
                        strA &= " " & Ort
                    End If
                ElseIf Ort.Length <> 0 Then
                    strA &= Environment.NewLine & Ort
                End If
                Dim strE As String = UpdatePostAdresse(AdressID, strA, connectString)
                If strE.Length <> 0 Then
                    Return (strE)
                End If
            End If
            Return ("")
        End Function
    End Class
#End Region
#Region "DefTbl / Gruppe"
    ''' <summary>
    ''' Column names used both as DataRow indexers and as column names in DataLayer key and value
    ''' arrays.
    ''' </summary>
    Public Structure DefTbl
        Private Dummy As String
        Public Const ID As String = "ID"
        Public Const ID2 As String = "ID2"
        Public Const GRUPPE As String = "GRUPPE"
        Public Const REFID As String = "REFID"
        Public Const BEZ As String = "BEZ"
        Public Const ZUSATZ As String = "ZUSATZ"
        Public Const VORNAME As String = "VORNAME"
        Public Const STRASSE As String = "STRASSE"
        Public Const PLZ As String = "PLZ"
        Public Const ORT As String = "ORT"
        Public Const KANTON As String = "KANTON"
        Public Const LAND As String = "LAND"
        Public Const TEL As String = "TEL"
        Public Const NATEL As String = "NATEL"
        Public Const FAX As String = "FAX"
        Public Const EMAIL As String = "EMAIL"
        Public Const ANREDE As String = "ANREDE"
    End Structure
    ''' <summary>
    ''' GRUPPE codes. Postadresse "P" matches the literal 'P' written into the SELECT statements, so
    ''' changing one requires changing the other.
    ''' </summary>
    Public Structure Gruppe
        Dim dummy As String
        Public Const Allgemein As String = "K"
        Public Const Postadresse As String = "P"
        Public Const Referenzen As String = "R"
    End Structure
#End Region
End Class
End Namespace
