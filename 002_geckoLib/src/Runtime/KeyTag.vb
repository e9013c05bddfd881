' Key texts grouped as settings keys for context values such as area, ID, module, year or date.
' Every tag except IsDependent starts with a caret. IsDependent is the plain word child, so a test
' on the leading caret does not match it.
Namespace Runtime
#Region "Settings keys"
    Public Structure KeyTag
        Public dummy As String
        Public Const AreaID As String = "^AreaID"   ' Aktuelle Area-ID (Register)
        Public Const ID As String = "^ID"
        Public Const BEZ As String = "^BEZ"
        Public Const ZNR As String = "^ZNR"

        Public Const Bereich As String = "^Bereich"
        Public Const Auftrag As String = "^Auftrag"
        Public Const IstProjekt As String = "^IstProjekt"

        Public Const Ressource As String = "^Ressource" ' auch programmatisch benutzt
        Public Const Kore As String = "^Kore"

        Public Const Modul As String = "^Modul"
        Public Const Tabelle As String = "^Tabelle"
        Public Const Jahr As String = "^Jahr"
        Public Const Gruppe As String = "^Gruppe"
        Public Const Report As String = "^rpt"
        Public Const ViewOnly As String = "^ViewOnly"
        Public Const Datum As String = "^Datum"
        Public Const FolgeNr As String = "^Folge"

        Public Const IsDependent As String = "child"
    End Structure
#End Region

End Namespace
