using System;
using System.Collections;
using System.Runtime.InteropServices;

namespace IXRIRIO.TurboDataSet
{
    /// <summary>
    /// A table of string items: named columns and rows of strings, optionally sorted by one column.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual), Serializable]
    public class CTurboDataTable
    {
        /// <summary>
        /// Standard constructor.
        /// </summary>
        public CTurboDataTable()
        {
        }

        /// <summary>
        /// Constructor with name.
        /// </summary>
        /// <param name="a_strName">The name of the table.</param>
        public CTurboDataTable(string a_strName)
        {
            m_strName = a_strName;
        }

        /// <summary>
        /// The table name.
        /// </summary>
        public string name
        {
            get { return m_strName; }
        }

        /// <summary>
        /// Renames the table; the owning data set keeps its index up to date.
        /// </summary>
        internal string nameInternal
        {
            set { m_strName = value; }
        }

        #region Columns

        public int getColumnCount()
        {
            return m_columns.Count;
        }

        public string getColumnName(int a_nColumn)
        {
            return (string)m_columns[a_nColumn];
        }

        public void setColumnName(int a_nColumn, string a_strName)
        {
            m_columns[a_nColumn] = a_strName;
        }

        /// <summary>
        /// Appends a column; existing rows get an empty item for it.
        /// </summary>
        public void addColumn(string a_strName)
        {
            ensureLoaded();
            m_columns.Add(a_strName);
            for (int iRow = 0; iRow < m_rows.Count; ++iRow)
            {
                string[] strOld = (string[])m_rows[iRow];
                string[] strNew = new string[m_columns.Count];
                strOld.CopyTo(strNew, 0);
                strNew[strNew.Length - 1] = "";
                m_rows[iRow] = strNew;
            }
        }

        public bool containsColumn(string a_strName)
        {
            return m_columns.Contains(a_strName);
        }

        /// <returns>The column index, or -1 if there is no such column.</returns>
        public int indexOfColumn(string a_strName)
        {
            return m_columns.IndexOf(a_strName);
        }

        #endregion

        #region Rows

        public int getRowCount()
        {
            return m_rows.Count;
        }

        /// <summary>
        /// Returns the row itself: changes to the array change the table.
        /// </summary>
        public string[] getRow(int a_nRow)
        {
            ensureLoaded();
            return (string[])m_rows[a_nRow];
        }

        public string[] getRowCopy(int a_nRow)
        {
            return (string[])getRow(a_nRow).Clone();
        }

        /// <summary>
        /// Appends an empty row.
        /// </summary>
        public void addRow()
        {
            addRow(new string[0]);
        }

        public void addRow(string[] a_strRow)
        {
            insertRow(m_rows.Count, a_strRow);
        }

        public void insertRow(int a_nRow, string[] a_strRow)
        {
            ensureLoaded();
            m_rows.Insert(a_nRow, fitRow(a_strRow));
            m_nSortIndex = -1;
        }

        public void deleteRow(int a_nRow)
        {
            ensureLoaded();
            m_rows.RemoveAt(a_nRow);
        }

        /// <summary>
        /// Adds rows that the owning data set fills on first access (delay load).
        /// </summary>
        internal void addEmptyRows(int a_nCount)
        {
            for (int i = 0; i < a_nCount; ++i)
                m_rows.Add(null);
        }

        /// <summary>
        /// Makes the table load its rows from the data set when they are first accessed.
        /// </summary>
        internal void setDelayLoad(CTurboDataSet a_dataSet)
        {
            m_delayLoadSet = a_dataSet;
        }

        #endregion

        #region Items

        public string getItem(int a_nColumn, int a_nRow)
        {
            return getRow(a_nRow)[a_nColumn];
        }

        public void setItem(int a_nColumn, int a_nRow, string a_strValue)
        {
            getRow(a_nRow)[a_nColumn] = a_strValue;
            if (a_nColumn == m_nSortIndex)
                m_nSortIndex = -1;
        }

        /// <summary>
        /// Returns the first row whose item in the column equals the value.
        /// </summary>
        /// <returns>The row, or null if there is none (or no such column).</returns>
        public string[] findRow(string a_strColumn, string a_strValue)
        {
            int nColumn = indexOfColumn(a_strColumn);
            if (nColumn < 0)
                return null;
            ensureLoaded();
            foreach (string[] strRow in m_rows)
            {
                if (strRow[nColumn] == a_strValue)
                    return strRow;
            }
            return null;
        }

        #endregion

        #region Sorting

        /// <summary>
        /// Sorts the rows by a column (numerically where numericSort is set and both items are numbers).
        /// </summary>
        public void sort(int a_nColumn)
        {
            ensureLoaded();
            string[][] rows = (string[][])m_rows.ToArray(typeof(string[]));
            int[] order = new int[rows.Length];
            for (int i = 0; i < order.Length; ++i)
                order[i] = i;
            // stable: equal items keep their order
            Array.Sort(order, delegate(int a, int b)
            {
                int nResult = compareItems(rows[a][a_nColumn], rows[b][a_nColumn]);
                return nResult != 0 ? nResult : a.CompareTo(b);
            });
            for (int i = 0; i < order.Length; ++i)
                m_rows[i] = rows[order[i]];
            m_nSortIndex = a_nColumn;
        }

        private int compareItems(string a_str1, string a_str2)
        {
            if (m_bNumericSort && CNumericTest.isNumeric(a_str1) && CNumericTest.isNumeric(a_str2))
                return UInt64.Parse(a_str1).CompareTo(UInt64.Parse(a_str2));
            return String.CompareOrdinal(a_str1, a_str2);
        }

        /// <summary>
        /// The column the rows are sorted by, -1 if unsorted.
        /// </summary>
        public int sortIndex
        {
            get { return m_nSortIndex; }
            set { m_nSortIndex = value; }
        }

        /// <summary>
        /// Compare numbers by value when sorting.
        /// </summary>
        public bool numericSort
        {
            get { return m_bNumericSort; }
            set { m_bNumericSort = value; }
        }

        #endregion

        // pads or copies a row to the column count
        private string[] fitRow(string[] a_strRow)
        {
            if (a_strRow.Length == m_columns.Count)
                return a_strRow;
            string[] strRow = new string[m_columns.Count];
            for (int i = 0; i < strRow.Length; ++i)
                strRow[i] = i < a_strRow.Length ? a_strRow[i] : "";
            return strRow;
        }

        // loads delayed rows from the owning data set
        private void ensureLoaded()
        {
            if (m_delayLoadSet == null)
                return;
            CTurboDataSet dataSet = m_delayLoadSet;
            m_delayLoadSet = null;
            int nRowCount = m_rows.Count;
            m_rows.Clear();
            dataSet.loadTable(this, nRowCount, m_columns.Count);
        }

        private string m_strName = "";
        private ArrayList m_columns = new ArrayList();
        private ArrayList m_rows = new ArrayList();
        private int m_nSortIndex = -1;
        private bool m_bNumericSort = false;
        private CTurboDataSet m_delayLoadSet = null;
    }
}
