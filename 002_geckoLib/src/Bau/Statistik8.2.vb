' Converts between numeric code strings and the labelled texts used for project classification,
' builds key/value lists of those texts, tests and maps labels, and creates an empty table layout
' for project records. Every member is a shared function without shared state, so the functions
' can be called in any order. Two functions return the same strings as the keys of the lists built
' beside them, so a converted value can select an entry in those lists. IsWohnbaute and
' SetGebKategorieFromBauwerk take the labels that TypBauwerkToString produces, not the raw
' four-digit codes, so a code must be converted before it is passed to them.
Imports System.Runtime.CompilerServices
Imports System.Net.Mail
Imports gecko.lib.System.SqlServer02
Imports gecko.lib.Miscellaneous
Imports gecko.lib.Lotus


Namespace Bau


    Partial Public Class Statistik8


        Partial Public Class Projekt

#Region "Felder, Eigenschaften"
            'Projekt Bfs Felder
            '____________________________________________________________________

            Public Shared Function TypBauwerkToString(codeBFS As String) As String
                ' Each recognised four-digit code starting with 62 maps to a label made of its
                ' last two digits, a dash and a description. For example, "6233" becomes "33 -
                ' Gemeindestrasse" and "6278" becomes "78 - Garage, Parkplatz, Einstellhalle". The
                ' comparison is an exact string match, so " 6233" or "6233.0" does not match.
                Select Case codeBFS
                    Case "6211" : Return "11 - Wasserversorgungsanlage"
                    Case "6212" : Return "12 - Elektrizitätswerk und -netz"
                    Case "6213" : Return "13 - Gaswerk und -netz"
                    Case "6214" : Return "14 - Fernheizungsanlage"
                    Case "6219" : Return "19 - übrige Versorgungsanlagen"
                    Case "6221" : Return "21 - Wasserentsorgungsanlage"
                    Case "6222" : Return "22 - Kehrichtentsorgungsanlage"
                    Case "6223" : Return "23 - übrige Entsorgungsanlage"
                    Case "6231" : Return "31 - Nationalstrasse"
                    Case "6232" : Return "32 - Kantonsstrasse"
                    Case "6233" : Return "33 - Gemeindestrasse"
                    Case "6234" : Return "34 - übrige Strasse, Parkplatz"
                    Case "6235" : Return "35 - Parkhaus"
                    Case "6241" : Return "41 - Bahnanlage"
                    Case "6242" : Return "42 - Bus- und Tramanlage"
                    Case "6243" : Return "43 - Schiffsverkehrsanlage"
                    Case "6244" : Return "44 - Flugverkehrsanlage"
                    Case "6245" : Return "45 - Kommunikationsanlage"
                    Case "6249" : Return "49 - übrige Verkehrsanlage"
                    Case "6251" : Return "51 - Schule (bis Maturastufe)"
                    Case "6252" : Return "52 - Schule (höhere Bildung, Forschung)"
                    Case "6253" : Return "53 - Akutspital, Allg. Spital"
                    Case "6254" : Return "54 - Heim mit Unterkunft, Pflegedienst"
                    Case "6255" : Return "55 - übriges spez. Gesundheitswesen"
                    Case "6256" : Return "56 - Sport-, Freizeit-, Tourismusanlage"
                    Case "6257" : Return "57 - Kirchen- und Sakralbau"
                    Case "6258" : Return "58 - Kulturbau"
                    Case "6259" : Return "59 - Sportanlage"
                    Case "6261" : Return "61 - Bach-, Fluss-, Seeuferverbauung"
                    Case "6262" : Return "62 - Landesverteidigungsbau"
                    Case "6269" : Return "69 - übrige Infrastruktur"
                    Case "6271" : Return "71 - Einfamilienhaus (freistehend)"
                    Case "6272" : Return "72 - Einfamilienhaus (angebaut)"
                    Case "6273" : Return "73 - Mehrfamilienhaus (Wohnungen)"
                    Case "6274" : Return "74 - Bauernhaus usw."
                    Case "6275" : Return "75 - Alterswohnung"
                    Case "6276" : Return "76 - Wohnheim ohne Pflegedienst"
                    Case "6278" : Return "78 - Garage, Parkplatz, Einstellhalle"
                    Case "6279" : Return "79 - übriges Wohnen"
                    Case "6281" : Return "81 - Landwirtschaftsbau"
                    Case "6282" : Return "82 - Forstwirtschaftsbau"
                    Case "6283" : Return "83 - Melioration"
                    Case "6291" : Return "91 - Werkstatt, Fabrikgebäude"
                    Case "6292" : Return "92 - Lagerhalle, Depot, Silo, Zisterne"
                    Case "6293" : Return "93 - Büro-/Verwaltungsgebäude"
                    Case "6294" : Return "94 - Kaufhaus, Geschäftsgebäude"
                    Case "6295" : Return "95 - Restaurant, Hotel, Beherbergung"
                    Case "6296" : Return "96 - andere Beherbergung"
                    Case "6299" : Return "99 - übriges für wirtschaftl. Zwecke"

                    ' Any other input, including an empty string, Nothing or a code not listed
                    ' above, yields an empty string. IsWohnbaute treats that result as False, and
                    ' SetGebKategorieFromBauwerk turns it into an empty string.
                    Case Else : Return ""
                End Select
            End Function

            ''' <summary>
            ''' Two entries whose key and value are the same text. These are the only two strings
            ''' ArtOfAuftraggeberToString can return, so its result always matches one key here.
            ''' </summary>
            Public Shared Function ArtOfAuftraggeberToList() As List(Of KeyValuePair(Of String, String))
                Dim list As New List(Of KeyValuePair(Of String, String))

                list.Add(New KeyValuePair(Of String, String)("0 - privat", "0 - privat"))
                list.Add(New KeyValuePair(Of String, String)("1 - öffentlich", "1 - öffentlich"))
                Return list
            End Function

            ''' <summary>
            ''' Only these nine codes are treated as public. Every other input falls to the private
            ''' case, including an empty string, Nothing, an unknown code and codes that
            ''' TypOfAuftraggeberToList offers. For example, "6110" gives "1 - öffentlich", while
            ''' "6133" and "6121" both give "0 - privat".
            ''' </summary>
            Public Shared Function ArtOfAuftraggeberToString(codeBFS As String) As String
                Select Case codeBFS
                    Case "6101", "6103", "6104", "6107", "6108", "6110", "6111", "6115", "6116"
                        Return "1 - öffentlich"
                    Case Else
                        Return "0 - privat"
                End Select
            End Function

            ''' <summary>
            ''' Each key is the exact text that TypOfAuftraggeberToString returns for the same code,
            ''' so a converted value can select its entry. Each value begins with the full
            ''' four-digit code. For some codes the key and value descriptions differ, so the two
            ''' sides cannot be derived from each other by stripping the prefix.
            ''' </summary>
            Public Shared Function TypOfAuftraggeberToList() As List(Of KeyValuePair(Of String, String))
                Dim list As New List(Of KeyValuePair(Of String, String))
                ' A leading placeholder with an empty key. TypOfAuftraggeberToString passes an
                ' empty input through unchanged, so an empty code matches this entry.
                list.Add(New KeyValuePair(Of String, String)("", "..."))

                list.Add(New KeyValuePair(Of String, String)("01 - SBB", "6101 - SBB"))
                list.Add(New KeyValuePair(Of String, String)("03 - EMD", "6103 - VBS"))
                list.Add(New KeyValuePair(Of String, String)("04 - AFB", "6104 - BBL"))
                list.Add(New KeyValuePair(Of String, String)("07 - SWISSCOM", "6107 - SWISSCOM"))
                list.Add(New KeyValuePair(Of String, String)("08 - Post", "6108 - Die Post"))
                list.Add(New KeyValuePair(Of String, String)("10 - Kanton (ohne öffentl. Unternehmen)", "6110 - Kanton (ohne öffentl. Unternehmen)"))
                list.Add(New KeyValuePair(Of String, String)("11 - Öffentl. Unternehmen (ohne KB, Geb.-Vers. usw.)", "6111 - Öffentl. Unternehmen eines Kantons"))
                list.Add(New KeyValuePair(Of String, String)("15 - Gemeinde inkl. Korporationen", "6115 - Gemeinde ohne öffentl. Unternehmen"))
                list.Add(New KeyValuePair(Of String, String)("16 - Öffentl. Betrieb (EW, VB, Wv usw.)", "6116 - Öffentl. Unternehmen einer Gemeinde"))
                list.Add(New KeyValuePair(Of String, String)("21 - Versicherung (ohne 22, 23)", "6121 - Versicherungsgesellschaft"))
                list.Add(New KeyValuePair(Of String, String)("22 - Pensionskasse", "6122 - Pensionskasse"))
                list.Add(New KeyValuePair(Of String, String)("23 - Krankenkasse, SUVA", "6123 - Krankenkasse, SUVA"))
                list.Add(New KeyValuePair(Of String, String)("24 - Bank, Immobilienfond, Finanzholding", "6124 - Bank, Immobilienfond, Finanzholding"))
                list.Add(New KeyValuePair(Of String, String)("31 - Privates Elektrizitätswerk", "6131 - Privates Elektrizitätswerk"))
                list.Add(New KeyValuePair(Of String, String)("32 - Privates Gaswerk", "6132 - Privates Gaswerk"))
                list.Add(New KeyValuePair(Of String, String)("33 - Privatbahn", "6133 - Privatbahn"))
                list.Add(New KeyValuePair(Of String, String)("41 - Bau-/Immobiliengesellschaft", "6141 - Einzelfirma oder Personengesellschaft der Immobilienbranche"))
                list.Add(New KeyValuePair(Of String, String)("42 - Wohnbaugenossenschaft", "6142 - Wohnbaugenossenschaft"))
                list.Add(New KeyValuePair(Of String, String)("43 - Bau-/Immobiliengesellschaft (Kapitalgesellschaft)", "6143 - Kapitalgesellschaft d. Immobilienbranche"))
                list.Add(New KeyValuePair(Of String, String)("51 - Einzelfirma, Personengesellschaft (ohne 41)", "6151 - Einzelfirma, Personengesellschaft ohne Immobilienbranche"))
                list.Add(New KeyValuePair(Of String, String)("52 - Kapitalgesellschaft (ohne 43)", "6152 - Kapitalgesellschaft ohne Immobilienbranche"))
                list.Add(New KeyValuePair(Of String, String)("61 - Privatperson, Erbengemeinschaft", "6161 - Privatperson"))
                list.Add(New KeyValuePair(Of String, String)("62 - anderer privater Auftraggeber", "6162 - anderer privater Auftraggeber"))
                list.Add(New KeyValuePair(Of String, String)("63 - Internationale Organisation, Botschaft", "6163 - Internationale Organisation, Botschaft"))

                Return list
            End Function

            ''' <summary>
            ''' Same codes and texts as the keys of TypOfAuftraggeberToList, returned as the
            ''' two-digit label. For example, "6142" becomes "42 - Wohnbaugenossenschaft".
            ''' </summary>
            Public Shared Function TypOfAuftraggeberToString(codeBFS As String) As String
                Select Case codeBFS
                    Case "6101" : Return "01 - SBB"
                    Case "6103" : Return "03 - EMD"
                    Case "6104" : Return "04 - AFB"
                    Case "6107" : Return "07 - SWISSCOM"
                    Case "6108" : Return "08 - Post"
                    Case "6110" : Return "10 - Kanton (ohne öffentl. Unternehmen)"
                    Case "6111" : Return "11 - Öffentl. Unternehmen (ohne KB, Geb.-Vers. usw.)"
                    Case "6115" : Return "15 - Gemeinde inkl. Korporationen"
                    Case "6116" : Return "16 - Öffentl. Betrieb (EW, VB, Wv usw.)"
                    Case "6121" : Return "21 - Versicherung (ohne 22, 23)"
                    Case "6122" : Return "22 - Pensionskasse"
                    Case "6123" : Return "23 - Krankenkasse, SUVA"
                    Case "6124" : Return "24 - Bank, Immobilienfond, Finanzholding"
                    Case "6131" : Return "31 - Privates Elektrizitätswerk"
                    Case "6132" : Return "32 - Privates Gaswerk"
                    Case "6133" : Return "33 - Privatbahn"
                    Case "6141" : Return "41 - Bau-/Immobiliengesellschaft"
                    Case "6142" : Return "42 - Wohnbaugenossenschaft"
                    Case "6143" : Return "43 - Bau-/Immobiliengesellschaft (Kapitalgesellschaft)"
                    Case "6151" : Return "51 - Einzelfirma, Personengesellschaft (ohne 41)"
                    Case "6152" : Return "52 - Kapitalgesellschaft (ohne 43)"
                    Case "6161" : Return "61 - Privatperson, Erbengemeinschaft"
                    Case "6162" : Return "62 - anderer privater Auftraggeber"
                    Case "6163" : Return "63 - Internationale Organisation, Botschaft"

                    ' Unlike TypBauwerkToString, an unrecognised input is returned unchanged
                    ' rather than as an empty string. For example, "6199" comes back as "6199" and
                    ' matches no list key, while "" matches the placeholder entry.
                    Case Else : Return codeBFS
                End Select
            End Function

            ''' <summary>
            ''' Expects the label form produced by TypBauwerkToString. A raw code such as "6271"
            ''' returns False even though its label "71 - Einfamilienhaus (freistehend)" returns
            ''' True.
            ''' </summary>
            Public Shared Function IsWohnbaute(typOfBauwerk As String) As Boolean
                Select Case typOfBauwerk
                    ' True only for labels 71 to 76 and 79. Label 78 and every other label return
                    ' False.
                    Case "71 - Einfamilienhaus (freistehend)", _
                         "72 - Einfamilienhaus (angebaut)", _
                         "73 - Mehrfamilienhaus (Wohnungen)", _
                         "74 - Bauernhaus usw.", _
                         "75 - Alterswohnung", _
                         "76 - Wohnheim ohne Pflegedienst", _
                         "79 - übriges Wohnen" : Return True

                    Case Else : Return False
                End Select
            End Function

            ''' <summary>
            ''' Maps a building-type label to a category code string. Labels 71, 72 and 74 give
            ''' "1021", label 73 gives "1025", and labels 75 and 76 give "1030". Like IsWohnbaute,
            ''' this function takes the label form, not the raw code.
            ''' </summary>
            Public Shared Function SetGebKategorieFromBauwerk(typOfBauwerk As String) As String
                Select Case typOfBauwerk
                    Case "71 - Einfamilienhaus (freistehend)", _
                         "72 - Einfamilienhaus (angebaut)" : Return "1021"
                    Case "73 - Mehrfamilienhaus (Wohnungen)" : Return "1025"
                    Case "74 - Bauernhaus usw." : Return "1021"
                    Case "75 - Alterswohnung", _
                         "76 - Wohnheim ohne Pflegedienst" : Return "1030"
                    Case "76 - Wohnheim ohne Pflegedienst" : Return "1030"

                    ' Label 79 returns True from IsWohnbaute but falls through to this empty
                    ' result, as do all non-residential labels. So a True from IsWohnbaute does
                    ' not by itself guarantee a non-empty category.
                    Case Else : Return ""
                End Select
            End Function

            ''' <summary>
            ''' Returns a new, empty table each call, with no rows, no primary key and no
            ''' constraints. Callers fill and own the returned table.
            ''' </summary>
            Public Shared Function CreateTableBfs() As DataTable
                Dim tbl As New DataTable

                ' Every column is typed as String, so date-like and cost-like columns hold text,
                ' and any parsing or formatting happens outside this method. Columns are added in
                ' a fixed order, and that order defines their positions. Code that reads or writes
                ' columns by index depends on this sequence, while access by name does not.
                tbl.Columns.Add("EPROID", Type.GetType("System.String"))
                tbl.Columns.Add("PESTNR", Type.GetType("System.String"))
                tbl.Columns.Add("PBABID", Type.GetType("System.String"))
                tbl.Columns.Add("PBDNR", Type.GetType("System.String"))
                tbl.Columns.Add("PBDNRSX", Type.GetType("System.String"))

                tbl.Columns.Add("PBEZ", Type.GetType("System.String"))
                tbl.Columns.Add("PGDENR", Type.GetType("System.String"))
                tbl.Columns.Add("PGBKR", Type.GetType("System.String"))
                tbl.Columns.Add("PPARZ", Type.GetType("System.String"))
                tbl.Columns.Add("PBZFLAG", Type.GetType("System.String"))

                tbl.Columns.Add("PARTBZ", Type.GetType("System.String"))
                tbl.Columns.Add("PTYPAG", Type.GetType("System.String"))
                tbl.Columns.Add("PAGNAME1", Type.GetType("System.String"))
                tbl.Columns.Add("PAGNAME2", Type.GetType("System.String"))
                tbl.Columns.Add("PAGNAMZ", Type.GetType("System.String"))

                tbl.Columns.Add("PAGSTR", Type.GetType("System.String"))
                tbl.Columns.Add("PAGEINR", Type.GetType("System.String"))
                tbl.Columns.Add("PAGADRZ", Type.GetType("System.String"))
                tbl.Columns.Add("PAGPLZ4", Type.GetType("System.String"))
                tbl.Columns.Add("PAGPLZZ", Type.GetType("System.String"))

                tbl.Columns.Add("PARTAB", Type.GetType("System.String"))
                tbl.Columns.Add("PARTBW", Type.GetType("System.String"))
                tbl.Columns.Add("PTYPBW", Type.GetType("System.String"))
                tbl.Columns.Add("PKOST", Type.GetType("System.String"))
                tbl.Columns.Add("PSTAT", Type.GetType("System.String"))

                tbl.Columns.Add("PDATIN", Type.GetType("System.String"))
                tbl.Columns.Add("PDATOK", Type.GetType("System.String"))
                tbl.Columns.Add("PDATBB", Type.GetType("System.String"))
                tbl.Columns.Add("PVBD", Type.GetType("System.String"))
                tbl.Columns.Add("PDATBE", Type.GetType("System.String"))

                tbl.Columns.Add("PWHGNT", Type.GetType("System.String"))
                tbl.Columns.Add("PWHGNF", Type.GetType("System.String"))
                tbl.Columns.Add("PGEBMWT", Type.GetType("System.String"))
                tbl.Columns.Add("PGEBMWF", Type.GetType("System.String"))
                tbl.Columns.Add("PGEBOWT", Type.GetType("System.String"))

                tbl.Columns.Add("PGEBOWF", Type.GetType("System.String"))
                tbl.Columns.Add("PGGRFLAG", Type.GetType("System.String"))
                tbl.Columns.Add("PPLAUS", Type.GetType("System.String"))
                tbl.Columns.Add("PGEBT", Type.GetType("System.String"))
                tbl.Columns.Add("PMUTDAT", Type.GetType("System.String"))

                ' The last of 41 columns. Adding or reordering columns above this line shifts the
                ' index of every column after the change.
                tbl.Columns.Add("PEXPDAT", Type.GetType("System.String"))

                Return tbl
            End Function

#End Region


        End Class

    End Class


End Namespace
