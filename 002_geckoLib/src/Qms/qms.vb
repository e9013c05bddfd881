' Single-letter QMS codes: Gruppe classifies a report and Status tracks its state. inRangeErledigt
' is a ready SQL IN list of the three closing states, so adding a closing state means editing
' both.
Namespace Qms
    Public Structure Gruppe
        Public Dummy As String
        Public Const Fehlermeldung As String = "F"
        Public Const Kundenreklamation As String = "K"
        Public Const Vorschlag As String = "V"
        Public Const Prozessmeldung As String = "P"
    End Structure
    Public Structure Status
        Public Dummy As String
        Public Const Neu As String = "N"
        ''' <summary>
        ''' Pendent is P here but N in Registerkontrolle.Status, so status letters must not be
        ''' compared across the two structures.
        ''' </summary>
        Public Const Pendent As String = "P"
        Public Const Erledigt As String = "E"
        Public Const Gutgeheissen As String = "G"
        Public Const Abgewiesen As String = "A"

        Public Const inRangeErledigt As String = "('E','G','A')"
    End Structure
End Namespace
