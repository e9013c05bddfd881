Namespace Umsystem
    ''' <summary>
    ''' Reads a ledger export through the outside system the configuration names (NEST or NSP).
    ''' </summary>
    Public Class BuchungenFIBU
        Private m_ConnectFileExtern As String = ""
        Private m_ConnectGecko As String = ""

        Public Sub New(pImportFile As String, connectStringGecko As String)
            m_ConnectFileExtern = pImportFile
            m_ConnectGecko = connectStringGecko
        End Sub

        ''' <summary>
        ''' The bookings of the import file, or the message of Vars.Check or of the reader as
        ''' ErrorMessage.
        ''' </summary>
        Public Function GetData(pFallBereichID As String) As ImportResult
            Dim pRückgabe As New ImportResult
            Dim params As New Karteien.Mandant.CurrentParameter(Karteien.Mandant.GruppeCd.Alle, m_ConnectGecko)
            pRückgabe.ErrorMessage = Vars.Check(Vars.KindOfImport.BuchungenFiBu, params)
            If pRückgabe.ErrorMessage.Length Then Return pRückgabe

            ' Check lets only NEST and NSP through for bookings.
            If Vars.GetUmsystem(False, params) = Vars.Code.Nest Then
                Return New Nest.BuchungenFIBU(m_ConnectFileExtern, m_ConnectGecko).GetData(pFallBereichID, pRückgabe)
            End If
            Return New NewSystemPublic.BuchungenFIBU(m_ConnectFileExtern).GetData(pFallBereichID, pRückgabe)
        End Function

        ''' <summary>
        ''' Filled by Nest.BuchungenFIBU.GetData and NewSystemPublic.BuchungenFIBU.GetData: the
        ''' bookings read from an outside system's export, or the error that stopped the read.
        ''' </summary>
        Public Class ImportResult
            ''' <summary>"" when the export was read.</summary>
            Public ErrorMessage As String = ""
            ''' <summary>One row per booking; every column holds text.</summary>
            Public Buchungen As DataTable

            Public Sub New()
                Buchungen = New DataTable("Buchungen")
                For Each c As String In {"Kostenart", "Soll_Konto", "Einzelkonto", "Datum", "Betrag", "Buchungstext"}
                    Buchungen.Columns.Add(c, GetType(String))
                Next
            End Sub
        End Class
    End Class
End Namespace
