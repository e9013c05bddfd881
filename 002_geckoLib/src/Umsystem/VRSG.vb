' Imports property owners and their addresses from a semicolon-delimited external text file into
' the gecko master data. Start reads the database and file settings from an INI file and loads the
' file into a DataTable. It then runs two passes: UpdateAdressen creates or updates one address
' per external subject ID, and UpdateEigentümer deletes and rewrites the owner records of the
' parcels in the file, creating missing parcels through SaveRecordParzelle. The passes share the
' connection strings, the BAKO parameters and the address reference table held in fields, so Start
' must run before any private method. Most steps return an error text that is empty on success,
' and Start hands the first such text back to the caller.
Imports gecko.lib.Karteien.Mandant
Imports gecko.lib.Runtime
Imports gecko.lib.Data
Imports gecko.lib.Karteien.Parzelle
Imports gecko.lib.Karteien.Grundeigentümer
Imports gecko.lib.Karteien.Adresse

Namespace Umsystem
Public Class VRSG

    ''' <summary>
    ''' In batch mode Start reads the gecko connection from the configuration file instead of taking
    ''' it from the constructor.
    ''' </summary>
    Private m_IsBatchJob As Boolean = False
    Private m_ConnectGecko As String = ""
    Private m_ConnectDbExtern As String = ""
    ''' <summary>
    ''' User ID under which every address, contact, parcel and owner record is saved.
    ''' </summary>
    Private m_BenutzerID As String = "IMPORT"

    ''' <summary>
    ''' BAKO parameters. GetParzelleID and SaveRecordParzelle use them to decide whether a parcel ID
    ''' is composed from the GR-NR and GR-KREIS values.
    ''' </summary>
    Private m_geckoParamsBako As CurrentParameter

    Private m_dtExterneAdressen As DataTable

    ''' <summary>
    ''' Maps external subject IDs to gecko address IDs. Import.AdressIDGecko reads it when an owner
    ''' is copied from a referenced parcel.
    ''' </summary>
    Private m_dtAdressReferenzen As DataTable


    Private m_UpdateAdressen As Boolean = False
    Private m_UpdateEigentümer As Boolean = False

    Private m_ParzelleID As String = ""
    ''' <summary>
    ''' Parcel IDs passed to the second constructor. When set, UpdateEigentümer runs once per entry
    ''' instead of once over the whole file.
    ''' </summary>
    Private m_ArrayParzelleID As List(Of String)
    Private m_KatasterNr As String = ""
    Private m_KatasterBereich As String = ""


    ''' <summary>
    ''' Batch constructor. Both passes run, and the gecko connection comes from the INI file passed
    ''' to Start.
    ''' </summary>
    Public Sub New()
        m_IsBatchJob = True

        m_UpdateAdressen = True
        m_UpdateEigentümer = True
    End Sub

    ''' <summary>
    ''' Targeted constructor. Owners are always updated, but addresses are imported only when the
    ''' list is Nothing. An empty list therefore skips the address pass and processes no parcels.
    ''' </summary>
    Public Sub New(listOfParzellenIDs As List(Of String), connectStringGecko As String)
        m_UpdateEigentümer = True
        If listOfParzellenIDs Is Nothing Then
            m_UpdateAdressen = True
        End If

        m_ArrayParzelleID = listOfParzellenIDs
        m_ConnectGecko = connectStringGecko
    End Sub


    ''' <summary>
    ''' Returns an empty string on success, otherwise the first error text. A connection string
    ''' given to the second constructor is kept as it is. Only in batch mode is it read from
    ''' [SYSTEM] pConnect and checked with Db.CheckConnectString.
    ''' </summary>
    Public Function Start(configFileGecko As String) As String
        Dim errMsg = ""

        If m_IsBatchJob Then
            m_ConnectGecko = Umgebung.GetPrivateINIString("SYSTEM", "pConnect", "", configFileGecko)
            If m_ConnectGecko.Length = 0 Then
                Return "Connection to gecko DB not defined."
            End If
            errMsg = Db.CheckConnectString(m_ConnectGecko)
            If errMsg.Length <> 0 Then
                Return errMsg
            End If
        End If

        ' [BAKO] pConnectExtData is required in both modes. Its value is passed below as the
        ' source of the text file.
        m_ConnectDbExtern = Umgebung.GetPrivateINIString("BAKO", "pConnectExtData", "", configFileGecko)
        If m_ConnectDbExtern.Length = 0 Then
            Return "Konfiguration [BAKO] pConnectExtData->Connection not defined."
        End If


        'Kantonsparameter von Gecko holen
        m_geckoParamsBako = New CurrentParameter(GruppeCd.BAKO, m_ConnectGecko, False)

        'Externe Daten 
        m_dtExterneAdressen = Umgebung.ReadFromTextFileToDataTable(m_ConnectDbExtern, True, ";", "")
        ' The file is read with ";" as the separator. Nothing means the table could not be built.
        If m_dtExterneAdressen Is Nothing Then
            Return "Verbindung Abfrage Adressen fehlgeschlagen."
        End If


        'Datatable mit Verweisen auf Adresstabelle von vorhandenen Ext.-Adressaten holen
        m_dtAdressReferenzen = Import.GetAdressReferenzen("", m_ConnectGecko, "", False)

        ' In batch mode the pass runs regardless of the flags.
        If m_IsBatchJob Or m_UpdateAdressen Then
            errMsg = UpdateAdressen()
            If errMsg.Length <> 0 Then Return errMsg
        End If

        ' Reloaded after the address pass, so the lookup in UpdateEigentümer works on the
        ' references as they stand after the addresses were written.
        m_dtAdressReferenzen = Import.GetAdressReferenzen("", m_ConnectGecko, "", False)
        If m_IsBatchJob Or m_UpdateEigentümer Then
            ' With a parcel list, each ID is passed through IsVar and handled by its own
            ' UpdateEigentümer call, and the loop stops at the first error. Without a list, an
            ' empty ID makes UpdateEigentümer handle every parcel in the file.
            If m_UpdateEigentümer And Not m_ArrayParzelleID Is Nothing Then
                For x As Integer = 0 To m_ArrayParzelleID.Count - 1
                    m_ParzelleID = IsVar(m_ArrayParzelleID(x))
                    errMsg = UpdateEigentümer(m_ParzelleID)
                    If errMsg.Length <> 0 Then Exit For
                Next
            Else
                errMsg = UpdateEigentümer("")
            End If
        End If

        Return errMsg

    End Function

    ''' <summary>
    ''' Walks every row of the file and skips rows with an empty EIG-PERS-ID. A subject listed in
    ''' several rows is saved once per row, each time updating the same address. The first save
    ''' error ends the pass.
    ''' </summary>
    Private Function UpdateAdressen() As String

        For Each dr As DataRow In m_dtExterneAdressen.Rows
            Dim externePersID = IsVar(dr(TableDef.SubjektID))
            If (externePersID.Length <> 0) Then
                Dim res As Import.resultAdrSave = SaveRecordAdresse(externePersID, False, dr)
                If (res.ErrMsg.Length <> 0) Then
                    Return res.ErrMsg
                End If
            End If
        Next

        Return String.Empty

    End Function

    ''' <summary>
    ''' Looks up the address by ADRNREXT equal to the external ID. One hit is updated in place, no
    ''' hit gets a new ID from Db.GetNewID and is added, and several hits abort with a duplicate
    ''' message. The returned AdressID is the gecko ID that UpdateEigentümer links as owner.
    ''' </summary>
    Private Function SaveRecordAdresse(vAdressNrExtern As String, isEigentümer As Boolean, dr As DataRow) As Import.resultAdrSave
        Dim errMsg As String
        Dim newID As String
        Dim isNewAdresse As Boolean
        Dim adrItems As Karteien.Adresse.Items
        Dim adrItem As Karteien.Adresse.Item
        Dim resAdrSave As Import.resultAdrSave = New Import.resultAdrSave
        resAdrSave.ErrMsg = ""
        resAdrSave.AdressID = ""

        ' Single quotes are doubled so the ID stays inside the SQL string literal, e.g. O'Brien
        ' becomes 'O''Brien'.
        Dim vAdressNr As String = "Adresse.ADRNREXT='" + vAdressNrExtern.Replace("'", "''") + "'"

        isNewAdresse = False

        adrItem = New Karteien.Adresse.Item

        adrItems = New Karteien.Adresse.Items
        adrItems.Read(vAdressNr, "", m_ConnectGecko, Nothing)

        If adrItems.List.Count = 1 Then
            adrItem = adrItems.List(0)
            newID = adrItem.ID
            isNewAdresse = False
        ElseIf adrItems.List.Count > 1 Then
            resAdrSave.ErrMsg = "Subjekt " + vAdressNrExtern + " doppelt vorhanden."
            Return resAdrSave
        Else
            newID = Db.GetNewID()
            isNewAdresse = True
        End If

        ' The name fields are cleared before mapping, so an updated address keeps no name parts
        ' from a previous import that took a different branch below.
        adrItem.ID = newID
        adrItem.AdressNrFremd = vAdressNrExtern
        adrItem.TYP = "S"
        adrItem.Vornamen = ""
        adrItem.Nachname = ""
        adrItem.Zusatz1 = ""
        adrItem.Zusatz2 = ""
        adrItem.Anrede = ""

        ' M and F rows are persons: EIG-NAME-1 is the surname and EIG-NAME-3 the first name. For
        ' example, Muster and Hans give FullName "Hans Muster" and Suchbegriff "Muster Hans".
        If IsVar(dr("GESCHLECHT")) = "M" Then
            adrItem.Anrede = "Herr"
            adrItem.Nachname = IsVar(dr("EIG-NAME-1"))
            adrItem.Vornamen = IsVar(dr("EIG-NAME-3"))
            adrItem.FullName = adrItem.Vornamen & " " & adrItem.Nachname
            adrItem.Suchbegriff = adrItem.Nachname & " " & adrItem.Vornamen

            adrItem.Geburtsdatum = IsVar(dr("GEB-DAT"))
        ElseIf IsVar(dr("GESCHLECHT")) = "F" Then
            adrItem.Anrede = "Frau"
            adrItem.Nachname = IsVar(dr("EIG-NAME-1"))
            adrItem.Vornamen = IsVar(dr("EIG-NAME-3"))
            adrItem.FullName = adrItem.Vornamen & " " & adrItem.Nachname
            adrItem.Suchbegriff = adrItem.Nachname & " " & adrItem.Vornamen

            adrItem.Geburtsdatum = IsVar(dr("GEB-DAT"))
        Else
            ' Any other GESCHLECHT value takes EIG-NAME-1 as the full name. A trailing hyphen is
            ' dropped and EIG-NAME-2 appended, e.g. "Bau-" and "genossenschaft" give
            ' "Baugenossenschaft". Otherwise names 2 and 3 go to the Zusatz fields.
            adrItem.FullName = IsVar(dr("EIG-NAME-1"))
            If adrItem.FullName.EndsWith("-") And IsVar(dr("EIG-NAME-2")).Length <> 0 Then
                adrItem.FullName = adrItem.FullName.Substring(0, adrItem.FullName.Length - 1) & IsVar(dr("EIG-NAME-2"))
            Else
                adrItem.Zusatz1 = IsVar(dr("EIG-NAME-2"))
                adrItem.Zusatz2 = IsVar(dr("EIG-NAME-3"))
            End If
            adrItem.Suchbegriff = adrItem.FullName
        End If


        ' Versand is set only for new addresses, so existing addresses keep their current setting.
        If isNewAdresse Then
            adrItem.Versand = True
        End If

        ' Street and house number are joined with a single space only when a number is present,
        ' e.g. "Dorfstrasse" and "12" give "Dorfstrasse 12".
        adrItem.Strasse = IsVar(dr("EIG-STR"))
        If IsVar(dr("EIG-HNR")).Length <> 0 Then
            adrItem.Strasse += " " & IsVar(dr("EIG-HNR"))
        End If
        adrItem.PLZ = IsVar(dr("EIG-PLZ"))


        adrItem.Ort = IsVar(dr("EIG-ORT"))
        If IsVar(dr("EIG-ORT-ZUS")).Length <> 0 Then
            adrItem.Ort += " " & IsVar(dr("EIG-ORT-ZUS"))
        End If

        'Landcode
        Dim vLand As String = IsVar(dr("EIG-LAND"))

        ' GetLandcode returns its argument unchanged, so LandCode receives the country text
        ' exactly as read.
        adrItem.LandCode = GetLandcode(vLand)

        ' The comparison ignores case. Only Swiss postcodes of exactly six characters are cut to
        ' their first four, e.g. "800100" becomes "8001". Other lengths and countries stay as
        ' read.
        If vLand.ToLower() = "schweiz" Then
            'Nur für Schweiz: 4-stellige ID. Bei Deutschland "DE12345" (KEINE Korrektur!)
            If adrItem.PLZ.Length = 6 Then
                adrItem.PLZ = adrItem.PLZ.Substring(0, 4)
            End If
        End If

        ' Set according to whether the lookup above found the address.
        If isNewAdresse Then
            adrItem.RecordAdd = True
        Else
            adrItem.RecordUpdate = True
        End If

        errMsg = adrItem.Save(m_BenutzerID, m_ConnectGecko)

        If errMsg.Length = 0 Then
            ' The delivery contact is written only after the address saved without error and when
            ' the row has a VTR-PERS-ID. The returned AdressID is newID in either case.
            If IsVar(dr("VTR-PERS-ID")).Length <> 0 Then
                errMsg = SavePostAdresse(newID, dr)
                errMsg = ""
            End If
        End If

        resAdrSave.ErrMsg = errMsg
        resAdrSave.AdressID = newID

        Return resAdrSave


    End Function


    ''' <summary>
    ''' Writes a contact with KontaktID "Postadresse" and group "P" for the given address.
    ''' VTR-PERS-ART "J" maps names 1 and 2 to Name and Zusatz, and any other value maps names 1 and
    ''' 3 to Name and Vorname. Street, place and Swiss postcode are built the same way as in
    ''' SaveRecordAdresse.
    ''' </summary>
    Private Function SavePostAdresse(adressID As String, dr As DataRow) As String
        Dim errMsg As String
        Dim kontakt As New Karteien.Kontakte.Item

        kontakt.AdressID = adressID
        kontakt.KontaktID = "Postadresse"
        kontakt.GruppeID = "P"

        If IsVar(dr("VTR-PERS-ART")) = "J" Then
            kontakt.Name = IsVar(dr("VTR-NAME-1"))
            kontakt.Zusatz = IsVar(dr("VTR-NAME-2"))
        Else
            kontakt.Name = IsVar(dr("VTR-NAME-1"))
            kontakt.Vorname = IsVar(dr("VTR-NAME-3"))
        End If

        kontakt.Strasse = IsVar(dr("VTR-STR"))
        If IsVar(dr("VTR-HNR")).Length <> 0 Then
            kontakt.Strasse += " " & IsVar(dr("VTR-HNR"))
        End If
        kontakt.PLZ = IsVar(dr("VTR-PLZ"))
        kontakt.Ort = IsVar(dr("VTR-ORT"))
        If IsVar(dr("VTR-ORT-ZUS")).Length <> 0 Then
            kontakt.Ort += " " & IsVar(dr("VTR-ORT-ZUS"))
        End If

        Dim vLand As String = IsVar(dr("VTR-LAND"))

        kontakt.Land = GetLandcode(vLand)

        If vLand.ToLower() = "schweiz" Then
            'Nur für Schweiz: 4-stellige ID. Bei Deutschland "DE12345" (KEINE Korrektur!)
            If kontakt.PLZ.Length = 6 Then
                kontakt.PLZ = kontakt.PLZ.Substring(0, 4)
            End If
        End If

        errMsg = kontakt.Save(m_BenutzerID, m_ConnectGecko)

        Return errMsg

    End Function

    Private Function GetLandcode(pLand As String) As String
        Dim landCode As String
        landCode = pLand
        Return landCode
    End Function


    ''' <summary>
    ''' Reads the file again and works in two loops: the first deletes existing owners and the
    ''' second recreates them row by row. Deletion must finish before any insert, because one parcel
    ''' can span several rows. Deleting inside the second loop would remove owners already saved
    ''' from earlier rows of the same parcel.
    ''' </summary>
    Private Function UpdateEigentümer(pParzelleID As String) As String
        'Erstellt oder Aktualisiert die Eigentümer in den gecko-Stammdaten
        Dim errMsg As String

        Dim dt As DataTable = Umgebung.ReadFromTextFileToDataTable(m_ConnectDbExtern, True, ";", "")
        If dt Is Nothing Then
            Return "Verbindung fehlgeschlagen (DataTable konnte nicht erstellt werden)."
        End If

        ' An empty ID means every parcel in the file. Otherwise only the given ID is cleared, used
        ' as passed and not composed through GetParzelleID.
        If pParzelleID.Length = 0 Then
            'Dann den Eigentümer in allen Parzellen updaten

            Dim nrExtVorher As String = ""
            ' Deletes once per run of consecutive rows that share a composed parcel ID. Rows for
            ' 100, 100, 200 cause two deletes, and a parcel that reappears later is deleted again,
            ' still before any insert. Rows with an empty GR-NR are not deleted but still update
            ' nrExtVorher.
            For Each dr As DataRow In dt.Rows
                Dim grundstuckNrExtern As String = IsVar(dr("GR-NR"))
                Dim parzelleID As String = GetParzelleID(grundstuckNrExtern, IsVar(dr("GR-KREIS")))
                If parzelleID <> nrExtVorher AndAlso grundstuckNrExtern.Length <> 0 Then
                    'Zuerst die bestehenden Eigentümer der Parzelle löschen
                    Dim tempErrMsg = Eigentümer.DeleteItems(parzelleID, m_ConnectGecko, "", False)

                    If (tempErrMsg.Length <> 0) Then
                        Return tempErrMsg
                    End If
                End If
                nrExtVorher = parzelleID
            Next
        Else
            'Nur den Eigentümer der definierten Parzelle updaten
            errMsg = Eigentümer.DeleteItems(pParzelleID, m_ConnectGecko, "", False)

            If (errMsg.Length <> 0) Then
                Return errMsg
            End If

        End If

        For Each dr As DataRow In dt.Rows

            Dim grundstuckNrExtern As String = IsVar(dr("GR-NR"))
            ' With a target ID, a row is kept only when its GR-NR equals that ID exactly.
            If Not pParzelleID.Length = 0 And Not pParzelleID = grundstuckNrExtern Then
                'Nicht relevant
                Continue For
            End If
            Dim gemeinde As String = IsVar(dr("GR-KREIS"))


            Dim adressID As String = IsVar(dr("EIG-PERS-ID"))

            ' Shares stay 0 when the cells are not integers, so 0/0 counts as sole ownership
            ' below.
            Dim anteilNenner As Integer = 0
            Dim anteilZähler As Integer = 0

            If IsInteger(dr("ANT-NENNER")) Then
                anteilNenner = CInt(dr("ANT-NENNER"))
            End If
            If IsInteger(dr("ANT-ZAEHLER")) Then
                anteilZähler = CInt(dr("ANT-ZAEHLER"))
            End If

            Dim anteilGültigAb As String = ""

            ' The validity date is kept as the cell's text, and only when Check.IsDate accepts it.
            If Check.IsDate(dr("ANT-GVON")) Then
                anteilGültigAb = dr("ANT-GVON").ToString()
            End If


            ' Rows without GR-NR add nothing.
            If grundstuckNrExtern.Length = 0 Then
                Continue For
            End If

            ' A row with a subject ID upserts the address, creates the parcel if it is missing and
            ' then saves the owner record linking the two.
            If adressID.Length <> 0 Then
                'Subjekt als Eigentümer aufnehmen

                If Not IsLong(grundstuckNrExtern) Then
                    Continue For
                End If

                If grundstuckNrExtern.Length <= 20 Then
                    Dim resAdrSave As Import.resultAdrSave = SaveRecordAdresse(adressID, True, dr)

                    If resAdrSave.ErrMsg.Length <> 0 Then
                        Return resAdrSave.ErrMsg
                    End If

                    Dim eigentümerID As String = resAdrSave.AdressID

                    Dim errMsgP = SaveRecordParzelle(grundstuckNrExtern, gemeinde, dr)
                    If errMsgP.Length <> 0 Then
                        Return errMsgP
                    End If

                    If eigentümerID.Length <> 0 Then
                        Dim eig As New Eigentümer.Item
                        eig.ParzelleID = GetParzelleID(grundstuckNrExtern, gemeinde)
                        eig.EigentümerID = eigentümerID
                        ' Equal numerator and denominator mean sole ownership, e.g. 1/1 gives
                        ' "Alleineigentum" while 1/2 gives "Miteigentum1".
                        If anteilNenner = anteilZähler Then
                            eig.EigentumsArt = "Alleineigentum"
                        Else
                            eig.EigentumsArt = "Miteigentum1"
                        End If

                        eig.AnteilNenner = anteilNenner
                        eig.AnteilZähler = anteilZähler

                        If anteilGültigAb.Length <> 0 Then
                            eig.GültigAb = anteilGültigAb
                        End If

                        errMsgP = eig.Save(m_BenutzerID, m_ConnectGecko)

                        If errMsgP.Length <> 0 Then
                            Return errMsgP
                        End If
                    End If
                End If
            Else
                'Keine Person: Eigentümer der referenzierten Parzelle übernehmen

                Dim parzRef As String = IsVar(dr("EIG-GR-NR"))
                ' A row without a subject but with EIG-GR-NR takes its owners from every file row
                ' whose GR-NR equals that reference. The shares and date come from this
                ' referencing row.
                If parzRef.Length <> 0 Then

                    If Not IsLong(grundstuckNrExtern) Then
                        Continue For
                    End If

                    If grundstuckNrExtern.Length <= 20 Then
                        Dim errMsgP = SaveRecordParzelle(grundstuckNrExtern, gemeinde, dr)
                        If errMsgP.Length <> 0 Then
                            Return errMsgP
                        End If

                        ' Brackets are needed in DataTable.Select because the column name contains
                        ' hyphens, and quotes are doubled as in SQL literals.
                        Dim filter As String = "[GR-NR]='" + parzRef.Replace("'", "''") + "'"
                        Dim refRows As DataRow() = dt.Select(filter)

                        For Each refRow As DataRow In refRows
                            Dim refAdressID As String = IsVar(refRow("EIG-PERS-ID"))
                            If refAdressID.Length <> 0 Then

                                ' Maps the referenced row's external subject ID through the
                                ' reference table reloaded in Start. "none" signals a duplicate
                                ' and aborts, while an empty result writes no owner for that row.
                                Dim personID As String = Import.AdressIDGecko(refAdressID, m_dtAdressReferenzen, "")
                                If personID = "none" Then
                                    Return "Subjekt " + refAdressID + " doppelt vorhanden."
                                End If

                                If personID.Length <> 0 Then
                                    Dim eigentum As New Eigentümer.Item

                                    eigentum.ParzelleID = GetParzelleID(grundstuckNrExtern, gemeinde)
                                    eigentum.EigentümerID = personID
                                    If anteilNenner = anteilZähler Then
                                        eigentum.EigentumsArt = "Alleineigentum"
                                    Else
                                        eigentum.EigentumsArt = "Miteigentum1"
                                    End If


                                    eigentum.AnteilNenner = anteilNenner
                                    eigentum.AnteilZähler = anteilZähler

                                    If anteilGültigAb.Length <> 0 Then
                                        eigentum.GültigAb = anteilGültigAb
                                    End If

                                    errMsgP = eigentum.Save(m_BenutzerID, m_ConnectGecko)

                                    If errMsgP.Length <> 0 Then
                                        Return errMsgP
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If

            End If
        Next

        Return String.Empty

    End Function

    ''' <summary>
    ''' Composes the parcel ID from GR-NR and GR-KREIS when BakoParzelleIdExtend is set. If the
    ''' setting is off or the composition reports an error, GR-NR is returned unchanged, whereas
    ''' SaveRecordParzelle returns the error instead.
    ''' </summary>
    Private Function GetParzelleID(katasterNr As String, grundbuchNr As String) As String
        If m_geckoParamsBako.BakoParzelleIdExtend Then
            Dim parzConfigParts As New Karteien.Parzelle.ConfigID
            Dim cfgID As Karteien.Parzelle.ConfigID.Parts = parzConfigParts.Concat(katasterNr, grundbuchNr, m_geckoParamsBako)
            If Not cfgID.HasError Then
                Return cfgID.ParzelleID
            End If
        End If
        Return katasterNr
    End Function

    ''' <summary>
    ''' Creates the parcel only if no parcel with the composed ID exists, so existing parcels are
    ''' not changed. Any exception is returned as its message text.
    ''' </summary>
    Private Function SaveRecordParzelle(katasterNr As String, grundbuchNr As String, dr As DataRow) As String

        Dim errMsg As String = ""

        Try

            Dim parzID As String

            parzID = katasterNr
            If m_geckoParamsBako.BakoParzelleIdExtend Then
                Dim parzConfigParts As New Karteien.Parzelle.ConfigID
                Dim cfgID As Karteien.Parzelle.ConfigID.Parts = parzConfigParts.Concat(katasterNr, grundbuchNr, m_geckoParamsBako)
                If cfgID.HasError Then
                    Return cfgID.ErrMessage
                End If
                parzID = cfgID.ParzelleID
            End If


            If Not Karteien.Parzelle.IsExisting(parzID, m_ConnectGecko) Then

                Dim parz As New Karteien.Parzelle.Item

                parz.ID = parzID
                ' KatasterNr is set only when the number passes IsLong, and GrundbuchNr only when
                ' it passes IsInteger.
                If IsLong(katasterNr) Then
                    parz.KatasterNr = CLng(katasterNr)
                End If

                If IsInteger(grundbuchNr) Then
                    parz.GrundbuchNr = grundbuchNr
                End If

                parz.Status = "1"

                parz.Strasse = IsVar(dr(TableDef.Parz_Strasse))

                parz.HausNr = IsVar(dr(TableDef.Parz_HausNr))

                parz.Ort = IsVar(dr(TableDef.Parz_Ort))


                parz.Objektart = IsVar(dr(TableDef.Parz_Art))

                ' Saved with the VRSG foreign-system ID and the import user.
                errMsg = parz.Save(Karteien.Parzelle.Item.FremdsystemID.VRSG, m_BenutzerID, m_ConnectGecko)

            End If

        Catch ex As Exception

            errMsg = ex.Message.ToString

        End Try

        Return errMsg

    End Function

    ''' <summary>
    ''' Column names of the external file. Some columns are read through these constants and others
    ''' through literal strings, and both must match the file's header.
    ''' </summary>
    Private Structure TableDef

        ''' <summary>
        ''' A VB Structure needs at least one instance field and constants do not count, so this
        ''' field lets the structure compile.
        ''' </summary>
        Dim dummy As String                     'neutraler Name
        Const ParzellenNr As String = "GR-NR" 'Katast

        Const GrundbuchNr As String = "GR-KREIS"          'Gemeinde
        Const Parz_Strasse As String = "STR"
        Const Parz_HausNr As String = "HNR"
        Const Parz_Ort As String = "ORT"
        Const Parz_Art As String = "GR-ART"
        Const Parz_Ref As String = "EIG-GR-NR"

        'Eigentümer
        Const SubjektID As String = "EIG-PERS-ID"
        Const AnteilNenner As String = "ANT-NENNER"
        Const AnteilZähler As String = "ANT-ZAEHLER"
        Const AnteilGültigAb As String = "ANT-GVON"

        Const Name As String = "EIG-NAME-1"
        Const NameZweit As String = "EIG-NAME-2"
        Const Vorname As String = "EIG-NAME-3"
        Const Geschlecht As String = "GESCHLECHT"
        Const Geburtsdatum As String = "GEB-DAT"

        Const Strasse As String = "EIG-STR"
        Const HausNr As String = "EIG-HNR"
        Const PLZ As String = "EIG-PLZ"
        Const Ort As String = "EIG-ORT"
        Const OrtZusatz As String = "EIG-ORT-ZUS"
        Const Land As String = "EIG-LAND"

        'Zustelladresse
        Const Zustell_SubjektID As String = "VTR-PERS-ID"
        Const Zustell_PersonenArt As String = "VTR-PERS-ART"
        Const Zustell_Name As String = "VTR-NAME-1"
        Const Zustell_NameZweit As String = "VTR-NAME-2"

        Const Zustell_Vorname As String = "VTR-NAME-3"

        Const Zustell_Strasse As String = "VTR-STR"
        Const Zustell_HausNr As String = "VTR-HNR"
        Const Zustell_PLZ As String = "VTR-PLZ"
        Const Zustell_Ort As String = "VTR-ORT"
        Const Zustell_OrtZusatz As String = "VTR-ORT-ZUS"
        Const Zustell_Land As String = "VTR-LAND"
    End Structure

End Class
End Namespace
