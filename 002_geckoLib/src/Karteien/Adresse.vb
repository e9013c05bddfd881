' Reads, writes and formats rows of the Adresse table. Items.Read builds a SELECT, optionally
' joined to v_land for country names, and turns each DataRow into an Item through the Friend
' constructor. Save later turns that Item back into an insert or update through DataLayer.
' Anschrift takes one address, or an address plus the one linked through REFID, and derives names,
' one-line and multi-line post addresses and salutation lines from them, with the shared helpers
' SetAnredezeile, CutAllianzname and FormatAnredeZeileForDocument. The other shared members read
' single columns, search for persons, set individual columns, and copy, link, rename, merge or
' delete addresses; Rename, Delete and HasReferenzItems walk the table list from
' GetDependingTables. All SQL is assembled as text with each interpolated value passed through
' SqlText, and every DataLayer call uses the shared provider pt.
Imports gecko.runtime

Namespace Karteien
    Public Class Adresse

        ''' <summary>
        ''' UpdateHerkunft compares InSchweizSeit with this constant as text, so an IN_CH_SEIT value
        ''' of "1" is stored unchanged rather than being checked as a date or year and replaced by
        ''' "-".
        ''' </summary>
        Public Const cSeitGeburt As Integer = 1

        ''' <summary>
        ''' Used by Save, Delete, IsExisting, GetValue, the default sort of Items.Read and several
        ''' error texts. Many other SQL strings in this class spell the table name Adresse
        ''' literally, so changing this constant alone does not redirect them.
        ''' </summary>
        Private Const cTableName As String = "Adresse"
        ''' <summary>
        ''' Provider passed to every DataLayer call in this class, directly as pt or as Adresse.pt
        ''' from the nested classes. ToTable also asks DataLayer for the parameter placeholder that
        ''' belongs to it.
        ''' </summary>
        Private Shared pt As gecko.runtime.DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

        ''' <summary>
        ''' Doubles every single quote so a value can sit between '...' in generated SQL or in a
        ''' DataTable.Select filter, e.g. "Rue de l'Eglise" becomes "Rue de l''Eglise". Nothing is
        ''' returned unchanged rather than turned into text.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            If value Is Nothing Then Return value
            Return value.Replace("'", "''")
        End Function

#Region "Structure Pubs SC"
        ''' <summary>
        ''' Maps the names used in code to the column names of Adresse. Several differ from the
        ''' column they stand for: SUCHBEGRIFF is BEZ, FULLNAME is BEZ1, ANREDE is BEZ0 and ZUSATZ1
        ''' to ZUSATZ3 are BEZ2 to BEZ4. The raw SQL elsewhere in the class (ORDER BY BEZ, SELECT
        ''' BEZ1) therefore refers to the same data under the column name.
        ''' </summary>
        Public Structure DefTbl

            ''' <summary>
            ''' A Visual Basic structure needs at least one instance field. This field supplies it
            ''' so the rest of the structure can consist of constants; the dummy fields of the
            ''' constant structures below serve the same purpose.
            ''' </summary>
            Private Dummy As String

            Public Const ID As String = "ID"
            Public Const TYP As String = "TYP"
            ''' <summary>
            ''' Suchbegriff is the short sort and search term: Save derives it when empty and cuts
            ''' it to 50 characters, ToTable searches it with LIKE, and ToTable and GetAdressen
            ''' order by it.
            ''' </summary>
            Public Const SUCHBEGRIFF As String = "BEZ"
            Public Const FULLNAME As String = "BEZ1"
            Public Const INSTITUTION As String = "INSTITUTION"
            Public Const FUNKTION As String = "FUNKTION"
            Public Const ZUSATZ1 As String = "BEZ2"
            Public Const ZUSATZ2 As String = "BEZ3"
            Public Const ZUSATZ3 As String = "BEZ4"
            Public Const STRASSE As String = "STRASSE"
            Public Const PLZ As String = "PLZ"
            Public Const ORT As String = "ORT"
            Public Const KANTON As String = "KANTON"
            Public Const LAND As String = "LAND"
            Public Const ANREDE As String = "BEZ0"
            Public Const TITEL As String = "TITEL"
            Public Const VORNAMEN As String = "VORNAME"
            Public Const RUFNAME As String = "RUFNAME"
            Public Const NACHNAME As String = "NACHNAME"
            Public Const EMAIL As String = "EMAIL"
            ''' <summary>
            ''' TELP and TELG map to the TEL and FAX columns, which the Item exposes as Telefon and
            ''' Fax. TelefonNr falls back from TEL to NATEL when TEL is empty.
            ''' </summary>
            Public Const TELP As String = "TEL"
            Public Const TELG As String = "FAX"
            Public Const NATEL As String = "NATEL"
            Public Const HTML As String = "HTML"

            Public Const GEBDATUM As String = "GEBDATUM"
            Public Const TODESDATUM As String = "TODESDATUM"
            Public Const ZIVILSTAND As String = "ZIVILSTAND"
            Public Const AHVNR As String = "AHVNR"
            ''' <summary>
            ''' Save cuts this value to 16 characters, clears it when it is only the fixed prefix
            ''' followed by blank groups, and otherwise hands it to FormatVersichertenNummer. Find,
            ''' FindPerson, the duplicate check and KontaktID all compare on this column as text.
            ''' </summary>
            Public Const AHVNR_NEU As String = "VERSICHERTENNR"              'AHV-Nr Format 756-VVVV
            Public Const NATION As String = "NATION"
            Public Const HEIMATORT1 As String = "HEIMATORT1"
            Public Const HEIMATORT2 As String = "HEIMATORT2"
            Public Const HEIMATORT3 As String = "HEIMATORT3"

            Public Const KONFESSION As String = "KONFESSION"
            Public Const GESCHLECHT As String = "GESCHLECHT"        ' 1=männlich, 2=weiblich
            Public Const AUSWEISNR As String = "AUSWEISNR"
            Public Const NOTIZ As String = "NOTIZ"

            ''' <summary>
            ''' DEBITOR is the address's own number in the DebitorNr and IdByDebitorenNr lookups. In
            ''' the tables Buchung and BuchRechnung a column of the same name holds an address ID,
            ''' which Rename and HasReferenzItems follow.
            ''' </summary>
            Public Const DEBITOR As String = "DEBITOR"
            Public Const KONTO As String = "KONTO"
            Public Const RABATTGRUPPE As String = "RABATTGRUPPE"
            Public Const BANK As String = "BANK"
            Public Const BANKKTO As String = "BANKKTO"
            Public Const PCKONTO As String = "PCKONTO"
            Public Const BRANCHE As String = "BRANCHE"
            Public Const REFERENZ As String = "REFERENZ"        ' Debitor-Referenz
            Public Const KONZERN As String = "KONZERN"
            Public Const SB1 As String = "SB1"
            Public Const SB2 As String = "SB2"

            ''' <summary>
            ''' INFO1 to INFO5 and DATUM1 to DATUM3 are read into and written from the Info and
            ''' Datum arrays by position, INFO1 at index 0, so those arrays must keep at least five
            ''' and three entries.
            ''' </summary>
            Public Const INFO1 As String = "INFO1"
            Public Const INFO2 As String = "INFO2"
            Public Const INFO3 As String = "INFO3"
            Public Const INFO4 As String = "INFO4"
            Public Const INFO5 As String = "INFO5"
            Public Const DATUM1 As String = "DATUM1"
            Public Const DATUM2 As String = "DATUM2"
            Public Const DATUM3 As String = "DATUM3"

            ''' <summary>
            ''' VERSAND, USEPFADR, IN_GEMEINDE and IM_KANTON hold text flags. The Item constructor
            ''' treats only "1" as True, and Save and UpdateHerkunft write "1" or "0".
            ''' </summary>
            Public Const VERSAND As String = "VERSAND"
            ''' <summary>
            ''' GULTIGBIS ends an address's validity. A date in it makes Save switch Versand off,
            ''' SetGültigBis writes it directly, and ToTable with onlyActiveItems keeps only rows
            ''' whose value is '-' or '--'.
            ''' </summary>
            Public Const GULTIGVON As String = "GULTIGVON"
            Public Const GULTIGBIS As String = "GULTIGBIS"
            ''' <summary>
            ''' REFID pairs two addresses. Verbinden writes each ID into the other row,
            ''' VerbundIdLösen resets both to "-", Rename repoints it, and GetAdressen treats "-" as
            ''' no partner.
            ''' </summary>
            Public Const REFID As String = "REFID"          ' BauherrID,PlanverfasserID,GrundeigentümerID,EinsprecherID
            Public Const OLENTRYID As String = "OLENTRYID"
            Public Const MERKMALE As String = "MERKMALE"
            Public Const KENNUNG As String = "KENNUNG"        'Alleinerziehende, in Erstausbildung, etc 

            ' Einkommensteuer SH
            Public Const STEINKOMMEN As String = "STEINKOMMEN"
            ''' <summary>
            ''' STEINKOMMEN and STVERMOEGEN are written only by SetSteuerfaktoren, as unquoted
            ''' invariant-culture numbers. The Item neither reads nor saves them.
            ''' </summary>
            Public Const STVERMOEGEN As String = "STVERMOEGEN"

            'Herkunft einer Person
            Public Const AUFENTHALTSSTATUS As String = "AUFENTHALTSSTATUS"
            ''' <summary>
            ''' The origin columns from here down to IN_CH_SEIT are read into Item.Herkunft by the
            ''' DataRow constructor, but they are not in Save's column list. Only UpdateHerkunft
            ''' writes them, storing "-" for empty or invalid values.
            ''' </summary>
            Public Const ZUZUG_GEM_GEMEINDE_LAND As String = "ZUZUG_GEM_GEMEINDE_LAND"
            Public Const ZUZUG_KANT_KANTON As String = "ZUZUG_KANT_KANTON"
            Public Const BUERGER_GEMEINDE_ID As String = "BUERGER_GEMEINDE_ID"
            Public Const ZUZUG_GEM_GEMEINDE_ID As String = "ZUZUG_GEM_GEMEINDE_ID"
            Public Const IN_GEMEINDE As String = "IN_GEMEINDE"
            Public Const IN_GEMEINDE_SEIT As String = "IN_GEMEINDE_SEIT"
            Public Const IM_KANTON As String = "IM_KANTON"
            Public Const IM_KANTON_SEIT As String = "IM_KANTON_SEIT"
            Public Const IN_CH_SEIT As String = "IN_CH_SEIT"

            ''' <summary>
            ''' ADRNREXT carries an external subject number. The shared ID property, IsExisting with
            ''' boolSearchBySubjektID, SetNoVersand and the duplicate check all look addresses up by
            ''' it. ADRNREXT2 is copied onto the surviving address when Rename merges two addresses.
            ''' </summary>
            Public Const ADRNREXT As String = "ADRNREXT"
            Public Const ADRNREXT2 As String = "ADRNREXT2"

            ''' <summary>
            ''' Post office box columns. When USEPFADR is "1", the address formatters take PFPLZ and
            ''' PFORT in place of PLZ and ORT wherever those are non-empty, and show the box number
            ''' where the street would be.
            ''' </summary>
            Public Const POSTFACH As String = "POSTFACH"
            Public Const USEPFADR As String = "USEPFADR"
            Public Const PFPLZ As String = "PFPLZ"
            Public Const PFORT As String = "PFORT"
            ''' <summary>
            ''' POSTADR holds a ready-made delivery text that GetAdresse returns verbatim for the
            ''' Postadresse layout, when the caller asks for it and the text is non-empty.
            ''' </summary>
            Public Const POSTADR As String = "POSTADR"

            ''' <summary>
            ''' These three are not columns of Adresse but aliases produced by the v_land joins in
            ''' Items.Read. An Item built from a row without them must be created with the matching
            ''' has-column flags set to False.
            ''' </summary>
            Public Const LandNameAdressierung As String = "LAND_BEZ"
            Public Const LandNameNationalität As String = "NATION_BEZ"
            Public Const LandNameZuzug As String = "GEMEINDE_LAND_BEZ"

            Public Const AREAID As String = "AREAID"

            ''' <summary>
            ''' MDATUM and BENUTZER are read into the read-only MutiertAm and MutiertDurch. Save
            ''' does not put them in its column list.
            ''' </summary>
            Public Const MDATUM As String = "MDATUM"
            Public Const BENUTZER As String = "BENUTZER"        ' Benutzer-Login

        End Structure

        ''' <summary>
        ''' Stored Anrede values. SetAnredezeile, FormatAdresse, ResolveNameZusatz and the shared
        ''' Geschlecht property compare against them with a plain =. Item.Geschlecht and Save
        ''' compare through ToLower, so "HERR" also matches there.
        ''' </summary>
        Public Structure Anrede
            Dim dummy As String
            Public Const Firma As String = "Firma"
            Public Const Herr As String = "Herr"
            Public Const Frau As String = "Frau"
            ''' <summary>
            ''' Paar has no entry in AnredeZeile, so SetAnredezeile gives it no greeting prefix
            ''' except "Guten Tag" when SchreibweiseAnreden is 2.
            ''' </summary>
            Public Const Paar As String = "Herr und Frau"
            Public Const Gebrüder As String = "Gebrüder"
            Public Const Geschwister As String = "Geschwister"
            Public Const Herren As String = "Herren"
        End Structure

        ''' <summary>
        ''' Greeting prefixes SetAnredezeile uses when no parameters are given or
        ''' SchreibweiseAnreden is neither 1 nor 2. Title and shortened last name are appended for
        ''' every Anrede except Firma.
        ''' </summary>
        Public Structure AnredeZeile
            Dim dummy As String
            Public Const Herr As String = "Sehr geehrter Herr"
            Public Const Frau As String = "Sehr geehrte Frau"
            Public Const Firma As String = "Sehr geehrte Damen und Herren"
        End Structure

        ''' <summary>
        ''' Gender codes are kept as text in GESCHLECHT. "1" pairs with Anrede Herr and "2" with
        ''' Frau wherever one is derived from the other: in Item.Geschlecht, Save, SetAnredezeile,
        ''' FormatAnrede and the shared Geschlecht property.
        ''' </summary>
        Public Structure GeschlechtCd

            Dim dummy As String

            Public Const Männlich As String = "1"
            Public Const Weiblich As String = "2"

        End Structure

        Public Structure KonfessionCd

            Dim dummy As String

            Public Const RK As String = "Römisch Kath."
            Public Const EV As String = "Evang Refomiert"
            Public Const CK As String = "Christkatholisch"
            Public Const KL As String = "Konfessionslos"
            Public Const MV As String = "Muslimisch"
            Public Const BV As String = "Buddhistisch"
            Public Const OK As String = "Orthodox"
            Public Const AN As String = "Andere"

        End Structure

        ''' <summary>
        ''' Marital status codes, stored as the text digits "1" to "9" in ZIVILSTAND; the Item
        ''' carries the value through as a plain string.
        ''' </summary>
        Public Structure ZivilstandCd1

            Dim dummy As String

            Public Const Ledig As String = "1"
            Public Const Verheiratet As String = "2"
            Public Const Getrennt As String = "3"
            Public Const Verwitwet As String = "4"
            Public Const Geschieden As String = "5"
            Public Const InEingetragenerPartnerschaft As String = "6"
            Public Const AufgelöstePartnerschaft As String = "7"
            Public Const Unverheiratet As String = "8"
            Public Const Unbekannt As String = "9"

        End Structure

        ''' <summary>
        ''' Input to CheckAndDeleteDoppelteAdresseWindowsClient. AdressID is the address that
        ''' survives and SubjektID the external number searched in ADRNREXT. VersichertenNr, AhvNr,
        ''' Name, Vorname, Geburtsdatum and PLZ are compared as text against each candidate found.
        ''' </summary>
        Public Structure KontaktData
            Dim AdressID As String
            Dim SubjektID As String
            Dim VersichertenNr As String
            Dim AhvNr As String
            Dim Geburtsdatum As String
            Dim Name As String
            Dim Vorname As String
            Dim GravisID As String
            Dim PLZ As String
        End Structure


#End Region

#Region "Item"


        ''' <summary>
        ''' One Adresse row in memory. Plain data sits in public fields; values that are derived or
        ''' have restricted access sit in properties. The DataRow constructor fills it, Save writes
        ''' it back, and Anschrift and the shared formatters read it.
        ''' </summary>
        Public Class Item

            ''' <summary>
            ''' Every string starts empty because Save, Anschrift and the formatters test .Length
            ''' without a Nothing check. Herkunft is left Nothing here; only the DataRow constructor
            ''' creates it.
            ''' </summary>
            Public Sub New()
                _id = ""
                _anrede = ""
                AreaID = ""
                TYP = ""
                Suchbegriff = ""
                FullName = ""
                Zusatz1 = ""
                Zusatz2 = ""
                Zusatz3 = ""
                Nachname = ""
                Rufname = ""
                Vornamen = ""
                Titel = ""
                _notiz = ""
                Strasse = ""
                PLZ = ""
                Ort = ""
                Kanton = ""
                _landCode1 = ""
                _landName = ""

                Postadresse = ""
                Versand = False

                UsePostfachAdresse = False
                PostfachNr = ""
                PostfachPlz = ""
                PostfachOrt = ""

                Telefon = ""
                Fax = ""
                Natel = ""
                Email = ""
                Html = ""

                Debitor = ""
                FibuKonto = ""
                BankName = ""
                BankKonto = ""
                PcKonto = ""
                Referenz = ""
                Branche = ""
                Sachbearbeiter1 = ""
                Sachbearbeiter2 = ""
                _funktion = ""
                _institution = ""
                _rabattStufe = ""

                AhvNr = ""
                AhvNr_Neu = ""
                Heimatort1 = ""
                Heimatort2 = ""
                Heimatort3 = ""
                _geburtsDatum = ""
                _gültigAb = ""
                _gültigBis = ""
                _todesDatum = ""
                _zivilstand = ""
                _konfession = ""
                _kennung = ""
                _geschlecht = ""
                _ausweisNr = ""
                _adressNrFremd = ""
                _adressNrGravis = ""

                _mutiertAm = ""
                _mutiertDurch = ""

                _referenzAdresse = String.Empty

                ' ReDim with upper bounds 4 and 2 gives five Info slots and three Datum slots, the
                ' counts Save writes back as INFO1 to INFO5 and DATUM1 to DATUM3.
                ReDim _info(4)
                ReDim _datum(2)

            End Sub

            ''' <summary>
            ''' Builds an item from a row of Items.Read or of a table with the same columns. A
            ''' DataRow indexer throws for a column the table lacks, so four flags guard the columns
            ''' some sources do not have: the two groups of v_land name aliases, RABATTGRUPPE and
            ''' AUSWEISNR. Every other DefTbl column read here must exist in the row.
            ''' </summary>
            Friend Sub New(ByVal dr As DataRow,
                           ByVal hasColumnLandNameAdressierung As Boolean,
                           ByVal hasColumnsLandNameHerkunft As Boolean,
                           ByVal hasColumnRabattgruppe As Boolean,
                           ByVal hasColumnAusweisNr As Boolean)

                ' Same defaults as the parameterless constructor, so fields skipped because of a
                ' False flag remain empty strings instead of Nothing.
                _id = ""
                _anrede = ""
                AreaID = ""
                TYP = ""
                Suchbegriff = ""
                FullName = ""
                Zusatz1 = ""
                Zusatz2 = ""
                Zusatz3 = ""
                Nachname = ""
                Rufname = ""
                Vornamen = ""
                Titel = ""
                _notiz = ""
                Strasse = ""
                PLZ = ""
                Ort = ""
                Kanton = ""
                _landCode1 = ""
                _landName = ""

                Postadresse = ""
                Versand = False

                UsePostfachAdresse = False
                PostfachNr = ""
                PostfachPlz = ""
                PostfachOrt = ""

                Telefon = ""
                Fax = ""
                Natel = ""
                Email = ""
                Html = ""

                Debitor = ""
                FibuKonto = ""
                BankName = ""
                BankKonto = ""
                PcKonto = ""
                Referenz = ""
                Branche = ""
                Sachbearbeiter1 = ""
                Sachbearbeiter2 = ""
                _funktion = ""
                _institution = ""
                _rabattStufe = ""

                AhvNr = ""
                AhvNr_Neu = ""
                Heimatort1 = ""
                Heimatort2 = ""
                Heimatort3 = ""
                _geburtsDatum = ""
                _gültigAb = ""
                _gültigBis = ""
                _todesDatum = ""
                _zivilstand = ""
                _konfession = ""
                _kennung = ""
                _geschlecht = ""
                _ausweisNr = ""
                _adressNrFremd = ""
                _adressNrGravis = ""

                _mutiertAm = ""
                _mutiertDurch = ""

                _referenzAdresse = String.Empty

                ReDim _info(4)
                ReDim _datum(2)

                ' Each value goes through Format.ToString before assignment. Fields behind
                ' read-only properties, such as the land name and the reference address, are set
                ' through their backing fields.
                _id = Format.ToString(dr("ID"))
                TYP = Format.ToString(dr(DefTbl.TYP))
                Suchbegriff = Format.ToString(dr(DefTbl.SUCHBEGRIFF))
                _anrede = Format.ToString(dr(DefTbl.ANREDE))
                FullName = Format.ToString(dr(DefTbl.FULLNAME))
                Zusatz1 = Format.ToString(dr(DefTbl.ZUSATZ1))
                Zusatz2 = Format.ToString(dr(DefTbl.ZUSATZ2))
                Zusatz3 = Format.ToString(dr(DefTbl.ZUSATZ3))
                Strasse = Format.ToString(dr(DefTbl.STRASSE))
                PLZ = Format.ToString(dr(DefTbl.PLZ))
                Ort = Format.ToString(dr(DefTbl.ORT))
                Kanton = Format.ToString(dr(DefTbl.KANTON))
                _landCode1 = Format.ToString(dr(DefTbl.LAND))
                ' LAND_BEZ exists only when the row came from the joined query, so without the
                ' flag LandName stays empty.
                If hasColumnLandNameAdressierung Then
                    _landName = Format.ToString(dr(DefTbl.LandNameAdressierung))
                End If

                Telefon = Format.ToString(dr(DefTbl.TELP))
                Fax = Format.ToString(dr(DefTbl.TELG))
                Natel = Format.ToString(dr(DefTbl.NATEL))
                Email = Format.ToString(dr(DefTbl.EMAIL))
                Html = Format.ToString(dr(DefTbl.HTML))

                Debitor = Format.ToString(dr(DefTbl.DEBITOR))
                FibuKonto = Format.ToString(dr(DefTbl.KONTO))
                BankName = Format.ToString(dr(DefTbl.BANK))
                BankKonto = Format.ToString(dr(DefTbl.BANKKTO))
                PcKonto = Format.ToString(dr(DefTbl.PCKONTO))
                Referenz = Format.ToString(dr(DefTbl.REFERENZ))
                Branche = Format.ToString(dr(DefTbl.BRANCHE))
                Sachbearbeiter1 = Format.ToString(dr(DefTbl.SB1))
                Sachbearbeiter2 = Format.ToString(dr(DefTbl.SB2))

                Postadresse = Format.ToString(dr(DefTbl.POSTADR))

                Vornamen = Format.ToString(dr(DefTbl.VORNAMEN))
                Rufname = Format.ToString(dr(DefTbl.RUFNAME))
                Nachname = Format.ToString(dr(DefTbl.NACHNAME))
                Titel = Format.ToString(dr(DefTbl.TITEL))
                AreaID = Format.ToString(dr(DefTbl.AREAID))

                _geburtsDatum = Format.ToString(dr(DefTbl.GEBDATUM))
                AhvNr = Format.ToString(dr(DefTbl.AHVNR))
                AhvNr_Neu = Format.ToString(dr(DefTbl.AHVNR_NEU))

                Heimatort1 = Format.ToString(dr(DefTbl.HEIMATORT1))
                Heimatort2 = Format.ToString(dr(DefTbl.HEIMATORT2))
                Heimatort3 = Format.ToString(dr(DefTbl.HEIMATORT3))

                _funktion = Format.ToString(dr(DefTbl.FUNKTION))
                _institution = Format.ToString(dr(DefTbl.INSTITUTION))

                ' Rows built by the first Anschrift constructor pass False here, so their
                ' Rabattstufe stays empty.
                If hasColumnRabattgruppe Then
                    _rabattStufe = Format.ToString(dr(DefTbl.RABATTGRUPPE))
                End If

                _notiz = Format.ToString(dr(DefTbl.NOTIZ))

                _adressNrFremd = Format.ToString(dr(DefTbl.ADRNREXT))
                _adressNrGravis = Format.ToString(dr(DefTbl.ADRNREXT2))

                _geschlecht = Format.ToString(dr(DefTbl.GESCHLECHT))
                _todesDatum = Format.ToString(dr(DefTbl.TODESDATUM))

                _zivilstand = Format.ToString(dr(DefTbl.ZIVILSTAND))
                _konfession = Format.ToString(dr(DefTbl.KONFESSION))
                _kennung = Format.ToString(dr(DefTbl.KENNUNG))

                If hasColumnAusweisNr Then
                    _ausweisNr = Format.ToString(dr(DefTbl.AUSWEISNR))
                End If

                _info(0) = Format.ToString(dr(DefTbl.INFO1))
                _info(1) = Format.ToString(dr(DefTbl.INFO2))
                _info(2) = Format.ToString(dr(DefTbl.INFO3))
                _info(3) = Format.ToString(dr(DefTbl.INFO4))
                _info(4) = Format.ToString(dr(DefTbl.INFO5))

                _datum(0) = Format.ToString(dr(DefTbl.DATUM1))
                _datum(1) = Format.ToString(dr(DefTbl.DATUM2))
                _datum(2) = Format.ToString(dr(DefTbl.DATUM3))

                _gültigAb = Format.ToString(dr(DefTbl.GULTIGVON))
                _gültigBis = Format.ToString(dr(DefTbl.GULTIGBIS))

                _mutiertAm = Format.ToString(dr(DefTbl.MDATUM))
                _mutiertDurch = Format.ToString(dr(DefTbl.BENUTZER))

                UsePostfachAdresse = False
                ' Only the text "1" turns the flag on; "0", empty or any other value leaves it
                ' False.
                If Format.ToString(dr(DefTbl.USEPFADR)) = "1" Then
                    UsePostfachAdresse = True
                End If
                PostfachNr = Format.ToString(dr(DefTbl.POSTFACH))
                PostfachPlz = Format.ToString(dr(DefTbl.PFPLZ))
                PostfachOrt = Format.ToString(dr(DefTbl.PFORT))

                Versand = False
                ' VERSAND follows the same "1" rule as USEPFADR above.
                If Format.ToString(dr(DefTbl.VERSAND)) = "1" Then
                    Versand = True
                End If

                ' REFID is kept as read, so an unlinked address may carry the "-" that
                ' VerbundIdLösen writes.
                _referenzAdresse = Format.ToString(dr(DefTbl.REFID))

                ' Origin data is gathered in a separate ClassHerkunft and assigned at the end. The
                ' name fields are Friend and set directly because their public properties are
                ' read-only.
                Dim tempHerkunft As New ClassHerkunft
                tempHerkunft.Nationalität = Format.ToString(dr(DefTbl.NATION))
                If hasColumnsLandNameHerkunft Then
                    tempHerkunft._nationalitätBEZ = Format.ToString(dr(DefTbl.LandNameNationalität))
                End If
                tempHerkunft.Aufenthaltsstatus = Format.ToString(dr(DefTbl.AUFENTHALTSSTATUS))
                tempHerkunft.BürgerGemeindeID = Format.ToString(dr(DefTbl.BUERGER_GEMEINDE_ID))
                Dim tempFlagAusSql As String = Format.ToString(dr(DefTbl.IN_GEMEINDE))
                ' IN_GEMEINDE and IM_KANTON become True only for "1"; otherwise the ClassHerkunft
                ' default False stays.
                If tempFlagAusSql = "1" Then
                    tempHerkunft.WohnhaftInGemeinde2Jahre = True
                End If
                tempHerkunft.WohnhaftInGemeindeSeit = Format.ToString(dr(DefTbl.IN_GEMEINDE_SEIT))

                tempHerkunft.ZuzugInGemeindeAusGemeinde = Format.ToString(dr(DefTbl.ZUZUG_GEM_GEMEINDE_ID))
                tempHerkunft.ZuzugInGemeindeAusLand = Format.ToString(dr(DefTbl.ZUZUG_GEM_GEMEINDE_LAND))
                If hasColumnsLandNameHerkunft Then
                    tempHerkunft._zuzugInGemeindeAusLandName = Format.ToString(dr(DefTbl.LandNameZuzug))
                End If

                tempFlagAusSql = Format.ToString(dr(DefTbl.IM_KANTON))
                If tempFlagAusSql = "1" Then
                    tempHerkunft.WohnhaftImKanton2Jahre = True
                End If
                tempHerkunft.WohnhaftImKantonSeit = Format.ToString(dr(DefTbl.IM_KANTON_SEIT))
                ' The property setter upper-cases the canton or country code on the way in.
                tempHerkunft.ZuzugInKantonAusKantonOrLand = Format.ToString(dr(DefTbl.ZUZUG_KANT_KANTON))
                tempHerkunft.InSchweizSeit = Format.ToString(dr(DefTbl.IN_CH_SEIT))

                _herkunft = tempHerkunft

            End Sub

            Private _id As String
            Public Property ID() As String
                Get
                    Return _id
                End Get
                Set(ByVal value As String)
                    _id = value
                End Set
            End Property

            ''' <summary>
            ''' Save consults these before touching the database. RecordAdd forces an insert;
            ''' RecordUpdate forces an update when RecordAdd is False. With both False, Save asks
            ''' DataLayer.RowIsAdded whether a row with this ID exists.
            ''' </summary>
            Public RecordAdd As Boolean = False
            Public RecordUpdate As Boolean = False

            Private _anrede As String
            Public Property Anrede() As String
                Get
                    Return _anrede
                End Get
                Set(ByVal value As String)
                    _anrede = value
                End Set
            End Property

            ''' <summary>
            ''' Default property with a parameter, so item(params) returns the letter greeting, as
            ''' CollectData does with firstItem(m_Params). It returns empty when neither gender code
            ''' nor Anrede is set; otherwise SetAnredezeile builds it. For example, Anrede "Frau"
            ''' and Nachname "Muster" give "Sehr geehrte Frau Muster" with default settings.
            ''' </summary>
            Default Public ReadOnly Property Anredezeile(ByVal pParams As Mandant.CurrentParameter) As String
                Get
                    If _geschlecht.Length = 0 And _anrede.Length = 0 Then
                        Return ""
                    End If
                    Return Adresse.SetAnredezeile(_anrede, Nachname, Titel, pParams, _geschlecht)
                End Get
            End Property

            ''' <summary>
            ''' Multi-line address block: optional Anrede and Titel line, FullName, Institution,
            ''' Zusatz1, Zusatz2, Strasse and the PLZ/Ort line, each added only when non-empty.
            ''' Lines are joined by Environment.NewLine, or by Chr(11), the vertical tab, when
            ''' UseSmoothCR is set. Strasse, PLZ and Ort are read directly; the post office box
            ''' fields are not consulted here.
            ''' </summary>
            ReadOnly Property Anschrift(ByVal UseSmoothCR As Boolean) As String
                Get
                    Dim RET As String = String.Empty

                    Dim cw As String = System.Environment.NewLine
                    If UseSmoothCR Then
                        cw = Chr(11)
                    End If

                    ' The Anrede line carries the Titel after a space, whether or not a title is
                    ' set.
                    If _anrede.Length <> 0 Then
                        RET = _anrede & " " & Titel & cw
                    End If

                    ' FullName is always appended, so it opens the block when there is no Anrede
                    ' and is the second line otherwise.
                    RET &= FullName

                    If _institution.Length <> 0 Then
                        RET &= cw & _institution
                    End If

                    If Zusatz1.Length <> 0 Then
                        RET &= cw & Zusatz1
                    End If

                    If Zusatz2.Length <> 0 Then
                        RET &= cw & Zusatz2
                    End If

                    If Strasse.Length <> 0 Then
                        RET &= cw & Strasse
                    End If

                    ' PLZ and Ort share one line when PLZ is present, e.g. "1234 Musterdorf".
                    ' Without a PLZ, the Ort alone starts a new line; without both, no line is
                    ' added.
                    If PLZ.Length <> 0 Then
                        RET &= cw & PLZ

                        If Ort.Length <> 0 Then
                            RET &= " " & Ort
                        End If
                    Else
                        If Ort.Length <> 0 Then
                            RET &= cw & Ort
                        End If
                    End If

                    Return RET

                End Get
            End Property

            ''' <summary>
            ''' Returns "Nachname, Vorname" or "Nachname Vorname", with ErsterVorname as the first
            ''' name. An item without Nachname falls back to FullName.
            ''' </summary>
            ReadOnly Property NachUndVorname(ByVal boolInsertKomma As Boolean) As String
                Get

                    If Nachname.Length = 0 Then Return FullName

                    If boolInsertKomma Then
                        Return Nachname & ", " & ErsterVorname
                    Else
                        Return Nachname & " " & ErsterVorname
                    End If

                End Get
            End Property

            ''' <summary>
            ''' Rufname wins when set; otherwise the first space-separated token of Vornamen is
            ''' used. For example, Vornamen "Anna Maria" with no Rufname gives "Anna", and both
            ''' empty give an empty string.
            ''' </summary>
            ReadOnly Property ErsterVorname() As String
                Get

                    Dim value As String = ""

                    If Rufname.Length = 0 Then
                        If Vornamen.Length <> 0 Then
                            Dim aryString() As String = Vornamen.Split(" "c)
                            If aryString.Length <> 0 Then
                                value = aryString(0)
                            End If
                        End If
                    Else
                        value = Rufname
                    End If

                    Return value

                End Get
            End Property

            ' ACHTUNG NOTIZ NICHT NOTIZEN! 
            Private _notiz As String
            Public Property Notizen() As String
                Get
                    Return _notiz
                End Get
                Set(ByVal value As String)
                    _notiz = value
                End Set
            End Property

            Private _funktion As String
            Public Property Funktion() As String
                Get
                    Return _funktion
                End Get
                Set(ByVal value As String)
                    _funktion = value
                End Set
            End Property

            Private _institution As String
            Public Property Institution() As String
                Get
                    Return _institution
                End Get
                Set(ByVal value As String)
                    _institution = value
                End Set
            End Property

            Private _rabattStufe As String
            Public Property Rabattstufe() As String
                Get
                    Return _rabattStufe
                End Get
                Set(ByVal value As String)
                    _rabattStufe = value
                End Set
            End Property

            Private _gültigAb As String
            ''' <summary>
            ''' AdresseAb and AdresseBis are backed by the GULTIGVON and GULTIGBIS columns.
            ''' </summary>
            Public Property AdresseAb() As String
                Get
                    Return _gültigAb
                End Get
                Set(ByVal value As String)
                    _gültigAb = value
                End Set
            End Property

            Private _gültigBis As String
            Public Property AdresseBis() As String
                Get
                    Return _gültigBis
                End Get
                Set(ByVal value As String)
                    _gültigBis = value
                End Set
            End Property

            Private _geburtsDatum As String
            ''' <summary>
            ''' Dates stay strings. Save keeps a four-digit year as is, rewrites anything
            ''' Validation.IsDate accepts as dd.MM.yyyy and clears the rest; Todesdatum follows the
            ''' same rule.
            ''' </summary>
            Public Property Geburtsdatum() As String
                Get
                    Return _geburtsDatum
                End Get
                Set(ByVal value As String)
                    _geburtsDatum = value
                End Set
            End Property

            Private _todesDatum As String
            Public Property Todesdatum() As String
                Get
                    Return _todesDatum
                End Get
                Set(ByVal value As String)
                    _todesDatum = value
                End Set
            End Property

            Private _zivilstand As String
            Public Property Zivilstand() As String
                Get
                    Return _zivilstand
                End Get
                Set(ByVal value As String)
                    _zivilstand = value
                End Set
            End Property

            Private _konfession As String
            Public Property Konfession() As String
                Get
                    Return _konfession
                End Get
                Set(ByVal value As String)
                    _konfession = value
                End Set
            End Property

            Private _kennung As String
            Public Property Kennung() As String
                Get
                    Return _kennung
                End Get
                Set(ByVal value As String)
                    _kennung = value
                End Set
            End Property

            Private _ausweisNr As String
            Public Property AusweisNr() As String
                Get
                    Return _ausweisNr
                End Get
                Set(ByVal value As String)
                    _ausweisNr = value
                End Set
            End Property

            Private _geschlecht As String
            ''' <summary>
            ''' When no gender code is stored, the getter derives one from Anrede without storing
            ''' it: "Herr" in any letter case gives "1" and "Frau" gives "2". Other Anrede values,
            ''' such as Firma, leave it empty. Save applies the same rule and does write the derived
            ''' code.
            ''' </summary>
            Public Property Geschlecht() As String
                Get
                    Dim value As String
                    value = _geschlecht
                    ' For example, an item read with GESCHLECHT empty and BEZ0 "frau" reports "2"
                    ' here, while the backing field stays empty until Save runs.
                    If value.Length = 0 And _anrede.Length <> 0 Then
                        If _anrede.ToLower = Adresse.Anrede.Herr.ToLower Then
                            value = GeschlechtCd.Männlich
                        ElseIf _anrede.ToLower = Adresse.Anrede.Frau.ToLower Then
                            value = GeschlechtCd.Weiblich
                        End If
                    End If
                    Return value
                End Get
                Set(ByVal value As String)
                    _geschlecht = value
                End Set
            End Property

            Private _adressNrFremd As String
            Public Property AdressNrFremd() As String
                Get
                    Return _adressNrFremd
                End Get
                Set(ByVal value As String)
                    _adressNrFremd = value
                End Set
            End Property

            Private _adressNrGravis As String
            Public Property AdressNrGravis() As String
                Get
                    Return _adressNrGravis
                End Get
                Set(ByVal value As String)
                    _adressNrGravis = value
                End Set
            End Property

            Private _mutiertAm As String
            ''' <summary>
            ''' Filled only from MDATUM by the DataRow constructor; there is no setter, and Save
            ''' does not write it.
            ''' </summary>
            Public ReadOnly Property MutiertAm() As String
                Get
                    Return _mutiertAm
                End Get
            End Property

            Private _mutiertDurch As String
            Public ReadOnly Property MutiertDurch() As String
                Get
                    Return _mutiertDurch
                End Get
            End Property

            ''' <summary>
            ''' Friend, so code in this assembly can set it; the public side is read-only. Save does
            ''' not write REFID, which only Verbinden, VerbundIdLösen and Rename change.
            ''' </summary>
            Friend _referenzAdresse As String
            Public ReadOnly Property ReferenzAdresse() As String
                Get
                    Return _referenzAdresse
                End Get
            End Property

            ''' <summary>
            ''' Public fields without validation. Save cuts most of them to fixed maximum lengths
            ''' and derives Suchbegriff, FullName and Rufname when they are empty.
            ''' </summary>
            Public AreaID As String

            Public TYP As String
            Public Suchbegriff As String
            Public FullName As String
            Public Zusatz1 As String
            Public Zusatz2 As String
            Public Zusatz3 As String

            Public Nachname As String
            Public Rufname As String
            Public Vornamen As String
            Public Titel As String

            Public Strasse As String
            Public PLZ As String
            Public Ort As String
            Public Kanton As String
            ''' <summary>
            ''' Country code from LAND, cut to 20 characters by Save; the readable name comes
            ''' separately through LandName.
            ''' </summary>
            Private _landCode1 As String
            Public Property LandCode() As String
                Get
                    Return _landCode1
                End Get
                Set(ByVal value As String)
                    _landCode1 = value
                End Set
            End Property

            Private _landName As String
            ''' <summary>
            ''' Filled only when the row came with the LAND_BEZ alias from the v_land join, i.e.
            ''' when Items.Read ran without a vLand table. GetAdresse prints it unless it reads
            ''' SCHWEIZ.
            ''' </summary>
            Public ReadOnly Property LandName() As String
                Get
                    Return _landName
                End Get
            End Property

            Public Postadresse As String
            ''' <summary>
            ''' Save forces Versand to False whenever AdresseBis or Todesdatum holds a valid date,
            ''' and stores it as "1" or "0".
            ''' </summary>
            Public Versand As Boolean

            Public UsePostfachAdresse As Boolean
            Public PostfachNr As String
            Public PostfachPlz As String
            Public PostfachOrt As String

            Public Telefon As String
            Public Fax As String
            Public Natel As String
            Public Email As String
            Public Html As String

            Public Debitor As String
            Public FibuKonto As String
            Public BankName As String
            Public BankKonto As String
            Public PcKonto As String
            Public Referenz As String
            Public Branche As String

            Public Sachbearbeiter1 As String
            Public Sachbearbeiter2 As String

            Private _info() As String
            ''' <summary>
            ''' Returns the internal array itself, so changes made through Info(i) alter the item.
            ''' Save reads indexes 0 to 4, so a replacement array needs at least five elements; the
            ''' same holds for Datum with three.
            ''' </summary>
            Public Property Info() As String()
                Get
                    Return _info
                End Get
                Set(ByVal value As String())
                    _info = value
                End Set
            End Property

            Private _datum() As String
            Public Property Datum() As String()
                Get
                    Return _datum
                End Get
                Set(ByVal value As String())
                    _datum = value
                End Set
            End Property

            Public AhvNr As String
            Public AhvNr_Neu As String

            Public Heimatort1 As String
            Public Heimatort2 As String
            Public Heimatort3 As String

            Private _herkunft As ClassHerkunft
            ''' <summary>
            ''' Set by the DataRow constructor; after New() it is Nothing until assigned. Save
            ''' ignores it; its values reach the database only through UpdateHerkunft.
            ''' </summary>
            Public Property Herkunft() As ClassHerkunft
                Get
                    Return _herkunft
                End Get
                Set(ByVal value As ClassHerkunft)
                    _herkunft = value
                End Set
            End Property

#Region "Class Herkunft"

            ''' <summary>
            ''' Origin and residence data of a person. Dates are kept as strings. Each Seit property
            ''' pairs with a two-year flag, and the Jahr and TagMonat views split the date only when
            ''' that flag is off.
            ''' </summary>
            Public Class ClassHerkunft
                Public Sub New()

                    _nationalitätID = ""
                    _nationalitätBEZ = ""
                    _bürgerortGemeindeID = ""

                    _wohnhaftInGemeinde2Jahre = False
                    _wohnhaftInGemeindeSeit = ""
                    _zuzugInGemeindeAusGemeinde = ""
                    _zuzugInGemeindeAusLand = ""
                    _zuzugInGemeindeAusLandName = ""

                    _wohnhaftImKanton2Jahre = False
                    _wohnhaftImKantonSeit = ""
                    _zuzugInKantonAusKantonOrLand = ""
                    _inSchweizSeit = ""

                    _aufenthaltsstatus = ""

                End Sub

                Private _nationalitätID As String
                Public Property Nationalität() As String
                    Get
                        Return _nationalitätID
                    End Get
                    Set(ByVal value As String)
                        _nationalitätID = value
                    End Set
                End Property

                ''' <summary>
                ''' Friend, so the DataRow constructor can fill it, while callers see it only
                ''' through the read-only NationalitätName.
                ''' </summary>
                Friend _nationalitätBEZ As String
                Public ReadOnly Property NationalitätName() As String
                    Get
                        Return _nationalitätBEZ
                    End Get
                End Property

                Private _bürgerortGemeindeID As String
                Public Property BürgerGemeindeID() As String
                    Get
                        Return _bürgerortGemeindeID
                    End Get
                    Set(ByVal value As String)
                        _bürgerortGemeindeID = value
                    End Set
                End Property

                Private _wohnhaftInGemeinde2Jahre As Boolean
                Public Property WohnhaftInGemeinde2Jahre() As Boolean
                    Get
                        Return _wohnhaftInGemeinde2Jahre
                    End Get
                    Set(ByVal value As Boolean)
                        _wohnhaftInGemeinde2Jahre = value
                    End Set
                End Property

                Private _wohnhaftInGemeindeSeit As String      ' Datum
                Public Property WohnhaftInGemeindeSeit() As String
                    Get
                        Return _wohnhaftInGemeindeSeit
                    End Get
                    Set(ByVal value As String)
                        _wohnhaftInGemeindeSeit = value
                    End Set
                End Property

                ''' <summary>
                ''' Returns "1" when the two-year flag is set or the Seit value is not a date
                ''' Validation.IsDate accepts. Otherwise it returns the date's year in yyyy form,
                ''' read through CDate.
                ''' </summary>
                Public ReadOnly Property WohnhaftInGemeindeSeitJahr() As String
                    Get
                        Dim value As String = "1"
                        If Not _wohnhaftInGemeinde2Jahre Then
                            If Validation.IsDate(_wohnhaftInGemeindeSeit) Then
                                value = CDate(_wohnhaftInGemeindeSeit).ToString("yyyy")
                            End If
                        End If
                        Return value
                    End Get
                End Property

                ''' <summary>
                ''' Counterpart that returns day and month as dd.MM, or empty when the flag is on or
                ''' the value is not a date.
                ''' </summary>
                Public ReadOnly Property WohnhaftInGemeindeSeitTagMonat() As String
                    Get
                        Dim value As String = ""
                        If Not _wohnhaftInGemeinde2Jahre Then
                            If Validation.IsDate(_wohnhaftInGemeindeSeit) Then
                                value = CDate(_wohnhaftInGemeindeSeit).ToString("dd.MM")
                            End If
                        End If
                        Return value
                    End Get
                End Property

                Private _zuzugInGemeindeAusGemeinde As String
                Public Property ZuzugInGemeindeAusGemeinde() As String
                    Get
                        Return _zuzugInGemeindeAusGemeinde
                    End Get
                    Set(ByVal value As String)
                        _zuzugInGemeindeAusGemeinde = value
                    End Set
                End Property

                Private _zuzugInGemeindeAusLand As String
                Public Property ZuzugInGemeindeAusLand() As String
                    Get
                        Return _zuzugInGemeindeAusLand
                    End Get
                    Set(ByVal value As String)
                        _zuzugInGemeindeAusLand = value               ' ID
                    End Set
                End Property

                Friend _zuzugInGemeindeAusLandName As String
                Public ReadOnly Property ZuzugInGemeindeAusLandName() As String
                    Get
                        Return _zuzugInGemeindeAusLandName
                    End Get
                End Property

                Private _wohnhaftImKanton2Jahre As Boolean
                Public Property WohnhaftImKanton2Jahre() As Boolean
                    Get
                        Return _wohnhaftImKanton2Jahre
                    End Get
                    Set(ByVal value As Boolean)
                        _wohnhaftImKanton2Jahre = value
                    End Set
                End Property

                Private _wohnhaftImKantonSeit As String         ' Datum
                Public Property WohnhaftImKantonSeit() As String
                    Get
                        Return _wohnhaftImKantonSeit
                    End Get
                    Set(ByVal value As String)
                        _wohnhaftImKantonSeit = value
                    End Set
                End Property

                ''' <summary>
                ''' Same rule as the Gemeinde variant, applied to the canton flag and date.
                ''' </summary>
                Public ReadOnly Property WohnhaftImKantonSeitJahr() As String
                    Get
                        Dim value As String = "1"
                        If Not _wohnhaftImKanton2Jahre Then
                            If Validation.IsDate(_wohnhaftImKantonSeit) Then
                                value = CDate(_wohnhaftImKantonSeit).ToString("yyyy")
                            End If
                        End If
                        Return value
                    End Get
                End Property

                Public ReadOnly Property WohnhaftImKantonSeitTagMonat() As String
                    Get
                        Dim value As String = ""
                        If Not _wohnhaftImKanton2Jahre Then
                            If Validation.IsDate(_wohnhaftImKantonSeit) Then
                                value = CDate(_wohnhaftImKantonSeit).ToString("dd.MM")
                            End If
                        End If
                        Return value
                    End Get
                End Property

                Private _zuzugInKantonAusKantonOrLand As String
                ''' <summary>
                ''' Upper-cases any non-empty value on assignment, e.g. "ab" is stored as "AB";
                ''' UpdateHerkunft upper-cases it again before writing.
                ''' </summary>
                Public Property ZuzugInKantonAusKantonOrLand() As String
                    Get
                        Return _zuzugInKantonAusKantonOrLand
                    End Get
                    Set(ByVal value As String)
                        If value.Length = 0 Then
                            _zuzugInKantonAusKantonOrLand = ""
                        Else
                            _zuzugInKantonAusKantonOrLand = value.ToUpper
                        End If
                    End Set
                End Property

                Private _inSchweizSeit As String         ' Datum
                Public Property InSchweizSeit() As String
                    Get
                        Return _inSchweizSeit
                    End Get
                    Set(ByVal value As String)
                        _inSchweizSeit = value
                    End Set
                End Property

                Private _aufenthaltsstatus As String ' Ausländerausweis B, C, etc
                Public Property Aufenthaltsstatus() As String
                    Get
                        Return _aufenthaltsstatus
                    End Get
                    Set(ByVal value As String)
                        _aufenthaltsstatus = value
                    End Set
                End Property

            End Class

#End Region

            ''' <summary>
            ''' Validates and normalises the item, then inserts or updates its row through DataLayer
            ''' and returns DataLayer's error message; callers such as Copy treat a non-empty result
            ''' as failure. The normalisation changes the item's own fields, so afterwards they hold
            ''' the truncated and derived values that were written.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String,
                                 ByVal connectString As String) As String

                ' An ID that is empty or only a placeholder "-" or "--" is refused before any
                ' database access, and so is an empty or "-" TYP.
                If _id.Length = 0 Or _id = "-" Or _id = "--" Then
                    Return ("ID nicht definiert")
                End If
                If TYP.Length = 0 Or TYP = "-" Then
                    Return ("TYP nicht definiert")
                End If

                ' FullName is built only when both Rufname and Nachname exist, e.g. Rufname "Anna"
                ' and Nachname "Muster" give "Anna Muster". With either one missing it stays
                ' empty.
                If FullName.Length = 0 Then
                    If Nachname.Length <> 0 And Rufname.Length <> 0 Then
                        FullName = Rufname & " " & Nachname
                    End If
                End If

                ' Suchbegriff falls back in this order: "Nachname Rufname" (e.g. "Muster Anna"),
                ' Nachname alone, FullName, and finally the ID. It is then cut to 50 characters.
                If Suchbegriff.Length = 0 Then
                    Suchbegriff = FullName
                    If Nachname.Length <> 0 Then
                        Suchbegriff = Nachname
                        If Rufname.Length <> 0 Then
                            Suchbegriff = Suchbegriff & " " & Rufname
                        End If
                    End If
                End If
                If Suchbegriff.Length = 0 Then
                    Suchbegriff = ID
                End If
                If Suchbegriff.Length > 50 Then
                    Suchbegriff = Suchbegriff.Substring(0, 50)
                End If

                ' Each text field is cut to the maximum length this method enforces for it, from 5
                ' characters for Kanton to 255 for FullName; Substring keeps the leading part.
                If FullName.Length > 255 Then
                    FullName = FullName.Substring(0, 255)
                End If
                If Zusatz1.Length > 50 Then
                    Zusatz1 = Zusatz1.Substring(0, 50)
                End If
                If Zusatz2.Length > 50 Then
                    Zusatz2 = Zusatz2.Substring(0, 50)
                End If
                If Zusatz3.Length > 50 Then
                    Zusatz3 = Zusatz3.Substring(0, 50)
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
                If _landCode1.Length > 20 Then
                    _landCode1 = _landCode1.Substring(0, 20)
                End If
                If Kanton.Length > 5 Then
                    Kanton = Kanton.Substring(0, 5)
                End If
                If PostfachNr.Length > 10 Then
                    PostfachNr = PostfachNr.Substring(0, 10)
                End If
                If PostfachPlz.Length > 15 Then
                    PostfachPlz = PostfachPlz.Substring(0, 15)
                End If
                If PostfachOrt.Length > 30 Then
                    PostfachOrt = PostfachOrt.Substring(0, 30)
                End If

                If Vornamen.Length > 100 Then
                    Vornamen = Vornamen.Substring(0, 100)
                End If
                If Rufname.Length > 30 Then
                    Rufname = Rufname.Substring(0, 30)
                End If
                If Nachname.Length > 30 Then
                    Nachname = Nachname.Substring(0, 30)
                End If
                If Titel.Length > 30 Then
                    Titel = Titel.Substring(0, 30)
                End If

                If Heimatort1.Length > 50 Then
                    Heimatort1 = Heimatort1.Substring(0, 50)
                End If
                If Heimatort2.Length > 50 Then
                    Heimatort2 = Heimatort2.Substring(0, 50)
                End If
                If Heimatort3.Length > 50 Then
                    Heimatort3 = Heimatort3.Substring(0, 50)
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

                If _anrede.Length > 50 Then
                    _anrede = _anrede.Substring(0, 50)
                End If

                ' A four-digit integer is kept as a bare year. Any other value Validation.IsDate
                ' accepts is rewritten through CDate as dd.MM.yyyy, and everything else is
                ' cleared.
                If _geburtsDatum.Length = 4 And Validation.IsGanzzahl(_geburtsDatum) Then
                    ' Nur das Jahr wurde eingegeben
                ElseIf Not Validation.IsDate(_geburtsDatum) Then
                    _geburtsDatum = ""
                Else
                    _geburtsDatum = CDate(_geburtsDatum).ToString("dd.MM.yyyy")
                End If

                If _todesDatum.Length = 4 And Validation.IsGanzzahl(_todesDatum) Then
                    ' Nur das Jahr wurde eingegeben
                ElseIf Not Validation.IsDate(_todesDatum) Then
                    _todesDatum = ""
                Else
                    _todesDatum = CDate(_todesDatum).ToString("dd.MM.yyyy")
                End If

                ' The old-format number is only cut to 16 characters, with no reformatting.
                If AhvNr.Length > 16 Then
                    AhvNr = AhvNr.Substring(0, 16)
                End If

                ' The new-format number is cut to 16 characters when longer and cleared when it is
                ' only the prefix with blank groups. Otherwise it goes to
                ' FormatVersichertenNummer, which adds dots only to a 13-character value without
                ' dots; the dotted result is exactly 16 characters.
                If AhvNr_Neu.Length > 16 Then
                    AhvNr_Neu = AhvNr_Neu.Substring(0, 16)
                ElseIf AhvNr_Neu = "756.    .    ." Then
                    AhvNr_Neu = ""
                Else
                    AhvNr_Neu = FormatVersichertenNummer(AhvNr_Neu)
                End If

                ' Rufname and Vornamen fill each other: an empty Rufname takes the first token of
                ' Vornamen, cut to 30, and an empty Vornamen takes Rufname. This runs before the
                ' gender step below, which needs a Rufname to keep a gender code.
                If Rufname.Length = 0 And Vornamen.Length <> 0 Then
                    Dim aryString() As String = Vornamen.Split(" "c)
                    If aryString.Length <> 0 Then
                        Rufname = aryString(0)
                        If Rufname.Length > 30 Then
                            Rufname = Rufname.Substring(0, 30)
                        End If
                    End If
                ElseIf Rufname.Length <> 0 And Vornamen.Length = 0 Then
                    Vornamen = Rufname
                End If

                ' AreaID is cut to 20 characters like the other codes.
                If AreaID.Length > 20 Then AreaID = AreaID.Substring(0, 20)

                ' An address with a valid end date or date of death is never saved as flagged for
                ' mailing, whatever the caller set.
                If Validation.IsDate(_gültigBis) Or Validation.IsDate(_todesDatum) Then
                    Versand = False
                End If

                ' Gender and Anrede complete each other. With no code, "Herr" or "Frau" in any
                ' letter case sets "1" or "2". With a code but no Anrede, the Anrede is derived
                ' only when both Nachname and Rufname exist; otherwise the code is cleared. For
                ' example, code "2" on an entry with only a FullName is saved without gender.
                If _geschlecht.Length = 0 Then
                    If _anrede.Length <> 0 Then
                        If _anrede.ToLower = Adresse.Anrede.Herr.ToLower Then
                            _geschlecht = GeschlechtCd.Männlich
                        ElseIf _anrede.ToLower = Adresse.Anrede.Frau.ToLower Then
                            _geschlecht = GeschlechtCd.Weiblich
                        End If
                    End If
                Else
                    If _anrede.Length = 0 Then
                        If Nachname.Length <> 0 And Rufname.Length <> 0 Then
                            If _geschlecht = GeschlechtCd.Männlich Then
                                _anrede = Adresse.Anrede.Herr
                            ElseIf _geschlecht = GeschlechtCd.Weiblich Then
                                _anrede = Adresse.Anrede.Frau
                            End If
                        Else
                            _geschlecht = ""
                        End If
                    End If
                End If

                ' Boolean flags are stored as the text "1" or "0", which is what the DataRow
                ' constructor tests for when reading.
                Dim tempVersand As String = "0"
                If Versand Then
                    tempVersand = "1"
                End If
                Dim tempUsePostfachAdresse As String = "0"
                If UsePostfachAdresse Then
                    tempUsePostfachAdresse = "1"
                End If

                ' The row is identified by ID alone, both for the existence check and as the WHERE
                ' clause of an update.
                Dim subWhereColumn() As String = New String() {"ID"}
                Dim subWhereValue() As String = New String() {_id}
                Dim boolRowIsAdded As Boolean = False
                ' RecordAdd and RecordUpdate let a caller that knows the state skip the lookup.
                ' With neither set, DataLayer.RowIsAdded is used as an existence test, and a found
                ' row leads to an update.
                If RecordAdd Then
                    boolRowIsAdded = True
                ElseIf RecordUpdate Then
                    boolRowIsAdded = False
                Else
                    If DataLayer.RowIsAdded(cTableName, subWhereColumn, subWhereValue, connectString, pt, False) Then
                        boolRowIsAdded = False
                    Else
                        boolRowIsAdded = True
                    End If
                End If

                ' Column names and the value array below are parallel: position n of one belongs
                ' to position n of the other, so a new column needs an entry at the same place in
                ' both. The Herkunft columns, GULTIGVON, MDATUM and BENUTZER are not part of this
                ' list.
                Dim columnNames() As String = {DefTbl.TYP,
                DefTbl.SUCHBEGRIFF, DefTbl.FULLNAME, DefTbl.ZUSATZ1, DefTbl.ZUSATZ2, DefTbl.ZUSATZ3,
                DefTbl.STRASSE, DefTbl.PLZ, DefTbl.ORT, DefTbl.KANTON, DefTbl.LAND,
                DefTbl.TELP, DefTbl.TELG, DefTbl.NATEL, DefTbl.EMAIL, DefTbl.HTML,
                DefTbl.DEBITOR, DefTbl.BANK, DefTbl.BANKKTO, DefTbl.PCKONTO,
                DefTbl.REFERENZ, DefTbl.BRANCHE, DefTbl.SB1, DefTbl.SB2,
                DefTbl.VERSAND, DefTbl.ANREDE, DefTbl.NACHNAME, DefTbl.VORNAMEN, DefTbl.RUFNAME, DefTbl.GULTIGBIS,
                DefTbl.AHVNR, DefTbl.GEBDATUM, DefTbl.TITEL, DefTbl.AHVNR_NEU, DefTbl.HEIMATORT1, DefTbl.HEIMATORT2, DefTbl.HEIMATORT3,
                DefTbl.AREAID, DefTbl.FUNKTION, DefTbl.POSTFACH, DefTbl.USEPFADR, DefTbl.PFPLZ, DefTbl.PFORT, DefTbl.KONTO,
                DefTbl.TODESDATUM, DefTbl.ZIVILSTAND, DefTbl.KONFESSION, DefTbl.GESCHLECHT, DefTbl.ADRNREXT, DefTbl.ADRNREXT2,
                DefTbl.INSTITUTION, DefTbl.NOTIZ, DefTbl.KENNUNG,
                DefTbl.INFO1, DefTbl.INFO2, DefTbl.INFO3, DefTbl.INFO4, DefTbl.INFO5,
                DefTbl.DATUM1, DefTbl.DATUM2, DefTbl.DATUM3, DefTbl.RABATTGRUPPE}

                ' Values in exactly the order of columnNames; the flags go in as the "0"/"1"
                ' strings built above, and Info and Datum by index.
                Dim columnValues() As String = {TYP,
                Suchbegriff, FullName, Zusatz1, Zusatz2, Zusatz3,
                Strasse, PLZ, Ort, Kanton, _landCode1,
                Telefon, Fax, Natel, Email, Html,
                Debitor, BankName, BankKonto, PcKonto,
                Referenz, Branche, Sachbearbeiter1, Sachbearbeiter2,
                tempVersand, _anrede, Nachname, Vornamen, Rufname, _gültigBis,
                AhvNr, _geburtsDatum, Titel, AhvNr_Neu, Heimatort1, Heimatort2, Heimatort3,
                AreaID, Funktion, PostfachNr, tempUsePostfachAdresse, PostfachPlz, PostfachOrt, FibuKonto,
                _todesDatum, _zivilstand, _konfession, _geschlecht, _adressNrFremd, _adressNrGravis,
                _institution, _notiz, _kennung,
                _info(0), _info(1), _info(2), _info(3), _info(4),
                _datum(0), _datum(1), _datum(2), _rabattStufe}

                ' ID is written only on insert; an update addresses the row through subWhereColumn
                ' instead of setting ID.
                If boolRowIsAdded Then

                    ' ReDim Preserve with the old Length as the new upper bound grows each array
                    ' by exactly one, leaving the last slot for the added column.
                    ReDim Preserve columnNames(columnNames.Length)
                    ReDim Preserve columnValues(columnValues.Length)
                    columnNames(columnNames.Length - 1) = DefTbl.ID
                    columnValues(columnValues.Length - 1) = _id

                End If

                ' AusweisNr is included only when non-empty, so saving an item with an empty
                ' number keeps whatever number the row already has.
                If _ausweisNr.Length <> 0 Then
                    ReDim Preserve columnNames(columnNames.Length)
                    ReDim Preserve columnValues(columnValues.Length)
                    columnNames(columnNames.Length - 1) = DefTbl.AUSWEISNR
                    columnValues(columnValues.Length - 1) = _ausweisNr
                End If

                Dim result As DataLayer.DbOperationResult
                ' AddRow and UpdateRow receive the same arrays, with benutzerID passed along. For
                ' an update the trailing False arguments are handed to DataLayer unchanged.
                If boolRowIsAdded Then
                    result = DataLayer.AddRow(cTableName,
                                              columnNames, columnValues,
                                              benutzerID, connectString, Adresse.pt, False)
                Else
                    result = DataLayer.UpdateRow(cTableName,
                                                 subWhereColumn, subWhereValue,
                                                 columnNames, columnValues,
                                                 benutzerID, connectString, Adresse.pt, False, False)
                End If

                Return result.ErrorMessage

            End Function

            ''' <summary>
            ''' Writes only the origin columns of the row whose ID is pAdressID, which need not be
            ''' this item's own ID. h is normalised in place before the UPDATE is built, so the
            ''' caller's ClassHerkunft holds the "-" placeholders and upper-cased codes afterwards.
            ''' </summary>
            Public Function UpdateHerkunft(ByVal pAdressID As String,
                                           ByVal h As ClassHerkunft,
                                           ByVal pUserLogin As String,
                                           ByVal connectString As String) As String

                ' InSchweizSeit keeps cSeitGeburt ("1"), a date, or a bare year accepted by
                ' Validation.IsDateYear. Anything else, and an empty value, becomes "-".
                If h.InSchweizSeit.Length <> 0 Then
                    If h.InSchweizSeit = cSeitGeburt.ToString Then
                        'Seit Geburt
                    ElseIf Not Validation.IsDate(h.InSchweizSeit) AndAlso Not Validation.IsDateYear(h.InSchweizSeit) Then
                        h.InSchweizSeit = "-"
                    End If
                Else
                    h.InSchweizSeit = "-"
                End If

                Dim strWohnhaftInGemeinde2Jahre As String = "0"
                If h.WohnhaftInGemeinde2Jahre Then
                    strWohnhaftInGemeinde2Jahre = "1"
                End If

                Dim strWohnhaftImKanton2Jahre As String = "0"
                If h.WohnhaftImKanton2Jahre Then
                    strWohnhaftImKanton2Jahre = "1"
                End If

                ' The two Seit dates accept only full dates. A value Validation.IsDate rejects is
                ' stored as "-", regardless of the two-year flags.
                If Not Validation.IsDate(h.WohnhaftInGemeindeSeit) Then
                    h.WohnhaftInGemeindeSeit = "-"
                End If

                If Not Validation.IsDate(h.WohnhaftImKantonSeit) Then
                    h.WohnhaftImKantonSeit = "-"
                End If

                ' Empty IDs and codes are stored as "-"; country and canton codes are also
                ' upper-cased.
                If h.ZuzugInGemeindeAusGemeinde.Length = 0 Then
                    h.ZuzugInGemeindeAusGemeinde = "-"
                End If

                If h.ZuzugInGemeindeAusLand.Length = 0 Then
                    h.ZuzugInGemeindeAusLand = "-"
                Else
                    h.ZuzugInGemeindeAusLand = h.ZuzugInGemeindeAusLand.ToUpper
                End If

                If h.ZuzugInKantonAusKantonOrLand.Length = 0 Then
                    h.ZuzugInKantonAusKantonOrLand = "-"
                Else
                    h.ZuzugInKantonAusKantonOrLand = h.ZuzugInKantonAusKantonOrLand.ToUpper
                End If

                If h.BürgerGemeindeID.Length = 0 Then
                    h.BürgerGemeindeID = "-"
                End If

                ' Nationality is upper-cased and cut to 20 characters; the residence status below
                ' is only cut.
                If h.Nationalität.Length = 0 Then
                    h.Nationalität = "-"
                Else
                    h.Nationalität = h.Nationalität.ToUpper
                    If h.Nationalität.Length > 20 Then
                        h.Nationalität = h.Nationalität.Substring(0, 20)
                    End If
                End If

                If h.Aufenthaltsstatus.Length = 0 Then
                    h.Aufenthaltsstatus = "-"
                Else
                    If h.Aufenthaltsstatus.Length > 20 Then
                        h.Aufenthaltsstatus = h.Aufenthaltsstatus.Substring(0, 20)
                    End If
                End If

                Dim sql As String

                ' All origin columns go out in one UPDATE through ExecuteSqlCommand, each text
                ' value escaped with SqlText; the flags are already "0" or "1".
                sql = "UPDATE Adresse"

                sql &= " SET IN_GEMEINDE='" & strWohnhaftInGemeinde2Jahre & "'"
                sql &= ", IM_KANTON='" & strWohnhaftImKanton2Jahre & "'"

                sql &= ", IN_GEMEINDE_SEIT='" & SqlText(h.WohnhaftInGemeindeSeit) & "'"
                sql &= ", ZUZUG_GEM_GEMEINDE_ID='" & SqlText(h.ZuzugInGemeindeAusGemeinde) & "'"

                sql &= ", ZUZUG_GEM_GEMEINDE_LAND='" & SqlText(h.ZuzugInGemeindeAusLand) & "'"

                sql &= ", IM_KANTON_SEIT='" & SqlText(h.WohnhaftImKantonSeit) & "'"
                sql &= ", ZUZUG_KANT_KANTON='" & SqlText(h.ZuzugInKantonAusKantonOrLand) & "'"
                sql &= ", BUERGER_GEMEINDE_ID='" & SqlText(h.BürgerGemeindeID) & "'"
                sql &= ", IN_CH_SEIT='" & SqlText(h.InSchweizSeit) & "'"

                sql &= ", NATION='" & SqlText(h.Nationalität) & "'"
                sql &= ", AUFENTHALTSSTATUS='" & SqlText(h.Aufenthaltsstatus) & "'"

                sql &= " WHERE ID='" & SqlText(pAdressID) & "'"

                Dim result As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)

                Return result.ErrorMessage

            End Function

        End Class

        ''' <summary>
        ''' Typed list of Item on top of CollectionBase. Add is Friend, so only code in this
        ''' assembly can fill it.
        ''' </summary>
        Public Class ItemsCollection
            Inherits CollectionBase
            Default Public Property Item(ByVal index As Integer) As Item
                Get
                    ' The underlying list stores objects, so each read is cast back to Item; the
                    ' setter replaces the entry at that index.
                    Return CType(List(index), Item)
                End Get
                Set(ByVal value As Item)
                    List(index) = value
                End Set
            End Property

            Friend Function Add(ByVal value As Item) As Integer
                Return (List.Add(value))
            End Function
        End Class

        ''' <summary>
        ''' Holds the result of Read in List. Read appends, so two calls on the same instance
        ''' accumulate rows.
        ''' </summary>
        Public Class Items

            Private _Items As ItemsCollection
            Public Property List() As ItemsCollection
                Get
                    Return _Items
                End Get
                Set(ByVal value As ItemsCollection)
                    _Items = value
                End Set
            End Property

            Public Sub New()
                _Items = New ItemsCollection
            End Sub

            ''' <summary>
            ''' Runs one SELECT on Adresse and appends one Item per returned row to List.
            ''' filterExpression and sortExpression are inserted into the SQL as given, so any value
            ''' inside them must already be escaped, as the callers do with SqlText.
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String,
                            ByVal sortExpression As String,
                            ByVal connectString As String,
                            Optional ByVal vLand As DataTable = Nothing)

                Dim dt As DataTable
                Dim dr As DataRow
                Dim boolHasColumnRabattgruppe As Boolean
                Dim boolHasColumnAusweisNr As Boolean
                Dim hasColumnLandNameAdressierung As Boolean = True

                ' Passing any vLand table switches off the three v_land joins and their name
                ' aliases. The items are then built with both land-name flags False, so LandName
                ' and the Herkunft names stay empty.
                If Not vLand Is Nothing Then
                    hasColumnLandNameAdressierung = False
                End If

                ' An empty sort falls back to Adresse.ID, so every result has a defined order.
                If sortExpression.Length = 0 Then
                    sortExpression = cTableName & ".ID"
                End If

                Dim sql As String

                sql = "SELECT Adresse.*"

                ' The aliases added here are the LandNameAdressierung, LandNameNationalität and
                ' LandNameZuzug names the Item constructor reads.
                If hasColumnLandNameAdressierung Then
                    sql &= ", L1.BEZ AS LAND_BEZ"
                    sql &= ", L2.BEZ AS NATION_BEZ"
                    sql &= ", L3.BEZ AS GEMEINDE_LAND_BEZ"
                End If

                sql &= " FROM Adresse"

                ' LEFT JOINs keep addresses without a matching country. The codes "-" and "--" and
                ' NULL are excluded from matching, so such rows get no name in LAND_BEZ,
                ' NATION_BEZ or GEMEINDE_LAND_BEZ.
                If hasColumnLandNameAdressierung Then
                    sql &= " LEFT JOIN v_land"
                    sql &= " AS L1 ON (Adresse.LAND=L1.ALPHA_CODE"
                    sql &= " AND L1.ALPHA_CODE NOT IN ('-', '--')"
                    sql &= " AND L1.ALPHA_CODE IS NOT NULL)"
                    sql &= " LEFT JOIN v_land"
                    sql &= " AS L2 ON (Adresse.NATION=L2.ALPHA_CODE"
                    sql &= " AND L2.ALPHA_CODE NOT IN ('-', '--')"
                    sql &= " AND L2.ALPHA_CODE IS NOT NULL)"
                    sql &= " LEFT JOIN v_land"
                    sql &= " AS L3 ON (Adresse.ZUZUG_GEM_GEMEINDE_LAND=L3.ALPHA_CODE"
                    sql &= " AND L3.ALPHA_CODE NOT IN ('-', '--')"
                    sql &= " AND L3.ALPHA_CODE IS NOT NULL)"
                End If

                ' Rows whose LC is 'J' are never returned here, and so never reach GetItem,
                ' FindKontakt, Copy or the Anschrift constructor that reads from the database.
                sql &= " WHERE Adresse.LC<>'J'"

                ' The filter is joined with AND after the LC condition, so it only narrows the
                ' result further.
                If filterExpression.Length <> 0 Then
                    sql &= " AND " & filterExpression
                End If

                If sortExpression.Length <> 0 Then
                    sql &= " ORDER BY " & sortExpression
                End If

                dt = DataLayer.GetData(sql, Nothing, connectString, Adresse.pt, "", Nothing)

                ' The optional columns are detected once per result table, and the flags are
                ' passed to every Item constructor.
                If Not dt Is Nothing Then

                    boolHasColumnRabattgruppe = False
                    If (dt.Columns.Contains(DefTbl.RABATTGRUPPE)) Then
                        boolHasColumnRabattgruppe = True
                    End If

                    boolHasColumnAusweisNr = False
                    If (dt.Columns.Contains(DefTbl.AUSWEISNR)) Then
                        boolHasColumnAusweisNr = True
                    End If

                    For Each dr In dt.Rows

                        ' Both land-name flags follow the join decision: True when the joins ran,
                        ' False when a vLand table was passed.
                        If hasColumnLandNameAdressierung Then
                            Dim adrItem As New Item(dr, True, True, boolHasColumnRabattgruppe, boolHasColumnAusweisNr)
                            List.Add(adrItem)
                        Else
                            Dim adrItem As New Item(dr, False, False, boolHasColumnRabattgruppe, boolHasColumnAusweisNr)
                            List.Add(adrItem)
                        End If

                    Next

                End If

            End Sub

        End Class

#End Region

#Region "Anschrift"

        ''' <summary>
        ''' Computes, once at construction, the text forms of one address or of an address and its
        ''' linked partner: names, names with Anrede, a one-line address with and without Anrede,
        ''' post addresses in long (vertical-tab separated) and short (comma separated) form, and
        ''' salutation lines. All three constructors only gather up to two Items and hand them to
        ''' CollectData.
        ''' </summary>
        Public Class Anschrift

            Private m_Params As Mandant.CurrentParameter
            Private _currentNames As String
            Private _currentNamesWithAnrede As String
            Private _currentAdresse As String
            Private _currentAdresseWithAnrede As String
            Private _postAdresseLang As String
            Private _postAdresseKurz As String
            Private _postAnrede As String
            Private _currentAnrede As String

            ''' <summary>
            ''' Uses the rows in the order given, without sorting. RABATTGRUPPE and AUSWEISNR are
            ''' not read, whatever the rows contain.
            ''' </summary>
            Public Sub New(ByVal foundRows() As DataRow,
                           ByVal boolIncludeReferenzID As Boolean,
                           ByVal params As Mandant.CurrentParameter,
                           ByVal hasColumnLandNameAdressierung As Boolean,
                           ByVal hasColumnsLandNameHerkunft As Boolean)

                m_Params = params
                _currentNames = ""
                _currentNamesWithAnrede = ""
                _currentAdresse = ""
                _currentAdresseWithAnrede = ""
                _postAdresseLang = ""
                _postAdresseKurz = ""
                _postAnrede = ""
                _currentAnrede = ""

                If Not foundRows Is Nothing Then
                    Dim adrItems As New Adresse.ItemsCollection
                    For Each dr As DataRow In foundRows
                        Dim adrItem As New Adresse.Item(dr, hasColumnLandNameAdressierung, hasColumnsLandNameHerkunft, False, False)
                        adrItems.Add(adrItem)
                    Next
                    ' The first row's ID is the address to show, so when not combining CollectData
                    ' always picks the first item. Rows beyond the second are ignored, and with
                    ' one row the second item is Nothing.
                    If adrItems.Count > 0 Then
                        Dim adressID As String = adrItems(0).ID
                        If adrItems.Count > 1 Then
                            CollectData(adrItems(0), adrItems(1), adressID, boolIncludeReferenzID)
                        Else
                            CollectData(adrItems(0), Nothing, adressID, boolIncludeReferenzID)
                        End If
                    End If
                End If

            End Sub

            ''' <summary>
            ''' Selects the address and, when adressReferenzID is non-empty, its partner from an
            ''' in-memory table with DataTable.Select. RABATTGRUPPE and AUSWEISNR are detected from
            ''' that table's columns.
            ''' </summary>
            Public Sub New(ByVal adressID As String,
                           ByVal adressReferenzID As String,
                           ByVal boolIncludeReferenzID As Boolean,
                           ByVal dtAdressen As DataTable,
                           ByVal params As Mandant.CurrentParameter,
                           ByVal hasColumnLandNameAdressierung As Boolean,
                           ByVal hasColumnsLandNameHerkunft As Boolean)

                m_Params = params
                _currentNames = ""
                _currentNamesWithAnrede = ""
                _currentAdresse = ""
                _currentAdresseWithAnrede = ""
                _postAdresseLang = ""
                _postAdresseKurz = ""
                _postAnrede = ""
                _currentAnrede = ""

                If Not dtAdressen Is Nothing Then
                    Dim hasColumnRabattgruppe As Boolean = False
                    If dtAdressen.Columns.Contains(DefTbl.RABATTGRUPPE) Then
                        hasColumnRabattgruppe = True
                    End If
                    Dim hasColumnAusweisNr As Boolean = False
                    If dtAdressen.Columns.Contains(DefTbl.AUSWEISNR) Then
                        hasColumnAusweisNr = True
                    End If

                    ' Builds an IN list for DataTable.Select, e.g. "ID IN ('A1','B2')" with a
                    ' partner or "ID IN ('A1')" without; the quotes are escaped the same way as in
                    ' SQL.
                    Dim filterExpression As String = "ID IN ('" & SqlText(adressID) & "'"
                    If adressReferenzID.Length <> 0 Then
                        filterExpression &= ",'" & SqlText(adressReferenzID) & "'"
                    End If
                    filterExpression &= ")"

                    ' Sorting by BEZ0 (Anrede) ascending decides which row becomes firstItem. An
                    ' entry with "Frau" comes before one with "Herr", so in such a couple the
                    ' second item is the "Herr" entry.
                    Dim foundRows() As DataRow = dtAdressen.Select(filterExpression, "BEZ0 Asc")
                    If Not foundRows Is Nothing Then
                        Dim adrItems As New Adresse.ItemsCollection
                        For Each dr As DataRow In foundRows
                            Dim adrItem As New Adresse.Item(dr, hasColumnLandNameAdressierung, hasColumnsLandNameHerkunft, hasColumnRabattgruppe, hasColumnAusweisNr)
                            adrItems.Add(adrItem)
                        Next
                        If adrItems.Count > 1 Then
                            CollectData(adrItems(0), adrItems(1), adressID, boolIncludeReferenzID)
                        ElseIf adrItems.Count > 0 Then
                            CollectData(adrItems(0), Nothing, adressID, boolIncludeReferenzID)
                        End If
                    End If
                End If

            End Sub

            ''' <summary>
            ''' Reads the address and, when given, its partner through Items.Read with the same BEZ0
            ''' ordering as the DataTable constructor. With vLand Nothing, the country-name joins
            ''' are included.
            ''' </summary>
            Public Sub New(ByVal adressID As String,
                           ByVal adressReferenzID As String,
                           ByVal boolIncludeReferenzID As Boolean,
                           ByVal params As Mandant.CurrentParameter,
                           ByVal connectString As String,
                           Optional ByVal vLand As DataTable = Nothing)

                m_Params = params
                _currentNames = ""
                _currentNamesWithAnrede = ""
                _currentAdresse = ""
                _currentAdresseWithAnrede = ""
                _postAdresseLang = ""
                _postAdresseKurz = ""
                _postAnrede = ""
                _currentAnrede = ""

                Dim adrItems As Adresse.Items
                Dim filterExpression As String = ""

                ' One ID gives an equality filter and two give an IN list; both values are escaped
                ' with SqlText.
                If adressReferenzID.Length = 0 Then
                    filterExpression = "Adresse.ID='" & SqlText(adressID) & "'"
                Else
                    filterExpression = "Adresse.ID IN ('" & SqlText(adressID) & "','" & SqlText(adressReferenzID) & "')"
                End If

                adrItems = New Adresse.Items
                adrItems.Read(filterExpression, "BEZ0 ASC", connectString, vLand)
                If adrItems.List.Count > 1 Then
                    CollectData(adrItems.List(0), adrItems.List(1), adressID, boolIncludeReferenzID)
                ElseIf adrItems.List.Count > 0 Then
                    CollectData(adrItems.List(0), Nothing, adressID, boolIncludeReferenzID)
                End If

            End Sub

            ''' <summary>
            ''' Fills all eight output fields from one or two items. With a second item,
            ''' boolIncludeReferenzID combines both persons; without it, only the item whose ID
            ''' equals adressID is used, the first one if it matches and otherwise the second. The
            ''' address part of every output comes from a single item.
            ''' </summary>
            Private Sub CollectData(ByVal firstItem As Adresse.Item,
                                    ByVal secondItem As Adresse.Item,
                                    ByVal adressID As String,
                                    ByVal boolIncludeReferenzID As Boolean)

                Dim hasSecondItem As Boolean = False
                If Not secondItem Is Nothing Then
                    hasSecondItem = True
                End If

                ' Long and short post addresses follow the same choice: both items when combining,
                ' otherwise only the item that matches adressID.
                Dim postAdresseLang As String = String.Empty
                If hasSecondItem Then
                    If boolIncludeReferenzID Then
                        postAdresseLang = FormatAdresse(AdressFormat.PostAdresseLong, firstItem, secondItem)
                    ElseIf firstItem.ID = adressID Then
                        postAdresseLang = FormatAdresse(AdressFormat.PostAdresseLong, firstItem, Nothing)
                    Else
                        postAdresseLang = FormatAdresse(AdressFormat.PostAdresseLong, secondItem, Nothing)
                    End If
                Else
                    postAdresseLang = FormatAdresse(AdressFormat.PostAdresseLong, firstItem, Nothing)
                End If

                Dim postAdresseKurz As String = String.Empty
                If hasSecondItem Then
                    If boolIncludeReferenzID Then
                        postAdresseKurz = FormatAdresse(AdressFormat.PostAdresseShort, firstItem, secondItem)
                    ElseIf firstItem.ID = adressID Then
                        postAdresseKurz = FormatAdresse(AdressFormat.PostAdresseShort, firstItem, Nothing)
                    Else
                        postAdresseKurz = FormatAdresse(AdressFormat.PostAdresseShort, secondItem, Nothing)
                    End If
                Else
                    postAdresseKurz = FormatAdresse(AdressFormat.PostAdresseShort, firstItem, Nothing)
                End If

                _postAdresseLang = postAdresseLang
                _postAdresseKurz = postAdresseKurz

                Dim names As String = String.Empty
                Dim namesWithAnrede As String = ""

                If hasSecondItem Then
                    If boolIncludeReferenzID Then
                        ' Combined names list the second item first, with its last name shortened
                        ' by CutAllianzname, then the first item unshortened; each is followed by
                        ' " sel." when a Todesdatum exists. For example, Frau Anna Muster-Meier
                        ' (first) and Herr Hans Muster (second) give "Hans Muster und Anna
                        ' Muster-Meier".
                        names = secondItem.ErsterVorname & " " & Adresse.CutAllianzname(secondItem.Nachname)
                        If secondItem.Todesdatum.Length <> 0 Then
                            names &= " sel."
                        End If
                        namesWithAnrede = FormatAnrede(secondItem)
                        names = names & " und " & firstItem.ErsterVorname & " " & firstItem.Nachname
                        If firstItem.Todesdatum.Length <> 0 Then
                            names &= " sel."
                        End If
                        namesWithAnrede = namesWithAnrede & " und " & FormatAnrede(firstItem)
                    ElseIf firstItem.ID = adressID Then
                        ' An item with neither ErsterVorname nor Nachname is shown by its
                        ' FullName, and " sel." is added only in the name branch.
                        If firstItem.ErsterVorname.Length = 0 And firstItem.Nachname.Length = 0 Then
                            names = firstItem.FullName
                        Else
                            names = firstItem.ErsterVorname & " " & firstItem.Nachname
                            If firstItem.Todesdatum.Length <> 0 Then
                                names &= " sel."
                            End If
                        End If
                        namesWithAnrede = FormatAnrede(firstItem)
                    Else
                        If secondItem.ErsterVorname.Length = 0 And secondItem.Nachname.Length = 0 Then
                            names = secondItem.FullName
                        Else
                            names = secondItem.ErsterVorname & " " & secondItem.Nachname
                            If secondItem.Todesdatum.Length <> 0 Then
                                names &= " sel."
                            End If
                        End If
                        namesWithAnrede = FormatAnrede(secondItem)
                    End If
                Else
                    ' With a single item the same rule applies: FullName when both name parts are
                    ' empty, otherwise first name and last name plus " sel." for a date of death.
                    If firstItem.ErsterVorname.Length = 0 And firstItem.Nachname.Length = 0 Then
                        names = firstItem.FullName
                    Else
                        names = firstItem.ErsterVorname & " " & firstItem.Nachname
                        If firstItem.Todesdatum.Length <> 0 Then
                            names &= " sel."
                        End If
                    End If
                    namesWithAnrede = FormatAnrede(firstItem)
                End If

                _currentNames = names
                _currentNamesWithAnrede = namesWithAnrede

                ' The address part comes from firstItem when combining, otherwise from the item
                ' that matches adressID.
                Dim adrItem As Adresse.Item = firstItem
                If hasSecondItem And Not boolIncludeReferenzID And firstItem.ID <> adressID Then
                    adrItem = secondItem
                End If
                Dim adressTeil As String = ""
                Dim postleitzahl As String = adrItem.PLZ
                Dim ort As String = adrItem.Ort

                ' adressTeil collects parts prefixed with ", " that follow the name: Zusatz1,
                ' Zusatz2, then box number or street, then "PLZ Ort". For example, Strasse "Gasse
                ' 1", PLZ "1234" and Ort "Musterdorf" give ", Gasse 1, 1234 Musterdorf".
                If adrItem.Zusatz1.Length <> 0 Then
                    adressTeil &= ", " & adrItem.Zusatz1
                End If

                If adrItem.Zusatz2.Length <> 0 Then
                    adressTeil &= ", " & adrItem.Zusatz2
                End If

                ' With UsePostfachAdresse, the box number replaces the street, and non-empty box
                ' PLZ and Ort replace the normal ones.
                If adrItem.UsePostfachAdresse Then
                    If adrItem.PostfachNr.Length <> 0 Then
                        adressTeil &= ", " & adrItem.PostfachNr
                    End If
                    If adrItem.PostfachPlz.Length <> 0 Then
                        postleitzahl = adrItem.PostfachPlz
                    End If
                    If adrItem.PostfachOrt.Length <> 0 Then
                        ort = adrItem.PostfachOrt
                    End If
                ElseIf adrItem.Strasse.Length <> 0 Then
                    adressTeil &= ", " & adrItem.Strasse
                End If

                If postleitzahl.Length <> 0 Then
                    adressTeil &= ", " & postleitzahl
                    If ort.Length <> 0 Then
                        adressTeil &= " " & ort
                    End If
                ElseIf ort.Length <> 0 Then
                    adressTeil &= " " & ort
                End If

                ' Both one-line forms share the same address part and differ only in the name
                ' prefix.
                _currentAdresse = names & adressTeil
                _currentAdresseWithAnrede = namesWithAnrede & adressTeil

                Dim currentAnrede As String = String.Empty
                Dim postAnrede As String = String.Empty

                ' Salutations. Combining gives both greetings, first item first: comma-separated
                ' for CurrentAnrede and separated by Chr(11) for PostAnrede. A single chosen item
                ' of a pair uses SetAnredezeile directly for both fields.
                If hasSecondItem Then
                    If boolIncludeReferenzID Then
                        Dim anredeFirst As String = ""
                        Dim anredeSecond As String = ""
                        anredeFirst = Adresse.SetAnredezeile(firstItem.Anrede, firstItem.Nachname, firstItem.Titel, m_Params, firstItem.Geschlecht)
                        anredeSecond = Adresse.SetAnredezeile(secondItem.Anrede, secondItem.Nachname, secondItem.Titel, m_Params, secondItem.Geschlecht)
                        currentAnrede = anredeFirst & ", " & anredeSecond
                        postAnrede = anredeFirst & Chr(11) & anredeSecond
                    Else
                        If firstItem.ID = adressID Then
                            currentAnrede = Adresse.SetAnredezeile(firstItem.Anrede, firstItem.Nachname, firstItem.Titel, m_Params, firstItem.Geschlecht)
                        Else
                            currentAnrede = Adresse.SetAnredezeile(secondItem.Anrede, secondItem.Nachname, secondItem.Titel, m_Params, secondItem.Geschlecht)
                        End If
                        postAnrede = currentAnrede
                    End If
                Else
                    ' firstItem(m_Params) calls the Item's default Anredezeile property.
                    ' PostAnrede splits that greeting at a comma into vertical-tab lines with
                    ' shortened names; CurrentAnrede only applies CutAllianzname to the whole
                    ' line.
                    postAnrede = Adresse.FormatAnredeZeileForDocument(firstItem(m_Params))
                    currentAnrede = Adresse.CutAllianzname(firstItem(m_Params))
                End If

                _currentAnrede = currentAnrede
                _postAnrede = postAnrede

            End Sub

            ''' <summary>
            ''' Builds the post address for PostAdresseLong (parts joined by Chr(11)) or
            ''' PostAdresseShort (parts joined by ", "); for AdresseKommagetrennt it returns an
            ''' empty string. The name part depends on whether a second item is given; the address
            ''' part always comes from firstItem.
            ''' </summary>
            Private Function FormatAdresse(ByVal pFormat As AdressFormat,
                                           ByVal firstItem As Adresse.Item,
                                           Optional ByVal secondItem As Adresse.Item = Nothing) As String

                Dim RET As String = ""

                If pFormat = AdressFormat.PostAdresseLong Or pFormat = AdressFormat.PostAdresseShort Then

                    Dim sep As String = ", "
                    If pFormat = AdressFormat.PostAdresseLong Then
                        sep = Chr(11)
                    End If

                    ' One person: the Anrede (explicit or derived from the gender code) and Titel,
                    ' then a line break in the long form or a space in the short form, then
                    ' FullName. Without any Anrede, only FullName is used.
                    If secondItem Is Nothing Then
                        Dim strAnrede As String = FormatAnrede(firstItem.Anrede, firstItem.Geschlecht)
                        If strAnrede.Length Then
                            RET = strAnrede
                            If (firstItem.Titel.Length) Then
                                RET = RET & " " & firstItem.Titel
                            End If
                            If pFormat = AdressFormat.PostAdresseLong Then
                                RET = RET & sep
                            Else
                                RET = RET & " "
                            End If

                            ' Only for exactly "Herr" is the double name shortened: Anrede "Herr"
                            ' with FullName "Hans Muster-Meier" gives "Herr" and "Hans Muster".
                            ' Other Anrede values keep FullName as is.
                            If strAnrede = "Herr" Then
                                RET = RET & Adresse.CutAllianzname(firstItem.FullName)
                            Else
                                RET = RET & firstItem.FullName
                            End If
                        Else
                            RET = firstItem.FullName
                        End If
                    Else
                        ' Couple, long form: a line "Herr und Frau", then the second item's Titel
                        ' and shortened FullName, then the first item's Titel and FullName, each
                        ' on its own line. With the BEZ0 ordering, the second item is the "Herr"
                        ' entry.
                        If pFormat = AdressFormat.PostAdresseLong Then
                            RET = "Herr und Frau" & Chr(11)
                            If (secondItem.Titel.Length) Then
                                RET = RET & secondItem.Titel & " "
                            End If
                            RET = RET & Adresse.CutAllianzname(secondItem.FullName) & Chr(11)
                            If (firstItem.Titel.Length) Then
                                RET = RET & firstItem.Titel & " "
                            End If
                            RET = RET & firstItem.FullName
                        ElseIf pFormat = AdressFormat.PostAdresseShort Then
                            RET = FormatAnrede(secondItem.Anrede, secondItem.Geschlecht)
                            If (secondItem.Titel.Length) Then
                                RET = RET & " " & secondItem.Titel
                            End If
                            RET = RET & " " & Adresse.CutAllianzname(secondItem.FullName)
                            RET = RET & " und " & FormatAnrede(firstItem.Anrede, firstItem.Geschlecht)
                            If (firstItem.Titel.Length) Then
                                RET = RET & " " & firstItem.Titel
                            End If
                            RET = RET & " " & firstItem.FullName
                        End If
                    End If

                    ' The address lines always come from firstItem, for a couple as well.
                    Dim Postleitzahl As String
                    Dim Ort As String

                    Postleitzahl = firstItem.PLZ
                    Ort = firstItem.Ort

                    ' Zusatz1 is placed by ResolveNameZusatz, which either starts a new part with
                    ' sep or appends it to the name after a space.
                    If (firstItem.Zusatz1.Length) Then
                        RET = RET & ResolveNameZusatz(firstItem.Anrede, firstItem.Zusatz1, sep)
                    End If

                    ' Zusatz2 appears only in the long form; the short form leaves it out.
                    If (firstItem.Zusatz2.Length) Then
                        If pFormat = AdressFormat.PostAdresseLong Then
                            RET = RET & sep & firstItem.Zusatz2
                        ElseIf pFormat = AdressFormat.PostAdresseShort Then
                            'Kurzformat nicht ausgeben
                        End If
                    End If

                    ' Box address: the number is shown without a "Postfach" label, and non-empty
                    ' box PLZ and Ort replace the normal ones; otherwise the street is shown.
                    If firstItem.UsePostfachAdresse = True Then
                        If (firstItem.PostfachNr.Length) Then
                            RET = RET & sep & firstItem.PostfachNr
                        End If
                        If (firstItem.PostfachPlz.Length) Then
                            Postleitzahl = firstItem.PostfachPlz
                        End If
                        If (firstItem.PostfachOrt.Length) Then
                            Ort = firstItem.PostfachOrt
                        End If
                    Else
                        If (firstItem.Strasse.Length) Then
                            RET = RET & sep & firstItem.Strasse
                        End If
                    End If

                    ' PLZ and Ort form one part, "1234 Musterdorf"; an Ort without a PLZ becomes
                    ' its own part.
                    If Postleitzahl.Length Then
                        RET = RET & sep & Postleitzahl
                        If Ort.Length Then
                            RET = RET & " " & Ort
                        End If
                    Else
                        If Ort.Length Then
                            RET = RET & sep & Ort
                        End If
                    End If

                End If

                Return RET

            End Function

            ''' <summary>
            ''' Decides how an extra name line joins the name. For Anrede Frau or Herr it always
            ''' follows pTrenn. For any other Anrede it follows pTrenn only when it contains one of
            ''' the listed markers in any letter case; otherwise it is appended to the name after a
            ''' space. An empty pNameZusatz gives an empty string.
            ''' </summary>
            Public Shared Function ResolveNameZusatz(ByVal pAnrede As String,
                                                     ByVal pNameZusatz As String,
                                                     Optional ByVal pTrenn As String = "") As String

                Dim RET As String = ""

                If pNameZusatz.Length Then
                    If pAnrede = Anrede.Frau Or pAnrede = Anrede.Herr Then
                        RET = pTrenn & pNameZusatz
                    Else
                        Dim del As Boolean = True
                        ' Contains also covers StartsWith, so any occurrence counts. For a Firma,
                        ' Zusatz1 "z.Hd. Frau Muster" goes into its own part, while Zusatz1 "AG"
                        ' is appended to the company name as " AG".
                        Dim aryDel() As String = New String() {"zhd",
                                        "z.hd",
                                        "zuhanden",
                                        "herr",
                                        "frau"}
                        For i As Integer = 0 To aryDel.Length - 1
                            If pNameZusatz.ToLower.StartsWith(aryDel(i)) Then
                                del = False
                                Exit For
                            ElseIf pNameZusatz.ToLower.Contains(aryDel(i)) Then
                                del = False
                                Exit For
                            End If
                        Next
                        If del Then
                            RET = " " & pNameZusatz
                        Else
                            RET = pTrenn & pNameZusatz
                        End If
                    End If
                End If

                Return RET

            End Function

            ''' <summary>
            ''' An explicit Anrede is returned unchanged. Only an empty one is derived from the
            ''' gender code "1" or "2"; any other code gives an empty string.
            ''' </summary>
            Private Function FormatAnrede(ByVal pAnrede As String,
                                          ByVal pGeschlecht As String) As String

                Dim value As String
                value = pAnrede
                If value.Length = 0 Then
                    If pGeschlecht = GeschlechtCd.Männlich Then
                        value = Anrede.Herr
                    ElseIf pGeschlecht = GeschlechtCd.Weiblich Then
                        value = Anrede.Frau
                    End If
                End If

                Return value

            End Function

            ''' <summary>
            ''' Name with Anrede, e.g. "Frau Anna Muster", with " sel." appended when a Todesdatum
            ''' exists. An item without first and last name uses FullName, and without any Anrede
            ''' the name stands alone.
            ''' </summary>
            Private Function FormatAnrede(ByVal pItem As Adresse.Item) As String

                Dim RET As String
                Dim AnredeAusgeschrieben As String

                RET = ""
                AnredeAusgeschrieben = pItem.ErsterVorname & " " & pItem.Nachname

                If pItem.ErsterVorname.Length = 0 And pItem.Nachname.Length = 0 Then
                    AnredeAusgeschrieben = pItem.FullName
                Else
                    AnredeAusgeschrieben = pItem.ErsterVorname & " " & pItem.Nachname
                End If

                Dim strAnrede As String = FormatAnrede(pItem.Anrede, pItem.Geschlecht)
                If strAnrede.Length = 0 Then
                    RET = AnredeAusgeschrieben
                Else
                    RET = strAnrede & " " & AnredeAusgeschrieben
                End If

                If pItem.Todesdatum.Length <> 0 Then
                    RET &= " sel."
                End If

                Return RET

            End Function

            ''' <summary>
            ''' These read-only properties return what CollectData computed. For an Anschrift whose
            ''' source yielded no rows, all of them are empty strings.
            ''' </summary>
            Public ReadOnly Property CurrentNames() As String
                Get
                    Return _currentNames
                End Get
            End Property

            Public ReadOnly Property CurrentNamesWithAnrede() As String
                Get
                    Return _currentNamesWithAnrede
                End Get
            End Property

            Public ReadOnly Property CurrentAdresse() As String
                Get
                    Return _currentAdresse
                End Get
            End Property

            Public ReadOnly Property CurrentAdresseWithAnrede() As String
                Get
                    Return _currentAdresseWithAnrede
                End Get
            End Property

            ''' <summary>
            ''' PostAdresse is the long, vertical-tab separated form; PostAdresseOneLine is the
            ''' comma-separated short form.
            ''' </summary>
            Public ReadOnly Property PostAdresse() As String
                Get
                    Return _postAdresseLang
                End Get
            End Property

            Public ReadOnly Property PostAdresseOneLine() As String
                Get
                    Return _postAdresseKurz
                End Get
            End Property

            Public ReadOnly Property CurrentAnrede() As String
                Get
                    Return _currentAnrede
                End Get
            End Property

            Public ReadOnly Property PostAnrede() As String
                Get
                    Return _postAnrede
                End Get
            End Property

            Private Enum AdressFormat
                PostAdresseLong = 0
                PostAdresseShort = 1
                AdresseKommagetrennt = 2
            End Enum

        End Class

#End Region

#Region "Adresse Ausdruck bzw Anrede"

        ''' <summary>
        ''' Chooses the entry separator in GetAdressen: Chr(11) for Word, "&lt;br /&gt;" for Web,
        ''' and a carriage return for Allgemein.
        ''' </summary>
        Public Enum FormatCode
            Allgemein = 0
            Word = 1
            Web = 2
        End Enum

        ''' <summary>
        ''' Layout selector for GetAdresse: multi-line Postadresse, one-line Aktenbezeichnung with
        ''' the last name first, and one-line Allgemein starting with Titel and FullName.
        ''' </summary>
        Public Enum FormatAdresse
            Postadresse = 0
            Aktenbezeichnung = 1
            Allgemein = 2
        End Enum

        ''' <summary>
        ''' Prepares a salutation for a document. Exactly two comma-separated parts are trimmed,
        ''' shortened and joined by Chr(11); any other count shortens the whole line. For example,
        ''' "Sehr geehrte Frau Muster-Meier, Sehr geehrter Herr Muster" becomes "Sehr geehrte Frau
        ''' Muster" and "Sehr geehrter Herr Muster" on two lines.
        ''' </summary>
        Public Overloads Shared Function FormatAnredeZeileForDocument(ByVal anredeZeile As String) As String

            If anredeZeile.Length = 0 Then Return anredeZeile

            Dim aryString() As String = anredeZeile.Split(","c)
            If aryString.Length = 2 Then
                Dim Los As String = aryString(0).Trim
                Dim tmp As String = aryString(1).Trim
                Los = CutAllianzname(Los)
                tmp = CutAllianzname(tmp)
                anredeZeile = Los & Chr(11) & tmp
            Else
                anredeZeile = CutAllianzname(anredeZeile)
            End If

            Return anredeZeile

        End Function

        ''' <summary>
        ''' Builds a letter greeting from Anrede, Nachname and Titel. An empty Anrede is derived
        ''' from the gender code. The prefix depends on params.SchreibweiseAnreden (1 Geschätzte, 2
        ''' Guten Tag, otherwise Sehr geehrte), and for any Anrede except Firma the title and
        ''' shortened last name follow. For example, Anrede "", code "2", Titel "Dr." and Nachname
        ''' "Muster-Meier" in default mode give "Sehr geehrte Frau Dr. Muster".
        ''' </summary>
        Public Shared ReadOnly Property SetAnredezeile(ByVal pAnrede As String,
                                                       ByVal pNachname As String,
                                                       ByVal pTitel As String,
                                                       ByVal params As Mandant.CurrentParameter,
                                                       Optional ByVal pGeschlecht As String = "") As String
            Get
                Dim strAnrede As String
                Dim RET As String = ""

                strAnrede = pAnrede
                If strAnrede.Length = 0 And Not pGeschlecht.Length = 0 Then
                    If pGeschlecht = GeschlechtCd.Männlich Then
                        strAnrede = Anrede.Herr
                    ElseIf pGeschlecht = GeschlechtCd.Weiblich Then
                        strAnrede = Anrede.Frau
                    End If
                End If

                If strAnrede = Anrede.Frau Then
                    RET = AnredeZeile.Frau
                ElseIf strAnrede = Anrede.Herr Then
                    RET = AnredeZeile.Herr
                ElseIf strAnrede = Anrede.Firma Then
                    RET = AnredeZeile.Firma
                End If

                ' Without parameters the default greetings stay. The mode values match the keys
                ' offered by AnredeSchreibweiseToItemsArray.
                If Not params Is Nothing Then
                    Select Case params.SchreibweiseAnreden
                        Case 1
                            If strAnrede = Anrede.Frau Then
                                RET = "Geschätzte Frau"
                            ElseIf strAnrede = Anrede.Herr Then
                                RET = "Geschätzter Herr"
                            ElseIf strAnrede = Anrede.Firma Then
                                RET = "Geschätzte Damen und Herren"
                            End If
                        Case 2
                            If strAnrede = Anrede.Frau Then
                                RET = "Guten Tag Frau"
                            ElseIf strAnrede = Anrede.Herr Then
                                RET = "Guten Tag Herr"
                            Else
                                RET = "Guten Tag"
                            End If
                    End Select
                End If

                ' Firma greetings end with the prefix; every other Anrede gets the Titel and the
                ' last name shortened by CutAllianzname.
                If strAnrede <> Anrede.Firma Then
                    If pTitel.Length <> 0 Then
                        RET = RET & " " & pTitel
                    End If
                    RET = RET & " " & CutAllianzname(pNachname)
                End If

                Return RET

            End Get
        End Property

        ''' <summary>
        ''' Returns the address text of one address in one group attached to a dossier. The partner
        ''' ID is used only for the groups U, T, 3 and 1. With checkZustelladresse, a delivery
        ''' address from Kontakte.PostAdresse is preferred; when it is empty or not requested, an
        ''' Anschrift supplies either the long post address or the one-line address with or without
        ''' Anrede.
        ''' </summary>
        Public Shared Function GetDossierAdresse(ByVal modulID As String,
                                                 ByVal adressGruppe As String,
                                                 ByVal dossierID As String,
                                                 ByVal dossierZNR As String,
                                                 ByVal formatAsPostal As Boolean,
                                                 ByVal checkZustelladresse As Boolean,
                                                 ByVal includeAnrede As Boolean,
                                                 ByVal includeEhepartner As Boolean,
                                                 ByVal params As Mandant.CurrentParameter,
                                                 ByVal connectString As String) As String


            Dim RET As String = ""

            Dim sql As String
            Dim dr As DataRow

            Dim tablename As String = "PendenzAdr"

            ' The module BAKO keeps its dossier addresses in PenAdr, all others in PendenzAdr;
            ' both are joined to Adresse on ID.
            If modulID = "BAKO" Then
                tablename = "PenAdr"
            End If

            sql = "SELECT Adresse.ID"
            sql &= ", Adresse.REFID"
            sql &= " FROM " & tablename
            sql &= " INNER JOIN Adresse"
            sql &= " ON (" & tablename & ".ID=Adresse.ID)"

            sql &= " WHERE " & tablename & ".TYP='" & SqlText(adressGruppe) & "'"
            sql &= " AND " & tablename & ".FALLID='" & SqlText(dossierID) & "'"
            sql &= " AND " & tablename & ".ZNR='" & SqlText(dossierZNR) & "'"

            ' Descending DEFADR puts the rows with the highest DEFADR value first, and GetDataRow
            ' yields a single row for the query.
            sql &= " ORDER BY " & tablename & ".DEFADR DESC"

            dr = DataLayer.GetDataRow(sql, Nothing, connectString, pt, False, "", Nothing)

            If Not dr Is Nothing Then

                Dim adressID As String
                Dim adressReferenzID As String

                adressID = Format.ToString(dr("ID"))
                adressReferenzID = ""
                If adressGruppe = "U" _
                    Or adressGruppe = "T" _
                    Or adressGruppe = "3" _
                    Or adressGruppe = "1" Then

                    adressReferenzID = Format.ToString(dr("REFID"))
                End If

                If checkZustelladresse Then
                    Dim dummy() As String
                    ' Only the first element of the returned array is used.
                    dummy = Kontakte.PostAdresse(adressID, adressReferenzID, formatAsPostal, params, connectString)
                    RET = dummy(0)
                End If

                If RET.Length = 0 Then
                    ' includeEhepartner becomes boolIncludeReferenzID, so with a partner present
                    ' the text names both persons.
                    Dim Anschrift As New Anschrift(adressID,
                                                   adressReferenzID,
                                                   includeEhepartner,
                                                   params,
                                                   connectString,
                                                   Nothing)
                    If formatAsPostal Then
                        RET = Anschrift.PostAdresse
                    Else
                        If includeAnrede Then
                            RET = Anschrift.CurrentAdresseWithAnrede
                        Else
                            RET = Anschrift.CurrentAdresse
                        End If
                    End If
                End If
            End If

            Return RET

        End Function

        ''' <summary>
        ''' Lists all addresses of one group attached to a dossier: one CurrentAdresse per entry,
        ''' each prefixed with "- " and separated according to pFormatFor. Only the module BAKO is
        ''' handled; any other module returns an empty string.
        ''' </summary>
        Public Shared Function GetAdressen(ByVal modulID As String,
                                           ByVal adressGruppe As String,
                                           ByVal dossierID As String,
                                           ByVal dossierZNR As String,
                                           ByVal pFormatFor As FormatCode,
                                           ByVal includeEhepartner As Boolean,
                                           ByVal params As Mandant.CurrentParameter,
                                           ByVal connectString As String) As String

            'Word resp. Web Format: Name, Straße, PLZ Ort. 

            Dim value As String = ""

            Dim sql As String
            Dim dt As DataTable
            Dim dr As DataRow
            Dim strAnzeigeAdrID As String     ' ID (Subjekt oder Ehepartner)
            Dim strReferenzID As String      ' RefID 

            If modulID = "BAKO" Then
                sql = "SELECT Adresse.ID"
                sql &= ", Adresse.REFID"
                sql &= " FROM PenAdr"
                sql &= " INNER JOIN Adresse ON (PenAdr.ID=Adresse.ID)"
                sql &= " WHERE PenAdr.TYP='" & SqlText(adressGruppe) & "'"
                sql &= " AND PenAdr.FALLID='" & SqlText(dossierID) & "'"
                sql &= " AND PenAdr.ZNR='" & SqlText(dossierZNR) & "'"

                ' Entries are ordered by NACHNAME, RUFNAME and BEZ.
                sql &= " ORDER BY Adresse.NACHNAME"
                sql &= ", Adresse.RUFNAME"
                sql &= ", Adresse.BEZ"
            Else
                Return ""
            End If

            value = String.Empty
            dt = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)

            If Not dt Is Nothing Then
                ' alAnschriftHasBeenAdded remembers the IDs already shown, so linked partners are
                ' not listed twice.
                Dim alAnschriftHasBeenAdded As New ArrayList
                For Each dr In dt.Rows
                    strAnzeigeAdrID = Format.ToString(dr("ID"))
                    strReferenzID = Format.ToString(dr("REFID"))
                    ' "-" is the value VerbundIdLösen writes, so it is read as no partner.
                    If strReferenzID = "-" Then
                        strReferenzID = ""
                    End If

                    Dim boolAdd As Boolean = False
                    ' With partners included, an address whose partner is already recorded is
                    ' skipped; otherwise both partner and address are recorded. For rows A (REFID
                    ' B) and B (REFID A), A is shown together with B, recording B and A; B's REFID
                    ' A is then already recorded, so B is skipped.
                    If includeEhepartner Then
                        If strReferenzID.Length = 0 Then
                            If alAnschriftHasBeenAdded.IndexOf(strAnzeigeAdrID) = -1 Then
                                boolAdd = True
                            End If
                        Else
                            If alAnschriftHasBeenAdded.IndexOf(strReferenzID) = -1 Then
                                alAnschriftHasBeenAdded.Add(strReferenzID)
                                boolAdd = True
                            End If
                        End If
                    Else
                        If alAnschriftHasBeenAdded.IndexOf(strAnzeigeAdrID) = -1 Then
                            boolAdd = True
                        End If
                    End If

                    ' The separator follows every entry, including the last one.
                    If boolAdd Then
                        alAnschriftHasBeenAdded.Add(strAnzeigeAdrID)
                        Dim m As New Anschrift(strAnzeigeAdrID, strReferenzID, includeEhepartner, params, connectString, Nothing)
                        value &= "- " & m.CurrentAdresse
                        If pFormatFor = Adresse.FormatCode.Word Then
                            value &= Chr(11)
                        ElseIf pFormatFor = Adresse.FormatCode.Web Then
                            value &= "<br />"
                        Else
                            value &= vbCr
                        End If
                    End If

                Next
                ' A single entry loses its "- " bullet; the trailing separator stays.
                If alAnschriftHasBeenAdded.Count = 1 And value.StartsWith("- ") Then
                    value = value.Substring(2)
                End If
            End If

            Return value

        End Function

        ''' <summary>
        ''' Formats one address by ID in one of the FormatAdresse layouts. A missing address gives
        ''' the fixed text "ADRESSE NICHT HINTERLEGT." rather than an empty string. Lines of the
        ''' Postadresse layout are separated by Environment.NewLine, or by Chr(11) with
        ''' pUseSmoothCR.
        ''' </summary>
        Public Overloads Shared Function GetAdresse(ByVal adressID As String,
                                           ByVal pformat As FormatAdresse,
                                           ByVal connectString As String,
                                           Optional ByVal pUseSmoothCR As Boolean = False,
                                           Optional ByVal pUseZustellAdresse As Boolean = False) As String

            Dim value As String
            Dim adressItem As Adresse.Item

            adressItem = GetItem(adressID,
                          connectString)

            If adressItem Is Nothing Then
                Return "ADRESSE NICHT HINTERLEGT."
            End If


            ' With pUseZustellAdresse, a stored POSTADR text overrides the generated post address;
            ' its line breaks are converted to Chr(11) when pUseSmoothCR is set.
            If pformat = FormatAdresse.Postadresse And pUseZustellAdresse Then
                Dim zustellAdresse As String = adressItem.Postadresse

                If zustellAdresse.Length Then
                    If pUseSmoothCR Then
                        zustellAdresse = zustellAdresse.Replace(System.Environment.NewLine, Chr(11))
                    End If
                    Return zustellAdresse
                End If

            End If

            Dim RET As String = String.Empty
            Dim Zeile As String = System.Environment.NewLine
            Dim lPLZ As String = String.Empty
            Dim Ort As String = String.Empty

            ' When UsePostfachAdresse is set, non-empty box PLZ and Ort replace the normal ones in
            ' all three layouts.
            lPLZ = adressItem.PLZ
            Ort = adressItem.Ort
            If adressItem.UsePostfachAdresse Then
                If adressItem.PostfachPlz.Length <> 0 Then
                    lPLZ = adressItem.PostfachPlz
                End If
                If adressItem.PostfachOrt.Length <> 0 Then
                    Ort = adressItem.PostfachOrt
                End If
            End If

            If pformat = FormatAdresse.Postadresse Then
                If pUseSmoothCR Then
                    Zeile = Chr(11)
                End If

                ' The stored Anrede is used as is, without derivation from the gender code. There
                ' is no Anrede line for Firma; any other non-empty Anrede gets a line together
                ' with the Titel.
                If Not adressItem.Anrede.Length = 0 And Not adressItem.Anrede = "Firma" Then
                    RET = adressItem.Anrede & " " & adressItem.Titel & Zeile
                End If

                RET &= adressItem.FullName

                If adressItem.Zusatz1.Length <> 0 Then
                    RET &= Zeile & adressItem.Zusatz1
                End If

                If adressItem.Zusatz2.Length <> 0 Then
                    RET &= Zeile & adressItem.Zusatz2
                End If

                If adressItem.Zusatz3.Length <> 0 Then
                    RET &= Zeile & adressItem.Zusatz3
                End If

                ' A box address prints "Postfach " plus the number where the street would be.
                If adressItem.UsePostfachAdresse Then
                    If adressItem.PostfachNr.Length <> 0 Then
                        RET &= Zeile & "Postfach " & adressItem.PostfachNr
                    End If
                Else
                    If adressItem.Strasse.Length <> 0 Then
                        RET &= Zeile & adressItem.Strasse
                    End If
                End If

                If lPLZ.Length <> 0 Then
                    RET &= Zeile & lPLZ
                    If Ort.Length <> 0 Then
                        RET &= " " & Ort
                    End If
                Else
                    If Ort.Length <> 0 Then
                        RET &= Zeile & Ort
                    End If
                End If

                ' The country name is added last unless it is empty or SCHWEIZ in any letter case.
                ' It is present only when the item was read with the v_land join, as GetItem does.
                If Not adressItem.LandName.Length = 0 And Not adressItem.LandName.ToUpper = "SCHWEIZ" Then
                    RET &= Zeile & adressItem.LandName
                End If

            ElseIf pformat = FormatAdresse.Aktenbezeichnung Then

                ' Aktenbezeichnung: "Nachname Vorname", Zusatz1, Zusatz2, Strasse and PLZ, each
                ' after ", ", then Ort after a space. This layout shows the street even for box
                ' addresses.
                RET = adressItem.NachUndVorname(False)

                If adressItem.Zusatz1.Length <> 0 Then
                    RET &= ", " & adressItem.Zusatz1
                End If

                If adressItem.Zusatz2.Length <> 0 Then
                    RET &= ", " & adressItem.Zusatz2
                End If

                If adressItem.Strasse.Length <> 0 Then
                    RET &= ", " & adressItem.Strasse
                End If

                If lPLZ.Length <> 0 Then
                    RET &= ", " & lPLZ
                End If
                If Ort.Length <> 0 Then
                    RET &= " " & Ort
                End If

            Else
                ' Allgemein and any other value: Titel, FullName, Zusatz1, Zusatz2, box number or
                ' street, PLZ and Ort on one line.
                If adressItem.Titel.Length <> 0 Then
                    RET = adressItem.Titel & " "
                End If
                RET &= adressItem.FullName

                If adressItem.Zusatz1.Length <> 0 Then
                    RET &= ", " & adressItem.Zusatz1
                End If

                If adressItem.Zusatz2.Length <> 0 Then
                    RET &= ", " & adressItem.Zusatz2
                End If

                If adressItem.UsePostfachAdresse Then
                    If adressItem.PostfachNr.Length <> 0 Then
                        RET &= ", " & adressItem.PostfachNr
                    End If
                Else
                    If adressItem.Strasse.Length <> 0 Then
                        RET &= ", " & adressItem.Strasse
                    End If
                End If

                If lPLZ.Length <> 0 Then
                    RET &= ", " & lPLZ
                End If
                If Ort.Length <> 0 Then
                    RET &= " " & Ort
                End If
            End If

            Return RET


        End Function

        ''' <summary>
        ''' Cuts a double name at its last hyphen when that hyphen comes after the last space; the
        ''' scan runs from the end. "Anna Muster-Meier" gives "Anna Muster" and "Muster-Meier" gives
        ''' "Muster". "Muster-Meier Hans" stays unchanged because the trailing space is met first,
        ''' and "A-B-C" gives "A-B".
        ''' </summary>
        Public Shared Function CutAllianzname(ByVal name As String) As String

            If name.Length <> 0 Then
                For i As Integer = name.Length - 1 To 0 Step -1
                    ' IndexOf from i finds a hyphen at or after i. Walking i backwards, the first
                    ' hit is the last hyphen, unless a space at or after i ends the scan first.
                    Dim startIndex As Integer = name.IndexOf("-", i)
                    If startIndex <> -1 Then
                        name = name.Substring(0, startIndex)
                        Exit For
                    Else
                        startIndex = name.IndexOf(" ", i)
                        If startIndex <> -1 Then
                            Exit For
                        End If
                    End If
                Next
            End If

            Return name

        End Function

        ''' <summary>
        ''' Adds dots to a 13-character value without dots in groups of 3, 4, 4 and 2, e.g.
        ''' "1234567890123" becomes "123.4567.8901.23" (16 characters). Any other value is returned
        ''' unchanged.
        ''' </summary>
        Public Shared Function FormatVersichertenNummer(ByVal value As String) As String
            'Value 756VVVVNNT wobei T=Checksumme
            If value.IndexOf("."c) = -1 And value.Length = 13 Then
                Dim DEL As String = value.Substring(0, 3)
                Dim ELEMENT1 As String = value.Substring(3, 4)          'Versicherungsnummer erster Teil
                Dim ELEMENT2 As String = value.Substring(7, 4)          'Versicherungsnummer zweiter Teil
                Dim ELEMENT3 As String = value.Substring(11)              'Checksumme
                value = DEL & "." & ELEMENT1 & "." & ELEMENT2 & "." & ELEMENT3
            End If
            Return value
        End Function

        Public Shared Function FormatAHV_Nr(ByVal value As String) As String
            'Value 756 VV NNN T wobei T=Checksumme
            If value.IndexOf("."c) = -1 And value.Length = 11 Then
                Dim STAAT As String = value.Substring(0, 3)
                Dim GEM As String = value.Substring(3, 2)
                Dim ELEMENT1 As String = value.Substring(5, 3)
                Dim ELEMENT2 As String = value.Substring(8)              'Checksumme
                value = STAAT & "." & GEM & "." & ELEMENT1 & "." & ELEMENT2
            End If
            Return value
        End Function

#End Region

#Region "ID-Eigenschaft"

        ''' <summary>
        ''' Returns the ID of the address with this ADRNREXT. With several matches, the result is
        ''' whatever GetSingleStringValue returns for a query without ORDER BY. Rows with LC 'J' are
        ''' included here.
        ''' </summary>
        Public Shared ReadOnly Property ID(ByVal subjektID As String,
                                           ByVal connectString As String) As String
            Get
                Dim sql As String

                sql = "SELECT ID FROM Adresse"
                sql &= " WHERE ADRNREXT='" & SqlText(subjektID) & "'"

                Dim value As String = DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)

                Return value
            End Get
        End Property

        ''' <summary>
        ''' Looks an address up by exact BEZ1 (FullName); unlike Items.Read, rows with LC 'J' are
        ''' not excluded.
        ''' </summary>
        Public Shared ReadOnly Property IdByFullName(ByVal fullname As String,
                                                     ByVal connectString As String) As String
            Get
                Dim sql As String

                sql = "SELECT ID FROM Adresse"
                sql &= " WHERE BEZ1='" & SqlText(fullname) & "'"

                Dim value As String = DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)

                Return value
            End Get
        End Property

        ''' <summary>
        ''' Same lookup, by the address's own DEBITOR number.
        ''' </summary>
        Public Shared ReadOnly Property IdByDebitorenNr(ByVal pDebitorenNr As String,
                                                        ByVal connectString As String) As String
            Get
                Dim sql As String

                sql = "SELECT ID FROM Adresse"
                sql &= " WHERE DEBITOR='" & SqlText(pDebitorenNr) & "'"

                Dim RET As String = DataLayer.GetSingleStringValue(sql, Nothing, connectString, Adresse.pt, "", Nothing)

                Return RET
            End Get
        End Property

#End Region

#Region "Suchbegriff"

        ''' <summary>
        ''' Reads single columns of one address by ID through GetValue; each access runs one query.
        ''' </summary>
        Public Shared ReadOnly Property Suchbegriff(ByVal adressID As String,
                                                    ByVal connectString As String) As String
            Get
                Dim RET As String = GetValue(DefTbl.SUCHBEGRIFF,
                  adressID, connectString)

                Return RET

            End Get
        End Property

#End Region

#Region "Geschlecht eines Subjektes"


        ''' <summary>
        ''' Gender code of an address: the GESCHLECHT column, or a code derived from ANREDE when
        ''' that is empty. Unlike Item.Geschlecht, the Anrede is compared without ToLower, and any
        ''' other Anrede, such as Firma, is returned as it is rather than as an empty string.
        ''' </summary>
        Public Shared ReadOnly Property Geschlecht(ByVal adressID As String,
                                                    ByVal connectString As String) As String
            Get
                Dim RET As String
                RET = GetValue(DefTbl.GESCHLECHT,
                                               adressID,
                                               connectString)
                If RET.Length = 0 Then
                    RET = GetValue(DefTbl.ANREDE,
                                               adressID,
                                               connectString)  ' Anrede 
                    If RET = Adresse.Anrede.Frau Then
                        RET = "2"
                    ElseIf RET = Adresse.Anrede.Herr Then
                        RET = "1"
                    End If
                End If

                Return RET

            End Get
        End Property

#End Region

#Region "Geburtsdatum-Eigenschaft des Subjektes"

        Public Shared ReadOnly Property Geburtsdatum(ByVal adressID As String,
                                                       ByVal connectString As String) As String
            Get
                Dim RET As String = GetValue(DefTbl.GEBDATUM,
                  adressID, connectString)

                Return RET

            End Get
        End Property

        ''' <summary>
        ''' Homepage, eMail and DebitorNr each read one column through GetValue, with no fallback.
        ''' </summary>
        Public Shared ReadOnly Property Homepage(ByVal adressID As String,
                                                           ByVal connectString As String) As String
            Get
                Dim RET As String = GetValue(DefTbl.HTML,
                  adressID, connectString)

                Return RET

            End Get
        End Property

        Public Shared ReadOnly Property eMail(ByVal adressID As String,
                                                           ByVal connectString As String) As String
            Get
                Dim RET As String = GetValue(DefTbl.EMAIL,
                  adressID, connectString)

                Return RET

            End Get
        End Property

        Public Shared ReadOnly Property DebitorNr(ByVal adressID As String,
                                                 ByVal connectString As String) As String
            Get
                Dim RET As String = GetValue(DefTbl.DEBITOR,
                  adressID, connectString)

                Return RET

            End Get
        End Property

        ''' <summary>
        ''' The TEL column, falling back to NATEL when TEL is empty.
        ''' </summary>
        Public Shared ReadOnly Property TelefonNr(ByVal adressID As String,
                                                ByVal connectString As String) As String
            Get
                Dim RET As String = GetValue(DefTbl.TELP,
                  adressID, connectString)
                If RET.Length = 0 Then
                    RET = GetValue(DefTbl.NATEL,
                                  adressID, connectString)
                End If


                Return RET

            End Get
        End Property

        Public Shared ReadOnly Property Branche(ByVal pKontaktID As String,
                                            ByVal connectString As String) As String
            Get
                Dim value As String

                value = GetValue(DefTbl.BRANCHE,
                                 pKontaktID,
                                 connectString)

                Return value

            End Get
        End Property



        ''' <summary>
        ''' Reads ADRNREXT2. Rename uses it to copy that number onto the surviving address when
        ''' merging.
        ''' </summary>
        Public Shared ReadOnly Property ExterneNrGravis(ByVal adressID As String,
                                                ByVal connectString As String) As String
            Get
                Dim RET As String = GetValue(DefTbl.ADRNREXT2,
                  adressID, connectString)

                Return RET

            End Get
        End Property

#End Region

#Region "Eigenschaften aus SQL"

        ''' <summary>
        ''' Reads one column of one address by ID. strColumnBEZ is inserted into the SQL unescaped,
        ''' so it must be a column name such as a DefTbl constant; only the ID is escaped and
        ''' quoted.
        ''' </summary>
        Private Shared Function GetValue(ByVal strColumnBEZ As String,
                                   ByVal strID As String,
                                   ByVal connectString As String) As String

            Dim sql As String

            sql = "SELECT " & strColumnBEZ & " FROM " & cTableName
            sql &= " WHERE ID='" & SqlText(strID) & "'"

            Dim value As String = DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)

            Return value

        End Function

#End Region

#Region "Kontakt-Wert aus Adresse"

        ' Beispielsweise für Einsprachen, soll die Subjekt-Nr. anstatt zusätzlich eine Kontakt-Nr verwaltet werden.
        ' Dies ist jedoch fachlich nicht korrekt, hier wird die Adressbezeichnung verwendet
        ' Wird aus der Adresse entnommen.
        Public Shared ReadOnly Property PersonalData(ByVal adressID As String,
                                             ByVal connectString As String) As String
            Get
                Dim dr As DataRow
                Dim sql As String
                Dim RET As String = String.Empty

                ' Builds "Rufname Nachname", or BEZ1 when either part is missing, then Zusatz1
                ' after a space, the street, "PLZ Ort", and ", geb. " with the birth date, e.g.
                ' "Anna Muster, Gasse 1, 1234 Musterdorf, geb. 01.02.1990".
                sql = "Select BEZ1, BEZ2, STRASSE, PLZ, ORT, RUFNAME, NACHNAME, GEBDATUM From Adresse"
                sql &= " WHERE ID='" & SqlText(adressID) & "'"
                dr = DataLayer.GetDataRow(sql, Nothing, connectString, pt, True, "", Nothing)

                If (Not dr Is Nothing) Then
                    Dim tmpNachname As String
                    Dim tmpVorname As String
                    tmpNachname = Format.ToString(dr(DefTbl.NACHNAME))
                    tmpVorname = Format.ToString(dr(DefTbl.RUFNAME))
                    If tmpNachname.Length = 0 Or tmpVorname.Length = 0 Then
                        RET = Format.ToString(dr(DefTbl.FULLNAME))
                    Else
                        RET = tmpVorname & " " & tmpNachname
                    End If
                    If Format.ToString(dr(DefTbl.ZUSATZ1)).Length <> 0 Then
                        RET &= " " & Format.ToString(dr(DefTbl.ZUSATZ1))
                    End If
                    If Format.ToString(dr(DefTbl.STRASSE)).Length <> 0 Then
                        RET &= ", " & Format.ToString(dr(DefTbl.STRASSE))
                    End If
                    ' PLZ is shown only together with a non-empty Ort; a PLZ on its own is left
                    ' out.
                    If Format.ToString(dr(DefTbl.ORT)).Length <> 0 Then
                        RET &= ", " & Format.ToString(dr(DefTbl.PLZ)) & " " & Format.ToString(dr(DefTbl.ORT))
                    End If
                    If Format.ToString(dr(DefTbl.GEBDATUM)).Length <> 0 Then
                        RET &= ", geb. " & Format.ToString(dr(DefTbl.GEBDATUM))
                    End If
                End If

                Return RET

            End Get
        End Property

        ' Wird aus der Adresse entnommen.
        Public Shared ReadOnly Property NameAndAdresse(ByVal adressID As String,
                                             ByVal connectString As String) As String
            Get
                Dim dr As DataRow
                Dim sql As String
                Dim RET As String = String.Empty

                ' Like PersonalData without the person fields: BEZ1, Zusatz1 after a space, the
                ' street, and "PLZ Ort" when Ort is present.
                sql = "Select BEZ1, BEZ2, STRASSE, PLZ, ORT From Adresse"
                sql &= " WHERE ID='" & SqlText(adressID) & "'"
                dr = DataLayer.GetDataRow(sql, Nothing, connectString, pt, True, "", Nothing)

                If (Not dr Is Nothing) Then
                    RET = Format.ToString(dr(DefTbl.FULLNAME))
                    If Format.ToString(dr(DefTbl.ZUSATZ1)).Length <> 0 Then
                        RET &= " " & Format.ToString(dr(DefTbl.ZUSATZ1))
                    End If
                    If Format.ToString(dr(DefTbl.STRASSE)).Length <> 0 Then
                        RET &= ", " & Format.ToString(dr(DefTbl.STRASSE))
                    End If
                    If Format.ToString(dr(DefTbl.ORT)).Length <> 0 Then
                        RET &= ", " & Format.ToString(dr(DefTbl.PLZ)) & " " & Format.ToString(dr(DefTbl.ORT))
                    End If
                End If

                Return RET

            End Get
        End Property

        ' Wird aus der Adresse entnommen.
        Public Shared ReadOnly Property Fullname(ByVal adressID As String,
                                                ByVal pNachVorname As Boolean,
                                                ByVal connectString As String) As String
            Get
                Dim dr As DataRow
                Dim sql As String
                Dim RET As String = String.Empty
                Dim tmpVorname As String
                Dim tmpNachname As String

                ' Uses VORNAME, holding all first names, not RUFNAME. When either name part is
                ' missing, BEZ1 is returned; otherwise the names come in the order pNachVorname
                ' asks for.
                sql = "Select NACHNAME, VORNAME, BEZ1 From Adresse"
                sql &= " WHERE ID='" & SqlText(adressID) & "'"
                dr = DataLayer.GetDataRow(sql, Nothing, connectString, pt, True, "", Nothing)

                If (Not dr Is Nothing) Then
                    tmpNachname = Format.ToString(dr(DefTbl.NACHNAME))
                    tmpVorname = Format.ToString(dr(DefTbl.VORNAMEN))
                    If tmpNachname.Length = 0 Or tmpVorname.Length = 0 Then
                        RET = Format.ToString(dr(DefTbl.FULLNAME))
                    Else
                        If pNachVorname Then
                            RET = tmpNachname & " " & tmpVorname
                        Else
                            RET = tmpVorname & " " & tmpNachname
                        End If
                    End If
                End If

                Return RET

            End Get
        End Property

        Public Shared ReadOnly Property StrasseOrt(ByVal adressID As String,
                                             ByVal connectString As String) As String
            Get
                Dim dr As DataRow
                Dim sql As String
                Dim strStreet As String
                Dim strPLZ As String
                Dim strOrt As String
                Dim RET As String = String.Empty

                sql = "Select STRASSE, PLZ, ORT From Adresse"
                sql &= " WHERE ID='" & SqlText(adressID) & "'"
                dr = DataLayer.GetDataRow(sql, Nothing, connectString, pt, True, "", Nothing)

                If (Not dr Is Nothing) Then
                    strStreet = Format.ToString(dr(DefTbl.STRASSE))
                    strPLZ = Format.ToString(dr(DefTbl.PLZ))
                    strOrt = Format.ToString(dr(DefTbl.ORT))
                    ' Gives "Strasse, PLZ Ort", e.g. "Gasse 1, 1234 Musterdorf". Without PLZ and
                    ' Ort only the street is returned, and without a street only the trimmed "PLZ
                    ' Ort".
                    RET = (strPLZ & " " & strOrt).Trim
                    If (RET.Length = 0) Then
                        RET = strStreet
                    ElseIf strStreet.Length <> 0 Then
                        RET = strStreet & ", " & RET
                    End If
                End If

                Return RET

            End Get
        End Property

#End Region

#Region "ItemBBDocs"

        ''' <summary>
        ''' Splits a street at spaces into name and number, the last token being the number. "Obere
        ''' Gasse 12" gives {"Obere Gasse", "12"}, "Gasse 12 a" gives {"Gasse 12", "a"}, and a
        ''' single word gives the word with an empty number. An empty input gives two empty strings.
        ''' </summary>
        Public Shared Function ResolveStrasse(ByVal pStrasse As String) As String()

            Dim RET(1) As String
            Dim aryString() As String

            RET(0) = ""
            RET(1) = ""

            If pStrasse.Length <> 0 Then

                aryString = pStrasse.Split(" "c)
                If aryString.Length = 0 Or aryString.Length = 1 Then
                    ' Einzahl
                    RET(0) = pStrasse
                Else
                    Dim tmpName, tmpNo As String
                    tmpName = ""
                    tmpNo = ""
                    For i As Integer = 0 To aryString.Length - 1
                        If i = aryString.Length - 1 Then
                            tmpNo = aryString(i).Trim
                        Else
                            ' Tokens are trimmed and rejoined with single spaces, so a double
                            ' space between words leaves no extra space in the name.
                            tmpName = (tmpName & " " & aryString(i).Trim).Trim
                        End If
                    Next
                    RET(0) = tmpName
                    RET(1) = tmpNo
                End If

            End If

            Return RET

        End Function

#End Region

#Region "Lift"

        ''' <summary>
        ''' Finds the ID of a dossier address: first by VERSICHERTENNR and, when that yields
        ''' nothing, by exact NACHNAME and RUFNAME. A criterion whose input is empty is skipped. The
        ''' first non-empty result is returned, otherwise an empty string.
        ''' </summary>
        Public Overloads Shared Function Find(ByVal pFallID As String,
                                              ByVal pFallZNR As String,
                                              ByVal pVorname As String,
                                              ByVal pNachname As String,
                                              ByVal pVersichertenNr As String,
                                              ByVal connectString As String,
                                              Optional ByVal pFallBereichID As String = "") As String

            Dim RET As String = ""
            Dim aryCriteria() As String
            Dim tablename As String = "PendenzAdr"

            ' Without pFallBereichID the search runs on PenAdr; with it, on PendenzAdr restricted
            ' to that BEREICH.
            If pFallBereichID.Length = 0 Then
                tablename = "PenAdr"
            End If

            aryCriteria = New String() {"VERSICHERTENNR",
                                 "NACHNAME"}

            For i As Integer = 0 To aryCriteria.Length - 1

                Dim sql As String
                sql = "SELECT " & tablename & ".ID"
                sql &= " FROM " & tablename
                sql &= " INNER JOIN Adresse ON (" & tablename & ".ID=Adresse.ID)"
                sql &= " WHERE " & tablename & ".FALLID='" & SqlText(pFallID) & "'"
                sql &= " AND " & tablename & ".ZNR='" & SqlText(pFallZNR) & "'"
                If pFallBereichID.Length <> 0 Then
                    sql &= " AND " & tablename & ".BEREICH='" & SqlText(pFallBereichID) & "'"
                End If
                ' When Registerkontrolle.Geschäft.IsGruppeSozialhilfe accepts the area, only
                ' address types G, K and E are considered. It is asked even for an empty area ID.
                If Registerkontrolle.Geschäft.IsGruppeSozialhilfe(pFallBereichID) Then
                    Dim tempExpr As String = "('G'"
                    tempExpr &= ",'K'"
                    tempExpr &= ",'E')"
                    sql &= " AND " & tablename & ".TYP IN " & tempExpr
                End If

                If aryCriteria(i) = "VERSICHERTENNR" And pVersichertenNr.Length Then
                    sql &= " AND Adresse.VERSICHERTENNR='" & SqlText(pVersichertenNr) & "'"
                    RET = DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
                ElseIf aryCriteria(i) = "NACHNAME" And pNachname.Length Then
                    sql &= " AND Adresse.NACHNAME='" & SqlText(pNachname) & "'"
                    sql &= " AND Adresse.RUFNAME='" & SqlText(pVorname) & "'"
                    RET = DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
                End If

                ' A non-empty result ends the loop, so the NACHNAME search runs only when
                ' VERSICHERTENNR found nothing or was not given.
                If RET.Length Then
                    Exit For
                End If
            Next

            Return RET

        End Function

        ''' <summary>
        ''' Finds an address ID among Adresse rows whose LC is not 'J'. It tries, in order,
        ''' VERSICHERTENNR, AHVNR, GEBDATUM together with NACHNAME, and NACHNAME with RUFNAME (plus
        ''' PLZ when given). Empty inputs skip their criterion, and the first non-empty result wins.
        ''' </summary>
        Public Shared Function FindPerson(ByVal pVorname As String,
                                          ByVal pNachname As String,
                                          ByVal pVersichertenNr As String,
                                          ByVal pAhvNr As String,
                                          ByVal pGeburtsdatum As String,
                                          ByVal plz As String,
                                          ByVal connectString As String) As String

            Dim RET As String = ""
            Dim aryCriteria() As String

            aryCriteria = New String() {"VERSICHERTENNR",
                                        "AHVNR",
                                        "GEBDATUM",
                                        "NACHNAME"}

            For i As Integer = 0 To aryCriteria.Length - 1
                Dim sql As String

                sql = "SELECT ID FROM Adresse"
                sql &= " WHERE LC<>'J'"

                If aryCriteria(i) = "VERSICHERTENNR" And pVersichertenNr.Length Then
                    sql &= " AND VERSICHERTENNR='" & SqlText(pVersichertenNr) & "'"
                    RET = DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
                ElseIf aryCriteria(i) = "AHVNR" And pAhvNr.Length Then
                    sql &= " AND AHVNR='" & SqlText(pAhvNr) & "'"
                    RET = DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
                ElseIf aryCriteria(i) = "GEBDATUM" And pGeburtsdatum.Length Then
                    sql &= " AND GEBDATUM='" & SqlText(pGeburtsdatum) & "'"
                    sql &= " AND NACHNAME='" & SqlText(pNachname) & "'"
                    RET = DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
                ElseIf aryCriteria(i) = "NACHNAME" And pNachname.Length Then
                    sql &= " AND NACHNAME='" & SqlText(pNachname) & "'"
                    sql &= " AND RUFNAME='" & SqlText(pVorname) & "'"
                    If plz.Length Then
                        sql &= " AND PLZ='" & SqlText(plz) & "'"
                    End If
                    RET = DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
                End If

                If RET.Length Then
                    Exit For
                End If
            Next

            Return RET

        End Function

        ''' <summary>
        ''' Returns the first Item whose EMAIL equals pEmail exactly, or Nothing.
        ''' </summary>
        Public Shared Function FindKontaktByEmail(ByVal pEmail As String,
                                                  ByVal connectString As String) As Item

            Dim RET As Item
            Dim aryColumnName() As String
            Dim aryColumnValue() As String

            aryColumnName = New String() {"EMAIL"}
            aryColumnValue = New String() {pEmail}

            RET = FindKontakt(aryColumnName,
                              aryColumnValue,
                              connectString)

            Return RET

        End Function

        ''' <summary>
        ''' Returns the first Item with this BEZ1 and PLZ; an empty pPostleitzahl still filters on
        ''' PLZ=''.
        ''' </summary>
        Public Shared Function FindKontaktByFullName(ByVal pFullName As String,
                                                     ByVal pPostleitzahl As String,
                                                     ByVal connectString As String) As Item

            Dim RET As Item
            Dim aryColumnName() As String
            Dim aryColumnValue() As String

            aryColumnName = New String() {"BEZ1",
                                          "PLZ"}
            aryColumnValue = New String() {pFullName,
                                           pPostleitzahl}

            RET = FindKontakt(aryColumnName,
                              aryColumnValue,
                              connectString)

            Return RET

        End Function

        ''' <summary>
        ''' Builds an AND filter from parallel name and value arrays and returns the first item
        ''' Items.Read finds, or Nothing. The first pair is always used; later pairs are skipped
        ''' when their column name is empty. Column names are inserted unescaped, values through
        ''' SqlText.
        ''' </summary>
        Private Shared Function FindKontakt(ByVal pColumnName() As String,
                                            ByVal pColumnValue() As String,
                                            ByVal connectString As String) As Item

            Dim RET As Adresse.Item = Nothing
            Dim filterExpression As String
            Dim adrItems As Adresse.Items

            filterExpression = "Adresse." & pColumnName(0) & "='" & SqlText(pColumnValue(0)) & "'"
            For i As Integer = 0 To pColumnName.Length - 1
                If i <> 0 And pColumnName(i).Length <> 0 Then
                    filterExpression &= " And Adresse." & pColumnName(i) & "='" & SqlText(pColumnValue(i)) & "'"
                End If
            Next
            adrItems = New Adresse.Items
            ' An empty sort makes Read order by Adresse.ID, so "first" means the lowest ID in that
            ' order.
            adrItems.Read(filterExpression, "", connectString, Nothing)

            If Not adrItems Is Nothing Then
                If adrItems.List.Count <> 0 Then
                    RET = adrItems.List.Item(0)
                End If
            End If

            Return RET

        End Function

#End Region

#Region "IsExisting-Eigenschaft"

        ''' <summary>
        ''' The IsExisting method checks the existence of the defined row in the table Adresse.
        ''' </summary>
        ''' <param name="strID">The parameter strID define the identification of the row.</param>
        ''' <param name="boolSearchBySubjektID">Suche nach dem Subjekt vorhanden </param>
        ''' <param name="connectString">Die connection string zur Datenbank</param>
        ''' <returns>True, wenn die Adresse vorhanden ist, sonst False.</returns>
        Public Shared ReadOnly Property IsExisting(ByVal strID As String,
                                                   ByVal boolSearchBySubjektID As Boolean,
                                                   ByVal connectString As String,
                                                   Optional ByVal includeColumnLC As Boolean = False) As Boolean
            Get
                Dim columnName As String

                columnName = "ID"
                ' boolSearchBySubjektID switches the key from ID to ADRNREXT; DataLayer.RowIsAdded
                ' serves as the existence query, and includeColumnLC is passed through to it.
                If boolSearchBySubjektID Then
                    columnName = "ADRNREXT"
                End If
                Dim RET As Boolean = DataLayer.RowIsAdded(cTableName, {columnName}, {strID}, connectString, pt, includeColumnLC)

                Return RET

            End Get
        End Property

#End Region

#Region "Enums"

        ''' <summary>
        ''' Any code other than "2", including an empty one, is reported as Männlich.
        ''' </summary>
        Public Shared ReadOnly Property GeschlechtName(ByVal pGeschlechtCd As String) As String
            Get
                Dim RET As String
                RET = "Männlich"     ' Default
                If pGeschlechtCd = "2" Then
                    RET = "Weiblich"
                End If
                Return RET

            End Get
        End Property

        ''' <summary>
        ''' Only "1" and "2" give Herr or Frau; anything else gives an empty string.
        ''' </summary>
        Public Shared ReadOnly Property AnredeName(ByVal pGeschlechtCd As String) As String
            Get
                Dim STR_ANREDENAME As String
                STR_ANREDENAME = ""              ' Default
                If pGeschlechtCd = "1" Then
                    STR_ANREDENAME = "Herr"
                ElseIf pGeschlechtCd = "2" Then
                    STR_ANREDENAME = "Frau"
                End If
                Return STR_ANREDENAME
            End Get
        End Property

        ''' <summary>
        ''' Plural group names per address type, with singular forms when pUseEinzahl is set. R has
        ''' only one form, and every unknown type gives Parteien or Partei.
        ''' </summary>
        Public Shared ReadOnly Property GruppeName(ByVal pAdrTyp As String,
                                                   Optional ByVal pUseEinzahl As Boolean = False) As String
            Get
                Dim RET As String = ""
                If pAdrTyp = "H" Then
                    RET = "Bauherrschaft"
                    If pUseEinzahl Then
                        RET = "BauherrIn"
                    End If
                ElseIf pAdrTyp = "V" Then
                    RET = "Planverfasser"
                    If pUseEinzahl Then
                        RET = "PlanverfasserIn"
                    End If
                ElseIf pAdrTyp = "U" Then
                    RET = "Grundeigentümer"
                    If pUseEinzahl Then
                        RET = "GrundeigentümerIn"
                    End If
                ElseIf pAdrTyp = "P" Then
                    RET = "Einsprachepartei"
                    If pUseEinzahl Then
                        RET = "EinsprecherIn"
                    End If
                ElseIf pAdrTyp = "R" Then
                    RET = "Rechnungsadresse"
                Else
                    RET = "Parteien"
                    If pUseEinzahl Then
                        RET = "Partei"
                    End If
                End If
                Return RET
            End Get
        End Property

        ''' <summary>
        ''' Values for KENNUNG. SetKennung and SetSteuerfaktoren write them as their numbers, e.g.
        ''' Alleinerziehende as '2'.
        ''' </summary>
        Public Enum Kennung
            Keine = 0
            JugendlicherInErstausbildung = 1
            Alleinerziehende = 2
        End Enum


#End Region

#Region "LookupTables"

        ''' <summary>
        ''' Choice list for Anrede: an empty key shown as "..." first, then Herr and Frau; with
        ''' shortList False also Paar, Firma, Gebrüder, Geschwister and Herren. Key and text are the
        ''' same stored value.
        ''' </summary>
        Public Shared Function AnredenToList(ByVal shortList As Boolean) As List(Of KeyValuePair(Of String, String))

            Dim RET As New List(Of KeyValuePair(Of String, String))
            RET.Add(New KeyValuePair(Of String, String)("", "..."))
            RET.Add(New KeyValuePair(Of String, String)(Anrede.Herr, Anrede.Herr))
            RET.Add(New KeyValuePair(Of String, String)(Anrede.Frau, Anrede.Frau))
            If shortList = False Then
                RET.Add(New KeyValuePair(Of String, String)(Anrede.Paar, Anrede.Paar))
                RET.Add(New KeyValuePair(Of String, String)(Anrede.Firma, Anrede.Firma))
                RET.Add(New KeyValuePair(Of String, String)(Anrede.Gebrüder, Anrede.Gebrüder))
                RET.Add(New KeyValuePair(Of String, String)(Anrede.Geschwister, Anrede.Geschwister))
                RET.Add(New KeyValuePair(Of String, String)(Anrede.Herren, Anrede.Herren))
            End If

            Return RET

        End Function

        ''' <summary>
        ''' Gender choices: the empty placeholder, then codes "1" and "2" with their names from
        ''' GeschlechtName.
        ''' </summary>
        Public Shared Function GeschlechtToList() As List(Of KeyValuePair(Of String, String))

            Dim RET As New List(Of KeyValuePair(Of String, String))
            RET.Add(New KeyValuePair(Of String, String)("", "..."))

            RET.Add(New KeyValuePair(Of String, String)("1", Adresse.GeschlechtName("1")))
            RET.Add(New KeyValuePair(Of String, String)("2", Adresse.GeschlechtName("2")))

            Return RET

        End Function

        ''' <summary>
        ''' Keys "0", "1" and "2" correspond to the SchreibweiseAnreden modes that SetAnredezeile
        ''' handles.
        ''' </summary>
        Public Shared Function AnredeSchreibweiseToItemsArray() As ArrayList

            Dim tmp As ArrayList

            tmp = New ArrayList
            tmp.Add(New runtime.myItems("0", "Sehr geehrte/r ..."))
            tmp.Add(New runtime.myItems("1", "Geschätzte/r ..."))
            tmp.Add(New runtime.myItems("2", "Guten Tag ..."))

            Return tmp
        End Function

#End Region

#Region "Setting"

        ''' <summary>
        ''' Switches mailing off for one address and optionally stores a date of death. pAdressID
        ''' selects the row when given; only when it is empty is the row selected by ADRNREXT
        ''' instead.
        ''' </summary>
        Public Shared Function SetNoVersand(ByVal pAdressID As String,
                                            ByVal pAdressNrExtern As String,
                                            ByVal pTodesdatum As String,
                                            ByVal connectString As String) As String

            Dim result As DataLayer.DbOperationResult
            Dim sql As String

            sql = "UPDATE Adresse"
            sql &= " SET VERSAND='0'"

            ' The date is written as given, without the normalisation Save applies.
            If pTodesdatum.Length <> 0 Then
                sql &= ", TODESDATUM='" & SqlText(pTodesdatum) & "'"
            End If

            If pAdressID.Length = 0 Then
                sql &= " WHERE ADRNREXT='" & SqlText(pAdressNrExtern) & "'"
            Else
                sql &= " WHERE ID='" & SqlText(pAdressID) & "'"
            End If

            result = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)

            Return result.ErrorMessage

        End Function

        ''' <summary>
        ''' Writes the numeric value of pKennung into KENNUNG, e.g. Keine as '0'.
        ''' </summary>
        Public Shared Function SetKennung(ByVal pAdressID As String,
                                          ByVal pKennung As Adresse.Kennung,
                                          ByVal connectString As String) As String

            Dim result As DataLayer.DbOperationResult
            Dim sql As String

            sql = "UPDATE Adresse"

            sql &= " SET KENNUNG='" & pKennung & "'"

            sql &= " WHERE ID='" & SqlText(pAdressID) & "'"

            result = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)

            Return result.ErrorMessage

        End Function

        ''' <summary>
        ''' Writes income and assets as unquoted numbers. InvariantCulture makes the decimal
        ''' separator a dot regardless of the current culture, which the SQL text needs.
        ''' Erstausbildung takes precedence over Alleinerziehend, and with neither set KENNUNG is
        ''' left unchanged.
        ''' </summary>
        Public Shared Function SetSteuerfaktoren(ByVal pAdressID As String,
                                                 ByVal pEinkommen As Double,
                                                 ByVal pVermögen As Double,
                                                 ByVal pIstInErstausbildung As Boolean,
                                                 ByVal pIstAlleinerziehend As Boolean,
                                                 ByVal connectString As String) As String

            Dim result As DataLayer.DbOperationResult
            Dim sql As String

            sql = "UPDATE Adresse"

            sql &= " SET STEINKOMMEN=" & pEinkommen.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sql &= ", STVERMOEGEN=" & pVermögen.ToString(System.Globalization.CultureInfo.InvariantCulture)

            If pIstInErstausbildung Then
                sql &= ", KENNUNG='" & Adresse.Kennung.JugendlicherInErstausbildung & "'"
            ElseIf pIstAlleinerziehend Then
                sql &= ", KENNUNG='" & Adresse.Kennung.Alleinerziehende & "'"
            End If

            sql &= " WHERE ID='" & SqlText(pAdressID) & "'"

            result = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)

            Return result.ErrorMessage

        End Function

        ''' <summary>
        ''' Checks the ID, then writes the date through SetDatum as given, without Save's
        ''' normalisation or its Versand rule.
        ''' </summary>
        Public Shared Function SetTodesdatum(ByVal adressID As String,
                                         ByVal datum As String,
                                         ByVal connectString As String) As String

            Dim value As String

            If adressID.Length = 0 Then
                Return "Kontakt ID nicht definiert."
            End If

            value = SetDatum(adressID, DefTbl.TODESDATUM, datum, connectString)

            Return value

        End Function

        ''' <summary>
        ''' Same as SetTodesdatum for GULTIGBIS; Versand is not touched here.
        ''' </summary>
        Public Shared Function SetGültigBis(ByVal adressID As String,
                                         ByVal datum As String,
                                         ByVal connectString As String) As String

            Dim value As String

            If adressID.Length = 0 Then
                Return "Kontakt ID nicht definiert."
            End If

            value = SetDatum(adressID, DefTbl.GULTIGBIS, datum, connectString)

            Return value

        End Function

        ''' <summary>
        ''' Writes one text column of one address. colName is inserted unescaped and must be a
        ''' column name; value and ID are escaped.
        ''' </summary>
        Private Shared Function SetDatum(ByVal adressID As String,
                                         ByVal colName As String,
                                         ByVal value As String,
                                         ByVal connectString As String) As String

            Dim result As DataLayer.DbOperationResult
            Dim sql As String

            sql = "UPDATE Adresse"
            sql &= " SET " & colName & "='" & SqlText(value) & "'"
            sql &= " WHERE ID='" & SqlText(adressID) & "'"
            result = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)

            Return result.ErrorMessage

        End Function

        ''' <summary>
        ''' Refuses an empty ID, then writes ADRNREXT2 directly.
        ''' </summary>
        Public Shared Function SetGravisID(ByVal pAdressID As String,
                                           ByVal pGravisID As String,
                                           ByVal connectString As String) As String

            If pAdressID.Length = 0 Then
                Return "ID nicht definiert"
            End If

            Dim result As DataLayer.DbOperationResult
            Dim sql As String

            sql = "UPDATE Adresse"
            sql &= " SET ADRNREXT2='" & SqlText(pGravisID) & "'"
            sql &= " WHERE ID='" & SqlText(pAdressID) & "'"
            result = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)

            Return result.ErrorMessage
        End Function

#End Region

#Region "Copy"

        ''' <summary>
        ''' Copies an address under a new GUID and returns {message, detail}, both empty on success.
        ''' The copy drops both external numbers, the debitor number, both AHV numbers and both
        ''' dates, wraps FullName in parentheses and appends " (KOPIE)" to Suchbegriff.
        ''' </summary>
        Public Shared Function Copy(ByVal strID_OLD As String,
                                    ByVal benutzerLogin As String,
                                    ByVal connectString As String) As String()

            If strID_OLD.Length = 0 Then
                Return New String() {"ID Kontakt OLD nicht definiert.", ""}
            End If

            ' A collision with an existing ID is reported, not retried.
            Dim strID_NEW As String = FormatValue.NewGUID
            If Adresse.IsExisting(strID_NEW, False, connectString, False) Then
                Return New String() {"Identifikation '" & strID_NEW & "' bereits vorhanden.", ""}
            End If

            Dim value As Adresse.Item
            value = GetItem(strID_OLD, connectString)

            If value Is Nothing Then
                Return New String() {"DataItem konnte nicht korrekt gelesen werden oder der Kontakt ist nicht eindeutig. Aktion abgebrochen.", ""}
            End If

            Dim kopie As New Adresse.Item

            ' Item is a class, so this assignment makes kopie refer to the loaded item itself. The
            ' Item created above is discarded, and the changes below apply to the loaded object,
            ' which is local to this method.
            kopie = value
            kopie.ID = strID_NEW

            kopie.AdressNrFremd = ""
            kopie.AdressNrGravis = ""
            kopie.Debitor = ""
            kopie.AhvNr = ""
            kopie.AhvNr_Neu = ""
            kopie.Geburtsdatum = ""
            kopie.Todesdatum = ""

            kopie.FullName = "(" & kopie.FullName & ")"
            ' Save cuts Suchbegriff to 50 characters, so a long term loses part of the " (KOPIE)"
            ' suffix.
            kopie.Suchbegriff = kopie.Suchbegriff & " (KOPIE)"

            ' With RecordAdd and RecordUpdate False, Save finds no row under the new ID and
            ' inserts one. Herkunft values are not copied because Save does not write them.
            Dim result As String = kopie.Save(benutzerLogin, connectString)
            If result.Length <> 0 Then
                Return New String() {"Kopierter Kontakt konnte nicht gespeichert werden.", result}
            End If

            Return New String() {"", ""}

        End Function


#End Region

#Region "Verbinden, Verbund Id Lösen"

        ''' <summary>
        ''' Links two addresses by writing each one's ID into the other's REFID. The two UPDATEs run
        ''' separately, and when the first fails the second is not attempted.
        ''' </summary>
        Public Shared Function Verbinden(ByVal adressID As String,
                                          ByVal adressID_Referenz As String,
                                          ByVal connectString As String) As String

            Dim sql As String
            Dim result As DataLayer.DbOperationResult


            If adressID.Length = 0 Then
                Return "ID nicht definiert"
            End If

            If adressID_Referenz.Length = 0 Then
                Return "REFID nicht definiert"
            End If


            sql = "Update Adresse"
            sql &= " Set REFID='" & SqlText(adressID_Referenz) & "'"
            sql &= " Where ID='" & SqlText(adressID) & "'"
            result = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)
            If result.ErrorMessage.Length Then
                Return result.ErrorMessage
            End If

            sql = "Update Adresse"
            sql &= " Set REFID='" & SqlText(adressID) & "'"
            sql &= " Where ID='" & SqlText(adressID_Referenz) & "'"
            result = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)
            If result.ErrorMessage.Length Then
                Return result.ErrorMessage
            End If

            Return String.Empty

        End Function

        ''' <summary>
        ''' Unlinks two addresses by setting both REFIDs to "-", the value GetAdressen reads as no
        ''' partner; steps and error handling mirror Verbinden.
        ''' </summary>
        Public Shared Function VerbundIdLösen(ByVal adressID As String,
                                              ByVal adressID_Referenz As String,
                                              ByVal connectString As String) As String

            Dim sql As String
            Dim result As DataLayer.DbOperationResult


            If adressID.Length = 0 Then
                Return "ID nicht definiert"
            End If

            If adressID_Referenz.Length = 0 Then
                Return "REFID nicht definiert"
            End If


            sql = "Update Adresse"
            sql &= " Set REFID='-'"
            sql &= " Where ID='" & SqlText(adressID) & "'"
            result = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)
            If result.ErrorMessage.Length Then
                Return result.ErrorMessage
            End If

            sql = "Update Adresse"
            sql &= " Set REFID='-'"
            sql &= " Where ID='" & SqlText(adressID_Referenz) & "'"
            result = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)
            If result.ErrorMessage.Length Then
                Return result.ErrorMessage
            End If

            Return String.Empty

        End Function

#End Region

#Region "GetItem"

        ''' <summary>
        ''' Loads one address by ID through Items.Read, with the country-name joins. It returns
        ''' Nothing when no row is found or the row's LC is 'J'.
        ''' </summary>
        Public Shared Function GetItem(ByVal pKontaktID As String,
                                       ByVal connectString As String) As Adresse.Item

            Dim RET As Adresse.Item = Nothing
            Dim filterExpression As String

            filterExpression = "Adresse.ID='" & SqlText(pKontaktID) & "'"
            Dim adrItems As New Adresse.Items
            adrItems.Read(filterExpression, "", connectString, Nothing)
            If adrItems.List.Count Then
                RET = adrItems.List(0)
            End If

            Return RET

        End Function

#End Region

#Region "Items, ToTable"

        ''' <summary>
        ''' Returns a search table of selected columns for rows whose LC is not 'J', ordered by BEZ.
        ''' The search term becomes a parameter with % on both sides, so it matches anywhere in BEZ,
        ''' or in BEZ1 with pSuchBegriffIsFullname.
        ''' </summary>
        Public Shared Function ToTable(ByVal suchbegriff As String,
                                       ByVal pSuchBegriffIsFullname As Boolean,
                                       ByVal group As String,
                                       ByVal onlyActiveItems As Boolean,
                                       ByVal connectString As String) As DataTable

            Dim RET As DataTable
            Dim aryColumnKeys As List(Of DataLayer.GetDataColumnResult)

            Dim placeHolderChar As String = DataLayer.GetParameterPlaceholder(connectString, pt)
            aryColumnKeys = New List(Of DataLayer.GetDataColumnResult)

            Dim sql As String

            sql = "SELECT ID"
            sql &= ", TYP"
            sql &= ", BEZ"         ' Suchbegriff
            sql &= ", BEZ1"        ' FullName
            sql &= ", BEZ2"        ' Zusatz1
            sql &= ", BEZ3"        ' Zusatz2
            sql &= ", BEZ4"        ' Zusatz3                 
            sql &= ", STRASSE"     ' Strasse
            sql &= ", PLZ"         ' PLZ
            sql &= ", ORT"         ' Ort
            sql &= ", KANTON"      'Kanton
            sql &= ", TEL"         'Telefon
            sql &= ", FAX"         'Fax
            sql &= ", HTML"        'Homepage
            sql &= ", EMAIL"       'Email
            sql &= ", GEBDATUM"    ' Geburtsdatum
            sql &= ", NACHNAME"    'Nachname
            sql &= ", RUFNAME"     ' Vorname
            sql &= ", INSTITUTION" ' Institution
            sql &= ", FUNKTION"    ' Funktion
            sql &= ", TITEL"       ' Titel
            ' GESCHLECHT is returned under the alias BEZ0, so BEZ0 in this table holds the gender
            ' code, not the Anrede it holds in Adresse.
            sql &= ", GESCHLECHT AS BEZ0"       ' Geschlecht

            sql &= ", MDATUM"      'Mutdat
            sql &= ", BENUTZER"    'Benutzer

            sql &= ", ADRNREXT"    'SubjektnrExtern
            sql &= ", ADRNREXT2"   ' ExterneNrGravis

            sql &= " FROM Adresse"

            sql &= " WHERE LC<>'J'"

            If suchbegriff.Length <> 0 Then
                Dim columnNameSearch As String = DefTbl.SUCHBEGRIFF
                If pSuchBegriffIsFullname Then
                    columnNameSearch = DefTbl.FULLNAME
                End If
                ' The search value is handed to GetData as a key column through CollectKeyColumns
                ' rather than concatenated into the SQL.
                aryColumnKeys.Add(DataLayer.GetDataColumn(columnNameSearch, "%" & suchbegriff & "%", False))
                ' With "@", the parameter is named after the column, e.g. @BEZ; with any other
                ' placeholder the bare placeholder is used.
                If placeHolderChar = "@" Then
                    sql &= " AND " & cTableName & "." & columnNameSearch & " LIKE " & placeHolderChar & columnNameSearch
                Else
                    sql &= " AND " & cTableName & "." & columnNameSearch & " LIKE " & placeHolderChar
                End If
            End If

            ' group filters TYP exactly, and onlyActiveItems keeps rows whose GULTIGBIS is '-' or
            ' '--'.
            If group.Length <> 0 Then
                sql &= " AND TYP='" & SqlText(group) & "'"
            End If

            If onlyActiveItems Then
                sql &= " AND GULTIGBIS IN ('-', '--')"
            End If

            sql &= " ORDER BY BEZ"          'Suchbegriff

            Dim aryWhereColumnKey() As DataColumn
            aryWhereColumnKey = DataLayer.CollectKeyColumns(aryColumnKeys)

            RET = DataLayer.GetData(sql, aryWhereColumnKey, connectString, Adresse.pt, "", Nothing)

            Return RET

        End Function

#End Region

#Region "Delete-Prozedur"

        ''' <summary>
        ''' Deletes an address and its child rows and returns {message, detail}, both empty on
        ''' success. Unless pCheckAbhängigkeiten is False, any reference found by HasReferenzItems
        ''' blocks the deletion, and the message names the table.
        ''' </summary>
        Public Shared Function Delete(ByVal adressID As String,
                                      ByVal connectString As String,
                                      Optional ByVal pCheckAbhängigkeiten As Boolean = True) As String()

            Dim strErrorID As String = ""
            Dim subErrID As String
            Dim result As String()
            Dim dbresult As DataLayer.DbOperationResult
            Dim whereColumn() As String
            Dim whereValue() As String

            result = New String() {"", ""}

            If adressID.Length = 0 Then
                result(0) = "ID nicht definiert."
                Return result
            End If

            If pCheckAbhängigkeiten Then
                strErrorID = Adresse.HasReferenzItems(adressID,
                                                      connectString,
                                                      Nothing)
                If strErrorID.Length <> 0 Then
                    result(0) = "Bei dieser Adresse sind Referenzen in der Tabelle '" & strErrorID & "' vorhanden. Satz kann nicht entfernt werden."
                    Return result
                End If
            End If

            ' Child tables go first; when one of them fails, the address row itself is kept.
            subErrID = DeleteFolgeTabellen(adressID, connectString)

            If subErrID.Length Then
                result(0) = "Adresse in einer Folgetabelle konnte nicht gelöscht werden."
                result(1) = subErrID
            Else
                whereColumn = New String() {"ID"}
                whereValue = New String() {adressID}
                dbresult = DataLayer.DeleteRow(cTableName,
                                               whereColumn,
                                               whereValue,
                                               connectString, Adresse.pt)
                If dbresult.ErrorMessage.Length Then
                    result(0) = "Adresse konnte in der Datenbank nicht gelöscht werden."
                    result(1) = dbresult.ErrorMessage
                End If
            End If

            Return result

        End Function

        ''' <summary>
        ''' Deletes the rows of those child tables that DataLayer.DbTableExists reports: AdrKontakt
        ''' by ID, the others by ADRESSE_ID. Returns the first error message, or an empty string.
        ''' </summary>
        Private Shared Function DeleteFolgeTabellen(ByVal strKeyID As String,
                                                    ByVal connectString As String) As String

            Dim strError As String
            Dim result As DataLayer.DbOperationResult
            Dim folgeTabellenName() As String
            Dim whereColumn() As String
            Dim whereValue() As String
            Dim i As Integer

            If DataLayer.DbTableExists("AdrKontakt", connectString, pt, "LC") = True Then
                whereColumn = New String() {"ID"}
                whereValue = New String() {strKeyID}
                result = DataLayer.DeleteRow("AdrKontakt",
                                             whereColumn,
                                             whereValue,
                                             connectString, Adresse.pt)
                If result.ErrorMessage.Length Then
                    Return result.ErrorMessage
                End If
            End If

            folgeTabellenName = New String() {"AdrMerkmale",
                                                "AdrGruppe",
                                                "AdresseDok",
                                                "PendenzPflegeStufen",
                                                "ParzRechte"}
            strError = "ADRESSE_ID"

            For i = 0 To folgeTabellenName.Length - 1

                If DataLayer.DbTableExists(folgeTabellenName(i), connectString, pt, "LC") = True Then
                    whereColumn = New String() {strError}
                    whereValue = New String() {strKeyID}
                    result = DataLayer.DeleteRow(folgeTabellenName(i),
                                                 whereColumn,
                                                 whereValue,
                                                 connectString, Adresse.pt)
                    If result.ErrorMessage.Length Then
                        Return result.ErrorMessage
                    End If

                    'Adressstammdaten, nicht vergessen
                    If folgeTabellenName(i) = "AdrGruppe" Then
                        ' AdrGruppe is cleared a second time, this time by its ID column.
                        whereColumn = New String() {"ID"}
                        whereValue = New String() {strKeyID}
                        result = DataLayer.DeleteRow("AdrGruppe",
                                                     whereColumn,
                                                     whereValue,
                                                     connectString, Adresse.pt)
                    End If

                End If
            Next

            Return ""
        End Function

#End Region

#Region "Rename"

        ''' <summary>
        ''' Moves every reference from oldValue to newValue and returns {message, detail}. Without
        ''' merging, newValue must be free, and the Adresse row itself is renamed at the end. With
        ''' merging, newValue is an existing address that takes over oldValue's references, and the
        ''' old row can be deleted. An error in one table does not stop the loop; only the last
        ''' error is returned.
        ''' </summary>
        Public Shared Function Rename(ByVal newValue As String,
                                      ByVal oldValue As String,
                                      ByVal adressenZusammenführen As Boolean,
                                      ByVal deleteZusammengeführteAdresse As Boolean,
                                      ByVal benutzerID As String,
                                      ByVal connectString As String) As String()

            Dim result As DataLayer.DbOperationResult
            Dim strError As String()
            Dim strFound As String
            Dim sql As String
            Dim i As Integer
            Dim strReference_OLD As String

            strError = New String() {"", ""}
            strError(0) = ""

            ' Both IDs are trimmed first, so surrounding spaces neither make them look non-empty
            ' nor end up in the SQL.
            newValue = newValue.Trim
            oldValue = oldValue.Trim

            If newValue.Length = 0 Or oldValue.Length = 0 Then
                strError(0) = "ID Ziel und/oder Ursprung nicht definiert"
                Return strError
            End If

            ' Only a plain rename checks the target; a merge expects newValue to exist already.
            If adressenZusammenführen = False Then
                'hier auf jeden Fall überprüfen, ob es die ID bereits gibt.

                sql = "SELECT ID FROM Adresse"
                sql &= " WHERE ID='" & SqlText(newValue) & "'"
                strFound = DataLayer.GetSingleStringValue(sql, Nothing, connectString, Adresse.pt, "", Nothing)

                If strFound.Length <> 0 Then
                    strError(0) = "Adresse '" & newValue & "' besteht bereits."
                    Return strError
                End If

            End If

            ' The list with children also updates AdrGruppe, AdresseDok, AdrKontakt, AdrMerkmale
            ' and PendenzPflegeStufen.
            Dim tables() As String = Adresse.GetDependingTables(True)

            For i = 0 To tables.Length - 1

                If DataLayer.DbTableExists(tables(i), connectString, pt, "LC") Then

                    sql = "UPDATE " & tables(i)

                    ' Each table refers to addresses through its own column; tables not named
                    ' here, such as PenAdr or AdrKontakt, use ID. HasReferenzItems uses the same
                    ' mapping, so a new table needs its case in both.
                    Select Case tables(i)
                        Case "Stamm"
                            ' In Stamm, only rows of TYP 'Z' carry an address ID in GRUPPE1.
                            sql &= " SET GRUPPE1='" & SqlText(newValue) & "'"
                            sql &= " WHERE GRUPPE1='" & SqlText(oldValue) & "'"
                            sql &= " AND TYP='Z'"

                        Case "PenRecht",
                             "Inkasso",
                             "PendenzRecht",
                             "InventarBuch",
                             "FibuBuchung",
                             "DokVerteiler",
                             "GwrZuweisung",
                             "sh_Personen",
                             "sh_Einkommen",
                             "sh_FibuImport"
                            'Adressbezug, aber keine Untergruppe
                            sql &= " SET ADRESSID='" & SqlText(newValue) & "'"
                            sql &= " WHERE ADRESSID='" & SqlText(oldValue) & "'"

                        Case "Besitzer", "Baurecht", "PendenzAdrParz"
                            'Adressbezug und Zusatzspalte
                            sql &= " SET ID2='" & SqlText(newValue) & "'"
                            sql &= " WHERE ID2='" & SqlText(oldValue) & "'"

                        Case "Inventar"
                            sql &= " SET LIEFERANT='" & SqlText(newValue) & "'"
                            sql &= " WHERE LIEFERANT='" & SqlText(oldValue) & "'"

                        Case "InventarHist"
                            sql &= " SET KREDITOR='" & SqlText(newValue) & "'"
                            sql &= " WHERE KREDITOR='" & SqlText(oldValue) & "'"

                        Case "Buchung", "BuchRechnung"
                            sql &= " SET DEBITOR='" & SqlText(newValue) & "'"
                            sql &= " WHERE DEBITOR='" & SqlText(oldValue) & "'"

                        Case "KeyInhaber", "SitzTeilnehmer"
                            'Partner
                            sql &= " SET PERSON='" & SqlText(newValue) & "'"
                            sql &= " WHERE PERSON='" & SqlText(oldValue) & "'"

                        Case "AdrGruppe",
                             "AdresseDok",
                             "AdrMerkmale",
                             "PendenzPflegeStufen",
                             "ParzRechte"
                            'Folgetabelle
                            sql &= " SET ADRESSE_ID='" & SqlText(newValue) & "'"
                            sql &= " WHERE ADRESSE_ID='" & SqlText(oldValue) & "'"

                        ' In MyInternCode, only rows of GRUPPE 'VERTEILER' carry an address ID in
                        ' OPTION4.
                        Case "MyInternCode"

                            'mapping von gravis
                            sql &= " SET OPTION4='" & SqlText(newValue) & "'"
                            sql &= " WHERE OPTION4='" & SqlText(oldValue) & "'"
                            sql &= " AND GRUPPE='VERTEILER'"

                        Case Else
                            'Mutterrecord auf die neue KontaktID
                            sql &= " SET ID='" & SqlText(newValue) & "'"
                            sql &= " WHERE ID='" & SqlText(oldValue) & "'"
                    End Select

                    ' SQL-Befehl absetzen
                    result = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)

                    ' A failing table overwrites the previous error, and the loop goes on.
                    If (result.ErrorMessage.Length) Then
                        strError(0) = "Rename: Adress-Referenz konnte in der Tabelle  " & tables(i) & " nicht aktualisiert werden."
                        strError(1) = result.ErrorMessage
                    End If

                    'Pendenzen ZP
                    If tables(i) = "PendenzAdr" Or tables(i) = "PendenzAdrParz" Then

                        ' PendenzAdr and PendenzAdrParz also reference addresses in TOPID.
                        sql = "UPDATE " & tables(i)
                        sql &= " SET TOPID='" & SqlText(newValue) & "'"
                        sql &= " WHERE TOPID='" & SqlText(oldValue) & "'"
                        result = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)

                        If (result.ErrorMessage <> "") Then
                            strError(0) = "Rename: TOPID konnte in der Tabelle  " & tables(i) & " nicht aktualisiert werden."
                            strError(1) = result.ErrorMessage
                        End If

                    End If

                End If

            Next

            'Adressen mit der REFID
            sql = "UPDATE Adresse"
            ' Partners that point to the old ID through REFID are repointed as well.
            sql &= " SET REFID='" & SqlText(newValue) & "'"
            sql &= " WHERE REFID='" & SqlText(oldValue) & "'"
            result = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)

            If (result.ErrorMessage.Length) Then
                strError(0) = "Rename: REFID konnte in der Tabelle  " & cTableName & " nicht aktualisiert werden."
                strError(1) = result.ErrorMessage
            End If




            If adressenZusammenführen = True Then

                ' ADRNREXT2 of the old address, when present, is copied onto the surviving one
                ' before the old row may be deleted.
                Dim tempExterneNrGravis2 As String = Adresse.ExterneNrGravis(oldValue, connectString)

                If tempExterneNrGravis2.Length Then

                    sql = "UPDATE Adresse"
                    sql &= " SET ADRNREXT2='" & SqlText(tempExterneNrGravis2) & "'"
                    sql &= " WHERE ID='" & SqlText(newValue) & "'"
                    result = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)

                    If (result.ErrorMessage.Length) Then
                        strError(0) = "Rename: ADRNREXT2 konnte in der Tabelle  " & cTableName & " nicht aktualisiert werden."
                        strError(1) = result.ErrorMessage
                    End If

                End If

                If deleteZusammengeführteAdresse Then

                    ' After the references have moved, the old row is deleted only if
                    ' HasReferenzItems finds none left; otherwise it stays, without an error.
                    strReference_OLD = Adresse.HasReferenzItems(oldValue,
                                                               connectString,
                                                               Nothing)
                    If strReference_OLD.Length = 0 Then

                        'Adresseneintrag löschen
                        sql = "DELETE FROM Adresse"
                        sql &= " WHERE ID='" & SqlText(oldValue) & "'"
                        result = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)

                        If (result.ErrorMessage.Length) Then
                            strError(0) = oldValue & " konnte in der Tabelle  " & cTableName & " nicht gelöscht werden."
                            strError(1) = result.ErrorMessage
                        End If

                    End If

                End If

            Else

                'Subjekt-Attribut gleich beim Stammcode einfüllen und nicht einen neuen Datensatz anlegen
                sql = "UPDATE Adresse"
                ' Without merging, the row's own ID is changed last, after the references were
                ' updated.
                sql &= " SET ID='" & SqlText(newValue) & "'"
                sql &= " WHERE ID='" & SqlText(oldValue) & "'"
                result = DataLayer.ExecuteSqlCommand(sql, connectString, Adresse.pt)

                If (result.ErrorMessage.Length) Then
                    strError(0) = "Rename: ID konnte in der Tabelle  " & cTableName & " nicht aktualisiert werden."
                    strError(1) = result.ErrorMessage
                End If

            End If

            Return strError

        End Function

#End Region

#Region "HasReferenzItems"

        ''' <summary>
        ''' Returns the name of the first table from GetDependingTables(False) that still references
        ''' strID, or an empty string. Tables listed in pExcludeTableName, and tables
        ''' DataLayer.DbTableExists rejects, are skipped. A row counts as a reference when the LC
        ''' value read back is non-empty.
        ''' </summary>
        Public Shared ReadOnly Property HasReferenzItems(ByVal strID As String,
                                                        ByVal connectString As String,
                                                        Optional ByVal pExcludeTableName() As String = Nothing) As String
            Get
                Dim intRecordLevel2 As Integer
                Dim arySubWhereTable As String() = Adresse.GetDependingTables(False)

                For intRecordLevel2 = 0 To arySubWhereTable.Length - 1

                    Dim boolExclude As Boolean = False
                    If Not pExcludeTableName Is Nothing Then
                        For j As Integer = 0 To pExcludeTableName.Length - 1
                            If arySubWhereTable(intRecordLevel2) = pExcludeTableName(j) Then
                                boolExclude = True
                                Exit For
                            End If
                        Next
                    End If
                    If boolExclude Then
                        Continue For
                    End If

                    Dim result As String
                    Dim sql As String

                    If DataLayer.DbTableExists(arySubWhereTable(intRecordLevel2), connectString, pt, "LC") Then

                        sql = "SELECT LC FROM " & arySubWhereTable(intRecordLevel2)

                        ' Column mapping as in Rename. AdrGruppe has a case here although the list
                        ' without children does not contain it; ParzRechte is in that list.
                        Select Case arySubWhereTable(intRecordLevel2)
                            Case "Stamm"
                                sql &= " WHERE GRUPPE1='" & SqlText(strID) & "'"
                                sql &= " AND TYP='Z'"

                            Case "Besitzer",
                                 "Baurecht",
                                 "PendenzAdrParz"

                                sql &= " WHERE ID2='" & SqlText(strID) & "'"

                            Case "PenRecht",
                                 "Inkasso",
                                 "PendenzRecht",
                                 "InventarBuch",
                                 "FibuBuchung",
                                 "DokVerteiler",
                                 "GwrZuweisung",
                                 "sh_Personen",
                                 "sh_Einkommen",
                                 "sh_FibuImport"

                                sql &= " WHERE ADRESSID='" & SqlText(strID) & "'"

                            Case "KeyInhaber", "SitzTeilnehmer"

                                sql &= " WHERE PERSON='" & SqlText(strID) & "'"
                            Case "Inventar"
                                sql &= " WHERE LIEFERANT='" & SqlText(strID) & "'"
                            Case "InventarHist"
                                sql &= " WHERE KREDITOR='" & SqlText(strID) & "'"
                            Case "Buchung", "BuchRechnung"
                                sql &= " Where DEBITOR='" & SqlText(strID) & "'"

                            Case "AdrGruppe", "ParzRechte"
                                sql &= " WHERE ADRESSE_ID='" & SqlText(strID) & "'"

                            Case "MyInternCode"
                                sql &= " WHERE OPTION4='" & SqlText(strID) & "'"
                                sql &= " AND GRUPPE='VERTEILER'"

                            Case Else

                                sql &= " WHERE ID='" & SqlText(strID) & "'"

                        End Select

                        result = DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
                        If result.Length <> 0 Then
                            Return arySubWhereTable(intRecordLevel2)
                        ElseIf arySubWhereTable(intRecordLevel2) = "PendenzAdr" Or arySubWhereTable(intRecordLevel2) = "PendenzAdrParz" Then
                            sql = "Select LC From " & arySubWhereTable(intRecordLevel2)
                            sql &= " Where TOPID='" & SqlText(strID) & "'"
                            result = DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
                            If result.Length <> 0 Then
                                Return arySubWhereTable(intRecordLevel2)
                            End If
                        End If

                    End If
                Next
                Return ""

            End Get
        End Property


#End Region

#Region "GetDependingTables"


        ''' <summary>
        ''' Tables that hold address references: 25 entries, or 30 with the child tables. Adding a
        ''' table means enlarging both array sizes and adding its column case in Rename and
        ''' HasReferenzItems.
        ''' </summary>
        Public Shared Function GetDependingTables(ByVal includeChildren As Boolean) As String()

            ' Upper bound 24 gives 25 entries; upper bound 29 below gives 30.
            Dim RET(24) As String

            If includeChildren Then
                ReDim RET(29)
            End If

            ' The order decides which table HasReferenzItems reports first and the order in which
            ' Rename updates the tables.
            RET(0) = "Stamm"
            RET(1) = "Besitzer"
            RET(2) = "Baurecht"
            RET(3) = "ParzRechte"

            RET(4) = "PenAdr"
            RET(5) = "PenEins"
            RET(6) = "PenRecht"
            RET(7) = "PenVern"

            RET(8) = "GwrZuweisung"

            RET(9) = "PendenzAdr"
            RET(10) = "PendenzAdrParz"
            RET(11) = "PendenzRecht"
            RET(12) = "PendenzVern"

            RET(13) = "KeyInhaber"
            RET(14) = "Buchung"
            RET(15) = "BuchRechnung"
            RET(16) = "FibuBuchung"
            RET(17) = "DokVerteiler"

            RET(18) = "sh_Personen"
            RET(19) = "sh_Einkommen"
            RET(20) = "sh_FibuImport"

            RET(21) = "MyInternCode"
            RET(22) = "Inventar"
            RET(23) = "InventarBuch"
            RET(24) = "InventarHist"

            ' The child tables come last and only with includeChildren; Rename includes them,
            ' HasReferenzItems does not.
            If includeChildren Then
                RET(25) = "AdrGruppe"
                RET(26) = "AdresseDok"
                RET(27) = "AdrKontakt"
                RET(28) = "AdrMerkmale"
                RET(29) = "PendenzPflegeStufen"
            End If

            Return RET

        End Function

#End Region

#Region "CheckAndDeleteDoppelteAdresseWindowsClient"

        ''' <summary>
        ''' Cleans up other addresses that have the same external subject number (ADRNREXT) as
        ''' pData.AdressID. A candidate without references is deleted. A candidate with references
        ''' is merged into pData.AdressID through Rename when its VERSICHERTENNR, its AHVNR or its
        ''' name data match pData. The first failing delete or merge stops the loop and returns its
        ''' message; otherwise the result is an empty string.
        ''' </summary>
        Public Shared Function CheckAndDeleteDoppelteAdresseWindowsClient(ByVal pData As Adresse.KontaktData,
                                                                           ByVal pUserLogin As String,
                                                                           ByVal connectString As String) As String

            Dim strError As String = ""
            Dim sql As String
            Dim dtDoppelteAdresse As DataTable
            Dim drDoppelteAdresse As DataRow

            ' Without a subject number there is nothing to compare, so an empty string is returned
            ' at once.
            If Format.ToString(pData.SubjektID).Length = 0 Then
                Return strError
            End If

            sql = "Select ID, BEZ1, ADRNREXT, ADRNREXT2, NACHNAME, RUFNAME,"
            sql &= " VORNAME, PLZ, GEBDATUM, VERSICHERTENNR, AHVNR"
            sql &= " FROM Adresse"
            sql &= " WHERE ADRNREXT='" & SqlText(pData.SubjektID) & "'"
            ' The surviving address itself is excluded from the candidates.
            sql &= " And ID<>'" & SqlText(pData.AdressID) & "'"

            dtDoppelteAdresse = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)

            If Not dtDoppelteAdresse Is Nothing Then

                For Each drDoppelteAdresse In dtDoppelteAdresse.Rows

                    'Doppelte Adressen aussortieren, die keine Referenzen aufweisen
                    Dim doppelteAdresse_ID As String = Format.ToString(drDoppelteAdresse(DefTbl.ID))
                    Dim doppelteAdresse_Referenz As String = Adresse.HasReferenzItems(doppelteAdresse_ID,
                                                                                      connectString,
                                                                                      Nothing)
                    If doppelteAdresse_Referenz.Length = 0 Then
                        ' Delete is called with its reference check switched on.
                        Dim aryErrRes As String() = Delete(doppelteAdresse_ID, connectString, True)
                        If aryErrRes(0).Length Then
                            strError = "Datensatz " & doppelteAdresse_ID & " konnte nicht gelöscht werden."
                            Exit For
                        End If
                        Continue For
                    End If

                    Dim doppelteAdresse_VersichertenNr As String
                    Dim doppelteAdresse_AHVNr As String
                    Dim doppelteAdresse_NACHNAME As String
                    Dim doppelteAdresse_RUFNAME As String
                    Dim anzeigeAnmeldeID As String = ""
                    Dim anderesSubjektID As String
                    ' VERSICHERTENNR is read through DefTbl.AHVNR_NEU, which names that column; an
                    ' empty RUFNAME falls back to VORNAME.
                    doppelteAdresse_VersichertenNr = Format.ToString(drDoppelteAdresse(DefTbl.AHVNR_NEU))
                    doppelteAdresse_AHVNr = Format.ToString(drDoppelteAdresse(DefTbl.AHVNR))
                    doppelteAdresse_NACHNAME = Format.ToString(drDoppelteAdresse(DefTbl.NACHNAME))
                    doppelteAdresse_RUFNAME = Format.ToString(drDoppelteAdresse(DefTbl.RUFNAME))
                    If doppelteAdresse_RUFNAME.Length = 0 Then
                        doppelteAdresse_RUFNAME = Format.ToString(drDoppelteAdresse(DefTbl.VORNAMEN))
                    End If

                    'Identifikation anhand AHV-Nummer, Versichertennummer, Nachname/Vorname, Adresse, Geburtsdatum

                    'Als erstes soll das Flag grundsätzlich auf False ("") gestellt werden, ansonsten würde ein weiteres Mal versucht werden 2 Datensätze zusammen zu legen. 
                    anzeigeAnmeldeID = ""

                    'Anhand der Versichertennummer oder AHV Nummer identifizieren
                    If pData.VersichertenNr.Length <> 0 And doppelteAdresse_VersichertenNr.Length <> 0 Then
                        If pData.VersichertenNr = doppelteAdresse_VersichertenNr Then
                            'Die neuen Versicherten Nummern entsprechen sich aber nur die Nummer!! 
                            '756 3333 4444 55 ist vom Aufbau her genau gleich als bloss die Nummer                                
                            anzeigeAnmeldeID = doppelteAdresse_ID
                        End If
                    End If

                    ' The AHVNR values are compared only when the new number gave no match;
                    ' equality of the texts decides.
                    If anzeigeAnmeldeID.Length = 0 And pData.AhvNr.Length <> 0 And Not doppelteAdresse_AHVNr.Length = 0 Then
                        If pData.AhvNr = doppelteAdresse_AHVNr Then
                            anzeigeAnmeldeID = doppelteAdresse_ID
                        End If
                    End If


                    'Anhand des Vorname + Namens identifizieren
                    If anzeigeAnmeldeID.Length = 0 Then
                        ' A candidate with no name parts is matched by a BEZ1 equal to pData.Name
                        ' together with an equal PLZ. Otherwise pData's "Vorname Name" must equal
                        ' the candidate's "Rufname Nachname", and the birth dates must match as
                        ' text.
                        If doppelteAdresse_NACHNAME.Length = 0 And doppelteAdresse_RUFNAME.Length = 0 Then
                            'Versuchen anhand der Adresse zu ermitteln
                            anderesSubjektID = Format.ToString(drDoppelteAdresse("BEZ1"))
                            Dim doppelteAdresse_PLZ As String = Format.ToString(drDoppelteAdresse(DefTbl.PLZ))
                            If anderesSubjektID.Length <> 0 And doppelteAdresse_PLZ.Length <> 0 Then
                                If pData.Name = anderesSubjektID And pData.PLZ = doppelteAdresse_PLZ Then
                                    anzeigeAnmeldeID = doppelteAdresse_ID
                                End If
                            End If
                        Else
                            'Versuchen über Vorname + Name abzugleichen
                            Dim name As String = pData.Vorname & " " & pData.Name
                            Dim anzeigeName As String = doppelteAdresse_RUFNAME & " " & doppelteAdresse_NACHNAME
                            Dim doppelteAdresse_GEBDATUM As String = Format.ToString(drDoppelteAdresse(DefTbl.GEBDATUM))
                            If anzeigeName.Length <> 0 And doppelteAdresse_GEBDATUM.Length <> 0 Then
                                If name = anzeigeName And pData.Geburtsdatum = doppelteAdresse_GEBDATUM Then
                                    anzeigeAnmeldeID = doppelteAdresse_ID
                                End If
                            End If
                        End If
                    End If

                    'Adresse nun umteilen
                    If anzeigeAnmeldeID.Length Then
                        ' Rename merges the candidate into pData.AdressID and deletes it when no
                        ' references remain on it.
                        Dim aryErrorRename As String() = Adresse.Rename(pData.AdressID,
                                                                 anzeigeAnmeldeID,
                                                                 True,
                                                                 True,
                                                                 pUserLogin,
                                                                 connectString)
                        If aryErrorRename(0).Length Then
                            strError = "Datensatz " & doppelteAdresse_ID & " konnte nicht umgeteilt werden."
                            Exit For
                        End If
                    End If

                Next

            End If

            Return strError

        End Function


#End Region

#Region "Import"

        ''' <summary>
        ''' Loads ADRNREXT, VERSICHERTENNR and ID of all addresses, those with LC 'J' included, as
        ''' the lookup table for KontaktID.
        ''' </summary>
        Public Shared Function GetItemsImport(ByVal connectString As String) As DataTable
            Dim RET As DataTable
            Dim sql As String

            sql = "SELECT ADRNREXT, VERSICHERTENNR, ID"
            sql &= " FROM Adresse"
            RET = DataLayer.GetData(sql, Nothing, connectString, Adresse.pt, "", Nothing)

            Return RET

        End Function

        ''' <summary>
        ''' Finds an ID in the table from GetItemsImport without a database query. With a
        ''' VersichertenNr only that column is searched, otherwise ADRNREXT; exactly one matching
        ''' row returns its ID, and none or several return an empty string.
        ''' </summary>
        Public Shared ReadOnly Property KontaktID(ByVal pExterneSubjektID As String,
                                                  ByVal pVersichertenNr As String,
                                                  ByVal dt As DataTable) As String
            Get
                Dim rows() As DataRow
                Dim result As String

                result = ""

                If pVersichertenNr.Length = 0 Then
                    result = DefTbl.ADRNREXT & "='" & SqlText(pExterneSubjektID) & "'"
                Else
                    result = DefTbl.AHVNR_NEU & "='" & SqlText(pVersichertenNr) & "'"
                End If

                ' DataTable.Select uses the same doubled-quote escaping as SQL, so SqlText also
                ' protects this in-memory filter.
                rows = dt.Select(result)
                If rows.Length = 1 Then
                    Return Format.ToString(rows(0)(DefTbl.ID))
                End If

                Return ""

            End Get
        End Property


#End Region


    End Class


End Namespace
