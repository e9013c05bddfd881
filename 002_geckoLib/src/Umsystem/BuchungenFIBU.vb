Namespace Umsystem
    Public Class BuchungenFIBU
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
