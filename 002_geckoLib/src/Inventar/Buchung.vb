Imports gecko.lib.Runtime
Imports gecko.lib.Runtime.gFormat

Namespace Inventar
   ''' <summary>
   ''' Groups everything around the InventarBuch posting table. Shared members read, label and
   ''' delete postings. The nested classes handle the rest: Abfrage aggregates postings into value
   ''' buckets, CreateBuchungen generates yearly depreciation and interest postings, Item is one
   ''' posting row that can save itself, and Items/ItemsCollection load lists of rows.
   ''' </summary>
   Public Class Buchung

      ''' <summary>
      ''' Only Item.Save and Delete use this constant; the query methods spell "InventarBuch"
      ''' literally, so a rename has to touch both places.
      ''' </summary>
      Private Const cTableName As String = "InventarBuch"

      ''' <summary>
      ''' Maps a two-letter posting type code to its German label; any code not listed comes back
      ''' unchanged, e.g. "QQ" returns "QQ". Only "AF" looks at includeRechnungskreis; every other
      ''' code ignores it.
      ''' </summary>
      Public Shared ReadOnly Property BezeichnungBuchtyp(ByVal strBuchTyp As String, Optional ByVal includeRechnungskreis As Boolean = True) As String
         Get
            If strBuchTyp = "AZ" Then
               Return "Vermögenszugang"
            ElseIf strBuchTyp = "AR" Then
               Return "Vermögensabgang"
            ElseIf strBuchTyp = "AF" Then
               ' With the flag set, the "AF" label matches the BUCHTXT that CreateBuchungenLoop
               ' writes for FIBU depreciation, and the "AK" label matches its KORE text.
               If includeRechnungskreis Then
                  Return "Ordentliche Abschreibung FIBU"
               End If
               Return "Ordentliche Abschreibung"
            ElseIf strBuchTyp = "AS" Then
               Return "Zusätzliche Abschreibung"
            ElseIf strBuchTyp = "AK" Then
               Return "Ordentliche Abschreibung KORE"
            ElseIf strBuchTyp = "ZI" Then
               Return "Kalk. Zinsen KORE"
            ElseIf strBuchTyp = "PA" Then
               Return "Passivierung Investitionseinnahme"
            ElseIf strBuchTyp = "RA" Then
               Return "Auflösung passivierte Investitionseinnahme"
            ElseIf strBuchTyp = "WA" Then
               Return "Wertaufholung"
            ElseIf strBuchTyp = "WB" Then
               Return "Wertberichtigung"
            ElseIf strBuchTyp = "KA" Then
               Return "Wertaufholung KORE"
            ElseIf strBuchTyp = "KS" Then
               Return "Wertberichtigung KORE"
            ElseIf strBuchTyp = "XA" Then
               Return "Restatement Aufwertung"
            ElseIf strBuchTyp = "XB" Then
               Return "Restatement Verzicht"
            End If
            Return strBuchTyp
         End Get
      End Property

      ''' <summary>
      ''' Returns asset, sub-number, type and posting date of every posting for one area and year.
      ''' There is no LC filter here, so rows flagged LC='J' are included, unlike the aggregating
      ''' queries.
      ''' </summary>
      Public Shared Function ToTable(buchJahr As Integer, ByVal areaID As String, ByVal connectString As String) As DataTable
         Dim tbl As System.Data.DataTable
         Dim strSql As String
         strSql = "SELECT ANLAGE"
         strSql = strSql & ", ZNR"
         strSql = strSql & ", TYP"
         strSql = strSql & ", BUCHDT"
         strSql = strSql & " FROM InventarBuch"
         ' Doubling single quotes keeps the area ID inside its SQL string literal, e.g. O'X
         ' becomes O''X.
         strSql = strSql & " WHERE AREAID='" & Replace(areaID, "'", "''") & "'"
         ' JAHR is compared against a quoted text literal built from the integer, e.g. 2020 gives
         ' JAHR='2020'.
         strSql = strSql & " AND JAHR='" & buchJahr.ToString & "'"
         tbl = gecko.lib.Data.Db.GetDataTable(strSql, connectString, Data.Db.ConnectionType.Missing)
         Return tbl
      End Function

      ''' <summary>
      ''' Sums BETRAG per asset and sub-number over the depreciation types. KORE mode uses AK, KS
      ''' and KA, otherwise AF and AS. pKumulierteWerte switches between all years up to pJahr and
      ''' that single year.
      ''' </summary>
      Public Shared Function AbschreibungenToTable_UNUSED(ByVal pJahr As String, ByVal pKumulierteWerte As Boolean, ByVal bKoreWerte As Boolean, ByVal strAreaID As String, ByVal connectString As String) As DataTable
         Dim tbl As System.Data.DataTable
         Dim strSql As String
         strSql = "SELECT ANLAGE"
         strSql = strSql & ", ZNR"
         strSql = strSql & ", SUM(BETRAG) AS TOTAL"
         strSql = strSql & "  FROM InventarBuch"
         strSql = strSql & " WHERE AREAID='" & Replace(strAreaID, "'", "''") & "'"
         If bKoreWerte Then
            strSql = strSql & " AND TYP IN ('AK','KS','KA')"
         Else
            strSql = strSql & " AND TYP IN ('AF','AS')"
         End If
         If pKumulierteWerte Then
            ' The year comparison is textual, so it orders correctly only while every JAHR value
            ' has the same number of digits, e.g. '2019'<='2020'.
            strSql = strSql & " AND JAHR<='" & Replace(pJahr, "'", "''") & "'"
         Else
            strSql = strSql & " AND JAHR='" & Replace(pJahr, "'", "''") & "'"
         End If
         ' Same LC exclusion as Abfrage.ToTable, so totals from both agree; under SQL comparison
         ' rules, rows whose LC is NULL also fail this condition.
         strSql = strSql & " AND LC<>'J'"
         strSql = strSql & " GROUP BY ANLAGE,ZNR"
         tbl = gecko.lib.Data.Db.GetDataTable(strSql, connectString, Data.Db.ConnectionType.Missing)
         Return tbl
      End Function

      ''' <summary>
      ''' Looks for a posting with the same area, asset, sub-number, type and date. The result
      ''' starts as True and turns False only when the loader returns a non-null empty list, so a
      ''' Nothing result reads as existing.
      ''' </summary>
      Public Shared ReadOnly Property IsExisting_TOREMOVE(ByVal strAnlageID As String, ByVal strAnlageZNR As String, ByVal strBuchVorgang As String, ByVal strBuchDatum As String, ByVal strAreaID As String, ByVal connectString As String) As Boolean
         Get
            Dim aList As ArrayList
            Dim strSql As String
            Dim isExisting As Boolean = True
            ' Pads to three digits the same way Item.Save stores ZNR, e.g. "5" becomes "005", so
            ' lookups match saved rows.
            strAnlageZNR = strAnlageZNR.PadLeft(3, "0"c)
            strSql = "Select LC From InventarBuch"
            strSql = strSql & " Where AREAID='" & Replace(strAreaID, "'", "''") & "'"
            strSql = strSql & " And ANLAGE='" & Replace(strAnlageID, "'", "''") & "'"
            strSql = strSql & " And ZNR='" & Replace(strAnlageZNR, "'", "''") & "'"
            strSql = strSql & " And TYP='" & Replace(strBuchVorgang, "'", "''") & "'"
            strSql = strSql & " And BUCHDT='" & Replace(strBuchDatum, "'", "''") & "'"
            aList = gecko.lib.Data.Db.LoadDataArray(strSql, connectString)
            If aList IsNot Nothing AndAlso aList.Count = 0 Then
               isExisting = False
            End If
            Return isExisting
         End Get
      End Property

      ''' <summary>
      ''' Runs one grouped query in the constructor and keeps it in Source. Values and
      ''' ValuesForAnlage1 then filter that table in memory and hand the rows to CollectData, which
      ''' folds them into a Werte result, so there are no further database calls.
      ''' </summary>
      Class Abfrage

         ''' <summary>
         ''' Result buckets filled by CollectData; every amount starts at 0, so an empty row set
         ''' yields all zeros.
         ''' </summary>
         Public Class Werte

            Public Bilanzwert As Double = 0
            Public AnschaffungStart As Double = 0
            Public Zugang As Double = 0
            Public Abgang As Double = 0
            Public Passivierung As Double = 0
            Public Einnahmen As Double = 0
            Public Abschreibungen As Double = 0
            Public AbschreibungenFIBU As Double = 0
            Public AbschreibungenKORE As Double = 0
            Public AbschreibungenZusätzlich As Double = 0
            Public Wertminderung As Double = 0
            Public Wertaufholung As Double = 0
            Public Restatement As Double = 0
            Public Buchwert As Double = 0
            Public Veränderungen As Double = 0
            Public Restwert As Double = 0
            Public VeränderungenKORE As Double = 0
            Public Zinsen As Double = 0

         End Class

         Private mAreaID As String = ""
         Private mConnectString As String = ""
         ''' <summary>
         ''' Set together with mGroupColumn in the constructor: True means one group per asset and
         ''' sub-number, False means grouping by the Inventar column named in mGroupColumn.
         ''' </summary>
         Private mGroupByAnlage As Boolean = True
         Private mGroupColumn As String = ""
         Private mRechnungskreisFIBU As Boolean = False
         Private mRechnungskreisKORE1 As Boolean = False
         ''' <summary>
         ''' -1 means no upper year bound on the loaded postings.
         ''' </summary>
         Private mYear As Int32
         ''' <summary>
         ''' Only consulted when neither Rechnungskreis flag is set; the FIBU and KORE type lists
         ''' never contain ZI anyway.
         ''' </summary>
         Private mIncludeZinsen As Boolean = False

         ''' <summary>
         ''' Aggregated rows with columns TYP, ANLAGETYP, ANLAGE, optional ZNR, JAHR, TOTAL and
         ''' BILANZWERT; when it is Nothing, the Values methods return zeroed Werte.
         ''' </summary>
         Private Source As System.Data.DataTable

         ''' <summary>
         ''' Query options for Abfrage. If both Rechnungskreis flags are set, KORE wins because
         ''' ToTable tests it first. An empty Ebene means grouping per asset; otherwise Ebene names
         ''' the Inventar column to group by. Year -1 loads all years.
         ''' </summary>
         Public Class ToTableFilter

            Public RechnungskreisKORE As Boolean = False
            Public RechnungskreisFIBU As Boolean = False
            Public Ebene As String = ""
            Public Year As Integer = -1
            Public IncludeZinsen As Boolean = False

         End Class

         ''' <summary>
         ''' Copies the filter and immediately loads Source, so Values calls work right after
         ''' construction. filter and filter.Ebene must not be Nothing, because Ebene.Length is read
         ''' directly.
         ''' </summary>
         Public Sub New(filter As ToTableFilter, ByVal areaID As String, ByVal connectString As String)

            mRechnungskreisKORE1 = filter.RechnungskreisKORE
            mRechnungskreisFIBU = filter.RechnungskreisFIBU
            mYear = filter.Year
            mIncludeZinsen = filter.IncludeZinsen

            If filter.Ebene.Length = 0 Then
               mGroupByAnlage = True
            Else
               mGroupByAnlage = False
               mGroupColumn = filter.Ebene
            End If
            mAreaID = areaID
            mConnectString = connectString

            ' False keeps investment-receipt assets in the data; this is the only call to ToTable.
            ToTable(False)

         End Sub

         ''' <summary>
         ''' Builds the grouped join of postings and assets. In column mode the grouping column is
         ''' aliased ANLAGE, so the same "ANLAGE=" filter in Values works for both modes. A ZNR
         ''' column exists only in per-asset mode.
         ''' </summary>
         Private Sub ToTable(Optional excludeInvestitionsEinnahmen As Boolean = False)

            Dim strSql As String
            strSql = "SELECT InventarBuch.TYP"
            strSql = strSql & ", Inventar.TYP AS ANLAGETYP"
            If mGroupByAnlage Then
               strSql = strSql & ", InventarBuch.ANLAGE"
               strSql = strSql & ", InventarBuch.ZNR"
            Else
               strSql = strSql & ", Inventar." & mGroupColumn & " AS ANLAGE"
            End If

            strSql = strSql & ", InventarBuch.JAHR"
            strSql = strSql & ", SUM(InventarBuch.BETRAG) AS TOTAL"
            strSql = strSql & ", SUM(Inventar.BWERT) AS BILANZWERT"
            strSql = strSql & "  FROM InventarBuch"
            strSql = strSql & " INNER JOIN Inventar"
            strSql = strSql & " ON (InventarBuch.AREAID=Inventar.AREAID"
            strSql = strSql & " AND InventarBuch.ANLAGE=Inventar.ID"
            strSql = strSql & " AND InventarBuch.ZNR=Inventar.ZNR)"
            strSql = strSql & " WHERE InventarBuch.AREAID='" & Replace(mAreaID, "'", "''") & "'"

            ' KORE loads acquisitions, disposals, value adjustments, liability entries and KORE
            ' depreciation; FIBU loads the same base types with AF, AS and restatements instead;
            ' with neither, every type is loaded except ZI unless interest was requested.
            If mRechnungskreisKORE1 Then
               strSql = strSql & " AND InventarBuch.TYP IN ('AZ','AR','WA','WB','PA','RA','AK','KS','KA')"
            ElseIf mRechnungskreisFIBU Then
               strSql = strSql & " AND InventarBuch.TYP IN ('AZ','AR','WA','WB','PA','RA','AF','AS','XA','XB')"
            Else
               If Not mIncludeZinsen Then
                  strSql = strSql & " AND InventarBuch.TYP<>'ZI'"
               End If
            End If

            ' Loads everything up to and including mYear; Values can then narrow this to one year
            ' or to earlier years.
            If mYear <> -1 Then
               strSql = strSql & " AND InventarBuch.JAHR<='" & mYear.ToString & "'"
            End If

            ' Compares the asset type as text '7', the same value CollectData treats as investment
            ' receipt.
            If excludeInvestitionsEinnahmen Then
               strSql = strSql & " AND Inventar.TYP<>'" & 7.ToString & "'"
            End If

            strSql = strSql & " AND InventarBuch.LC<>'J'"
            ' Grouping by posting type, year and asset type gives one row per type per year per
            ' key. Values needs this to filter by year, and CollectData needs it to dispatch on
            ' TYP and ANLAGETYP.
            strSql = strSql & " GROUP BY InventarBuch.TYP"
            strSql = strSql & ", InventarBuch.JAHR"
            strSql = strSql & ", Inventar.TYP"
            If mGroupByAnlage Then
               strSql = strSql & ", InventarBuch.ANLAGE,InventarBuch.ZNR"
            Else
               strSql = strSql & ", Inventar." & mGroupColumn
            End If
            Source = Data.Db.GetDataTable(strSql, mConnectString, Data.Db.ConnectionType.Missing)

         End Sub

         ''' <summary>
         ''' Filters Source by ANLAGE (an asset ID, or a grouping-column value in Ebene mode). An
         ''' empty perJahr takes all loaded years. Less gives JAHR&lt;, Equal gives JAHR=, and every
         ''' other mode gives JAHR&lt;=. Example: "A1", "2020", Less builds ANLAGE='A1' AND
         ''' JAHR&lt;'2020', which yields the totals before 2020.
         ''' </summary>
         Public Function Values(filterValue As String, Optional perJahr As String = "", Optional mode As OperandCd = OperandCd.None1) As Werte

            Dim result As New Werte

            If Source IsNot Nothing Then

               Dim filterExpression As String
               filterExpression = "ANLAGE='" & filterValue & "'"
               If perJahr.Length <> 0 Then
                  If mode = OperandCd.Less Then
                     filterExpression = filterExpression & " AND JAHR<'" & perJahr & "'"
                  Else
                     If mode = OperandCd.Equal Then
                        filterExpression = filterExpression & " AND JAHR='" & perJahr & "'"
                     Else
                        filterExpression = filterExpression & " AND JAHR<='" & perJahr & "'"
                     End If
                  End If
               End If

               Dim rows() As DataRow
               rows = Source.Select(filterExpression)
               result = CollectData(rows)

            End If

            Return result

         End Function

         ''' <summary>
         ''' Same as Values with an extra sub-number filter; an empty anlageZNR sums all sub-numbers
         ''' of the asset. A non-empty ZNR needs per-asset grouping, because only that mode has a
         ''' ZNR column.
         ''' </summary>
         Public Function ValuesForAnlage1(anlageID As String, anlageZNR As String, Optional perJahr As String = "", Optional mode As OperandCd = OperandCd.None1) As Werte

            Dim values As New Werte

            If Source IsNot Nothing Then

               Dim filterExpression As String
               filterExpression = "ANLAGE='" & anlageID & "'"
               If anlageZNR.Length <> 0 Then
                  filterExpression = filterExpression & " AND ZNR='" & anlageZNR & "'"
               End If

               If perJahr.Length <> 0 Then
                  If mode = OperandCd.Less Then
                     filterExpression = filterExpression & " AND JAHR<'" & perJahr & "'"
                  Else
                     If mode = OperandCd.Equal Then
                        filterExpression = filterExpression & " AND JAHR='" & perJahr & "'"
                     Else
                        filterExpression = filterExpression & " AND JAHR<='" & perJahr & "'"
                     End If
                  End If
               End If

               Dim rows() As DataRow
               rows = Source.Select(filterExpression)
               values = CollectData(rows)

            End If

            Return values

         End Function


         ''' <summary>
         ''' Folds the rows into Werte. FIBU book value and KORE residual value are tracked
         ''' separately, each type moving only the buckets it belongs to, and unknown types are
         ''' ignored. Example: AZ 1000, AF 100 and AK 80 give Zugang 1000, Buchwert 900,
         ''' AbschreibungenKORE 80 and Restwert 920.
         ''' </summary>
         Public Function CollectData(rows() As DataRow) As Werte

            Dim anlagenTyp As String
            Dim buchTyp As String
            Dim total As Double
            Dim bilanzwert As Double
            Dim BuchwertFIBU As Double = 0
            Dim RestwertKORE As Double = 0
            Dim Values As New Werte

            For Each r As System.Data.DataRow In rows
               anlagenTyp = Check.IsVar(r("ANLAGETYP"))
               buchTyp = Check.IsVar(r("TYP"))
               ' Missing or non-numeric BILANZWERT and TOTAL count as 0 rather than raising.
               bilanzwert = 0
               If Check.IsNumeric(r("BILANZWERT")) Then
                  bilanzwert = CDbl(r("BILANZWERT"))
               End If
               total = 0
               If Check.IsNumeric(r("TOTAL")) Then
                  total = CDbl(r("TOTAL"))
               End If

               If buchTyp = "AZ" Then
                  ' Bilanzwert grows only on acquisition rows, before the asset-type split, so
                  ' investment-receipt assets contribute too.
                  Values.Bilanzwert += bilanzwert
                  If anlagenTyp = CInt(7).ToString Then    'Investitionseinnahme
                     Values.Einnahmen += total
                  Else
                     Values.Zugang += total
                     BuchwertFIBU += total
                     ' A normal acquisition raises both running values; an investment-receipt
                     ' acquisition goes only to Einnahmen and leaves both book values untouched.
                     RestwertKORE += total
                  End If
               ElseIf buchTyp = "AR" Then
                  If anlagenTyp = CInt(7).ToString Then
                     ' A disposal of an investment receipt counts by absolute value, e.g. -500
                     ' adds 500, so Einnahmen grows whatever sign the row carries.
                     If total < 0 Then
                        total = -total
                     End If
                     Values.Einnahmen += total
                  Else
                     Values.Abgang += total
                     BuchwertFIBU -= total
                     RestwertKORE -= total
                  End If
               ElseIf buchTyp = "RA" Then
                  ' RA and PA move Passivierung in opposite directions and the book values the
                  ' other way. Example: PA 200 then RA 50 gives Passivierung 150 and a book value
                  ' change of -150.
                  Values.Passivierung += -total
                  BuchwertFIBU += total
                  RestwertKORE += total
               ElseIf buchTyp = "PA" Then
                  Values.Passivierung += total
                  BuchwertFIBU -= total
                  RestwertKORE -= total
               ElseIf buchTyp = "WA" Then
                  Values.Wertaufholung += total
                  BuchwertFIBU += total
                  RestwertKORE += total
               ElseIf buchTyp = "WB" Then
                  Values.Wertminderung += total
                  BuchwertFIBU -= total
                  RestwertKORE -= total
               ElseIf buchTyp = "AF" Then
                  ' FIBU depreciation (AF, and AS below) lowers only the FIBU book value; the KORE
                  ' residual is untouched.
                  Values.AbschreibungenFIBU += total
                  BuchwertFIBU += total * -1
               ElseIf buchTyp = "AS" Then
                  Values.AbschreibungenZusätzlich += total
                  BuchwertFIBU += total * -1
               ElseIf buchTyp = "XA" Or buchTyp = "XB" Then
                  ' Restatements are added with the sign they carry to the FIBU value and
                  ' subtracted inside Abschreibungen, so both views agree.
                  Values.Restatement += total
                  BuchwertFIBU += total
               ElseIf buchTyp = "AK" Then
                  Values.AbschreibungenKORE += total
                  RestwertKORE -= total
               ElseIf buchTyp = "KS" Then
                  Values.AbschreibungenKORE += total
                  RestwertKORE -= total
               ElseIf buchTyp = "KA" Then
                  ' A KORE write-up counts as negative KORE depreciation and raises the residual
                  ' value.
                  Values.AbschreibungenKORE += total * -1
                  RestwertKORE += total
               ElseIf buchTyp = "ZI" Then
                  ' Interest rows only reach Zinsen; no book value or change figure includes them.
                  Values.Zinsen += total
               End If

            Next

            Values.Buchwert = BuchwertFIBU
            Values.Restwert = RestwertKORE

            ' Acquisition base: additions less disposals less net liability entries.
            Values.AnschaffungStart = Values.Zugang - Values.Abgang - Values.Passivierung
            ' Net FIBU reduction; worked with the earlier example: AF 100 and nothing else gives
            ' 100.
            Values.Abschreibungen = Values.AbschreibungenFIBU + Values.AbschreibungenZusätzlich + Values.Wertminderung - Values.Wertaufholung - Values.Restatement
            ' Zugang - Abgang - Passivierung - Abschreibungen equals Buchwert algebraically for
            ' any row set, because both use the same signs per type.
            Values.Veränderungen = Values.Zugang - Values.Abgang
            Values.Veränderungen -= Values.Passivierung
            Values.Veränderungen -= Values.Abschreibungen

            ' Same construction for KORE; algebraically it equals Restwert, since
            ' AbschreibungenKORE already nets AK and KS against KA.
            Values.VeränderungenKORE = Values.Zugang - Values.Abgang
            Values.VeränderungenKORE -= Values.Passivierung
            Values.VeränderungenKORE -= (Values.AbschreibungenKORE + Values.Wertminderung - Values.Wertaufholung)

            Return Values

         End Function

         ''' <summary>
         ''' Year comparison mode for Values. None1 and LessOrEqual both produce JAHR&lt;=; only
         ''' Less and Equal change the filter.
         ''' </summary>
         Public Enum OperandCd
            None1 = 0
            Equal = 1
            LessOrEqual = 2
            Less = 3
         End Enum
      End Class

      ''' <summary>
      ''' Generates yearly depreciation postings, first FIBU (AF) and then KORE (AK), plus KORE
      ''' interest postings (ZI). Each posting is saved through Item.Save. mIsRechnungskreisKORE
      ''' holds the mode of the current pass.
      ''' </summary>
      Class CreateBuchungen

         Private mBenutzerLogin As String = ""
         Private mConnectString As String = ""
         Private mAreaID As String = ""
         Private mIsRechnungskreisKORE As Boolean = False

         Public Sub New(areaID As String, benutzerLogin As String, connectString As String)
            mAreaID = areaID
            mBenutzerLogin = benutzerLogin
            mConnectString = connectString
         End Sub

         ''' <summary>
         ''' Returns "" on success, otherwise the first error message; postings saved before an
         ''' error remain. Non-balance-carrying assets and a zero balance value are refused up
         ''' front. The FIBU pass runs before the KORE pass.
         ''' </summary>
         Public Function Execute(ByVal anlageID As String,
                                 ByVal anlageZNR As String,
                                 ByVal ersteAbschreibungAbJahr As Integer,
                                 ByVal bisJahr As Integer,
                                 ByVal dblBilanzwert As Double,
                                 ByVal dblGrundstücksWert As Double,
                                 ByVal strBestandesKonto As String,
                                 ByVal intAnlageTyp As Integer) As String

            If intAnlageTyp = Anlage.TYP.OhneSaldoführung Then
               Return "Anlagen ohne Bestandesführung können nicht bewertet werden."
            End If
            If dblBilanzwert = 0 Then
               Return "Anlagen ohne Bilanzwert können nicht bewertet werden."
            End If

            ' Pass order: index 0 is FIBU and index 1 is KORE.
            Dim mode() As Boolean = {False, True}
            Dim seq As Integer
            For seq = 0 To mode.Length - 1
               mIsRechnungskreisKORE = mode(seq)
               Dim buchvorgang As String = "AF"
               If mIsRechnungskreisKORE Then
                  buchvorgang = "AK"
               End If

               ' A fresh account mapping is built per pass, using the area and connection given to
               ' the constructor.
               Dim mKontierung As New Anlage.Kontierung(mAreaID, mConnectString)

               ' From 2019 on, the Kategorie1 mapping covers the whole range. Earlier starts split
               ' the range: Klasse1 up to min(2018, bisJahr), then Kategorie1 from 2019. Example:
               ' 2015 to 2021 gives 2015–2018 and 2019–2021; 2015 to 2017 gives 2015–2017, and the
               ' second loop runs zero times because 2017-2019 is negative.
               If ersteAbschreibungAbJahr >= 2019 Then
                  Dim kontierung As Anlage.Kontierung.Item = mKontierung.Kategorie1(buchvorgang, anlageID, anlageZNR)
                  If kontierung Is Nothing Then       'Kontierungstabelle konnte nicht korrekt aufbereitet werden
                     Dim msgOutPut As String
                     msgOutPut = "Die Kontierungstabelle konnte nicht korrekt aufbereitet werden. Aktion abgebrochen."
                     Return msgOutPut
                  End If
                  ' Method "9" skips the whole FIBU pass and moves to KORE. In KORE it continues:
                  ' no depreciation is posted, but interest can still be.
                  If Not mIsRechnungskreisKORE AndAlso kontierung.AbschreibungsMethode = "9" Then
                     Continue For
                  End If
                  ' A non-empty override replaces the balance account, which only the FIBU pass
                  ' uses as credit account; KORE credits Gegenkonto instead.
                  If Not strBestandesKonto.Length = 0 Then
                     kontierung.Bestandeskonto = strBestandesKonto
                  End If

                  ' jahrErsteAbschreibung and jahrVon are the same value here, so remaining life
                  ' is counted from the first depreciation year.
                  Dim msg As String = CreateBuchungenLoop(anlageID, anlageZNR, intAnlageTyp, dblBilanzwert, dblGrundstücksWert,
                     ersteAbschreibungAbJahr, mIsRechnungskreisKORE, buchvorgang, ersteAbschreibungAbJahr, bisJahr, kontierung)
                  If msg.Length <> 0 Then
                     Return msg
                  End If
               Else
                  Dim bis2019 As Integer
                  bis2019 = 2019

                  Dim bVor2019 = bis2019 - 1
                  Dim kontierung As Anlage.Kontierung.Item
                  ' Klasse1 mapping for the years before 2019; its result is checked the same way
                  ' as Kategorie1.
                  kontierung = mKontierung.Klasse1(buchvorgang, anlageID, anlageZNR)

                  If kontierung Is Nothing Then       'Kontierungstabelle konnte nicht korrekt aufbereitet werden
                     Dim msgKlasse As String
                     msgKlasse = "Die Kontierungstabelle konnte nicht korrekt aufbereitet werden. Aktion abgebrochen."
                     Return msgKlasse
                  End If
                  If Not mIsRechnungskreisKORE AndAlso kontierung.AbschreibungsMethode = "9" Then
                     ' In the FIBU pass a method "9" on the Klasse1 mapping also skips the 2019+
                     ' part, because Continue For leaves the whole branch.
                     Continue For
                  End If

                  If Not strBestandesKonto.Length = 0 Then
                     kontierung.Bestandeskonto = strBestandesKonto
                  End If
                  Dim msg As String
                  msg = CreateBuchungenLoop(anlageID, anlageZNR, intAnlageTyp, dblBilanzwert, dblGrundstücksWert,
                     ersteAbschreibungAbJahr, mIsRechnungskreisKORE, buchvorgang, ersteAbschreibungAbJahr, Math.Min(bVor2019, bisJahr), kontierung)
                  If msg.Length <> 0 Then
                     Return msg
                  End If

                  kontierung = mKontierung.Kategorie1(buchvorgang, anlageID, anlageZNR)
                  If kontierung Is Nothing Then       'Kontierungstabelle konnte nicht korrekt aufbereitet werden
                     Dim msgOutPut As String
                     msgOutPut = "Die Kontierungstabelle konnte nicht korrekt aufbereitet werden. Aktion abgebrochen."
                     Return msgOutPut
                  End If
                  If Not mIsRechnungskreisKORE AndAlso kontierung.AbschreibungsMethode = "9" Then
                     Continue For
                  End If
                  If Not strBestandesKonto.Length = 0 Then
                     kontierung.Bestandeskonto = strBestandesKonto
                  End If

                  msg = CreateBuchungenLoop(anlageID, anlageZNR, intAnlageTyp, dblBilanzwert, dblGrundstücksWert,
                     ersteAbschreibungAbJahr, mIsRechnungskreisKORE, buchvorgang, bis2019, bisJahr, kontierung)
                  If msg.Length <> 0 Then
                     Return msg
                  End If
               End If
            Next
            Return ""

         End Function

         ''' <summary>
         ''' Posts one depreciation entry per year from jahrVon to jahrBis inclusive, plus a KORE
         ''' interest entry, using the book value and prior depreciation that Anlage reports for
         ''' that year. Returns "" or the first error from a check or a save.
         ''' </summary>
         Private Function CreateBuchungenLoop(ByVal anlageID As String,
                                              ByVal anlageZNR As String,
                                              ByVal intAnlageTyp As Integer,
                                              ByVal dblBilanzwert As Double,
                                              ByVal dblGrundstücksWert As Double,
                                              ByVal jahrErsteAbschreibung As Integer,
                                              ByVal isRechnungskreisKORE As Boolean,
                                              ByVal strBuchVorgang As String,
                                              ByVal jahrVon As Integer,
                                              ByVal jahrBis As Integer,
                                              ByVal kontierung As Anlage.Kontierung.Item) As String

            ' Becomes BUCHTXT and matches the BezeichnungBuchtyp labels for AF (with
            ' Rechnungskreis) and AK.
            Dim msg As String = "Ordentliche Abschreibung FIBU"
            Dim sollKonto As String, habenKonto As String
            sollKonto = ""
            habenKonto = ""
            Dim sollKontoÜberabschreibung As String = ""

            If isRechnungskreisKORE Then

               msg = "Ordentliche Abschreibung KORE"
               sollKonto = kontierung.Sollkonto
               habenKonto = kontierung.Gegenkonto
               ' Only KORE has a separate account for depreciation below zero; in FIBU the
               ' fallback below always makes it equal to sollKonto.
               sollKontoÜberabschreibung = kontierung.KontoÜberabschreibung

            Else

               sollKonto = kontierung.Sollkonto
               habenKonto = kontierung.Bestandeskonto

            End If
            If sollKontoÜberabschreibung.Length = 0 Then
               sollKontoÜberabschreibung = sollKonto
            End If

            ' Both accounts are checked once before any year, so a missing account means no
            ' postings at all.
            If sollKonto.Length = 0 Then
               Dim msgOutput As String
               msgOutput = "SOLL-Stellung nicht definiert. Aktion abgebrochen."
               Return msgOutput
            End If


            If habenKonto.Length = 0 Then
               Dim msgOutput As String
               msgOutput = "HABEN-Stellung nicht definiert. Aktion abgebrochen."
               Return msgOutput
            End If

            ' A negative length (jahrBis before jahrVon) makes the loop run zero times and the
            ' function return "".
            Dim loopLen As Integer = jahrBis - jahrVon

            For i = 0 To loopLen

               Dim jahrAbschr As Integer = jahrVon + i
               Dim wertYear As String = (jahrVon + i).ToString
               Dim buchwertFIBUVorjahr As Double = 0
               buchwertFIBUVorjahr = Anlage.Buchwert(anlageID, anlageZNR, isRechnungskreisKORE, wertYear, True, mAreaID, mConnectString)
               Dim abschreibungenVorjahr As Double = 0
               abschreibungenVorjahr = Anlage.Abschreibungen(anlageID, anlageZNR, wertYear, False, isRechnungskreisKORE, mAreaID, mConnectString)

               Dim restlaufzeit As Integer = Anlage.Restlaufzeit(kontierung.Nutzungsdauer, jahrErsteAbschreibung, jahrAbschr)
               Dim isBuchen As Boolean = True
               Dim isExecute As Boolean = True
               Dim isBerechnen As Boolean = True
               Dim isAbschreibungUnterNull As Boolean = False
               ' A sum of at most 1 counts as fully depreciated, e.g. 0.6 + 0.3 = 0.9. FIBU then
               ' does nothing for the year. KORE investment receipts skip the interest base and
               ' land interest but may still post depreciation. AK with AbschreibungUnterNull
               ' posts the last calculated amount to the over-depreciation account. Any other KORE
               ' case posts no depreciation and no land interest.
               If buchwertFIBUVorjahr + abschreibungenVorjahr <= 1 Then
                  If Not isRechnungskreisKORE Then
                     isBuchen = False
                     isExecute = False
                     isBerechnen = False
                  Else
                     If intAnlageTyp = Anlage.TYP.Investitionseinnahme Then
                        isBuchen = False
                        isBerechnen = False
                     ElseIf strBuchVorgang = "AK" And kontierung.AbschreibungUnterNull Then
                        isAbschreibungUnterNull = True
                        isExecute = False
                     Else
                        isBuchen = False
                        isExecute = False
                     End If
                  End If
               End If

               Dim dblBetragAbschreibungJahr As Double = 0
               ' Method "0" is linear over the remaining life, e.g. 9000 / 3 = 3000. A zero useful
               ' life or remaining life leaves the amount 0, so nothing is posted. Method "1" is a
               ' percentage of book value, e.g. 10000 * 20 / 100 = 2000. Any other code yields 0.
               If kontierung.AbschreibungsMethode = "0" Then
                  Dim intNutzungsdauer As Integer = kontierung.Nutzungsdauer
                  If intNutzungsdauer <> 0 Then
                     If isAbschreibungUnterNull Then
                        dblBetragAbschreibungJahr = Anlage.LetzteKalkAbschreibung(anlageID, anlageZNR, mAreaID, mConnectString)
                     Else
                        If restlaufzeit <> 0 Then
                           dblBetragAbschreibungJahr = buchwertFIBUVorjahr / (restlaufzeit)
                        End If
                     End If
                  End If
               ElseIf kontierung.AbschreibungsMethode = "1" Then
                  dblBetragAbschreibungJahr = buchwertFIBUVorjahr * (kontierung.AbschreibungsSatz / 100)
               ElseIf kontierung.AbschreibungsMethode = "9" Then
                  dblBetragAbschreibungJahr = 0
                  isExecute = False
               End If

               ' Only a non-zero amount in an executing case is saved, dated 31.12. of that year
               ' and marked as booked ("J").
               If isExecute And Not dblBetragAbschreibungJahr = 0 Then

                  ' An empty ID makes Save generate a new one and insert a new row.
                  Dim objBuchung As New Item
                  objBuchung.BuchungsID = String.Empty
                  objBuchung.BuchungsTYP = strBuchVorgang
                  objBuchung.BuchungsDatum = "31.12." & wertYear
                  objBuchung.AreaID = mAreaID
                  objBuchung.InventarNR = anlageID
                  objBuchung.InventarZNR = anlageZNR
                  objBuchung.Betrag = dblBetragAbschreibungJahr
                  objBuchung.BuchungsText = msg
                  ' Set in both passes, but Save clears the cost centre unless the type is AK or
                  ' ZI, so AF postings end up without one.
                  objBuchung.Kostenstelle = kontierung.Kostenstelle1

                  If isAbschreibungUnterNull Then
                     objBuchung.KontoSoll = sollKontoÜberabschreibung
                  Else
                     objBuchung.KontoSoll = sollKonto
                  End If
                  objBuchung.KontoHaben = habenKonto
                  objBuchung.Verbucht = "J"
                  Dim strMsgErr As String = objBuchung.Save(mBenutzerLogin, mConnectString)
                  If strMsgErr.Length <> 0 Then
                     Return strMsgErr
                  End If
               End If

               ' Interest only applies in KORE and only when both interest accounts are set.
               ' ZinsMethode "1" uses book value, "0" uses NettoinvestitionenKORE, and anything
               ' else uses the balance value. An investment receipt with no remaining life gets 0.
               If isRechnungskreisKORE Then
                  If Not kontierung.ZinsKonto.Length = 0 AndAlso Not kontierung.ZinsGegenkonto.Length = 0 Then
                     Dim kalkZinsen As Double = 0
                     If isBerechnen Then
                        Dim basisBewertung As Double = 0
                        If kontierung.ZinsMethode = "1" Then
                           basisBewertung = buchwertFIBUVorjahr
                        ElseIf kontierung.ZinsMethode = "0" Then
                           basisBewertung = Anlage.NettoinvestitionenKORE(anlageID, anlageZNR, dblBilanzwert, wertYear, mAreaID, mConnectString)
                        Else
                           basisBewertung = dblBilanzwert
                        End If
                        If intAnlageTyp = Anlage.TYP.Investitionseinnahme And restlaufzeit <= 0 Then
                           kalkZinsen = 0
                        Else
                           kalkZinsen = Anlage.KalkZinsen(kontierung.ZinsMethode, basisBewertung, kontierung.Zinssatz1)
                        End If
                     End If
                     Dim kalkZinsenGrd As Double = 0
                     ' Land interest is added only while isBuchen holds and the sub-number is
                     ' exactly "000".
                     If isBuchen And anlageZNR = "000" Then
                        kalkZinsenGrd = Anlage.KalkZinsenGrd(dblGrundstücksWert, kontierung.Zinssatz1)
                     End If

                     Dim kalkZinsenTotal As Double = kalkZinsen + kalkZinsenGrd
                     ' Asset and land interest go into one ZI posting, e.g. 120 + 30 posts 150; a
                     ' zero total posts nothing.
                     If Not kalkZinsenTotal = 0 Then
                        Dim objBuchung As New Item
                        objBuchung.BuchungsID = String.Empty
                        objBuchung.BuchungsTYP = "ZI"
                        objBuchung.BuchungsDatum = "31.12." & wertYear
                        objBuchung.AreaID = mAreaID
                        objBuchung.InventarNR = anlageID
                        objBuchung.InventarZNR = anlageZNR
                        objBuchung.Betrag = kalkZinsenTotal
                        objBuchung.BuchungsText = "Kalk. Zinsen KORE"
                        objBuchung.Kostenstelle = kontierung.Kostenstelle1
                        objBuchung.KontoSoll = kontierung.ZinsKonto
                        objBuchung.KontoHaben = kontierung.ZinsGegenkonto
                        objBuchung.Verbucht = "J"
                        Dim strMsgErr As String = objBuchung.Save(mBenutzerLogin, mConnectString)
                        If strMsgErr.Length <> 0 Then
                           Return strMsgErr
                        End If
                     End If
                  End If
               End If

            Next

            Return ""

         End Function

      End Class

      ''' <summary>
      ''' One InventarBuch row. Fields start empty or 0, the DataRow constructor fills them, and
      ''' Save validates and writes them back.
      ''' </summary>
      Class Item

         Private _areaID As String = String.Empty
         Private _buchungsID As String = String.Empty
         Private _buchungsTYP As String = String.Empty
         Private _buchungsDatum As String = String.Empty
         Private _inventarNR As String = String.Empty
         Private _inventarZNR As String = String.Empty
         Private _belegDatum As String = String.Empty
         Private _kontoSoll As String = String.Empty
         Private _kontoHaben As String = String.Empty
         Private _betrag As Double = 0.0#
         Private _buchungsText As String = String.Empty
         Private _kostenstelle As String = String.Empty
         Private _kostenträger As String = String.Empty
         Private _belegNr As String = String.Empty
         Private _adressID As String = String.Empty
         Private _rechnungsNr As String = String.Empty
         Private _taxID As String = String.Empty
         Private _verbucht As String = String.Empty
         Private _MWST As Single = 0.0F

         Public Sub New()

         End Sub

         ''' <summary>
         ''' Used by Items.Read to turn each selected row into an Item.
         ''' </summary>
         Friend Sub New(ByVal dr As DataRow)
            Me.CollectData(dr)
         End Sub

         Private Sub CollectData(ByVal dr As DataRow)
            _areaID = Check.IsVar(dr("AREAID"))
            _buchungsID = Check.IsVar(dr("ID"))
            _inventarNR = Check.IsVar(dr("ANLAGE"))
            _inventarZNR = Check.IsVar(dr("ZNR"))
            _buchungsTYP = Check.IsVar(dr("TYP"))
            _buchungsDatum = Check.IsVar(dr("BUCHDT"))
            _kontoSoll = Check.IsVar(dr("KONTO"))
            _kontoHaben = Check.IsVar(dr("HKTO"))
            _buchungsText = Check.IsVar(dr("BUCHTXT"))
            _verbucht = Check.IsVar(dr("VERBUCHT"))
            _kostenstelle = Check.IsVar(dr("KOST"))
            _kostenträger = Check.IsVar(dr("KTR"))
            _belegNr = Check.IsVar(dr("BELEG"))
            _rechnungsNr = Check.IsVar(dr("RECHNR"))
            _adressID = Check.IsVar(dr("ADRESSID"))
            _belegDatum = Check.IsVar(dr("BELEGDT"))
            _taxID = Check.IsVar(dr("TAXID"))
            ' BETRAG and MWST are converted only when numeric; otherwise they keep their initial
            ' 0.
            Dim s As String = Check.IsVar(dr("BETRAG"))
            If Check.IsNumeric(s) Then
               _betrag = CDbl(s)
            End If
            s = Check.IsVar(dr("MWST"))
            If Check.IsNumeric(s) Then
               _MWST = CSng(s)
            End If
         End Sub

         Public Property AreaID() As String
            Get
               Return _areaID
            End Get

            Set(ByVal Value As String)
               _areaID = Value
            End Set
         End Property

         Public Property BuchungsID() As String
            Get
               Return _buchungsID
            End Get

            Set(ByVal Value As String)
               _buchungsID = Value
            End Set
         End Property

         Public Property BuchungsTYP() As String
            Get
               Return _buchungsTYP
            End Get

            Set(ByVal Value As String)
               _buchungsTYP = Value
            End Set
         End Property

         Public Property InventarNR() As String
            Get
               Return _inventarNR
            End Get

            Set(ByVal Value As String)
               _inventarNR = Value
            End Set
         End Property

         Public Property InventarZNR() As String
            Get
               Return _inventarZNR
            End Get

            Set(ByVal Value As String)
               _inventarZNR = Value
            End Set
         End Property

         Public Property BuchungsDatum() As String
            Get
               Return _buchungsDatum
            End Get

            Set(ByVal Value As String)
               _buchungsDatum = Value
            End Set
         End Property

         Public Property BelegDatum() As String
            Get
               Return _belegDatum
            End Get

            Set(ByVal Value As String)
               _belegDatum = Value
            End Set
         End Property

         Public Property KontoSoll() As String
            Get
               Return _kontoSoll
            End Get

            Set(ByVal Value As String)
               _kontoSoll = Value
            End Set
         End Property

         Public Property KontoHaben() As String
            Get
               Return _kontoHaben
            End Get

            Set(ByVal Value As String)
               _kontoHaben = Value
            End Set
         End Property

         Public Property Betrag() As Double
            Get
               Return _betrag
            End Get

            Set(ByVal Value As Double)
               _betrag = Value
            End Set
         End Property

         Public Property BuchungsText() As String
            Get
               Return _buchungsText
            End Get

            Set(ByVal Value As String)
               _buchungsText = Value
            End Set
         End Property

         Public Property Kostenstelle() As String
            Get
               Return _kostenstelle
            End Get

            Set(ByVal Value As String)
               _kostenstelle = Value
            End Set
         End Property

         Public Property Kostenträger() As String
            Get
               Return _kostenträger
            End Get

            Set(ByVal Value As String)
               _kostenträger = Value
            End Set
         End Property

         Public Property BelegNr() As String
            Get
               Return _belegNr
            End Get

            Set(ByVal Value As String)
               _belegNr = Value
            End Set
         End Property

         Public Property RechnungsNr() As String
            Get
               Return _rechnungsNr
            End Get

            Set(ByVal Value As String)
               _rechnungsNr = Value
            End Set
         End Property

         Public Property AdressID() As String
            Get
               Return _adressID
            End Get

            Set(ByVal Value As String)
               _adressID = Value
            End Set
         End Property

         Public Property TaxID() As String
            Get
               Return _taxID
            End Get

            Set(ByVal Value As String)
               _taxID = Value
            End Set
         End Property

         Public Property Verbucht() As String
            Get
               Return _verbucht
            End Get

            Set(ByVal Value As String)
               _verbucht = Value
            End Set
         End Property

         Public Property MWST() As Single
            Get
               Return _MWST
            End Get

            Set(ByVal Value As Single)
               _MWST = Value
            End Set
         End Property

         ''' <summary>
         ''' Returns "" or a message. The first missing key field or KONTO aborts before any write.
         ''' An empty ID gets a new one, Verbucht is normalised to J or N, and RecIsAdded decides
         ''' between edit and add.
         ''' </summary>
         Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String

            If Me.AreaID.Length = 0 Then Return "AREAID nicht definiert"
            If Me.InventarNR.Length = 0 Then Return "ANLAGE nicht definiert"
            If Me.InventarZNR.Length = 0 Then Return "ZNR nicht definiert"
            If Me.BuchungsTYP.Length = 0 Then Return "TYP nicht definiert"
            If Me.KontoSoll.Length = 0 Then Return "KONTO nicht definiert"

            Dim isAdded As Boolean = False
            If Me.BuchungsID.Length = 0 Then
               ' The new ID is written back to the object, so saving the same Item again edits the
               ' row instead of adding one.
               Me.BuchungsID = gecko.lib.Data.Db.GetNewID
               isAdded = True
            End If
            ' Any value other than j/J becomes "N", e.g. "x" stores "N" while "j" stores "J" (see
            ' the ToUpper below).
            If Not Me.Verbucht.ToUpper = "J" Then
               Me.Verbucht = "N"
            End If

            ' Only AK and ZI postings keep cost centre and cost object; all other types are saved
            ' with both empty.
            If Me.BuchungsTYP = "AK" Or Me.BuchungsTYP = "ZI" Then
            Else
               Me.Kostenstelle = ""
               Me.Kostenträger = ""
            End If

            Dim strMsgErr As String
            Dim aWhereFields() As String
            Dim aWhereValues() As String
            Dim aFields() As String
            Dim aValues() As String
            ' The record key is AREAID, ID and TYP, so the same ID under another type does not
            ' match.
            ReDim aWhereFields(2)
            ReDim aWhereValues(2)
            aWhereFields(0) = "AREAID"
            aWhereFields(1) = "ID"
            aWhereFields(2) = "TYP"
            aWhereValues(0) = Me.AreaID
            aWhereValues(1) = Me.BuchungsID
            aWhereValues(2) = Me.BuchungsTYP


            ' aFields and aValues are parallel arrays with 21 entries each (0 to 20); an added
            ' column needs the same index in both.
            ReDim aFields(20)
            ReDim aValues(20)

            aFields(0) = "ID"
            aFields(1) = "TYP"
            aFields(2) = "ANLAGE"
            aFields(3) = "ZNR"
            aFields(4) = "BUCHDT"
            aFields(5) = "BELEGDT"
            aFields(6) = "KONTO"
            aFields(7) = "HKTO"
            aFields(8) = "BETRAG"
            aFields(9) = "BUCHTXT"
            aFields(10) = "KOST"
            aFields(11) = "KTR"
            aFields(12) = "BELEG"
            aFields(13) = "RECHNR"
            aFields(14) = "ADRESSID"
            aFields(15) = "MWST"
            aFields(16) = "TAXID"
            aFields(17) = "VERBUCHT"
            aFields(18) = "DATSORT"
            aFields(19) = "JAHR"
            aFields(20) = "AREAID"

            aValues(0) = Me.BuchungsID
            aValues(1) = Me.BuchungsTYP
            aValues(2) = Me.InventarNR
            ' The sub-number is stored padded to three digits, e.g. "5" becomes "005", as
            ' IsExisting expects.
            aValues(3) = Me.InventarZNR.PadLeft(3, "0"c)
            aValues(4) = Me.BuchungsDatum
            aValues(5) = Me.BelegDatum
            aValues(6) = Me.KontoSoll
            aValues(7) = Me.KontoHaben
            aValues(8) = Me.Betrag.ToString
            aValues(9) = Me.BuchungsText
            aValues(10) = Me.Kostenstelle
            aValues(11) = Me.Kostenträger
            aValues(12) = Me.BelegNr
            aValues(13) = Me.RechnungsNr
            aValues(14) = Me.AdressID
            aValues(15) = Me.MWST.ToString
            aValues(16) = Me.TaxID
            aValues(17) = Me.Verbucht.ToUpper
            ' DATSORT and JAHR are derived from BuchungsDatum on every save; DATSORT is the
            ' default sort of Items.Read, and JAHR is what the year filters compare against.
            aValues(18) = ConvDatum(Me.BuchungsDatum, True)
            aValues(19) = Extrakt.Datum(Me.BuchungsDatum, "y")
            aValues(20) = Me.AreaID

            If gecko.lib.Data.Db.RecIsAdded(Buchung.cTableName, aWhereFields, aWhereValues, connectString, Nothing) Then
               strMsgErr = gecko.lib.Data.Db.RecEdit(Buchung.cTableName, aFields, aValues, aWhereFields, aWhereValues, benutzerID, connectString, False)
            Else
               strMsgErr = gecko.lib.Data.Db.RecAdd(Buchung.cTableName, aFields, aValues, benutzerID, connectString, False)
            End If


            Return strMsgErr

         End Function

      End Class

      ''' <summary>
      ''' Validates area and ID, then removes by AREAID and ID only, without the TYP that Save's key
      ''' includes. Returns the message from RecDel.
      ''' </summary>
      Public Shared Function Delete(ByVal strBuchungsID As String, ByVal strAreaID As String, ByVal connectString As String) As String

         If strAreaID.Length = 0 Then
            Return "AREAID nicht definiert"
         ElseIf strBuchungsID.Length = 0 Then
            Return "ID nicht definiert"
         End If

         Dim aWhereFields(1), aWhereValues(1) As String
         aWhereFields(0) = "AREAID"
         aWhereFields(1) = "ID"
         aWhereValues(0) = strAreaID
         aWhereValues(1) = strBuchungsID

         Dim strMsgErr As String
         strMsgErr = gecko.lib.Data.Db.RecDel(Buchung.cTableName, aWhereFields, aWhereValues, connectString)

         Return strMsgErr

      End Function

      ''' <summary>
      ''' Column-name constants for InventarBuch; the private Dummy field exists because a VB
      ''' structure needs at least one instance member.
      ''' </summary>
      Public Structure DefTbl
         Private Dummy As String
         Public Const AREAID As String = "AREAID"
         Public Const ID As String = "ID"
         Public Const TYP As String = "TYP"
         Public Const ANLAGE As String = "ANLAGE"
         Public Const ZNR As String = "ZNR"
         Public Const KONTO As String = "KONTO"
         Public Const HKTO As String = "HKTO"
         Public Const KOST As String = "KOST"
         Public Const BUCHDT As String = "BUCHDT"
         Public Const JAHR As String = "JAHR"
         Public Const BETRAG As String = "BETRAG"
         Public Const BUCHTXT As String = "BUCHTXT"
         Public Const BENUTZER As String = "BENUTZER"
         Public Const MDATUM As String = "MDATUM"
      End Structure

      ''' <summary>
      ''' Loads posting rows into ItemList; Read appends without clearing, so calling it twice lists
      ''' rows twice.
      ''' </summary>
      Class Items
         Private _items As New ItemsCollection
         Public Property ItemList As ItemsCollection
            Get
               Return _items
            End Get
            Set(value As ItemsCollection)
               _items = value
            End Set
         End Property

         Public Sub New()

         End Sub

         ''' <summary>
         ''' filterExpression is inserted as a raw SQL WHERE clause and sortExpression as ORDER BY,
         ''' with DATSORT as the default. A Nothing table leaves the list unchanged.
         ''' </summary>
         Public Sub Read(filterExpression As String, sortExpression As String, ByVal connectString As String)
            Dim tblValues As System.Data.DataTable
            Dim sqlSort As String = sortExpression
            If sqlSort.Length = 0 Then
               sqlSort = "DATSORT"
            End If
            Dim sql As String
            sql = "Select *  From InventarBuch"
            If filterExpression.Length <> 0 Then
               sql = sql & " Where " & filterExpression
            End If
            sql = sql & " Order By " & sqlSort

            tblValues = gecko.lib.Data.Db.GetDataTable(sql, connectString, Data.Db.ConnectionType.Missing)
            If Not tblValues Is Nothing Then
               For Each dr As System.Data.DataRow In tblValues.Rows
                  Dim item As New Buchung.Item(dr)
                  Me.ItemList.Add(item)
               Next
            End If
         End Sub
      End Class

      ''' <summary>
      ''' Typed list of Item over CollectionBase; the indexer casts each entry, and Add is Friend,
      ''' so only this assembly can add items.
      ''' </summary>
      Class ItemsCollection
         Inherits System.Collections.CollectionBase

         Default Public Property Item(ByVal index As Integer) As Buchung.Item

            Get
               Return CType(List(index), Buchung.Item)
            End Get
            Set(ByVal Value As Buchung.Item)
               List(index) = Value
            End Set
         End Property

         Friend Function Add(ByVal value As Buchung.Item) As Integer
            Return (List.Add(value))
         End Function
      End Class

   End Class

End Namespace
