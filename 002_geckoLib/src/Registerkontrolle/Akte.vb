' Shared helpers read and write case records (Akte) keyed by ID, ZNR and BEREICH, together with
' their journal entries (AkteJour) and routing steps (AkteFlow). Title, DescriptionID and
' GruppenBezeichnung turn module and group codes into German display text. Title calls into other
' modules for this, and the other two use only fixed mappings. The writers normalize input first:
' an empty ZNR becomes "00", blank text becomes "-", and DATSORT is derived from the date text.
' They then use RecIsAdded to choose between RecEdit and RecAdd and return a message string;
' DeleteFlowTo treats a non-empty string as failure. The nested Item, ItemsCollection and Items
' classes load journal or routing rows through Items.Read, which takes its table and default order
' from KindOfView. GetJournalItems and GetAktenumlauf build quote-escaped filters for Read and
' copy the loaded rows into fresh items.
#Region "Imports"

Imports System.Data
Imports System.Data.SqlClient
Imports System.Math

Imports gecko.lib.Data
Imports gecko.lib.Data.Db
Imports gecko.lib.Runtime

#End Region

Namespace Registerkontrolle
''' <summary>
''' Every member shown is Shared, so callers use these helpers without creating an instance.
''' </summary>
Public Class Akte

#Region "Attributes"

#End Region

#Region "Constructors"

#End Region

#Region "Properties"
    ''' <summary>
    ''' Dispatches on modulID to that module's own Bezeichnung lookup. pFallBereichID is passed only
    ''' for PEKO and RAPP, and areaID only for ANBU. An unknown modulID returns an empty string.
    ''' </summary>
    Public Shared ReadOnly Property Title(modulID As String, pFallID As String, pFallZNR As String, pFallBereichID As String, areaID As String, connectString As String) As String
        Get
            Dim result As String = ""
            If modulID = "BAKO" Then
                result = gecko.lib.Bau.Dossier.Bezeichnung(pFallID, pFallZNR, connectString)
            ElseIf modulID = "PEKO" Then
                result = gecko.lib.Registerkontrolle.Geschäft.Bezeichnung(pFallID, pFallZNR, pFallBereichID, connectString)
            ElseIf modulID = "QMS" Then
                result = gecko.lib.Karteien.Handbuch.Bezeichnung(pFallID, connectString)
            ElseIf modulID = "ANBU" Then
                result = gecko.lib.Inventar.Anlage.Bezeichnung(pFallID, pFallZNR, areaID, connectString)
            ElseIf modulID = "RAPP" Then
                result = gecko.lib.Karteien.Auftrag.Bezeichnung(pFallID, pFallBereichID, connectString)
            ElseIf modulID = "RES" Then
                ' RES does not look up a name. It asks for the invoice's current status and maps
                ' that status to fixed text.
                Dim rawStatus As String = gecko.lib.Basis.Rechnung.CurrentStatus(pFallID, connectString)
                ' Only status "A" changes the text. "0" and every other value, including an empty
                ' status, give "Rechnung".
                If rawStatus = "0" Then
                    result = "Rechnung"
                ElseIf rawStatus = "A" Then
                    result = "Beleg zugunsten einer Sammelrechnung aufgehoben"
                Else
                    result = "Rechnung"
                End If

            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Each key has its single quotes doubled so the value stays inside its SQL literal; for
    ''' example, an ID of 12'A is sent as '12''A'.
    ''' </summary>
    Public Shared ReadOnly Property IsExisting(akteBereichID As String, akteID As String, akteZNR As String, connectString As String) As Boolean
        Get
            Dim isExist As Boolean = False
            Dim columns As String = "Select LC From Akte"
            columns = columns & " Where BEREICH='" & Replace(akteBereichID, "'", "''") & "'"
            columns = columns & " And ID='" & Replace(akteID, "'", "''") & "'"
            columns = columns & " And ZNR='" & Replace(akteZNR, "'", "''") & "'"
            ' Any returned row counts as existing. A Nothing list is treated the same as an empty
            ' one, giving False.
            Dim vDataList As ArrayList = LoadDataArray(columns, connectString)
            If vDataList IsNot Nothing Then
                If vDataList.Count <> 0 Then
                    isExist = True
                End If
            End If
            Return isExist
        End Get
    End Property

    ''' <summary>
    ''' Prefixes the raw id with a short group tag for display. Modules other than BAKO and PEKO,
    ''' and PEKO groups not listed below, return id unchanged. Example: ("PEKO", "ALIK", "315")
    ''' gives "ALBV 315"; ("BAKO", any group, "12") gives "BG 12".
    ''' </summary>
    Public Shared ReadOnly Property DescriptionID(ByVal modulID As String, ByVal bereichID As String, ByVal id As String) As String
        Get
            Dim result As String = id
            If modulID = "BAKO" Then
                result = "BG " & id
            ElseIf modulID = "PEKO" Then
                ' MBH groups get the same WSH tag as WSH itself.
                If bereichID = gecko.lib.Registerkontrolle.Akte.Gruppe.sh_WSH Or bereichID = gecko.lib.Registerkontrolle.Akte.Gruppe.sh_MUBE Then
                    result = "WSH " & id
                ElseIf bereichID = gecko.lib.Registerkontrolle.Akte.Gruppe.sh_ALBV Or bereichID = gecko.lib.Registerkontrolle.Akte.Gruppe.Alimenten Or bereichID = gecko.lib.Registerkontrolle.Akte.Gruppe.AlimentenInkasso Then
                    result = "ALBV " & id
                ElseIf bereichID = gecko.lib.Registerkontrolle.Akte.Gruppe.Baugesuch Or bereichID = gecko.lib.Registerkontrolle.Akte.Gruppe.BauAbklärung Or bereichID = gecko.lib.Registerkontrolle.Akte.Gruppe.BauÜberprüfung Then
                    result = "BG " & id
                ElseIf bereichID = gecko.lib.Registerkontrolle.Akte.Gruppe.Todesfall Then
                    result = "TO " & id
                ElseIf bereichID = gecko.lib.Registerkontrolle.Akte.Gruppe.Grabkonzession Then
                    result = "FR " & id
                ElseIf bereichID = gecko.lib.Registerkontrolle.Akte.Gruppe.GGS Then
                    result = "GGSt " & id
                ElseIf bereichID = gecko.lib.Registerkontrolle.Akte.Gruppe.Handänderung Then
                    result = "HSt " & id
                ElseIf bereichID = gecko.lib.Registerkontrolle.Akte.Gruppe.AHV Then
                    result = "AHV " & id
                End If
            End If

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Maps a BEREICH code to its German label: singular by default, plural when pUsePlural is set.
    ''' An unknown code returns an empty string; this includes GEB, RR and EVENT from Gruppe, which
    ''' have no branch here.
    ''' </summary>
    Public Shared ReadOnly Property GruppenBezeichnung(bereichID As String, Optional pUsePlural As Boolean = False, Optional pUseLongDescription As Boolean = False) As String
        Get
            Dim result As String = ""
            If bereichID = "AL" Then
                result = "Stellensuche"
                If pUsePlural = True Then result = "Stellensuchende"
            ElseIf bereichID = "EB" Or bereichID = "EB2" Then
                result = "Einbürgerung"
                If pUsePlural = True Then result = "Einbürgerungen"
            ElseIf bereichID = "EF" Then
                result = "Erbschaft"
                If pUsePlural = True Then result = "Erbschaften"
            ElseIf bereichID = "GGS" Then
                result = "Grundstückgewinnsteuer"
                If pUsePlural = True Then result = "Grundstückgewinnsteuern"
            ElseIf bereichID = "NVS" Then
                result = "Nachträgliche Vermögenssteuer"
                If pUsePlural = True Then result = "Nachträgliche Vermögenssteuern"
            ElseIf bereichID = "HSV" Then
                result = "Handänderung"
                If pUsePlural = True Then result = "Handänderungen"
            ElseIf bereichID = "VM" Then
                result = "Vormundschaft"
                If pUsePlural = True Then result = "Vormundschaften"
            ElseIf bereichID = "PP" Then
                result = "Pflegekind"
                If pUsePlural = True Then result = "Pflegekinder"
            ElseIf bereichID = "LE" Then
                result = "Legislative"
                If pUsePlural = True Then result = "Geschäfte Legislative"
            ElseIf bereichID = "WSH" Then
                ' pUseLongDescription only matters for WSH; every other code ignores it. Example:
                ' WSH with plural and without the long description stays "WSH".
                If pUseLongDescription Then
                    result = "Wirtschaftliche Sozialhilfe"
                    If pUsePlural Then result = "Wirtschaftliche Sozialhilfen"
                Else
                    result = "WSH"
                    If pUsePlural Then result = "WSH"
                End If
            ElseIf bereichID = "ALBV" Then
                result = "Alimentenbevorschussung"
                If pUsePlural = True Then result = "Alimentenbevorschussungen"
            ElseIf bereichID = "MBH" Then
                result = "Mutterschaftsbeihilfe"
                If pUsePlural = True Then result = "Mutterschaftsbeihilfen"
            ElseIf bereichID = "ALIK" Then
                result = "Alimenteninkasso"
                If pUsePlural = True Then result = "Alimenteninkasso"
            ElseIf bereichID = "KKP" Then
                result = "Krankenkassenprämie"
                If pUsePlural = True Then result = "Krankenkassenprämien"
            ElseIf bereichID = "ALI" Then
                result = "Alimente"
                If pUsePlural = True Then result = "Alimenten"
            ElseIf bereichID = "PF" Then
                result = "Pflegefinanzierung Heim"
                If pUsePlural = True Then result = "Pflegefinanzierungen Heim"
            ElseIf bereichID = "PFS" Then
                result = "Pflegefinanzierung Spitex"
                If pUsePlural = True Then result = "Pflegefinanzierungen Spitex"
            ElseIf bereichID = "PFH" Then
                result = "Pflegefinanzierung Sonstiges"
                If pUsePlural = True Then result = "Pflegefinanzierungen Sonstiges"
            ElseIf bereichID = "STI" Then
                result = "Stiftungsaufsicht"
                If pUsePlural = True Then result = "Stiftungsaufsichten"
            ElseIf bereichID = "VMM" Then
                result = "Gefährdungsmeldung"
                If pUsePlural = True Then result = "Gefährdungsmeldungen"
            ElseIf bereichID = "BG" Then
                result = "Baugesuch"
                If pUsePlural = True Then result = "Baugesuche"
            ElseIf bereichID = "BGA" Then
                result = "Bauliche Abklärung"
                If pUsePlural = True Then result = "Bauliche Abklärungen"
            ElseIf bereichID = "BGP" Then
                result = "Bauliche Überprüfung"
                If pUsePlural = True Then result = "Bauliche Überprüfungen"
            ElseIf bereichID = "KR" Then
                result = "Revisionsgesuch"
                If pUsePlural = True Then result = "Revisionsgesuche"
            ElseIf bereichID = "GV" Then
                result = "Schatzungsbegehren Geb-Versicherung"
                If pUsePlural = True Then result = "Schatzungsbegehren Geb-Versicherung"
            ElseIf bereichID = "IB" Then
                result = "Betreibung"
                If pUsePlural = True Then result = "Betreibungen"
            ElseIf bereichID = "IK" Then
                result = "Betreibung im Konkursverfahren"
                If pUsePlural = True Then result = "Betreibungen im Konkursverfahren"
            ElseIf bereichID = "VS" Then
                result = "Verlustschein"
                If pUsePlural = True Then result = "Verlustscheine"
            ElseIf bereichID = "PV" Then
                result = "Prämienverbilligung"
                If pUsePlural = True Then result = "Prämienverbilligungen"
            ElseIf bereichID = "EX" Then
                result = "Geschäft Exekutive"
                If pUsePlural = True Then result = "Geschäfte Exekutive"
            ElseIf bereichID = "RC" Then
                result = "Abteilungsgeschäft"
                If pUsePlural = True Then result = "Abteilungsgeschäfte"
            ElseIf bereichID = "DE" Then
                result = "Depoteinlage"
                If pUsePlural = True Then result = "Depoteinlagen"
            ElseIf bereichID = "QM" Then
                result = "Qualitätsmeldung"
                If pUsePlural = True Then result = "Qualitätsmeldungen"
            ElseIf bereichID = "WA" Then
                result = "Wochenaufenthalter"
                If pUsePlural = True Then result = "Wochenaufenthalter"
            ElseIf bereichID = "EWK" Then
                result = "Antrag (ID, Pass)"
                If pUsePlural = True Then result = "Anträge (ID, Pass)"
            ElseIf bereichID = "EWD" Then
                result = "Mutation EWK"
                If pUsePlural = True Then result = "Mutationen EWK"
            ElseIf bereichID = "BE" Then
                result = "Öffentl. Beschaffung"
                If pUsePlural = True Then result = "Öffentl. Beschaffungen"
            ElseIf bereichID = "AHV" Then
                result = "AHV Gesuch"
                If pUsePlural = True Then result = "AHV Gesuche"
            ElseIf bereichID = "UV" Then
                result = "Unterhaltsvereinbarung"
                If pUsePlural = True Then result = "Unterhaltsvereinbarungen"
            ElseIf bereichID = "FR" Then
                result = "Grabkonzession"
                If pUsePlural = True Then result = "Grabkonzessionen"
            ElseIf bereichID = "TO" Then
                result = "Todesfall"
                If pUsePlural = True Then result = "Todesfälle"
            ElseIf bereichID = "DOK" Then
                result = "Dokument"
                If pUsePlural = True Then result = "Dokumente"
            ElseIf bereichID = "OBJ" Then
                result = "Anlage"
                If pUsePlural = True Then result = "Anlagen"
            ElseIf bereichID = "PRJ" Then
                result = "Projekt"
                If pUsePlural = True Then result = "Projekte"
            End If

            Return result
        End Get
    End Property

#End Region

#Region "Methods (public)"
    ''' <summary>
    ''' Requests a fresh KONTO value from GetNewID. The table name passed is Pendenz, or PenKopf
    ''' when the module is BAKO.
    ''' </summary>
    Public Shared ReadOnly Property NewKontoNr(ByVal modulID As String, ByVal connectString As String) As String
        Get
            Dim result As String
            Dim myDDN As String = "Pendenz"
            If modulID = "BAKO" Then
                myDDN = "PenKopf"
            End If
            result = GetNewID(myDDN, "KONTO", connectString, 0)
            Return result
        End Get
    End Property

	''' <summary>
	''' Returns SQL text only; the caller executes it. Rows are ordered by DATSORT, which
	''' AddJournalEintrag derives from DATUM. ID is trimmed before quoting but ZNR and BEREICH are
	''' not, so those must be passed without padding spaces.
	''' </summary>
	Public Shared Function Sql_Journal(ByVal vKeyID As String, ByVal vKeyZNR As String, ByVal vBereichID As String) As String
		Dim result As String = "Select DATUM, NOTIZ From AkteJour"
		result = result & " Where ID='" & Replace(vKeyID.Trim, "'", "''") & "'"
		' An empty ZNR drops the ZNR condition, so entries of every ZNR under that ID and BEREICH
		' are listed.
		If vKeyZNR.Length <> 0 Then
			result = result & " And ZNR='" & Replace(vKeyZNR, "'", "''") & "'"
		End If
		result = result & " And BEREICH='" & Replace(vBereichID, "'", "''") & "'"
		result = result & " Order By DATSORT"
		Return result
	End Function

	''' <summary>
	''' Carries one Akte row as strings between LoadEigenschaften and UpdateAkte. Eingang, FristBis
	''' and ErledigtAm correspond to the columns DATUM, DATUM2 and DATUM3.
	''' </summary>
	Public Structure pEigenschaften
		Dim AktenID As String
		Dim AktenZNR As String
		Dim AktenBereich As String
		Dim Bezeichnung As String
		Dim RegNr As String
		Dim RegOrt As String
		Dim GeNr As String
		Dim BesitzerAktuell As String
		Dim Eingang As String
		Dim FristBis As String
		Dim ErledigtAm As String

		Dim Gruppe As String
		Dim Status As String
	End Structure

    ''' <summary>
    ''' Holds the BEREICH codes used by DescriptionID and stored in the Akte tables. Dummy exists
    ''' because a VB Structure must declare at least one instance member alongside its constants.
    ''' </summary>
    Public Structure Gruppe
        Public Dummy As String
#Region "Sozialhilfe"
        Public Const sh_WSH As String = "WSH"
        Public Const sh_ALBV As String = "ALBV"
        Public Const sh_MUBE As String = "MBH"
        Public Const AlimentenInkasso As String = "ALIK"
        Public Const Krankenkassenprämien As String = "KKP"

#End Region
#Region "Soziale Sicherheit"
        Public Const Alimenten As String = "ALI"
        Public Const Vormundschaft As String = "VM"
        Public Const Gefährdungsmeldung As String = "VMM"
        Public Const Unterhaltsvereinbarung As String = "UV"
        Public Const Pflegeplätze As String = "PP"
        Public Const PflegefinanzierungHeim As String = "PF"
        Public Const PflegefinanzierungSpitex As String = "PFS"
        Public Const PflegefinanzierungHaus As String = "PFH"
        Public Const Einbürgerung1 As String = "EB"
        Public Const Einbürgerung2 As String = "EB2"
        Public Const Stellensuche As String = "AL"
        Public Const Handänderung As String = "HSV"
        Public Const GGS As String = "GGS"
        Public Const NVS As String = "NVS"
        Public Const Prämienverbilligung As String = "PV"
        Public Const Exekutive As String = "EX"
        Public Const Ressortgeschäfte As String = "RC"

#End Region
#Region "Wirtschaft"
        Public Const Qualitätsmeldung As String = "QM"
        Public Const Wochenaufenthalter As String = "WA"
        Public Const EWK_Anträge As String = "EWK"
        Public Const EWK_Mutationen As String = "EWD"
        Public Const AHV As String = "AHV"
        Public Const Beschaffung As String = "BE"
#End Region
#Region "Kultur und Tourismus"
        Public Const Todesfall As String = "TO"
        Public Const Grabkonzession As String = "FR"
        Public Const Erbschaft As String = "EF"
        Public Const Depoteinlage As String = "DE"
        Public Const Legislative As String = "LE"
        Public Const Stiftungen As String = "STI"
#End Region
#Region "Baubewilligungen"
        Public Const Revisionsgesuche As String = "KR"
        Public Const Schatzungsbegehren As String = "GV"
        Public Const Betreibung1 As String = "IB"
        Public Const Konkurs As String = "IK"
        Public Const Verlustschein As String = "VS"

        Public Const Baugesuch As String = "BG"
        Public Const BauAbklärung As String = "BGA"
        Public Const BauÜberprüfung As String = "BGP"
#End Region
#Region "Andere"
        Public Const Projekt As String = "PRJ"
        Public Const Dokument As String = "DOK"
        Public Const Anlage As String = "OBJ"
        Public Const Gebäude As String = "GEB"
        Public Const Raumreservation As String = "RR"
        Public Const Veranstaltung As String = "EVENT"
#End Region

    End Structure

    ''' <summary>
    ''' Chooses the table in Item and Items: Journal maps to AkteJour, Umlauf to AkteFlow, and Akten
    ''' to Akte. It also decides the default order in Items.Read.
    ''' </summary>
    Public Enum KindOfView
        Akten
        Journal
        Umlauf
    End Enum

    ''' <summary>
    ''' When no row matches, returns the trimmed keys with every other field empty. The result alone
    ''' therefore cannot tell a missing Akte from an empty one; IsExisting answers that instead.
    ''' </summary>
    Public Shared Function LoadEigenschaften(ByVal vAkteID As String, ByVal vAkteZNR As String, ByVal vBereichID As String, ByVal connectString As String) As pEigenschaften
		Dim result As New pEigenschaften
		Dim commandtext As String
		Dim vRow As DataRow

		result.AktenID = vAkteID.Trim
		result.AktenZNR = vAkteZNR.Trim
		result.AktenBereich = vBereichID.Trim
		result.Bezeichnung = ""
		result.RegNr = ""
		result.RegOrt = ""
		result.GeNr = ""
		result.BesitzerAktuell = ""
		result.Eingang = ""
		result.FristBis = ""
		result.ErledigtAm = ""

		result.Gruppe = ""
		result.Status = ""

		commandtext = "Select BEZ, GRUPPE, DATUM, DATUM2, DATUM3,"
		commandtext = commandtext & " REGNR, REGORT, GENR, STATUS"
		commandtext = commandtext & " From Akte"
		commandtext = commandtext & " Where ID='" & Replace(vAkteID.Trim, "'", "''") & "'"
		' The emptiness test uses the untrimmed ZNR. A ZNR of only spaces therefore adds a ZNR=''
		' condition instead of dropping it.
		If vAkteZNR.Length <> 0 Then
			commandtext = commandtext & " And ZNR='" & Replace(vAkteZNR.Trim, "'", "''") & "'"
		End If
		commandtext = commandtext & " And BEREICH='" & Replace(vBereichID.Trim, "'", "''") & "'"

		' Only BEZ, GRUPPE, the three dates, REGNR, REGORT, GENR and STATUS are read.
		' BesitzerAktuell is not loaded and stays empty.
		vRow = GetDataRow(commandtext, connectString, ConnectionType.Missing)
		If vRow IsNot Nothing Then
			result.Bezeichnung = gecko.lib.Runtime.Check.IsVar(vRow.Item("BEZ"))
			result.Gruppe = gecko.lib.Runtime.Check.IsVar(vRow.Item("GRUPPE"))
			result.Eingang = gecko.lib.Runtime.Check.IsVar(vRow.Item("DATUM"))
			result.FristBis = gecko.lib.Runtime.Check.IsVar(vRow.Item("DATUM2"))
			result.ErledigtAm = gecko.lib.Runtime.Check.IsVar(vRow.Item("DATUM3"))
			result.RegNr = gecko.lib.Runtime.Check.IsVar(vRow.Item("REGNR"))
			result.RegOrt = gecko.lib.Runtime.Check.IsVar(vRow.Item("REGORT"))
			result.GeNr = gecko.lib.Runtime.Check.IsVar(vRow.Item("GENR"))
			result.Status = gecko.lib.Runtime.Check.IsVar(vRow.Item("STATUS"))
		End If

		Return result
	End Function

    ''' <summary>
    ''' Upserts one Akte row: RecIsAdded on ID, ZNR and BEREICH decides between RecEdit and RecAdd,
    ''' and the result comes from whichever one ran. The structure is passed ByVal, so the ZNR
    ''' normalization here does not reach the caller's copy.
    ''' </summary>
    Public Shared Function UpdateAkte(ByVal vEigenschaften As pEigenschaften, ByVal vBenutzerID As String, ByVal vConnectString As String) As String
        Dim result As String

        ' ZNR is normalized to at least two characters. Nothing or empty gives "00", "5" gives
        ' "05", and "123" stays "123" because PadLeft never shortens.
        If vEigenschaften.AktenZNR Is Nothing Then
            vEigenschaften.AktenZNR = "00"
        ElseIf vEigenschaften.AktenZNR.Length = 0 Then
            vEigenschaften.AktenZNR = "00"
        Else
            vEigenschaften.AktenZNR = vEigenschaften.AktenZNR.PadLeft(2, "0"c)
        End If

        Dim vWhereColsname() As String = {"ID", "ZNR", "BEREICH"}
        Dim vWhereValues() As String = {vEigenschaften.AktenID, vEigenschaften.AktenZNR, vEigenschaften.AktenBereich}

        ' VB array bounds are inclusive, so (12) gives 13 slots, indices 0 to 12. They pair
        ' one-to-one with vValues.
        Dim vColsname(12) As String
        Dim vValues(12) As String

        vColsname(0) = "ID"
        vColsname(1) = "ZNR"
        vColsname(2) = "BEREICH"
        vColsname(3) = "BEZ"
        vColsname(4) = "DATUM"
        vColsname(5) = "DATSORT"
        vColsname(6) = "DATUM2"
        vColsname(7) = "DATUM3"
        vColsname(8) = "GRUPPE"
        vColsname(9) = "REGNR"
        vColsname(10) = "REGORT"
        vColsname(11) = "GENR"
        vColsname(12) = "STATUS"

        ' AktenID and AktenBereich are written exactly as given, with no blank substitution.
        vValues(0) = vEigenschaften.AktenID
        vValues(1) = vEigenschaften.AktenZNR
        vValues(2) = vEigenschaften.AktenBereich

        ' Blank text fields are stored as "-" rather than as an empty string. The same rule
        ' repeats below for GRUPPE, REGNR, REGORT, GENR and STATUS.
        If vEigenschaften.Bezeichnung Is Nothing Then
            vValues(3) = "-"
        ElseIf vEigenschaften.Bezeichnung.Length = 0 Then
            vValues(3) = "-"
        Else
            vValues(3) = vEigenschaften.Bezeichnung
        End If
        If vEigenschaften.Eingang Is Nothing Then
            vValues(4) = "-"
            vValues(5) = "-"
        ElseIf vEigenschaften.Eingang.Length = 0 Then
            vValues(4) = "-"
            vValues(5) = "-"
        Else
            ' DATUM keeps the caller's text, and DATSORT is derived from that same text through
            ' ConvDatum, so the two must change together.
            vValues(4) = vEigenschaften.Eingang
            vValues(5) = gFormat.ConvDatum(vEigenschaften.Eingang, True)
        End If
        ' FristBis and ErledigtAm are stored only if Check.IsDate accepts them, reformatted by
        ' FormatDate; any other text, including empty, becomes "-". Eingang, by contrast, is
        ' copied without a date check.
        If vEigenschaften.FristBis Is Nothing Then
            vValues(6) = "-"
        ElseIf gecko.lib.Runtime.Check.IsDate(vEigenschaften.FristBis) Then
            vValues(6) = gFormat.FormatDate(vEigenschaften.FristBis, "")
        Else
            vValues(6) = "-"
        End If
        If vEigenschaften.ErledigtAm Is Nothing Then
            vValues(7) = "-"
        ElseIf gecko.lib.Runtime.Check.IsDate(vEigenschaften.ErledigtAm) Then
            vValues(7) = gFormat.FormatDate(vEigenschaften.ErledigtAm, "")
        Else
            vValues(7) = "-"
        End If

        If vEigenschaften.Gruppe Is Nothing Then
            vValues(8) = "-"
        ElseIf vEigenschaften.Gruppe.Length = 0 Then
            vValues(8) = "-"
        Else
            vValues(8) = vEigenschaften.Gruppe
        End If

        If vEigenschaften.RegNr Is Nothing Then
            vValues(9) = "-"
        ElseIf vEigenschaften.RegNr.Length = 0 Then
            vValues(9) = "-"
        Else
            vValues(9) = vEigenschaften.RegNr
        End If
        If vEigenschaften.RegOrt Is Nothing Then
            vValues(10) = "-"
        ElseIf vEigenschaften.RegOrt.Length = 0 Then
            vValues(10) = "-"
        Else
            vValues(10) = vEigenschaften.RegOrt
        End If
        If vEigenschaften.GeNr Is Nothing Then
            vValues(11) = "-"
        ElseIf vEigenschaften.GeNr.Length = 0 Then
            vValues(11) = "-"
        Else
            vValues(11) = vEigenschaften.GeNr
        End If
        If vEigenschaften.Status Is Nothing Then
            vValues(12) = "-"
        ElseIf vEigenschaften.Status.Length = 0 Then
            vValues(12) = "-"
        Else
            vValues(12) = vEigenschaften.Status
        End If

        ' Edits when a row with the same three keys exists, otherwise inserts. The user ID is
        ' passed to both calls.
        If RecIsAdded("Akte", vWhereColsname, vWhereValues, vConnectString, Nothing) Then
            result = RecEdit("Akte", vColsname, vValues, vWhereColsname, vWhereValues, vBenutzerID, vConnectString, False)
        Else
            result = RecAdd("Akte", vColsname, vValues, vBenutzerID, vConnectString, False)
        End If

        Return result
	End Function

	''' <summary>
	''' Appends one AkteJour row dated today under a JOURNR from GetNewID(). An empty JOURNR stops
	''' before any write and returns a message as the result.
	''' </summary>
	Public Shared Function AddJournalEintrag(ByVal vAkteID As String, ByVal vAkteZNR As String, ByVal vBereichID As String, ByVal vNotiz As String, ByVal vBenutzerID As String, ByVal vConnectString As String) As String
		Dim result As String
		Dim neueJournalNr As String
		Dim dbKEY_BEREICH As String
		Dim dbNOTIZ As String

		neueJournalNr = GetNewID()
		If neueJournalNr.Length = 0 Then
			Return "Journal-Nr. konnte nicht vergeben werden."
		End If

		' An empty BEREICH ends up stored as "-" below, not as an empty string.
		dbKEY_BEREICH = ""
		If vBereichID.Length <> 0 Then dbKEY_BEREICH = vBereichID

		dbNOTIZ = vNotiz
		' NOTIZ is cut to its first 255 characters; for example, a 300-character note keeps
		' characters 0 to 254.
		If dbNOTIZ.Length > 255 Then
			dbNOTIZ = dbNOTIZ.Substring(0, 255)
		End If

		Dim vColsname(6) As String
		Dim vValues(6) As String
		vColsname(0) = "JOURNR"
		vColsname(1) = "ID"
		vColsname(2) = "ZNR"
		vColsname(3) = "BEREICH"
		vColsname(4) = "DATUM"
		vColsname(5) = "NOTIZ"
		vColsname(6) = "DATSORT"
		vValues(0) = neueJournalNr
		vValues(1) = vAkteID
		' An empty ZNR becomes "00", the same default UpdateAkte uses. A non-empty ZNR is stored
		' without padding here.
		If vAkteZNR.Length = 0 Then
			vValues(2) = "00"
		Else
			vValues(2) = vAkteZNR
		End If
		If dbKEY_BEREICH.Length = 0 Then
			vValues(3) = "-"
		Else
			vValues(3) = dbKEY_BEREICH
		End If
		' DATUM is today's date passed through FormatDate, and DATSORT is derived from that
		' formatted value, so both describe the same day.
		vValues(4) = gFormat.FormatDate(Convert.ToString(System.DateTime.Today), "")
		vValues(5) = dbNOTIZ
		vValues(6) = gFormat.ConvDatum(vValues(4), True)

		result = RecAdd("AkteJour", vColsname, vValues, vBenutzerID, vConnectString, False)

		Return result
	End Function

	''' <summary>
	''' Appends the next routing step (FOLGE) for an Akte. It reads the existing FOLGE values, takes
	''' the highest, adds one and inserts a row dated today. Returns RecAdd's result, or an empty
	''' string when that key already exists.
	''' </summary>
	Public Shared Function AddFlowPos(ByVal akteID As String, ByVal akteZNR As String, ByVal bereichID As String, ByVal stelleTo As String, ByVal notizen As String, ByVal status As String, ByVal benutzerLogin As String, ByVal connectString As String) As String
		Dim result As String
        Dim vDataList As ArrayList
        Dim commandtext As String
        Dim dbBEREICH_ID As String
        Dim dbAKTEN_ZNR As String
        Dim dbFLOW_NR As String
        Dim newFLowNr As Integer

        ' Defaults for blank input: status "X", STELLE "Unbekannt" and NOTIZ "-". STELLE is also
        ' cut to 20 characters.
        If status.Length = 0 Then
            status = "X"
        End If

        If stelleTo.Length = 0 Then stelleTo = "Unbekannt"
        If stelleTo.Length > 20 Then stelleTo = stelleTo.Substring(0, 20)

		If notizen.Length = 0 Then
			notizen = "-"
		End If

		dbBEREICH_ID = ""
		If bereichID.Length <> 0 Then dbBEREICH_ID = bereichID
		dbAKTEN_ZNR = "00"
        If akteZNR.Length <> 0 Then
            dbAKTEN_ZNR = akteZNR
        End If
        dbFLOW_NR = "000"

        'Anzahl Pendenzen bestimmen
        commandtext = "Select FOLGE From AkteFlow"
        commandtext = commandtext & " Where ID='" & Replace(akteID, "'", "''") & "'"
        commandtext = commandtext & " And ZNR='" & Replace(dbAKTEN_ZNR, "'", "''") & "'"
        ' When BEREICH is empty the condition is omitted, so FOLGE values are gathered across all
        ' BEREICH values for that ID and ZNR.
        If dbBEREICH_ID.Length <> 0 Then
            commandtext = commandtext & " And BEREICH='" & Replace(dbBEREICH_ID, "'", "''") & "'"
        End If
        ' Descending order puts the highest FOLGE first, and only that first entry is used below.
        commandtext = commandtext & " Order By FOLGE Desc"
        vDataList = LoadDataArray(commandtext, connectString)
        If vDataList IsNot Nothing Then
            If vDataList.Count = 0 Then
                dbFLOW_NR = "000"
            Else
                ' Example: a highest FOLGE of "007" converts to 7, becomes 8 and is padded back to
                ' "008". With no rows, or a Nothing list, the step stays "000". A non-numeric
                ' FOLGE makes Convert.ToInt16 throw.
                dbFLOW_NR = gecko.lib.Runtime.Check.IsVar(vDataList(0))
                newFLowNr = Convert.ToInt16(dbFLOW_NR)
                newFLowNr = newFLowNr + 1
                dbFLOW_NR = newFLowNr.ToString.PadLeft(3, Convert.ToChar("0"))
            End If
        End If
        ' The existence check keys on ID, ZNR, BEREICH and the newly computed FOLGE.
        Dim vWhereColsname(3) As String
        Dim vWhereValues(3) As String
        vWhereColsname(0) = "ID"
        vWhereColsname(1) = "ZNR"
        vWhereColsname(2) = "BEREICH"
        vWhereColsname(3) = "FOLGE"

        vWhereValues(0) = akteID
        vWhereValues(1) = dbAKTEN_ZNR
        vWhereValues(2) = dbBEREICH_ID
        vWhereValues(3) = dbFLOW_NR

        Dim vColsname(8) As String
        Dim vValues(8) As String

        vColsname(0) = "ID"
        vColsname(1) = "ZNR"
        vColsname(2) = "BEREICH"
        vColsname(3) = "FOLGE"
        vColsname(4) = "DATUM"
        vColsname(5) = "STELLE"
        vColsname(6) = "NOTIZ"
        vColsname(7) = "DATSORT"
        vColsname(8) = "STATUS"


        vValues(0) = akteID
        vValues(1) = dbAKTEN_ZNR
        If dbBEREICH_ID.Length = 0 Then
            vValues(2) = "-"
        Else
            vValues(2) = dbBEREICH_ID
        End If
        vValues(3) = dbFLOW_NR
        vValues(4) = gFormat.FormatDate(Convert.ToString(System.DateTime.Today), "")
        vValues(5) = stelleTo
        vValues(6) = notizen
        vValues(7) = gFormat.ConvDatum(vValues(4), True)
        vValues(8) = status

        'verhindern, dass Pendenz doppelt erfasst wird
		If RecIsAdded("AkteFlow", vWhereColsname, vWhereValues, connectString, Nothing) Then
            ' An existing step is left untouched and an empty result is returned.
            result = ""
        Else
            result = RecAdd("AkteFlow", vColsname, vValues, benutzerLogin, connectString, False)
        End If

		Return result
	End Function

    ''' <summary>
    ''' Loads the journal of one Akte, newest DATSORT first through Items.Read's default order. The
    ''' returned copies hold only BEREICH, ID, ZNR, DATUM and NOTIZ; JournalID and the mutation
    ''' fields keep their defaults. All three keys must match exactly, so an empty ZNR matches only
    ''' rows stored with ZNR ''.
    ''' </summary>
    Public Shared Function GetJournalItems(ByVal akteBereich As String, ByVal akteID As String, ByVal akteZNR As String, ByVal connectString As String) As Items
        Dim vFilter As String
        Dim vItems As gecko.lib.Registerkontrolle.Akte.Items
        Dim result As New gecko.lib.Registerkontrolle.Akte.Items(gecko.lib.Registerkontrolle.Akte.KindOfView.Journal)

        ' Quotes are doubled here because Items.Read puts the filter text into its SQL as is.
        vFilter = "AkteJour.ID='" & Replace(akteID, "'", "''") & "'"
        vFilter = vFilter & " And AkteJour.ZNR='" & Replace(akteZNR, "'", "''") & "'"
        vFilter = vFilter & " And AkteJour.BEREICH='" & Replace(akteBereich, "'", "''") & "'"
        vItems = New gecko.lib.Registerkontrolle.Akte.Items(gecko.lib.Registerkontrolle.Akte.KindOfView.Journal)
        vItems.Read(vFilter, "", connectString)
        If vItems IsNot Nothing Then
            For Each vItem As gecko.lib.Registerkontrolle.Akte.Item In vItems.Items
                Dim newItem As New gecko.lib.Registerkontrolle.Akte.Item(gecko.lib.Registerkontrolle.Akte.KindOfView.Journal)
                newItem.AkteBereich = vItem.AkteBereich
                newItem.AkteID = vItem.AkteID
                newItem.AkteZNR = vItem.AkteZNR
                newItem.Datum = vItem.Datum
                newItem.Notiz = vItem.Notiz
                result.Items.Add(newItem)
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same pattern as GetJournalItems, but for AkteFlow. Rows come back in ascending FOLGE order,
    ''' and the copies also carry FlowNr, FlowStelle and FlowStatus.
    ''' </summary>
    Public Shared Function GetAktenumlauf(ByVal akteBereich As String, ByVal akteID As String, ByVal akteZNR As String, ByVal connectString As String) As Items
        Dim vFilter As String
        Dim vItems As gecko.lib.Registerkontrolle.Akte.Items
        Dim result As New gecko.lib.Registerkontrolle.Akte.Items(gecko.lib.Registerkontrolle.Akte.KindOfView.Umlauf)

        vFilter = "AkteFlow.ID='" & Replace(akteID, "'", "''") & "'"
        vFilter = vFilter & " And AkteFlow.ZNR='" & Replace(akteZNR, "'", "''") & "'"
        vFilter = vFilter & " And AkteFlow.BEREICH='" & Replace(akteBereich, "'", "''") & "'"
        vItems = New gecko.lib.Registerkontrolle.Akte.Items(gecko.lib.Registerkontrolle.Akte.KindOfView.Umlauf)
        vItems.Read(vFilter, "", connectString)
        If vItems IsNot Nothing Then
            For Each vItem As gecko.lib.Registerkontrolle.Akte.Item In vItems.Items
                Dim newItem As New gecko.lib.Registerkontrolle.Akte.Item(gecko.lib.Registerkontrolle.Akte.KindOfView.Umlauf)
                newItem.AkteBereich = vItem.AkteBereich
                newItem.AkteID = vItem.AkteID
                newItem.AkteZNR = vItem.AkteZNR
                newItem.FlowNr = vItem.FlowNr
                newItem.FlowStelle = vItem.FlowStelle
                newItem.FlowStatus = vItem.FlowStatus
                newItem.Datum = vItem.Datum
                newItem.Notiz = vItem.Notiz
                result.Items.Add(newItem)
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Deletes the Akte row by ID, ZNR and BEREICH through RecDel; this method leaves AkteJour and
    ''' AkteFlow rows untouched. A missing ID or BEREICH returns a message before any database call,
    ''' and an empty ZNR defaults to "00".
    ''' </summary>
    Public Shared Function DeleteAkte(ByVal akteID As String, ByVal akteZNR As String, ByVal bereichID As String, ByVal connectString As String) As String
        If akteID.Length = 0 Then
            Return "ID nicht definiert"
        End If
        If akteZNR.Length = 0 Then
            akteZNR = "00"
        End If
        If bereichID.Length = 0 Then
            Return "BEREICH nicht definiert"
        End If

        Dim colName(2) As String
        Dim colValue(2) As String
        colName(0) = "ID"
        colName(1) = "ZNR"
        colName(2) = "BEREICH"
        colValue(0) = akteID
        colValue(1) = akteZNR
        colValue(2) = bereichID

        Dim result As String = RecDel("Akte", colName, colValue, connectString)

        Return result
    End Function

	''' <summary>
	''' Removes one routing step and records the removal in the journal. The journal entry is
	''' written only if RecDel returns an empty string; otherwise RecDel's message is returned
	''' unchanged. Example: flowStelle "Bauamt" produces the note "Gelöscht: Weiterleitung an
	''' Bauamt", booked under user SYSTEM.
	''' </summary>
	Public Shared Function DeleteFlowTo(ByVal akteID As String, ByVal akteZNR As String, ByVal bereichID As String, ByVal flowNr As String, ByVal flowStelle As String, ByVal connectString As String) As String
		Dim result As String
		Dim colName(3) As String
		Dim colValue(3) As String
		Dim notizen As String

		If akteID.Length = 0 Then
			Return "ID nicht definiert"
		End If
		If akteZNR.Length = 0 Then
			akteZNR = "00"
		End If
		If bereichID.Length = 0 Then
			Return "BEREICH nicht definiert"
		End If

		colName(0) = "BEREICH"
		colName(1) = "ID"
		colName(2) = "ZNR"
		colName(3) = "FOLGE"

		colValue(0) = bereichID
		colValue(1) = akteID
		colValue(2) = akteZNR
		' flowNr is used as given, so it must match the stored FOLGE text exactly: "008" matches,
		' "8" does not.
		colValue(3) = flowNr

		result = RecDel("AkteFlow", colName, colValue, connectString)

		If result.Length <> 0 Then Return result

		notizen = "Gelöscht: Weiterleitung an " & flowStelle
		result = AddJournalEintrag(akteID, akteZNR, bereichID, notizen, "SYSTEM", connectString)

		Return result
	End Function

#End Region

#Region "Methods (private)"

#End Region

#Region "Classes"

	''' <summary>
	''' One journal or routing row. The public constructor sets the view type and the target table
	''' used by Save; the Friend constructor fills the fields from a DataRow read by Items.Read.
	''' </summary>
	Public Class Item

		Private _akteID As String = ""
		Private _akteZNR As String = ""
		Private _akteBereich As String = ""
		Private _datum As String = ""
		Private _notiz As String = ""
		Private _journalID As String = ""
		''' <summary>
		''' Starts at "000", the same first step number AddFlowPos assigns.
		''' </summary>
		Private _flowNr As String = "000"
		Private _flowStelle As String = ""
		Private _flowStatus As String = ""
        ''' <summary>
        ''' The two mutation fields are filled only from the MDATUM and BENUTZER columns of a loaded
        ''' row, and callers can only read them.
        ''' </summary>
        Private _mutiertAm As String = ""
        Private _mutiertDurch As String = ""
        Private m_type As Akte.KindOfView
        Private m_tableName As String = ""

		Public Property AkteID As String
			Get
				Return _akteID
			End Get
			Set(value As String)
				_akteID = value
			End Set
		End Property
		Public Property AkteZNR As String
			Get
				Return _akteZNR
			End Get
			Set(value As String)
				_akteZNR = value
			End Set
		End Property
		Public Property AkteBereich As String
			Get
				Return _akteBereich
			End Get
			Set(value As String)
				_akteBereich = value
			End Set
		End Property


		Public Property Datum As String
			Get
				Return _datum
			End Get
			Set(value As String)
				_datum = value
			End Set
		End Property

		Public Property Notiz As String
			Get
				Return _notiz
			End Get
			Set(value As String)
				_notiz = value
			End Set
		End Property

        Public Property JournalID As String
            Get
                Return _journalID
            End Get
            Set(value As String)
                _journalID = value
            End Set
        End Property

		Public Property FlowNr As String
			Get
				Return _flowNr
			End Get
			Set(value As String)
				_flowNr = value
			End Set
		End Property
		Public Property FlowStelle As String
			Get
				Return _flowStelle
			End Get
			Set(value As String)
				_flowStelle = value
			End Set
		End Property
		Public Property FlowStatus As String
			Get
                Return _flowStatus
            End Get
			Set(value As String)
                _flowStatus = value
            End Set
        End Property
        Public ReadOnly Property MutiertAm As String
            Get
                Return _mutiertAm
            End Get
        End Property
        Public ReadOnly Property MutiertDurch As String
            Get
                Return _mutiertDurch
            End Get
        End Property

        ''' <summary>
        ''' Any KindOfView other than Journal or Umlauf falls back to the Akte table.
        ''' </summary>
        Public Sub New(type As gecko.lib.Registerkontrolle.Akte.KindOfView)
            m_type = type
            If type = gecko.lib.Registerkontrolle.Akte.KindOfView.Journal Then
                m_tableName = "AkteJour"
            ElseIf type = gecko.lib.Registerkontrolle.Akte.KindOfView.Umlauf Then
                m_tableName = "AkteFlow"
            Else
                m_tableName = "Akte"
            End If
        End Sub


        Friend Sub New(type As gecko.lib.Registerkontrolle.Akte.KindOfView, dr As DataRow)
            CollectData(type, dr)
        End Sub

        ''' <summary>
        ''' Reads the columns both tables share, then the type-specific ones: JOURNR for Journal,
        ''' and FOLGE, STELLE and STATUS for Umlauf. A row lacking any requested column makes the
        ''' DataRow indexer throw.
        ''' </summary>
        Private Sub CollectData(type As gecko.lib.Registerkontrolle.Akte.KindOfView, dr As DataRow)
            _akteID = gecko.lib.Runtime.Check.IsVar(dr("ID"))
            _akteZNR = gecko.lib.Runtime.Check.IsVar(dr("ZNR"))
            _akteBereich = gecko.lib.Runtime.Check.IsVar(dr("BEREICH"))
            _mutiertAm = gecko.lib.Runtime.Check.IsVar(dr("MDATUM"))
            _mutiertDurch = gecko.lib.Runtime.Check.IsVar(dr("BENUTZER"))
            _datum = gecko.lib.Runtime.Check.IsVar(dr("DATUM"))
            _notiz = gecko.lib.Runtime.Check.IsVar(dr("NOTIZ"))
            If type = gecko.lib.Registerkontrolle.Akte.KindOfView.Journal Then
                _journalID = gecko.lib.Runtime.Check.IsVar(dr("JOURNR"))
            ElseIf type = gecko.lib.Registerkontrolle.Akte.KindOfView.Umlauf Then
                _flowNr = gecko.lib.Runtime.Check.IsVar(dr("FOLGE"))
                _flowStelle = gecko.lib.Runtime.Check.IsVar(dr("STELLE"))
                _flowStatus = gecko.lib.Runtime.Check.IsVar(dr("STATUS"))
            End If
        End Sub

        ''' <summary>
        ''' Upserts this item in its table, keyed on BEREICH, ID, ZNR and FOLGE. Missing keys return
        ''' a message before any database call. A date rejected by Check.IsDate is replaced by today
        ''' as dd.MM.yyyy, FOLGE defaults to "000" and status to "X". The defaults are written back
        ''' into the fields, so the item reflects what was saved.
        ''' </summary>
        Public Function Save(BenutzerID As String, connectString As String) As String
            Dim result As String
            If _akteID.Length = 0 Then
                Return "ID Akte nicht definiert."
            End If
            If _akteZNR.Length = 0 Then
                Return "ZNR Akte nicht definiert."
            End If
            If _akteBereich.Length = 0 Then
                Return "BEREICH Akte nicht definiert."
            End If
            If Not (gecko.lib.Runtime.Check.IsDate(_datum)) Then
                _datum = System.DateTime.Today.ToString("dd.MM.yyyy")
            End If
            If _flowNr.Length = 0 Then
                _flowNr = "000"
            End If
            If _flowStatus.Length = 0 Then
                _flowStatus = "X"
            End If

            Dim vWhereColsname(3) As String
            Dim vWhereValues(3) As String

            vWhereColsname(0) = "BEREICH"
            vWhereColsname(1) = "ID"
            vWhereColsname(2) = "ZNR"
            vWhereColsname(3) = "FOLGE"

            vWhereValues(0) = _akteBereich
            vWhereValues(1) = _akteID
            vWhereValues(2) = _akteZNR
            vWhereValues(3) = _flowNr

            Dim vColsname(8) As String
            Dim vValues(8) As String

            vColsname(0) = "BEREICH"
            vColsname(1) = "ID"
            vColsname(2) = "ZNR"
            vColsname(3) = "FOLGE"
            vColsname(4) = "DATUM"
            vColsname(5) = "STELLE"
            vColsname(6) = "NOTIZ"
            vColsname(7) = "DATSORT"
            vColsname(8) = "STATUS"
            vValues(0) = _akteBereich
            vValues(1) = _akteID
            vValues(2) = _akteZNR
            vValues(3) = _flowNr
            vValues(4) = _datum
            vValues(5) = _flowStelle
            vValues(6) = _notiz
            ' DATSORT is derived from the final _datum, so a replaced date also changes the sort
            ' key.
            vValues(7) = gFormat.ConvDatum(_datum, True)
            vValues(8) = _flowStatus

            result = ""
            If RecIsAdded(m_tableName, vWhereColsname, vWhereValues, connectString, Nothing) Then
                result = RecEdit(m_tableName, vColsname, vValues, vWhereColsname, vWhereValues, BenutzerID, connectString, False)
            Else
                result = RecAdd(m_tableName, vColsname, vValues, BenutzerID, connectString, False)
            End If

            Return result
        End Function

    End Class

    ''' <summary>
    ''' Typed list built on CollectionBase: the indexer casts stored objects back to Item, and Add
    ''' is Friend, so only this assembly can append.
    ''' </summary>
    Public Class ItemsCollection
        Inherits System.Collections.CollectionBase

        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' An index outside the list makes the underlying List throw rather than return Nothing.
        ''' </summary>
        Public Default Property Item(ByVal index As Integer) As Item
            Get
                Return CType(Me.List(index), Item)
            End Get
            Set(ByVal Value As Item)
                Me.List(index) = Value
            End Set
        End Property

        Friend Function Add(ByVal value As Item) As Integer
            Return (Me.List.Add(value))
        End Function

    End Class

    ''' <summary>
    ''' Holds the loaded rows of one view type. The constructor picks the table exactly as Item
    ''' does.
    ''' </summary>
    Public Class Items

        Private _items As New ItemsCollection
        Private m_type As Akte.KindOfView
        Private m_tableName As String = ""

        Public Sub New(type As gecko.lib.Registerkontrolle.Akte.KindOfView)
            m_type = type
            If type = gecko.lib.Registerkontrolle.Akte.KindOfView.Journal Then
                m_tableName = "AkteJour"
            ElseIf type = gecko.lib.Registerkontrolle.Akte.KindOfView.Umlauf Then
                m_tableName = "AkteFlow"
            Else
                m_tableName = "Akte"
            End If
        End Sub

        Public Property Items As ItemsCollection
            Get
                Return _items
            End Get
            Set(ByVal Value As ItemsCollection)
                _items = Value
            End Set
        End Property

        ''' <summary>
        ''' Appends to Items rather than replacing them, so reading twice into the same instance
        ''' lists each row twice. filterExpression goes into the WHERE clause verbatim, so callers
        ''' must escape quotes themselves.
        ''' </summary>
        Public Sub Read(filterExpression As String, sortExpression As String, connectString As String)
            Dim vDataTable As DataTable

            Dim ORDER_BY As String

            ORDER_BY = sortExpression
            ' Default orders are Journal by DATSORT descending, Umlauf by FOLGE ascending, and
            ' Akten by ID then ZNR. A non-empty sortExpression replaces the default entirely.
            If ORDER_BY.Length = 0 Then
                If m_type = gecko.lib.Registerkontrolle.Akte.KindOfView.Journal Then
                    ORDER_BY = m_tableName & ".DATSORT Desc"
                ElseIf m_type = gecko.lib.Registerkontrolle.Akte.KindOfView.Umlauf Then
                    ORDER_BY = m_tableName & ".FOLGE"
                Else
                    ORDER_BY = m_tableName & ".ID, " & m_tableName & ".ZNR"
                End If
            End If

            ' All columns are selected because CollectData also reads MDATUM and BENUTZER, besides
            ' each view's own columns.
            Dim commandtext As String = "Select " & m_tableName & ".*"
            commandtext = commandtext & " From " & m_tableName
            If filterExpression.Length <> 0 Then
                commandtext = commandtext & " Where " & filterExpression
            End If
            commandtext = commandtext & " Order By " & ORDER_BY

            vDataTable = GetDataTable(commandtext, connectString, ConnectionType.Missing)
            ' A Nothing table leaves Items unchanged. Otherwise each row becomes an Item through
            ' the Friend constructor.
            If vDataTable IsNot Nothing Then
                For Each vDataRow As DataRow In vDataTable.Rows
                    Dim newItem As New gecko.lib.Registerkontrolle.Akte.Item(m_type, vDataRow)
                    Items.Add(newItem)
                Next
            End If

        End Sub


    End Class
#End Region

End Class
End Namespace
