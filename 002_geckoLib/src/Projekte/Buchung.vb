Option Strict Off
Option Explicit On

Imports gecko.lib.Runtime

Namespace Projekte

Public Class Buchung
   ''' <summary>
   ''' Used by Delete and Item.Save only; GetKostenExtern and Items.Read spell ProjBuchung
   ''' literally, so renaming the table means changing both places.
   ''' </summary>
   Const cTableName As String = "ProjBuchung"

   ''' <summary>
   ''' Errechne die Projekt-Nebenkosten
   ''' </summary>
   Public Shared Function GetKostenExtern(projektID As String, _
                                          connectString As String _
                                          ) As Double

      ' Sums BETRAG over every booking of the project in a single aggregate query; the loop adds
      ' up whatever rows come back, and a null table or a value IsNumeric rejects leaves the
      ' result at 0.0.
      Dim dtb As DataTable
      Dim rx As Double = 0.0
      Dim SQL As String

      SQL = "Select Sum(BETRAG) As Kosten From ProjBuchung"
      ' The project ID is passed through SqlText so that a quote inside it cannot end the string
      ' literal early.
      SQL += " Where PROJEKT='" + SqlText(projektID) + "'"

      dtb = gecko.lib.Data.Db.GetDataTable(SQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
      If dtb IsNot Nothing Then
         For Each dr As DataRow In dtb.Rows
            Dim stBetrag As String = IsVar(dr("Kosten"))
            If IsNumeric(stBetrag) Then rx += CDbl(stBetrag)
         Next
      End If

      Return rx

   End Function

   ''' <summary>
   ''' Doubles each single quote so the value can sit between '...' in SQL text, e.g. A'1 becomes
   ''' A''1; Nothing is returned as Nothing.
   ''' </summary>
   Private Shared Function SqlText(ByVal value As String) As String
      If value Is Nothing Then Return value
      Return value.Replace("'", "''")
   End Function


   ''' <summary>
   ''' Buchungen aus Excel-Datei Einlesen
   ''' </summary>
   ''' <remarks>Z.B. Summen aus Ausgabe 'Gesamtfibu - Monate Saldi'</remarks>
   Public Shared Function ImportProjektkosten(strSrcFileExcel As String, _
                                              BenutzerLogin As String, _
                                              connectString As String _
                                              ) As String

      ' Reads sheet Tabelle1 of the given workbook, then for each Stamm row of TYP 'F' sums the
      ' sheet's SOLL and HABEN columns over the rows whose GESCHKONTO_A equals that row's FIBUKTO
      ' and saves the difference as a booking; returns an error text or an empty string.
      Dim dtbExcel As DataTable = Nothing
      Dim dtbSTAMM As DataTable = Nothing

      Dim stConnString As String
      Dim stCommand As String

      Dim stExcelFile As String = strSrcFileExcel
      Dim stSheetname As String = "Tabelle1" ' Name im Arbeitsblatt
      ' Provider and Excel version come from section EXCEL of the private INI file, falling back
      ' to Microsoft.Jet.OLEDB.4.0 and 8.0.
      Dim stProvider As String = gecko.lib.Runtime.Umgebung.GetPrivateINIString("EXCEL", "pProvider", "Microsoft.Jet.OLEDB.4.0", "")
      Dim stVersion As String = gecko.lib.Runtime.Umgebung.GetPrivateINIString("EXCEL", "pVersion", "8.0", "")

      stConnString = "Provider=" & _
                     stProvider & _
                     ";"
      stConnString += "Data Source=" + _
                      stExcelFile + _
                      "; Extended Properties=Excel " + _
                      stVersion + _
                      ";"

      ' The OLE DB Excel providers address a worksheet as [name$], so the sheet must be named
      ' exactly Tabelle1.
      stCommand = "Select * From [" + stSheetname + "$]"
      dtbExcel = Gecko.lib.Data.Db.GetDataTable(stCommand, stConnString, gecko.lib.Data.Db.ConnectionType.Missing)
      ' Returns before any database query, so an unreadable workbook never writes bookings.
      If dtbExcel Is Nothing Then
         Return "Excel-Datei konnte nicht geöffnet werden. Überprüfe die Formatierung."
      End If

      ' ------------------------------------------------------------------------
      ' Projektkosten verbuchen
      ' ------------------------------------------------------------------------

      stCommand = "Select ID, FIBUKTO From Stamm"
      ' Only TYP 'F' rows are processed; each row's ID becomes the booking's project and its
      ' FIBUKTO selects the sheet rows.
      stCommand += " Where TYP='F'"
      stCommand += " Order By ID"
      dtbSTAMM = gecko.lib.Data.Db.GetDataTable(stCommand, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
      If dtbSTAMM IsNot Nothing Then
         Dim stError As String = String.Empty
         For Each drSTAMM As DataRow In dtbSTAMM.Rows
            ' STAMM
            Dim stPROJID As String = gecko.lib.Runtime.Check.IsVar(drSTAMM.Item("ID"))
            Dim stFIBUKTO As String = gecko.lib.Runtime.Check.IsVar(drSTAMM.Item("FIBUKTO"))

            ' EXCEL
            Dim rxFibuSOLL As Double
            Dim rxFibuHABEN As Double

            ' The sheet therefore needs columns GESCHKONTO_A, SOLL and HABEN; the account is
            ' compared as text.
            Dim stFilter As String = "GESCHKONTO_A='" + stFIBUKTO + "'"

            Dim drsEXCELS() As DataRow = dtbExcel.Select(stFilter)
            ' A project whose account has no row in the sheet gets no booking at all, not a zero
            ' booking.
            If drsEXCELS.Length = 0 Then
               Continue For
            End If

            ' Reset for each project, because the variables are declared outside the inner loop
            ' and would otherwise carry over the previous totals.
            rxFibuSOLL = 0.0
            rxFibuHABEN = 0.0
            For Each drEXCEL As DataRow In drsEXCELS
               Dim stInhalt As String

               ' sollbetrag
               stInhalt = gecko.lib.Runtime.Check.IsVar(drEXCEL.Item("SOLL"))
               If IsNumeric(stInhalt) Then
                  rxFibuSOLL += CDbl(stInhalt)
               End If

               ' habenbetrag
               stInhalt = gecko.lib.Runtime.Check.IsVar(drEXCEL.Item("HABEN"))
               If IsNumeric(stInhalt) Then
                  rxFibuHABEN += CDbl(stInhalt)
               End If
            Next

            Dim rxBetrag As Double

            ' Debit minus credit; e.g. rows with SOLL 100 and 50 and one row with HABEN 30 give
            ' 150 - 30 = 120.
            rxBetrag = rxFibuSOLL - rxFibuHABEN

            ' ----------------------
            ' Buchung: Firma Kosten
            ' ----------------------
            Dim buchungItem As New Item

            ' The ID is fixed per project, so together with TYP "RE" the key is the same on every
            ' import; Save then finds the row and edits it, so re-importing overwrites the amount
            ' instead of adding a second booking.
            buchungItem.BuchungsID = stPROJID + "_999999"
            buchungItem.BuchungsTYP = BUCHTYP.Fremdleistung

            buchungItem.ProjektID = stPROJID
            buchungItem.Betrag = rxBetrag
            buchungItem.KontoSoll = stFIBUKTO
            buchungItem.KontoHaben = "999999"
            ' Stored in dd.MM.yyyy, which Save also uses to derive DATSORT and JAHR.
            buchungItem.BuchungsDatum = Date.Today.ToString("dd.MM.yyyy")
            buchungItem.BuchungsText = "Datenimport Excel"

            stError = buchungItem.Save(BenutzerLogin, connectString)
            ' The first failing save stops the loop; bookings already saved for earlier projects
            ' stay in the table.
            If stError.Length Then
               Exit For
            End If

         Next
         If stError.Length Then
            Return stError
         End If
      End If

      Return String.Empty
   End Function

   ''' <summary>
   ''' Buchungseinträge Löschen
   ''' </summary>
   Public Shared Function Delete(ByVal strBuchungsID As String, _
                                  ByVal connectString As String _
                                  ) As String

      ' An empty ID is rejected before any database call.
      If strBuchungsID.Length = 0 Then
         Return "ID nicht definiert"
      End If

      ' The delete keys on ID alone, whereas Item.Save identifies a row by ID and TYP.
      Dim Keys(0) As String
      Dim Values(0) As String

      Keys(0) = "ID"
      Values(0) = strBuchungsID

      Dim stError As String = Gecko.lib.Data.Db.RecDel(cTableName, _
                                                       Keys, _
                                                       Values, _
                                                       connectString)

      Return stError
   End Function


   ''' <summary>
   ''' One ProjBuchung row held as strings, except Betrag and MWST, which are Double; dates are kept
   ''' in the text form they were given in.
   ''' </summary>
   Public Class Item
      Private _buchungsID As String = String.Empty
      Private _buchungsTYP As String = String.Empty
      Private _buchungsDatum As String = String.Empty
      Private _projektID As String = String.Empty
      Private _belegDatum As String = String.Empty
      Private _kontoSoll As String = String.Empty
      Private _kontoHaben As String = String.Empty
      Private _betrag As Double = 0.0
      Private _buchungsText As String = String.Empty
      Private _kostenstelle As String = String.Empty
      Private _kostenträger As String = String.Empty
      Private _belegNr As String = String.Empty
      Private _adressID As String = String.Empty
      Private _rechnungsNr As String = String.Empty
      Private _taxID As String = String.Empty
      Private _verbucht As String = String.Empty
      Private _MWST As Double = 0.0

      ''' <summary>
      ''' BuchungsID
      ''' </summary>
      Public Property BuchungsID As String
         Get
            Return _buchungsID
         End Get
         Set(ByVal Value As String)
            _buchungsID = Value
         End Set
      End Property

      ''' <summary>
      ''' BuchungsTyp
      ''' </summary>
      Public Property BuchungsTYP As String
         Get
            Return _buchungsTYP
         End Get
         Set(ByVal Value As String)
            _buchungsTYP = Value
         End Set
      End Property

      Public Property ProjektID As String
         Get
            Return _projektID
         End Get
         Set(ByVal Value As String)
            _projektID = Value
         End Set
      End Property

      Public Property BuchungsDatum As String
          Get
              Return _buchungsDatum
          End Get
          Set(ByVal Value As String)
              _buchungsDatum = Value
          End Set
      End Property

      Public Property BelegDatum As String
         Get
            Return _belegDatum
         End Get
         Set(ByVal Value As String)
            _belegDatum = Value
         End Set
      End Property

      Public Property KontoSoll As String
         Get
            Return _kontoSoll
         End Get
         Set(ByVal Value As String)
            _kontoSoll = Value
         End Set
      End Property

      Public Property KontoHaben As String
         Get
            Return _kontoHaben
         End Get
         Set(ByVal Value As String)
            _kontoHaben = Value
         End Set
      End Property

      Public Property Betrag As Double
         Get
            Return _betrag
         End Get
         Set(ByVal Value As Double)
            _betrag = Value
         End Set
      End Property

      Public Property BuchungsText As String
          Get
              Return _buchungsText
          End Get
          Set(ByVal Value As String)
              _buchungsText = Value
          End Set
      End Property

      Public Property Kostenstelle As String
         Get
            Return _kostenstelle
         End Get
         Set(ByVal Value As String)
            _kostenstelle = Value
         End Set
      End Property

      Public Property Kostenträger As String
         Get
            Return _kostenträger
         End Get
         Set(ByVal Value As String)
            _kostenträger = Value
         End Set
      End Property

      Public Property BelegNr As String
         Get
            Return _belegNr
         End Get
         Set(ByVal Value As String)
            _belegNr = Value
         End Set
      End Property

      Public Property RechnungsNr As String
          Get
              Return _rechnungsNr
          End Get
          Set(ByVal Value As String)
              _rechnungsNr = Value
          End Set
      End Property

      Public Property AdressID As String
          Get
              Return _adressID
          End Get
          Set(ByVal Value As String)
              _adressID = Value
          End Set
      End Property


      ''' <summary>
      ''' Steuer/Zoll-ID
      ''' </summary>
      ''' <remarks>z.B. Customs No (Indien)</remarks>
      Public Property TaxID As String
          Get
              Return _taxID
          End Get
          Set(ByVal Value As String)
              _taxID = Value
          End Set
      End Property


      Public Property Verbucht As String
          Get
              Return _verbucht
          End Get
          Set(ByVal Value As String)
              _verbucht = Value
          End Set
      End Property

      ''' <summary>
      ''' Anrechenbare Mehrwertsteuer
      ''' </summary>
      Public Property MWST As Double
          Get
              Return _MWST
          End Get
          Set(ByVal Value As Double)
              _MWST = Value
          End Set
      End Property

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Used by Items.Read to build an Item straight from a query row.
      ''' </summary>
      Friend Sub New(ByVal dr As DataRow)
         CollectData(dr)
      End Sub

      ''' <summary>
      ''' Collect data from DataRow and fill member variables
      ''' </summary>
      Private Sub CollectData(ByVal dr As DataRow)
         ' Copies the columns into the fields directly, bypassing the properties; BETRAG and MWST
         ' become 0.0 when their value is not numeric.
         Dim _value As String

         _buchungsID = IsVar(dr.Item("ID"))
         _projektID = IsVar(dr.Item("PROJEKT"))
         _buchungsTYP = IsVar(dr.Item("TYP"))
         _buchungsDatum = IsVar(dr.Item("BUCHDT"))
         _kontoSoll = IsVar(dr.Item("KONTO"))
         _kontoHaben = IsVar(dr.Item("HKTO"))
         _buchungsText = IsVar(dr.Item("BUCHTXT"))
         _verbucht = IsVar(dr.Item("VERBUCHT"))
         _kostenstelle = IsVar(dr.Item("KOST"))
         _kostenträger = IsVar(dr.Item("KTR"))
         _belegNr = IsVar(dr.Item("BELEG"))
         _rechnungsNr = IsVar(dr.Item("RECHNR"))
         _adressID = IsVar(dr.Item("ADRESSID"))
         _belegDatum = IsVar(dr.Item("BELEGDT"))
         _taxID = IsVar(dr.Item("TAXID"))

         'Double
         _value = IsVar(dr.Item("BETRAG"))
         If IsNumeric(_value) Then
             _betrag = CDbl(_value)
         Else
             _betrag = 0.0
         End If
         _value = IsVar(dr.Item("MWST"))
         If IsNumeric(_value) Then
             _MWST = CDbl(_value)
         Else
             _MWST = 0.0
         End If
      End Sub

      ''' <summary>
      ''' Save Values
      ''' </summary>
      Public Function Save(ByVal benutzerID As String, _
                           ByVal connectString As String _
                           ) As String
         ' Project, type, both accounts and booking date are required; the first missing one
         ' returns its message and nothing is written.
         Dim stError As String

         If ProjektID.Length = 0 Then Return "PROJEKT nicht definiert"
         If BuchungsTYP.Length = 0 Then Return "TYP nicht definiert"
         If KontoSoll.Length = 0 Then Return "KONTO nicht definiert"
         If KontoHaben.Length = 0 Then Return "HKONTO nicht definiert"
         If BuchungsDatum.Length = 0 Then Return "BUCHDT nicht definiert"


         ' A missing ID gets a fresh one from GetNewID, written back to the item so the caller can
         ' read it after saving.
         If BuchungsID.Length = 0 Then BuchungsID = Gecko.lib.Data.Db.GetNewID()
         ' Empty optional texts are replaced by "-" on the item itself, so after Save these
         ' properties read "-" instead of empty.
         If RechnungsNr.Length = 0 Then RechnungsNr = "-"
         If AdressID.Length = 0 Then AdressID = "-"
         If Kostenstelle.Length = 0 Then Kostenstelle = "-"
         If Kostenträger.Length = 0 Then Kostenträger = "-"
         If BuchungsText.Length = 0 Then BuchungsText = "-"
         If BelegNr.Length = 0 Then BelegNr = "-"
         If BelegDatum.Length = 0 Then BelegDatum = "-"
         If TaxID.Length = 0 Then TaxID = "-"
         ' Case-insensitive: "j" or "J" is kept and later stored upper-cased, every other value,
         ' empty included, becomes "N".
         If Verbucht.ToUpper() <> "J" Then Verbucht = "N"

         ' ---------------
         ' Key-Arrays
         ' ---------------
         Dim fldKEYS(1) As String
         ' The pair ID and TYP decides whether Save edits an existing row or adds a new one.
         Dim valKEYS(1) As String

         fldKEYS(0) = "ID"
         valKEYS(0) = BuchungsID
         fldKEYS(1) = "TYP"
         valKEYS(1) = BuchungsTYP

         ' ---------------------------------
         ' Field-Name- und Value-Arrays
         ' ---------------------------------
         Dim fldARRAY(18) As String
         ' Names and values are paired by index; a new column must enlarge both arrays and use the
         ' same position in each.
         Dim valARRAY(18) As String

         fldARRAY(0) = "ID"
         fldARRAY(1) = "TYP"
         fldARRAY(2) = "PROJEKT"
         fldARRAY(3) = "BUCHDT"
         fldARRAY(4) = "BELEGDT"
         fldARRAY(5) = "KONTO"
         fldARRAY(6) = "HKTO"
         fldARRAY(7) = "BETRAG"
         fldARRAY(8) = "BUCHTXT"
         fldARRAY(9) = "KOST"
         fldARRAY(10) = "KTR"
         fldARRAY(11) = "BELEG"
         fldARRAY(12) = "RECHNR"
         fldARRAY(13) = "ADRESSID"
         fldARRAY(14) = "MWST"
         fldARRAY(15) = "TAXID"
         fldARRAY(16) = "VERBUCHT"
         fldARRAY(17) = "DATSORT"
         fldARRAY(18) = "JAHR"

         valARRAY(0) = BuchungsID
         valARRAY(1) = BuchungsTYP
         valARRAY(2) = ProjektID
         valARRAY(3) = BuchungsDatum
         valARRAY(4) = BelegDatum
         valARRAY(5) = KontoSoll
         valARRAY(6) = KontoHaben
         ' Double.ToString uses the current culture, so the decimal separator in the stored text
         ' follows the machine's settings.
         valARRAY(7) = Betrag.ToString()
         valARRAY(8) = BuchungsText
         valARRAY(9) = Kostenstelle
         valARRAY(10) = Kostenträger
         valARRAY(11) = BelegNr
         valARRAY(12) = RechnungsNr
         valARRAY(13) = AdressID
         valARRAY(14) = MWST.ToString()
         valARRAY(15) = TaxID
         valARRAY(16) = Verbucht.ToUpper()

         ' Sort and year columns are derived from BuchungsDatum on each save; Items.Read sorts by
         ' DATSORT when no sort is given.
         valARRAY(17) = Runtime.gFormat.ConvDatum(BuchungsDatum, True)
         valARRAY(18) = Runtime.Extrakt.Datum(BuchungsDatum, "y")


         ' Update if the key already exists, otherwise insert, with the same full field list in
         ' both cases.
         If gecko.lib.Data.Db.RecIsAdded(cTableName, fldKEYS, valKEYS, connectString, Nothing) Then
            stError = gecko.lib.Data.Db.RecEdit(cTableName, fldARRAY, valARRAY, fldKEYS, valKEYS, benutzerID, connectString, False)
         Else
            stError = gecko.lib.Data.Db.RecAdd(cTableName, fldARRAY, valARRAY, benutzerID, connectString, False)
         End If

         Return stError
      End Function

   End Class

   ''' <summary>
   ''' Sammlung von ItemBuchung(s)
   ''' </summary>
   Public Class Items
      ''' <summary>
      ''' Created with the Items object, so Read can add to it at once.
      ''' </summary>
      Private _items As New Buchung.ItemsCollection
      Public Property List() As Buchung.ItemsCollection
         Get
            Return _items
         End Get
         Set(ByVal Value As Buchung.ItemsCollection)
            _items = Value
         End Set
      End Property

      ''' <summary>
      ''' Read multiple records from table ProjBuchung
      ''' </summary>
      Public Sub Read(ByVal filterExpression As String, _
                      ByVal sortExpression As String, _
                      ByVal connectString As String _
                      )
         Dim dtb As DataTable
         Dim stSort As String
         Dim stSQL As String

         ' Without a sort expression the rows come back ordered by DATSORT.
         stSort = sortExpression
         If stSort.Length = 0 _
         Then
            stSort = "DATSORT"
         End If

         stSQL = "Select *  From ProjBuchung"
         ' The filter is inserted as SQL text after Where, so the caller supplies a complete
         ' condition; an empty filter reads every row.
         If filterExpression.Length Then
            stSQL += " Where " + filterExpression
         End If
         stSQL += " Order By " + stSort

         dtb = gecko.lib.Data.Db.GetDataTable(stSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
         If dtb IsNot Nothing Then
            For Each dr As DataRow In dtb.Rows
               ' Appends to the existing list without clearing it, so calling Read twice keeps the
               ' rows of both calls.
               Dim Item As New Buchung.Item(dr)
               List.Add(Item)
            Next
         End If
      End Sub

   End Class

   ''' <summary>
   ''' Holds the booking type codes as constants; the dummy field exists because a VB Structure must
   ''' declare at least one instance member.
   ''' </summary>
   Public Structure BUCHTYP
      Dim dummy As String
      Const Fremdleistung As String = "RE"
   End Structure

   ''' <summary>
   ''' Typed list over CollectionBase: the indexer casts to Buchung.Item, and Add is Friend, so only
   ''' this assembly fills it.
   ''' </summary>
   Public Class ItemsCollection
      Inherits CollectionBase

      Public Sub New()
      End Sub

      Default Public Property Item(ByVal index As Integer) As Buchung.Item
         Get
            ' list is CollectionBase's List property, which VB matches regardless of case.
            Return CType(list(index), Buchung.Item)
         End Get
         Set(ByVal Value As Buchung.Item)
            list(index) = Value
         End Set
      End Property

      Friend Function Add(ByVal value As Buchung.Item) As Integer
         Return (List.Add(value))
      End Function

   End Class
End Class

End Namespace
