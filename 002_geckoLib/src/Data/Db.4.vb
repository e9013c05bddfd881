' Classifies a column of a named table as numeric or not, using a fixed table of table and column
' names rather than reading any schema. Both names are upper-cased first, so every match ignores
' case. A few column names and prefixes count as numeric in every table and are tested first;
' after that, a single ElseIf chain chooses at most one table-specific rule set. Any name not
' matched reaches the final Return False, and the Shared function keeps no state, so calls can be
' made in any order.
Namespace Data


Partial Public Class Db


  ''' <summary>
  ''' prüft ob das Feld numerisch ist. in diesem Fall ist der Platzhalter *
  ''' in der Sucheingabe und im SQL Befehl nicht notwendig
  ''' </summary>
  ''' <param name="tableName">Name der Tabelle</param>
  ''' <param name="feldName">Name des Felds</param>
  ''' <returns>true / false</returns>
  Public Shared Function IsNumericDbField(ByVal tableName As String, ByVal feldName As String) As Boolean
    Dim table As String
    Dim feld As String
    ' Upper-casing both inputs once lets every later test compare against upper-case literals, so
    ' "faktura"/"menge" and "FAKTURA"/"MENGE" take the same path. Both arguments must be
    ' non-Nothing, because ToUpper is called on them directly.
    table = tableName.ToUpper
    feld = feldName.ToUpper
    ' These global checks run before any table branch, so ID_AUTO and CONTENTSIZE return True
    ' whatever table name is passed, even one that appears nowhere below.
    If feld = "ID_AUTO" Then Return True
    If feld = "CONTENTSIZE" Then Return True ' in Document Tabelle : long value of Content in bytes

    ' MENGE, MENGE1 and ANSATZ are numeric for every table, which makes the same names in later
    ' branches (Faktura, Stunden, Inventar and others) unreachable duplicates that change nothing.
    If feld = "MENGE" Or feld = "MENGE1" Or feld = "ANSATZ" Then Return True
    ' A prefix test, not an exact match: any column whose name begins with CHARGE or ALLOW counts
    ' as numeric in every table, for example a column CHARGE2 in Adresse.
    If feld.StartsWith("CHARGE") Or feld.StartsWith("ALLOW") Then
      Return True
    End If

    ' The literal is upper-cased too, so table names are written in their natural spelling yet
    ' compared in upper case. Only the first matching ElseIf branch is examined; if its field
    ' tests fail, control skips every other branch and reaches Return False.
    If table = "Mandant".ToUpper Then
      If feld.StartsWith("FAKTOR") Then Return True
    ElseIf table = "Portal_Roles".ToUpper Then
      If feld = "PORTALID" Then Return True
    ElseIf table = "Portal_Users".ToUpper Then
      If feld = "WEBUSER" Or feld = "AUTHUSER" Or feld = "CONTENTSIZE" Then Return True
    ElseIf table = "Adresse".ToUpper Then
      If feld = "STEINKOMMEN" Or feld = "STVERMOEGEN" Then Return True
    ElseIf table = "v_plz".ToUpper Then
      If feld = "ORDNUNGSNUMMER_POST" Or feld = "GEMEINDE_ID" Then Return True
    ElseIf table = "v_gemeinde".ToUpper Then
      If feld = "ID" Or feld = "KANTON_ID" Then Return True
    ElseIf table = "v_kanton".ToUpper Or table = "v_land".ToUpper Then
      If feld = "ID" Then Return True
    ElseIf table = "Bereich".ToUpper Then
      If feld = "FRISTVERN" Or feld = "SOLLTAGE" Then Return True
    ElseIf table = "KPunkt".ToUpper Then
      If feld = "DLZ" Then Return True
    ElseIf table = "Faktura".ToUpper Or table = "Faktura".ToUpper & "_TEMP" Then
      If feld = "MENGE" Or feld = "SMENGE" Then Return True
      If feld = "ANSATZ" Or feld = "SANSATZ" Then Return True
      If feld = "BETRAG" Or feld = "SOLL" Then Return True
      If feld = "VERRECHNET" Then Return True
    ElseIf table = "Buchung".ToUpper Or table = "Buchung".ToUpper & "_TEMP" Then
      If feld = "MENGE" Or feld = "BETRAG" Or feld = "MWST" Then Return True
    ElseIf table = "BuchRechnung".ToUpper Then
      If feld = "BETRAG1" Or feld = "BETRAG2" Or feld = "BETRAG3" Or feld = "MWST" Then Return True
      'für Health
    ElseIf table = "Stamm".ToUpper Then
      If feld = "BUDGET" Or feld = "VSATZ" Then Return True
      If feld = "ESFERIEN" Or feld = "ESFERIENSTD" Then Return True
      If feld = "ESGLZ" Or feld = "ESMAZ" Then Return True
      If feld = "ESKOMP" Then Return True
    ElseIf table = "StammJahr".ToUpper Or table = "StammMonat".ToUpper Then
      If feld = "FERIEN" Or feld = "FERIENSTD" Or feld = "LOHN" Then Return True
      If feld = "PENSUM" Or feld = "STDSOLL" Then Return True
      If feld = "VSATZ" Or feld = "TMPVSATZ" Then Return True
      If feld = "MAXGLZ" Or feld = "MINGLZ" Then Return True
    ElseIf table = "StammWoche".ToUpper Then
      ' Every column starting with WOTAG counts as numeric, so day columns need no separate
      ' entries.
      If feld.ToUpper.StartsWith("WOTAG") Then Return True
    ElseIf table = "ProjRessource".ToUpper Then
      If feld = "VSATZ" Then Return True
    ElseIf table = "Verfahren".ToUpper Then
      If feld = "DAUER" Then Return True
    ElseIf table = "Prozess".ToUpper Then
      If feld = "DLZ" Then Return True
    ElseIf table = "Grab".ToUpper Then
      If feld = "REIHE" Then Return True
    ElseIf table = "Stunden".ToUpper Or table = "Stunden".ToUpper & "_TEMP" Then
      If feld = "MENGE" Or feld = "MENGE1" Then Return True
      If feld = "ANSATZ" Or feld = "LOHNBUCH" Then Return True
      If feld = "ZFAKTOR" Or feld = "GFAKTOR" Then Return True
      If feld = "ABSCHLUSS" Or feld = "MEHRZEIT" Then Return True
    ElseIf table = "SollStd".ToUpper Then
      If feld = "MAXGLZ" Or feld = "MINGLZ" Then Return True
      If feld = "MAXKOM" Then Return True
      If feld = "PZMINMITTAG" Or feld = "PZMAXSTD" Then Return True
      ' Substring throws when the name is shorter than the requested length. The Catch turns that
      ' into a fall-through to Return False. Traced: "TAGX" passes the first test and returns
      ' True; "ABCD" fails the first test, Substring(0, 5) then throws on four characters, and the
      ' result is False.
      Try
        If feld.Substring(0, 3) = "TAG" Then Return True
        If feld.Substring(0, 5) = "MONAT" Then Return True
      Catch
        ' ignore
      End Try
    ElseIf table = "SollStdDt".ToUpper Then
      If feld = "SOLL" Then Return True
    ElseIf table = "Sollzeit".ToUpper Then
      If feld = "SOLL" Then Return True
    ElseIf table = "StdSatz".ToUpper Then
      If feld = "VSATZ" Then Return True
    ElseIf table = "StdZuschlag".ToUpper Then
      If feld = "GWERT" Or feld = "ZWERT" Then Return True
    ElseIf table = "StdJahresWerte".ToUpper Or table = "StdMonatsWerte".ToUpper Then
      If feld = "SALDO" Then Return True
    ElseIf table = "ZeitKarte".ToUpper Or table = "ZeitKarte".ToUpper & "_TEMP" Then
      If feld = "RIST" Or feld = "ZIST" Then Return True
    ElseIf table = "PzStempel".ToUpper Or table = "PzStempel".ToUpper Or table = "PzStempel".ToUpper Then
      If feld = "IST" Or feld = "SALDO" Or feld = "SOLL" Or feld = "ISTGER" Or feld = "ISTEFF" Then Return True
    ElseIf table = "Parzelle".ToUpper Then
      If feld = "PARZNR" Or feld = "KATASTERWERT" Then Return True
    ElseIf table = "Besitzer".ToUpper Or table = "ParzRechte".ToUpper Then
      If feld = "ANTEILNENNER" Or feld = "ANTEILZAEHLER" Then Return True
    ElseIf table = "PenKopf".ToUpper Then
      If feld = "SUMME1" Or feld = "SUMME2" Then Return True
      If feld = "PARZ1" Or feld = "PARZ2" Or feld = "PARZ3" Or feld = "PARZ4" Then Return True
      If feld.ToUpper.StartsWith("KOSTEN") Then Return True
    ElseIf table = "Gebaeude".ToUpper Then
      If feld = "GAREA" Or feld = "GKODE" Or feld = "GKODN" Then Return True
      If feld = "GASTW" Or feld = "GAZZI" Then Return True
      If feld = "GANZDOM" Or feld = "GWWV" Or feld = "GANZWHG" Then Return True
    ElseIf table = "GebEingang".ToUpper Then
      If feld = "GKODE" Or feld = "GKODN" Then Return True
    ElseIf table = "Wohnung".ToUpper Then
      If feld = "WAREA" Or feld = "WAZIM" Or feld = "NETTOMIETZINS" Then Return True
    ElseIf table = "GwrZuweisung".ToUpper Then
      If feld = "SORTWHG" Then Return True
    ElseIf table = "BauPRO".ToUpper Then
      If feld = "PROJKOST" Or feld = "BZFLAG" Then Return True
      If feld = "WHGNT" Or feld = "WHGNF" Then Return True
      If feld = "GEBMWT" Or feld = "GEBMWF" Then Return True
      If feld = "GEBOWT" Or feld = "GEBOWF" Then Return True
      If feld = "BAUDAUER" Then Return True
      If feld = "GEBTOT" Or feld = "GEBFER" Then Return True
      If feld = "WHGTOT" Or feld = "WHGFER" Then Return True
      If feld = "UMBTOT" Or feld = "UMBFER" Then Return True
      If feld = "ABRTOT" Or feld = "ABRFER" Then Return True
    ElseIf table = "GwrProject".ToUpper Then
      ' GwrProject reverses the usual rule: the listed identifier and date columns are the only
      ' non-numeric ones, and every other column of this table is numeric. PDATIN gives False, and
      ' an unlisted column such as PKOST gives True.
      If feld = "PBABID" Or feld = "PBDNR" Or feld = "PBEZ" Or feld = "PPARZ" Then
        Return False
      ElseIf feld = "PDATIN" Or feld = "PDATOK" Or feld = "PDATBB" Or feld = "PDATBE" Or feld = "PMUTDAT" Or feld = "PEXPDAT" Then
        Return False
      Else
        ' This Else returns True for any column not named in the two exclusion lists, so new
        ' columns added to GwrProject are treated as numeric by default.
        Return True
      End If
    ElseIf table = "PenVern".ToUpper Or table = "PendenzVern".ToUpper Then
      If feld = "ANTEILNENNER" Or feld = "ANTEILZAEHLER" Then Return True
    ElseIf table = "PenPos".ToUpper Or table = "PendenzPos".ToUpper Or table = "PenAufgabe".ToUpper Then
      If feld = "BETRAG" Or feld = "AKONTO" Then Return True
    ElseIf table = "BauEST".ToUpper Then
      If feld = "UVSTREJ" Or feld = "UVSTRFJ" Then Return True
      If feld = "UVTBEJ" Or feld = "UVTBFJ" Then Return True
      If feld = "UVGEBEJ" Or feld = "UVGEBFJ" Then Return True
      If feld = "UUSTREJ" Or feld = "UUSTRFJ" Then Return True
      If feld = "UUTBEJ" Or feld = "UUTBFJ" Then Return True
      If feld = "UUGEBEJ" Or feld = "UUGEBFJ" Then Return True
    ElseIf table = "Objekt".ToUpper Then
      If feld = "VWERT" Or feld = "LSNR" Or feld = "GEBR_WASSER" Or feld = "GEBR_KEHRICHT1" _
        Or feld = "GEBR_KEHRICHT2" Or feld = "GVZ_SCHATZUNG" Or feld = "GVZ_BASISWERT" Or feld = "GVZ_VSSUMME" Then Return True
    ElseIf table = "Pendenz".ToUpper Then
      If feld = "INFO6" Or feld = "INFO7" Or feld = "INFO8" Then Return True
    ElseIf table = "PendenzTagebuch".ToUpper Then
      If feld = "KAUFPREIS" Or feld = "HANDWERT" Or feld = "MOBILIAR" Or feld = "ANSATZ" Then Return True
    ElseIf table = "HEADERPEN".ToUpper Then
      If feld = "IDAUTO" Or feld = "GRUPPE" Or feld = "INFO" Or feld = "LASTDAT" Then Return True
    ElseIf table = "PendenzAdr".ToUpper Then
      If feld = "ANTEILNENNER" Or feld = "ANTEILZAEHLER" Or feld = "BETRAG" Then Return True
    ElseIf table = "PendenzAdrParz".ToUpper Then
      If feld = "ANTEILNENNER" Or feld = "ANTEILZAEHLER" Then Return True
    ElseIf table = "PendenzParzMut".ToUpper Then
      If feld = "KATASTERWERT" Then Return True
    ElseIf table = "PendenzSteuer".ToUpper Then
      If feld = "BETRAG" Or feld = "BETRAGOP" Or feld = "VERZUGSZINS" Or feld = "VERGUETUNGSZINS" _
        Or feld = "BUSSEN" Or feld = "ABSCHREIBUNGEN" Or feld = "RUECKERSTATTUNG" Then Return True
    ElseIf table = "PendenzPflege".ToUpper Then
      If feld = "BETRAG" Or feld = "ANSATZ" Or feld = "TAGE" Or feld = "STUFE" Then Return True
    ElseIf table = "PendenzPflegeStufen".ToUpper Then
      If feld = "STUFE" Or feld = "ANSATZ" Then Return True
    ElseIf table = "PendenzJahr".ToUpper Then
      If feld = "INFO1" Or feld = "INFO2" Or feld = "INFO3" Or feld = "INFO4" Then Return True
    ElseIf table = "sh_Dossier".ToUpper Then
      ' Besides the fixed names, every column beginning with UE_MONATS_ is numeric, so a whole
      ' series of monthly columns is covered by one prefix.
      If feld = "DOSSIERNR" Or feld = "VERSION" _
        Or feld = "GEMEINDE_ID" Or feld = "SLT_ID" Or feld = "PFLEGEFAELLE_HH" _
        Or feld = "PERSONEN_UE" Or feld = "PERSONEN_HH" Or feld = "WOHNKOSTEN" _
        Or feld.StartsWith("UE_MONATS_") Then Return True
    ElseIf table = "sh_FibuImport".ToUpper Then
      If feld = "DOSSIERNR" Or feld = "VERSION" Or feld = "BETRAG" Or feld = "MWST" Then Return True

    ElseIf table = "sh_Personen".ToUpper Then
      If feld = "DOSSIERNR" Or feld = "VERSION" Or feld = "KK_PRM" Or feld = "KK_PRMZUSCHUSS" Or feld = "ARBEITSZEIT" Or feld = "BETRAG_MIETANTEIL" Or feld = "PERSON_NR" Or feld = "BETRAG_TOT_AUSZAHLUNGEN" Then Return True
    ElseIf table = "sh_Einkommen".ToUpper Or table = "sh_Bedarf".ToUpper Then
      If feld = "DOSSIERNR" Or feld = "VERSION" Or feld = "BETRAG" Then Return True
    ElseIf table = "sh_Massnahme".ToUpper Then
      If feld = "DOSSIERNR" Or feld = "VERSION" Then Return True
    ElseIf table = "sh_v_sozialleistungstraeger".ToUpper Then
      If feld = "ID" Then Return True

    ElseIf table = "Inventar".ToUpper Then
      If feld = "AWERT" Or feld = "WWERT" Or feld = "VWERT" Or feld = "RWERT" Or feld = "BWERT" Or feld = "GRDM2" _
        Or feld = "GRDWERT" Or feld = "GRDPREIS" Or feld = "PREIS" Or feld = "MENGE" Or feld = "BEITRAG" Or feld = "INSTALLATION" _
        Then Return True
    ElseIf table = "InventarKlasse".ToUpper Then
      If feld = "FSATZ" Or feld = "KSATZ" Or feld = "ZSATZ" Or feld = "NDAUER" Or feld = "NDAUERHRM2" Then Return True
    ElseIf table = "InventarWert".ToUpper Then
      If feld = "BETRAG" Or feld = "BUCHZU" Or feld = "BUCHAB" Or feld = "BUCHWERT" Then Return True
    ElseIf table = "InventarHist".ToUpper Then
      If feld = "BETRAG" Then Return True
    ElseIf table = "InventarBuch".ToUpper Or table = "InventarBuchHistory".ToUpper Then
      If feld = "BETRAG" Or feld = "MWST" Then Return True
    ElseIf table = "FibuBuchung".ToUpper Then
      If feld = "BETRAG" Or feld = "MWST" Or feld = "MENGE" Then Return True

    ElseIf table = "cfCockpitData".ToUpper Then
      ' IST and SOLL match exactly, and the prefix test below also accepts every column beginning
      ' with MONAT.
      If feld = "IST" Or feld = "SOLL" Then Return True

      If feld.StartsWith("MONAT") Then
        Return True
      End If

    ElseIf table = "cfBenchmarkStd".ToUpper Then
      ' For cfBenchmarkStd the plain ID column is numeric, unlike most tables where only ID_AUTO
      ' from the global check is.
      If feld = "ID" Or feld = "STUNDEN" Then Return True

      '------------------Finance ------------------------------------------------------
    ElseIf table = "Inkasso".ToUpper Then
      If feld = "BETRAG" Or feld = "ZINS" Then Return True
    ElseIf table = "InkassoPos".ToUpper Then
      If feld = "BETRAG" Then Return True
      '-----------------------------------Portal--------------------------------------
    ElseIf table = "KeyInhaber".ToUpper Then
      If feld = "MENGE" Or feld = "DEPOT" Then Return True
    ElseIf table = "Org_Rollen".ToUpper Or table = "Org_RolleAnsatz".ToUpper Then
      ' Org_Rollen and Org_RolleAnsatz share one rule; ANSATZ is already caught by the global
      ' check, so only ANSATZ2 is decided here.
      If feld = "ANSATZ" Or feld = "ANSATZ2" Then Return True
    ElseIf table = "Org_Mitglieder".ToUpper Then
      If feld = "ANSATZ1" Or feld = "ANSATZ2" Or feld = "INTERN" Then Return True

    ElseIf table = "Sitzungen".ToUpper Then
      If feld = "MENGE1" Or feld = "MENGE2" Then Return True
    ElseIf table = "SitzTeilnehmer".ToUpper Then
      If feld = "ANSATZ1" Or feld = "ANSATZ2" Or feld = "MENGE1" Or feld = "MENGE2" Or feld = "ANWESEND" Then Return True
    ElseIf table = "QmsPendenz".ToUpper Then
      If feld = "FRTAGE" Then Return True
    ElseIf table = "Meldung".ToUpper Then
      If feld = "MENGE" Or feld = "KOSTEN" Then Return True
      If feld = "FEEDBACK" Then Return True
    ElseIf table = "Portal_Events".ToUpper Then
      ' Portal_Events has its own branch above the generic PORTAL_ prefix branch, so only the
      ' columns listed here count for it. For example, VIEWORDER is numeric for other PORTAL_
      ' tables but returns False for Portal_Events.
      If feld = "MODULEID" Or feld = "PUBLISH" Or feld = "FREIGABE" Or feld = "TEILNEHMER" Or feld = "ANSATZ" Or feld = "ANSATZ_GRP" _
        Or feld = "PREIS1" Or feld = "PREIS2" Or feld = "PERSONEN1_GEBUCHT" Or feld = "PERSONEN2_GEBUCHT" Then Return True
    ElseIf table = "Portal_EventMembers".ToUpper Then
      If feld = "TEILNEHMER1" Or feld = "TEILNEHMER2" Then Return True

    ElseIf table.StartsWith("PORTAL_") Then
      If feld = "MODUL_ID" Or feld = "MODULEID" Or feld = "VIEWORDER" Or feld = "FREIGABE" Or feld = "PORTALID" Or feld = "PUBLISH" Then Return True
      '-----------------------------------Vorsorge--------------------------------------
    ElseIf table = "VorsPerson".ToUpper Then
      ' VorsPerson treats each salary and need amount as numeric, including the P-suffixed
      ' companion columns of the three BEDARF values.
      If feld = "LOHN" Or feld = "UVGLOHN" Or feld = "LOHNINDEX" Or feld = "STLOHN" Or feld = "BEDARF1" Or feld = "BEDARF1P" Or feld = "BEDARF2" Or feld = "BEDARF2P" Or feld = "BEDARF3" Or feld = "BEDARF3P" Then Return True
    ElseIf table = "VorsAnlage".ToUpper Then
      If feld = "ANTEIL" Or feld = "WERT" Or feld = "WERT1" Or feld = "WERT2" Or feld = "WERT3" Or feld = "WERT4" Or feld = "WERT5" Or feld = "ERTRAG" Or feld = "RENTE" Or feld = "RENDITE" Or feld = "LAUFZEIT" Or feld = "RSATZ" Then Return True
    ElseIf table = "VorsLeistung".ToUpper Then
      ' Some names occur twice in this condition (BASIS3, CHKEUBEIK); the Or chain gives the same
      ' result either way.
      If feld = "BEIERLEBEN1" Or feld = "BEIEU1" Or feld = "BEIEU2" Or feld = "BEIEU3" Or feld = "BEITOD1" Or feld = "BEITOD2" Or feld = "BEITOD3" _
       Or feld = "FRISTIV" Or feld = "FRISTTG" Or feld = "FRISTTG1" Or feld = "CHKRENTE1" Or feld = "CHKRENTE2" Or feld = "CHKRENTE3" Or feld = "MAX2" _
       Or feld = "BASIS2" Or feld = "MAX3" Or feld = "BASIS3" Or feld = "CHKEUBEIK" Or feld = "CHKEUBEIU" Or feld = "CHKTODBEIK" Or feld = "CHKTODBEIU" _
       Or feld = "KZWERT" Or feld = "UVGZBIS" Or feld = "UVGZBIS1" Or feld = "BASIS3" Or feld = "CHKEUBEIK" Then Return True
    ElseIf table = "VorsLohn".ToUpper Then
      If feld = "BEIKRANKHEIT" Or feld = "BEIUNFALL" Or feld = "SATZ" Or feld = "BETRAG" Then Return True
    ElseIf table = "VorsUVG_Parameter".ToUpper Then
      If feld = "SATZ" Or feld = "MAX1" Or feld = "MAX2" Or feld = "FRIST" Then Return True
    ElseIf table = "VorsAHV".ToUpper Then
      ' FAKTOR matches exactly here; the FAKTOR prefix rule applies only within the Mandant
      ' branch.
      If feld = "LOHN" Or feld = "FEHLJAHRE" Or feld = "FAKTOR" Then Return True
    ElseIf table = "VorsAHV_Einkommen".ToUpper Then
      If feld = "FEHLJAHRE" Or feld = "JAHREZHLG" Or feld = "JAHREVOR" Or feld = "EINKOMMEN" Or feld = "EINKOMMEN1" Or feld = "EINKOMMEN2" Or feld = "FAKTOR" Or feld = "GUTSCHRIFT1" Or feld = "GUTSCHRIFT2" Or feld = "GUTSCHRIFT3" Then Return True
    ElseIf table = "VorsAHV_IK".ToUpper Then
      ' For VorsAHV_IK both ART and WERT are numeric, so searches on them need no placeholder.
      If feld = "ART" Or feld = "WERT" Then Return True
    ElseIf table = "VorsAHV_Parameter".ToUpper Then
      If feld = "SATZ" Or feld = "MIN" Or feld = "MAX" Then Return True
    ElseIf table = "VorsAHV_Skala44".ToUpper Then
      If feld = "BIS" Or feld = "SATZ1" Then Return True
    End If
    ' Reached when a table has no branch, when its branch's tests all fail, or after the SollStd
    ' Catch. The default is therefore non-numeric: an unknown table such as "Kunde" with column
    ' "BETRAG" returns False.
    Return False
  End Function


End Class
End Namespace
