Option Explicit On
Imports gecko.runtime

Namespace Karteien
''' <summary>
''' Every setting lives in Private Shared fields, so all CurrentParameter instances in the process
''' read and write the same values. Loading a module replaces only that module's fields, and every
''' other module keeps whatever was loaded or set before.
''' </summary>
Public Class Mandant
#Region "Definitionen"
    ''' <summary>
    ''' A Structure needs at least one instance member. The Const fields are shared, so dummy meets
    ''' that rule.
    ''' </summary>
    Public Structure DefTbl
        ''' <summary>
        ''' dummy is never read or written anywhere, so Gruppe and DefTbl are used only for their
        ''' constants and are not meant to be instantiated for data.
        ''' </summary>
        Dim dummy As String
        ''' <summary>
        ''' ID and MODUL name the two key columns. Every Mandant query in this class filters on ID
        ''' 'SYSTEM' plus a MODUL value, which is one of the Gruppe values or 'ALLE'.
        ''' </summary>
        Const ID As String = "ID"
        Const MODUL As String = "MODUL"
        ''' <summary>
        ''' FELD4 is the column that CollectData reads into mFirma_Kanton for the ADRESSE row and
        ''' that the shared FirmaKanton property queries.
        ''' </summary>
        Const Kanton As String = "FELD4"
        ''' <summary>
        ''' FELD3 is read into mWeb_Thema for the PORTAL row. In the ADRESSE row the same column
        ''' holds the account ID, so what this constant refers to depends on which MODUL row is
        ''' read.
        ''' </summary>
        Const WebThema As String = "FELD3"
    End Structure
    ''' <summary>
    ''' These values are compared with the uppercased MODUL column and used as MODUL when saving.
    ''' </summary>
    Public Structure Gruppe
        ''' <summary>
        ''' CollectData compares these values against an uppercased MODUL, and Save compares them
        ''' case-sensitively, so they must stay uppercase to match in both places.
        ''' </summary>
        Dim dummy As String
        Const Datenbank As String = "DATABASE"
        ''' <summary>
        ''' The company settings live in the row whose MODUL is ADRESSE. The loader Case and the
        ''' Save branch both go through this constant rather than a literal.
        ''' </summary>
        Const Firma As String = "ADRESSE"
        ''' <summary>
        ''' The PATH row holds the file system paths and, in FELD0, the DoNotSaveDocsToDB flag.
        ''' </summary>
        Const Pfad As String = "PATH"
        ''' <summary>
        ''' PORTAL is also the row whose FELD17 is written directly by Reservationen_SetBedingungen
        ''' and Reservationen_DeleteBedingungen through SaveValue.
        ''' </summary>
        Const WebPortal As String = "PORTAL"
        ''' <summary>
        ''' RAPP is the Leistungserfassung row. The shared properties KtoVerfallGLZ,
        ''' NormalArbeitszeit, RappKorePflichtig and BuchDatumGesperrtBis query it directly, and the
        ''' account groups come from the Stamm table, not from this row.
        ''' </summary>
        Const Leistungserfassung As String = "RAPP"
        ''' <summary>
        ''' BAKO is also read by the shared FachAppUseTables property, which checks FLAG1 of this
        ''' row in the database.
        ''' </summary>
        Const Baukontrolle As String = "BAKO"
        Const Registerkontrolle As String = "PEKO"
        Const Sozialhilfe As String = "PEKO_SH"
        ''' <summary>
        ''' FELD0 of the ANBU row is also written on its own by SaveAnbuLastBuchjahr, outside the
        ''' Save method.
        ''' </summary>
        Const Anlagebuchhaltung As String = "ANBU"
        ''' <summary>
        ''' WHG is the only module whose settings are held entirely in FAKTOR columns. No FELD or
        ''' FLAG column is read or written for it.
        ''' </summary>
        Const Wohnungen As String = "WHG"
        Const ProxyServer As String = "PROXY"
        Const Webservices As String = "WSERVICE"
        Const Export As String = "EXPORT"
        Const Portfolio As String = "PORTFOLIO"
        ''' <summary>
        ''' The constant is named Vertragsmanagement but its value is CONTRACTS, so the link to
        ''' GruppeCd.CONTRACTS rests on the value text, not on member names.
        ''' </summary>
        Const Vertragsmanagement As String = "CONTRACTS"
    End Structure
#End Region
    ''' <summary>
    ''' Only the names are used in queries, through ToString, so the numeric values can change
    ''' without effect. Alle = 0 is the default value and means no MODUL filter.
    ''' </summary>
    Public Enum GruppeCd As Integer
        Alle = 0
        ''' <summary>
        ''' The members after Alle are numbered implicitly from 1, DATABASE = 1 up to CONTRACTS =
        ''' 15. The numbers are never stored or compared.
        ''' </summary>
        DATABASE
        ADRESSE
        PATH
        PORTAL
        RAPP
        BAKO
        PEKO
        PEKO_SH
        ANBU
        WHG
        PROXY
        WSERVICE
        EXPORT
        PORTFOLIO
        ''' <summary>
        ''' GruppeCd has no member for the MODUL value ALLE that CurrentDbVersion and GetValue read.
        ''' Alle here means no filter, not that row. A new module needs both a Gruppe constant and a
        ''' member spelled exactly like its value.
        ''' </summary>
        CONTRACTS
    End Enum

    ''' <summary>
    ''' Instance wrapper over the shared fields of Mandant. A new instance does not get its own copy
    ''' of the settings, and setting a property changes the value for every caller.
    ''' </summary>
    Public Class CurrentParameter

        ''' <summary>
        ''' Loads nothing. The properties return the shared fields as they stand, which are Nothing
        ''' for strings and the type default for numbers, dates and Booleans until some load or
        ''' setter fills them.
        ''' </summary>
        Sub New()
        End Sub

        ''' <summary>
        ''' An empty connection string returns at once and loads nothing, so the properties show the
        ''' shared values as they already stand. Account groups are loaded only on request, after
        ''' the module rows.
        ''' </summary>
        Sub New(ByVal key As GruppeCd, ByVal connectString As String, Optional ByVal includeRappKonten As Boolean = False)
            If (connectString.Length = 0) Then Return
            ' The key selects which module rows are read. Fields of other modules are untouched by
            ' this call.
            Me.LoadParameterMandant(key, connectString)
            ' The account groups come from the Stamm table regardless of key, so they are loaded
            ' even when key selects a module other than RAPP.
            If includeRappKonten Then Me.LoadParameterRappKonten(connectString)
        End Sub

        ''' <summary>
        ''' Auto-implemented and held per instance, unlike the other properties here. It is not
        ''' linked to mRapp_ProRata, which loading fills from FLAG4 and RappProRata1 exposes.
        ''' </summary>
        Public Property RappProRata As Boolean

#Region "LoadParameter"
        ''' <summary>
        ''' Queries the SYSTEM rows of Mandant, narrowed to one MODUL unless key is Alle, and passes
        ''' each returned row to CollectData. Only the fields of modules present in the result are
        ''' changed.
        ''' </summary>
        Private Sub LoadParameterMandant(ByVal key As GruppeCd, ByVal connectString As String)
            ' vbTab serves as the space before WHERE.
            Dim sqlText As String = "Select * From Mandant"
            sqlText &= vbTab & "WHERE ID='SYSTEM'"
            ' The enum name becomes the MODUL value, so each GruppeCd name must be spelled exactly
            ' like its Gruppe constant. For example, GruppeCd.PEKO_SH filters on 'PEKO_SH'. With
            ' Alle there is no MODUL filter, every SYSTEM row is read, and each row is handled by
            ' its own branch in CollectData.
            If (key <> GruppeCd.Alle) Then sqlText &= " AND MODUL='" & key.ToString & "'"
            ' pt is the shared provider type, set to SqlServer. A Nothing result is treated like
            ' an empty result, so no field changes.
            Dim dt As DataTable = DataLayer.GetData(sqlText, Nothing, connectString, pt, "", Nothing)
            Dim dr As DataRow
            If dt IsNot Nothing Then
                ' Rows are applied in the order returned. If two rows share a MODUL, the later
                ' row's values win for every field both rows set.
                For Each dr In dt.Rows
                    Me.CollectData(dr)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Called once per row by LoadParameterMandant. It picks a branch by MODUL and copies that
        ''' row's FELD, FLAG and FAKTOR columns into the shared fields. Each branch writes only its
        ''' own module's fields, so rows for different modules never overwrite one another.
        ''' </summary>
        Private Sub CollectData(ByVal dr As DataRow)
            ' MODUL is uppercased before it is compared with the uppercase Gruppe constants. A row
            ' whose MODUL matches no Case is ignored and changes no field.
            Dim key As String = Format.ToString(dr("MODUL")).ToUpper
            ' A MODUL of 'rapp' is uppercased to 'RAPP' and takes the Leistungserfassung branch.
            ' Matching is otherwise exact against the Gruppe constants.
            Select Case key
                Case Mandant.Gruppe.Datenbank
                    ' FELD0 holds the culture name. Save writes the culture back to the same
                    ' column.
                    Mandant.mDB_Kultur = Format.ToString(dr("FELD0"))
                    ' An empty culture is read as de-CH.
                    If (mDB_Kultur.Length = 0) Then mDB_Kultur = "de-CH"
                    ' Always False after loading. The FLAG1 column written by Save is not read
                    ' here.
                    Mandant.mDB_UseProcedures = False

                Case Mandant.Gruppe.Export
                    ' A value that is not a valid date leaves the previous export date unchanged.
                    If Validation.IsDate(dr("FELD0")) Then Mandant.mExport_Adressen1 = CDate(dr("FELD0"))
                    If Validation.IsDate(dr("FELD1")) Then Mandant.mExport_Eigentümer = CDate(dr("FELD1"))
                    ' FELD10 is taken as it stands, with no separator handling, unlike the
                    ' document paths loaded elsewhere.
                    Mandant.mExport_PathXml = Format.ToString(dr("FELD10"))

                Case Mandant.Gruppe.Firma
                    ' FELD0 to FELD4 fill PLZ, Sitz, MWStNr, AccountID and Kanton in that order.
                    ' Save writes them back to the same columns, so the order here and in Save
                    ' must stay the same.
                    Mandant.mFirma_PLZ = Format.ToString(dr("FELD0"))
                    Mandant.mFirma_Sitz = Format.ToString(dr("FELD1"))
                    Mandant.mFirma_MWStNr = Format.ToString(dr("FELD2"))
                    Mandant.mFirma_AccountID = Format.ToString(dr("FELD3"))
                    Mandant.mFirma_Kanton = Format.ToString(dr("FELD4"))
                    ' A port that is not a whole number leaves the previously loaded port in
                    ' place.
                    If Validation.IsGanzzahl(dr("FELD5")) Then Mandant.mFirma_SmtpPortNr = CInt(dr("FELD5"))

                    ' FELD6 to FELD9 are not read for ADRESSE. FELD10 to FELD14 hold the name and
                    ' the mail server settings.
                    Mandant.mFirma_Name = Format.ToString(dr("FELD10"))
                    Mandant.mFirma_MailServer = Format.ToString(dr("FELD11"))
                    Mandant.mFirma_MailServerUserName = Format.ToString(dr("FELD12"))
                    Mandant.mFirma_MailServerPassword = Format.ToString(dr("FELD13"))
                    Mandant.mFirma_MailAbsenderEmail = Format.ToString(dr("FELD14"))

                    ' Each flag is reset to False before its test, so a row without "1" clears a
                    ' True left by an earlier load or a setter.
                    Mandant.mFirma_FlagAdrNrManuell = False
                    ' Only the exact text "1" sets a flag. Empty, null or any other text leaves it
                    ' False. All FLAG columns in this method follow the same rule.
                    If (Format.ToString(dr("FLAG1"))) = "1" Then Mandant.mFirma_FlagAdrNrManuell = True
                    ' SmtpUseDefaultCredentials comes from FLAG2 and SmtpEnableSsl from FLAG3.
                    ' Save writes them to the same flags as "1" or "0", so a save followed by a
                    ' load keeps both.
                    Mandant.mFirma_SmtpUseDefaultCredentials = False
                    If (Format.ToString(dr("FLAG2"))) = "1" Then Mandant.mFirma_SmtpUseDefaultCredentials = True
                    Mandant.mFirma_SmtpEnableSsl = False
                    If (Format.ToString(dr("FLAG3"))) = "1" Then Mandant.mFirma_SmtpEnableSsl = True
                    ' The VAT rate is read from FAKTOR1, not from a FELD column.
                    Mandant.mFirma_MWStSatz = Validation.ToSingle(dr("FAKTOR1"))

                Case Mandant.Gruppe.Pfad
                    ' For PATH the flag is held in FELD0, not in a FLAG column. Save writes "1" or
                    ' "0" there.
                    Dim flag As String = Format.ToString(dr("FELD0"))
                    If flag = "1" Then Mandant.mPath_DoNotSaveDocsToDB = True
                    Mandant.mPath_Vorlagen = Format.ToString(dr("FELD10"))
                    ' A single backslash is treated as no path.
                    If mPath_Vorlagen = "\" Then mPath_Vorlagen = String.Empty
                    Mandant.mPath_Web = Format.ToString(dr("FELD11"))
                    If mPath_Web = "\" Then mPath_Web = String.Empty

                    ' The backslash check runs before the empty check below. A stored "\"
                    ' therefore becomes empty first and then takes the configured report path.
                    Mandant.mPath_Rpt = Format.ToString(dr("FELD12"))
                    If mPath_Rpt = "\" Then mPath_Rpt = String.Empty
                    ' An empty report path falls back to the path in the runtime configuration.
                    If mPath_Rpt.Length = 0 Then
                        ' The fallback is stored in the shared field itself, so a later Save of
                        ' PATH writes the configured path into FELD12.
                        mPath_Rpt = gecko.lib.Runtime.Umgebung.Path.RptFromConfig
                    End If

                    Mandant.mPath_Dokumente = Format.ToString(dr("FELD13"))
                    If mPath_Dokumente = "\" Then mPath_Dokumente = String.Empty
                    ' A non-zero Length counts as True. Only non-empty paths get a trailing
                    ' separator when loaded. Vorlagen, Web and Rpt get theirs only in their
                    ' property getters.
                    If (mPath_Dokumente.Length) Then mPath_Dokumente = Format.AddDirSep(mPath_Dokumente)

                    ' Controllingkarten1 and Schliesspläne follow the same two steps as Dokumente:
                    ' a lone backslash becomes empty, and a non-empty value gets a trailing
                    ' separator.
                    Mandant.mPath_Controllingkarten1 = Format.ToString(dr("FELD14"))
                    If (Mandant.mPath_Controllingkarten1 = "\") Then Mandant.mPath_Controllingkarten1 = String.Empty
                    If (Mandant.mPath_Controllingkarten1.Length) Then Mandant.mPath_Controllingkarten1 = Format.AddDirSep(Mandant.mPath_Controllingkarten1)

                    Mandant.mPath_Schliesspläne = Format.ToString(dr("FELD15"))
                    If (Mandant.mPath_Schliesspläne = "\") Then Mandant.mPath_Schliesspläne = String.Empty
                    If (Mandant.mPath_Schliesspläne.Length) Then Mandant.mPath_Schliesspläne = Format.AddDirSep(Mandant.mPath_Schliesspläne)

                Case Mandant.Gruppe.Leistungserfassung
                    ' FELD1 to FELD3 and FELD5 are not read for RAPP, and Save never writes FELD5
                    ' for this module.
                    Mandant.mRapp_KtoVerfallGLZ = Format.ToString(dr("FELD0"))
                    Mandant.mRapp_KtoGutschriftGLZ = Format.ToString(dr("FELD4"))
                    Mandant.mRapp_UmlageKstEntlastung = Format.ToString(dr("FELD6"))
                    ' BuchDatumGesperrt is kept as raw text here. The shared BuchDatumGesperrtBis
                    ' property instead returns the value only when it parses as a date.
                    Mandant.mRapp_BuchDatumGesperrt = Format.ToString(dr("FELD7"))
                    Mandant.mRapp_UmlageKtoBelastung = Format.ToString(dr("FELD8"))
                    Mandant.mRapp_UmlageKtoEntlastung = Format.ToString(dr("FELD9"))
                    Mandant.mRapp_UmlageBezeichnung = Format.ToString(dr("FELD10"))
                    ' FELD11 and FELD12 feed RappGeNrDatabase and RappGeNrAbfrage. The column
                    ' names in FELD14 and FELD15 are read later, inside the Try.
                    Mandant.mRapp_DatabaseGeNr = Format.ToString(dr("FELD11"))
                    Mandant.mRapp_AbfrageGeNr = Format.ToString(dr("FELD12"))

                    Mandant.mRapp_PfadDokumente = String.Empty
                    Mandant.mRapp_GeNrColNameID = String.Empty
                    Mandant.mRapp_GeNrColNameBEZ = String.Empty
                    ' If reading FELD13 to FELD15 fails, the values already read are kept and the
                    ' rest stay empty because of the reset above.
                    Try
                        Mandant.mRapp_PfadDokumente = Format.ToString(dr("FELD13"))
                        If Mandant.mRapp_PfadDokumente.Length Then
                            Mandant.mRapp_PfadDokumente = Format.AddDirSep(Mandant.mRapp_PfadDokumente)
                            ' A path that is only a directory separator counts as not set.
                            If Mandant.mRapp_PfadDokumente = "\" Then Mandant.mRapp_PfadDokumente = String.Empty
                        End If

                        Mandant.mRapp_GeNrColNameID = Format.ToString(dr("FELD14"))
                        Mandant.mRapp_GeNrColNameBEZ = Format.ToString(dr("FELD15"))
                    Catch
                    End Try

                    Mandant.mRapp_VerrechnungEmpfang = False
                    If (Format.ToString(dr("FLAG1"))) = "1" Then
                        ' FLAG1 chooses the ready-made SQL IN list stored in RangeVerrechnung. 'N'
                        ' is always included, followed by 'E' when receipt is enabled and 'A'
                        ' otherwise.
                        Mandant.mRapp_VerrechnungEmpfang = True
                        'Nicht anpassen: entspricht C++ 'Neu per 01.01.2003
                        Mandant.mRapp_RangeVerrechnung = "('N', 'E')"
                    Else
                        Mandant.mRapp_RangeVerrechnung = "('N', 'A')"
                    End If
                    ' FLAG2 and FLAG3 drive the two GeNr Kontierung switches. Each is reset first,
                    ' so "0" or an empty value clears an earlier True.
                    Mandant.mRapp_KontierungGeNr = False
                    If (Format.ToString(dr("FLAG2"))) = "1" Then
                        Mandant.mRapp_KontierungGeNr = True
                    End If
                    Mandant.mRapp_KontierungGeNrExtern = False
                    If (Format.ToString(dr("FLAG3"))) = "1" Then
                        Mandant.mRapp_KontierungGeNrExtern = True
                    End If

                    ' FLAG4 fills the shared ProRata field exposed by RappProRata1, not the
                    ' instance auto-property RappProRata.
                    Mandant.mRapp_ProRata = False
                    If (Format.ToString(dr("FLAG4"))) = "1" Then
                        Mandant.mRapp_ProRata = True
                    End If

                    Mandant.mRapp_KontierungKORE = False
                    Mandant.mRapp_KontierungAbwGesperrt = False
                    ' If FLAG6 or FLAG7 cannot be read, both stay False because of the reset
                    ' above.
                    Try
                        'Reserve=5
                        If (Format.ToString(dr("FLAG6"))) = "1" Then
                            Mandant.mRapp_KontierungKORE = True
                        End If
                        If (Format.ToString(dr("FLAG7"))) = "1" Then
                            Mandant.mRapp_KontierungAbwGesperrt = True
                        End If
                    Catch
                    End Try

                    Mandant.mRapp_Umrechnungsfaktor = Validation.ToSingle(dr("FAKTOR1"))
                    ' A stored 0 falls back to 0.048.
                    If mRapp_Umrechnungsfaktor = 0 Then Mandant.mRapp_Umrechnungsfaktor = 0.048
                    ' FAKTOR2 is taken through Validation.ToSingle, and a stored 0 stays 0. Only
                    ' the shared NormalArbeitszeit property substitutes 8.0, and only for text
                    ' that is not a Single.
                    Mandant.mRapp_Normalarbeitszeit = Validation.ToSingle(dr("FAKTOR2"))
                    If mRapp_Normalarbeitszeit = 0 Then Mandant.mRapp_Normalarbeitszeit = 0

                Case Mandant.Gruppe.Baukontrolle
                    ' FELD0 is kept as text. Save writes "0" in its place when it is empty.
                    Mandant.mBako_GrundbuchKreisNr = Format.ToString(dr("FELD0"))
                    ' Padded to at least two characters with leading zeros. "5" becomes "05", an
                    ' empty value becomes "00", and longer values stay unchanged.
                    Mandant.mBako_BauEingang = Format.ToString(dr("FELD1")).PadLeft(2, "0"c)
                    ' FELD2 to FELD7 are copied as text. Save replaces empty ones with "-" before
                    ' writing, so after a save and a reload they come back as "-", not empty.
                    Mandant.mBako_BauBewilligung = Format.ToString(dr("FELD2"))
                    Mandant.mBako_Baubeginn = Format.ToString(dr("FELD3"))
                    Mandant.mBako_Bauende = Format.ToString(dr("FELD4"))
                    Mandant.mBako_BfsNr = Format.ToString(dr("FELD5"))
                    Mandant.mBako_BfsUserName = Format.ToString(dr("FELD6"))
                    Mandant.mBako_BfsUserKennwort = Format.ToString(dr("FELD7"))
                    ' The separator comes from FELD9, and FELD8 is not read for BAKO. An empty
                    ' separator is saved as "-".
                    Mandant.mBako_ParzIdSeparator = Format.ToString(dr("FELD9"))

                    Mandant.mBako_PfadDokumente = Format.ToString(dr("FELD10"))
                    If (Mandant.mBako_PfadDokumente = "\") Then Mandant.mBako_PfadDokumente = String.Empty
                    If (Mandant.mBako_PfadDokumente.Length) Then Mandant.mBako_PfadDokumente = Format.AddDirSep(Mandant.mBako_PfadDokumente)

                    ' The flags read for BAKO are FLAG1, FLAG3, FLAG5, FLAG6, FLAG7 and FLAG8.
                    ' FLAG2 and FLAG4 are neither read nor written here.
                    Mandant.mBako_FachAppUseTables = False
                    If (Format.ToString(dr("FLAG1"))) = "1" Then
                        Mandant.mBako_FachAppUseTables = True
                    End If
                    Mandant.mBako_ParzIdExtend = False
                    If (Format.ToString(dr("FLAG3"))) = "1" Then
                        Mandant.mBako_ParzIdExtend = True
                    End If
                    Mandant.mBako_ViewDokumenteExcludeIndex = False
                    If (Format.ToString(dr("FLAG5"))) = "1" Then
                        Mandant.mBako_ViewDokumenteExcludeIndex = True
                    End If
                    Mandant.mBako_ParzIdNachGbNr = False
                    If (Format.ToString(dr("FLAG6"))) = "1" Then
                        Mandant.mBako_ParzIdNachGbNr = True
                    End If
                    Mandant.mBako_ParzelleNoGebäudeVersNr = False
                    If (Format.ToString(dr("FLAG7"))) = "1" Then
                        Mandant.mBako_ParzelleNoGebäudeVersNr = True
                    End If
                    Mandant.mBako_GrundbuchKreisNrMelden = False
                    If (Format.ToString(dr("FLAG8"))) = "1" Then
                        Mandant.mBako_GrundbuchKreisNrMelden = True
                    End If


                    Mandant.mBako_Brieftaxe = Validation.ToSingle(dr("FAKTOR2"))
                    ' A stored 0 becomes 5.
                    If (Mandant.mBako_Brieftaxe = 0) Then Mandant.mBako_Brieftaxe = 5
                    ' This must run before FAKTOR4 is read, because the sum below uses the
                    ' defaulted value.
                    Mandant.mBako_TageRechtskraft = CSng(Validation.ToSingle(dr("FAKTOR3")))
                    ' A stored 0 becomes 20 days. This 20 is also the value added in the FAKTOR4
                    ' sum.
                    If (Mandant.mBako_TageRechtskraft = 0) Then Mandant.mBako_TageRechtskraft = 20
                    Mandant.mBako_TageVerfallBewilligung = CSng(Validation.ToSingle(dr("FAKTOR4")))
                    If (Mandant.mBako_TageVerfallBewilligung = 0) Then
                        ' When no offset is stored, the result is fixed at 385, which is 365 plus
                        ' the default TageRechtskraft of 20. A stored FAKTOR3 is not added in this
                        ' case.
                        Mandant.mBako_TageVerfallBewilligung = 365 + 20
                    Else
                        ' FAKTOR4 holds an offset that is added to TageRechtskraft.
                        ' TageRechtskraft must therefore already be read and defaulted, which is
                        ' why FAKTOR3 is read first. For example, FAKTOR3 = 30 and FAKTOR4 = 365
                        ' give 395, and FAKTOR3 = 0 with FAKTOR4 = 10 gives 20 + 10 = 30.
                        Mandant.mBako_TageVerfallBewilligung = Mandant.mBako_TageRechtskraft + Mandant.mBako_TageVerfallBewilligung
                    End If
                    ' FAKTOR5 gets no default, so a stored 0 stays 0.
                    Mandant.mBako_TageVorlaufAuflagen = CSng(Validation.ToSingle(dr("FAKTOR5")))

                Case Mandant.Gruppe.Sozialhilfe
                    ' FELD0 and FELD4 to FELD10 are not read for PEKO_SH. Save writes back exactly
                    ' FELD1, FELD2, FELD3 and FELD11.
                    Mandant.mPekoSH_Institutionscode1 = Format.ToString(dr("FELD1"))
                    Mandant.mPekoSH_SedexSenderID = Format.ToString(dr("FELD2"))
                    Mandant.mPekoSH_SedexEmpfängerID = Format.ToString(dr("FELD3"))
                    Mandant.mPekoSH_SedexPath = Format.ToString(dr("FELD11"))

                Case Mandant.Gruppe.Registerkontrolle
                    ' FELD1 is converted to an Integer here, and Save writes it back with
                    ' Integer.ToString.
                    Mandant.mPeko_SchreibweiseAnreden = Validation.ToInteger(dr("FELD1"))
                    ' Stored as text with no check against the keys returned by
                    ' GetFachapplikationen.
                    Mandant.mPeko_Fachapplikation = Format.ToString(dr("FELD2"))
                    ' The document path gets the same normalisation as the other module paths: a
                    ' lone backslash becomes empty, and a non-empty value gets a trailing
                    ' separator.
                    Mandant.mPeko_PfadDokumente = Format.ToString(dr("FELD10"))
                    If (Mandant.mPeko_PfadDokumente = "\") Then Mandant.mPeko_PfadDokumente = String.Empty
                    If (Mandant.mPeko_PfadDokumente.Length) Then Mandant.mPeko_PfadDokumente = Format.AddDirSep(Mandant.mPeko_PfadDokumente)
                    ' FELD11 and FELD12 are copied without checks into PekoEinwohnerDef and
                    ' PekoAdressDefPost.
                    Mandant.mPeko_EinwohnerDef = Format.ToString(dr("FELD11"))
                    Mandant.mPeko_AdressDefPost = Format.ToString(dr("FELD12"))
                    ' These defaults survive only if reading the column below throws. A readable
                    ' column replaces them, even when it is empty.
                    Mandant.mPeko_ObjektDef = "10,11,13,15,16"
                    Mandant.mPeko_ExcludeEigentumsArt = "81,82,83"
                    ' FELD13 and FELD14 are read in order. If FELD14 fails after FELD13 succeeds,
                    ' ObjektDef takes the column value and ExcludeEigentumsArt keeps its default.
                    Try
                        Mandant.mPeko_ObjektDef = Format.ToString(dr("FELD13"))
                        Mandant.mPeko_ExcludeEigentumsArt = Format.ToString(dr("FELD14"))
                    Catch
                    End Try

                    ' The flags read for PEKO are FLAG1, FLAG2, FLAG3, FLAG5 and FLAG6. FLAG4 is
                    ' neither read nor written for this module.
                    Mandant.mPeko_Nachkommenssteuern = False
                    If (Format.ToString(dr("FLAG1"))) = "1" Then
                        Mandant.mPeko_Nachkommenssteuern = True
                    End If
                    Mandant.mPeko_UpdateEigentumstabelle = False
                    If (Format.ToString(dr("FLAG2"))) = "1" Then
                        Mandant.mPeko_UpdateEigentumstabelle = True
                    End If
                    Mandant.mPeko_KostenEffektivIsDifferenzToAkonto = False
                    If (Format.ToString(dr("FLAG3"))) = "1" Then
                        Mandant.mPeko_KostenEffektivIsDifferenzToAkonto = True
                    End If
                    Mandant.mPeko_PrintNotEigentumsarten = False
                    If (Format.ToString(dr("FLAG5"))) = "1" Then
                        Mandant.mPeko_PrintNotEigentumsarten = True
                    End If
                    Mandant.mPeko_EigentümerPaareEinzeln = False
                    If (Format.ToString(dr("FLAG6"))) = "1" Then
                        Mandant.mPeko_EigentümerPaareEinzeln = True
                    End If

                Case Mandant.Gruppe.Anlagebuchhaltung
                    ' LastBuchJahr stays text. Save stores "-" when "01.01." followed by this text
                    ' is not a date.
                    Mandant.mAnbu_LastBuchJahr = Format.ToString(dr("FELD0"))
                    ' FELD1 is copied unchanged into AnbuDefaultMandant.
                    Mandant.mAnbu_DefaultMandant = Format.ToString(dr("FELD1"))
                    Mandant.mAnbu_PfadDokumente = Format.ToString(dr("FELD10"))
                    If (Mandant.mAnbu_PfadDokumente = "\") Then Mandant.mAnbu_PfadDokumente = String.Empty
                    If (Mandant.mAnbu_PfadDokumente.Length) Then Mandant.mAnbu_PfadDokumente = Format.AddDirSep(Mandant.mAnbu_PfadDokumente)

                Case Mandant.Gruppe.Portfolio
                    ' PORTFOLIO uses only FELD10 to FELD13, and Save writes exactly these four
                    ' columns back.
                    Mandant.mPortfolio_MailSchadensmeldung = Format.ToString(dr("FELD10"))
                    Mandant.mPortfolio_KostenartenUnterhalt = Format.ToString(dr("FELD11"))
                    Mandant.mPortfolio_KostenartenBetrieb = Format.ToString(dr("FELD12"))
                    Mandant.mPortfolio_KostenartenVerwaltung = Format.ToString(dr("FELD13"))

                Case Mandant.Gruppe.Vertragsmanagement
                    ' FELD10 is the only column used for CONTRACTS, both here and in Save.
                    Mandant.mVertrag_MailManager = Format.ToString(dr("FELD10"))

                Case Mandant.Gruppe.Wohnungen
                    ' FAKTOR1 and FAKTOR4 become Integer, and FAKTOR2 and FAKTOR3 become Long.
                    ' Save writes each back through ToString.
                    Mandant.mSchlüssel_Schrankfächer = Validation.ToInteger(dr("FAKTOR1"))
                    Mandant.mKostenmiete_MaxEinkommen = Validation.ToLong(dr("FAKTOR2"))
                    Mandant.mKostenmiete_MaxVermögen = Validation.ToLong(dr("FAKTOR3"))
                    Mandant.mKostenmiete_FaktorMietzinse = Validation.ToInteger(dr("FAKTOR4"))

                Case Mandant.Gruppe.Webservices
                    ' FLAG1 is the only column used for WSERVICE, both here and in Save.
                    Mandant.mWebservice_UseConfigSettings = False
                    If (Format.ToString(dr("FLAG1"))) = "1" Then
                        Mandant.mWebservice_UseConfigSettings = True
                    End If

                Case Mandant.Gruppe.WebPortal
                    ' UpdatedBy and UpdatedWhen come only from the PORTAL row, so they show who
                    ' last changed the web portal settings.
                    Mandant._updatedBy = Format.ToString(dr("BENUTZER"))
                    ' MDATUM is kept as text and is not parsed as a date.
                    Mandant._updatedWhen = Format.ToString(dr("MDATUM"))
                    ' FELD1 is exposed through the property WebAccountRegistryPWD.
                    Mandant.mWeb_AccountRegistryID = Format.ToString(dr("FELD1"))
                    ' s is reused for FELD2, FELD4 and FELD6. Each value is tested for length
                    ' before it is split.
                    Dim s As String = Format.ToString(dr("FELD2"))
                    If s.Length Then
                        ' FELD2 holds "from-to" and must split into exactly two parts. For
                        ' example, "08:00 - 12:00" gives "08:00" and "12:00". Any other count of
                        ' parts leaves both values unchanged.
                        Dim strArr() As String = s.Split("-"c)
                        ' "08:00" without a dash gives one part, and "08-12-14" gives three. Both
                        ' leave the block times as they were.
                        If strArr.Length = 2 Then
                            Mandant.mWeb_AppointmentBlockVON = strArr(0).Trim
                            Mandant.mWeb_AppointmentBlockBIS = strArr(1).Trim
                        End If
                    End If

                    ' FELD3 is the column named by DefTbl.WebThema.
                    Mandant.mWeb_Thema = Format.ToString(dr("FELD3"))
                    s = Format.ToString(dr("FELD4"))
                    If s.Length Then
                        ' FELD4 follows the same "from-to" rule for check-in and check-out.
                        Dim strArr() As String = s.Split("-"c)
                        If strArr.Length = 2 Then
                            Mandant.mWeb_AppointmentCheckIn = strArr(0).Trim
                            Mandant.mWeb_AppointmentCheckOut = strArr(1).Trim
                        End If
                    End If
                    Mandant.mWeb_AppointmentNutzungsartenExcluded = Format.ToString(dr("FELD5"))
                    ' "07:30-18:00" sets HourFrom to "07:30" and HourTo to "18:00".
                    s = Format.ToString(dr("FELD6"))
                    If s.Length Then
                        ' A value without "-" sets only HourFrom and leaves HourTo at its previous
                        ' value.
                        If s.Contains("-") Then
                            ' Contains("-") ensures at least two parts, but "7-12-18" gives three
                            ' parts and changes neither hour.
                            Dim strArr() As String = s.Split("-"c)
                            If strArr.Length = 2 Then
                                Mandant.mWeb_AppointmentHourFrom = strArr(0).Trim
                                Mandant.mWeb_AppointmentHourTo = strArr(1).Trim
                            End If
                        Else
                            ' A value without a dash is stored as it was read, without the Trim
                            ' applied to split parts.
                            Mandant.mWeb_AppointmentHourFrom = s
                        End If
                    End If
                    ' FELD7 is kept as text and is not checked as a date.
                    Mandant.mWeb_AppointmentDatumBis = Format.ToString(dr("FELD7"))
                    Mandant.mWeb_Admin_Email = Format.ToString(dr("FELD11"))
                    ' FELD12 holds the reservation URL, exposed as WebAppointmentReservationUrl.
                    Mandant.mWeb_Appointment_Url = Format.ToString(dr("FELD12"))
                    ' These are reset first, so columns the Try below cannot read stay empty and
                    ' do not keep old values.
                    Mandant.mWeb_Meldungen_Email = ""
                    Mandant.mWeb_Appointment_Email_Verantwortlich = ""
                    Mandant.mWeb_Appointment_Email_InfoAn = ""
                    Mandant.mWeb_AppointmentFileBedingungen = ""
                    Mandant.mWeb_AppointmentLinkPreisliste = ""
                    Mandant.mWeb_AbsenderAdresse = ""
                    Try
                        Mandant.mWeb_Meldungen_Email = Format.ToString(dr("FELD13"))
                        ' FELD14 fills InfoAn and FELD15 fills Verantwortlich. Save writes them
                        ' back to the same two columns in the same order.
                        Mandant.mWeb_Appointment_Email_InfoAn = Format.ToString(dr("FELD14"))
                        Mandant.mWeb_Appointment_Email_Verantwortlich = Format.ToString(dr("FELD15"))
                        Mandant.mWeb_AbsenderAdresse = Format.ToString(dr("FELD16"))
                        Mandant.mWeb_AppointmentFileBedingungen = Format.ToString(dr("FELD17"))
                        Mandant.mWeb_AppointmentLinkPreisliste = Format.ToString(dr("FELD18"))
                        Mandant.mWeb_Event_Url = Format.ToString(dr("FELD19"))
                    Catch
                    End Try

                    ' The flags read for PORTAL are FLAG1, FLAG2, FLAG4 and FLAG5, each reset to
                    ' False before its test.
                    Mandant.mWeb_AppointmentAdresseErforderlich = False
                    If (Format.ToString(dr("FLAG1"))) = "1" Then
                        Mandant.mWeb_AppointmentAdresseErforderlich = True
                    End If
                    Mandant.mWeb_AppointmentPrintAnschriftLinks = False
                    If (Format.ToString(dr("FLAG2"))) = "1" Then
                        Mandant.mWeb_AppointmentPrintAnschriftLinks = True
                    End If
                    ' 0.10.2018: Reserve=3
                    Mandant.mWeb_AppointmentPrintPreise = False
                    If (Format.ToString(dr("FLAG4"))) = "1" Then
                        Mandant.mWeb_AppointmentPrintPreise = True
                    End If
                    Mandant.mWeb_AppointmentUseShortEventList = False
                    If (Format.ToString(dr("FLAG5"))) = "1" Then
                        Mandant.mWeb_AppointmentUseShortEventList = True
                    End If

                Case Mandant.Gruppe.ProxyServer
                    ' The proxy port stays text from FELD1, unlike the SMTP port of ADRESSE, which
                    ' is parsed as an Integer.
                    Mandant.mProxy_ServerName = Format.ToString(dr("FELD0"))
                    Mandant.mProxy_PortNr = Format.ToString(dr("FELD1"))
                    Mandant.mProxy_Domain = Format.ToString(dr("FELD2"))
                    ' FELD10 to FELD12 hold UserName, UserKennwort and Adresse. Save writes the
                    ' three back to the same columns.
                    Mandant.mProxy_UserName = Format.ToString(dr("FELD10"))
                    Mandant.mProxy_UserKennwort = Format.ToString(dr("FELD11"))
                    Mandant.mProxy_Adresse = Format.ToString(dr("FELD12"))
                    ' FLAG1 gives UseProxy and FLAG2 gives BypassOnLocal. Both are reset first.
                    Mandant.mProxy_UseProxy = False
                    If (Format.ToString(dr("FLAG1"))) = "1" Then
                        Mandant.mProxy_UseProxy = True
                    End If
                    Mandant.mProxy_BypassOnLocal = False
                    If (Format.ToString(dr("FLAG2"))) = "1" Then
                        Mandant.mProxy_BypassOnLocal = True
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Public, so the account groups can be reloaded on their own, without reloading module
        ''' rows.
        ''' </summary>
        Public Sub LoadParameterRappKonten(ByVal connectString As String)
            ' Selects account rows (TYP 'K') from Stamm and drops VCODE V, P and I. Sorting by
            ' VCODE and ID puts repeated pairs next to each other for the skip test below.
            Dim sql As String = "SELECT "
            sql &= "VCODE"
            sql &= ", ID"
            sql &= ", BEZ"
            sql &= " FROM Stamm"
            sql &= " WHERE TYP='K'"
            sql &= " AND VCODE NOT IN ('V', 'P', 'I')"
            sql &= " ORDER BY VCODE, ID"
            ' A Nothing result skips the whole block, so every range string and both lists keep
            ' their earlier contents.
            Dim dt As DataTable = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
            If dt IsNot Nothing Then
                'Must check for KtoAbsenz-Range
                Dim statusAlt As String = String.Empty
                ' statusAlt and nrAlt hold the previous row's VCODE and ID. Because both start
                ' empty, the first row is processed unless its VCODE and ID are both empty.
                Dim nrAlt As String = String.Empty
                Dim rangeBisStd As String = String.Empty
                Dim rangeFerien As String = String.Empty
                Dim rangeKomp As String = String.Empty
                Dim rangeKompU As String = String.Empty
                Dim rangeKompB As String = String.Empty
                ' sb collects X and Y accounts and becomes RangeKtoNichtBezahlt.
                Dim sb As String = String.Empty
                ' sb1 collects T, K and G accounts and becomes RangeKtoKorrekturen.
                Dim sb1 As String = String.Empty
                ' sbKtoGLZ, sbKtoMinus and sbKtoPlus become RangeKtoKorrGLZ, RangeKtoKorrGLZminus
                ' and RangeKtoKorrGLZplus.
                Dim sbKtoGLZ As String = String.Empty
                Dim sbKtoMinus As String = String.Empty
                Dim sbKtoPlus As String = String.Empty
                ' sbStringUeberStd collects T accounts and becomes RangeKtoKorrUeberStd.
                Dim sbStringUeberStd As String = String.Empty
                Dim status As String
                Dim nr As String
                ' For the rows (K,'300'), (K,'300') and (U,'50'), the second K row is skipped.
                ' sbKtoGLZ and sbKtoMinus end as "'300',", and rangeBisStd and rangeFerien end as
                ' "'50',".
                For Each dr As DataRow In dt.Rows
                    status = Format.ToString(dr("VCODE"))
                    nr = Format.ToString(dr("ID"))
                    ' Skips a row only when both VCODE and ID equal those of the previous row. The
                    ' ORDER BY VCODE, ID puts such repeats next to each other, so no account is
                    ' listed twice in a group.
                    If Not nrAlt = nr Or Not statusAlt = status Then
                        If status = "X" Or status = "Y" Then
                            sb &= "'" & nr & "',"
                        ElseIf status = "F" Or status = "U" Then
                            ' F and U both count as absences. U accounts also go into the holiday
                            ' list, so every holiday account appears in the absence list as well.
                            rangeBisStd &= "'" & nr & "',"
                            If status = "U" Then
                                rangeFerien &= "'" & nr & "',"
                            End If
                        ElseIf status = "B" Or status = "C" Then
                            ' B and C both count as compensation. C is then collected into
                            ' rangeKompB, which is stored as KompensationG, and B into rangeKompU,
                            ' which is stored as KompensationU.
                            rangeKomp &= "'" & nr & "',"
                            If status = "C" Then
                                rangeKompB &= "'" & nr & "',"
                            ElseIf status = "B" Then
                                rangeKompU &= "'" & nr & "',"
                            End If
                        ElseIf status = "T" Then
                            ' T accounts go into both the general correction list and the overtime
                            ' correction list.
                            sb1 &= "'" & nr & "',"
                            sbStringUeberStd &= "'" & nr & "',"
                        ElseIf status = "K" Or status = "G" Then
                            ' K and G accounts go into the general correction list and the GLZ
                            ' list. K also goes into the minus list and G into the plus list.
                            sb1 &= "'" & nr & "',"
                            sbKtoGLZ &= "'" & nr & "',"
                            If status = "K" Then
                                sbKtoMinus &= "'" & nr & "',"
                            Else
                                ' Only G reaches this Else, because the enclosing branch admits
                                ' only K and G.
                                sbKtoPlus &= "'" & nr & "',"
                            End If
                            ' The ID and BEZ lists are extended together, so index i of one always
                            ' matches index i of the other. They are not cleared here, and the
                            ' IndexOf check keeps IDs unique across repeated loads.
                            If mRapp_alKtoKorrekturGlzID.IndexOf(nr) = -1 Then
                                mRapp_alKtoKorrekturGlzID.Add(nr)
                                ' BEZ is added only together with a new ID, so a second
                                ' description for an ID that is already listed is not added.
                                mRapp_alKtoKorrekturGlzBEZ.Add(Format.ToString(dr("BEZ")))
                            End If
                        End If
                    End If
                    ' Updated on every row, skipped or not, so each comparison looks at the row
                    ' just before.
                    statusAlt = status
                    nrAlt = nr
                Next

                ' Each list was built as quoted items with a trailing comma. The trailing comma is
                ' removed and the list is put in parentheses, so "'10','12'," becomes
                ' "('10','12')". A group with no accounts stays an empty string, not "()".
                If sb.Length Then
                    ' Substring(0, Length - 1) drops exactly the trailing comma. The Length test
                    ' keeps an empty list from calling Substring(0, -1).
                    sb = sb.Substring(0, sb.Length - 1)
                    sb = "(" & sb & ")"
                End If

                ' rangeBisStd becomes RangeKtoAbsenzen and holds the F and U accounts.
                If rangeBisStd.Length Then
                    rangeBisStd = rangeBisStd.Substring(0, rangeBisStd.Length - 1)
                    rangeBisStd = "(" & rangeBisStd & ")"
                End If
                ' rangeFerien holds only U accounts and becomes RangeKtoFerien.
                If rangeFerien.Length Then
                    rangeFerien = rangeFerien.Substring(0, rangeFerien.Length - 1)
                    rangeFerien = "(" & rangeFerien & ")"
                End If

                ' All eleven lists are trimmed and wrapped the same way. With K '9' before T '7'
                ' in sort order, sb1 ends as "('9','7')".
                If sb1.Length Then
                    sb1 = sb1.Substring(0, sb1.Length - 1)
                    sb1 = "(" & sb1 & ")"
                End If
                If sbStringUeberStd.Length Then
                    sbStringUeberStd = sbStringUeberStd.Substring(0, sbStringUeberStd.Length - 1)
                    sbStringUeberStd = "(" & sbStringUeberStd & ")"
                End If
                If sbKtoGLZ.Length Then
                    sbKtoGLZ = sbKtoGLZ.Substring(0, sbKtoGLZ.Length - 1)
                    sbKtoGLZ = "(" & sbKtoGLZ & ")"
                End If
                If sbKtoMinus.Length Then
                    sbKtoMinus = sbKtoMinus.Substring(0, sbKtoMinus.Length - 1)
                    sbKtoMinus = "(" & sbKtoMinus & ")"
                End If
                If sbKtoPlus.Length Then
                    sbKtoPlus = sbKtoPlus.Substring(0, sbKtoPlus.Length - 1)
                    sbKtoPlus = "(" & sbKtoPlus & ")"
                End If
                ' rangeKomp holds B and C together, while rangeKompU and rangeKompB split them by
                ' code.
                If rangeKomp.Length Then
                    rangeKomp = rangeKomp.Substring(0, rangeKomp.Length - 1)
                    rangeKomp = "(" & rangeKomp & ")"
                End If
                If rangeKompU.Length Then
                    rangeKompU = rangeKompU.Substring(0, rangeKompU.Length - 1)
                    rangeKompU = "(" & rangeKompU & ")"
                End If
                If rangeKompB.Length Then
                    rangeKompB = rangeKompB.Substring(0, rangeKompB.Length - 1)
                    rangeKompB = "(" & rangeKompB & ")"
                End If
                ' These are assigned only when the query returned a table. Otherwise the
                ' previously loaded groups stay in place.
                Mandant.mRapp_RangeKtoNichtBezahlt = sb
                Mandant.mRapp_RangeKtoAbsenzen = rangeBisStd
                Mandant.mRapp_RangeKtoFerien = rangeFerien
                Mandant.mRapp_RangeKtoKompensation = rangeKomp
                Mandant.mRapp_RangeKtoKompensationG = rangeKompB
                Mandant.mRapp_RangeKtoKompensationU = rangeKompU
                Mandant.mRapp_RangeKtoKorrekturen = sb1
                Mandant.mRapp_RangeKtoKorrGLZ = sbKtoGLZ
                Mandant.mRapp_RangeKtoKorrGLZminus = sbKtoMinus
                Mandant.mRapp_RangeKtoKorrGLZplus = sbKtoPlus
                Mandant.mRapp_RangeKtoKorrUeberStd = sbStringUeberStd

                ' Trims the list capacity to the current count once loading is done.
                mRapp_alKtoKorrekturGlzID.TrimToSize()
                mRapp_alKtoKorrekturGlzBEZ.TrimToSize()
            End If

        End Sub

#End Region

#Region "MandantenProperties"
        ''' <summary>
        ''' _id is not read by any load in this class, and Save always writes "SYSTEM" as the ID key
        ''' instead of this value.
        ''' </summary>
        Public Property ID() As String
            Get
                ID = Mandant._id
            End Get
            Set(ByVal value As String)
                Mandant._id = value
            End Set
        End Property

        ''' <summary>
        ''' A True set here lasts until the next DATABASE load, which resets it. Save writes the
        ''' current value to FLAG1.
        ''' </summary>
        Public Property DbUseProzeduren() As Boolean
            Get
                DbUseProzeduren = mDB_UseProcedures
            End Get
            Set(ByVal Value As Boolean)
                mDB_UseProcedures = Value
            End Set
        End Property
        ''' <summary>
        ''' After a DATABASE row has been loaded this is not empty, because an empty column gives
        ''' de-CH. A setter can still store an empty value.
        ''' </summary>
        Public Property DbKultur() As String
            Get
                Return mDB_Kultur
            End Get
            Set(ByVal Value As String)
                mDB_Kultur = Value
            End Set
        End Property

        Public Property ExportPathXml As String
            Get
                Return mExport_PathXml
            End Get
            Set(value As String)
                mExport_PathXml = value
            End Set
        End Property

        ''' <summary>
        ''' Save writes this date as dd.MM.yyyy, so any time part is lost on a save followed by a
        ''' load.
        ''' </summary>
        Public Property ExportAdressenLast As Date
            Get
                Return mExport_Adressen1
            End Get
            Set(value As Date)
                mExport_Adressen1 = value
            End Set
        End Property

        Public Property ExportEigentümerLast As Date
            Get
                Return mExport_Eigentümer
            End Get
            Set(value As Date)
                mExport_Eigentümer = value
            End Set
        End Property

        Public Property Webservice_UseConfigSettings() As Boolean
            Get
                Return mWebservice_UseConfigSettings
            End Get
            Set(ByVal Value As Boolean)
                mWebservice_UseConfigSettings = Value
            End Set
        End Property

        ''' <summary>
        ''' The proxy properties read and write the PROXY fields directly. Save for PROXY writes all
        ''' eight back, with the two Booleans as "1" or "0".
        ''' </summary>
        Public Property Proxy_UseProxy() As Boolean
            Get
                Return mProxy_UseProxy
            End Get
            Set(ByVal Value As Boolean)
                mProxy_UseProxy = Value
            End Set
        End Property
        Public Property Proxy_Adresse() As String
            Get
                Return mProxy_Adresse
            End Get
            Set(ByVal Value As String)
                mProxy_Adresse = Value
            End Set
        End Property
        Public Property Proxy_BypassOnLocal() As Boolean
            Get
                Return mProxy_BypassOnLocal
            End Get
            Set(ByVal Value As Boolean)
                mProxy_BypassOnLocal = Value
            End Set
        End Property
        Public Property Proxy_ServerName() As String
            Get
                Return mProxy_ServerName
            End Get
            Set(ByVal Value As String)
                mProxy_ServerName = Value
            End Set
        End Property
        ''' <summary>
        ''' Text, so no numeric check happens when the port is set or saved.
        ''' </summary>
        Public Property Proxy_PortNr() As String
            Get
                Proxy_PortNr = mProxy_PortNr
            End Get
            Set(ByVal Value As String)
                mProxy_PortNr = Value
            End Set
        End Property
        Public Property Proxy_UserName() As String
            Get
                Return mProxy_UserName
            End Get
            Set(ByVal Value As String)
                mProxy_UserName = Value
            End Set
        End Property
        Public Property Proxy_UserKennwort() As String
            Get
                Return mProxy_UserKennwort
            End Get
            Set(ByVal Value As String)
                mProxy_UserKennwort = Value
            End Set
        End Property
        Public Property Proxy_Domain() As String
            Get
                Return mProxy_Domain
            End Get
            Set(ByVal Value As String)
                mProxy_Domain = Value
            End Set
        End Property

        Public Property FirmaName() As String
            Get
                Return mFirma_Name
            End Get
            Set(ByVal Value As String)
                mFirma_Name = Value
            End Set
        End Property
        Public Property FirmaPLZ() As String
            Get
                Return mFirma_PLZ
            End Get
            Set(ByVal Value As String)
                mFirma_PLZ = Value
            End Set
        End Property
        Public Property FirmaKanton() As String
            Get
                Return mFirma_Kanton
            End Get
            Set(ByVal Value As String)
                mFirma_Kanton = Value
            End Set
        End Property
        Public Property FirmaSitz() As String
            Get
                Return mFirma_Sitz
            End Get
            Set(ByVal Value As String)
                mFirma_Sitz = Value
            End Set
        End Property
        Public Property FirmaAccountID() As String
            Get
                Return mFirma_AccountID
            End Get
            Set(ByVal Value As String)
                mFirma_AccountID = Value
            End Set
        End Property
        Public Property FirmaMailServer() As String
            Get
                Return mFirma_MailServer
            End Get
            Set(ByVal Value As String)
                mFirma_MailServer = Value
            End Set
        End Property
        ''' <summary>
        ''' Save writes this Integer into FELD5 of ADRESSE with ToString.
        ''' </summary>
        Public Property FirmaSmtpPortNr() As Integer
            Get
                Return mFirma_SmtpPortNr
            End Get
            Set(ByVal Value As Integer)
                mFirma_SmtpPortNr = Value
            End Set
        End Property
        ''' <summary>
        ''' Backed by mFirma_MailAbsenderEmail, which is loaded from and saved to FELD14 of ADRESSE.
        ''' </summary>
        Public Property FirmaMailAbsenderMail() As String
            Get
                Return mFirma_MailAbsenderEmail
            End Get
            Set(ByVal Value As String)
                mFirma_MailAbsenderEmail = Value
            End Set
        End Property
        Public Property FirmaSmtpEnableSsl() As Boolean
            Get
                Return mFirma_SmtpEnableSsl
            End Get
            Set(ByVal Value As Boolean)
                mFirma_SmtpEnableSsl = Value
            End Set
        End Property
        Public Property FirmaSmtpUseDefaultCredentials() As Boolean
            Get
                Return mFirma_SmtpUseDefaultCredentials
            End Get
            Set(ByVal Value As Boolean)
                mFirma_SmtpUseDefaultCredentials = Value
            End Set
        End Property
        Public Property FirmaMailServerUserName() As String
            Get
                Return mFirma_MailServerUserName
            End Get
            Set(ByVal Value As String)
                mFirma_MailServerUserName = Value
            End Set
        End Property
        Public Property FirmaMailServerPassword() As String
            Get
                Return mFirma_MailServerPassword
            End Get
            Set(ByVal Value As String)
                mFirma_MailServerPassword = Value
            End Set
        End Property

        Public Property FirmaFlagAdrNrManuell() As Boolean
            Get
                Return mFirma_FlagAdrNrManuell
            End Get
            Set(ByVal Value As Boolean)
                mFirma_FlagAdrNrManuell = Value
            End Set
        End Property

        Public Property FirmaMwstNr() As String
            Get
                Return mFirma_MWStNr
            End Get
            Set(ByVal Value As String)
                mFirma_MWStNr = Value
            End Set
        End Property

        Public Property FirmaMwstSatz() As Single
            Get
                Return mFirma_MWStSatz
            End Get
            Set(ByVal Value As Single)
                mFirma_MWStSatz = Value
            End Set
        End Property

        ''' <summary>
        ''' Held in FELD0 of the PATH row, not in a FLAG column.
        ''' </summary>
        Public Property PathDoNotSaveDocsToDB As Boolean
            Get
                Return Mandant.mPath_DoNotSaveDocsToDB
            End Get
            Set(ByVal value As Boolean)
                Mandant.mPath_DoNotSaveDocsToDB = value
            End Set
        End Property
        ''' <summary>
        ''' Path getters add a trailing separator when the stored value is not empty. Setters store
        ''' the value as given, and an empty path stays empty.
        ''' </summary>
        Public Property PathRpt() As String
            Get
                Dim s As String = Mandant.mPath_Rpt
                If (s.Length) Then s = Format.AddDirSep(s)
                Return s
            End Get
            Set(value As String)
                Mandant.mPath_Rpt = value
            End Set
        End Property


        Public Property PathVorlagen() As String
            Get
                Dim s As String = Mandant.mPath_Vorlagen
                If (s.Length) Then s = Format.AddDirSep(s)
                Return s
            End Get
            Set(value As String)
                Mandant.mPath_Vorlagen = value
            End Set
        End Property
        Public Property PathDokumente() As String
            Get
                Dim s As String = Mandant.mPath_Dokumente
                If (s.Length) Then s = Format.AddDirSep(s)
                Return s
            End Get
            Set(value As String)
                Mandant.mPath_Dokumente = value
            End Set
        End Property
        Public Property PathControllingkarten1() As String
            Get
                Dim s As String = Mandant.mPath_Controllingkarten1
                If (s.Length) Then s = Format.AddDirSep(Mandant.mPath_Controllingkarten1)
                Return s
            End Get
            Set(value As String)
                Mandant.mPath_Controllingkarten1 = value
            End Set
        End Property
        Public Property PathSchliesspläne() As String
            Get
                Dim s As String = Mandant.mPath_Schliesspläne
                If (s.Length) Then s = Format.AddDirSep(Mandant.mPath_Schliesspläne)
                Return s
            End Get
            Set(value As String)
                Mandant.mPath_Schliesspläne = value
            End Set
        End Property
        Public Property PathWeb() As String
            Get
                Dim s As String = Mandant.mPath_Web
                If (s.Length) Then s = Format.AddDirSep(s)
                Return s
            End Get
            Set(value As String)
                Mandant.mPath_Web = value
            End Set
        End Property
        ''' <summary>
        ''' Returns the web path with "data\" appended, but only if that folder exists. It returns
        ''' empty when no web path is set or the folder is missing, and it checks the file system on
        ''' every read.
        ''' </summary>
        Public ReadOnly Property PathWebData() As String
            Get
                Dim s As String = Mandant.mPath_Web
                If (s.Length = 0) Then Return String.Empty
                s = Format.AddDirSep(s)
                s &= "data\"
                ' Directory.Exists is checked on the composed path on each read, so the result can
                ' change between reads without any load or set.
                If (Not IO.Directory.Exists(s)) Then Return String.Empty
                Return s
            End Get
        End Property
        ''' <summary>
        ''' Loaded from FELD0 of RAPP. The shared KtoVerfallGLZ property reads the same column from
        ''' the database.
        ''' </summary>
        Public Property RappKtoVerfallGLZ() As String
            Get
                Return mRapp_KtoVerfallGLZ
            End Get
            Set(ByVal Value As String)
                mRapp_KtoVerfallGLZ = Value
            End Set
        End Property
        ''' <summary>
        ''' Loaded from and saved to FELD4 of RAPP.
        ''' </summary>
        Public Property RappKtoGutschriftGLZ() As String
            Get
                Return mRapp_KtoGutschriftGLZ
            End Get
            Set(ByVal Value As String)
                mRapp_KtoGutschriftGLZ = Value
            End Set
        End Property

        ''' <summary>
        ''' Read-only. It is set only by loading the RAPP row, from FLAG1.
        ''' </summary>
        Public ReadOnly Property RappRangeVerrechnung() As String
            Get
                Return mRapp_RangeVerrechnung
            End Get
        End Property
        ''' <summary>
        ''' Setting this does not change RappRangeVerrechnung. The range follows only on the next
        ''' RAPP load, after Save has written this value to FLAG1.
        ''' </summary>
        Public Property RappVerrechnungEmpfang() As Boolean
            Get
                Return mRapp_VerrechnungEmpfang
            End Get
            Set(ByVal Value As Boolean)
                mRapp_VerrechnungEmpfang = Value
            End Set
        End Property
        Public Property RappBuchDatumGesperrt() As String
            Get
                Return mRapp_BuchDatumGesperrt
            End Get
            Set(ByVal Value As String)
                mRapp_BuchDatumGesperrt = Value
            End Set
        End Property
        ''' <summary>
        ''' Loaded from FAKTOR2 of RAPP, and a stored 0 stays 0. Save writes the value back through
        ''' Single.ToString.
        ''' </summary>
        Public Property RappNormalarbeitszeit() As Single
            Get
                Return mRapp_Normalarbeitszeit
            End Get
            Set(ByVal Value As Single)
                mRapp_Normalarbeitszeit = Value
            End Set
        End Property
        ''' <summary>
        ''' After a load, 0 is replaced by 0.048, so this returns 0 only when a caller has set 0.
        ''' </summary>
        Public Property RappUmrechnungsfaktor() As Single
            Get
                Return mRapp_Umrechnungsfaktor
            End Get
            Set(ByVal Value As Single)
                mRapp_Umrechnungsfaktor = Value
            End Set
        End Property
        ''' <summary>
        ''' Backed by FLAG6 of RAPP. The shared RappKorePflichtig reads that flag from the database
        ''' instead of this field.
        ''' </summary>
        Public Property RappKontierungKORE() As Boolean
            Get
                Return mRapp_KontierungKORE
            End Get
            Set(ByVal Value As Boolean)
                mRapp_KontierungKORE = Value
            End Set
        End Property
        ''' <summary>
        ''' Backed by FLAG7 of RAPP, which is read inside the same Try as FLAG6.
        ''' </summary>
        Public Property RappKontierungAbwGesperrt() As Boolean
            Get
                Return mRapp_KontierungAbwGesperrt
            End Get
            Set(ByVal Value As Boolean)
                mRapp_KontierungAbwGesperrt = Value
            End Set
        End Property
        ''' <summary>
        ''' This is the property linked to FLAG4 of the RAPP row, and Save writes its value back
        ''' there.
        ''' </summary>
        Public Property RappProRata1() As Boolean
            Get
                Return mRapp_ProRata
            End Get
            Set(ByVal Value As Boolean)
                mRapp_ProRata = Value
            End Set
        End Property
        Public Property RappPfadDokumente() As String
            Get
                Dim s As String = Mandant.mRapp_PfadDokumente
                If (s.Length) Then s = Format.AddDirSep(s)
                Return s
            End Get
            Set(value As String)
                Mandant.mRapp_PfadDokumente = value
            End Set
        End Property

        ''' <summary>
        ''' RappGeNrKontierung maps to FLAG2 and RappGeNrKontierungExtern to FLAG3 of RAPP.
        ''' </summary>
        Public Property RappGeNrKontierung() As Boolean
            Get
                Return mRapp_KontierungGeNr
            End Get
            Set(ByVal Value As Boolean)
                mRapp_KontierungGeNr = Value
            End Set
        End Property
        Public Property RappGeNrKontierungExtern() As Boolean
            Get
                Return mRapp_KontierungGeNrExtern
            End Get
            Set(ByVal Value As Boolean)
                mRapp_KontierungGeNrExtern = Value
            End Set
        End Property
        ''' <summary>
        ''' FELD11 of RAPP. The two column-name properties below use FELD14 and FELD15.
        ''' </summary>
        Public Property RappGeNrDatabase As String
            Get
                Return mRapp_DatabaseGeNr
            End Get
            Set(ByVal Value As String)
                mRapp_DatabaseGeNr = Value
            End Set
        End Property
        Public Property RappGeNrColNameID As String
            Get
                Return mRapp_GeNrColNameID
            End Get
            Set(ByVal Value As String)
                mRapp_GeNrColNameID = Value
            End Set
        End Property
        Public Property RappGeNrColNameBEZ As String
            Get
                Return mRapp_GeNrColNameBEZ
            End Get
            Set(ByVal Value As String)
                mRapp_GeNrColNameBEZ = Value
            End Set
        End Property

        ''' <summary>
        ''' FELD12 of RAPP.
        ''' </summary>
        Public Property RappGeNrAbfrage() As String
            Get
                Return mRapp_AbfrageGeNr
            End Get
            Set(ByVal Value As String)
                mRapp_AbfrageGeNr = Value
            End Set
        End Property
        ''' <summary>
        ''' The four Umlage properties map to FELD8, FELD9, FELD6 and FELD10 of RAPP, in the order
        ''' they appear here.
        ''' </summary>
        Public Property RappUmlageKtoBelastung() As String
            Get
                Return mRapp_UmlageKtoBelastung
            End Get
            Set(ByVal Value As String)
                mRapp_UmlageKtoBelastung = Value
            End Set
        End Property
        Public Property RappUmlageKtoEntlastung() As String
            Get
                Return mRapp_UmlageKtoEntlastung
            End Get
            Set(ByVal Value As String)
                mRapp_UmlageKtoEntlastung = Value
            End Set
        End Property
        Public Property RappUmlageKstEntlastung() As String
            Get
                Return mRapp_UmlageKstEntlastung
            End Get
            Set(ByVal Value As String)
                mRapp_UmlageKstEntlastung = Value
            End Set
        End Property
        Public Property RappUmlageBezeichnung() As String
            Get
                Return mRapp_UmlageBezeichnung
            End Get
            Set(ByVal Value As String)
                mRapp_UmlageBezeichnung = Value
            End Set
        End Property

        ''' <summary>
        ''' These range properties return SQL IN lists such as "('10','12')", or an empty string
        ''' when the group has no accounts. They are filled only by LoadParameterRappKonten.
        ''' </summary>
        Public ReadOnly Property RappRangeKtoAbsenzen() As String
            Get
                Return mRapp_RangeKtoAbsenzen
            End Get
        End Property
        ''' <summary>
        ''' Lists the VCODE U accounts. Each of them also appears in RappRangeKtoAbsenzen.
        ''' </summary>
        Public ReadOnly Property RappRangeKtoFerien() As String
            Get
                Return mRapp_RangeKtoFerien
            End Get
        End Property
        ''' <summary>
        ''' Lists the VCODE X and Y accounts.
        ''' </summary>
        Public ReadOnly Property RappRangeKtoNichtBezahlt() As String
            Get
                Return mRapp_RangeKtoNichtBezahlt
            End Get
        End Property
        ''' <summary>
        ''' Lists the VCODE B and C accounts together. The two properties below split them.
        ''' </summary>
        Public ReadOnly Property RappRangeKtoKompensation() As String
            Get
                Return mRapp_RangeKtoKompensation
            End Get
        End Property
        Public ReadOnly Property RappRangeKtoKompensationUeberStd() As String
            Get
                Return mRapp_RangeKtoKompensationU
            End Get
        End Property
        Public ReadOnly Property RappRangeKtoKompensationGLZ() As String
            Get
                Return mRapp_RangeKtoKompensationG
            End Get
        End Property

        ''' <summary>
        ''' Lists the T, K and G accounts, the union of the overtime and GLZ correction lists.
        ''' </summary>
        Public ReadOnly Property RappRangeKtoKorrekturen() As String
            Get
                Return mRapp_RangeKtoKorrekturen
            End Get
        End Property
        ''' <summary>
        ''' Lists the VCODE T accounts only.
        ''' </summary>
        Public ReadOnly Property RappRangeKtoKorrUeberStd() As String
            Get
                Return mRapp_RangeKtoKorrUeberStd
            End Get
        End Property
        ''' <summary>
        ''' Lists the K and G accounts, the union of the minus and plus lists below.
        ''' </summary>
        Public ReadOnly Property RappRangeKtoKorrGLZ() As String
            Get
                Return mRapp_RangeKtoKorrGLZ
            End Get
        End Property
        ''' <summary>
        ''' Lists the VCODE K accounts.
        ''' </summary>
        Public ReadOnly Property RappRangeKtoKorrGLZminus() As String
            Get
                Return mRapp_RangeKtoKorrGLZminus
            End Get
        End Property
        ''' <summary>
        ''' Lists the VCODE G accounts.
        ''' </summary>
        Public ReadOnly Property RappRangeKtoKorrGLZplus() As String
            Get
                Return mRapp_RangeKtoKorrGLZplus
            End Get
        End Property

        ''' <summary>
        ''' Returns the shared list itself, so changes made by a caller affect every reader. Index i
        ''' matches RappAlKtoKorrekturGLZ_BEZ.
        ''' </summary>
        Public ReadOnly Property RappAlKtoKorrekturGLZ_ID() As ArrayList
            Get
                Return mRapp_alKtoKorrekturGlzID
            End Get
        End Property
        Public ReadOnly Property RappAlKtoKorrekturGLZ_BEZ() As ArrayList
            Get
                ' Grows in step with the ID list, so BEZ(i) is the description of ID(i). Both
                ' lists start empty once per process.
                Return mRapp_alKtoKorrekturGlzBEZ
            End Get
        End Property

#Region "Parameters Baukontrolle"
        ''' <summary>
        ''' Loaded from FLAG1 of BAKO. The shared FachAppUseTables reads the same flag from the
        ''' database instead of this field.
        ''' </summary>
        Public Property BakoFachAppUseTables() As Boolean
            Get
                BakoFachAppUseTables = mBako_FachAppUseTables
            End Get
            Set(ByVal Value As Boolean)
                mBako_FachAppUseTables = Value
            End Set
        End Property
        ''' <summary>
        ''' A stored 0 becomes 5 on load, so after a load this is 0 only if a caller has set it.
        ''' </summary>
        Public Property BakoBrieftaxe() As Single
            Get
                Return mBako_Brieftaxe
            End Get
            Set(ByVal Value As Single)
                mBako_Brieftaxe = Value
            End Set
        End Property
        ''' <summary>
        ''' Defaults to 20 on load when stored as 0. Changing it also changes the offset that Save
        ''' computes for TageVerfallBewilligung.
        ''' </summary>
        Public Property BakoTageRechtskraft() As Single
            Get
                Return mBako_TageRechtskraft
            End Get
            Set(ByVal Value As Single)
                mBako_TageRechtskraft = Value
            End Set
        End Property
        ''' <summary>
        ''' Holds the absolute day count. With TageRechtskraft 30 and this value 395, Save stores
        ''' 365 and a reload gives 30 + 365 = 395. When the two are equal, the stored offset is 0
        ''' and the next load gives 385.
        ''' </summary>
        Public Property BakoTageVerfallBewilligung() As Single
            Get
                Return mBako_TageVerfallBewilligung
            End Get
            Set(ByVal Value As Single)
                mBako_TageVerfallBewilligung = Value
            End Set
        End Property
        ''' <summary>
        ''' FAKTOR5 of BAKO, with no default for 0.
        ''' </summary>
        Public Property BakoTageVorlaufAuflagen() As Single
            Get
                Return mBako_TageVorlaufAuflagen
            End Get
            Set(ByVal Value As Single)
                mBako_TageVorlaufAuflagen = Value
            End Set
        End Property
        ''' <summary>
        ''' FELD0 of BAKO. Save replaces an empty value with "0" and keeps that in the shared field.
        ''' </summary>
        Public Property BakoGrundbuchNr() As String
            Get
                Return Mandant.mBako_GrundbuchKreisNr
            End Get
            Set(ByVal value As String)
                Mandant.mBako_GrundbuchKreisNr = value
            End Set
        End Property
        ''' <summary>
        ''' FLAG8 of BAKO.
        ''' </summary>
        Public Property BakoGrundbuchNrMelden() As Boolean
            Get
                Return Mandant.mBako_GrundbuchKreisNrMelden
            End Get
            Set(ByVal value As Boolean)
                Mandant.mBako_GrundbuchKreisNrMelden = value
            End Set
        End Property
        ''' <summary>
        ''' FELD9 of BAKO. Save turns an empty separator into "-" and keeps it in the shared field.
        ''' </summary>
        Public Property BakoParzelleIdSeparator() As String
            Get
                Return mBako_ParzIdSeparator
            End Get
            Set(ByVal Value As String)
                mBako_ParzIdSeparator = Value
            End Set
        End Property
        ''' <summary>
        ''' BakoParzelleIdExtend maps to FLAG3, BakoParzelleIdNachGbNr to FLAG6 and
        ''' BakoParzelleNoGebäudeVersNr to FLAG7 of BAKO.
        ''' </summary>
        Public Property BakoParzelleIdExtend() As Boolean
            Get
                Return mBako_ParzIdExtend
            End Get
            Set(ByVal Value As Boolean)
                mBako_ParzIdExtend = Value
            End Set
        End Property
        Public Property BakoParzelleIdNachGbNr() As Boolean
            Get
                Return mBako_ParzIdNachGbNr
            End Get
            Set(ByVal Value As Boolean)
                mBako_ParzIdNachGbNr = Value
            End Set
        End Property
        Public Property BakoParzelleNoGebäudeVersNr() As Boolean
            Get
                Return mBako_ParzelleNoGebäudeVersNr
            End Get
            Set(ByVal Value As Boolean)
                mBako_ParzelleNoGebäudeVersNr = Value
            End Set
        End Property
        ''' <summary>
        ''' Save writes "-" when this is empty, and the shared field keeps that "-" afterwards.
        ''' </summary>
        Public Property BakoPfadDokumente() As String
            Get
                Dim s As String = Mandant.mBako_PfadDokumente
                If (s.Length) Then s = Format.AddDirSep(s)
                Return s
            End Get
            Set(value As String)
                Mandant.mBako_PfadDokumente = value
            End Set
        End Property
        ''' <summary>
        ''' FLAG5 of BAKO.
        ''' </summary>
        Public Property BakoViewDokumenteExcludeIndex() As Boolean
            Get
                Return mBako_ViewDokumenteExcludeIndex
            End Get
            Set(ByVal Value As Boolean)
                mBako_ViewDokumenteExcludeIndex = Value
            End Set
        End Property
        ''' <summary>
        ''' BfsNr, BfsUserName and BfsUserKennwort map to FELD5, FELD6 and FELD7 of BAKO. Save
        ''' stores "-" for any that is empty.
        ''' </summary>
        Public Property BakoBfsNr() As String
            Get
                Return Mandant.mBako_BfsNr
            End Get
            Set(ByVal Value As String)
                Mandant.mBako_BfsNr = Value
            End Set
        End Property
        Public Property BakoBfsUserName() As String
            Get
                Return Mandant.mBako_BfsUserName
            End Get
            Set(ByVal Value As String)
                Mandant.mBako_BfsUserName = Value
            End Set
        End Property
        Public Property BakoBfsUserKennwort() As String
            Get
                Return Mandant.mBako_BfsUserKennwort
            End Get
            Set(ByVal Value As String)
                Mandant.mBako_BfsUserKennwort = Value
            End Set
        End Property
        ''' <summary>
        ''' Padded to two digits on load only. A value set here is stored as given, and Save
        ''' replaces only an empty value with "00".
        ''' </summary>
        Public Property BakoBauEingang() As String
            Get
                Return mBako_BauEingang
            End Get
            Set(ByVal Value As String)
                mBako_BauEingang = Value
            End Set
        End Property
        ''' <summary>
        ''' BauBewilligung, BauBeginn and BauEnde map to FELD2, FELD3 and FELD4 of BAKO.
        ''' </summary>
        Public Property BakoBauBewilligung() As String
            Get
                Return mBako_BauBewilligung
            End Get
            Set(ByVal Value As String)
                mBako_BauBewilligung = Value
            End Set
        End Property
        Public Property BakoBauBeginn() As String
            Get
                Return mBako_Baubeginn
            End Get
            Set(ByVal Value As String)
                mBako_Baubeginn = Value
            End Set
        End Property
        Public Property BakoBauEnde() As String
            Get
                Return mBako_Bauende
            End Get
            Set(ByVal Value As String)
                mBako_Bauende = Value
            End Set
        End Property
#End Region
#Region "Parameters Sozialhilfe"
        ''' <summary>
        ''' FELD1 of PEKO_SH. The Sedex IDs use FELD2 and FELD3.
        ''' </summary>
        Public Property PekoSH_Institutionscode1() As String
            Get
                Return Mandant.mPekoSH_Institutionscode1
            End Get
            Set(ByVal Value As String)
                Mandant.mPekoSH_Institutionscode1 = Value
            End Set
        End Property
        Public Property PekoSH_SedexSenderId() As String
            Get
                Return Mandant.mPekoSH_SedexSenderID
            End Get
            Set(ByVal Value As String)
                Mandant.mPekoSH_SedexSenderID = Value
            End Set
        End Property
        Public Property PekoSH_SedexEmpfängerId() As String
            Get
                Return Mandant.mPekoSH_SedexEmpfängerID
            End Get
            Set(ByVal Value As String)
                Mandant.mPekoSH_SedexEmpfängerID = Value
            End Set
        End Property
        ''' <summary>
        ''' FELD11 of PEKO_SH, copied without any separator handling.
        ''' </summary>
        Public Property PekoSH_SedexPath() As String
            Get
                Return Mandant.mPekoSH_SedexPath
            End Get
            Set(ByVal Value As String)
                Mandant.mPekoSH_SedexPath = Value
            End Set
        End Property

#End Region
#Region "Parameters Registerkontrolle"
        ''' <summary>
        ''' FELD2 of PEKO, held as free text.
        ''' </summary>
        Public Property Fachapplikation As String
            Get
                Return mPeko_Fachapplikation
            End Get
            Set(ByVal Value As String)
                mPeko_Fachapplikation = Value
            End Set
        End Property
        ''' <summary>
        ''' FELD1 of PEKO, held as an Integer.
        ''' </summary>
        Public Property SchreibweiseAnreden As Integer
            Get
                Return mPeko_SchreibweiseAnreden
            End Get
            Set(ByVal Value As Integer)
                mPeko_SchreibweiseAnreden = Value
            End Set
        End Property
        ''' <summary>
        ''' Save writes the stored value as it is, without the separator the getter adds.
        ''' </summary>
        Public Property PekoPfadDokumente() As String
            Get
                Dim s As String = Mandant.mPeko_PfadDokumente
                If (s.Length) Then s = Format.AddDirSep(s)
                Return s
            End Get
            Set(value As String)
                Mandant.mPeko_PfadDokumente = value
            End Set
        End Property

        ''' <summary>
        ''' PekoEinwohnerDef maps to FELD11 and PekoAdressDefPost to FELD12 of PEKO.
        ''' </summary>
        Public Property PekoEinwohnerDef() As String
            Get
                Return mPeko_EinwohnerDef
            End Get
            Set(ByVal Value As String)
                mPeko_EinwohnerDef = Value
            End Set
        End Property
        Public Property PekoAdressDefPost() As String
            Get
                Return mPeko_AdressDefPost
            End Get
            Set(ByVal Value As String)
                mPeko_AdressDefPost = Value
            End Set
        End Property
        ''' <summary>
        ''' Save writes this into FELD13 as given, including an empty value.
        ''' </summary>
        Public Property PekoObjektDef() As String
            Get
                Return mPeko_ObjektDef
            End Get
            Set(ByVal Value As String)
                mPeko_ObjektDef = Value
            End Set
        End Property
        ''' <summary>
        ''' FELD14 of PEKO, and it is also written back as given.
        ''' </summary>
        Public Property PekoExcludeEigentumsArt() As String
            Get
                Return mPeko_ExcludeEigentumsArt
            End Get
            Set(ByVal Value As String)
                mPeko_ExcludeEigentumsArt = Value
            End Set
        End Property

        ''' <summary>
        ''' The PEKO flags map as follows: Nachkommenssteuern to FLAG1, UpdateEigentumstabelle to
        ''' FLAG2, KostenEffektivIsDifferenzToAkonto to FLAG3, PrintNotEigentumsarten to FLAG5 and
        ''' EigentümerPaareEinzeln to FLAG6.
        ''' </summary>
        Public Property PekoNachkommenssteuern() As Boolean
            Get
                Return mPeko_Nachkommenssteuern
            End Get
            Set(ByVal Value As Boolean)
                mPeko_Nachkommenssteuern = Value
            End Set
        End Property
        Public Property PekoUpdateEigentumstabelle() As Boolean
            Get
                Return mPeko_UpdateEigentumstabelle
            End Get
            Set(ByVal Value As Boolean)
                mPeko_UpdateEigentumstabelle = Value
            End Set
        End Property
        Public Property PekoPrintNotEigentumsarten() As Boolean
            Get
                Return mPeko_PrintNotEigentumsarten
            End Get
            Set(ByVal Value As Boolean)
                mPeko_PrintNotEigentumsarten = Value
            End Set
        End Property
        Public Property PekoEigentümerPaareEinzeln() As Boolean
            Get
                Return mPeko_EigentümerPaareEinzeln
            End Get
            Set(ByVal Value As Boolean)
                mPeko_EigentümerPaareEinzeln = Value
            End Set
        End Property
        Public Property PekoKostenEffektivIsDifferenzToAkonto() As Boolean
            Get
                Return mPeko_KostenEffektivIsDifferenzToAkonto
            End Get
            Set(ByVal Value As Boolean)
                mPeko_KostenEffektivIsDifferenzToAkonto = Value
            End Set
        End Property
#End Region
#Region "Parameters Anlagebuchhaltung"
        ''' <summary>
        ''' Save writes "-" when this is empty and keeps the "-" in the shared field.
        ''' </summary>
        Public Property AnbuPfadDokumente() As String
            Get
                Dim s As String = Mandant.mAnbu_PfadDokumente
                If (s.Length) Then s = Format.AddDirSep(s)
                Return s
            End Get
            Set(value As String)
                Mandant.mAnbu_PfadDokumente = value
            End Set
        End Property

        ''' <summary>
        ''' SaveAnbuLastBuchjahr writes FELD0 directly and does not update this field.
        ''' </summary>
        Public Property AnbuLastBuchjahr() As String
            Get
                Return mAnbu_LastBuchJahr
            End Get
            Set(ByVal Value As String)
                mAnbu_LastBuchJahr = Value
            End Set
        End Property
        ''' <summary>
        ''' FELD1 of ANBU.
        ''' </summary>
        Public Property AnbuDefaultMandant() As String
            Get
                Return mAnbu_DefaultMandant
            End Get
            Set(ByVal Value As String)
                mAnbu_DefaultMandant = Value
            End Set
        End Property
#End Region
#Region "Portfolio"
        ''' <summary>
        ''' The four portfolio properties map to FELD10, FELD11, FELD12 and FELD13 of PORTFOLIO, in
        ''' the order they appear.
        ''' </summary>
        Public Property PortfolioMailSchadensmeldung As String
            Get
                Return mPortfolio_MailSchadensmeldung
            End Get
            Set(value As String)
                mPortfolio_MailSchadensmeldung = value
            End Set
        End Property
        Public Property PortfolioKostenartenUnterhalt As String
            Get
                Return mPortfolio_KostenartenUnterhalt
            End Get
            Set(value As String)
                mPortfolio_KostenartenUnterhalt = value
            End Set
        End Property

        Public Property PortfolioKostenartenBetrieb As String
            Get
                Return mPortfolio_KostenartenBetrieb
            End Get
            Set(value As String)
                mPortfolio_KostenartenBetrieb = value
            End Set
        End Property
        Public Property PortfolioKostenartenVerwaltung As String
            Get
                Return mPortfolio_KostenartenVerwaltung
            End Get
            Set(value As String)
                mPortfolio_KostenartenVerwaltung = value
            End Set
        End Property
#End Region
#Region "VertragsManagement"
        ''' <summary>
        ''' FELD10 of CONTRACTS.
        ''' </summary>
        Public Property VertragMailManager As String
            Get
                Return mVertrag_MailManager
            End Get
            Set(ByVal Value As String)
                mVertrag_MailManager = Value
            End Set
        End Property
#End Region
#Region "Kostenmiete"
        ''' <summary>
        ''' FAKTOR1 of WHG.
        ''' </summary>
        Public Property SchlüsselSchrankfächer() As Integer
            Get
                Return mSchlüssel_Schrankfächer
            End Get
            Set(ByVal Value As Integer)
                mSchlüssel_Schrankfächer = Value
            End Set
        End Property

        ''' <summary>
        ''' FAKTOR4 of WHG. The two Long values below use FAKTOR2 and FAKTOR3.
        ''' </summary>
        Public Property KostemieteFaktorMietzinse() As Integer
            Get
                Return mKostenmiete_FaktorMietzinse
            End Get
            Set(ByVal Value As Integer)
                mKostenmiete_FaktorMietzinse = Value
            End Set
        End Property
        Public Property KostemieteMaxEinkommen() As Long
            Get
                Return mKostenmiete_MaxEinkommen
            End Get
            Set(ByVal Value As Long)
                mKostenmiete_MaxEinkommen = Value
            End Set
        End Property
        Public Property KostenmieteMaxVermögen() As Long
            Get
                Return mKostenmiete_MaxVermögen
            End Get
            Set(ByVal Value As Long)
                mKostenmiete_MaxVermögen = Value
            End Set
        End Property
#End Region
        ''' <summary>
        ''' FELD11 of PORTAL.
        ''' </summary>
        Public Property WebAdminEmail() As String
            Get
                Return mWeb_Admin_Email
            End Get
            Set(ByVal Value As String)
                mWeb_Admin_Email = Value
            End Set
        End Property
        ''' <summary>
        ''' FELD3 of PORTAL.
        ''' </summary>
        Public Property WebThema() As String
            Get
                Return mWeb_Thema
            End Get
            Set(ByVal Value As String)
                mWeb_Thema = Value
            End Set
        End Property
        Public Property WebAppointmentNutzungsartenExcluded() As String
            Get
                Return mWeb_AppointmentNutzungsartenExcluded
            End Get
            Set(ByVal Value As String)
                mWeb_AppointmentNutzungsartenExcluded = Value
            End Set
        End Property
        ''' <summary>
        ''' Backed by mWeb_AccountRegistryID, which is loaded from and saved to FELD1 of PORTAL.
        ''' </summary>
        Public Property WebAccountRegistryPWD() As String
            Get
                Return mWeb_AccountRegistryID
            End Get
            Set(ByVal Value As String)
                mWeb_AccountRegistryID = Value
            End Set
        End Property

        ''' <summary>
        ''' FLAG4 of PORTAL.
        ''' </summary>
        Public Property WebAppointmentPrintPreise() As Boolean
            Get
                Return mWeb_AppointmentPrintPreise
            End Get
            Set(ByVal Value As Boolean)
                mWeb_AppointmentPrintPreise = Value
            End Set
        End Property

        ''' <summary>
        ''' Reservationen_SetBedingungen and Reservationen_DeleteBedingungen write FELD17 in the
        ''' database without touching this field, so it shows their change only after the next
        ''' PORTAL load.
        ''' </summary>
        Public Property WebAppointmentFileBedingungen() As String
            Get
                Return mWeb_AppointmentFileBedingungen
            End Get
            Set(ByVal Value As String)
                mWeb_AppointmentFileBedingungen = Value
            End Set
        End Property
        Public Property WebAppointmentLinkPreisliste() As String
            Get
                Return mWeb_AppointmentLinkPreisliste
            End Get
            Set(ByVal Value As String)
                mWeb_AppointmentLinkPreisliste = Value
            End Set
        End Property
        ''' <summary>
        ''' FELD12 of PORTAL.
        ''' </summary>
        Public Property WebAppointmentReservationUrl() As String
            Get
                Return mWeb_Appointment_Url
            End Get
            Set(ByVal Value As String)
                mWeb_Appointment_Url = Value
            End Set
        End Property
        ''' <summary>
        ''' FELD19 of PORTAL.
        ''' </summary>
        Public Property WebEventTeilnahmenUrl() As String
            Get
                Return mWeb_Event_Url
            End Get
            Set(ByVal Value As String)
                mWeb_Event_Url = Value
            End Set
        End Property

        ''' <summary>
        ''' WebAppointmentAdresseErforderlich maps to FLAG1, WebAppointmentPrintAnschriftLinks to
        ''' FLAG2 and WebAppointmentUseShortEventList to FLAG5 of PORTAL.
        ''' </summary>
        Public Property WebAppointmentAdresseErforderlich() As Boolean
            Get
                Return mWeb_AppointmentAdresseErforderlich
            End Get
            Set(ByVal Value As Boolean)
                mWeb_AppointmentAdresseErforderlich = Value
            End Set
        End Property
        Public Property WebAppointmentPrintAnschriftLinks() As Boolean
            Get
                Return mWeb_AppointmentPrintAnschriftLinks
            End Get
            Set(ByVal Value As Boolean)
                mWeb_AppointmentPrintAnschriftLinks = Value
            End Set
        End Property
        Public Property WebAppointmentUseShortEventList() As Boolean
            Get
                Return mWeb_AppointmentUseShortEventList
            End Get
            Set(ByVal Value As Boolean)
                mWeb_AppointmentUseShortEventList = Value
            End Set
        End Property

        ''' <summary>
        ''' Save writes Von and Bis together into FELD2 as one "from-to" text, after passing both
        ''' through Format.Zeit.
        ''' </summary>
        Public Property WebAppointmentBlockzeitVon() As String
            Get
                Return mWeb_AppointmentBlockVON
            End Get
            Set(ByVal Value As String)
                mWeb_AppointmentBlockVON = Value
            End Set
        End Property
        Public Property WebAppointmentBlockzeitBis() As String
            Get
                Return mWeb_AppointmentBlockBIS
            End Get
            Set(ByVal Value As String)
                mWeb_AppointmentBlockBIS = Value
            End Set
        End Property
        ''' <summary>
        ''' Check-in and check-out share FELD4 in the same "from-to" form.
        ''' </summary>
        Public Property WebAppointmentCheckIn() As String
            Get
                Return mWeb_AppointmentCheckIn
            End Get
            Set(ByVal Value As String)
                mWeb_AppointmentCheckIn = Value
            End Set
        End Property
        Public Property WebAppointmentCheckOut() As String
            Get
                Return mWeb_AppointmentCheckOut
            End Get
            Set(ByVal Value As String)
                mWeb_AppointmentCheckOut = Value
            End Set
        End Property
        ''' <summary>
        ''' HourFrom and HourTo share FELD6. An empty HourTo is saved as "00:00".
        ''' </summary>
        Public Property WebAppointmentHourFrom() As String
            Get
                Return mWeb_AppointmentHourFrom
            End Get
            Set(ByVal Value As String)
                mWeb_AppointmentHourFrom = Value
            End Set
        End Property
        Public Property WebAppointmentHourTo() As String
            Get
                Return mWeb_AppointmentHourTo
            End Get
            Set(ByVal Value As String)
                mWeb_AppointmentHourTo = Value
            End Set
        End Property
        ''' <summary>
        ''' FELD7 of PORTAL, kept as text.
        ''' </summary>
        Public Property WebAppointmentDatumBis() As String
            Get
                Return mWeb_AppointmentDatumBis
            End Get
            Set(ByVal Value As String)
                mWeb_AppointmentDatumBis = Value
            End Set
        End Property

        ''' <summary>
        ''' FELD15 of PORTAL. InfoTo uses FELD14.
        ''' </summary>
        Public Property WebAppointmentMailVerantwortlich() As String
            Get
                Return mWeb_Appointment_Email_Verantwortlich
            End Get
            Set(ByVal Value As String)
                mWeb_Appointment_Email_Verantwortlich = Value
            End Set
        End Property
        Public Property WebAppointmentMailInfoTo() As String
            Get
                Return mWeb_Appointment_Email_InfoAn
            End Get
            Set(ByVal Value As String)
                mWeb_Appointment_Email_InfoAn = Value
            End Set
        End Property
        Public Property WebAbsenderAdresse() As String
            Get
                Return mWeb_AbsenderAdresse
            End Get
            Set(ByVal Value As String)
                mWeb_AbsenderAdresse = Value
            End Set
        End Property
        ''' <summary>
        ''' FELD13 of PORTAL.
        ''' </summary>
        Public Property WebMeldungenEmail() As String
            Get
                Return mWeb_Meldungen_Email
            End Get
            Set(ByVal Value As String)
                mWeb_Meldungen_Email = Value
            End Set
        End Property

        ''' <summary>
        ''' Save does not write this value. The data layer receives benutzerID instead, and the
        ''' field changes only on a PORTAL load or through this setter.
        ''' </summary>
        Public Property UpdatedBy As String
            Get
                Return _updatedBy
            End Get
            Set(value As String)
                _updatedBy = value
            End Set
        End Property
        ''' <summary>
        ''' Text taken from MDATUM, not a Date.
        ''' </summary>
        Public Property UpdatedWhen As String
            Get
                Return _updatedWhen
            End Get
            Set(value As String)
                _updatedWhen = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Saves one module row with key ID='SYSTEM' and MODUL set to abschnittID in uppercase.
        ''' Only the columns listed for that module are written. The data layer's error message is
        ''' returned.
        ''' </summary>
        Public Function Save(ByVal abschnittID As String, benutzerID As String, connectionString As String) As String
            ' An empty connection string gives back a message instead of raising an exception.
            If (connectionString.Length = 0) Then Return "Connection nicht bekannt."
            ' An empty user is recorded as SYSTEM.
            If benutzerID.Length < 1 Then benutzerID = "SYSTEM"

            ' ID and MODUL form the key passed to UpdateRow. "rapp" gives the key RAPP, but
            ' because the branches compare exactly it gets no column list.
            Dim pkCols As String() = {"ID", "MODUL"}
            Dim pkVals As String() = {"SYSTEM", abschnittID.ToUpper}
            ' Each branch resizes both arrays to the same upper bound. colNames(i) names the
            ' column that receives colValues(i), so the two must stay index-aligned.
            Dim colNames(0) As String
            ' If abschnittID matches no branch, both arrays keep their single unset element when
            ' they are passed to UpdateRow.
            Dim colValues(0) As String

            ' The branches compare abschnittID exactly with the uppercase Gruppe constants, while
            ' the key value above is uppercased separately.
            If abschnittID = Mandant.Gruppe.Datenbank Then
                ' An empty culture is stored as "-", and the shared field keeps the "-" after
                ' saving.
                If (Mandant.mDB_Kultur.Length = 0) Then Mandant.mDB_Kultur = "-"
                ' DATABASE writes FELD0 and FLAG1.
                ReDim colNames(1), colValues(1)
                colNames(0) = "FELD0"
                colNames(1) = "FLAG1"
                colValues(0) = Mandant.mDB_Kultur
                ' The flag is written as "1" or "0", which is the text the load rule compares
                ' against.
                If mDB_UseProcedures = True Then
                    colValues(1) = "1"
                Else
                    colValues(1) = "0"
                End If

            ElseIf abschnittID = Mandant.Gruppe.Export Then
                ' The three columns are the two export dates and the XML path, the same columns
                ' the EXPORT load reads.
                ReDim colNames(2), colValues(2)
                colNames(0) = "FELD0"
                colNames(1) = "FELD1"
                colNames(2) = "FELD10"
                ' Dates are written as dd.MM.yyyy. A date that was never loaded or set writes the
                ' Date default.
                colValues(0) = mExport_Adressen1.ToString("dd.MM.yyyy")
                colValues(1) = mExport_Eigentümer.ToString("dd.MM.yyyy")
                colValues(2) = mExport_PathXml

            ElseIf abschnittID = Mandant.Gruppe.ProxyServer Then
                ' Eight columns in load order: FELD0 to FELD2 for ServerName, PortNr and Domain,
                ' FELD10 to FELD12 for UserName, UserKennwort and Adresse, then FLAG1 and FLAG2.
                ReDim colNames(7), colValues(7)
                colNames(0) = "FELD0"
                colNames(1) = "FELD1"
                colNames(2) = "FELD2"
                colNames(3) = "FELD10"
                colNames(4) = "FELD11"
                colNames(5) = "FELD12"
                colNames(6) = "FLAG1"
                colNames(7) = "FLAG2"
                colValues(0) = Mandant.mProxy_ServerName
                colValues(1) = Mandant.mProxy_PortNr
                colValues(2) = Mandant.mProxy_Domain
                colValues(3) = Mandant.mProxy_UserName
                colValues(4) = Mandant.mProxy_UserKennwort
                colValues(5) = Mandant.mProxy_Adresse
                If (mProxy_UseProxy = True) Then
                    colValues(6) = "1"
                Else
                    colValues(6) = "0"
                End If
                If (mProxy_BypassOnLocal = True) Then
                    colValues(7) = "1"
                Else
                    colValues(7) = "0"
                End If

            ElseIf abschnittID = Mandant.Gruppe.Webservices Then
                ' WSERVICE writes only FLAG1.
                ReDim colNames(0), colValues(0)
                colNames(0) = "FLAG1"
                If (Mandant.mWebservice_UseConfigSettings = True) Then
                    colValues(0) = "1"
                Else
                    colValues(0) = "0"
                End If

            ElseIf abschnittID = Mandant.Gruppe.Firma Then
                ' Fifteen columns, indices 0 to 14. Index 5 is FELD5 and index 6 jumps to FELD10,
                ' matching the FELD6 to FELD9 gap that the loader leaves.
                ReDim colNames(14), colValues(14)
                colNames(0) = "FELD0"
                colNames(1) = "FELD1"
                colNames(2) = "FELD2"
                colNames(3) = "FELD3"
                colNames(4) = "FELD4"
                colNames(5) = "FELD5"
                colNames(6) = "FELD10"
                colNames(7) = "FELD11"
                colNames(8) = "FELD12"
                colNames(9) = "FELD13"
                colNames(10) = "FELD14"
                colNames(11) = "FLAG1" 'Definitions.FlagAdrNrManuell
                colNames(12) = "FLAG2" 'Definitions.FlagSmtpUseDefaultCredentials
                colNames(13) = "FLAG3" 'Definitions.FlagSmtpEnableSsl
                colNames(14) = "FAKTOR1" 'MWST-Satz
                colValues(0) = Mandant.mFirma_PLZ
                colValues(1) = Mandant.mFirma_Sitz
                colValues(2) = Mandant.mFirma_MWStNr
                colValues(3) = Mandant.mFirma_AccountID
                colValues(4) = Mandant.mFirma_Kanton
                ' The port is written as 0 if it was never loaded or set.
                colValues(5) = Mandant.mFirma_SmtpPortNr.ToString
                colValues(6) = Mandant.mFirma_Name
                colValues(7) = Mandant.mFirma_MailServer
                colValues(8) = Mandant.mFirma_MailServerUserName
                colValues(9) = Mandant.mFirma_MailServerPassword
                colValues(10) = Mandant.mFirma_MailAbsenderEmail
                ' Each flag slot is first set to "0" and overwritten with "1" only when its field
                ' is True.
                colValues(11) = "0"
                If (Mandant.mFirma_FlagAdrNrManuell = True) Then colValues(11) = "1"
                colValues(12) = "0"
                If (Mandant.mFirma_SmtpUseDefaultCredentials = True) Then colValues(12) = "1"
                colValues(13) = "0"
                If (Mandant.mFirma_SmtpEnableSsl = True) Then colValues(13) = "1"
                ' Single.ToString uses the current thread culture, so the decimal separator
                ' written depends on it.
                colValues(14) = Mandant.mFirma_MWStSatz.ToString

            ElseIf abschnittID = Mandant.Gruppe.Pfad Then
                ' The stored paths are written as held, without the separators the getters add.
                ' Dokumente, Controllingkarten1 and Schliesspläne may already carry one from
                ' loading.
                ReDim colNames(6), colValues(6)
                colNames(0) = "FELD0"
                colNames(1) = "FELD10"
                colNames(2) = "FELD11"
                colNames(3) = "FELD12" 'FELD12 Pfad Rpt
                colNames(4) = "FELD13"
                colNames(5) = "FELD14"
                colNames(6) = "FELD15"

                ' FELD0 is written as "1" or "0" from DoNotSaveDocsToDB. The loader checks for the
                ' text "1".
                colValues(0) = "0"
                If (Mandant.mPath_DoNotSaveDocsToDB = True) Then colValues(0) = "1"
                colValues(1) = Mandant.mPath_Vorlagen
                colValues(2) = Mandant.mPath_Web
                colValues(3) = Mandant.mPath_Rpt
                colValues(4) = Mandant.mPath_Dokumente
                colValues(5) = Mandant.mPath_Controllingkarten1
                colValues(6) = Mandant.mPath_Schliesspläne

            ElseIf abschnittID = Mandant.Gruppe.WebPortal Then
                ' The arrays are local copies, so Format.Zeit and the "00:00" default change only
                ' what is written, not the shared time fields.
                Dim arrMoment() As String = {Mandant.mWeb_AppointmentBlockVON, Mandant.mWeb_AppointmentBlockBIS}
                For i As Integer = 0 To arrMoment.Length - 1
                    ' Empty or unset times are written as "00:00". Other times are normalised by
                    ' Format.Zeit.
                    If String.IsNullOrEmpty(arrMoment(i)) Then
                        arrMoment(i) = "00:00"
                    Else
                        arrMoment(i) = Format.Zeit(arrMoment(i))
                    End If
                Next
                Dim arrMoment1() As String = {Mandant.mWeb_AppointmentCheckIn, Mandant.mWeb_AppointmentCheckOut}
                For i As Integer = 0 To arrMoment1.Length - 1
                    If String.IsNullOrEmpty(arrMoment1(i)) Then
                        arrMoment1(i) = "00:00"
                    Else
                        arrMoment1(i) = Format.Zeit(arrMoment1(i))
                    End If
                Next

                ' When HourFrom is set and HourTo is empty, FELD6 receives the formatted HourFrom
                ' followed by "-00:00".
                Dim arrMoment2() As String = {Mandant.mWeb_AppointmentHourFrom, Mandant.mWeb_AppointmentHourTo}
                For i As Integer = 0 To arrMoment2.Length - 1
                    If String.IsNullOrEmpty(arrMoment2(i)) Then
                        arrMoment2(i) = "00:00"
                    Else
                        arrMoment2(i) = Format.Zeit(arrMoment2(i))
                    End If
                Next
                ' Twenty-two columns, indices 0 to 21. FELD8 and FELD9 are not written for PORTAL.
                ReDim colNames(21), colValues(21)
                colNames(0) = "FELD1"
                colNames(1) = "FELD2"
                colNames(2) = "FELD3"
                colNames(3) = "FELD4"
                colNames(4) = "FELD5"
                colNames(5) = "FELD6"
                colNames(6) = "FELD7"
                colNames(7) = "FELD10"
                colNames(8) = "FELD11"
                colNames(9) = "FELD12"
                colNames(10) = "FELD13"
                colNames(11) = "FELD14"
                colNames(12) = "FELD15"
                colNames(13) = "FELD16"
                colNames(14) = "FELD17"
                colNames(15) = "FELD18"
                colNames(16) = "FELD19"
                colNames(17) = "FLAG1"
                colNames(18) = "FLAG2"
                colNames(19) = "FLAG3"
                colNames(20) = "FLAG4"
                colNames(21) = "FLAG5"
                ' FELD1 receives the value exposed as WebAccountRegistryPWD.
                colValues(0) = Mandant.mWeb_AccountRegistryID
                ' Each pair is joined with "-", the separator the loader splits on. A blank block
                ' is saved as "00:00-00:00".
                colValues(1) = arrMoment(0) & "-" & arrMoment(1)
                colValues(2) = Mandant.mWeb_Thema
                colValues(3) = arrMoment1(0) & "-" & arrMoment1(1)
                colValues(4) = Mandant.mWeb_AppointmentNutzungsartenExcluded
                ' FELD6 receives the start and end hour as a "from-to" pair. The loader still reads
                ' a value without "-" as HourFrom alone.
                colValues(5) = arrMoment2(0) & "-" & arrMoment2(1)
                colValues(6) = Mandant.mWeb_AppointmentDatumBis
                ' FELD10 is always written as "-". The loader does not read it for this module.
                colValues(7) = "-"
                colValues(8) = Mandant.mWeb_Admin_Email
                colValues(9) = Mandant.mWeb_Appointment_Url
                colValues(10) = Mandant.mWeb_Meldungen_Email
                colValues(11) = Mandant.mWeb_Appointment_Email_InfoAn
                colValues(12) = Mandant.mWeb_Appointment_Email_Verantwortlich
                colValues(13) = Mandant.mWeb_AbsenderAdresse
                colValues(14) = Mandant.mWeb_AppointmentFileBedingungen
                colValues(15) = Mandant.mWeb_AppointmentLinkPreisliste
                colValues(16) = Mandant.mWeb_Event_Url
                colValues(17) = "0"
                If (Mandant.mWeb_AppointmentAdresseErforderlich = True) Then colValues(17) = "1"
                colValues(18) = "0"
                If (Mandant.mWeb_AppointmentPrintAnschriftLinks = True) Then colValues(18) = "1"
                ' FLAG3 is reserved and always written as "0".
                colValues(19) = "0"
                colValues(20) = "0"
                If (Mandant.mWeb_AppointmentPrintPreise = True) Then colValues(20) = "1"
                colValues(21) = "0"
                If (Mandant.mWeb_AppointmentUseShortEventList = True) Then colValues(21) = "1"

            ElseIf abschnittID = Mandant.Gruppe.Leistungserfassung Then
                ' Twenty-four columns, indices 0 to 23. FELD5 is not in the list.
                ReDim colNames(23), colValues(23)
                colNames(0) = "FELD0"
                colNames(1) = "FELD1"
                colNames(2) = "FELD2"
                colNames(3) = "FELD3"
                colNames(4) = "FELD4" 'St.Gutschrift
                colNames(5) = "FELD6" 'Kostenstelle für Entlastung
                colNames(6) = "FELD7" 'BuchDatumGesperrt
                colNames(7) = "FELD8"
                colNames(8) = "FELD9"
                colNames(9) = "FELD10"
                colNames(10) = "FELD11"
                colNames(11) = "FELD12" 'Abfrage GeNr
                colNames(12) = "FELD13"
                colNames(13) = "FELD14"
                colNames(14) = "FELD15"
                colNames(15) = "FLAG1"
                colNames(16) = "FLAG2"
                colNames(17) = "FLAG3"
                colNames(18) = "FLAG4"
                colNames(19) = "FLAG5"
                colNames(20) = "FLAG6"
                colNames(21) = "FLAG7"
                colNames(22) = "FAKTOR1"
                colNames(23) = "FAKTOR2" 'Normalarbeitszeit
                ' FELD0 holds KtoVerfallGLZ, the value the shared KtoVerfallGLZ property reads
                ' back.
                colValues(0) = Mandant.mRapp_KtoVerfallGLZ
                ' FELD1 to FELD3 are always written as "-". The loader does not read them.
                colValues(1) = "-"
                colValues(2) = "-"
                colValues(3) = "-"
                colValues(4) = Mandant.mRapp_KtoGutschriftGLZ
                colValues(5) = Mandant.mRapp_UmlageKstEntlastung
                colValues(6) = Mandant.mRapp_BuchDatumGesperrt
                colValues(7) = Mandant.mRapp_UmlageKtoBelastung
                colValues(8) = Mandant.mRapp_UmlageKtoEntlastung
                colValues(9) = Mandant.mRapp_UmlageBezeichnung
                colValues(10) = Mandant.mRapp_DatabaseGeNr
                colValues(11) = Mandant.mRapp_AbfrageGeNr
                colValues(12) = Mandant.mRapp_PfadDokumente
                colValues(13) = Mandant.mRapp_GeNrColNameID
                colValues(14) = Mandant.mRapp_GeNrColNameBEZ
                ' FLAG1 is written from VerrechnungEmpfang. The next RAPP load derives
                ' RappRangeVerrechnung from it.
                If (Mandant.mRapp_VerrechnungEmpfang = True) Then
                    colValues(15) = "1"
                Else
                    colValues(15) = "0"
                End If
                If (Mandant.mRapp_KontierungGeNr = True) Then
                    colValues(16) = "1"
                Else
                    colValues(16) = "0"
                End If
                If (Mandant.mRapp_KontierungGeNrExtern = True) Then
                    colValues(17) = "1"
                Else
                    colValues(17) = "0"
                End If
                If (Mandant.mRapp_ProRata = True) Then
                    colValues(18) = "1"
                Else
                    colValues(18) = "0"
                End If
                ' FLAG5 is reserved and always written as "0". The loader does not read it.
                colValues(19) = "0"
                If (Mandant.mRapp_KontierungKORE = True) Then
                    colValues(20) = "1"
                Else
                    colValues(20) = "0"
                End If
                If (Mandant.mRapp_KontierungAbwGesperrt = True) Then
                    colValues(21) = "1"
                Else
                    colValues(21) = "0"
                End If
                ' Both factors go through Single.ToString, so the decimal separator follows the
                ' current culture.
                colValues(22) = Mandant.mRapp_Umrechnungsfaktor.ToString
                colValues(23) = Mandant.mRapp_Normalarbeitszeit.ToString

            ElseIf abschnittID = Mandant.Gruppe.Baukontrolle Then
                ' Empty values are replaced by placeholders before writing. The shared fields keep
                ' these placeholders after the save.
                If (Mandant.mBako_ParzIdSeparator.Length = 0) Then Mandant.mBako_ParzIdSeparator = "-"
                If (Mandant.mBako_GrundbuchKreisNr.Length = 0) Then Mandant.mBako_GrundbuchKreisNr = "0"
                If (Mandant.mBako_PfadDokumente.Length = 0) Then Mandant.mBako_PfadDokumente = "-"
                If (Mandant.mBako_BfsNr.Length = 0) Then Mandant.mBako_BfsNr = "-"
                If (Mandant.mBako_BfsUserName.Length = 0) Then Mandant.mBako_BfsUserName = "-"
                If (Mandant.mBako_BfsUserKennwort.Length = 0) Then Mandant.mBako_BfsUserKennwort = "-"
                If (Mandant.mBako_BauEingang.Length = 0) Then Mandant.mBako_BauEingang = "00"
                If (Mandant.mBako_BauBewilligung.Length = 0) Then Mandant.mBako_BauBewilligung = "-"
                If (Mandant.mBako_Baubeginn.Length = 0) Then Mandant.mBako_Baubeginn = "-"
                If (Mandant.mBako_Bauende.Length = 0) Then Mandant.mBako_Bauende = "-"
                ' Twenty columns, indices 0 to 19, each commented with the field it carries.
                ReDim colNames(19), colValues(19)
                colNames(0) = "FELD0" 'GrundbuchKreisNr
                colNames(1) = "FELD1" 'BauEingang
                colNames(2) = "FELD2" 'BauBewilligung
                colNames(3) = "FELD3" 'Baubeginn
                colNames(4) = "FELD4" 'Bauende
                colNames(5) = "FELD5" 'BfsNr
                colNames(6) = "FELD6" 'BfsUserName
                colNames(7) = "FELD7" 'BfsUserKennwort
                colNames(8) = "FELD9" 'ParzIdSeparator
                colNames(9) = "FELD10" 'Path Doks
                colNames(10) = "FLAG1" 'UseTables
                colNames(11) = "FLAG3" 'ParzIdExtend
                colNames(12) = "FLAG5" 'ViewDokumenteExcludeIndex
                colNames(13) = "FLAG6" 'ParzIdNachGbNr
                colNames(14) = "FLAG7" 'ParzelleNoGebäudeVersNr
                colNames(15) = "FLAG8" 'GrundbuchKreisNrMelden
                colNames(16) = "FAKTOR2" 'BrieftaxeElektronisch
                colNames(17) = "FAKTOR3" 'TageRechtskraft Die Einsprachefrist
                colNames(18) = "FAKTOR4" 'TageVerfallBewilligung
                colNames(19) = "FAKTOR5" 'TageVorlaufAuflagen

                colValues(0) = Mandant.mBako_GrundbuchKreisNr
                colValues(1) = Mandant.mBako_BauEingang
                colValues(2) = Mandant.mBako_BauBewilligung
                colValues(3) = Mandant.mBako_Baubeginn
                colValues(4) = Mandant.mBako_Bauende
                colValues(5) = Mandant.mBako_BfsNr
                colValues(6) = Mandant.mBako_BfsUserName
                colValues(7) = Mandant.mBako_BfsUserKennwort
                colValues(8) = Mandant.mBako_ParzIdSeparator
                colValues(9) = Mandant.mBako_PfadDokumente
                colValues(10) = "0"
                If (Mandant.mBako_FachAppUseTables = True) Then colValues(10) = "1"
                colValues(11) = "0"
                If (Mandant.mBako_ParzIdExtend = True) Then colValues(11) = "1"
                colValues(12) = "0"
                If (Mandant.mBako_ViewDokumenteExcludeIndex = True) Then colValues(12) = "1"
                colValues(13) = "0"
                If (Mandant.mBako_ParzIdNachGbNr = True) Then colValues(13) = "1"
                colValues(14) = "0"
                If (Mandant.mBako_ParzelleNoGebäudeVersNr = True) Then colValues(14) = "1"
                colValues(15) = "0"
                If (Mandant.mBako_GrundbuchKreisNrMelden = True) Then colValues(15) = "1"
                ' These factors also use the current culture's decimal separator.
                ' TageVerfallBewilligung is written as its offset to TageRechtskraft, the form
                ' the loader adds back.
                colValues(16) = Mandant.mBako_Brieftaxe.ToString
                ' TageRechtskraft is written as it is. The next value is the difference computed
                ' from it.
                colValues(17) = Mandant.mBako_TageRechtskraft.ToString
                colValues(18) = (Mandant.mBako_TageVerfallBewilligung - Mandant.mBako_TageRechtskraft).ToString
                colValues(19) = Mandant.mBako_TageVorlaufAuflagen.ToString

            ElseIf abschnittID = Mandant.Gruppe.Sozialhilfe Then
                ' PEKO_SH writes the same four columns that the loader reads.
                ReDim colNames(3), colValues(3)
                colNames(0) = "FELD1"
                colNames(1) = "FELD2"
                colNames(2) = "FELD3"
                colNames(3) = "FELD11"
                colValues(0) = Mandant.mPekoSH_Institutionscode1
                colValues(1) = Mandant.mPekoSH_SedexSenderID
                colValues(2) = Mandant.mPekoSH_SedexEmpfängerID
                colValues(3) = Mandant.mPekoSH_SedexPath

            ElseIf abschnittID = Mandant.Gruppe.Registerkontrolle Then
                ' Twelve columns: FELD1, FELD2, FELD10 to FELD14, then the five flags FLAG1,
                ' FLAG2, FLAG3, FLAG5 and FLAG6.
                ReDim colNames(11), colValues(11)
                colNames(0) = "FELD1"
                colNames(1) = "FELD2"
                colNames(2) = "FELD10"
                colNames(3) = "FELD11"
                colNames(4) = "FELD12"
                colNames(5) = "FELD13"
                colNames(6) = "FELD14"
                colNames(7) = "FLAG1"
                colNames(8) = "FLAG2"
                colNames(9) = "FLAG3"
                colNames(10) = "FLAG5"
                colNames(11) = "FLAG6"
                ' SchreibweiseAnreden is an Integer and is written through ToString.
                colValues(0) = Mandant.mPeko_SchreibweiseAnreden.ToString
                colValues(1) = Mandant.mPeko_Fachapplikation
                colValues(2) = Mandant.mPeko_PfadDokumente
                colValues(3) = Mandant.mPeko_EinwohnerDef
                colValues(4) = Mandant.mPeko_AdressDefPost
                colValues(5) = Mandant.mPeko_ObjektDef
                colValues(6) = Mandant.mPeko_ExcludeEigentumsArt
                colValues(7) = "0"
                If (Mandant.mPeko_Nachkommenssteuern = True) Then colValues(7) = "1"
                colValues(8) = "0"
                If (Mandant.mPeko_UpdateEigentumstabelle = True) Then colValues(8) = "1"
                colValues(9) = "0"
                If (Mandant.mPeko_KostenEffektivIsDifferenzToAkonto = True) Then colValues(9) = "1"
                colValues(10) = "0"
                If (Mandant.mPeko_PrintNotEigentumsarten = True) Then colValues(10) = "1"
                colValues(11) = "0"
                If (Mandant.mPeko_EigentümerPaareEinzeln = True) Then colValues(11) = "1"

            ElseIf abschnittID = Mandant.Gruppe.Anlagebuchhaltung Then
                ' The year is checked by parsing "01.01." followed by the year. A year that does
                ' not parse is stored as "-".
                If Validation.IsDate("01.01." & Mandant.mAnbu_LastBuchJahr) = False Then Mandant.mAnbu_LastBuchJahr = "-"
                ' An empty document path is stored as "-".
                If (Mandant.mAnbu_PfadDokumente.Length = 0) Then Mandant.mAnbu_PfadDokumente = "-"
                ' ANBU writes FELD0, FELD1 and FELD10. DefaultMandant is written without a
                ' placeholder.
                ReDim colNames(2), colValues(2)
                colNames(0) = "FELD0"
                colNames(1) = "FELD1"
                colNames(2) = "FELD10"
                colValues(0) = Mandant.mAnbu_LastBuchJahr
                colValues(1) = Mandant.mAnbu_DefaultMandant
                colValues(2) = Mandant.mAnbu_PfadDokumente

            ElseIf abschnittID = Mandant.Gruppe.Portfolio Then
                ' PORTFOLIO writes FELD10 to FELD13.
                ReDim colNames(3), colValues(3)
                colNames(0) = "FELD10"
                colNames(1) = "FELD11"
                colNames(2) = "FELD12"
                colNames(3) = "FELD13"
                colValues(0) = Mandant.mPortfolio_MailSchadensmeldung
                colValues(1) = Mandant.mPortfolio_KostenartenUnterhalt
                colValues(2) = Mandant.mPortfolio_KostenartenBetrieb
                colValues(3) = Mandant.mPortfolio_KostenartenVerwaltung

            ElseIf abschnittID = Mandant.Gruppe.Vertragsmanagement Then
                ' CONTRACTS writes only FELD10.
                ReDim colNames(0), colValues(0)
                colNames(0) = "FELD10"
                colValues(0) = Mandant.mVertrag_MailManager

            ElseIf abschnittID = Mandant.Gruppe.Wohnungen Then
                ' WHG writes FAKTOR1 to FAKTOR4, each through ToString.
                ReDim colNames(3), colValues(3)
                colNames(0) = "FAKTOR1"
                colNames(1) = "FAKTOR2"
                colNames(2) = "FAKTOR3"
                colNames(3) = "FAKTOR4"
                colValues(0) = Mandant.mSchlüssel_Schrankfächer.ToString
                colValues(1) = Mandant.mKostenmiete_MaxEinkommen.ToString
                colValues(2) = Mandant.mKostenmiete_MaxVermögen.ToString
                colValues(3) = Mandant.mKostenmiete_FaktorMietzinse.ToString
            End If
            ' Updates only the row with the key and columns given, recording benutzerID as the
            ' user.
            Dim oRes As DataLayer.DbOperationResult = DataLayer.UpdateRow("Mandant", pkCols, pkVals,
                                                                          colNames, colValues, benutzerID, connectionString, pt, False, False)

            ' The early return for an empty connection string also yields text, so callers receive
            ' a string on both paths.
            Return oRes.ErrorMessage
        End Function
    End Class
#Region "Declarations"

    'Mandant, aus Table Mandant
    Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer
    ''' <summary>
    ''' Nothing until the ID setter runs. No load assigns it.
    ''' </summary>
    Private Shared _id As String
    ''' <summary>
    ''' _updatedBy and _updatedWhen are assigned only in the PORTAL branch of CollectData and by
    ''' their setters.
    ''' </summary>
    Private Shared _updatedBy As String
    Private Shared _updatedWhen As String
    ''' <summary>
    ''' Exposed as WebAccountRegistryPWD and stored in FELD1 of PORTAL.
    ''' </summary>
    Private Shared mWeb_AccountRegistryID As String
    Private Shared mWeb_Thema As String
    Private Shared mWeb_AbsenderAdresse, mWeb_Admin_Email, mWeb_Appointment_Email_Verantwortlich,
                mWeb_Appointment_Email_InfoAn, mWeb_Appointment_Url As String
    ''' <summary>
    ''' Time texts from FELD2, FELD4 and FELD6, kept trimmed as split. Save normalises them only in
    ''' its local copies.
    ''' </summary>
    Private Shared mWeb_AppointmentBlockVON, mWeb_AppointmentBlockBIS, mWeb_AppointmentCheckIn, mWeb_AppointmentCheckOut,
                mWeb_AppointmentHourFrom, mWeb_AppointmentHourTo As String
    Private Shared mWeb_AppointmentDatumBis As String
    Private Shared mWeb_AppointmentAdresseErforderlich, mWeb_AppointmentPrintAnschriftLinks, mWeb_AppointmentUseShortEventList As Boolean
    Private Shared mWeb_AppointmentFileBedingungen As String
    Private Shared mWeb_AppointmentLinkPreisliste As String
    Private Shared mWeb_AppointmentPrintPreise As Boolean
    Private Shared mWeb_Meldungen_Email, mWeb_AppointmentNutzungsartenExcluded As String
    Private Shared mWeb_Event_Url As String

    ''' <summary>
    ''' Every DATABASE load resets this to False.
    ''' </summary>
    Private Shared mDB_UseProcedures As Boolean
    Private Shared mDB_Kultur As String

    ''' <summary>
    ''' Until loaded or set, these hold the Date default of 01.01.0001, which Save writes as
    ''' "01.01.0001".
    ''' </summary>
    Private Shared mExport_Adressen1 As Date
    Private Shared mExport_Eigentümer As Date
    Private Shared mExport_PathXml As String

    Private Shared mProxy_UseProxy As Boolean
    Private Shared mProxy_Adresse As String
    Private Shared mProxy_BypassOnLocal As Boolean
    Private Shared mProxy_ServerName As String
    Private Shared mProxy_PortNr As String
    Private Shared mProxy_UserName As String
    Private Shared mProxy_UserKennwort As String
    Private Shared mProxy_Domain As String

    Private Shared mFirma_FlagAdrNrManuell As Boolean
    Private Shared mFirma_PLZ, mFirma_Kanton, mFirma_Sitz, mFirma_Name As String
    ''' <summary>
    ''' Loaded from FAKTOR1 of ADRESSE. Save writes it back with Single.ToString.
    ''' </summary>
    Private Shared mFirma_MWStSatz As Single
    Private Shared mFirma_MWStNr As String
    Private Shared mFirma_AccountID As String
    Private Shared mFirma_MailServer As String
    Private Shared mFirma_MailAbsenderEmail As String
    ''' <summary>
    ''' 0 until a whole-number FELD5 is loaded or a value is set.
    ''' </summary>
    Private Shared mFirma_SmtpPortNr As Integer
    Private Shared mFirma_SmtpEnableSsl As Boolean
    Private Shared mFirma_SmtpUseDefaultCredentials As Boolean
    Private Shared mFirma_MailServerUserName As String
    Private Shared mFirma_MailServerPassword As String

    ''' <summary>
    ''' Stored in FELD0 of PATH.
    ''' </summary>
    Private Shared mPath_DoNotSaveDocsToDB As Boolean
    ''' <summary>
    ''' May hold the configured report path instead of the column value when FELD12 was empty.
    ''' </summary>
    Private Shared mPath_Rpt As String
    Private Shared mPath_Vorlagen As String
    Private Shared mPath_Web As String
    Private Shared mPath_Dokumente As String
    Private Shared mPath_Controllingkarten1 As String
    Private Shared mPath_Schliesspläne As String

    Private Shared mRapp_KtoVerfallGLZ As String
    Private Shared mRapp_KtoGutschriftGLZ As String
    Private Shared mRapp_Umrechnungsfaktor As Single
    ''' <summary>
    ''' Nothing until a RAPP row is loaded. After that it holds one of the two fixed IN lists.
    ''' </summary>
    Private Shared mRapp_RangeVerrechnung As String
    Private Shared mRapp_VerrechnungEmpfang As Boolean

    Private Shared mRapp_Normalarbeitszeit As Single
    Private Shared mRapp_KontierungKORE As Boolean
    Private Shared mRapp_BuchDatumGesperrt As String
    Private Shared mRapp_KontierungAbwGesperrt As Boolean

    Private Shared mRapp_ProRata As Boolean
    Private Shared mRapp_PfadDokumente As String
    Private Shared mRapp_KontierungGeNr As Boolean
    Private Shared mRapp_KontierungGeNrExtern As Boolean
    Private Shared mRapp_DatabaseGeNr As String
    Private Shared mRapp_AbfrageGeNr As String
    Private Shared mRapp_GeNrColNameID As String
    Private Shared mRapp_GeNrColNameBEZ As String

    Private Shared mRapp_UmlageKtoBelastung As String
    Private Shared mRapp_UmlageKtoEntlastung As String
    Private Shared mRapp_UmlageKstEntlastung As String
    Private Shared mRapp_UmlageBezeichnung As String

    ''' <summary>
    ''' These range fields are Nothing until LoadParameterRappKonten gets a table. After that, each
    ''' holds an IN list or an empty string.
    ''' </summary>
    Private Shared mRapp_RangeKtoAbsenzen As String
    Private Shared mRapp_RangeKtoFerien As String
    Private Shared mRapp_RangeKtoNichtBezahlt As String
    Private Shared mRapp_RangeKtoKompensation As String
    Private Shared mRapp_RangeKtoKompensationG As String
    Private Shared mRapp_RangeKtoKompensationU As String

    ''' <summary>
    ''' The correction ranges follow the same pattern as the ranges above.
    ''' </summary>
    Private Shared mRapp_RangeKtoKorrekturen As String
    Private Shared mRapp_RangeKtoKorrGLZ As String
    Private Shared mRapp_RangeKtoKorrGLZminus As String
    Private Shared mRapp_RangeKtoKorrGLZplus As String
    Private Shared mRapp_RangeKtoKorrUeberStd As String

    ''' <summary>
    ''' The New initialisers run once with the other shared fields, so both lists start empty rather
    ''' than Nothing.
    ''' </summary>
    Private Shared mRapp_alKtoKorrekturGlzID As New ArrayList
    Private Shared mRapp_alKtoKorrekturGlzBEZ As New ArrayList

    Private Shared mBako_FachAppUseTables As Boolean

    Private Shared mBako_Brieftaxe As Single
    Private Shared mBako_GrundbuchKreisNr As String
    Private Shared mBako_GrundbuchKreisNrMelden As Boolean
    Private Shared mBako_ParzIdSeparator As String
    Private Shared mBako_ParzIdExtend As Boolean
    Private Shared mBako_ParzIdNachGbNr As Boolean
    Private Shared mBako_ParzelleNoGebäudeVersNr As Boolean
    Private Shared mBako_PfadDokumente As String
    Private Shared mBako_ViewDokumenteExcludeIndex As Boolean
    Private Shared mBako_BfsNr As String
    Private Shared mBako_BfsUserName As String
    Private Shared mBako_BfsUserKennwort As String

    Private Shared mBako_BauEingang As String
    Private Shared mBako_BauBewilligung As String
    Private Shared mBako_Baubeginn As String
    Private Shared mBako_Bauende As String
    ''' <summary>
    ''' Single, even though it holds a day count. Values are converted through CSng on load.
    ''' </summary>
    Private Shared mBako_TageRechtskraft As Single
    Private Shared mBako_TageVerfallBewilligung As Single
    Private Shared mBako_TageVorlaufAuflagen As Single

    Private Shared mPekoSH_Institutionscode1 As String
    Private Shared mPekoSH_SedexSenderID As String
    Private Shared mPekoSH_SedexEmpfängerID As String
    Private Shared mPekoSH_SedexPath As String

    Private Shared mPeko_PfadDokumente As String
    Private Shared mPeko_Nachkommenssteuern As Boolean
    Private Shared mPeko_UpdateEigentumstabelle As Boolean
    Private Shared mPeko_KostenEffektivIsDifferenzToAkonto As Boolean
    Private Shared mPeko_PrintNotEigentumsarten As Boolean
    Private Shared mPeko_EigentümerPaareEinzeln As Boolean

    Private Shared mPeko_EinwohnerDef As String
    Private Shared mPeko_AdressDefPost As String
    ''' <summary>
    ''' The PEKO load sets this to "10,11,13,15,16" before trying FELD13.
    ''' </summary>
    Private Shared mPeko_ObjektDef As String
    Private Shared mPeko_ExcludeEigentumsArt As String
    Private Shared mPeko_Fachapplikation As String
    Private Shared mPeko_SchreibweiseAnreden As Integer

    Private Shared mAnbu_PfadDokumente As String
    ''' <summary>
    ''' Text that Save checks by parsing "01.01." followed by this value.
    ''' </summary>
    Private Shared mAnbu_LastBuchJahr As String
    Private Shared mAnbu_DefaultMandant As String

    ''' <summary>
    ''' These four fields come from the FAKTOR columns of WHG.
    ''' </summary>
    Private Shared mSchlüssel_Schrankfächer As Integer
    Private Shared mKostenmiete_FaktorMietzinse As Integer
    Private Shared mKostenmiete_MaxEinkommen As Long
    Private Shared mKostenmiete_MaxVermögen As Long

    Private Shared mPortfolio_MailSchadensmeldung As String
    Private Shared mPortfolio_KostenartenUnterhalt As String
    Private Shared mPortfolio_KostenartenBetrieb As String
    Private Shared mPortfolio_KostenartenVerwaltung As String

    Private Shared mWebservice_UseConfigSettings As Boolean

    Private Shared mVertrag_MailManager As String


#End Region

    ''' <summary>
    ''' The first item has an empty key so that "no selection" maps to an empty Fachapplikation.
    ''' </summary>
    Public Shared Function GetFachapplikationen() As ArrayList
        ' A new list is built on each call, so a caller that changes it does not affect others.
        Dim al As New ArrayList
        al.Add(New myItems("", "Selektioniere..."))
        'IDS
        al.Add(New myItems("NEST", "NEST / Abacus"))
        al.Add(New myItems("NSP", "New System Public / MS Dynamics"))

        'Neuverzeigung
        al.Add(New myItems("DIALOG", "GemoWin Dialog"))
        al.Add(New myItems("RUF", "RUF"))

        ' The five keys follow the empty entry, and the list is returned in this order.
        al.Add(New myItems("VRSG", "VRSG"))
        Return al
    End Function

    ''' <summary>
    ''' Reads the database on every access and does not use or change the loaded shared fields.
    ''' </summary>
    Public Shared ReadOnly Property AccountID(ByVal connectString As String) As String
        Get
            ' Reads FELD3 of ADRESSE from the database. CollectData loads the same column into the
            ' instance property FirmaAccountID.
            Dim sql As String = Mandant.GetValue("FELD3", connectString, Gruppe.Firma)
            AccountID = sql
        End Get
    End Property

    Public Shared ReadOnly Property KtoVerfallGLZ(ByVal connectString As String) As String
        Get
            ' FELD0 of RAPP, the column also loaded into RappKtoVerfallGLZ.
            Dim sql As String = Mandant.GetValue("FELD0", connectString, Gruppe.Leistungserfassung)
            KtoVerfallGLZ = sql
        End Get
    End Property
    ''' <summary>
    ''' A stored value that is not a Single gives 8.0 here. The loaded RappNormalarbeitszeit instead
    ''' keeps the value read from the row.
    ''' </summary>
    Friend Shared ReadOnly Property NormalArbeitszeit(ByVal connectString As String) As Single
        Get
            Dim sql As String = Mandant.GetValue("FAKTOR2", connectString, Gruppe.Leistungserfassung)
            ' Validation.IsSingle guards Convert.ToSingle, so text such as "abc" gives 8.0 instead
            ' of an exception.
            If Validation.IsSingle(sql) Then
                NormalArbeitszeit = System.Convert.ToSingle(sql)
            Else
                NormalArbeitszeit = 8.0
            End If

        End Get
    End Property
    ''' <summary>
    ''' Reads the same FLAG6 column that loads RappKontierungKORE. Only "1" gives True.
    ''' </summary>
    Public Shared ReadOnly Property RappKorePflichtig(ByVal connectString As String) As Boolean
        Get
            Dim sql As String = Mandant.GetValue("FLAG6", connectString, Gruppe.Leistungserfassung)
            ' "0", an empty value and any text other than "1" give False.
            If sql = "1" Then Return True Else Return False
        End Get
    End Property
    ''' <summary>
    ''' Returns the stored text only when it is a valid date, and an empty string otherwise.
    ''' </summary>
    Public Shared ReadOnly Property BuchDatumGesperrtBis(ByVal connectString As String) As String
        Get
            Dim sql As String = Mandant.GetValue("FELD7", connectString, Gruppe.Leistungserfassung)
            If Validation.IsDate(sql) Then Return sql
            Return ""
        End Get
    End Property


    Public Shared ReadOnly Property FachAppUseTables(ByVal connectString As String) As Boolean
        Get
            Dim sql As String = Mandant.GetValue("FLAG1", connectString, Gruppe.Baukontrolle)
            'INDEX=1-Flag1
            If sql = "1" Then
                ' True only for the text "1", the same rule CollectData applies to FLAG1.
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads from the row with MODUL 'ALLE': FELD1 when checkForVersion8 is set, FELD0 otherwise.
    ''' </summary>
    Public Shared ReadOnly Property CurrentDbVersion(ByVal checkForVersion8 As Boolean, ByVal connectString As String) As String
        Get
            Dim colName As String = "FELD0"
            ' CurrentDbVersion(True, cs) reads FELD1 of the ALLE row, and False reads FELD0.
            If checkForVersion8 Then colName = "FELD1"

            Dim s As String = GetValue(colName, connectString, "ALLE")
            CurrentDbVersion = s
        End Get
    End Property

    Public Shared ReadOnly Property FirmaKanton(ByVal connectString As String) As String
        Get
            ' Reads FELD4 of ADRESSE from the database. CurrentParameter.FirmaKanton holds the
            ' loaded value, and the two differ when the field was set without saving.
            Dim sql As String = Mandant.GetValue("FELD4", connectString, Gruppe.Firma)
            FirmaKanton = sql
        End Get
    End Property

    ''' <summary>
    ''' colName and pModulID become part of the statement text unchanged, so callers pass only fixed
    ''' column names and module codes. The result is trimmed.
    ''' </summary>
    Private Shared Function GetValue(ByVal colName As String, ByVal connectString As String, Optional ByVal pModulID As String = "ALLE") As String
        ' pModulID defaults to ALLE, the row CurrentDbVersion reads. The other callers here pass a
        ' Gruppe constant.
        Dim sql As String = "Select " & colName & " From Mandant"
        sql &= vbTab & "Where ID='" & "SYSTEM" & "'"
        sql &= " And MODUL='" & pModulID & "'"
        ' Trim is applied to the returned text, so callers compare trimmed values, and " 1 " then
        ' equals "1".
        Return DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing).Trim
    End Function

    ''' <summary>
    ''' Writes "-" into FELD17 instead of clearing the column.
    ''' </summary>
    Public Shared Function Reservationen_DeleteBedingungen(ByVal connectString As String) As String
        Return SaveValue("FELD17", "-", Gruppe.WebPortal, connectString)
    End Function
    Public Shared Function Reservationen_SetBedingungen(ByVal pFileName As String, ByVal connectString As String) As String
        ' The file name is written as given into FELD17. SaveValue doubles any single quotes in
        ' it.
        Return SaveValue("FELD17", pFileName, Gruppe.WebPortal, connectString)
    End Function

    ''' <summary>
    ''' An invalid date returns an empty string and writes nothing. A valid date is stored as
    ''' dd.MM.yyyy.
    ''' </summary>
    Public Shared Function SaveBuchDatumGesperrtBis(ByVal datumBis As String, ByVal connectString As String) As String
        If Not Validation.IsDate(datumBis) Then Return ""
        ' CDate parses with the current culture, so how the input is read depends on that culture.
        ' The stored text is always dd.MM.yyyy.
        Dim d As Date = CDate(datumBis)
        Dim s As String = Mandant.SaveValue("FELD7", d.ToString("dd.MM.yyyy"), Gruppe.Leistungserfassung, connectString)
        Return s
    End Function

    Public Shared Function SaveAnbuLastBuchjahr(ByVal jahr As String, isStorno As Boolean, ByVal connectString As String) As String
        ' The year is checked by parsing "01.01." followed by the year, so CInt below only sees
        ' text that formed a valid date.
        If Not Validation.IsDate("01.01." & jahr) Then Return ""
        If isStorno Then
            ' On a reversal, the previous year is stored, so "2020" becomes "2019".
            jahr = (CInt(jahr) - 1).ToString
        End If

        ' Writes only FELD0 of ANBU. The shared mAnbu_LastBuchJahr keeps its earlier value until
        ' the next ANBU load.
        Dim s As String = Mandant.SaveValue("FELD0", jahr, Gruppe.Anlagebuchhaltung, connectString)
        Return s
    End Function

    ''' <summary>
    ''' Updates one column of one SYSTEM row. Single quotes in value are doubled so the text can sit
    ''' inside the SQL literal. colName and pModulID are inserted unchanged. Returns the data
    ''' layer's error message.
    ''' </summary>
    Private Shared Function SaveValue(ByVal colName As String, ByVal value As String, ByVal pModulID As String, ByVal connectString As String) As String
        ' Unlike Save, this sends a plain UPDATE through ExecuteSqlCommand and records no user.
        Dim sql As String = "UPDATE Mandant"
        ' A value of a'b is written as 'a''b', which the database reads back as a'b.
        sql &= " SET " & colName & "='" & Replace(value, "'", "''") & "'"
        sql &= vbTab & "WHERE ID='SYSTEM'"
        sql &= " And MODUL='" & pModulID & "'"
        ' The same shared provider type pt as the reads is used.
        Dim oRes As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(sql, connectString, pt)
        Return oRes.ErrorMessage
    End Function
End Class
End Namespace
