/*
 * Reads and writes XML files through System.Xml and DataSet. The OpenFile overloads turn a file
 * into a DataTable, either through DataSet.ReadXml or by walking the Row elements of an Excel XML
 * spreadsheet. GetData treats an XML file as a database: it takes apart a SELECT-like string and
 * applies the filter and sort through DataTable.Select. Reader keeps a file name plus parent and
 * element names, reloads the file from disk at the start of each operation, and saves changes
 * under a write lock held by that instance.
 */
using System;
using System.Xml;
using System.Data;
using System.Threading;

namespace gecko.runtime
{
    public class DataLayerXml
    {
        #region xml

        /// <summary>
        /// open xml into data.table
        /// </summary>
        /// <param name="fileName">xml to open</param>
        /// <returns>datatable object</returns>
        public static DataTable OpenFile(string fileName)
        {
            DataTable dt = null;
            using (DataSet ds = new DataSet())
            {
                ds.ReadXml(fileName);
                // Tables[0] throws when ReadXml produced no table; any further tables in the file
                // are ignored.
                dt = ds.Tables[0];
            }
            return dt;
        }

        /// <summary>
        /// xml-file --> datatable
        /// </summary>
        /// <param name="fileName">theXmlFileName</param>
        /// <param name="columnNames">datatable columns</param>
        /// <param name="hasHeaderRow">exist header row bool</param>
        /// <returns>completed datatable</returns>
        public static DataTable OpenFile(string fileName, string[] columnNames, bool hasHeaderRow)
        {
            // Every column is typed string and is filled by position, so columnNames must follow
            // the spreadsheet's cell order.
            DataTable dt = new DataTable();
            int i;

            for (i = 0; i < columnNames.Length; i++)
            {
                dt.Columns.Add(columnNames[i], typeof(string));
            }

            // Open the Excel spreadsheet
            XmlDocument xDoc = new XmlDocument();
            xDoc.Load(fileName);
            // Get a collection of the rows.
            XmlNode rootNode = xDoc.DocumentElement;
            XmlNamespaceManager ns = new XmlNamespaceManager(xDoc.NameTable);
            ns.AddNamespace("bk", "urn:schemas-microsoft-com:office:spreadsheet");
            // The namespace is the Excel XML spreadsheet schema. The descendant axis finds Row
            // elements at any depth, across all worksheets.
            XmlNodeList rowNodeList = rootNode.SelectNodes("descendant::bk:Row", ns);

            int rowCounter = 0;
            foreach (XmlNode rowNode in rowNodeList)
            {
                // With hasHeaderRow set, only the first Row found is skipped.
                if ((!hasHeaderRow) || (rowCounter != 0))
                {
                    // Get the children of the row node.
                    XmlNodeList children = rowNode.SelectNodes("*/*");
                    // Get an empty DataRow.
                    DataRow newRow = dt.NewRow();
                    // Loop through the row adding elements to the dataset.
                    for (i = 0; i < columnNames.Length; i++)
                    {
                        // Each column starts empty and takes the i-th Data element among the row's
                        // grandchildren, which are the Data elements inside each Cell. For
                        // example, a row with two Data values and three requested columns leaves
                        // the third column empty; any extra Data values are ignored.
                        newRow[i] = "";
                        int colCounter = 0;
                        foreach (XmlNode cell in children)
                        {
                            if (cell.Name == "Data")
                            {
                                if (colCounter == i) newRow[i] = cell.InnerText;
                                // Positions count Data elements only, not Cell elements.
                                colCounter++;
                            }
                        }
                    }
                    // Apart from the skipped header, every Row adds one table row, including rows
                    // that contain no Data.
                    dt.Rows.Add(newRow);
                }
                rowCounter++;
            }
            return dt;
        }
        #endregion

        #region XML
        /// <summary>
        /// SQLSELECT --> XML
        /// </summary>
        /// <param name="sqlSelectCmd"></param>
        /// <param name="connectString"></param>
        /// <returns></returns>
        internal static DataLayer.GetDataResult GetData(string sqlSelectCmd, string connectString)
        {
            // Interprets sqlSelectCmd as "SELECT cols FROM table [WHERE filter] [ORDER BY sort]"
            // and connectString as the path of the XML file to query. Callers detect failure
            // through ErrorMessage.
            DataLayer.GetDataResult result = new DataLayer.GetDataResult();
            result.ErrorMessage = "";
            if (connectString.Length == 0)
            {
                result.ErrorMessage = "Datenbankverbindung konnte nicht korrekt ermittelt werden.";
                return result;
            }

            string sql = sqlSelectCmd;
            // Drops the first seven characters, which is the length of "SELECT ".
            sql = sql.Substring(7).ToString();
            // The first "FROM" in any letter case ends the column list. If there is none, the call
            // returns Messages.cNullTable.
            int iCmdLen = sql.ToUpper().IndexOf("FROM", 0);
            if (iCmdLen == -1) { result.ErrorMessage = Messages.cNullTable; return result; }
            // Despite its name, tableName holds the column list. Subtracting 1 from iCmdLen drops
            // the character just before FROM.
            string tableName = sql.Substring(0, iCmdLen - 1).Trim();
            //Columns
            string cols = tableName;
            string[] list = cols.Split(',');
            string[] columns = new string[list.Length];
            for (int i = 0; i < list.Length; i++)
            {
                columns[i] = list[i].Trim();
            }

            // Skipping four characters past FROM leaves "table [WHERE ...] [ORDER BY ...]".
            sql = sql.Substring(iCmdLen + 4).Trim();
            //tableName
            string sTable = "";
            string sSort;
            string sSelect = "";
            sSort = "";
            int iSort = sql.ToUpper().IndexOf("ORDER BY", 0);
            if (iSort != -1)
            {
                // Everything after ORDER BY becomes the sort expression passed to
                // DataTable.Select.
                sSort = sql.Substring(iSort + 8).Trim();
            }
            int iWhere = sql.ToUpper().IndexOf("WHERE", 0);
            if (iWhere == -1)
            {
                if (iSort == -1)
                {
                    sTable = sql.Substring(0).Trim();
                }
                else
                {
                    sTable = sql.Substring(0, iSort - 1).Trim();
                }
                sSelect = "";
            }
            else
            {
                sTable = sql.Substring(0, iWhere - 1).Trim();
                if (iSort == -1)
                {
                    sSelect = sql.Substring(iWhere + 5).Trim();
                }
                else
                {
                    int rest = iWhere + 5 + (sql.Length - (iSort + 1));
                    // Example: "SELECT A, B FROM T WHERE X='1' ORDER BY A" yields columns A and B
                    // and leaves sql as "T WHERE X='1' ORDER BY A" (length 24), with iWhere 2 and
                    // iSort 14. sTable is "T", and the length here works out to iSort - iWhere - 5
                    // = 7, which takes " X='1' " and trims it to X='1'.
                    sSelect = sql.Substring(iWhere + 5, sql.Length - (rest + 1)).Trim();
                }
            }

            DataSet dsXML = new DataSet();
            // The result table takes the parsed table name and gets one string column per selected
            // name.
            dsXML.Tables.Add(sTable);

            for (int i = 0; i < columns.Length; i++)
            {
                DataColumn column = new DataColumn();
                column.DataType = System.Type.GetType("System.String");
                column.ColumnName = columns[i];
                dsXML.Tables[0].Columns.Add(column);
            }

            try
            {
                DataSet dsTMP = new DataSet();
                // ReadXml reads connectString as a file name or URI, so the "connection" here is
                // the XML file itself.
                dsTMP.ReadXml(connectString);
                if (dsTMP != null)
                {
                    // The filter and sort use DataTable.Select expression syntax, not SQL. If the
                    // table name is not in the file, Tables[sTable] is null and the call ends in
                    // the catch.
                    DataRow[] rows = dsTMP.Tables[sTable].Select(sSelect, sSort);

                    foreach (DataRow row in rows)
                    {
                        DataRow dr = dsXML.Tables[0].NewRow();
                        for (int i = 0; i < columns.Length; i++)
                        {
                            // Values are copied by column name, so a selected column that is
                            // missing from the source table throws and lands in the catch.
                            dr[i] = row[columns[i]];
                        }
                        dsXML.Tables[0].Rows.Add(dr);
                    }
                    result.Table = dsXML.Tables[0];
                }
            }
            catch (Exception e)
            {
                // Any failure becomes an ErrorMessage listing the parsed table, columns, filter,
                // sort and file path, which shows how the command was split. Table then stays
                // unset.
                string es = e.Message.ToString() + Environment.NewLine;
                es = es + "TABLE: " + sTable + Environment.NewLine;
                es = es + "COLUMNS: " + Environment.NewLine;
                for (int i = 0; i < columns.Length; i++)
                {
                    es = es + columns[i] + " ";
                }

                es = es + "SELECT: " + sSelect + Environment.NewLine;
                es = es + "SORT: " + sSort + Environment.NewLine;
                es = es + "CONNECT: " + connectString;

                result.ErrorMessage = es;
            }
            return result;
        }

        /// <summary>
        /// Works on one XML file whose path and element names are fixed at construction.
        /// AppendElement and CreateElement add nodes under the root and save the file; IsMatching
        /// looks up an element by the value of one of its attributes.
        /// </summary>
        public class Reader
        {
            /// <summary>
            /// LoadDocument reloads this at the start of each operation. When the file is missing,
            /// it keeps the last document it loaded.
            /// </summary>
            private XmlDocument _doc;
            private string _fileName = "";
            private string _elementParentName = "";
            private string _elementName = "";
            /// <summary>
            /// This lock belongs to one instance and is held only while saving, so separate Reader
            /// objects on the same file each use their own lock.
            /// </summary>
            private ReaderWriterLockSlim _readWriteLock = new ReaderWriterLockSlim();

            /// <summary>
            /// XML READER
            /// </summary>
            /// <param name="fileName">XML-Datei</param>
            /// <param name="parentName">parentElement</param>
            /// <param name="elementName">Element-Name</param>
            public Reader(string fileName, string parentName, string elementName = "")
            {
                _fileName = fileName;
                _elementParentName = parentName;
                _elementName = elementName;
            }

            #region Basics

            /// <summary>
            /// create xml file
            /// </summary>
            /// <param name="fileName">fileName</param>
            /// <param name="rootName">rootName</param>
            /// <param name="parentName">parentName</param>
            public static void CreateFile(string fileName, string rootName = "", string parentName = "")
            {
                // An existing file is left untouched, whatever its content.
                if (!System.IO.File.Exists(fileName))
                {
                    XmlDocument doc = new XmlDocument();
                    string xml = "<?xml version=\"1.0\" encoding=\"utf-8\"?>";
                    // A parent name is used only together with a root name. With no root name, the
                    // document is just <root></root>, even if parentName is given.
                    if ((rootName.Length != 0) && (parentName.Length != 0))
                    {
                        // For example, rootName "config" and parentName "items" give
                        // <config><items></items></config>. The names go into the markup
                        // unescaped, so they must be valid XML names or LoadXml throws.
                        xml = xml + "<" + rootName + "><" + parentName + "></" + parentName + "></" + rootName + ">";
                    }
                    else if (rootName.Length != 0)
                    {
                        xml = xml + "<" + rootName + "></" + rootName + ">";
                    }
                    else
                    {
                        xml = xml + "<root></root>";
                    }

                    doc.LoadXml(xml);
                    doc.Save(fileName);
                }
            }

            /// <summary>
            /// element an vorhandenem xml anhängen
            /// </summary>
            /// <param name="elementName"></param>
            /// <param name="value"></param>
            public void AppendElement(string[] elementName, string[] value)
            {
                // An empty file name makes this a no-op. A missing file does too, unless an
                // earlier call on this instance already loaded a document.
                if (_fileName.Length == 0)
                {
                    return;
                }

                LoadDocument();
                if (_doc != null)
                {
                    XmlNode node = _doc.DocumentElement;
                    XmlElement parent = null;
                    // With a parent name, a new parent element is created on every call, so each
                    // call adds its own wrapper instead of reusing an existing one.
                    if (_elementParentName.Length != 0)
                    {
                        parent = _doc.CreateElement(_elementParentName);
                    }
                    // elementName and value are parallel arrays, and value needs at least as many
                    // entries or indexing throws. For example, parent "entry" with names {a, b}
                    // and values {1, 2} appends <entry><a>1</a><b>2</b></entry> to the root.
                    for (int i = 0; i < elementName.Length; i++)
                    {
                        XmlElement e1 = _doc.CreateElement(elementName[i]);
                        e1.InnerText = value[i];

                        if (parent != null)
                        {
                            parent.AppendChild(e1);
                        }
                        else
                        {
                            node.AppendChild(e1);
                        }
                    }
                    if (parent != null)
                    {
                        // Append the parent to the root.   
                        node.AppendChild(parent);
                    }

                    // The document is saved over the original file. The write lock covers only the
                    // Save, not the load and edit before it.
                    _readWriteLock.EnterWriteLock();
                    try
                    {
                        _doc.Save(_fileName);
                    }
                    finally
                    {
                        _readWriteLock.ExitWriteLock();
                    }

                }
            }

            /// <summary>
            /// create xml file with an element
            /// </summary>
            /// <param name="attribut"></param>
            /// <param name="value"></param>
            /// <returns></returns>
            public string CreateElement(string[] attribut, string[] value)
            {
                if (_fileName.Length == 0) { return ""; }
                LoadDocument();
                if (_doc != null)
                {
                    XmlNode node = _doc.DocumentElement;
                    // One element, named after the constructor's elementName, receives one
                    // attribute per name/value pair, set in array order.
                    XmlElement e = _doc.CreateElement(_elementName);

                    for (int i = 0; i < attribut.Length; i++)
                    {
                        XmlAttribute att = _doc.CreateAttribute(attribut[i]);
                        att.Value = value[i];
                        e.SetAttributeNode(att);
                    }

                    // As in AppendElement, a fresh parent element wraps the new element on every
                    // call.
                    if (_elementParentName.Length != 0)
                    {
                        XmlElement parent = _doc.CreateElement(_elementParentName);
                        parent.AppendChild(e);
                        node.AppendChild(parent);
                    }
                    else
                    {
                        node.AppendChild(e);
                    }

                    _readWriteLock.EnterWriteLock();
                    try
                    {
                        _doc.Save(_fileName);
                    }
                    finally
                    {
                        _readWriteLock.ExitWriteLock();
                    }
                }
                // The return value is an empty string on every path.
                return "";
            }

            /// <summary>
            /// Prüfung ob ein Attribut den angegebenen Wert hat
            /// </summary>
            /// <param name="attributName">Attribute</param>
            /// <param name="value">Wert</param>
            /// <returns></returns>
            public bool IsMatching(string attributName, string value)
            {
                // Returns false when no file name is set or no document could be loaded.
                if (_fileName.Length == 0)
                {
                    return false;
                }

                LoadDocument();
                if (_doc != null)
                {
                    string sNsPrefix = "";
                    XmlNamespaceManager ns = new XmlNamespaceManager(_doc.NameTable);

                    string sXPath = "";
                    if (_elementParentName.Length != 0)
                    {
                        if (sNsPrefix.Length != 0)
                        {
                            sXPath = "/" + sNsPrefix + ":";
                        }
                        sXPath = sXPath + _elementParentName + "/";
                    }
                    if (sNsPrefix.Length != 0)
                    {
                        sXPath = sXPath + sNsPrefix + ":";
                    }
                    XmlNode eData;
                    // A value with an apostrophe is quoted with ", one with both quote kinds is joined with concat()
                    string sLiteral = "'" + value + "'";
                    if (value.Contains("'"))
                    {
                        // Example: a'b"c becomes concat('a', "'", 'b"c'). XPath 1.0 string
                        // literals have no escape character, so this is the only way to express
                        // such a value.
                        sLiteral = value.Contains("\"") ? "concat('" + value.Replace("'", "', \"'\", '") + "')" : "\"" + value + "\"";
                    }
                    // The path is relative to the document element. For example, parent "items",
                    // element "item", attribute "id" and value 7 give items/item[@id='7'], which
                    // matches only items inside an items element that is a direct child of the
                    // root.
                    sXPath = sXPath + _elementName + "[@" + attributName + "=" + sLiteral + "]";
                    eData = _doc.DocumentElement.SelectSingleNode(sXPath, ns);
                    if (eData != null)
                    {
                        return true;
                    }
                }
                return false;
            }

            /// <summary>
            /// load xml document
            /// </summary>
            private void LoadDocument()
            {
                // A missing file leaves _doc unchanged, either null or the previously loaded
                // document. The read happens outside the lock.
                if (System.IO.File.Exists(_fileName))
                {
                    _doc = new XmlDocument();
                    _doc.Load(_fileName);
                }
            }
            #endregion
        }
        #endregion
    }
}
