' Holds the Bau KPunkt codes as string constants. The value, not the constant name, is the code:
' KPunkt_PRÜFUNG yields KONTROLLE and KPunkt_SCHATZUNG_GV yields REVISION.
Namespace Bau
    Public Structure Params
        Public dummy As String
        Public Const KPunkt_PUBLIKATION As String = "PUBLIKATION"
        Public Const KPunkt_PRÜFUNG As String = "KONTROLLE"
        Public Const KPunkt_EINSPRACHE As String = "EINSPRACHE"
        Public Const KPunkt_VERSANDBB As String = "VERSANDBB"
        Public Const KPunkt_ROHBAU As String = "ROHBAU"
        Public Const KPunkt_SCHATZUNG_GV As String = "REVISION"
        Public Const KPunkt_SCHATZUNG_KR As String = "SCHATZUNG"
        Public Const KPunkt_KANALISATION As String = "KANALISATION"
        ''' <summary>
        ''' Same text as Registerkontrolle.Params.KPunkt_BEENDIGUNG, so the two compare equal.
        ''' </summary>
        Public Const KPunkt_BEENDIGUNG As String = "BEENDIGUNG"
    End Structure

End Namespace
