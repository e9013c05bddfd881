' Holds one building record as a set of private fields behind properties, filled either by the
' parameterless constructor with the field initialisers or by the DataRow constructor, which
' copies named columns into the fields. Heating and hot-water details are kept in two-slot arrays:
' slot 0 is exposed through the Primär and _1 properties, and slot 1 through the Sekundär and _2
' properties. While loading, the DataRow constructor turns blank or zero values into fixed codes
' or empty strings. It can also fill slot 0 from the single-value version-2 heating fields through
' resolver methods. WarmwasserEnergieträgerVersion21 derives its result from the hot-water flag
' and the heating carrier rather than returning its field unchanged.
Imports gecko.runtime

Namespace Karteien
Partial Public Class Gebäude
	Partial Public Class Item
		''' <summary>
		''' Identifier and parcel fields start as String.Empty, so an item built with the
		''' parameterless constructor holds empty strings rather than Nothing.
		''' </summary>
		Private _gebäudeID As String = String.Empty
		Private _gebäudeNR As String = String.Empty
		Private _eidgGebID As String = String.Empty
		Private _externalBuildingID As String = String.Empty
		Private _gebäudeBez As String = String.Empty
		Private _parzelleID As String = String.Empty
		Private _parzelleKatasterNr As String = String.Empty
		Private _parzelleGrundbuchNr As String = String.Empty
		Private _quelle As String = String.Empty
		Private _kategorie As String = ""
		Private _klasse As String = ""
		''' <summary>
		''' The DataRow constructor stores a year column value of "0" as "", so an empty year means
		''' no year was recorded.
		''' </summary>
		Private _jahrBau As String = ""
		''' <summary>
		''' Unlike the year fields, an empty month from the row becomes "00", so after DataRow
		''' loading this field is not left empty.
		''' </summary>
		Private _bauMonat As String = ""
		Private _jahrRenovation As String = ""
		Private _jahrAbbruch As String = ""
		Private _status As String = ""
		Private _koordinateX As String = ""
		Private _koordinateY As String = ""
		Private _koordinateE As Double = 0.0
		Private _koordinateN As Double = 0.0
		Private _koordinatenHerkunft As String = ""
		Private _gemeindeNr As String = ""
		Private _geschosse As Integer = 0
		Private _fläche As Single = 0
		Private _volumen As Int64 = 0
		Private _volumenNorm As String = ""
		Private _volumenQuelle As String = ""
		''' <summary>
		''' Becomes True only when the GSCHUTZZR column reads exactly "1"; any other text leaves the
		''' initial False.
		''' </summary>
		Private _zivilschutz As Boolean = False
		Private _separateWohnräume As Integer = 0
		Private _energieBezugsfläche As Int64 = 0
		''' <summary>
		''' Each of these arrays must keep exactly two elements, because the properties index slots
		''' 0 and 1 directly and the constructor loop writes index i - 1 for i = 1 and 2.
		''' </summary>
		Private _heizungWärmeerzeuger() As String = {"", ""}
		Private _heizungEnergiequelle() As String = {"", ""}
		Private _warmwasserWärmeerzeuger() As String = {"", ""}
		Private _warmwasserEnergiequelle() As String = {"", ""}
		''' <summary>
		''' Flag pairs use the same slot layout as the string arrays above; a slot is set True only
		''' when its column reads "1".
		''' </summary>
		Private _wärmeUsedForHeizung() As Boolean = {False, False}
		Private _wärmeUsedForWarmwasser() As Boolean = {False, False}
		Private _heizungInformationsQuelle() As String = {"", ""}
		Private _heizungAktualisierungsdatum() As String = {"", ""}
		Private _warmwasserInformationsQuelle() As String = {"", ""}
		Private _warmwasserAktualisierungsdatum() As String = {"", ""}
		''' <summary>
		''' Single-value heating and hot-water fields, separate from the two-slot arrays; the
		''' constructor may use them to fill slot 0 of those arrays.
		''' </summary>
		Private _heizungArtVersion2 As String = ""
		Private _heizungEnergieträgerVersion2 As String = ""
		Private _warmWasser As Boolean = False
		Private _warmWasserEnergieträgerVersion2 As String = ""
		Private _eproid As String = ""
		Private _eidgParzelleID As String = ""
		Private _anzahlGebäudeEingänge As Integer = 0
		Private _anzahlWohnungen As Integer = 0
		Private _jahrBauperiode As String = ""
		Private _jahrRenovationsperiode As String = ""
		Private _plausibilitätsStatus As String = ""
		''' <summary>
		''' Both mutation fields are exposed only through the combined LastMutation text.
		''' </summary>
		Private _mutiertDurch As String = ""
		Private _mutiertAm As String = ""

		Public Property Baumonat As String
			Get
				Return Me._bauMonat
			End Get
			Set(ByVal value As String)
				Me._bauMonat = value
			End Set
		End Property

		Public Property JahrRenovation As String
			Get
				Return Me._jahrRenovation
			End Get
			Set(ByVal value As String)
				Me._jahrRenovation = value
			End Set
		End Property

		Public Property JahrAbbruch As String
			Get
				Return Me._jahrAbbruch
			End Get
			Set(ByVal value As String)
				Me._jahrAbbruch = value
			End Set
		End Property

		Public Property PlausibilitätsStatus As String
			Get
				Return Me._plausibilitätsStatus
			End Get
			Set(ByVal value As String)
				Me._plausibilitätsStatus = value
			End Set
		End Property
		Public Property GemeindeNr() As String
			Get
				Return _gemeindeNr
			End Get
			Set(ByVal value As String)
				_gemeindeNr = value
			End Set
		End Property

		Public Property EPROID() As String
			Get
				Return _eproid
			End Get
			Set(ByVal value As String)
				_eproid = value
			End Set
		End Property
		Public Property KoordinateX() As String
			Get
				Return _koordinateX
			End Get
			Set(ByVal value As String)
				_koordinateX = value
			End Set
		End Property

		Public Property KoordinateY() As String
			Get
				Return _koordinateY
			End Get
			Set(ByVal value As String)
				_koordinateY = value
			End Set
		End Property

		Public Property KoordinateE() As Double
			Get
				Return _koordinateE
			End Get
			Set(ByVal value As Double)
				_koordinateE = value
			End Set
		End Property

		Public Property KoordinateN() As Double
			Get
				Return _koordinateN
			End Get
			Set(ByVal value As Double)
				_koordinateN = value
			End Set
		End Property
		Public WriteOnly Property Koordinatenherkunft As String
			Set(ByVal value As String)
				_koordinatenHerkunft = value
			End Set
		End Property
		Public Property Status() As String
			Get
				Return _status
			End Get
			Set(ByVal value As String)
				_status = value
			End Set
		End Property

		Public Property Geschosse() As Integer
			Get
				Return _geschosse
			End Get
			Set(ByVal value As Integer)
				_geschosse = value
			End Set
		End Property

		Public Property Fläche() As Single
			Get
				Return _fläche
			End Get
			Set(ByVal value As Single)
				_fläche = value
			End Set
		End Property

		Public Property Volumen() As Int64
			Get
				Return _volumen
			End Get
			Set(ByVal value As Int64)
				_volumen = value
			End Set
		End Property

		Public Property VolumenNorm() As String
			Get
				Return _volumenNorm
			End Get
			Set(ByVal value As String)
				_volumenNorm = value
			End Set
		End Property

		Public Property VolumenQuelle() As String
			Get
				Return _volumenQuelle
			End Get
			Set(ByVal value As String)
				_volumenQuelle = value
			End Set
		End Property

		Public Property Zivilschutzräume() As Boolean
			Get
				Return _zivilschutz
			End Get
			Set(ByVal value As Boolean)
				_zivilschutz = value
			End Set
		End Property

		Public Property SeparateWohnräume() As Integer
			Get
				Return _separateWohnräume
			End Get
			Set(ByVal value As Integer)
				_separateWohnräume = value
			End Set
		End Property

		Public Property Energiebezugsfläche() As Int64
			Get
				Return _energieBezugsfläche
			End Get
			Set(ByVal value As Int64)
				_energieBezugsfläche = value
			End Set
		End Property

		''' <summary>
		''' Reads and writes slot 0 of the array that HeizungSekundärWärmeerzeuger reaches at slot
		''' 1, so both properties share one backing array.
		''' </summary>
		Public Property HeizungPrimärWärmeerzeuger() As String
			Get
				Return _heizungWärmeerzeuger(0)
			End Get
			Set(ByVal value As String)
				_heizungWärmeerzeuger(0) = value
			End Set
		End Property

		Public Property HeizungPrimärEnergiequelle() As String
			Get
				Return _heizungEnergiequelle(0)
			End Get
			Set(ByVal value As String)
				_heizungEnergiequelle(0) = value
			End Set
		End Property
		Public Property WarmwasserPrimärWärmeerzeuger() As String
			Get
				Return _warmwasserWärmeerzeuger(0)
			End Get
			Set(ByVal value As String)
				_warmwasserWärmeerzeuger(0) = value
			End Set
		End Property
		Public Property WarmwasserPrimärEnergiequelle() As String
			Get
				Return _warmwasserEnergiequelle(0)
			End Get
			Set(ByVal value As String)
				_warmwasserEnergiequelle(0) = value
			End Set
		End Property
		''' <summary>
		''' The _1 suffix maps to array slot 0, matching the Primär properties.
		''' </summary>
		Public Property WärmeUsedForHeizung_1() As Boolean
			Get
				Return _wärmeUsedForHeizung(0)
			End Get
			Set(ByVal value As Boolean)
				_wärmeUsedForHeizung(0) = value
			End Set
		End Property
		Public Property WärmeUsedForWarmwasser_1() As Boolean
			Get
				Return _wärmeUsedForWarmwasser(0)
			End Get
			Set(ByVal value As Boolean)
				_wärmeUsedForWarmwasser(0) = value
			End Set
		End Property
		Public Property HeizungInformationsQuelle_1() As String
			Get
				Return _heizungInformationsQuelle(0)
			End Get
			Set(ByVal value As String)
				_heizungInformationsQuelle(0) = value
			End Set
		End Property
		Public Property HeizungAktualisierungsdatum_1() As String
			Get
				Return _heizungAktualisierungsdatum(0)
			End Get
			Set(ByVal value As String)
				_heizungAktualisierungsdatum(0) = value
			End Set
		End Property
		Public Property WarmwasserInformationsQuelle_1() As String
			Get
				Return _warmwasserInformationsQuelle(0)
			End Get
			Set(ByVal value As String)
				_warmwasserInformationsQuelle(0) = value
			End Set
		End Property
		Public Property WarmwasserAktualisierungsdatum_1() As String
			Get
				Return _warmwasserAktualisierungsdatum(0)
			End Get
			Set(ByVal value As String)
				_warmwasserAktualisierungsdatum(0) = value
			End Set
		End Property
		''' <summary>
		''' Sekundär properties map to array slot 1 and are loaded from the columns ending in "2".
		''' </summary>
		Public Property HeizungSekundärWärmeerzeuger() As String
			Get
				Return _heizungWärmeerzeuger(1)
			End Get
			Set(ByVal value As String)
				_heizungWärmeerzeuger(1) = value
			End Set
		End Property

		Public Property HeizungSekundärEnergiequelle() As String
			Get
				Return _heizungEnergiequelle(1)
			End Get
			Set(ByVal value As String)
				_heizungEnergiequelle(1) = value
			End Set
		End Property
		Public Property WarmwasserSekundärWärmeerzeuger() As String
			Get
				Return _warmwasserWärmeerzeuger(1)
			End Get
			Set(ByVal value As String)
				_warmwasserWärmeerzeuger(1) = value
			End Set
		End Property
		Public Property WarmwasserSekundärEnergiequelle() As String
			Get
				Return _warmwasserEnergiequelle(1)
			End Get
			Set(ByVal value As String)
				_warmwasserEnergiequelle(1) = value
			End Set
		End Property
		''' <summary>
		''' The _2 suffix maps to array slot 1.
		''' </summary>
		Public Property WärmeUsedForHeizung_2() As Boolean
			Get
				Return _wärmeUsedForHeizung(1)
			End Get
			Set(ByVal value As Boolean)
				_wärmeUsedForHeizung(1) = value
			End Set
		End Property
		Public Property WärmeUsedForWarmwasser_2() As Boolean
			Get
				Return _wärmeUsedForWarmwasser(1)
			End Get
			Set(ByVal value As Boolean)
				_wärmeUsedForWarmwasser(1) = value
			End Set
		End Property
		Public Property HeizungInformationsQuelle_2() As String
			Get
				Return _heizungInformationsQuelle(1)
			End Get
			Set(ByVal value As String)
				_heizungInformationsQuelle(1) = value
			End Set
		End Property
		Public Property HeizungAktualisierungsdatum_2() As String
			Get
				Return _heizungAktualisierungsdatum(1)
			End Get
			Set(ByVal value As String)
				_heizungAktualisierungsdatum(1) = value
			End Set
		End Property
		Public Property WarmwasserInformationsQuelle_2() As String
			Get
				Return _warmwasserInformationsQuelle(1)
			End Get
			Set(ByVal value As String)
				_warmwasserInformationsQuelle(1) = value
			End Set
		End Property
		Public Property WarmwasserAktualisierungsdatum_2() As String
			Get
				Return _warmwasserAktualisierungsdatum(1)
			End Get
			Set(ByVal value As String)
				_warmwasserAktualisierungsdatum(1) = value
			End Set
		End Property
		Public Property HeizungsartVersion2() As String
			Get
				Return _heizungArtVersion2
			End Get
			Set(ByVal value As String)
				_heizungArtVersion2 = value
			End Set
		End Property

		Public Property HeizungEnergieträgerVersion2() As String
			Get
				Return _heizungEnergieträgerVersion2
			End Get
			Set(ByVal value As String)
				_heizungEnergieträgerVersion2 = value
			End Set
		End Property

		Public Property Warmwasser() As Boolean
			Get
				Return _warmWasser
			End Get
			Set(ByVal value As Boolean)
				_warmWasser = value
			End Set
		End Property

		''' <summary>
		''' The getter returns "7200" whenever _warmWasser is False, whatever was stored. When it is
		''' True and no value was stored, it falls back to the heating carrier: with _warmWasser
		''' True, field "" and heating carrier "X", it returns "X". The setter stores the raw value,
		''' so a value read back can differ from the value written.
		''' </summary>
		Public Property WarmwasserEnergieträgerVersion21() As String
			Get
				If _warmWasser Then
					If _warmWasserEnergieträgerVersion2.Length = 0 Then Return _heizungEnergieträgerVersion2
					Return _warmWasserEnergieträgerVersion2
				Else
					Return "7200"
				End If
			End Get
			Set(ByVal value As String)
				_warmWasserEnergieträgerVersion2 = value
			End Set
		End Property
		Public Property AnzahlGebäudeeingänge() As Integer
			Get
				Return Me._anzahlGebäudeEingänge
			End Get
			Set(ByVal value As Integer)
				Me._anzahlGebäudeEingänge = value
			End Set
		End Property

		Public Property AnzahlWohnungen() As Integer
			Get
				Return _anzahlWohnungen
			End Get
			Set(ByVal value As Integer)
				Me._anzahlWohnungen = value
			End Set
		End Property
		Public Property JahrBauperiode() As String
			Get
				Return Me._jahrBauperiode
			End Get
			Set(ByVal value As String)
				Me._jahrBauperiode = value
			End Set
		End Property
		Public Property JahrRenovationsperiode() As String
			Get
				Return Me._jahrRenovationsperiode
			End Get
			Set(ByVal value As String)
				Me._jahrRenovationsperiode = value
			End Set
		End Property
		''' <summary>
		''' Joins date and user as "date / user"; with both fields empty the result is " / ".
		''' </summary>
		Public ReadOnly Property LastMutation As String
			Get
				Return _mutiertAm & " / " & _mutiertDurch
			End Get
		End Property

		''' <summary>
		''' Leaves every field at its initialiser: empty strings, zeros, False and two-slot arrays
		''' of blanks.
		''' </summary>
		Public Sub New()

		End Sub

		''' <summary>
		''' Reads each column by name, so the row's table must contain every column named here, or
		''' the DataRow indexer throws. Conversions go through Format.ToString and the Validation
		''' helpers.
		''' </summary>
		Public Sub New(dr As DataRow)
			_gebäudeID = Format.ToString(dr("ID"))
			_gebäudeNR = Format.ToString(dr("GEBNR"))
			_eidgGebID = Format.ToString(dr("EGID"))
			_externalBuildingID = Format.ToString(dr("GBAGID"))
			_gebäudeBez = Format.ToString(dr("GBEZ"))
			_kategorie = Format.ToString(dr("GKAT"))
			_klasse = Format.ToString(dr("GKLASSE"))
			_jahrBau = Format.ToString(dr("GBAUJ"))
			' A stored year of "0" is treated as no year; the same rule is applied to the
			' renovation and demolition years below.
			If _jahrBau = "0" Then _jahrBau = ""
			_bauMonat = Format.ToString(dr("GBAUM"))
			If _bauMonat.Length = 0 Then _bauMonat = "00"
			_jahrRenovation = Format.ToString(dr("GRENJ"))
			If _jahrRenovation = "0" Then _jahrRenovation = ""
			_jahrAbbruch = Format.ToString(dr("GABBJ"))
			If _jahrAbbruch = "0" Then _jahrAbbruch = ""
			_parzelleID = Format.ToString(dr("PARZNR"))
			_parzelleKatasterNr = Format.ToString(dr("KATASTERNR"))
			_parzelleGrundbuchNr = Format.ToString(dr("GBKREISNR"))
			_eidgParzelleID = Format.ToString(dr("GEGRID"))
			' Falls back to the EGRID column only when GEGRID gives an empty string.
			If _eidgParzelleID.Length = 0 Then _eidgParzelleID = Format.ToString(dr("EGRID"))
			_gemeindeNr = Format.ToString(dr("GDENR"))
			_eproid = Format.ToString(dr("EPROID"))
			_quelle = Format.ToString(dr("QUELLE"))
			_status = Format.ToString(dr("GSTAT"))
			_koordinateX = Format.ToString(dr("GKODX"))
			_koordinateY = Format.ToString(dr("GKODY"))
			_koordinateE = Validation.ToDouble(dr("GKODE"))
			_koordinateN = Validation.ToDouble(dr("GKODN"))
			' Storey count, area, separate rooms, volume and reference area are converted by the
			' Validation helpers rather than kept as text.
			_geschosse = Validation.ToInteger(dr("GASTW"))
			_fläche = Validation.ToSingle(dr("GAREA"))
			_separateWohnräume = Validation.ToInteger(dr("GAZZI"))
			Dim strZivilschutz As String = Format.ToString(dr("GSCHUTZZR"))
			' Only the exact text "1" sets the flag; "0", blanks and other values keep False.
			If strZivilschutz = "1" Then _zivilschutz = True
			_volumen = Validation.ToLong(dr("GVOL"))
			_volumenNorm = Format.ToString(dr("GVOLNORM"))
			_volumenQuelle = Format.ToString(dr("GVOLSCE"))
			_energieBezugsfläche = Validation.ToLong(dr("GEBF"))
			' Loop index i builds the column suffix and j = i - 1 picks the slot, so "GWAERZ1"
			' fills slot 0 and "GWAERZ2" fills slot 1.
			For i As Integer = 1 To 2
				Dim j As Integer = i - 1
				_heizungWärmeerzeuger(j) = Format.ToString(dr("GWAERZ" & i.ToString))
				' Blank values are replaced by fixed codes: "7400" for the heating generator,
				' "7500" for both energy sources and "7600" for the hot-water generator.
				If _heizungWärmeerzeuger(j).Length = 0 Then _heizungWärmeerzeuger(j) = "7400"
				_heizungEnergiequelle(j) = Format.ToString(dr("GHEN" & i.ToString))
				If _heizungEnergiequelle(j).Length = 0 Then _heizungEnergiequelle(j) = "7500"
				_warmwasserWärmeerzeuger(j) = Format.ToString(dr("GWAERZW" & i.ToString))
				If _warmwasserWärmeerzeuger(j).Length = 0 Then _warmwasserWärmeerzeuger(j) = "7600"
				_warmwasserEnergiequelle(j) = Format.ToString(dr("GENW" & i.ToString))
				If _warmwasserEnergiequelle(j).Length = 0 Then _warmwasserEnergiequelle(j) = "7500"
				' strZivilschutz is reused as scratch text for the heating and hot-water flags of
				' slot j; each flag turns True only for "1".
				strZivilschutz = Format.ToString(dr("GHEIZ" & i.ToString))
				If strZivilschutz = "1" Then _wärmeUsedForHeizung(j) = True
				strZivilschutz = Format.ToString(dr("GWW" & i.ToString))
				If strZivilschutz = "1" Then _wärmeUsedForWarmwasser(j) = True
				_heizungInformationsQuelle(j) = Format.ToString(dr("GWAERSCEH" & i.ToString))
				_heizungAktualisierungsdatum(j) = Format.ToString(dr("GWAERDATH" & i.ToString))
				_warmwasserInformationsQuelle(j) = Format.ToString(dr("GWAERSCEW" & i.ToString))
				_warmwasserAktualisierungsdatum(j) = Format.ToString(dr("GWAERDATW" & i.ToString))
			Next
			_heizungArtVersion2 = Format.ToString(dr("GHEIZ"))
			' When GHEIZ is "7100", the heating carrier is forced to "7200" and GENHZ is not read.
			If _heizungArtVersion2 = "7100" Then
				_heizungEnergieträgerVersion2 = "7200"
			Else
				_heizungEnergieträgerVersion2 = Format.ToString(dr("GENHZ"))
			End If
			_warmWasser = False
			' The hot-water flag starts False and becomes True only when GWWV reads "1".
			If Format.ToString(dr("GWWV")) = "1" Then _warmWasser = True
			_warmWasserEnergieträgerVersion2 = Format.ToString(dr("GENWW"))
			' Derives slot 0 from the version-2 fields when the heating carrier is not "7200" and
			' the primary generator is empty. The energy source and hot-water source are resolved
			' only when they are still empty, so values loaded in the loop are kept.
			If _heizungEnergieträgerVersion2 <> "7200" And _heizungWärmeerzeuger(0).Length = 0 Then
				_heizungWärmeerzeuger(0) = ResolveHeizungsartToWärmeerzeuger(_heizungEnergieträgerVersion2, _heizungArtVersion2)
				If _heizungEnergiequelle(0).Length = 0 Then _heizungEnergiequelle(0) = ResolveEnergieträgerOldToNew1(_heizungEnergieträgerVersion2)
				' The hot-water source is resolved only when its carrier differs from the heating
				' carrier and the slot is empty; an equal carrier leaves the slot as loaded.
				If _heizungEnergieträgerVersion2 <> _warmWasserEnergieträgerVersion2 AndAlso _warmwasserEnergiequelle(0).Length = 0 Then _warmwasserEnergiequelle(0) = ResolveEnergieträgerOldToNew1(_warmWasserEnergieträgerVersion2)
				' In this back-fill path, slot 0 is always marked as used for heating, while
				' hot-water use mirrors the GWWV flag.
				_wärmeUsedForHeizung(0) = True
				_wärmeUsedForWarmwasser(0) = _warmWasser
			End If
			' Entrance and dwelling counts are converted with Validation.ToInteger like the other
			' integer columns.
			_anzahlGebäudeEingänge = Validation.ToInteger(dr("GANZDOM"))
			_anzahlWohnungen = Validation.ToInteger(dr("GANZWHG"))
			' The mutation date and user are kept as raw text and are read back only through
			' LastMutation.
			_mutiertAm = Format.ToString(dr("MDATUM"))
			_mutiertDurch = Format.ToString(dr("BENUTZER"))
		End Sub


	End Class
End Class
End Namespace
