Namespace Registerkontrolle
    ''' <summary>
    ''' Kopf eines Geschäftsbereichs (Tabelle HEADERPEN, Schlüssel BEREICH): Beschriftungen der
    ''' Felder DATUMn/INFOn von Pendenz, die Folge-Nummern der Stammblatt-Schritte (HEAD_FOLGE1..4)
    ''' mit ihrem Verfahrensschritt (KPunkt, MODUL 'PEKO') und das Format der Geschäfts-Nr.
    ''' </summary>
    Public Class HeaderItem
        ''' <summary>
        ''' The fields start as "", so a failed Open leaves empty text rather than Nothing.
        ''' </summary>
        Public DATUM1 As String = "", DATUM2 As String = "", DATUM3 As String = "", DATUM4 As String = ""
        Public DATUM5 As String = "", DATUM6 As String = "", DATUM7 As String = "", DATUM8 As String = ""
        Public INFO1 As String = "", INFO3 As String = "", INFO4 As String = "", INFO5 As String = ""
        Public INFO9 As String = "", INFO10 As String = ""
        Public FOLGE1 As String = "", FOLGE2 As String = "", FOLGE3 As String = "", FOLGE4 As String = ""
        Public FOLGE1_ID As String = "", FOLGE1_BEZ As String = "", FOLGE1_VERANTW As String = ""
        Public FOLGE2_ID As String = "", FOLGE2_BEZ As String = ""
        Public IDFORMAT As String = ""

        ''' <summary>Liest den Kopf des Bereichs; False, wenn es keinen gibt.</summary>
        Public Function Open(ByVal bereichID As String, ByVal connectString As String) As Boolean
            ' The column name BEREICH binds the @BEREICH placeholder.
            Dim kc As New List(Of DataLayer.GetDataColumnResult)
            kc.Add(DataLayer.GetDataColumn("BEREICH", bereichID, False))
            Dim dr As DataRow = DataLayer.GetDataRow("SELECT * FROM HEADERPEN WHERE BEREICH=@BEREICH", DataLayer.CollectKeyColumns(kc), connectString, DataLayer.ProviderType.SqlServer, False)
            ' No row leaves every field as it was. Calling Open again on the same instance for
            ' another area can therefore keep the previous area's values.
            If dr Is Nothing Then Return False

            ' Each HEAD_ column is passed through IsVar before being stored as text.
            DATUM1 = IsVar(dr("HEAD_DATUM1")) : DATUM2 = IsVar(dr("HEAD_DATUM2"))
            DATUM3 = IsVar(dr("HEAD_DATUM3")) : DATUM4 = IsVar(dr("HEAD_DATUM4"))
            DATUM5 = IsVar(dr("HEAD_DATUM5")) : DATUM6 = IsVar(dr("HEAD_DATUM6"))
            DATUM7 = IsVar(dr("HEAD_DATUM7")) : DATUM8 = IsVar(dr("HEAD_DATUM8"))
            INFO1 = IsVar(dr("HEAD_INFO1")) : INFO3 = IsVar(dr("HEAD_INFO3"))
            INFO4 = IsVar(dr("HEAD_INFO4")) : INFO5 = IsVar(dr("HEAD_INFO5"))
            INFO9 = IsVar(dr("HEAD_INFO9")) : INFO10 = IsVar(dr("HEAD_INFO10"))
            FOLGE1 = IsVar(dr("HEAD_FOLGE1")) : FOLGE2 = IsVar(dr("HEAD_FOLGE2"))
            FOLGE3 = IsVar(dr("HEAD_FOLGE3")) : FOLGE4 = IsVar(dr("HEAD_FOLGE4"))
            IDFORMAT = IsVar(dr("IDFORMAT"))

            ' This must follow the FOLGE assignments above. Only FOLGE1 and FOLGE2 are looked up
            ' in KPunkt; FOLGE3 and FOLGE4 keep just their number.
            Dim k() As String = Schritt(bereichID, FOLGE1, connectString)
            ' VERANTW is kept only for the first step. For FOLGE2, k(2) is discarded.
            FOLGE1_ID = k(0) : FOLGE1_BEZ = k(1) : FOLGE1_VERANTW = k(2)
            k = Schritt(bereichID, FOLGE2, connectString)
            FOLGE2_ID = k(0) : FOLGE2_BEZ = k(1)
            Return True
        End Function

        ''' <summary>ID, BEZ und VERANTW des PEKO-Schritts mit dieser Folge-Nr. im Bereich.</summary>
        Private Shared Function Schritt(ByVal bereichID As String, ByVal folgeNr As String, ByVal connectString As String) As String()
            ' Three empty strings are returned when folgeNr is empty or no KPunkt row matches, so
            ' Open can always index 0 to 2.
            Dim result() As String = {"", "", ""}
            ' An empty step number makes no query.
            If folgeNr.Length = 0 Then Return result
            Dim kc As New List(Of DataLayer.GetDataColumnResult)
            kc.Add(DataLayer.GetDataColumn("BEREICH", bereichID, False))
            kc.Add(DataLayer.GetDataColumn("FOLGE", folgeNr, False))
            ' Only PEKO steps of the same area are matched, by their FOLGE number.
            Dim dr As DataRow = DataLayer.GetDataRow("SELECT ID, BEZ, VERANTW FROM KPunkt WHERE MODUL='PEKO' AND BEREICH=@BEREICH AND FOLGE=@FOLGE", DataLayer.CollectKeyColumns(kc), connectString, DataLayer.ProviderType.SqlServer, False)
            If dr IsNot Nothing Then
                result(0) = IsVar(dr("ID")) : result(1) = IsVar(dr("BEZ")) : result(2) = IsVar(dr("VERANTW"))
            End If
            Return result
        End Function

        ''' <summary>n (1..4), wenn HEAD_FOLGEn des Bereichs gleich folgeNr ist, sonst -1.</summary>
        Public Shared Function FolgeNrIndex(ByVal bereichID As String, ByVal folgeNr As String, ByVal connectString As String) As Integer
            ' A fresh header is opened on every call. That costs the HEADERPEN query plus up to
            ' two KPunkt queries, although only the FOLGE numbers are compared.
            Dim header As New HeaderItem
            If header.Open(bereichID, connectString) Then
                Dim folgen() As String = {header.FOLGE1, header.FOLGE2, header.FOLGE3, header.FOLGE4}
                For i As Integer = 0 To folgen.Length - 1
                    ' An empty slot never matches, so folgeNr "" gives -1. With FOLGE1 "10" and
                    ' FOLGE2 "20", folgeNr "20" gives 2; if two slots hold the same number, the
                    ' lower one wins.
                    If folgen(i).Length <> 0 AndAlso folgen(i) = folgeNr Then Return i + 1
                Next
            End If
            ' -1 also results when the area has no header.
            Return -1
        End Function
    End Class
End Namespace
