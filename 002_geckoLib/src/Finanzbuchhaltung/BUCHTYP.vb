' Two-letter booking type codes for Finanzbuchhaltung. A structure with the same name exists in
' Inventar, and the two lists share no code. Qualify the namespace when both are imported.
Namespace Finanzbuchhaltung
    Public Structure BUCHTYP
        Public dummy As String
        Public Const Einzelbuchung As String = "HB"
        Public Const Debitorenbuchung As String = "DE"
        Public Const Kreditorenbuchung As String = "KR"
        Public Const Sammelbuchung As String = "SB"
        Public Const Abschluss As String = "AB"
        Public Const Eröffnung As String = "EB"
        Public Const Debitorenzahlung As String = "ZD"
        Public Const Kreditorenzahlung As String = "ZK"
        Public Const Zahlung As String = "ZA"
        Public Const SH_Auszahlung As String = "SZ"
        Public Const SH_Rückerstattung As String = "SR"

    End Structure
End Namespace
