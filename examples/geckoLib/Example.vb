' Example: writes a register card (an area of building permits) with gecko.lib and reads it back.
' Usage: mono gecko.Lib.Example.exe "<gecko connection string>"
Imports gecko.Lib.Data
Imports gecko.Lib.Karteien

Module Example
    Sub Main(args() As String)
        Dim cs = args(0)
        Console.WriteLine("Connection: " & OkOr(Db.CheckConnectString(cs)))
        If Not Db.TableExists("Bereich", cs) Then Console.WriteLine("Create table Bereich: " & OkOr(Db.DbTableCreate("Bereich", cs)))
        Dim card As New Bereich.Item With {.ID = "BG", .Bezeichnung = "Baugesuche", .ModulID = "BAKO"}
        Console.WriteLine("Save card BG: " & OkOr(card.Save("example", cs)))
        Dim items As New Bereich.Items
        items.Read("BAKO", "", "ID", cs)
        For Each it As Bereich.Item In items.List
            Console.WriteLine("Read back: " & it.ID & " | " & it.Bezeichnung & " | " & it.ModulID)
        Next
    End Sub

    Function OkOr(message As String) As String
        Return If(message = "", "ok", message)
    End Function
End Module
