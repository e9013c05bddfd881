' Manages project schedule tasks in table ProjTermin, each identified by project, ZNR and task ID.
' Add looks up the procedure step with FOLGE '00' for the project type and stores it as a task of
' the project starting on the given date; GetTermine and Items.Read return tasks ordered by FOLGE,
' and Delete removes one by its three-part key. Item turns dates into dd.MM.yyyy or "-" when they
' are assigned, and Save checks the required fields, pads FOLGE, computes the sort columns and
' then updates or inserts.
Option Strict Off
Option Explicit On

Imports gecko.lib.Runtime

Namespace Projekte

Public Class Termine1
   ''' <summary>
   ''' Used by Delete and Item.Save; GetTermine and Items.Read name ProjTermin literally.
   ''' </summary>
   Const cTableName As String = "ProjTermin"

   ''' <summary>
   ''' Termin(e) hinzufügen
   ''' </summary>
   Public Shared Function Add(ByVal pProjektID As String, _
                              ByVal pProjektZNR As String, _
                              ByVal pProjektArt As String, _
                              ByVal pDatum As String, _
                              ByVal userLogin As String, _
                              ByVal connectString As String _
                              ) As String
      ' Only the step with FOLGE '00' of the project type is used; when none is found the function
      ' returns an empty string and saves nothing, just as on success.
      Dim stError As String

      Dim fltE As String

      Dim itemsV As New gecko.lib.Karteien.Verfahrensschritt.Items("PROJ")

      ' The project type is escaped with SqlText before going into the quoted literal.
      fltE = "BEREICH='" + SqlText(pProjektArt) + "'"
      fltE += " And FOLGE='00'"
      itemsV.Read(fltE, String.Empty, connectString)
      If itemsV IsNot Nothing _
      AndAlso itemsV.List.Count Then
         ' Takes the first step the read returned.
         Dim itemV As gecko.lib.Karteien.Verfahrensschritt.Item = itemsV.List(0)
         Dim itemT As New Termine1.Item

         ' The task is written through this class's Item, so it lands in ProjTermin where
         ' GetTermine and Items.Read look for it.
         itemT.ProjektID = pProjektID
         itemT.ProjektZNR = pProjektZNR
         itemT.ProjektArt = pProjektArt
         ' Save pads this value to two digits before storing it.
         itemT.AufgabeFolge = itemV.FolgeNr
         itemT.AufgabeID = itemV.ID
         itemT.AufgabeBEZ = itemV.Bezeichnung
         ' The setter formats the date or stores "-"; DatumEnde is left empty, so Save copies the
         ' start date into it.
         itemT.DatumStart = pDatum
         itemT.Verantwortlich = itemV.Verantwortlich
         itemT.Notizen = ""

         ' The error text from Save is returned unchanged.
         stError = itemT.Save(userLogin, connectString)

         Return stError
      End If

      Return ""
   End Function

   ''' <summary>
   ''' Termin(e) löschen
   ''' </summary>
   Public Shared Function Delete(ByVal pProjektID As String, _
                                 ByVal pProjektZNR As String, _
                                 ByVal aufgabeID As String, _
                                 ByVal connectString As String _
                                 ) As String
      Dim stError As String

      ' Keys and values pair by position. ZNR is not defaulted here, while Save stores an empty
      ' ZNR as "00", so such a task must be deleted with "00".
      Dim Keys() As String = {"PROJEKT", "ZNR", "ID"}
      Dim Values() As String = {pProjektID, pProjektZNR, aufgabeID}

      stError = gecko.lib.Data.Db.RecDel(cTableName, _
                                         Keys, _
                                         Values, _
                                         connectString)

      Return stError
   End Function

   ''' <summary>
   ''' Liefert alle Termine für ein Projekt
   ''' </summary>
   ''' <remarks>Alle Termine aufsteigend nach FOLGE</remarks>
   Public Shared Function GetTermine(ByVal projektID As String, _
                                     ByVal pProjektZNR As String, _
                                     ByVal aufgabeID As String, _
                                     ByVal connectString As String _
                                     ) As DataTable
      ' With an empty aufgabeID all tasks of the project and ZNR are returned, otherwise only that
      ' task; all three values are escaped.
      Dim dtb As DataTable
      Dim SQL As String

      SQL = "SELECT * FROM ProjTermin"
      SQL += " WHERE PROJEKT='" + SqlText(projektID) + "'"
      SQL += " And ZNR='" + SqlText(pProjektZNR) + "'"
      If aufgabeID.Length Then
         SQL += " And ID='" + SqlText(aufgabeID) + "'"
      End If
      SQL += " ORDER BY FOLGE"

      ' The table from GetDataTable is passed on as is; the readers in this file check it for
      ' Nothing before use.
      dtb = gecko.lib.Data.Db.GetDataTable(SQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
      Return dtb
   End Function

   ''' <summary>
   ''' Doubles single quotes for use inside '...' literals; Nothing stays Nothing.
   ''' </summary>
   Private Shared Function SqlText(ByVal value As String) As String
      If value Is Nothing Then Return value
      Return value.Replace("'", "''")
   End Function

   ''' <summary>
   ''' ProjektTermin-Aufgabe
   ''' </summary>
   Public Class Item
      Private _projektID As String = String.Empty
      Private _projektZNR As String = String.Empty
      Private _projArt As String = String.Empty
      Private _id As String = String.Empty
      Private _datumIST As String = String.Empty
      Private _datumStart As String = String.Empty
      Private _datumEnde As String = String.Empty
      Private _bez As String = String.Empty
      Private _folge As String = String.Empty
      Private _verantwortlich As String = String.Empty
      Private _notiz As String = String.Empty
      ''' <summary>
      ''' Unlike the other fields these start as Nothing; they are filled only by CollectData and
      ''' never written by Save.
      ''' </summary>
      Private _mutiertAm As String
      Private _mutiertDurch As String

      Public Property ProjektID As String
         Get
            Return _projektID
         End Get
         Set(ByVal Value As String)
            _projektID = Value
         End Set
      End Property

      Public Property ProjektZNR As String
         Get
            Return _projektZNR
         End Get
         Set(ByVal Value As String)
            _projektZNR = Value
         End Set
      End Property

      Public Property ProjektArt As String
         Get
            Return _projArt
         End Get
         Set(ByVal Value As String)
            _projArt = Value
         End Set
      End Property

      Public Property AufgabeID As String
         Get
            Return _id
         End Get
         Set(ByVal Value As String)
            _id = Value
         End Set
      End Property

      Public Property AufgabeBEZ As String
         Get
            Return _bez
         End Get
         Set(ByVal Value As String)
            _bez = Value
         End Set
      End Property

      Public Property AufgabeFolge As String
         Get
            Return _folge
         End Get
         Set(ByVal Value As String)
            _folge = Value
         End Set
      End Property

      Public Property DatumStart As String
         Get
            Return _datumStart
         End Get
         Set(ByVal Value As String)
            ' A value accepted by Check.IsDate is parsed with Convert.ToDateTime under the current
            ' culture and stored as dd.MM.yyyy; anything else, empty included, is stored as "-".
            If Check.IsDate(Value) Then
               _datumStart = Convert.ToDateTime(Value).ToString("dd.MM.yyyy")
            Else
               _datumStart = "-"
            End If
         End Set
      End Property

      Public Property DatumEnde As String
         Get
            Return _datumEnde
         End Get
         Set(ByVal Value As String)
            If Check.IsDate(Value) Then
               _datumEnde = Convert.ToDateTime(Value).ToString("dd.MM.yyyy")
            Else
               _datumEnde = "-"
            End If
         End Set
      End Property

      Public Property DatumIST As String
         Get
            Return _datumIST
         End Get
         Set(ByVal Value As String)
            If Check.IsDate(Value) Then
               _datumIST = Convert.ToDateTime(Value).ToString("dd.MM.yyyy")
            Else
               _datumIST = "-"
            End If
         End Set
      End Property

      Public Property Verantwortlich As String
         Get
            Return _verantwortlich
         End Get
         Set(ByVal Value As String)
            _verantwortlich = Value
         End Set
      End Property

      Public Property Notizen As String
         Get
            Return _notiz
         End Get
         Set(ByVal Value As String)
            _notiz = Value
         End Set
      End Property

      Public Property MutiertAm As String
         Get
            Return _mutiertAm
         End Get
         Set(value As String)
            _mutiertAm = value
         End Set
      End Property

      Public Property MutiertDurch As String
         Get
            Return _mutiertDurch
         End Get
         Set(value As String)
            _mutiertDurch = value
         End Set
      End Property

      Public Sub New()
      End Sub

      Friend Sub New(ByVal dr As DataRow)
         CollectData(dr)
      End Sub

      ''' <summary>
      ''' Collect data from DataRow and fill member variables
      ''' </summary>
      Private Sub CollectData(ByVal dr As DataRow)
         ' The fields are set directly, so dates read from a row keep their stored text and skip
         ' the setters' formatting.
         Me._projektID = IsVar(dr.Item("PROJEKT"))
         Me._projektZNR = IsVar(dr.Item("ZNR"))
         Me._projArt = IsVar(dr.Item("ART"))
         Me._id = IsVar(dr.Item("ID"))
         Me._folge = IsVar(dr.Item("FOLGE"))
         Me._bez = IsVar(dr.Item("BEZ"))
         Me._verantwortlich = IsVar(dr.Item("VERANTW"))
         Me._notiz = IsVar(dr.Item("NOTIZ"))
         Me._datumStart = IsVar(dr.Item("DATSTART"))
         Me._datumEnde = IsVar(dr.Item("DATENDE"))
         Me._datumIST = IsVar(dr.Item("DATIST"))
         Me._mutiertAm = IsVar(dr.Item("MDATUM"))
         Me._mutiertDurch = IsVar(dr.Item("BENUTZER"))
      End Sub

      ''' <summary>
      ''' Save Values
      ''' </summary>
      Public Function Save(ByVal benutzerID As String, _
                           ByVal connectString As String _
                           ) As String
         Dim stError As String

         ' An empty ZNR defaults to "00", while project, type, ID and FOLGE are required; the
         ' first missing one returns its message and nothing is written.
         If Me._projektID.Length = 0 Then Return "PROJEKT nicht definiert"
         If Me._projektZNR.Length = 0 Then Me._projektZNR = "00"
         If Me._projArt.Length = 0 Then Return "ART nicht definiert"
         If Me._id.Length = 0 Then Return "ID nicht definiert"
         If Me._folge.Length = 0 Then Return "FOLGE nicht definiert"

         ' E.g. "5" becomes "05" and "12" stays as is, so one- and two-digit steps compare in
         ' numeric order as text.
         Me._folge = Me._folge.PadLeft(2, "0"c)

         ' Empty only if DatumEnde was never assigned, since the setter stores "-" for invalid
         ' input; the end then equals the start.
         If Me._datumEnde.Length = 0 _
         Then Me._datumEnde = Me._datumStart
         ' Notes are cut to their first 255 characters.
         If Me._notiz.Length > 255 _
         Then Me._notiz = Me._notiz.Substring(0, 255)

         Dim fldKEYS() As String = _
             {"PROJEKT", "ZNR", "ID"}
         Dim valKEYS() As String = _
             {Me._projektID, Me._projektZNR, Me._id}


         Dim fldARRAY(13) As String
         ' Names and values are paired by index across fourteen columns; a new column needs the
         ' same position in both arrays.
         Dim valARRAY(13) As String

         fldARRAY(0) = "PROJEKT"
         fldARRAY(1) = "ZNR"
         fldARRAY(2) = "ART"
         fldARRAY(3) = "ID"
         fldARRAY(4) = "FOLGE"
         fldARRAY(5) = "DATSTART"
         fldARRAY(6) = "DATENDE"
         fldARRAY(7) = "DATIST"
         fldARRAY(8) = "VERANTW"
         fldARRAY(9) = "NOTIZ"
         fldARRAY(10) = "BEZ"
         fldARRAY(11) = "SORTSTART"
         fldARRAY(12) = "SORTENDE"
         fldARRAY(13) = "SORTIST"

         valARRAY(0) = Me._projektID
         valARRAY(1) = Me._projektZNR
         valARRAY(2) = Me._projArt
         valARRAY(3) = Me._id
         valARRAY(4) = Me._folge
         valARRAY(5) = Me._datumStart
         valARRAY(6) = Me._datumEnde
         valARRAY(7) = Me._datumIST
         valARRAY(8) = Me._verantwortlich
         valARRAY(9) = Me._notiz
         valARRAY(10) = Me._bez

         ' Each sort column is "-" unless the matching date passes Check.IsDate, in which case it
         ' is derived with ConvDatum.
         valARRAY(11) = "-"
         If Check.IsDate(Me._datumStart) _
         Then valARRAY(11) = Runtime.gFormat.ConvDatum(Me._datumStart, True)
         valARRAY(12) = "-"
         If Check.IsDate(Me._datumEnde) _
         Then valARRAY(12) = Runtime.gFormat.ConvDatum(Me._datumEnde, True)
         valARRAY(13) = "-"
         If Check.IsDate(Me._datumIST) _
         Then valARRAY(13) = Runtime.gFormat.ConvDatum(Me._datumIST, True)

         stError = String.Empty
         ' Update if the three-part key exists, otherwise insert, with the same field list in both
         ' cases.
         If gecko.lib.Data.Db.RecIsAdded(cTableName, fldKEYS, valKEYS, connectString, Nothing) Then
            stError = gecko.lib.Data.Db.RecEdit(cTableName, fldARRAY, valARRAY, fldKEYS, valKEYS, benutzerID, connectString, False)
         Else
            stError = gecko.lib.Data.Db.RecAdd(cTableName, fldARRAY, valARRAY, benutzerID, connectString, False)
         End If

         Return stError

      End Function

   End Class

   ''' <summary>
   ''' Sammlung von ItemTermin(s)
   ''' </summary>
   Public Class Items
      Private _items As New ItemsCollection
      Public Property List() As ItemsCollection
         Get
            Return _items
         End Get
         Set(ByVal Value As ItemsCollection)
            _items = Value
         End Set
      End Property

      Public Sub New()
      End Sub

      Public Sub Read(ByVal filterExpression As String, _
                      ByVal sortExpression As String, _
                      ByVal connectString As String _
                      )
         Dim dtb As DataTable
         Dim stSort As String
         Dim stSQL As String

         ' Without a sort expression the rows come back ordered by FOLGE.
         stSort = sortExpression
         If stSort.Length = 0 _
         Then stSort = "FOLGE"

         stSQL = "Select * From ProjTermin"
         ' The filter is inserted as SQL text after Where; an empty filter reads every task.
         If filterExpression.Length Then
            stSQL += " Where " + filterExpression
         End If
         stSQL += " Order By " + stSort

         dtb = gecko.lib.Data.Db.GetDataTable(stSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
         If dtb IsNot Nothing Then
            For Each dr As DataRow In dtb.Rows
               ' Appends without clearing, so repeated reads add to the rows already in the list.
               Dim Item As New Termine1.Item(dr)
               List.Add(Item)
            Next
         End If
      End Sub
   End Class

   ''' <summary>
   ''' Typed list over CollectionBase whose indexer casts to Termine1.Item; Add is Friend, so only
   ''' this assembly fills it.
   ''' </summary>
   Public Class ItemsCollection
      Inherits CollectionBase

      Public Sub New()
      End Sub

      Default Public Property Item(ByVal index As Integer) As Termine1.Item
         Get
            Return CType(List(index), Termine1.Item)
         End Get
         Set(ByVal Value As Termine1.Item)
            List(index) = Value
         End Set
      End Property

      Friend Function Add(ByVal value As Termine1.Item) As Integer
         Return (List.Add(value))
      End Function

   End Class

End Class

End Namespace
