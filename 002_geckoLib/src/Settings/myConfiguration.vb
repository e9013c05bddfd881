' Reads a single key from the application's appSettings, returning Nothing when the key is absent.
Option Explicit On

Imports System.Configuration

Namespace Settings
Public Class myConfiguration

    Private Shared Function ReadValue(ByVal vKeyName As String) As String
        Dim settings As System.Collections.Specialized.NameValueCollection
        Dim Value As String

        settings = ConfigurationManager.AppSettings
        Value = settings.Get(vKeyName)
        Return Value
    End Function

End Class
End Namespace
