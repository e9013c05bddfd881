Imports System.Net
Imports System.Net.Sockets

Public Class Network
    ''' <summary>
    ''' Hostnamen des Computers als Namen oder als IP ermitteln
    ''' </summary>
    ''' <param name="hostName"></param>
    ''' <returns>Hostname vom System als String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetHostName(ByVal hostName As String) As String

        Try
            'IPHostEntryObjekt erstellen
            Dim ipHost As IPHostEntry = Dns.GetHostEntry(hostName)

            'Liste der IP-Adressen
            Dim ips As IPAddress() = ipHost.AddressList

            'Liste der Aliasnamen
            Dim aliases As String() = ipHost.Aliases

            'Wandelt die Domain in einen Namen um
            If Not ipHost.HostName.Length = 0 Then
                Return ipHost.HostName
            ElseIf Not aliases.Length = 0 Then
                Return aliases(0)
            ElseIf Not ips.Length = 0 Then
                Return ips(0).ToString()
            End If


        Catch ex As SocketException
            Console.WriteLine("SocketException caught!!!")
            Console.WriteLine("Source : " & ex.Source)
            Console.WriteLine("Message : " & ex.Message)
        Catch ex As ArgumentNullException
            Console.WriteLine("ArgumentNullException caught!!!")
            Console.WriteLine("Source : " & ex.Source)
            Console.WriteLine("Message : " & ex.Message)
        Catch ex As Exception
            Console.WriteLine("Exception caught!!!")
            Console.WriteLine("Source : " & ex.Source)
            Console.WriteLine("Message : " & ex.Message)
        End Try

        Return ""
    End Function

End Class
