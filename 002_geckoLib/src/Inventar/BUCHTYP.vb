' Two-letter booking type codes for Inventar, covering additions, disposals, write-downs, interest
' and value adjustments. None of these codes occurs in Finanzbuchhaltung.BUCHTYP. The Restatement
' pair XA/XB mirrors WA/WB and KA/KS.
Namespace Inventar
    Public Structure BUCHTYP
        Public dummy As String
        Public Const Inventarzugang1 As String = "AZ"
        Public Const Inventarabgang As String = "AR"
        Public Const AbschreibungFibu As String = "AF"
        Public Const ZusatzabschreibungFibu As String = "AS"
        Public Const AbschreibungKore As String = "AK"
        Public Const Zinsen As String = "ZI"
        Public Const PassivierungEinnahme As String = "PA"
        Public Const AuflösungPassivierung As String = "RA"
        Public Const Wertberichtigung1 As String = "WB"
        Public Const Wertaufholung1 As String = "WA"
        Public Const WertberichtigungKore As String = "KS"
        Public Const WertaufholungKore As String = "KA"
        Public Const WertaufholungRestatement As String = "XA"
        Public Const WertberichtigungRestatement1 As String = "XB"
    End Structure
End Namespace
