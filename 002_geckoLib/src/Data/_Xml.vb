' Stores and queries records in an XML file whose path is passed as the connection string. Each
' element named after a table is one record, and its child elements are the fields. Lookups and
' deletes with one key load an XmlDocument and search it by XPath predicate. Several keys go
' through a DataSet and a DataTable.Select filter, so each path quotes values with its own literal
' builder. RecAdd appends through XmlDocument and saves the whole file, and GetDataSet turns a
' simple SELECT text into a filtered, sorted copy of one table.
Imports System.IO
Imports System.Xml

Namespace Data
  Friend Class _Xml

    Private m_connection As String = String.Empty

    Public Sub New(connectString As String)
      m_connection = connectString
    End Sub

    ''' <summary>
    ''' XPath 1.0 has no escape character, so the value is wrapped in whichever quote it lacks; with
    ''' both kinds it is split at each apostrophe and rejoined by concat, for example a'b"c becomes
    ''' concat('a',"'",'b"c').
    ''' </summary>
    Private Shared Function XPathLiteral(value As String) As String
      If value Is Nothing Then value = ""
      If Not value.Contains("'") Then Return "'" & value & "'"
      If Not value.Contains("""") Then Return """" & value & """"
      Return "concat('" & value.Replace("'", "',""'"",'") & "')"
    End Function

    ''' <summary>
    ''' DataTable.Select expressions escape an apostrophe by doubling it, so O'Brien becomes
    ''' 'O''Brien'.
    ''' </summary>
    Private Shared Function FilterLiteral(value As String) As String
      If value Is Nothing Then value = ""
      Return "'" & value.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Prüft ob eine Adresse vorhanden ist
    ''' </summary>
    ''' <param name="tableName">Tabellenname</param>
    ''' <param name="strKeyName">Name des Key</param>
    ''' <param name="strKeyWert">Wert des Keys</param>
    Friend Function RecIsAdded(tableName As String, strKeyName() As String, strKeyWert() As String) As Boolean

      Dim strSQL As String = m_connection
      Dim strTab As String = tableName
      Dim strWhere As String = ""
      Dim n As Integer

      ' Key names and values pair by index; one key uses XPath quoting, several keys use filter
      ' quoting joined with And, for example ID='1' And TYP='A'.
      For n = 0 To strKeyName.Length - 1
        Dim keyLiteral As String
        If strKeyName.Length = 1 Then keyLiteral = XPathLiteral(strKeyWert(n)) Else keyLiteral = FilterLiteral(strKeyWert(n))
        If n = 0 Then
          strWhere = strKeyName(n) & "=" & keyLiteral
        Else
          strWhere = strWhere & " And " & strKeyName(n) & "=" & keyLiteral
        End If
      Next

      Dim singleKey As Boolean
      If strKeyName.Length = 1 Then singleKey = True Else singleKey = False

      If singleKey = True Then
        Dim _xmlDocument As New XmlDocument

        Try
          _xmlDocument.Load(strSQL)
        Catch
          Return False
        End Try

        Dim nParent As XmlNode = _xmlDocument.DocumentElement
        ' The predicate is tested on every descendant with the table name at any depth below the
        ' root, and the first match is enough.
        Dim nSearch As XmlNode = nParent.SelectSingleNode("descendant::" & strTab & "[" & strWhere & "]")

        If nSearch Is Nothing = True Then
          Return False
        Else
          Return True
        End If

      Else
        Dim result As Boolean = False
        Dim _stream As FileStream = Nothing

        ' Only a missing file is caught here; malformed XML or an invalid filter raises out of the
        ' method.
        Try
          _stream = New FileStream(strSQL, FileMode.Open, FileAccess.Read)

          Using stReader As New StreamReader(_stream)
            ' The reader now owns the stream and closes it when the Using block ends, so clearing
            ' the variable keeps Finally from disposing it again; if the reader constructor
            ' throws, Finally still disposes the stream.
            _stream = Nothing

            Dim Ds As New DataSet
            Ds.ReadXml(stReader)

            Dim dt As DataTable
            dt = Ds.Tables(strTab)

            Ds.Dispose()

            If dt Is Nothing Then Return False
            ' Only exactly one matching row counts as present, so duplicates give False; with an
            ' empty key array the filter is empty, Select returns every row, and a one-row table
            ' gives True.
            Dim drfound() As DataRow = dt.Select(strWhere)
            If drfound Is Nothing = False Then
              If drfound.Length = 1 Then
                result = True
              End If
            End If
          End Using

        Catch ex As FileNotFoundException
          Return False
        Finally
          If _stream IsNot Nothing Then _stream.Dispose()
        End Try

        Return result
      End If
    End Function


    ''' <summary>
    ''' Fügt eine Adresse als Eltelement mit Feldern 
    ''' </summary>
    ''' <param name="tableName">Tabellenname</param>
    ''' <param name="strfeldname">Feldliste</param>
    ''' <param name="strfeldwert">Wertliste der Felder</param>
    ''' <returns>String</returns>
    Friend Function RecAdd(tableName As String, strfeldname() As String, strfeldwert() As String, benutzerLogin As String) As String

      Dim strTab As String = tableName
      Dim _xmlDocument As New XmlDocument
      Try
        _xmlDocument.Load(m_connection)
      Catch ex As Exception
        ' An existing file that fails to load is not overwritten; its load error is returned
        ' instead.
        If File.Exists(m_connection) Then Return ex.Message.ToString
        ' Without an existing file, a new document starts with the NewDataSet root that
        ' DataSet.WriteXml also writes, so both access paths can read it.
        _xmlDocument.LoadXml("<NewDataSet></NewDataSet>")
      End Try

      Dim Xnod As XmlNode
      Dim nParent As XmlNode = _xmlDocument.DocumentElement
      Dim nChild As XmlElement = _xmlDocument.CreateElement(strTab)
      nParent.AppendChild(nChild)
      Dim n As Integer
      ' Values pair with names by index, and each name becomes an element name, so it must be a
      ' valid XML name or CreateNode throws out of the method.
      For n = 0 To strfeldname.Length - 1
        Dim Xn As XmlNode = _xmlDocument.CreateNode(XmlNodeType.Element, strfeldname(n), "")
        Xn.InnerText = strfeldwert(n)
        nChild.AppendChild(Xn)
      Next

      ' Records of the user table, compared in lower case, get no audit fields; all others get
      ' MDATUM as a dd.MM.yyyy date, BENUTZER and LC set to N, where MDATUM and LC fit the 10 and
      ' 1 characters DataMapping gives them.
      If tableName.ToLower = "user" Then
      Else
        '** Datum und Zeitfeld
        Xnod = _xmlDocument.CreateNode(XmlNodeType.Element, "MDATUM", "")
        Xnod.InnerText = DateTime.Now.ToString("dd.MM.yyyy")
        nChild.AppendChild(Xnod)

        '** Benutzerfeld
        Xnod = _xmlDocument.CreateNode(XmlNodeType.Element, "BENUTZER", "")
        Xnod.InnerText = benutzerLogin
        nChild.AppendChild(Xnod)

        '** Datensatz-Status
        Xnod = _xmlDocument.CreateNode(XmlNodeType.Element, "LC", "")
        Xnod.InnerText = "N"
        nChild.AppendChild(Xnod)
      End If

      Try
        _xmlDocument.Save(m_connection)
        Return ""
      Catch ex As Exception
        Return ex.Message.ToString
      Finally
      End Try

    End Function

    ''' <summary>
    ''' Löscht eine Adresse oder ein Element
    ''' </summary>
    ''' <param name="tableName">Tabellenname</param>
    ''' <param name="strkeyname">Name des Keys</param>
    ''' <param name="strkeywert">Key-Inhalt</param>
    ''' <returns>String</returns>
    Friend Function RecDel(tableName As String, strkeyname() As String, strkeywert() As String) As String

      ' Returns an empty string both after a removal and when nothing matched or the file could
      ' not be read, so only a failed save returns text.
      Dim singleKey As Boolean = False

      Dim strTab As String = tableName
      Dim strWhere As String = ""
      Dim n As Integer

      For n = 0 To strkeyname.Length - 1
        Dim keyLiteral As String
        If strkeyname.Length = 1 Then keyLiteral = XPathLiteral(strkeywert(n)) Else keyLiteral = FilterLiteral(strkeywert(n))
        If n = 0 Then
          strWhere = strkeyname(n) & "=" & keyLiteral
        Else
          strWhere = strWhere & " And " & strkeyname(n) & "=" & keyLiteral
        End If
      Next
      If strkeyname.Length = 1 Then singleKey = True

      If singleKey = True Then
        Dim _xmlDocument As New XmlDocument
        Try
          _xmlDocument.Load(m_connection)
        Catch
          Return ""
        End Try

        Dim nParent As XmlNode = _xmlDocument.DocumentElement
        Dim nSearch As XmlNode = nParent.SelectSingleNode("descendant::" & strTab & "[" & strWhere & "]")

        If nSearch Is Nothing = True Then
          '** Fehler
          Return ""
        Else
          ' Only the first match in document order is removed before the whole document is written
          ' back.
          nSearch.ParentNode.RemoveChild(nSearch)
          Try
            _xmlDocument.Save(m_connection)
            Return ""
          Catch ex As Exception
            Return ex.Message.ToString
          End Try
        End If
      Else
        Dim Ds As New DataSet
        Try
          Ds.ReadXml(m_connection)
        Catch
          Return ""
        End Try

        Dim dt As DataTable
        dt = Ds.Tables(strTab)
        If dt Is Nothing Then Return ""

        Dim drfound() As DataRow = dt.Select(strWhere)

        ' The row is deleted only when exactly one matches; AcceptChanges then drops it from the
        ' table before the file is rewritten with an inline schema.
        If drfound Is Nothing = False And drfound.Length = 1 Then
          drfound(0).Delete()
          dt.AcceptChanges()
        Else
          Return ""
        End If
        Try
          Ds.WriteXml(m_connection, XmlWriteMode.WriteSchema)
          Return ""
        Catch ex As Exception
          Return ex.Message.ToString
        End Try
      End If

    End Function

    ''' <summary>
    ''' Ermittelt ein gefiltertes Dataset
    ''' </summary>
    ''' <param name="sqlSelectCmd">SELECT-Befehl für ein Dataset</param>
    ''' <returns>DataSet</returns>
    Friend Function GetDataSet(sqlSelectCmd As String) As DataSet
      Dim strFields() As String
      Dim ColString() As String

      '** FELDLISTE BEGINNT HINTER 'SELECT ....
      Dim xSelect As String = sqlSelectCmd
      ' The first seven characters are taken to be SELECT and a space; the field list then runs up
      ' to the first FROM found in upper case, dropping the character before it, and without FROM
      ' the method returns Nothing.
      xSelect = xSelect.Substring(7).ToString

      '** ENDE DER FELDLISTE SUCHEN ÜBER 'FROM ...
      Dim idxEndColString As Integer = xSelect.ToUpper.IndexOf("FROM", 0)
      If idxEndColString = -1 Then Return Nothing

      '*** FELDLISTE ERMITTELN
      Dim strColStrings As String = xSelect.Substring(0, idxEndColString - 1).Trim

      Dim id1, idx As Integer
      Dim pos As Char = Convert.ToChar(",")

      strFields = strColStrings.Split(pos)

      ReDim ColString(strFields.Length - 1)
      For id1 = 0 To strFields.Length - 1
        ColString(id1) = strFields(id1).Trim
      Next

      '** ZEICHENREIHE CUT BIS 'FROM... ÜBRIG BLEIBT FELDLISTE GETRENNT UND GEPUFFERT
      xSelect = xSelect.Substring(idxEndColString + 4).Trim

      '*** DEFAULTS FÜR WHERE/SORTBY GEBEN
      Dim strWhere As String = ""
      Dim strSortBy As String = ""
      '*** SUCHEN ENDE DER TABELLENNAME MIT ALIAS UND UMSCHALTEN
      Dim idxWhere As Integer
      Dim idxSort As Integer
      Dim intEndWhere As Integer
      '*** TABELLENNAME UND ALIAS HABEN
      '** SUCHPOSITION FÜR WHERE GIBT NUMMER, WENN GEFUNDEN
      '** POSITIONIERUNG ÜBER 'ORDER' IN XSELECT

      Dim TabellenName As String

      ' Keywords are found by first occurrence in the upper-cased remainder, so table names and
      ' conditions must not contain WHERE or ORDER BY; the sort text is everything after ORDER BY.
      idxSort = xSelect.ToUpper.IndexOf("ORDER BY", 0)
      If idxSort = -1 Then
        strSortBy = ""
      Else
        strSortBy = xSelect.Substring(idxSort + 8).Trim
      End If

      ' The table text runs to WHERE, ORDER BY or the end and is used unchanged as the new table
      ' name and as the source lookup, so any alias stays part of it.
      idxWhere = xSelect.ToUpper.IndexOf("WHERE", 0)
      If idxWhere = -1 Then
        If idxSort = -1 Then
          TabellenName = xSelect.Substring(0).Trim
        Else
          TabellenName = xSelect.Substring(0, idxSort - 1).Trim
        End If

        strWhere = ""
      Else
        '*** ALLES BIS 'WHERE .... IST TABELLENNAME + ALIAS
        TabellenName = xSelect.Substring(0, idxWhere - 1).Trim
        '** ENDE DER TABELLENNAME + ALIAS IST "WHERE"
        If idxSort = -1 Then
          '*** ALLES NACH 'WHERE .... IST DIE WHERE-BEDINGUNG
          strWhere = xSelect.Substring(idxWhere + 5).Trim
        Else
          ' Worked through, the length below equals idxSort - idxWhere - 5, the text between WHERE
          ' and ORDER BY; for Adresse WHERE TYP='A' ORDER BY NAME, idxWhere 8 and idxSort 22 give
          ' Substring(13, 9), trimmed to TYP='A'.
          intEndWhere = idxWhere + 5 + (xSelect.Length - (idxSort + 1))
          '*** Ermitteln aus WHERE bis ENDE WHER bis SORT
          strWhere = xSelect.Substring(idxWhere + 5, xSelect.Length - (intEndWhere + 1)).Trim
        End If
      End If

      Dim newDs As New DataSet

      Dim newDs_Table As String
      newDs_Table = TabellenName

      ' The result has one table whose string columns are named and ordered as in the field list.
      newDs.Tables().Add(newDs_Table)

      '** Erzeugt leeres DataSet
      For id1 = 0 To ColString.Length - 1
        Dim dc As New DataColumn
        dc.DataType = Type.GetType("System.String")
        dc.ColumnName = ColString(id1)
        newDs.Tables(0).Columns().Add(dc)
      Next

      '** Einlesen der Datenbank
      Dim orgDS As New DataSet
      ' A missing or unreadable file raises here, outside the Try below.
      orgDS.ReadXml(m_connection)

      If orgDS Is Nothing = False Then
        Dim drOrg As DataRow
        Dim drArr() As DataRow
        Dim ErrMsg As String
        Try
          ' A missing source table makes Tables return Nothing and the call fail; this and any bad
          ' filter or sort is logged with the parsed parts, and Nothing is returned.
          drArr = orgDS.Tables(newDs_Table).Select(strWhere, strSortBy)
        Catch ex As Exception
          ErrMsg = ex.Message.ToString & Environment.NewLine
          ErrMsg &= "TABLE: " & TabellenName & Environment.NewLine
          ErrMsg &= "COLUMNS: " & Environment.NewLine
          For idx = 0 To ColString.Length - 1
            ErrMsg &= ColString(idx) & " "
          Next
          ErrMsg &= "SELECT: " & strWhere & Environment.NewLine
          ErrMsg &= "SORT: " & strSortBy & Environment.NewLine
          ErrMsg &= "CONNECT: " & m_connection

          Db.WriteErrLogNew(ex.Source.ToString, ErrMsg, "", "", "", "")

          Return Nothing
        End Try

        For Each drOrg In drArr
          Dim drNew As DataRow = newDs.Tables(0).NewRow
          For idx = 0 To ColString.Length - 1
            ' Values are copied by column name, so a field absent from the source table raises
            ' here.
            drNew(idx) = drOrg(ColString(idx))
          Next
          newDs.Tables(0).Rows().Add(drNew)
        Next
      End If

      Return newDs
    End Function

    ''' <summary>
    ''' Returns False when the file cannot be read or the table is absent, since a missing table
    ''' leaves Tables returning Nothing and the HasErrors call fails into the Catch.
    ''' </summary>
    Friend Function TableExists(tableName As String) As Boolean
      Dim result As Boolean = False
      Dim dsRead As New DataSet
      Try
        dsRead.ReadXml(m_connection)

        If dsRead Is Nothing = False Then
          If dsRead.Tables(tableName).HasErrors = False Then result = True
        End If
      Catch
        result = False
      Finally
        If dsRead Is Nothing = False Then dsRead.Dispose()
      End Try

      Return result
    End Function

  End Class
End Namespace
