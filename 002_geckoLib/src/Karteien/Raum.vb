' Holds a room record's field names as string constants in a nested structure, so callers refer to
' each name by symbol rather than literal.
Namespace Karteien
Public Class Raum
    Public Structure DefTbl
        ''' <summary>
        ''' A Visual Basic structure must declare at least one instance member, and this unused
        ''' field meets that rule.
        ''' </summary>
        Private Dummy As String
        Public Const ID As String = "ID"
        Public Const BEZ As String = "BEZ"
        Public Const GRUPPE As String = "GRUPPE"
        Public Const ART As String = "ART"
        Public Const STANDORT As String = "STANDORT"
        Public Const STDPLAN_ID As String = "STDPLAN_ID"
        Public Const VERANTW As String = "VERANTW"
        Public Const ADRESSID_HW As String = "ADRESSID_HW"
        Public Const VERTEILER As String = "VERTEILER"
        Public Const BESTUHLUNG As String = "BESTUHLUNG"
    End Structure
End Class
End Namespace
