' Registerkontrolle codes. Params names the KPunkt codes and Status holds the single-letter case
' states. These letters differ from Qms.Status, so codes are only meaningful within their own
' structure.
Namespace Registerkontrolle
    Public Structure Params
        Public dummy As String
        Public Const KPunkt_BESCHLUSS_EXEKUTIVE As String = "BESCHLUSS"
        Public Const KPunkt_BESCHLUSS_LEGISLATIVE1 As String = "LEGISLATIVE"
        Public Const KPunkt_STENTSCHEID As String = "STENSCHEID"
        Public Const KPunkt_STENTSCHEID_PROV As String = "STENSCHEID_PROV"
        Public Const KPunkt_BEENDIGUNG As String = "BEENDIGUNG"
        Public Const KPunkt_EB_BERICHT_OUT As String = "EB_BERICHT_OUT"
        Public Const KPunkt_EB_BERICHT_IN As String = "EB_BERICHT_IN"
        Public Const KPunkt_INVENTAR As String = "INVENTAR"
        Public Const KPunkt_PROTOKOLL As String = "PROTOKOLL"
        Public Const KPunkt_TEILUNG As String = "TEILUNG"
        Public Const KPunkt_STERLEDIGUNG As String = "STERLEDIGUNG"
        Public Const KPunkt_ERBSCHAFT As String = "ERBSCHAFT"
        Public Const KPunkt_MITBERICHTE As String = "MITBERICHT"
    End Structure
    Public Structure Status
        Public Dummy As String
        Public Const Pendent As String = "N"
        Public Const Erledigt As String = "J"
        Public Const Abgeschlossen As String = "A"
        Public Const Archiviert As String = "Y"
        Public Const Sistiert As String = "S"
        Public Const Annulliert As String = "Z"

        ''' <summary>
        ''' SQL IN list of Abgeschlossen (A) and Annulliert (Z). Archiviert (Y) is not in it. Keep
        ''' the list in step with the letters above.
        ''' </summary>
        Public Const InRangeArchiv1 As String = "('A','Z')"
    End Structure
End Namespace
