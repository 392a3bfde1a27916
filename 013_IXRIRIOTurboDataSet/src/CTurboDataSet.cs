using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.IO;
using System.Runtime.InteropServices;

namespace IXRIRIO.TurboDataSet
{
    #region Version info
    //----------------------------------------------------------------
    //
    // Version:  2.0.0     17.12.2007
    // Version:  2.0.0.1   20.02.2008
    // Version:  2.0.0.2   03.03.2008
    // Version:  2.0.0.3   12.03.2008
    // Version:  2.0.0.4   16.03.2008
    // Version:  2.0.0.5   18.04.2008
    // Version:  2.0.0.6   28.04.2008 (internal)
    // Version:  2.0.0.7   12.05.2008
    // Version:  2.0.0.8   09.07.2008
    // Version:  2.0.0.9   24.07.2008 (internal)
    // Version:  2.0.0.10  30.07.2008 
    // Version:  2.0.0.11  28.10.2008
    // Version:  2.0.0.12  13.11.2008
    // Version:  2.0.0.13  05.01.2009
    // Version:  2.0.0.14  24.01.2009  !BREAKING CHANGE!
    // Version:  2.0.0.15  09.06.2009  !BREAKING CHANGE!
    //
    // Last change: 09.06.2009
    //
    //----------------------------------------------------------------
    #endregion

    /// <summary>
    /// extensible markup language file engine.
    /// </summary>
    [Guid("47D950BD-781A-477f-A4D5-8A2451A1A990"), 
    ClassInterface(ClassInterfaceType.AutoDual),
     Serializable]

    public class CTurboDataSet
    {
        // minimum xml file size for which a binary cache file is written.
        private const int SIZE_LIMIT = 131072;

        /// <summary>
        /// Standard constructor.
        /// </summary>
        public CTurboDataSet()
        {
        }

        /// <summary>
        /// Constructor with name.
        /// </summary>
        /// <param name="a_strName"></param>
        public CTurboDataSet(string a_strName)
        {
            m_strName = a_strName;
        }

        /// <summary>
        /// Deserializes a built-in .mdb-database into the CTurboDataSet.
        /// 
        /// @warning This method requires that "C:\Windows\system32\msjet40.dll" is installed to load data from .mdb-files.
        /// </summary>
        /// <param name="a_strFilename"></param>
        public void readMdb(string a_strFilename)
        {
            string strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;" + "Data Source=" + a_strFilename;

            a_strFilename = a_strFilename.Substring( a_strFilename.LastIndexOf( "\\" ) + 1 );
            a_strFilename = a_strFilename.Substring( 0, a_strFilename.LastIndexOf( "." ) );
            a_strFilename = a_strFilename.Replace( " ", "_" );

            //-- connect to ODBC datasouce ----------------------------------------------------------//
            System.Data.OleDb.OleDbConnection l_connection = new System.Data.OleDb.OleDbConnection(strConnection);
            l_connection.Open();
            
            //-- get table names --------------------------------------------------------------------//
            System.Data.DataTable lDT = l_connection.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Tables, new object[] { null, null, null, "TABLE" });

            //-- Create DataSet ---------------------------------------------------------------------//
            System.Data.DataSet l_DataSet = new System.Data.DataSet();
            l_DataSet.DataSetName = "_" + a_strFilename;

            //-- read one table after another into the dataset --------------------------------------//
            int nTableNameColumnIndex = lDT.Columns.IndexOf("TABLE_NAME");
            string[] strTableNameArray = new string[lDT.Rows.Count];

            for (int i = 0; i < lDT.Rows.Count; ++i)
            {
                strTableNameArray[i] = (string)lDT.Rows[i].ItemArray[nTableNameColumnIndex];
            }

            foreach (string strTableName in strTableNameArray)
            {
                string strCmd = "SELECT * FROM [" + strTableName.Replace("]", "]]") + "]";

                System.Data.OleDb.OleDbCommand l_comAccess = new System.Data.OleDb.OleDbCommand(strCmd, l_connection);
                System.Data.OleDb.OleDbDataAdapter l_daAccess = new System.Data.OleDb.OleDbDataAdapter(l_comAccess);
                l_daAccess.Fill(l_DataSet, strTableName);
            }
            l_connection.Close();

            //-- convert ----------------------------------------------------------------------------//
            convertDataSetToTurboDataSet(l_DataSet);
        }

        /// <summary>
        /// convert a System.Data.DataSet into a CTurboDataSet
        /// </summary>
        /// <param name="a_DataSet"></param>
        private void convertDataSetToTurboDataSet(System.Data.DataSet a_DataSet)
        {
            m_tables = new SortedList();
            name = a_DataSet.DataSetName;

            foreach (System.Data.DataTable dt in a_DataSet.Tables)
            {
                CTurboDataTable tdt = new CTurboDataTable(dt.TableName);

                foreach (System.Data.DataColumn dc in dt.Columns)
                {
                    tdt.addColumn( dc.ColumnName );
                }

                foreach (System.Data.DataRow dr in dt.Rows)
                {
                    System.Object[] objArray = dr.ItemArray;
                    string[] strArray = new string[objArray.Length];
                    for (int i = 0; i < strArray.Length; ++i)
                    {
                        if (objArray[i] == null)
                            objArray[i] = "";
                        if (objArray[i].GetType().FullName == "System.DBNull")
                            objArray[i] = "";
                        strArray[i] = objArray[i].ToString();
                    }
                    tdt.addRow(strArray);
                }
                addTable(tdt);
            }
        }

        /// <summary>
        /// alias for readXml(string a_strFilename, bool a_bCache)
        /// </summary>
        /// <param name="a_strFilename">readXml( a_strFilename, true ).</param>
        public void readXml(string a_strFilename)
        {
            readXml(a_strFilename, true);
        }

        /// <summary>
        /// Reads data from a xml/tdst file as stream.
        /// </summary>
        /// <param name="a_Stream">xml stream.</param>
        public void readXml(System.IO.Stream a_Stream)
        {
            StreamReader sr = new StreamReader(a_Stream, Encoding.UTF8);
            parseDoc(sr);
        }

        /// <summary>
        /// Reads data from a xml/tdst file as text reader.
        /// </summary>
        /// <param name="a_Reader">TextReader object.</param>
        public void readXml(System.IO.TextReader a_Reader)
        {
            parseDoc(a_Reader);
        }

        /// <summary>
        /// Returns the table object with the associated name. 
        /// </summary>
        /// <param name="a_strTableName">The name of the table.</param>
        /// <returns>The table object.</returns>
        public CTurboDataTable getTable(string a_strTableName)
        {
            return (CTurboDataTable)m_tables[a_strTableName]; 
        }

        /// <summary>
        /// Returns the table object with the associated name. 
        /// </summary>
        /// <param name="a_nIndex">The index of the table [0; getTableCount()[.</param>
        /// <returns>The table object.</returns>
        public CTurboDataTable getTable(int a_nIndex)
        {
            return (CTurboDataTable)m_tables.GetByIndex(a_nIndex);
        }

        /// <summary>
        /// Returns the count of contained tables. 
        /// </summary>
        /// <returns>getTableCount().</returns>
        public int getTableCount()
        {
            return m_tables.Count;
        }

        /// <summary>
        /// The turbodataset name.
        /// </summary>
        public string name
        {
            get { return m_strName; }
            set { m_strName = value; }
        }

        /// <summary>
        /// Reads a xml (.tdst) file. Deserializes the CTurboDataSet from the xml file.
        /// 
        /// A .tmp file will be generated to speed up future file reading operations if the xml-file is larger than 128 KBytes.
        /// The .tmp file will be deleted, if the xml file was modified. It will be regenerated in that case.
        /// </summary>
        /// <param name="a_strFilename">Input file.</param>
        /// <param name="a_bCache">Create a normal .tmp-cache file.</param>
        public void readXml(string a_strFilename, bool a_bCache)
        {
            string strCachedFilename = a_strFilename;

            if (a_bCache)
            {
                if (strCachedFilename.IndexOf('.') > 0)
                {
                    if (strCachedFilename.ToLower().EndsWith(".tmp"))
                        a_bCache = false;
                    else
                    {
                        strCachedFilename = strCachedFilename.Substring(0, strCachedFilename.LastIndexOf('.'));
                        strCachedFilename += ".tmp";
                    }
                }
                else
                    a_bCache = false;
            }

            if (a_bCache && File.Exists(strCachedFilename) && (File.GetLastWriteTime(strCachedFilename) == File.GetLastWriteTime(a_strFilename)))
            {
                try
                {
                    readBinary(strCachedFilename);
                    return;
                }
                catch
                {
                    // do nothing and let it fail silently
                }
            }

            StreamReader sr = new StreamReader(a_strFilename, Encoding.UTF8);
            parseDoc(sr);
            if (a_bCache)
            {
                // only store cache if the file is bigger than 128 KBytes. 
                // Smaller files dont harm performance to be loaded again.
                FileStream fsInput = File.OpenRead(a_strFilename);
                if (fsInput.Length > SIZE_LIMIT)
                {
                    try
                    {
                        writeBinary(strCachedFilename);
                        File.SetAttributes(strCachedFilename, FileAttributes.Hidden);
                        // Set the cached file's time to match the xml file's time so it will apt 
                        // be updated.
                        DateTime dt = File.GetLastWriteTime(a_strFilename);
                        File.SetLastWriteTime(strCachedFilename, dt);
                    }
                    catch
                    {
                        // do nothing and let tehm fail silently
                    }
                }
                fsInput.Close();
            }
        }

        /// <summary>
        /// removes a table from the turboDataSet by its name.
        /// </summary>
        /// <param name="a_strTableName">The name of the table to remove.</param>
        public void removeTable(string a_strTableName)
        {
            if (!m_tables.ContainsKey(a_strTableName))
                throw new ArgumentException("Tabelle :" + a_strTableName + " wurde nicht gefunden.");
            m_tables.Remove(a_strTableName);
        }

        /// <summary>
        /// removes a table from the turboDataSet by its index.
        /// </summary>
        /// <param name="a_nIndex">The index of the table to remove [0; getTableCount].</param>
        public void removeTable(int a_nIndex)
        {
            m_tables.RemoveAt(a_nIndex);
        }

        /// <summary>
        /// Adds a table to the turboDataSet.
        /// </summary>
        /// <param name="a_Table">The table to be added to the set.</param>
        public void addTable(CTurboDataTable a_Table)
        {
            m_tables.Add(a_Table.name, a_Table);
        }

        /// <summary>
        /// Adds a table to the turboDataSet and changes the name.
        /// </summary>
        /// <param name="a_Table">The table to be added.</param>
        /// <param name="a_strNewName">The new name of that table.</param>
        public void addTable(CTurboDataTable a_Table, string a_strNewName)
        {
            a_Table.nameInternal = a_strNewName;
            m_tables.Add(a_Table.name, a_Table);
        }

        /// <summary>
        /// Serializes the TurboDataSet into a UTF-8 xml/tdst-file.
        /// </summary>
        /// <param name="a_strFilename">Output filename.</param>
        public void saveXml(string a_strFilename)
        {
            XmlDocument doc = new XmlDocument();
            generateDoc(doc);
            doc.Save(a_strFilename);
            doc = null;

            GC.Collect();
        }

        /// <summary>
        /// Serializes the TurboDataSet into a UTF-8 xml/tdst-file.
        /// </summary>
        /// <param name="a_Stream">The output stream to append the data to.</param>
        public void saveXml(System.IO.Stream a_Stream)
        {
            Encoding SpecialUTF8 = new UTF8Encoding(false);
            TextWriter tw = new StreamWriter( a_Stream, SpecialUTF8);
            saveXml(tw);
            tw.Close();
        }

        /// <summary>
        /// Serializes the TurboDataSet into a UTF-8 xml/tdst-file.
        /// </summary>
        /// <param name="a_TextWriter">The TextWriter.</param>
        public void saveXml(System.IO.TextWriter a_TextWriter)
        {
            XmlDocument doc = new XmlDocument();
            generateDoc(doc);
            doc.Save(a_TextWriter);
            doc = null;
            GC.Collect();
        }

        /// <summary>
        /// Serializes the TurboDataSet into a simple streamable binary format. This format can be read by simple applications with little bandwidth because no expansive conversions are used.
        /// </summary>
        /// <param name="a_strFilename">The output file.</param>
        public void writeBinary(string a_strFilename)
        {
            if (File.Exists(a_strFilename))
                File.Delete(a_strFilename);

            writeBinary(File.Create(a_strFilename, 1024 * 64));
        }

        /// <summary>
        /// Serializes the TurboDataSet into a simple streamable binary format. This format can be read by simple applications with little bandwidth because no expansive conversions are used.
        /// </summary>
        /// <param name="a_Stream">The output stream.</param>
        [ComVisible(false)]
        public void writeBinary(System.IO.Stream a_Stream)
        {
            System.IO.BinaryWriter bw = new System.IO.BinaryWriter(a_Stream);

            int nDataStart = 0;

            //-- write header -----------------------------------------------------------------------//
            {
                System.UInt32 nHeader = 0xFEFAF1B1;
                bw.Write(nHeader);
                nDataStart += 4;
                bw.Write(m_strName);
                nDataStart += stringLen(m_strName);

                //-- write table count ------------------------------------------------------------------//
                {
                    bw.Write(m_tables.Count);
                    nDataStart += 4;
                }
            }


            //-- write tables -----------------------------------------------------------------------//
            foreach (DictionaryEntry entry in m_tables)
            {
                CTurboDataTable tdt = (CTurboDataTable)entry.Value;

                //-- write table header -----------------------------------------------------------------//
                bw.Write(tdt.name);
                nDataStart += stringLen(tdt.name);

                //-- write columns ----------------------------------------------------------------------//
                bw.Write(tdt.getColumnCount());
                nDataStart += 4;
                for (int iCol = 0; iCol < tdt.getColumnCount(); ++iCol)
                {
                    bw.Write(tdt.getColumnName(iCol));
                    nDataStart += stringLen(tdt.getColumnName(iCol));
                }

                //-- write row count --------------------------------------------------------------------//
                bw.Write(tdt.getRowCount());
                nDataStart += 4;

                //-- write sort mode --------------------------------------------------------------------//
                bw.Write(tdt.sortIndex);
                nDataStart += 4;

                bw.Write(tdt.numericSort);
                nDataStart += 1;


                //-- write row data length and store position -------------------------------------------//
                bw.Write(nDataStart + 8);
                nDataStart += 4;

                bw.Write((int)0);
                nDataStart += 4;

                int nRowDataLength = 0;

                //-- write row data ---------------------------------------------------------------------//
                for (int iRow = 0; iRow < tdt.getRowCount(); ++iRow)
                {
                    for (int iCol = 0; iCol < tdt.getColumnCount(); ++iCol)
                    {
                        string strItem = tdt.getItem(iCol, iRow);
                        bw.Write(strItem);
                        nDataStart += stringLen(strItem);
                        nRowDataLength += stringLen(strItem);
                    }
                }


                //-- go back and write row data length --------------------------------------------------//
                bw.Seek(nDataStart - nRowDataLength - 4, SeekOrigin.Begin);
                bw.Write(nRowDataLength);
                bw.Seek(0, SeekOrigin.End);
            }

            bw.Close();
        }

        /// <summary>
        /// Returns the Length of a string when encoded in binary format.
        /// </summary>
        /// <param name="a_str">The text to get the length of.</param>
        /// <returns>Its length in bytes.</returns>
        [ComVisible(false)]
        private int stringLen(string a_str)
        {
            int byteSize = Encoding.UTF8.GetByteCount(a_str);
            int addon = 1;
            if (byteSize > 0x7F)
                addon++;
            if (byteSize > 0x3FFF)
                addon++;
            return byteSize + addon;
        }

        /// <summary>
        /// opens the temporary file stream and loads the table with all its rows and columns.
        /// </summary>
        /// <param name="a_table">Table to fill with data.</param>
        /// <param name="a_nRowCount">Count of Rows.</param>
        /// <param name="a_nColumnCount">Count of Columns.</param>
        [ComVisible(false)]
        internal void loadTable(CTurboDataTable a_table, int a_nRowCount, int a_nColumnCount)
        {
            int nSortIndex = a_table.sortIndex;
            int nStreamPos = (int)m_TableReadPos[a_table];

            m_tempFileStream.Seek(nStreamPos, SeekOrigin.Begin);
            MyBinaryReader reader = new MyBinaryReader(m_tempFileStream, false);
            for (int iRow = 0; iRow < a_nRowCount; ++iRow)
            {
                string[] strRowData = new string[a_nColumnCount];
                for (int iColumn = 0; iColumn < a_nColumnCount; ++iColumn)
                {
                    strRowData[iColumn] = reader.ReadString();
                    nStreamPos += stringLen(strRowData[iColumn]);
                }
                a_table.addRow(strRowData);
            }
            reader.Close();
            
            a_table.sortIndex = nSortIndex;
        }

        /// <summary>
        /// De-serializes an input stream into the TurboDataSet object in binary format. No delay load is used for this.
        /// </summary>
        /// <param name="a_strFilename">The input file.</param>
        public void readBinary(string a_strFilename)
        {
            readBinary(File.OpenRead(a_strFilename));
        }

        /// <summary>
        /// De-serializes an input stream into the TurboDataSet object in binary format. No delay load is used for this.
        /// </summary>
        /// <param name="a_Stream">The input stream.</param>
        [ComVisible(false)]
        public void readBinary(System.IO.Stream a_Stream)
        {
            readBinary(a_Stream, true);
        }

        /// <summary>
        /// De-serializes an input stream into the TurboDataSet object in binary format.
        /// </summary>
        /// <param name="a_Stream">The input stream.</param>
        /// <param name="a_bUseDelayLoad">Delay load the rows.</param>
        [ComVisible(false)]
        public void readBinary(System.IO.Stream a_Stream, bool a_bUseDelayLoad)
        {
            m_TableReadPos = new Hashtable();
            m_tables = new SortedList();

            // clean up, just to be sure
            if (m_tempFileStream != null)
                m_tempFileStream.Close();

            // get a reference to the input stream 
            m_tempFileStream = a_Stream;

            // attach a custom binary stream to the input stream
            MyBinaryReader reader = new MyBinaryReader(m_tempFileStream, false);

            //-- check header -----------------------------------------------------------------------//
            {
                System.UInt32 nHeader = reader.ReadUInt32();

                if (0xFEFAF1B1 != nHeader)
                {
                    reader.Close();
                    m_tempFileStream.Close();
                    m_tempFileStream = null;
                    throw new System.IO.FileLoadException("Invalid binary file format.");
                }
                m_strName = reader.ReadString();
            }


            //-- load tables ------------------------------------------------------------------------//
            int nTableCount = reader.ReadInt32();
            checkBinaryCount(m_tempFileStream, nTableCount, 1);
            for (int iTable = 0; iTable < nTableCount; ++iTable)
            {
                CTurboDataTable tdt = new CTurboDataTable();
                tdt.nameInternal = reader.ReadString();

                int nColumnCount = reader.ReadInt32();
                checkBinaryCount(m_tempFileStream, nColumnCount, 1);
                for (int iColumn = 0; iColumn < nColumnCount; ++iColumn)
                {
                    string strColumnName = reader.ReadString();
                    tdt.addColumn(strColumnName);
                }

                int nRowCount = reader.ReadInt32();
                checkBinaryCount(m_tempFileStream, nRowCount, nColumnCount);
                int nsortIndex = reader.ReadInt32();
                tdt.numericSort = reader.ReadBoolean();

                //-- get stream position ------------------------------------------------------------//
                int nStreamPos = reader.ReadInt32();
                checkBinaryCount(m_tempFileStream, nStreamPos, 1);
                m_TableReadPos.Add(tdt, nStreamPos);

                int nBinaryRowDataLength = reader.ReadInt32();
                checkBinaryCount(m_tempFileStream, nBinaryRowDataLength, 1);
                checkBinaryCount(m_tempFileStream, (long)nStreamPos + nBinaryRowDataLength, 1);

                if (nBinaryRowDataLength >= 128 * 64 && a_bUseDelayLoad != false)
                {
                    tdt.setDelayLoad(this);
                    tdt.addEmptyRows(nRowCount);

                    reader.Close();
                    m_tempFileStream.Seek(nBinaryRowDataLength + nStreamPos, SeekOrigin.Begin);
                    reader = new MyBinaryReader(m_tempFileStream, false);
                }
                else
                {
                    for (int iRow = 0; iRow < nRowCount; ++iRow)
                    {
                        string[] strRowData = new string[nColumnCount];
                        for (int iColumn = 0; iColumn < nColumnCount; ++iColumn)
                        {
                            strRowData[iColumn] = reader.ReadString();
                            nStreamPos += stringLen(strRowData[iColumn]);
                        }
                        tdt.addRow(strRowData);
                    }
                }
                
                m_tables.Add(tdt.name, tdt);
                tdt.sortIndex = nsortIndex;
            }
            reader.Close();

            if (a_bUseDelayLoad == false)
                m_tempFileStream = null;
        }

        /// <summary>
        /// Verifies that a count or position read from the binary format fits into the input stream.
        /// </summary>
        /// <param name="a_Stream">The input stream.</param>
        /// <param name="a_nCount">The value read from the stream.</param>
        /// <param name="a_nMinItemSize">The minimum size in bytes of one counted item.</param>
        [ComVisible(false)]
        private static void checkBinaryCount(System.IO.Stream a_Stream, long a_nCount, long a_nMinItemSize)
        {
            if (a_nCount < 0 || (a_Stream.CanSeek && a_nCount * a_nMinItemSize > a_Stream.Length))
                throw new System.IO.FileLoadException("Invalid binary file format.");
        }

        /// <summary>
        /// Rename a table object. This will also update the index to load delayed tables from:
        /// </summary>
        /// <param name="a_table">The table object, already present in this datastet, </param>
        /// <param name="a_strNewName">The new name.</param>
        public void changeTableName(CTurboDataTable a_table, string a_strNewName)
        {
            removeTable(a_table.name);

            // workaround to remove the table from the load list.
            int nOldIndex = -1;
            if (m_TableReadPos != null && m_TableReadPos.ContainsKey(a_table))
            {
                nOldIndex = (int)m_TableReadPos[a_table];
                m_TableReadPos.Remove(a_table);
            }

            a_table.nameInternal = a_strNewName;
            addTable(a_table);

            if (nOldIndex >= 0)
                m_TableReadPos.Add(a_table, nOldIndex);
        }

        /// <summary>
        /// Generates a XmlDocument for saving its data, FROM this object.
        /// </summary>
        /// <param name="a_doc">The input/output xml document.</param>
        [ComVisible(false)]
        private void generateDoc(XmlDocument a_doc)
        {
            // sort tables by their ID column, because they may be reimported differently.
            if (m_bSortIDColumns)
            {
                foreach (DictionaryEntry entry in m_tables)
                {
                    CTurboDataTable table = (CTurboDataTable)entry.Value;

                    if (table.containsColumn("ID"))
                        table.sort(table.indexOfColumn("ID"));
                }
            }

            if (m_strName == "")
                m_strName = "Saved_" + DateTime.Now.ToString("r");

            string strTurboDataSetName = XmlConvert.EncodeLocalName(m_strName);
            {
                System.Xml.XmlNode turboDataSet = a_doc.CreateElement(strTurboDataSetName);
                a_doc.AppendChild(turboDataSet);

                // add encoding info
                a_doc.PrependChild(a_doc.CreateXmlDeclaration("1.0", "UTF-8", null));

                // enumerate the TurboDataSet
                foreach (DictionaryEntry entry in m_tables)
                {
                    CTurboDataTable tdt = (CTurboDataTable)entry.Value;
                    
                    int nRowCount = tdt.getRowCount();
                    if (nRowCount== 0)
                    {
                        XmlElement dbTable = a_doc.CreateElement( XmlConvert.EncodeLocalName( tdt.name ) );                    
                        turboDataSet.AppendChild(dbTable); 
                    }

                    for (int iRow = 0; iRow < nRowCount; ++iRow)
                    {
                        XmlElement dbTable = a_doc.CreateElement( XmlConvert.EncodeLocalName( tdt.name ) );
                        turboDataSet.AppendChild(dbTable);

                        int nColumns = tdt.getColumnCount();
                        for (int iColumn = 0; iColumn < nColumns; ++iColumn)
                        {
                            string strColumnName = tdt.getColumnName(iColumn);

                            if (strColumnName != null && strColumnName != "")
                            {
                                string strContent = tdt.getItem(iColumn, iRow);

                                // don't save empty entries except the first one, since empty entries are default.
                                if (iRow > 0 && strContent == "")
                                {
                                    // test if its a free, unused field.
                                    if (iColumn != 0)
                                        continue;

                                    bool bFreeField = true;
                                    for (int i = 0; i < tdt.getColumnCount(); ++i)
                                    {
                                        string s = tdt.getItem(i, iRow);
                                        if (s != null && s != "")
                                        {
                                            bFreeField = false;
                                            break;
                                        }
                                    }
                                    // if its a free field, then write reference.
                                    if (!bFreeField)
                                        continue;
                                }
                                if (strContent == "")
                                {
                                    XmlNode dbColumn = a_doc.CreateElement(XmlConvert.EncodeLocalName(strColumnName));
                                    dbTable.AppendChild(dbColumn);
                                }
                                else
                                {
                                    XmlElement dbColumn = a_doc.CreateElement(XmlConvert.EncodeLocalName(strColumnName));
                                    dbColumn.InnerText = strContent;
                                    dbTable.AppendChild(dbColumn);
                                }
                            }
                        }
                    }
                }

                // 28-04-2008 clear old temp file stream
                if (m_tempFileStream != null)
                {
                    m_tempFileStream.Close();
                    m_tempFileStream = null;
                }
            }
        }

        /// <summary>
        /// Decodes a xml name so it can be set as data
        /// </summary>
        /// <param name="a_strCode">the coded name.</param>
        /// <returns>The plain text name.</returns>
        private static string decodeXMLName(string a_strCode)
        {
            if (a_strCode.IndexOf("_x") < 0)
                return a_strCode;

            m_sb.Length = 0;
            m_sb.Capacity = a_strCode.Length;
            int nPos = 0;

            for (; ; )
            {
                // get _x{0000}_ code
                int end = a_strCode.IndexOf("_x", nPos);
                if (end < 0)
                {
                    m_sb.Append(a_strCode.Substring(nPos));
                    break;
                }

                if ((a_strCode.Length - end) < 7)
                {
                    m_sb.Append(a_strCode.Substring(nPos, end - nPos + 1));
                    nPos += end - nPos + 1;
                    continue;
                }

                if (a_strCode[end + 6] != '_')
                {
                    m_sb.Append(a_strCode.Substring(nPos, end - nPos + 1));
                    nPos += end - nPos + 1;
                    continue;
                }

                int nCodeValue;
                try
                {
                    nCodeValue = Convert.ToUInt16(a_strCode.Substring(end + 2, 4), 16);
                }
                catch
                {
                    m_sb.Append(a_strCode.Substring(nPos, end - nPos + 1));
                    nPos += end - nPos + 1;
                    continue;
                }

                m_sb.Append(a_strCode.Substring(nPos, end - nPos));
                char ch = Convert.ToChar(nCodeValue);

                nPos += end - nPos + 7;
                m_sb.Append(ch);
            }

            return m_sb.ToString();
        }

        /// <summary>
        /// Parses xml text from a reader into this object. Low level method.
        /// </summary>
        /// <param name="a_Reader">a stream reader</param>
        private void parseDoc(System.IO.TextReader a_Reader)
        {
            // clean up old stuff
            m_tables = new SortedList();

            // initialize local variables.
            string[] strRowData = null;
            CTurboDataTable tdtCurrentTable = null;
            int nCurrentColumnIndex = 0;

            // skip header
            int nReadChar;
            char readChar;
            {
                do
                {
                    nReadChar = a_Reader.Read();

                    if (nReadChar < 0)
                        throw new Exception("XML wurde nicht erkannt.");

                    readChar = (char)nReadChar;

                } while (readChar != '>');
            }

            // layered parser tags helper interface.
            CBufferedReader cbr = new CBufferedReader(a_Reader);

            int nNextReadIndex = 0,
                nParentType = 0,
                nLastOpenTagEndIndex = 0;

            bool bBreak = false;

            while (bBreak == false)
            {
                // get tag start and end points
                int nTagStartIndex = cbr.IndexOf('<', nNextReadIndex);
                if (nTagStartIndex < 0)
                    break;
                int nTagEndIndex = cbr.IndexOf('>', nTagStartIndex);
                // get tag name
                string strTag = cbr.Substring(nTagStartIndex + 1, nTagEndIndex - nTagStartIndex - 1);

                //-- parse tags -----------------------------------------------------------------------//
                // close tag --------------------------------------------------------------------------//
                if (strTag[0] == '/')
                {
                    switch (--nParentType)
                    {
                        case 2:     // parent contains row
                            {
                                string strTagName = decodeXMLName(strTag.Substring(1));
                                string strRowText = cbr.Substring( nLastOpenTagEndIndex, nTagStartIndex - nLastOpenTagEndIndex);
                                cbr.invalid(nTagStartIndex);

                                if (tdtCurrentTable.containsColumn(strTagName))
                                {
                                    nCurrentColumnIndex = tdtCurrentTable.indexOfColumn(strTagName);
                                }
                                else
                                {
                                    nCurrentColumnIndex = tdtCurrentTable.getColumnCount();
                                    tdtCurrentTable.addColumn(strTagName);
                                    string[] strNewRowArray = new string[strRowData.Length + 1];
                                    strRowData.CopyTo(strNewRowArray, 0);
                                    strRowData = strNewRowArray;
                                    if (strRowText == "\r\n    ")
                                        strRowText = "";
                                }

                                strRowData[nCurrentColumnIndex] = decodeXMLString(strRowText);
                            }
                            break;
                        case 1:     // parent starts the subtable
                            {
                                for (int iRow = 0; iRow < strRowData.Length; ++iRow)
                                {
                                    if (strRowData[iRow] == null)
                                        strRowData[iRow] = "";
                                }

                                tdtCurrentTable.addRow(strRowData);
                            }
                            break;
                        case 0:     // break loop
                            bBreak = true;
                            break;
                    }
                }
                else
                {
                    // single tag -------------------------------------------------------------------------//
                    if (strTag[strTag.Length - 1] == '/')
                    {
                        switch (nParentType)
                        {
                            case 0: // turbodataset
                                m_strName = decodeXMLName(strTag.Substring(0, strTag.Length - 1).Trim());
                                break;
                            case 1: // data (table) in dataset (child)
                                {
                                    string strWorkTableName = decodeXMLName(decodeXMLName(strTag.Substring(0, strTag.Length - 1).Trim()));
                                    if (m_tables.ContainsKey(strWorkTableName))
                                    {
                                        tdtCurrentTable = (CTurboDataTable)m_tables[strWorkTableName];
                                    }
                                    else
                                    {
                                        tdtCurrentTable = new CTurboDataTable();
                                        tdtCurrentTable.nameInternal = strWorkTableName;
                                        m_tables.Add(strWorkTableName, tdtCurrentTable);
                                    }
                                }
                                break;
                            case 2: // data (column) in data (parent)
                                {
                                    string strColumnName = decodeXMLName(strTag.Substring(0, strTag.Length - 1).Trim());
                                    if (tdtCurrentTable.containsColumn(strColumnName))
                                    {
                                        nCurrentColumnIndex = tdtCurrentTable.indexOfColumn(strColumnName);
                                    }
                                    else
                                    {
                                        nCurrentColumnIndex = tdtCurrentTable.getColumnCount();
                                        tdtCurrentTable.addColumn(strColumnName);
                                        string[] strNewRowArray = new string[strRowData.Length + 1];
                                        strRowData.CopyTo(strNewRowArray, 0);
                                        strRowData = strNewRowArray;
                                    }
                                    strRowData[nCurrentColumnIndex] = "";
                                }
                                break;
                        }

                    }
                    else
                    {
                        // open tag ---------------------------------------------------------------------------//
                        switch (nParentType)
                        {
                            case 0: // turbodataset
                                m_strName = decodeXMLName(strTag);
                                break;
                            case 1: // data in turbodataset
                                {
                                    string strWorkTableName = decodeXMLName(decodeXMLName(strTag)); // decode twice: _x005F_x0038_ becomes _x0038_, then 8
                                    // old tables have to be picked up, or the column references wont match
                                    if (m_tables.ContainsKey(strWorkTableName))
                                    {
                                        tdtCurrentTable = (CTurboDataTable)m_tables[strWorkTableName];
                                    }
                                    else
                                    {
                                        tdtCurrentTable = new CTurboDataTable();
                                        tdtCurrentTable.nameInternal = strWorkTableName;
                                        m_tables.Add(strWorkTableName, tdtCurrentTable);
                                    }
                                    strRowData = new string[tdtCurrentTable.getColumnCount()];
                                }
                                break;
                            case 2: // data in table
                                break;
                        }

                        ++nParentType;
                        nLastOpenTagEndIndex = nTagEndIndex + 1;
                    }
                    // end if open tags ----------------------------------------------------------------//
                }
                nNextReadIndex = nTagEndIndex + 1;
            }
            if (nParentType != 0)
                throw new Exception("Verschachtelungfehler. Nicht alle Tags wurden geschlossen!");

            a_Reader.Close();

            if (m_bSortIDColumns)
            {
                foreach (DictionaryEntry entry in m_tables)
                {
                    CTurboDataTable table = (CTurboDataTable)entry.Value;

                    if (table.containsColumn("ID"))
                        table.sort(table.indexOfColumn("ID"));
                }
            }
        }

        /// <summary>
        /// returns the real string from a xml string which contains t he appropriate weird tags.
        /// </summary>
        /// <param name="a_strXMLString">the xml string.</param>
        /// <returns>the real string.</returns>
        [ComVisible(false)]
        private string decodeXMLString(string a_strXMLString)
        {
            if (a_strXMLString.IndexOf('&') < 0)
                return a_strXMLString;

            int nPos = 0;
            string strResult = "";
            while (nPos < a_strXMLString.Length)
            {
                int start = a_strXMLString.IndexOf('&', nPos);
                if (start < 0)
                {
                    strResult += a_strXMLString.Substring(nPos);
                    break;
                }

                strResult += a_strXMLString.Substring(nPos, start - nPos);
                int end = a_strXMLString.IndexOf(';', start);

                string strTag = a_strXMLString.Substring(start, end - start);
                if (strTag == "&amp")
                    strResult += "&";
                else if (strTag == "&lt")
                    strResult += "<";
                else if (strTag == "&gt")
                    strResult += ">";
                nPos = end + 1;
            }
            return strResult;
        }

        #region Properties

        /// <summary>
        /// accessor to the count of tables. Provided for easy scriptability with C#.
        /// </summary>
        [ComVisible(false)]
        public int tableCount
        {
            get { return getTableCount(); }
        }

        // the name of this data set.
        private string m_strName = "";

        // containing tables
        private SortedList m_tables = new SortedList();

        // 28-04-2008 store for reading tables
        private Hashtable m_TableReadPos = null;
        private Stream m_tempFileStream = null;

        // windows registry key to en/disable ID sorting
        static private bool m_bSortIDColumns;
        
        // a shared string builder to speed up stings operations.
        static private StringBuilder m_sb;
        
        #endregion

        static CTurboDataSet()
        {
            m_bSortIDColumns = true;
            m_sb = new StringBuilder();

            try
            {
                // en/disable the ID sorting for TurboDatatables
                Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\\IXRIRIO AG\\TurboDataSet", false);
                if (key != null)
                {
                    int nDefaultValue = 1;
                    m_bSortIDColumns = (Int32)key.GetValue("SortIDs", nDefaultValue) != 0;
                    
                    key.Close();
                }
            }
            catch (Exception)
            {
                // do nothing and let it fail silently
            }
        }
    }
}
