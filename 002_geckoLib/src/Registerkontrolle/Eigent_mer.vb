' Stores and reads which addresses are linked to which parcels for a case, in the table
' PendenzAdrParz, with each link tagged by a group code. Items.Read joins that table with Adresse
' and turns each row into an Item. GetItems flattens those Items into a four-column display table.
' Add takes the ownership kind and share from the first Karteien.Grundeigentümer entry of each
' parcel and stores the link through Item.Save, which updates a row or inserts one. The two delete
' functions remove links by address or by parcel, and every path pads ZNR to two digits so that
' "5" and "05" address the same rows.
Imports gecko.lib.Data

Namespace Registerkontrolle

Public Class Eigentümer

  ''' <summary>
  ''' Used as the table name by Items.Read, Item.Save and both delete functions, so all of them work
  ''' on the same rows.
  ''' </summary>
  Private Const mTableName As String = "PendenzAdrParz"


  ''' <summary>
  ''' Holds the group codes stored in the TYP column: "G" for the existing ownership and "N" for the
  ''' new one. The dummy field is there because a VB Structure must declare at least one instance
  ''' member.
  ''' </summary>
  Public Structure TYP
    Dim dummy As String
    Const Bestehend As String = "G"
    Const Neu As String = "N"
  End Structure


  ''' <summary>
  ''' Maps a group code to its German caption. Any other code, including an empty one, gives an
  ''' empty string.
  ''' </summary>
  Public Shared ReadOnly Property GruppenName(ByVal GruppenCd As String) As String
    Get
      Select Case GruppenCd
        Case Eigentümer.TYP.Neu
          Return "Neue Eigentümerschaft"
        Case Eigentümer.TYP.Bestehend
          Return "Bisherige Eigentümerschaft"
        Case Else
          Return ""
      End Select
    End Get
  End Property


  ''' <summary>
  ''' Returns one display row per stored link of the given case and group, with the columns Name,
  ''' Adresse, Eigentumsart and Anteil, all as strings. It gets its data from Items.Read and the
  ''' Item name and address properties.
  ''' </summary>
  Public Shared Function GetItems(ByVal fallBereichID As String,
                                  ByVal fallID As String,
                                  ByVal fallZNR As String,
                                  ByVal pGruppe As String,
                                  ByVal connectString As String) As DataTable
    Dim filter As String
    Dim items As Items
    Dim item As Item
    Dim dt As New DataTable
    Dim dr As DataRow
    With dt
      .Columns.Add("Name", Type.GetType("System.String"))
      .Columns.Add("Adresse", Type.GetType("System.String"))
      .Columns.Add("Eigentumsart", Type.GetType("System.String"))
      .Columns.Add("Anteil", Type.GetType("System.String"))
    End With
    items = New Items
    ' Columns are qualified with the table name because the query in Items.Read joins
    ' PendenzAdrParz with Adresse. Single quotes are doubled so that the values stay inside the
    ' SQL literals.
    filter = "PendenzAdrParz.BEREICH='" & Replace(fallBereichID, "'", "''") & "'"
    filter &= " And PendenzAdrParz.FALLID='" & Replace(fallID, "'", "''") & "'"
    ' Padded the same way as in Save, e.g. "7" becomes "07". Values of two or more characters are
    ' left as they are.
    filter &= " And PendenzAdrParz.ZNR='" & Replace(fallZNR.PadLeft(2, "0"), "'", "''") & "'"
    filter &= " And PendenzAdrParz.TYP='" & Replace(pGruppe, "'", "''") & "'"
    ' An empty sort expression makes Read order by ID and then TYP.
    items.Read(filter, "", connectString)
    For Each item In items.List
      dr = dt.NewRow
      dr.Item("Name") = item.EigentümerName
      dr.Item("Adresse") = item.EigentümerAdresse
      dr.Item("Eigentumsart") = item.EigentumsArt
      ' Shown as a fraction, e.g. numerator 1 and denominator 2 give "1/2". A link saved without a
      ' known share shows "0/0".
      dr.Item("Anteil") = item.AnteilZähler.ToString & "/" & item.AnteilNenner.ToString
      dt.Rows.Add(dr)
    Next
    GetItems = dt
  End Function


  ''' <summary>
  ''' Links one address to every parcel in alParzelle and returns the first error message from Save,
  ''' or an empty string. adressTyp becomes the TYP key, with "N" used when it is empty.
  ''' </summary>
  Public Shared Function Add(ByVal bereichID As String,
                             ByVal fallID As String,
                             ByVal fallZNR As String,
                             ByVal adressID As String,
                             ByVal adressTyp As String,
                             ByVal alParzelle As String(),
                             ByVal benutzerID As String,
                             ByVal connectString As String) As String
    Dim idx As Int32
    Dim parzellenID As String
    Dim grundeigentümer As Karteien.Grundeigentümer.Items
    Dim grundeigentümerItem As Karteien.Grundeigentümer.Item
    Dim eigentümerItem As Item

    ' info: bereich, fall, fallznr sind primaritäten

    fallZNR = fallZNR.PadLeft(2, "0")

    ' Parcels are handled one at a time. Nothing or empty entries are skipped, and so are links
    ' that already exist, so repeating the call with the same parcels writes nothing new.
    For idx = 0 To alParzelle.Length - 1

      parzellenID = alParzelle(idx)
      If parzellenID Is Nothing Then Continue For
      If parzellenID.Length = 0 Then Continue For
      If IsExisting(bereichID, fallID, fallZNR, adressID, adressTyp, parzellenID, connectString) = True Then Continue For

      Dim parzellenEignerAnteilZähler As Integer
      Dim parzellenEignerAnteilNenner As Integer
      Dim eigentumsart As String = ""
      parzellenEignerAnteilZähler = 0
      parzellenEignerAnteilNenner = 0
      ' Only the first owner entry found for this parcel and address is used. If there is none,
      ' the link is saved with an empty ownership kind and a 0/0 share, which passes Save's share
      ' check.
      grundeigentümer = New gecko.lib.Karteien.Grundeigentümer.Items
      grundeigentümer.Read(parzellenID, False, adressID, connectString)
      If grundeigentümer IsNot Nothing Then
        If grundeigentümer.List.Count <> 0 Then
          grundeigentümerItem = grundeigentümer.List.Item(0)
          eigentumsart = grundeigentümerItem.EigentumsArt
          parzellenEignerAnteilZähler = grundeigentümerItem.EigentümerAnteilZähler
          parzellenEignerAnteilNenner = grundeigentümerItem.EigentümerAnteilNenner
        End If
      End If

      eigentümerItem = New Item
      eigentümerItem.FallBereich = bereichID
      eigentümerItem.FallID = fallID
      eigentümerItem.FallZNR = fallZNR
      eigentümerItem.ParzelleID = parzellenID
      eigentümerItem.AdressID = adressID
      eigentümerItem.EigentumsArt = eigentumsart
      eigentümerItem.AnteilZähler = parzellenEignerAnteilZähler
      eigentümerItem.AnteilNenner = parzellenEignerAnteilNenner
      ' An empty type falls back to TYP.Neu ("N").
      If adressTyp.Length = 0 Then
        eigentümerItem.TYP = "N" ' Neu erzeugt vom Bewilligungsempfäner
      Else
        eigentümerItem.TYP = adressTyp ' aus Pendenzendourchlauf
      End If

      ' The first failing save ends the method with its message. Parcels saved earlier in the loop
      ' stay in the table, because nothing here undoes them.
      Add = eigentümerItem.Save(benutzerID, connectString)
      If Add.Length <> 0 Then Exit Function
    Next

    ' Reached when every save succeeded or no parcel was processed, including for an empty array.
    Add = String.Empty
  End Function


  ''' <summary>
  ''' True when a row matches all six key columns that Save also uses: BEREICH, FALLID, ZNR, parcel
  ''' ID, address ID2 and TYP. Only the existence of a row matters, and the selected LC value is
  ''' ignored.
  ''' </summary>
  Public Shared ReadOnly Property IsExisting(ByVal bereichID As String,
                                             ByVal fallID As String,
                                             ByVal fallZNR As String,
                                             ByVal adressID As String,
                                             ByVal adressTyp As String,
                                             ByVal parzelleID As String,
                                             ByVal connectString As String) As Boolean
    Get
      Dim filter As String
      Dim alData As ArrayList

      ' info: bereich, fall, fallznr sind primaritäten

      IsExisting = False
      fallZNR = fallZNR.PadLeft(2, "0")

      filter = "Select LC From PendenzAdrParz"
      filter &= " Where FALLID='" & Replace(fallID, "'", "''") & "'"
      filter &= " And ZNR='" & Replace(fallZNR, "'", "''") & "'"
      filter &= " And BEREICH='" & Replace(bereichID, "'", "''") & "'"
      filter &= " And ID='" & Replace(parzelleID, "'", "''") & "'"
      filter &= " And ID2='" & Replace(adressID, "'", "''") & "'"
      filter &= " And " & "TYP" & "='" & Replace(adressTyp, "'", "''") & "'"
      alData = gecko.lib.Data.Db.LoadDataArray(filter, connectString)
      ' A Nothing result or an empty result leaves the value at False.
      If alData IsNot Nothing Then If alData.Count <> 0 Then IsExisting = True
    End Get
  End Property


  ''' <summary>
  ''' Removes the links of one address within a case. Without a parcel ID it removes them for all
  ''' parcels, and with one it removes only that parcel's link. Required values that are empty are
  ''' rejected with a message, and nothing is deleted.
  ''' </summary>
  Public Shared Function DeleteByAdresse(ByVal bereichID As String,
                                         ByVal fallID As String,
                                         ByVal fallZNR As String,
                                         ByVal adressID As String,
                                         ByVal adressTyp As String,
                                         ByVal parzelleID As String,
                                         ByVal connectString As String) As String
    Dim sql As String
    Dim msg As String
    Dim pk() As String
    Dim data() As String

    If fallID.Length = 0 Then Return "FALLID nicht definiert"
    If fallZNR.Length = 0 Then Return "ZNR nicht definiert"
    If bereichID.Length = 0 Then Return "BEREICH nicht definiert"
    If adressID.Length = 0 Then Return "ID Kontakt nicht definiert"
    If adressTyp.Length = 0 Then Return "TYP Kontakt nicht definiert"
    fallZNR = fallZNR.PadLeft(2, "0")

    ' Adressen werden in der Verfügung (Hauptadresse) und der 
    ' Beschwerde (Hauptadresse und Vertreter) empfangen
    ' Zuordnung der Parzellen ist nur auf der Hauptadresse
    If Geschäft.AdressenHasSubItems(bereichID, adressTyp) = True Then
      ' Runs only when Geschäft.AdressenHasSubItems is true for this type. Rows that point to this
      ' address through TOPID are deleted first. If that delete fails, its message is returned and
      ' the main delete is not attempted.
      sql = "DELETE FROM PendenzAdrParz"
      sql &= " WHERE BEREICH='" & Replace(bereichID, "'", "''") & "'"
      sql &= " AND FALLID='" & Replace(fallID, "'", "''") & "'"
      sql &= " AND ZNR='" & Replace(fallZNR, "'", "''") & "'"
      sql &= " AND TYP='" & Replace(adressTyp, "'", "''") & "'"
      sql &= " AND TOPID='" & Replace(adressID, "'", "''") & "'"
      msg = gecko.lib.Data.Db.DbsExecuteNoneQuery(sql, connectString)
      If msg.Length <> 0 Then Return msg
    End If

    ' Five key columns are used, or six when a parcel ID is given. Leaving out ID widens the
    ' delete to every parcel of the address.
    ReDim pk(4)
    ReDim data(4)
    If parzelleID.Length <> 0 Then
      ReDim pk(5)
      ReDim data(5)
    End If
    pk(0) = "BEREICH" : data(0) = bereichID
    pk(1) = "FALLID" : data(1) = fallID
    pk(2) = "ZNR" : data(2) = fallZNR
    pk(3) = "ID2" : data(3) = adressID.Trim
    pk(4) = "TYP" : data(4) = adressTyp
    If parzelleID.Length <> 0 Then
      pk(5) = "ID" : data(5) = parzelleID.Trim
    End If

    DeleteByAdresse = gecko.lib.Data.Db.RecDel(mTableName, pk, data, connectString)
  End Function


  ''' <summary>
  ''' Removes every link of one parcel within a case, whatever the address or TYP. It returns a
  ''' message when a required value is empty and otherwise returns the result of RecDel.
  ''' </summary>
  Public Shared Function DeleteByParzelle(ByVal bereichID As String,
                                          ByVal fallID As String,
                                          ByVal fallZNR As String,
                                          ByVal parzelleID As String,
                                          ByVal connectString As String) As String
    Dim pk() As String
    Dim data() As String

    If fallID.Length = 0 Then Return "FALLID nicht definiert"
    If fallZNR.Length = 0 Then Return "ZNR nicht definiert"
    If bereichID.Length = 0 Then Return "BEREICH nicht definiert"
    If parzelleID.Length = 0 Then Return "ID Parzelle nicht definiert"
    fallZNR = fallZNR.PadLeft(2, "0")

    ReDim pk(3)
    ReDim data(3)
    pk(0) = "BEREICH" : data(0) = bereichID
    pk(1) = "FALLID" : data(1) = fallID
    pk(2) = "ZNR" : data(2) = fallZNR
    pk(3) = "ID" : data(3) = parzelleID.Trim

    DeleteByParzelle = gecko.lib.Data.Db.RecDel(mTableName, pk, data, connectString)
  End Function


  ''' <summary>
  ''' Typed list over CollectionBase, so that elements come back as Item. Add is Friend, so only
  ''' code in this assembly can append through it.
  ''' </summary>
  Public Class ItemsCollection
    Inherits CollectionBase

    Default Public Property Item(ByVal index As Int32) As Item
      Get
        Item = CType(MyBase.List.Item(index), Item)
      End Get
      Set(value As Item)
        MyBase.List.Item(index) = value
      End Set
    End Property

    Friend Function Add(ByVal value As Item) As Int32
      Add = MyBase.List.Add(value)
    End Function

  End Class


  ''' <summary>
  ''' Holds the Item objects produced by Read in List.
  ''' </summary>
  Public Class Items

    Private _items As New ItemsCollection

    Public Property List As ItemsCollection
      Get
        List = _items
      End Get
      Set(value As ItemsCollection)
        _items = value
      End Set
    End Property

    ''' <summary>
    ''' Appends one Item for each joined row. It does not clear List first, so a second Read on the
    ''' same instance adds to the earlier results. filterExpression is pasted into the WHERE clause
    ''' as it is, so callers have to escape its values, as GetItems does.
    ''' </summary>
    Public Sub Read(ByVal filterExpression As String,
                    ByVal sortExpression As String,
                    ByVal connectString As String)
      Dim sql, key As String
      Dim dt As DataTable
      Dim dr As DataRow
      Dim item As Item
      Dim tableName As String
      Dim nameTable As String

      tableName = mTableName
      nameTable = "Adresse"

      key = sortExpression
      ' Default order when no sort is given: by parcel ID, then by TYP.
      If key.Length = 0 Then key = tableName & ".ID, " & tableName & ".TYP"

      sql = "Select " & tableName & ".*, "
      sql &= nameTable & ".BEZ1 As FullName, "
      sql &= nameTable & ".NACHNAME, "
      sql &= nameTable & ".RUFNAME As Vorname, "
      sql &= nameTable & ".STRASSE, "
      sql &= nameTable & ".PLZ, "
      sql &= nameTable & ".ORT, "
      sql &= nameTable & ".REFID"
      sql = sql & " From " & tableName & ", " & nameTable
      ' The join condition sits in the WHERE clause, so a link whose ID2 has no matching Adresse
      ' row is not returned.
      sql = sql & " Where (" & tableName & ".ID2=" & nameTable & ".ID)"
      If filterExpression.Length <> 0 Then sql = sql & " And " & filterExpression
      sql = sql & " Order By " & key
      ' A Nothing table leaves List unchanged.
      dt = gecko.lib.Data.Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)
      If dt IsNot Nothing Then
        For Each dr In dt.Rows
          item = New Item(dr)
          Me.List.Add(item)
        Next
      End If
    End Sub

  End Class


  ''' <summary>
  ''' One link between a case, a parcel and an address, with its ownership share. The r_ fields are
  ''' filled only from a joined row and are read-only.
  ''' </summary>
  Public Class Item

    Private _bereich As String = String.Empty
    Private _fallID As String = String.Empty
    Private _fallZNR As String = String.Empty
    Private _adressID As String = String.Empty
    Private _parzelleID As String = String.Empty
    Private _anteilNenner As Int32 = 0
    Private _anteilZähler As Int32 = 0
    Private _eigentumsArt As String = String.Empty
    Private _typ As String = String.Empty
    Private _folge As String = String.Empty
    Private _topID As String = String.Empty
    Private r_name As String = String.Empty
    Private r_nachname As String = String.Empty
    Private r_vorname As String = String.Empty
    Private r_strasse As String = String.Empty
    Private r_plz As String = String.Empty
    Private r_ort As String = String.Empty
    Private r_adrRefID As String = String.Empty
    Private r_adresse As String = ""
    Private r_mutiertAm As String
    ''' <summary>
    ''' These two have no initializer, so they stay Nothing for an Item built with the parameterless
    ''' constructor.
    ''' </summary>
    Private r_mutiertDurch As String

    Public Property FallBereich As String
      Get
        FallBereich = _bereich
      End Get
      Set(value As String)
        _bereich = value
      End Set
    End Property

    Public Property FallID As String
      Get
        FallID = _fallID
      End Get
      Set(value As String)
        _fallID = value
      End Set
    End Property

    Public Property FallZNR As String
      Get
        FallZNR = _fallZNR
      End Get

      Set(value As String)
        _fallZNR = value
      End Set
    End Property

    Public Property ParzelleID As String
      Get
        ParzelleID = _parzelleID
      End Get
      Set(value As String)
        _parzelleID = value
      End Set
    End Property

    Public Property AdressID As String
      Get
        AdressID = _adressID
      End Get
      Set(value As String)
        _adressID = value
      End Set
    End Property

    Public Property AnteilZähler As Integer
      Get
        AnteilZähler = _anteilZähler
      End Get
      Set(value As Integer)
        _anteilZähler = value
      End Set
    End Property

    Public Property AnteilNenner As Integer
      Get
        AnteilNenner = _anteilNenner
      End Get
      Set(value As Integer)
        _anteilNenner = value
      End Set
    End Property

    Public Property EigentumsArt As String
      Get
        EigentumsArt = _eigentumsArt
      End Get
      Set(value As String)
        _eigentumsArt = value
      End Set
    End Property

    Public Property TYP As String
      Get
        TYP = _typ
      End Get
      Set(value As String)
        _typ = value
      End Set
    End Property

    ''' <summary>
    ''' Backed by the FOLGE column, which Save writes as "-" when it is empty.
    ''' </summary>
    Public Property Ebene As String
      Get
        Ebene = _folge
      End Get
      Set(value As String)
        _folge = value
      End Set
    End Property

    Public Property TopID As String
      Get
        TopID = _topID
      End Get
      Set(value As String)
        _topID = value
      End Set
    End Property

    ''' <summary>
    ''' Gives "last name first name", e.g. "Muster" and "Anna" give "Muster Anna". When the last
    ''' name is empty, the combined name from BEZ1 is returned instead.
    ''' </summary>
    Public ReadOnly Property EigentümerName As String
      Get
        If r_nachname.Length = 0 Then Return r_name
        Return r_nachname + " " + r_vorname
      End Get
    End Property

    ''' <summary>
    ''' Builds "street, postcode place", e.g. "Dorfstr. 1, 8000 Zürich". Without a street, the
    ''' leading ", " is cut off, giving "8000 Zürich". Only a place gives " Zürich" with a leading
    ''' space, because only ", " is removed.
    ''' </summary>
    Public ReadOnly Property EigentümerAdresse As String
      Get
        Dim result As String = ""
        If r_strasse.Length <> 0 Then result = r_strasse
        If r_plz.Length <> 0 Then result &= ", " & r_plz
        If r_ort.Length <> 0 Then result &= " " & r_ort
        If result.StartsWith(", ") = True Then result = result.Substring(2)
        Return result
      End Get
    End Property

    Public ReadOnly Property EigentümerStrasse As String
      Get
        Return r_strasse
      End Get
    End Property

    Public ReadOnly Property EigentümerPLZ As String
      Get
        Return r_plz
      End Get
    End Property

    Public ReadOnly Property EigentümerOrt As String
      Get
        Return r_ort
      End Get
    End Property

    Public ReadOnly Property EigentümerRefID As String
      Get
        Return r_adrRefID
      End Get
    End Property

    Public ReadOnly Property MutiertAm As String
      Get
        MutiertAm = r_mutiertAm
      End Get
    End Property

    Public ReadOnly Property MutiertDurch As String
      Get
        MutiertDurch = r_mutiertDurch
      End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Expects a row shaped like the result of Items.Read: the link columns come from the table's *
    ''' and the address columns from the aliases there. MDATUM and BENUTZER are taken from the link
    ''' table's own columns.
    ''' </summary>
    Public Sub New(ByVal dr As DataRow)
      CollectData(dr)
    End Sub

    Private Sub CollectData(ByVal dr As DataRow)

      ' Fall
      _bereich = Runtime.Check.IsVar(dr.Item("BEREICH"))
      _fallID = Runtime.Check.IsVar(dr.Item("FALLID"))
      _fallZNR = Runtime.Check.IsVar(dr.Item("ZNR"))
      _parzelleID = Runtime.Check.IsVar(dr.Item("ID"))
      _adressID = Runtime.Check.IsVar(dr.Item("ID2"))
      _eigentumsArt = Runtime.Check.IsVar(dr.Item("EIGENTUMSART"))
      _typ = Runtime.Check.IsVar(dr.Item("TYP"))
      _folge = Runtime.Check.IsVar(dr.Item("FOLGE"))
      _topID = Runtime.Check.IsVar(dr.Item("TOPID"))
      ' The share fields are set only when the value passes Runtime.Check.IsNumeric. Otherwise
      ' they keep their default of 0.
      If Runtime.Check.IsNumeric(Runtime.Check.IsVar(dr.Item("ANTEILNENNER"))) Then _anteilNenner = CType(dr.Item("ANTEILNENNER"), Int32)
      If Runtime.Check.IsNumeric(Runtime.Check.IsVar(dr.Item("ANTEILZAEHLER"))) Then _anteilZähler = CType(dr.Item("ANTEILZAEHLER"), Int32)

      ' Adresse
      r_name = Runtime.Check.IsVar(dr.Item("FullName"))
      r_nachname = Runtime.Check.IsVar(dr.Item("NACHNAME"))
      r_vorname = Runtime.Check.IsVar(dr.Item("Vorname"))
      r_strasse = Runtime.Check.IsVar(dr.Item("STRASSE"))
      r_plz = Runtime.Check.IsVar(dr.Item("PLZ"))
      r_ort = Runtime.Check.IsVar(dr.Item("ORT"))
      r_adrRefID = Runtime.Check.IsVar(dr.Item("REFID"))

      r_mutiertAm = Runtime.Check.IsVar(dr.Item("MDATUM"))
      r_mutiertDurch = Runtime.Check.IsVar(dr.Item("BENUTZER"))
    End Sub


    ''' <summary>
    ''' Validates the fields, fills in defaults and then writes the row: it updates when a row with
    ''' the same six key values exists and inserts otherwise. It returns a message, and Add treats
    ''' an empty message as success.
    ''' </summary>
    Public Function Save(ByVal benutzerID As String,
                         ByVal connectString As String) As String
      Dim colNames As String()
      Dim colValues As String()
      Dim keyNames As String()
      Dim keyValues As String()
      Dim msg As String

      If _bereich.Length = 0 Then Return "BEREICH nicht definiert"
      If _fallID.Length = 0 Then Return "FALLID nicht definiert"
      If _fallZNR.Length = 0 Then Return "ZNR nicht definiert"
      If _parzelleID.Length = 0 Then Return "ID nicht definiert"
      If _adressID.Length = 0 Then Return "ID2 nicht definiert"
      If _typ.Length = 0 Then Return "TYP nicht definiert"
      ' Rejects a numerator larger than the denominator, e.g. 3/2. 0/0 and 1/1 pass, and no other
      ' range is checked.
      If _anteilZähler > _anteilNenner Then Return "Eigentumsanteil: Zähler grösser als Nenner [Fall: " & _bereich & " " & _fallID & " " & _fallZNR & ", Parzelle: " & _parzelleID & "]"
      _fallZNR = _fallZNR.PadLeft(2, "0")
      ' Empty FOLGE and TOPID are stored as "-". The fields themselves are changed, so after a
      ' save this Item shows "-" as well.
      If _folge.Length = 0 Then _folge = "-"
      If _topID.Length = 0 Then _topID = "-"

      ' Schlüssel
      ReDim keyNames(5)
      ' Six key columns identify a row, the same set that IsExisting matches on.
      ReDim keyValues(5)
      keyNames(0) = "BEREICH" : keyValues(0) = _bereich
      keyNames(1) = "FALLID" : keyValues(1) = _fallID
      keyNames(2) = "ZNR" : keyValues(2) = _fallZNR
      keyNames(3) = "ID" : keyValues(3) = _parzelleID
      keyNames(4) = "ID2" : keyValues(4) = _adressID
      keyNames(5) = "TYP" : keyValues(5) = _typ

      ' Felder
      ReDim colNames(10)
      ' Eleven columns are written, the six key columns repeated plus the shares, FOLGE, TOPID and
      ' EIGENTUMSART. The shares are written as their decimal text.
      ReDim colValues(10)
      colNames(0) = "BEREICH" : colValues(0) = _bereich
      colNames(1) = "FALLID" : colValues(1) = _fallID
      colNames(2) = "ZNR" : colValues(2) = _fallZNR
      colNames(3) = "ID" : colValues(3) = _parzelleID
      colNames(4) = "ID2" : colValues(4) = _adressID
      colNames(5) = "TYP" : colValues(5) = _typ
      colNames(6) = "ANTEILNENNER" : colValues(6) = _anteilNenner.ToString
      colNames(7) = "ANTEILZAEHLER" : colValues(7) = _anteilZähler.ToString
      colNames(8) = "FOLGE" : colValues(8) = _folge
      colNames(9) = "TOPID" : colValues(9) = _topID
      colNames(10) = "EIGENTUMSART" : colValues(10) = _eigentumsArt

      ' Decides between update and insert by looking up the key values, so saving the same link
      ' twice changes the existing row instead of adding a second one.
      If gecko.lib.Data.Db.RecIsAdded(mTableName, keyNames, keyValues, connectString, Nothing) = True Then
        ' Update
        msg = gecko.lib.Data.Db.RecEdit(mTableName, colNames, colValues, keyNames, keyValues, benutzerID, connectString, False)
      Else
        ' Add
        msg = gecko.lib.Data.Db.RecAdd(mTableName, colNames, colValues, benutzerID, connectString, False)
      End If
      Return msg
    End Function


  End Class

End Class

End Namespace
