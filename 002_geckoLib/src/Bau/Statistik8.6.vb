' Reads construction-statistics projects from BauPRO, joined with the case header PenKopf, into
' Projekt.Item objects and writes them back. It also provides shared helpers for the per-building
' records of a project in BauBuilding. Items.Read runs one SQL query and creates one Item per row
' from the DataRow and the client parameters; CollectData copies the columns into fields with a
' few normalisations, and Save writes a fixed subset back, keyed by FALLID and ZNR. The code-list
' structures supply the column names and the exact code strings that both directions compare
' against. On the building side, Add narrows a case to residential new builds, selects matching
' buildings on the case's parcels and hands each one to DoUpdate, while the read-only properties
' look up single BauBuilding columns for one case and building.
Imports gecko.runtime

Namespace Bau

    Partial Public Class Statistik8

        Partial Public Class Projekt

            Partial Public Class Item

                ''' <summary>
                ''' Copies one row of the Items.Read query into the item's fields. Text columns go
                ''' through Format.ToString and numeric ones through Validation.ToInteger or
                ''' ToSingle. The PenKopf columns are read by their alias names (FallGruppe,
                ''' FallEingang, FallParzelle and so on), so the row must come from a query that
                ''' selects exactly those aliases.
                ''' </summary>
                Private Sub CollectData(ByVal dr As DataRow, ByVal params As gecko.lib.Karteien.Mandant.CurrentParameter)

                    ' FALLID and ZNR together identify the case; Save refuses to write when either
                    ' of them is empty.
                    _fallID = Format.ToString(dr(DefTbl.FALLID))
                    _fallZNR = Format.ToString(dr(DefTbl.ZNR))
                    _eproid = Format.ToString(dr(DefTbl.EPROID))
                    _bezeichnung = Format.ToString(dr(DefTbl.PROJBEZ))
                    ' Shrinks double spaces in one pass: "A  B" becomes "A B", but three spaces
                    ' become two, because String.Replace does not rescan text it has already
                    ' replaced.
                    If Not _bezeichnung.Length = 0 Then
                        _bezeichnung = _bezeichnung.Replace("  ", " ")
                    End If
                    _artDerArbeit = Format.ToString(dr(DefTbl.ARBEIT))
                    _status = Format.ToString(dr(DefTbl.KONTROLLE))
                    _typOfAuftraggeber = Format.ToString(dr(DefTbl.AGEBER))
                    _typOfBauwerk = Format.ToString(dr(DefTbl.OBJEKT))
                    _artOfBauwerk = Format.ToString(dr(DefTbl.ART))
                    _artOfAuftraggeber = Format.ToString(dr(DefTbl.KLASSE))
                    ' VERBUCHT is read by its literal name because DefTbl has no constant for it;
                    ' if it is empty, Save fills in BuchCode.Verbucht.
                    _verbucht = Format.ToString(dr("VERBUCHT"))
                    _abschlussJahr = Format.ToString(dr(DefTbl.BSJAHR))
                    ' Only the BZFLAG value "2" marks the project as outside the building zone;
                    ' any other value, including empty, leaves the flag False. Save writes the
                    ' flag back as "2" or "1".
                    _ausserhalbBauzone = False
                    If Format.ToString(dr(DefTbl.BZFLAG)) = "2" Then
                        _ausserhalbBauzone = True
                    End If
                    _bewilligungAusserhalbBZ = Format.ToString(dr(DefTbl.BARTBZ))
                    _erhebungsstelle = Format.ToString(dr(DefTbl.BSNR))
                    ' Right-pads a non-empty BSNR with zeros to six characters, so "1234" becomes
                    ' "123400". Values of six or more characters are left as they are, and an
                    ' empty value stays empty.
                    If Not _erhebungsstelle.Length = 0 Then
                        _erhebungsstelle = _erhebungsstelle.PadRight(6, "0"c)
                    End If
                    _bauort = Format.ToString(dr(DefTbl.ORT))
                    _externalConstructionProjectID = Format.ToString(dr(DefTbl.PROJNR))
                    ' Normalises PROJNR. A value equal to the case ID is cleared. A value that
                    ' does not start with "1" is rebuilt as "1" + PROJNR + ZNR, so PROJNR "4711"
                    ' with ZNR "2" gives "147112". A value already starting with "1" is kept
                    ' unchanged.
                    If Not _externalConstructionProjectID.Length = 0 Then
                        If _externalConstructionProjectID = _fallID Then
                            _externalConstructionProjectID = ""
                        Else
                            If Not _externalConstructionProjectID.StartsWith("1") Then
                                ' wieder anfügen
                                _externalConstructionProjectID = "1" + _externalConstructionProjectID + _fallZNR
                            End If
                        End If
                    End If
                    ' Cost and duration go through the Validation helpers, so these fields hold
                    ' numbers; Save turns them back into text with ToString.
                    _projektKosten = Validation.ToSingle(dr(DefTbl.PROJKOST))
                    _datumLetztePublikation = Format.ToString(dr(DefTbl.BDATEXP))
                    _dauerBauphase = Validation.ToInteger(dr(DefTbl.BAUDAUER))
                    _neueWohnungenTotal = Validation.ToInteger(dr("WHGNT"))
                    _neueWohnungenFertig = Validation.ToInteger(dr("WHGNF"))
                    _neueGebäudeMitWohnnutzungTotal = Validation.ToInteger(dr("GEBMWT"))
                    _neueGebäudeMitWohnnutzungFertig = Validation.ToInteger(dr("GEBMWF"))
                    _neueGebäudeOhneWohnnutzungTotal = Validation.ToInteger(dr("GEBOWT"))
                    _neueGebäudeOhneWohnnutzungFertig = Validation.ToInteger(dr("GEBOWF"))
                    ' These are the PenKopf aliases built in Items.Read: FallGruppe is PRODUKT,
                    ' FallStatus is ABSCHLUSS, FallEingang is EINGANG and FallParzelle is
                    ' PARZSTR1.
                    _fallGruppe = Format.ToString(dr("FallGruppe"))
                    _fallStatus = Format.ToString(dr("FallStatus"))
                    _fallBauzone = Format.ToString(dr("FallBauzone"))
                    _fallEingang = Format.ToString(dr("FallEingang"))
                    _fallEntscheid = Format.ToString(dr("FallEntscheid"))
                    _fallBaubeginn = Format.ToString(dr("FallBaubeginn"))
                    _fallBauende = Format.ToString(dr("FallBauende"))
                    _parzelleID = Format.ToString(dr("FallParzelle"))

                    ' Splits the parcel key with the client parameters into ParzelleKreisNr and
                    ' ParzelleNr. If the key is empty or the split reports an error, _grundbuchNr
                    ' and _katasterNr keep whatever they held before.
                    If Not _parzelleID.Length = 0 Then
                        Dim ccID As New gecko.lib.Karteien.Parzelle.ConfigID
                        Dim parzelleParts As gecko.lib.Karteien.Parzelle.ConfigID.Parts
                        parzelleParts = ccID.Split(_parzelleID, params)
                        If Not parzelleParts.HasError Then
                            _grundbuchNr = parzelleParts.ParzelleKreisNr
                            _katasterNr = parzelleParts.ParzelleNr
                        End If
                    End If

                End Sub
                ''' <summary>
                ''' Writes the item back to its row in cConstructionProject, identified by FALLID
                ''' and ZNR, and returns the update's error message. The 13 columns from EPROID to
                ''' GEBOWF are always written; pIncludeDataBauvorhaben adds the seven columns from
                ''' AGEBER to EINGJAHR. A missing key returns a German message without touching the
                ''' database. _verbucht and _bezeichnung are normalised in place, so the item itself
                ''' changes even when the update fails.
                ''' </summary>
                Public Function Save(ByVal pIncludeDataBauvorhaben As Boolean, ByVal benutzerID As String, ByVal connectString As String) As String

                    If _fallID.Length = 0 Then Return "FALLID nicht definiert"
                    If _fallZNR.Length = 0 Then Return "FALLZNR nicht definiert"
                    ' An empty booking code is saved as BuchCode.Verbucht, which is "J".
                    If _verbucht.Length = 0 Then _verbucht = BuchCode.Verbucht
                    ' PROJBEZ is cut to its first 50 characters before it is saved.
                    If _bezeichnung.Length > 50 Then _bezeichnung = _bezeichnung.Substring(0, 50)

                    ' The arrays start empty (upper bound -1) and are sized below: two key slots,
                    ' then 13 or 20 value slots.
                    Dim cols(-1) As String
                    Dim vals(-1) As String
                    Dim whereColumns(-1) As String
                    Dim whereValues(-1) As String
                    ReDim whereColumns(1)
                    ReDim whereValues(1)
                    ' The update key is the same FALLID/ZNR pair that Items.Read uses to join
                    ' BauPRO to PenKopf.
                    whereColumns(0) = DefTbl.FALLID
                    whereValues(0) = _fallID
                    whereColumns(1) = DefTbl.ZNR
                    whereValues(1) = _fallZNR

                    ' Werte, die in jedem Fall gesichert werden müssen:
                    ReDim cols(12)
                    ReDim vals(12)

                    ' The arrays must reach their final size before they are filled. ReDim without
                    ' Preserve discards the contents, so filling any slot above this block would
                    ' lose it.
                    If pIncludeDataBauvorhaben Then
                        ReDim cols(19)
                        ReDim vals(19)
                    End If

                    ' cols and vals are parallel arrays: cols(n) names the column that receives
                    ' vals(n), so both lists must keep the same order.
                    cols(0) = DefTbl.EPROID
                    cols(1) = DefTbl.PROJBEZ
                    cols(2) = DefTbl.ARBEIT
                    cols(3) = DefTbl.BZFLAG
                    cols(4) = DefTbl.BARTBZ
                    cols(5) = "VERBUCHT"
                    cols(6) = DefTbl.BAUDAUER
                    cols(7) = "WHGNT"
                    cols(8) = "WHGNF"
                    cols(9) = "GEBMWT"
                    cols(10) = "GEBMWF"
                    cols(11) = "GEBOWT"
                    cols(12) = "GEBOWF"

                    If pIncludeDataBauvorhaben Then
                        cols(13) = DefTbl.AGEBER
                        cols(14) = DefTbl.OBJEKT
                        cols(15) = DefTbl.ART
                        cols(16) = DefTbl.KLASSE
                        cols(17) = DefTbl.PROJKOST
                        cols(18) = "EINGANGDT"
                        cols(19) = "EINGJAHR"
                    End If

                    vals(0) = _eproid
                    vals(1) = _bezeichnung
                    vals(2) = _artDerArbeit
                    ' Reverses the BZFLAG mapping of CollectData: True is stored as "2" and False
                    ' as "1". A value read as anything other than "2" therefore comes back as "1".
                    vals(3) = "1"
                    If _ausserhalbBauzone Then vals(3) = "2"
                    vals(4) = _bewilligungAusserhalbBZ
                    vals(5) = _verbucht
                    ' Duration and the six building counts are written as the decimal text of
                    ' their integer fields.
                    vals(6) = _dauerBauphase.ToString
                    vals(7) = _neueWohnungenTotal.ToString
                    vals(8) = _neueWohnungenFertig.ToString
                    vals(9) = _neueGebäudeMitWohnnutzungTotal.ToString
                    vals(10) = _neueGebäudeMitWohnnutzungFertig.ToString
                    vals(11) = _neueGebäudeOhneWohnnutzungTotal.ToString
                    vals(12) = _neueGebäudeOhneWohnnutzungFertig.ToString

                    If pIncludeDataBauvorhaben Then
                        vals(13) = _typOfAuftraggeber
                        vals(14) = _typOfBauwerk
                        vals(15) = _artOfBauwerk
                        vals(16) = _artOfAuftraggeber
                        ' _projektKosten is a Single, so ToString formats it with the current
                        ' culture's number format.
                        vals(17) = _projektKosten.ToString
                        vals(18) = _fallEingang
                        ' EINGJAHR defaults to defBUCHJAHR. When FallEingang parses as a date, the
                        ' year of that date replaces the default.
                        vals(19) = defBUCHJAHR
                        If Validation.IsDate(_fallEingang) Then vals(19) = Convert.ToDateTime(_fallEingang).Year.ToString
                    End If

                    ' Runs the update with the user ID and connection string; only
                    ' result.ErrorMessage goes back to the caller.
                    Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.UpdateRow(cConstructionProject, whereColumns, whereValues, cols, vals, benutzerID, connectString, pt, False, False)
                    Return result.ErrorMessage

                End Function

            End Class

            ''' <summary>
            ''' Loads project items from the database into List. Read adds to the existing
            ''' collection without clearing it, so calling it twice on one instance adds the rows
            ''' twice.
            ''' </summary>
            Public Class Items

                Private _items As ItemsCollection = New ItemsCollection
                ''' <summary>
                ''' The setter lets a caller swap in another collection; later Read calls then add
                ''' into that one.
                ''' </summary>
                Public Property List() As ItemsCollection
                    Get
                        Return _items
                    End Get
                    Set(ByVal Value As ItemsCollection)
                        _items = Value
                    End Set
                End Property

                ''' <summary>
                ''' Builds one SELECT over BauPRO joined to PenKopf on FALLID = ID and on ZNR,
                ''' exposing PenKopf columns under the aliases CollectData expects. filterExpression
                ''' is appended after AND as raw SQL and should use table-qualified column names,
                ''' because both tables have a ZNR column. An empty sortExpression sorts by FALLID,
                ''' then ZNR.
                ''' </summary>
                Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal params As gecko.lib.Karteien.Mandant.CurrentParameter, ByVal connectString As String)
                    Dim sort As String = sortExpression
                    If sort.Length = 0 Then sort = "BauPRO.FALLID, BauPRO.ZNR"
                    Dim sql As String = "SELECT BauPRO.*, "
                    sql &= "PenKopf.PRODUKT As FallGruppe, PenKopf.ABSCHLUSS As FallStatus, "
                    sql &= "PenKopf.BAUZONE As FallBauzone, PenKopf.EINGANG As FallEingang, "
                    sql &= "PenKopf.ENTSCHEID As FallEntscheid, PenKopf.BAUBEGINN As FallBaubeginn, "
                    sql &= "PenKopf.BAUENDE As FallBauende, PenKopf.PARZSTR1 As FallParzelle"
                    sql &= " FROM BauPRO"
                    sql &= " INNER JOIN PenKopf ON (BauPRO.FALLID=PenKopf.ID"
                    sql &= " AND BauPRO.ZNR=PenKopf.ZNR)"
                    ' Rows whose LC is 'J' are always excluded, whatever the filter says.
                    sql &= " WHERE BauPRO.LC<>'J'"
                    If Not filterExpression.Length = 0 Then
                        sql &= " AND " + filterExpression
                    End If
                    sql &= " ORDER BY " + sort
                    Dim data As DataTable = gecko.runtime.DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
                    ' If GetData returns Nothing, the list is left unchanged.
                    If Not data Is Nothing Then
                        Dim dr As DataRow
                        ' Builds one Item per row, in ORDER BY order, and appends it to List.
                        For Each dr In data.Rows
                            Dim projektItem As New Item(dr, params)
                            List.Add(projektItem)
                        Next
                    End If
                End Sub

            End Class

            ''' <summary>
            ''' Typed wrapper over CollectionBase, so callers get Item values without casting. Add
            ''' is Friend, so only code in this assembly can add entries.
            ''' </summary>
            Public Class ItemsCollection
                Inherits CollectionBase
                ' Standardkonstruktor
                Public Sub New()
                    MyBase.New()
                End Sub
                ' Damit kann man Objekte vom Typ "Item" adressieren, also z.B. Items(1) 
                Default Public Property Item(ByVal index As Integer) As Item
                    Get
                        ' The index is zero-based; an index outside the list makes CollectionBase
                        ' throw ArgumentOutOfRangeException.
                        Return CType(List(index), Item)
                    End Get
                    Set(ByVal Value As Item)
                        List(index) = Value
                    End Set
                End Property
                ' Damit kann man Objekte vom Typ "Item" hinzufügen
                Friend Function Add(ByVal value As Item) As Integer
                    ' Returns the zero-based position at which the item was inserted.
                    Return List.Add(value)
                End Function
            End Class
            ''' <summary>
            ''' Text codes for the ARBEIT column in "code - label" form. Gebäude.Add compares the
            ''' result of GetCodeBfsArbeit with NeubauOhneAbbruch, so the strings must match that
            ''' result character for character.
            ''' </summary>
            Structure ARBEIT1
                ' ARBEIT
                Dim Dummy As String
                Public Const NeubauMitAbbruch As String = "3 - Neubau mit Abbruch"
                Public Const NeubauOhneAbbruch As String = "4 - Neubau ohne Abbruch"
                Public Const Umbau As String = "5 - Umbau, Erweiterung usw."
                Public Const Abbruch As String = "7 - Abbruch oder Abgang"
                Public Const OhneMeldung As String = "9 - Vorhaben ohne Meldung"
            End Structure
            ''' <summary>
            ''' Codes for the kind of structure; Gebäude.Add goes on only when artOfBauwerk equals
            ''' Hochbau.
            ''' </summary>
            Structure ArtBauwerk
                ''' <summary>
                ''' The Dummy field is there because a Visual Basic structure needs at least one
                ''' instance member; the constants are what callers use.
                ''' </summary>
                Dim Dummy As String
                Public Const Hochbau As String = "H - Hochbau"
                Public Const Tiefbau As String = "T - Tiefbau"
            End Structure
            ''' <summary>
            ''' Numeric work codes. Gebäude.Add compares the work code with both these values and
            ''' the ARBEIT1 strings.
            ''' </summary>
            Structure ArtDerArbeiten
                Dim Dummy As String
                Public Const Neubau As String = "6001"
                Public Const Umbau As String = "6002"
                Public Const Abbruch As String = "6007"
            End Structure
            ''' <summary>
            ''' Client-type codes stored in the KLASSE column through _artOfAuftraggeber.
            ''' </summary>
            Structure ArtOfAuftraggeber
                ' KLASSE
                Dim Dummy As String
                Public Const Privat As String = "0 - privat"
                Public Const Öffentlich As String = "1 - öffentlich"
            End Structure
            ''' <summary>
            ''' Labels for the OBJEKT column in "number - label" form. They are compared as exact
            ''' strings, so spacing and spelling must match the stored values.
            ''' </summary>
            Structure Bauwerk
                ' OBJEKT
                Dim Dummy As String
                Public Const C As String = "C"
                Public Const C6211 As String = "11 - Wasserversorgungsanlage"
                Public Const C6212 As String = "12 - Elektrizitätswerk und -netz"
                Public Const C6213 As String = "13 - Gaswerk und -netz"
                Public Const C6214 As String = "14 - Fernheizungsanlage"
                Public Const C6219 As String = "19 - übrige Versorgungsanlagen"
                Public Const C6221 As String = "21 - Wasserentsorgungsanlage"
                Public Const C6222 As String = "22 - Kehrichtentsorgungsanlage"
                Public Const C6223 As String = "23 - übrige Entsorgungsanlage"
                Public Const C6231 As String = "31 - Nationalstrasse"
                Public Const C6232 As String = "32 - Kantonsstrasse"
                Public Const C6233 As String = "33 - Gemeindestrasse"
                Public Const C6234 As String = "34 - übrige Strasse, Parkplatz"
                Public Const C6235 As String = "35 - Parkhaus"
                Public Const C6241 As String = "41 - Bahnanlage"
                Public Const C6242 As String = "42 - Bus- und Tramanlage"
                Public Const C6243 As String = "43 - Schiffsverkehrsanlage"
                Public Const C6244 As String = "44 - Flugverkehrsanlage"
                Public Const C6245 As String = "45 - Kommunikationsanlage"
                Public Const C6249 As String = "49 - übrige Verkehrsanlage"
                Public Const C6251 As String = "51 - Schule (bis Maturastufe)"
                Public Const C6252 As String = "52 - Schule (höhere Bildung, Forschung)"
                Public Const C6253 As String = "53 - Akutspital, Allg. Spital"
                Public Const C6254 As String = "54 - Heim mit Unterkunft, Pflegedienst"
                Public Const C6255 As String = "55 - übriges spez. Gesundheitswesen"
                Public Const C6256 As String = "56 - Sport-, Freizeit-, Tourismusanlage"
                Public Const C6257 As String = "57 - Kirchen- und Sakralbau"
                Public Const C6258 As String = "58 - Kulturbau"
                Public Const C6259 As String = "59 - Sportanlage"
                Public Const C6261 As String = "61 - Bach-, Fluss-, Seeuferverbauung"
                Public Const C6262 As String = "62 - Landesverteidigungsbau"
                Public Const C6269 As String = "69 - übrige Infrastruktur"
                Public Const C6278 As String = "78 - Garage, Parkplatz, Einstellhalle"
                Public Const C6281 As String = "81 - Landwirtschaftsbau"
                Public Const C6282 As String = "82 - Forstwirtschaftsbau"
                Public Const C6283 As String = "83 - Melioration"
                Public Const C6291 As String = "91 - Werkstatt, Fabrikgebäude"
                Public Const C6292 As String = "92 - Lagerhalle, Depot, Silo, Zisterne"
                Public Const C6293 As String = "93 - Büro-/Verwaltungsgebäude"
                Public Const C6294 As String = "94 - Kaufhaus, Geschäftsgebäude"
                Public Const C6295 As String = "95 - Restaurant, Hotel, Beherbergung"
                Public Const C6296 As String = "96 - andere Beherbergung"
                Public Const C6299 As String = "99 - übriges für wirtschaftl. Zwecke"
                Public Const EFH_freistehend As String = "71 - Einfamilienhaus (freistehend)"
                Public Const EFH_angebaut As String = "72 - Einfamilienhaus (angebaut)"
                Public Const MFH As String = "73 - Mehrfamilienhaus (Wohnungen)"
                Public Const Bauernhaus As String = "74 - Bauernhaus usw."
                Public Const Alterswohnung As String = "75 - Alterswohnung"
                Public Const Wohnheim As String = "76 - Wohnheim ohne Pflegedienst"
                Public Const ÜbrigesWohnen As String = "79 - übriges Wohnen"
            End Structure
            ''' <summary>
            ''' Values of the VERBUCHT column. Save defaults an empty value to Verbucht, and
            ''' IsCurrentlyInBauProject skips projects whose VERBUCHT is "1", the Exportiert value.
            ''' </summary>
            Structure BuchCode
                Dim Dummy As String
                Public Const NichtVerbucht As String = "N"
                Public Const Verbucht As String = "J"
                Public Const Exportiert As String = "1"
            End Structure
            Structure DefTbl
                ' Felddefinition Statistik bzw. Tabelle BauPRO
                Private Dummy As String
                ''' <summary>
                ''' Column names of BauPRO used by CollectData and Save; a renamed column must be
                ''' changed here, or both sides read and write the wrong field.
                ''' </summary>
                Public Const EPROID As String = "EPROID"
                Public Const FALLID As String = "FALLID"
                Public Const ZNR As String = "ZNR"
                Public Const PROJBEZ As String = "PROJBEZ"
                Public Const BZFLAG As String = "BZFLAG"
                Public Const BARTBZ As String = "BARTBZ"
                Public Const AGEBER As String = "AGEBER"
                Public Const ART As String = "ART"
                Public Const OBJEKT As String = "OBJEKT"
                Public Const PROJKOST As String = "PROJKOST"
                Public Const BAUDAUER As String = "BAUDAUER"
                Public Const KONTROLLE As String = "KONTROLLE"
                Public Const BSNR As String = "BSNR"
                Public Const ORT As String = "ORT"
                Public Const BDATEXP As String = "BDATEXP"
                ''' <summary>
                ''' Read, GetValue and IsCurrentlyInBauProject exclude rows whose LC is 'J'.
                ''' </summary>
                Public Const LC As String = "LC"
                Public Const WORKDONE As String = "WORKDONE"
                Public Const ARBEIT As String = "ARBEIT"
                Public Const KLASSE As String = "KLASSE"
                Public Const BSJAHR As String = "BSJAHR"
                Public Const PROJNR As String = "PROJNR"
            End Structure
            ''' <summary>
            ''' Groups the six new-building counts that Save writes to the columns WHGNT through
            ''' GEBOWF.
            ''' </summary>
            Structure Gebäudeeinheiten
                Dim NeueGebäudeOhneWohnnutzungTotal As Integer
                Dim NeueGebäudeOhneWohnnutzungFertig As Integer
                Dim NeueGebäudeMitWohnnutzungTotal As Integer
                Dim NeueGebäudeMitWohnnutzungFertig As Integer
                Dim NeueWohnungenTotal As Integer
                Dim NeueWohnungenFertig As Integer
            End Structure
            ''' <summary>
            ''' Numeric project-type codes for Tiefbau and Hochbau, beside the text codes in
            ''' ArtBauwerk.
            ''' </summary>
            Structure TypeOfConstructionProject
                Dim Dummy As String
                Public Const Tiefbau As String = "6010"
                Public Const Hochbau As String = "6011"
            End Structure

            ' Ergebnis 
            Public Structure operationResult
                Dim HasError As Boolean
                Dim Message As String
            End Structure

        End Class

        Partial Public Class Gebäude

            ''' <summary>
            ''' Creates an empty table named Building with 48 columns, all of type String. Every
            ''' value put into a row must therefore be text, and callers address the columns by
            ''' these names.
            ''' </summary>
            Public Shared Function CreateTableBfs() As DataTable

                Dim pTable As New DataTable("Building")
                With pTable
                    .Columns.Add("EGID", Type.GetType("System.String"))
                    .Columns.Add("EPROID", Type.GetType("System.String"))
                    .Columns.Add("GESTNR", Type.GetType("System.String"))
                    .Columns.Add("GPBABID", Type.GetType("System.String"))
                    .Columns.Add("GBAGID", Type.GetType("System.String"))
                    .Columns.Add("GDENR", Type.GetType("System.String"))
                    .Columns.Add("GEGRID", Type.GetType("System.String"))
                    .Columns.Add("GGBKR", Type.GetType("System.String"))
                    .Columns.Add("GPARZ", Type.GetType("System.String"))
                    .Columns.Add("GEBNR", Type.GetType("System.String"))
                    .Columns.Add("GBEZ", Type.GetType("System.String"))
                    .Columns.Add("GANZDOM", Type.GetType("System.String"))
                    .Columns.Add("GKODE", Type.GetType("System.String"))
                    .Columns.Add("GKODN", Type.GetType("System.String"))
                    .Columns.Add("GKODX", Type.GetType("System.String"))
                    .Columns.Add("GKODY", Type.GetType("System.String"))
                    .Columns.Add("GKSCE", Type.GetType("System.String"))
                    .Columns.Add("GLOC1", Type.GetType("System.String"))
                    .Columns.Add("GLOC2", Type.GetType("System.String"))
                    .Columns.Add("GLOC3", Type.GetType("System.String"))
                    .Columns.Add("GLOC4", Type.GetType("System.String"))
                    .Columns.Add("GSTAT", Type.GetType("System.String"))
                    .Columns.Add("GKAT", Type.GetType("System.String"))
                    .Columns.Add("GKLAS", Type.GetType("System.String"))
                    .Columns.Add("GBAUJ", Type.GetType("System.String"))
                    .Columns.Add("GBAUP", Type.GetType("System.String"))
                    .Columns.Add("GRENJ", Type.GetType("System.String"))
                    .Columns.Add("GRENP", Type.GetType("System.String"))
                    .Columns.Add("GABBJ", Type.GetType("System.String"))
                    .Columns.Add("GAREA", Type.GetType("System.String"))
                    .Columns.Add("GASTW", Type.GetType("System.String"))
                    .Columns.Add("GAZZI", Type.GetType("System.String"))
                    .Columns.Add("GANZWHG", Type.GetType("System.String"))
                    .Columns.Add("GHEIZ", Type.GetType("System.String"))
                    .Columns.Add("GENHZ", Type.GetType("System.String"))
                    .Columns.Add("GWWV", Type.GetType("System.String"))
                    .Columns.Add("GENWW", Type.GetType("System.String"))
                    .Columns.Add("GADOM", Type.GetType("System.String"))
                    .Columns.Add("GAWHG", Type.GetType("System.String"))
                    .Columns.Add("GKPLAUS", Type.GetType("System.String"))
                    .Columns.Add("GWHGSTD", Type.GetType("System.String"))
                    .Columns.Add("GWHGVER", Type.GetType("System.String"))
                    .Columns.Add("GPLAUS", Type.GetType("System.String"))
                    .Columns.Add("GBAUM", Type.GetType("System.String"))
                    .Columns.Add("GRENM", Type.GetType("System.String"))
                    .Columns.Add("GABBM", Type.GetType("System.String"))
                    .Columns.Add("GMUTDAT", Type.GetType("System.String"))
                    .Columns.Add("GEXPDAT", Type.GetType("System.String"))
                End With
                Return pTable

            End Function
            ''' <summary>
            ''' Returns whether cConstructionProjectBuilding already has a row matching all three of
            ''' the case ID, ZNR and building EGID.
            ''' </summary>
            Public Shared Function IsExisting(ByVal fallID As String,
                                              ByVal fallZNR As String,
                                              ByVal egid As String,
                                              ByVal connectString As String) As Boolean

                Dim whereColumns(2) As String
                Dim whereValues(2) As String
                whereColumns(0) = "FALLID"
                whereValues(0) = fallID
                whereColumns(1) = "ZNR"
                whereValues(1) = fallZNR
                whereColumns(2) = "EGID"
                whereValues(2) = egid

                Return gecko.runtime.DataLayer.RowIsAdded(cConstructionProjectBuilding, whereColumns, whereValues, connectString, pt, False)

            End Function
            ''' <summary>
            ''' True when at least one BauBuilding row for this building, joined to its BauPRO
            ''' project and its Gebaeude record, passes every filter. The filters are: LC not 'J',
            ''' project VERBUCHT not '1', KONTROLLE outside the two listed codes, and building GSTAT
            ''' inside the two listed codes. An empty ID returns False without a query, and so does
            ''' a Nothing result from GetData.
            ''' </summary>
            Public Shared ReadOnly Property IsCurrentlyInBauProject(ByVal gebäudeID As String, ByVal connectString As String) As Boolean
                Get

                    Dim isActive As Boolean = False
                    If Not gebäudeID.Length = 0 Then
                        Dim sql As String = "SELECT BauBuilding.LC"
                        sql &= " FROM BauBuilding"
                        sql &= " INNER JOIN BauPRO ON (BauBuilding.FALLID=BauPRO.FALLID"
                        sql &= " AND BauBuilding.ZNR=BauPRO.ZNR)"
                        sql &= " INNER JOIN Gebaeude ON (BauBuilding.GEBID=Gebaeude.ID)"
                        ' Single quotes are doubled so that the ID stays inside the SQL string
                        ' literal.
                        sql &= " WHERE BauBuilding.GEBID='" & gebäudeID.Replace("'", "''") & "'"
                        sql &= " And BauBuilding.LC<>'J'"
                        sql &= " And BauPRO.VERBUCHT<>'1'"
                        sql &= " And BauPRO.KONTROLLE NOT IN ('6704','6700')"
                        sql &= " And Gebaeude.GSTAT IN ('1001','1003')"
                        Dim data As DataTable = gecko.runtime.DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
                        If Not data Is Nothing Then
                            If data.Rows.Count <> 0 Then
                                isActive = True
                            End If
                        End If
                    End If
                    Return isActive

                End Get
            End Property
            ''' <summary>
            ''' True only when GDATEXP of the matching BauBuilding row parses as a date; an empty
            ''' value or any value that does not parse gives False.
            ''' </summary>
            Public Shared ReadOnly Property IsPublished(ByVal fallID As String,
                                                        ByVal fallZNR As String,
                                                        ByVal gebäudeID As String,
                                                        ByVal connectString As String) As Boolean
                Get

                    Dim s As String = GetValue(fallID, fallZNR, "GDATEXP", gebäudeID, connectString)
                    If Validation.IsDate(s) Then
                        Return True
                    Else
                        Return False
                    End If

                End Get
            End Property
            ''' <summary>
            ''' This property and ArtDerArbeiten pass a fixed column name to GetValue and return its
            ''' text unchanged.
            ''' </summary>
            Public Shared ReadOnly Property ARBID(ByVal fallID As String,
                                                  ByVal fallZNR As String,
                                                  ByVal gebäudeID As String,
                                                  ByVal connectString As String) As String
                Get

                    Dim s As String = GetValue(fallID, fallZNR, "ARBID", gebäudeID, connectString)
                    Return s

                End Get
            End Property
            Public Shared ReadOnly Property ArtDerArbeiten(ByVal fallID As String,
                                                           ByVal fallZNR As String,
                                                           ByVal gebäudeID As String,
                                                           ByVal connectString As String) As String
                Get

                    Dim s As String = GetValue(fallID, fallZNR, "ArtDerArbeiten", gebäudeID, connectString)
                    Return s

                End Get
            End Property
            ''' <summary>
            ''' Reads one column of the BauBuilding row for a case, ZNR and building, ignoring rows
            ''' whose LC is 'J'. Nothing arguments become empty strings through If(x, "") and single
            ''' quotes are doubled. strColumnBEZ is inserted as written, so it must be a plain
            ''' column name; the properties above pass fixed literals.
            ''' </summary>
            Private Shared Function GetValue(ByVal fallID As String,
                                             ByVal fallZNR As String,
                                             ByVal strColumnBEZ As String,
                                             ByVal gebäudeID As String,
                                             ByVal connectString As String) As String

                Dim sql As String = "SELECT " & strColumnBEZ & " FROM BauBuilding"
                sql &= " WHERE FALLID='" & If(fallID, "").Replace("'", "''") & "'"
                sql &= " And ZNR='" & If(fallZNR, "").Replace("'", "''") & "'"
                sql &= " And GEBID='" & If(gebäudeID, "").Replace("'", "''") & "'"
                sql &= " And LC<>'J'"
                Dim s As String = gecko.runtime.DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
                Return s

            End Function
            ''' <summary>
            ''' Returns the building items of one case as an array, filtered on BauBuilding FALLID
            ''' and ZNR. Nothing arguments are treated as empty and single quotes are doubled. The
            ''' entries of a new collection are copied into the array in list order.
            ''' </summary>
            Public Shared Function GetItems(ByVal fallID As String,
                                            ByVal fallZNR As String,
                                            ByVal params As gecko.lib.Karteien.Mandant.CurrentParameter,
                                            ByVal connectString As String) As Item()


                Dim pItems As Item() = Nothing
                Dim pWhere As String = "BauBuilding.FALLID='" & If(fallID, "").Replace("'", "''") & "'"
                pWhere &= " AND BauBuilding.ZNR='" & If(fallZNR, "").Replace("'", "''") & "'"
                Dim gebäudeItems As New Items
                gebäudeItems.Read(pWhere, "", params, connectString)
                If Not gebäudeItems Is Nothing Then
                    ' ReDim to Count - 1 gives exactly Count slots; a Count of 0 yields an empty
                    ' array with upper bound -1, not Nothing.
                    ReDim pItems(gebäudeItems.List.Count - 1)
                    Dim z = 0
                    For Each pItem As Item In gebäudeItems.List
                        pItems(z) = pItem
                        z += 1
                    Next
                End If

                Return pItems


            End Function
            ''' <summary>
            ''' Adds building records for a residential new-build case. It returns an empty string
            ''' unless four checks pass: the structure kind is Hochbau, IsWohnbaute accepts the
            ''' object type, the case has parcels, and the work code is NeubauOhneAbbruch. It then
            ''' reads the matching Gebaeude entries on those parcels and calls DoUpdate for each. An
            ''' empty return therefore means either success or a skipped case.
            ''' </summary>
            Public Shared Function Add(fallID As String,
                                       fallZNR As String,
                                       parzelleID As String,
                                       artOfBauwerk As String,
                                       typOfBauwerk As String,
                                       params As gecko.lib.Karteien.Mandant.CurrentParameter,
                                       benutzerLogin As String,
                                       connectString As String) As String


                If Not artOfBauwerk = Statistik8.Projekt.ArtBauwerk.Hochbau Then Return ""
                If Not Statistik8.Projekt.IsWohnbaute(typOfBauwerk) Then Return ""

                Dim bauParzellen As String
                bauParzellen = ""
                ' Both branches must yield a parenthesised SQL value list, as the single-parcel
                ' branch shows, because the text is appended after "In". With no explicit parcel,
                ' the list comes from Dossier.GetBauParzellen1.
                If parzelleID.Length = 0 Then
                    bauParzellen = Dossier.GetBauParzellen1(fallID, fallZNR, True, connectString, False, Nothing, Nothing)
                Else
                    bauParzellen = "('" & parzelleID.Replace("'", "''") & "')"
                End If

                ' A case without parcels ends here, before any building is read.
                If bauParzellen.Length = 0 Then Return ""

                Dim arbeit As String
                Dim strSQL As String
                Dim msg As String
                Dim egid As String

                arbeit = Statistik8.Projekt.GetCodeBfsArbeit(fallID, fallZNR, connectString)

                ' The work code must equal the ARBEIT1 text for a new build without demolition;
                ' any other code, including an empty one, ends the method with an empty string.
                If Not arbeit = Statistik8.Projekt.ARBEIT1.NeubauOhneAbbruch Then Return ""

                strSQL = ""
                ' strSQL is only a condition on Gebaeude columns, which gebäudeItems.Read takes as
                ' its filter; it keeps the buildings on the case's parcels and drops the three
                ' listed GSTAT codes.
                strSQL = "Gebaeude.PARZNR In " & bauParzellen
                strSQL &= " And Gebaeude.GSTAT Not In ('1007', '1008', '1009')"
                ' For a new build the condition also keeps only buildings whose EGID is '0', '-'
                ' or '--'.
                If arbeit = Statistik8.Projekt.ArtDerArbeiten.Neubau Or arbeit = Statistik8.Projekt.ARBEIT1.NeubauOhneAbbruch Then
                    strSQL &= " AND Gebaeude.EGID IN ('0', '-', '--')"
                ElseIf arbeit = Statistik8.Projekt.ArtDerArbeiten.Umbau Or
                    arbeit = Statistik8.Projekt.ArtDerArbeiten.Abbruch Or
                    arbeit = Statistik8.Projekt.ARBEIT1.Umbau Or
                    arbeit = Statistik8.Projekt.ARBEIT1.Abbruch Then
                    strSQL &= " AND Gebaeude.EGID NOT IN ('0', '-', '--')"
                End If
                Dim gebäudeItems As New gecko.lib.Karteien.Gebäude.Items
                gebäudeItems.Read(strSQL, "", connectString)

                ' Buildings are processed in the order Read returns them. The first non-empty
                ' message from DoUpdate is returned at once, so later buildings are not handled,
                ' while earlier ones stay updated.
                For Each gebäudeItem As gecko.lib.Karteien.Gebäude.Item In gebäudeItems.List

                    ' The building's GebäudeID is passed to DoUpdate as the EGID, together with
                    ' the case key and the work code.
                    egid = gebäudeItem.GebäudeID

                    msg = DoUpdate(fallID, fallZNR, egid, arbeit, False, params, benutzerLogin, connectString)
                    If msg.Length <> 0 Then Return msg

                Next

                Return String.Empty

            End Function

        End Class

    End Class

End Namespace
