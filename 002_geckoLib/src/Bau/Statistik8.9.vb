Imports gecko.runtime
Imports System
Imports System.Data
Imports System.Collections
Imports gecko.runtime.DataLayer
Imports gecko.[lib].Karteien

Namespace Bau
Partial Public Class Statistik8
   ''' <summary>
   ''' Column names of the statistics table, used by Save as key and field names; Visual Basic
   ''' requires a structure to have at least one instance member, which the string field provides.
   ''' </summary>
   Public Structure DefTbl
      Private Dummy As String
      Public Const FALLID = "FALLID"
      Public Const ZNR = "ZNR"
      Public Const VERBUCHT = "VERBUCHT"
      Public Const JAHR = "JAHR"
      Public Const EGID = "EGID"
      Public Const GEBID = "GEBID"
      Public Const NEU = "NEU"
   End Structure

   ''' <summary>
   ''' Project status values kept as string codes, with the same single instance field so the
   ''' structure compiles.
   ''' </summary>
   Public Structure ProjektStatus
      Public Dummy As String
      Const Eingereicht = "6701"
      Const Bewilligt = "6702"
      Const BauBegonnen = "6703"
      Const BauBeendet = "6704"
      Const Sistiert = "6706"
      Const Abgelehnt = "6707"
      Const NichtRealisiert = "6708"
      Const Annulliert = "6700"
      Const Zurückgezogen1 = "6709"
   End Structure

   Partial Public Class Wohnung
      Partial Public Class Item
         ''' <summary>
         ''' Together with _wohnungID, the case ID and ZNR form the key that Save looks up; the
         ''' empty-string defaults let Save's length checks detect values that were never set.
         ''' </summary>
         Private _fallID As String = ""
         Private _fallZNR As String = ""
         Private _letztePublikation As String = ""

         Private _gebäudeID As String = ""
         Private _gebäudeEGID As String = ""
         Private _parzelleID As String = ""

         Private _eingangID As String = ""
         Private _eingangEDID As String = ""
         Private _eingangNR As String = ""

         Private _wohnungID As String = ""
         Private _wohnungNrGecko As String = ""
         Private _wohnungEWID As String = ""
         Private _wohnungWBAWID As String = ""

         Private _strasse As String = ""
         Private _hausNr As String = ""

         Public Property WohnungWBAWID() As String
            Get
               Return _wohnungWBAWID
            End Get
            Set(ByVal value As String)
               _wohnungWBAWID = value
            End Set
         End Property

         ''' <summary>
         ''' In this code only CollectData assigns _item, so an item built with the parameterless
         ''' constructor returns whatever _item holds without having filled it.
         ''' </summary>
         Public ReadOnly Property Wohnung() As Karteien.Wohnung.Item
            Get
               Return _item
            End Get
         End Property


         Public Sub New()

         End Sub

         ''' <summary>
         ''' Expects a row shaped like the result of Items.Read, containing every column CollectData
         ''' reads, including the Wohnung columns pulled in by "Wohnung.*".
         ''' </summary>
         Public Sub New(ByVal dr As DataRow)
            CollectData(dr)
         End Sub

         ''' <summary>
         ''' Copies the joined row first into the private key fields used by Save, then into a new
         ''' register dwelling item; text columns go through Format.ToString, and room count and
         ''' area go through Validation.ToInteger and Validation.ToSingle.
         ''' </summary>
         Private Sub CollectData(ByVal dr As DataRow)
            _fallID = Format.ToString(dr("FALLID"))
            _fallZNR = Format.ToString(dr("ZNR"))
            _letztePublikation = Format.ToString(dr("WDATEXP"))
            _gebäudeID = Format.ToString(dr("GEBID"))
            _gebäudeEGID = Format.ToString(dr("EGID"))
            _parzelleID = Format.ToString(dr("PARZNR"))
            _eingangID = Format.ToString(dr("EINGID"))
            _eingangNR = Format.ToString(dr("EINGNR"))

            _eingangEDID = Format.ToString(dr("EDID"))
            ' Strips leading zeros from a numeric EDID by converting it to an integer and back, so
            ' "007" becomes "7"; a non-integer value is kept unchanged.
            If Validation.IsInteger(_eingangEDID) Then _eingangEDID = CType(_eingangEDID, Integer).ToString

            _wohnungID = Format.ToString(dr("ID"))
            _wohnungNrGecko = Format.ToString(dr("WHGNR"))     'Gecko-ID
            _wohnungEWID = Format.ToString(dr("EWID"))
            _wohnungWBAWID = Format.ToString(dr("WBAWID"))

            ' A fresh register item is built on every call, so earlier values are not carried
            ' over.
            _item = New Karteien.Wohnung.Item
            ' Hier Daten zuweisen
            _item.GebäudeID = _gebäudeID
            _item.GebäudeEGID = _gebäudeEGID
            _item.EingangID = _eingangID
            _item.EingangEINGNR = _eingangNR
            _item.EingangEDID = _eingangEDID

            _item.WohnungsID = _wohnungID
            _item.EWID = _wohnungEWID
            _item.ExternalDwellingID = _wohnungWBAWID

            _item.WohnungsNrGecko = _wohnungNrGecko
            _item.WohnungsNrAmtlich = Format.ToString(dr("AMTLWHGNR"))

            _item.Bezeichnung = Format.ToString(dr("WBEZ"))
            _item.EingangsNrPhysisch = Format.ToString(dr("WEINR"))
            _item.Stockwerk = Format.ToString(dr("WSTWK"))
            _item.Küche = Format.ToString(dr("WKCHE"))
            _item.JahrBau = Format.ToString(dr("WBAUJ"))
            _item.JahrAbbruch = Format.ToString(dr("WABBJ"))

            _item.GemeindeNr = Format.ToString(dr("GDENR"))
            _item.AnzahlZimmer = Validation.ToInteger(dr("WAZIM"))
            _item.Fläche = Validation.ToSingle(dr("WAREA"))
            _item.Datenquelle = Format.ToString(dr("QUELLE"))
            _item.Status = Format.ToString(dr("WSTAT"))
         End Sub


         ''' <summary>
         ''' Returns an empty or failure message instead of throwing: the first missing key field
         ''' yields a fixed German text, otherwise the DataLayer result's ErrorMessage is returned.
         ''' </summary>
         Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
            ' Prüfen, ob wirklich eine Wohnung zum Speichern vorhanden ist
            If _fallID.Length = 0 Then Return "FALLID nicht definiert"
            If _fallZNR.Length = 0 Then Return "FALLZNR nicht definiert"
            If _gebäudeID.Length = 0 Then Return "GEBID nicht definiert"
            If _eingangID.Length = 0 Then Return "EINGID nicht definiert"
            If _wohnungID.Length = 0 Then Return "WHGID nicht definiert"
            If _wohnungNrGecko.Length = 0 Then Return "WHGNR nicht definiert"

            ' The EDID normalisation is repeated here so a stored value such as "012" is written
            ' as "12".
            If Validation.IsInteger(_eingangEDID) Then _eingangEDID = CType(_eingangEDID, Integer).ToString
            ' A missing EWID is written as "0" rather than as an empty string.
            If _wohnungEWID.Length = 0 Then _wohnungEWID = "0"

            ' The row is identified by case ID, ZNR and WHGID, in the same order as vals.
            Dim pks() As String = New String() {Statistik8.DefTbl.FALLID, Statistik8.DefTbl.ZNR, Statistik8.Wohnung.DefTbl.WHGID}
            Dim vals() As String = New String() {_fallID, _fallZNR, _wohnungID}
            ' Dim flds(5) creates six slots (indices 0 to 5), which is exactly the set of columns
            ' an update writes.
            Dim flds(5) As String
            Dim txts(5) As String

            Dim defined As Boolean = False

            ' bereits in Statistik erfasst
            If DataLayer.RowIsAdded(cConstructionProjectDwelling, pks, vals, connectString, pt, False) Then
               defined = True
            Else
               ReDim flds(10)
               ReDim txts(10)
            End If

            flds(0) = Statistik8.Wohnung.DefTbl.WHGNR      'Gecko-ID
            flds(1) = Statistik8.Wohnung.DefTbl.EWID       'Wohnungs ID
            flds(2) = Statistik8.Wohnung.DefTbl.GEBID
            flds(3) = Statistik8.Wohnung.DefTbl.EGID
            flds(4) = Statistik8.Wohnung.DefTbl.EINGID
            flds(5) = Statistik8.Wohnung.DefTbl.EDID

            ' Only a new row receives JAHR, VERBUCHT and the three key columns; an update never
            ' touches its key or booking flag.
            If Not defined Then   'Neufeld sind nur bei ungleich
               flds(6) = Statistik8.DefTbl.JAHR
               flds(7) = Statistik8.DefTbl.VERBUCHT
               flds(8) = Statistik8.DefTbl.FALLID
               flds(9) = Statistik8.DefTbl.ZNR
               flds(10) = Statistik8.Wohnung.DefTbl.WHGID
            End If


            txts(0) = _wohnungNrGecko
            txts(1) = _wohnungEWID
            txts(2) = _gebäudeID
            txts(3) = _gebäudeEGID
            txts(4) = _eingangID
            txts(5) = _eingangEDID

            If Not defined Then   'Neufeld sind nur bei ungleich
               ' New rows start with the year "0000"; the positions in txts must match those in
               ' flds index for index.
               txts(6) = "0000"
               txts(7) = "N"      ' default Geschäft wird von der Verbuchung erst übernommen, wenn entsprechender Flag auf J gesetzt wird
               txts(8) = _fallID
               txts(9) = _fallZNR
               txts(10) = _wohnungID
            End If

            ' For an existing row the update is chosen by the same pks and vals used in the
            ' existence check; for a new row, AddRow receives the key values inside flds and txts.
            Dim result As DbOperationResult
            If defined Then
               result = DataLayer.UpdateRow(cConstructionProjectDwelling, pks, vals, flds, txts, benutzerID, connectString, pt, False, False)
            Else
               result = DataLayer.AddRow(cConstructionProjectDwelling, flds, txts, benutzerID, connectString, pt, False)
            End If

            Return result.ErrorMessage

         End Function

      End Class

      ''' <summary>
      ''' Loads dwelling statistics rows through one SQL query and wraps each row in a
      ''' Statistik8.Wohnung.Item held in List.
      ''' </summary>
      Public Class Items
         Private _items As ItemsCollection

         Public Property List() As ItemsCollection
            Get
               Return _items
            End Get
            Set(ByVal Value As ItemsCollection)
               _items = Value
            End Set
         End Property

         Public Sub New()
            _items = New ItemsCollection
         End Sub

         ''' <summary>
         ''' Joins the statistics table with Wohnung on WHGID = ID, with BauBuildEnt on case ID, ZNR
         ''' and EINGID, and with Gebaeude on GEBID = ID, so a row without a match in every table is
         ''' left out.
         ''' </summary>
         Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
            Dim table As String = cConstructionProjectDwelling

            Dim t1 As String = "Wohnung"
            Dim t2 As String = "BauBuildEnt"
            Dim t3 As String = "Gebaeude"

            Dim orderClause As String = sortExpression
            ' An empty sortExpression falls back to ordering by case, ZNR, EGID, EDID and then
            ' WHGNR.
            If orderClause.Length = 0 Then
               orderClause = table & ".FALLID"
               orderClause &= ", " & table & ".ZNR"
               orderClause &= ", " & table & ".EGID"
               orderClause &= ", " & table & ".EDID"
               orderClause &= ", " & table & ".WHGNR"
            End If

            Dim sql As String
            sql = "SELECT " & table & ".FALLID"
            sql &= ", " & table & ".ZNR"
            sql &= ", " & table & ".VERBUCHT"
            sql &= ", " & table & ".WDATEXP"
            sql &= ", " & t2 & ".EINGNR"     ' Eingang nr
            sql &= ", " & t3 & ".PARZNR"     ' Parzellen nr aus dem Gebäude

            ' Felder der Liste
            sql &= ", " & t1 & ".*"

            sql &= " FROM " & table & ", " & t1 & ", " & t2 & ", " & t3
            sql &= " WHERE (" & table & ".WHGID=" & t1 & ".ID)"
            sql &= " And (" & table & ".FALLID=" & t2 & ".FALLID)"
            sql &= " And (" & table & ".ZNR=" & t2 & ".ZNR)"
            sql &= " And (" & table & ".EINGID=" & t2 & ".EINGID)"
            sql &= " And (" & table & ".GEBID=" & t3 & ".ID)"
            ' Rows whose LC flag is 'J' are skipped.
            sql &= " And " & table & ".LC<>'J'"          ' gelöschte Wohnungen nicht aufnehmen

            ' Filter anfügen
            If filterExpression.Length <> 0 Then
               ' The filter is appended as raw SQL after "And", so it must use the table-qualified
               ' column names of this query.
               sql &= " And " & filterExpression
            End If

            sql &= " ORDER BY " & orderClause

            ' If GetData returns Nothing the list is left as it was; rows are added to the
            ' existing list without clearing it, so a second call to Read appends to the first
            ' result.
            Dim table1 As DataTable = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)

            If Not table1 Is Nothing Then
               For Each dr As DataRow In table1.Rows
                  Dim wohnungItem As Statistik8.Wohnung.Item = New Statistik8.Wohnung.Item(dr)
                  Me.List.Add(wohnungItem)
               Next dr
            End If
         End Sub

      End Class

      ''' <summary>
      ''' Typed wrapper over CollectionBase that casts its stored objects back to
      ''' Statistik8.Wohnung.Item; Add is Friend, so only code in this assembly can add items
      ''' through it.
      ''' </summary>
      Public Class ItemsCollection
         Inherits CollectionBase

         Public Sub New()

         End Sub

         Default Public Property Item(ByVal index As Integer) As Statistik8.Wohnung.Item
            Get
               ' Reading an index outside the list's range fails in the underlying list.
               Return CType(List(index), Statistik8.Wohnung.Item)
            End Get
            Set(ByVal Value As Statistik8.Wohnung.Item)
               List(index) = Value
            End Set
         End Property

         Friend Function Add(ByVal value As Statistik8.Wohnung.Item) As Integer
            Return (List.Add(value))
         End Function
      End Class

      ''' <summary>
      ''' Column names specific to the dwelling statistics table; GEBID and EGID repeat names that
      ''' also appear in the outer DefTbl.
      ''' </summary>
      Public Structure DefTbl
         Private Dummy As String
         Public Const WHGID = "WHGID"
         Public Const WHGNR = "WHGNR"
         Public Const EWID = "EWID"
         Public Const WDATEXP = "WDATEXP"
         Public Const LC = "LC"
         Public Const GEBID = "GEBID"
         Public Const EGID = "EGID"
         Public Const EINGID = "EINGID"
         Public Const EDID = "EDID"
      End Structure

   End Class

End Class
End Namespace
