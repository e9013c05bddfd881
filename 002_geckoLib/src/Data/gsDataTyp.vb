' Gathers string constants in three structures. DataTyp names database column types, RegKey names
' single global and user settings, and Register names setting groups. Each structure is only a
' container: callers read its Const members by qualified name. The constant's value is the key
' text and can differ from its name; Word_CreateDokWithOpenXml, for example, holds useODF.
Namespace Data
    Public Structure DataTyp
        ''' <summary>
        ''' A Visual Basic Structure must declare at least one instance field, so dummy keeps this
        ''' container legal and carries no data. The same holds for every dummy field in these
        ''' structures.
        ''' </summary>
        Public dummy As String
        Public Const DB_TEXT As String = "Text"
        ''' <summary>
        ''' The sized integer names map onto database type words: INT16 to SmallInt, INT32 to
        ''' Integer and INT64 to BigInt. Runtime.DbColType lists the matching .NET type names.
        ''' </summary>
        Public Const DB_INT16 As String = "SmallInt"
        Public Const DB_INT32 As String = "Integer"
        Public Const DB_INT64 As String = "BigInt"
        Public Const DB_SINGLE As String = "Single"
        Public Const DB_DOUBLE As String = "Double"
        Public Const DB_MEMO As String = "Memo"
        Public Const DB_BLOB As String = "Blob"
        Public Const DB_DATE As String = "Date"
    End Structure
End Namespace

Namespace Settings
#Region "Configuration settings"
    Public Structure RegKey ' Globale Einstellungen
        Public dummy As String
        ''' <summary>
        ''' Holds AreaID, while Runtime.KeyTag.AreaID holds the same word with a leading caret, so
        ''' the two are different strings.
        ''' </summary>
        Public Const CurAreaID As String = "AreaID"
        Public Const Arbeitsverzeichnis As String = "Arbeitsverzeichnis"
        Public Const PathAndFileExcelTemplate As String = "ExcelVorlage"
        Public Const PathAndFileWordNormal As String = "WordVorlageNormal"

        Public Const SearchGebäudeByStrasse As String = "SearchGebNStr"
        Public Const NewDocumentsDoNotAppendDatum As String = "NewDocNoDate"

        ''' <summary>
        ''' The stored texts of these Fristen keys do not repeat the constant names;
        ''' FristenExcludeVerfahren, for example, is stored as FristenOnlyAufgaben.
        ''' </summary>
        Public Const FristenAutoPopupAfterAufgabeEdit As String = "FristenDoPopup"
        Public Const FristenCheckCalendars As String = "FristenInclCal"
        Public Const FristenExcludeVerfahren As String = "FristenOnlyAufgaben"
        Public Const FallEditShowRelations As String = "FallEditShowRelation"
        Public Const FallMutationenDoNotPublish As String = "FallMutDoNotPublish"
        Public Const Word_CreateDokWithOpenXml As String = "useODF"
        Public Const OpenWordTemplateAsync As String = "OpenWdAsync"
        Public Const OpenWordTemplateWithIOleMessageFilter As String = "OpenWdIOFilter"

        Public Const Email As String = "Email"
        Public Const Wartefrist As String = "Wartefrist"
        Public Const ShowRemainder1 As String = "ShowRemainder"
        Public Const CheckPerformance As String = "CheckPerfm"
        Public Const Encoding As String = "Encoding"
        Public Const PickShowAll As String = "PickShowAll"
        Public Const PickSortByBez As String = "PickByBez"
        Public Const PickShowInaktive As String = "PickShowInaktive"

        Public Const DisableMDI As String = "DisableMDI"
        Public Const NoListViewGrouping As String = "NoLwGroups"
        Public Const GeburtstageHide As String = "GebListeHide"
        Public Const ShowIcons As String = "ShowIcons"

        ' Einstellungen Geschäftsmodule 
        Public Const Rapp_Option1 As String = "Option1"
        ''' <summary>
        ''' Option2 through Option9 continue the Option1 pattern, the word Option followed by the
        ''' digit, so "Option" &amp; n gives the key for n from 1 to 9.
        ''' </summary>
        Public Const Rapp_Option2 As String = "Option2"
        Public Const Rapp_Option3 As String = "Option3"
        Public Const Rapp_Option4 As String = "Option4"
        Public Const Rapp_Option5 As String = "Option5"
        Public Const Rapp_Option6 As String = "Option6"
        Public Const Rapp_Option7 As String = "Option7"
        Public Const Rapp_Option8 As String = "Option8"
        Public Const Rapp_Option9 As String = "Option9"
        Public Const Rapp_KommenV As String = "KommenV"
        Public Const Rapp_GehenV As String = "GehenV"
        Public Const Rapp_KommenN As String = "KommenN"
        Public Const Rapp_GehenN As String = "GehenN"

        ''' <summary>
        ''' Several proxy keys are stored under shortened texts: ProxyPortNr is stored as PortNr and
        ''' ProxyKennwort as ProxyUserPW.
        ''' </summary>
        Public Const UseProxy As String = "UseProxy"
        Public Const ProxyServer As String = "ProxyServer"
        Public Const ProxyPortNr As String = "PortNr"
        Public Const ProxyUserName As String = "ProxyUserID"
        Public Const ProxyKennwort As String = "ProxyUserPW"
        Public Const ProxyDomain As String = "ProxyDomain"
        Public Const ProxyAdresse As String = "ProxyAdresse"
        Public Const ProxyBypassOnLocal As String = "ProxyBypass"

        ' gemeinsame User für Webservices 
        Public Const UserID As String = "UserID"
        Public Const UserKennwort As String = "UserPW"

        ' Webservices Bfs
        Public Const UserID_Bfs As String = "UserIdBfs"
        ''' <summary>
        ''' These are the Bfs versions of the shared UserID and UserPW keys and are kept as separate
        ''' texts.
        ''' </summary>
        Public Const UserKennwort_Bfs As String = "UserPwBfs"
        Public Const BfsVersionWebService As String = "BfsVersion"
        Public Const BfsSaveWebServiceResults As String = "BfsSaveWsRes"

        ' WebServer Einstellungen
        Public Const Webtechnologie As String = "Webtechnologie"

    End Structure

    ''' <summary>
    ''' Five of the seven texts differ from their constant names; MeineFunktionen, for example, is
    ''' stored as MenuFavorit. Search stored data by the value, not by the name.
    ''' </summary>
    Public Structure Register
        Public dummy As String
        Public Const Setup As String = "Setup"
        Public Const Current As String = "Current"
        Public Const MeineFavoriten As String = "Favoriten"
        Public Const MeineFunktionen As String = "MenuFavorit"
        Public Const Web As String = "WebPortal"
        Public Const WebUserSettings As String = "WebUserSets"
        Public Const WebAccess As String = "WebClient"
    End Structure
#End Region
End Namespace
