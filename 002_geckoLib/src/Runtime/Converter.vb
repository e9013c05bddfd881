Namespace Runtime
    Public Class Converter
        ''' <summary>
        ''' The area (BEREICH) under which a case's fee accounts are kept: the case's own area, as
        ''' Faktura.Item.Save stores it.
        ''' </summary>
        Public Shared Function BereichKonto(bereichID As String) As String
            Return bereichID
        End Function
    End Class
End Namespace
