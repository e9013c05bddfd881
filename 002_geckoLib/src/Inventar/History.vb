' Writes and removes booking rows of the InventarHist table. History.Item holds one booking in
' public fields. Its Save validates the required keys, fills in defaults, builds parallel column
' and value arrays, and then either updates the existing row or inserts a new one, returning the
' database layer's result string. The shared Delete removes a row by area and booking ID.
' Validation failures come back as non-empty German message strings.
Imports gecko.lib.Data
Imports gecko.lib.Runtime

Namespace Inventar
''' <summary>
''' Zugriff auf die Tabelle InventarHist.
''' </summary>
''' <remarks></remarks>
Public Class History
  ''' <summary>
  ''' One booking. The fields default to empty strings and zero, so Save can test them with Length.
  ''' </summary>
  Public Class Item
    Public AreaID As String = String.Empty
    Public ID As String = String.Empty
    Public Gruppe As String = String.Empty
    Public InventarNR As String = String.Empty
    Public InventarZNR As String = String.Empty
    Public Notizen As String = String.Empty
    ''' <summary>
    ''' Für den DtoFilter und die Sortierung: DatSort und Year.
    ''' </summary>
    ''' <remarks></remarks>
    Public Datum As String = String.Empty
    ''' <summary>
    ''' Kann -Betrag oder +Betrag sein.
    ''' </summary>
    ''' <remarks></remarks>
    Public Betrag As Double = 0.0
    Public KreditorID As String = String.Empty
    Public Konto As String = String.Empty
    Public BelegNr As String = String.Empty
    Public RechnungsNr As String = String.Empty
    ''' <summary>
    ''' The four key checks run before any field is changed, so a rejected call leaves the item
    ''' untouched. Once they pass, Save changes the item itself (new ID, today's date, '-'
    ''' placeholders), so saving the same item again targets the same row.
    ''' </summary>
    Public Function Save(benutzerID As String, connectString As String) As String
      If AreaID.Length = 0 Then
        Return "AREAID Historybuchung nicht definiert."
      End If
      If InventarNR.Length = 0 Then
        Return "ANLAGE Historybuchung nicht definiert."
      End If
      If InventarZNR.Length = 0 Then
        Return "ZNR Historybuchung nicht definiert."
      End If
      If Gruppe.Length = 0 Then
        Return "TYP Historybuchung nicht definiert."
      End If
      Dim flgNew As Boolean = False
      If ID.Length = 0 Then
        ID = Db.GetNewID()
        flgNew = True
      End If
      ' An invalid or empty Datum becomes today's date in dd.MM.yyyy form, because DATSORT and
      ' JAHR below are derived from it.
      If Not Check.IsDate(Datum) Then
        Datum = Date.Today.ToString("dd.MM.yyyy")
      End If
      ' Empty optional text fields are stored as '-' instead of as empty strings.
      If RechnungsNr.Length = 0 Then
        RechnungsNr = "-"
      End If
      If KreditorID.Length = 0 Then
        KreditorID = "-"
      End If
      If Notizen.Length = 0 Then
        Notizen = "-"
      End If
      If Konto.Length = 0 Then
        Konto = "-"
      End If
      If RechnungsNr.Length = 0 Then
        RechnungsNr = "-"
      End If
      If BelegNr.Length = 0 Then
        BelegNr = "-"
      End If
      Dim retCd As String
      ' The triple AREAID, ID and TYP identifies the row, and TYP takes the Gruppe value.
      Dim idWhr(2) As String
      Dim idVal(2) As String
      idWhr(0) = "AREAID"
      idWhr(1) = "ID"
      idWhr(2) = "TYP"
      idVal(0) = AreaID
      idVal(1) = ID
      idVal(2) = Gruppe
      Dim recWhr(13) As String
      Dim recVal(13) As String
      recWhr(0) = "AREAID"
      recWhr(1) = "ID"
      recWhr(2) = "TYP"
      recWhr(3) = "ANLAGE"
      recWhr(4) = "ZNR"
      recWhr(5) = "DATUM"
      recWhr(6) = "NOTIZ"
      recWhr(7) = "BETRAG"
      recWhr(8) = "KONTO"
      recWhr(9) = "RECHNR"
      recWhr(10) = "BELEG"
      recWhr(11) = "KREDITOR"
      recWhr(12) = "DATSORT"
      recWhr(13) = "JAHR"
      recVal(0) = AreaID
      recVal(1) = ID
      recVal(2) = Gruppe
      recVal(3) = InventarNR
      ' ZNR is zero-padded to three characters, so '7' becomes '007'; longer values are kept
      ' unchanged.
      recVal(4) = InventarZNR.PadLeft(3, "0"c)
      recVal(5) = Datum
      recVal(6) = Notizen
      ' Betrag keeps its sign, and ToString formats it with the current culture.
      recVal(7) = Betrag.ToString()
      recVal(8) = Konto
      recVal(9) = RechnungsNr
      recVal(10) = BelegNr
      recVal(11) = KreditorID
      ' DATSORT and JAHR are recomputed on every Save, so they follow any change to Datum.
      recVal(12) = gFormat.ConvDatum(Datum, True)
      recVal(13) = Extrakt.Datum(Datum, "y")
      ' If the key triple already exists, the row is edited under that key. Otherwise a new row is
      ' added with all fourteen columns.
      If Db.RecIsAdded("InventarHist", idWhr, idVal, connectString, Nothing) Then
        retCd = Db.RecEdit("InventarHist", recWhr, recVal, idWhr, idVal, benutzerID, connectString, False)
      Else
        retCd = Db.RecAdd("InventarHist", recWhr, recVal, benutzerID, connectString, False)
      End If
      Return retCd
    End Function
  End Class
  ''' <summary>
  ''' The key here is AREAID and ID only; TYP is not used, unlike in Save. An empty area or ID
  ''' returns a message without calling the database.
  ''' </summary>
  Public Shared Function Delete(strBuchungsID As String, strAreaID As String, connectString As String) As String
    If strAreaID.Length = 0 Then
      Return "AREAID nicht definiert"
    End If
    If strBuchungsID.Length = 0 Then
      Return "ID nicht definiert"
    End If
    Dim idWhr(1) As String
    Dim idVal(1) As String
    idWhr(0) = "AREAID"
    idWhr(1) = "ID"
    idVal(0) = strAreaID
    idVal(1) = strBuchungsID
    Dim retCd As String = Db.RecDel("InventarHist", idWhr, idVal, connectString)
    Return retCd
  End Function
End Class
End Namespace
