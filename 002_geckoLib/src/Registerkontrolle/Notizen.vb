Namespace Registerkontrolle
Partial Public Class Notizen
    ''' <summary>
    ''' Column names of the Notiz table, used to build every query, filter and row read. Dummy
    ''' exists because a VB Structure needs at least one instance field.
    ''' </summary>
    Public Structure DefTbl
        Private Dummy As String

        Public Const ItemID As String = "ItemID"
        Public Const MODUL As String = "MODUL"
        Public Const GRUPPE As String = "GRUPPE"
        Public Const ID As String = "ID"
        Public Const ID2 As String = "ID2"

        Public Const DATUM As String = "DATUM"
        Public Const DATSORT As String = "DATSORT"

        Public Const NOTIZ As String = "NOTIZ"
        Public Const AREAID As String = "AREAID"

        Public Const BENUTZER As String = "BENUTZER"
        Public Const MDATUM As String = "MDATUM"
        Public Const LC As String = "LC"
    End Structure

    ''' <summary>
    ''' GRUPPE values as stored in the table. GruppenID maps each GruppeCd onto one of them.
    ''' </summary>
    Public Structure Gruppe
        Public dummy As String

        Public Const Baugesuche As String = "Dossier"
        Public Const Fälle As String = "Pendenz"
        Public Const Geschäfte As String = "Geschäft"
        Public Const Anlagen As String = "Anlage"
        Public Const Veranstaltung As String = "Event"
    End Structure

    ''' <summary>
    ''' Selector passed to GruppenID; its members correspond one to one with Gruppe's constants.
    ''' </summary>
    Public Enum GruppeCd
        Baugesuch
        Fälle
        Geschäft
        Anlage
        Veranstaltung
    End Enum
End Class
End Namespace
