/*
 * A Windows Forms control that draws a CTurboDataTable by hand, with a header row, a left select
 * bar, alternating or per-row background colours and one in-place text box for editing cells.
 * UpdateScrollBars sizes and places both scroll bars and computes the visible-row count, which
 * painting, paging, hit tests and drag scrolling all read. Mouse and keyboard handlers share state
 * fields for column and row resizing, row drag-and-drop, Shift/Control multi-selection and the
 * active edit cell. The edit box writes into the table on every text change and again when
 * disableTextBox ends the edit. Most setters and actions repaint unless beginUpdate has set
 * m_bUpdate, and the Before events and SortingEventArgs let the host cancel row adds, deletions
 * and sorting.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using IXRIRIO.TurboDataSet;

namespace IXRIRIO.MyGridControl
{
	public partial class CMyGridControl : UserControl
	{
		#region private Variables
		private VScrollBar     m_ctrlYScrollBar;
		private HScrollBar     m_ctrlXScrollBar;
		/// <summary>
		/// The one edit box reused for every cell; the constructor creates it through newTextBox,
		/// and Dispose releases it after the base control.
		/// </summary>
		private TextBox        m_ctrlEditTextBox=null;
		/// <summary>
		/// Runs only while a row drag is active; each tick calls checkDropScroll, which turns the
		/// timer off again once the drag has ended.
		/// </summary>
		private Timer          m_ctrlDragDropScrollTimer = new Timer();

		/// <summary>
		/// Null means OnPaint draws nothing and UpdateScrollBars hides both scroll bars and sets
		/// the visible-row count to 0.
		/// </summary>
		private CTurboDataTable m_dataTable;
		private bool            m_bMultiSelect=true;
		private Color           m_selectedColor = Color.FromArgb(255,225,255);
		private Color           m_selectedTextColor = Color.Black;
		private Color           m_backColor1 = Color.LightYellow;
		private Color           m_backColor2 = Color.FromArgb(225,225,255);
		/// <summary>
		/// Shared height of the header and every data row; y coordinates become row numbers by
		/// dividing by it, so it has to stay positive. Mouse resizing keeps it at 5 or more.
		/// </summary>
		private int             m_nRowHeight=20;
		private int             m_nDefaultColumnWidth=60;
		/// <summary>
		/// Also the x offset of the first data column, because generateColumnLeft starts the
		/// left-edge table at this width.
		/// </summary>
		private int             m_nLeftSelectColumnWidth=30;
		/// <summary>
		/// One width in pixels per table column; updatedDataTable(true) refills it with
		/// m_nDefaultColumnWidth.
		/// </summary>
		private int[]           m_nColumnWidth= new int[0];
		private bool            m_bAllowSorting=true;
		private bool            m_bAllowDragAndDrop=false;
		private bool            m_bShowRowNumber=false;
		private bool            m_bAllowAddRow=true;
		private bool            m_bAllowDeleteRow=true;
		private HorizontalAlignment[]
			                    m_textAlignment= new HorizontalAlignment[0];
		/// <summary>
		/// Columns with an index below this count cannot be edited by a click; it is also where
		/// Space/Enter start editing and where Tab wraps to on the next row.
		/// </summary>
		private int             m_nReadOnlyColumns = 0;
		private bool            m_bKeepSelection=false;
		private bool            m_bTextScrollbar=false;
		private bool            m_bShowLongerText=true;
		private bool            m_bSizeToScreen=true;
		private bool            m_bWordWrap=false;
		/// <summary>
		/// Half-width in pixels of the grip zone around a column's right edge (X) or a row boundary
		/// in the select bar (Y) that starts a resize instead of a click.
		/// </summary>
		private int             m_nSelectAreaX=5;
		private int             m_nSelectAreaY=2;
		private TNewLineCopyMode m_copyLine=TNewLineCopyMode.none;
		/// <summary>
		/// Maps each selected row number to itself; m_bMultiSelect decides whether more than one
		/// entry can exist.
		/// </summary>
		private IXRIRIO.TurboDataSet.SortedList m_nSelectetRows=new IXRIRIO.TurboDataSet.SortedList();
		/// <summary>
		/// Number of whole data rows that fit under the header, capped at the row count; recomputed
		/// by UpdateScrollBars.
		/// </summary>
		private int             m_nVisibleRowsCount=0;
		/// <summary>
		/// Holds one more entry than there are columns: entry i is the unscrolled x of column i's
		/// left edge, and the last entry is the total content width.
		/// </summary>
		private int[]           m_nColumnLeft= new int[0];
		/// <summary>
		/// Vertical padding in pixels between a row's top edge and its text.
		/// </summary>
		private int             m_nRowOffset=2;
		/// <summary>
		/// The adjusting fields hold -1 while no resize is in progress; OnMouseDown fills them and
		/// OnMouseUp resets them, and OnClick checks them to ignore the click that ends a resize.
		/// </summary>
		private int             m_nAdjustingColumnNr=-1;
		private int             m_nAdjustingStartMouseX=-1;
		private int             m_nAdjustingStartColumnWidth=-1;
		private int             m_nAdjustingStartMouseY=-1;
		private int             m_nAdjustingStartRowHeight=-1;
		/// <summary>
		/// m_nEditColumnNr is -1 whenever no cell is being edited; disableTextBox and the
		/// TextChanged handler act only while it is set.
		/// </summary>
		private int             m_nEditRowNr = -1;
		private int             m_nEditColumnNr = -1;
		/// <summary>
		/// Text shown when editing began; Escape puts it back into the box before ending the edit.
		/// </summary>
		private string          m_strEditTextBackup = "";
		/// <summary>
		/// Anchor row for arrow and page keys, updated by selectManager and selectRow.
		/// </summary>
		private int             m_nLastRow = -1;
		/// <summary>
		/// Start of a Shift range: copied from m_nLastRow when Shift goes down (0 if none) and
		/// reset to -1 by OnKeyUp once Shift is released.
		/// </summary>
		private int             m_nLastShiftRow = -1;
		/// <summary>
		/// Row pressed in the select bar and the y of that press; a drag only starts after the
		/// mouse moves more than 5 pixels vertically.
		/// </summary>
		private int             m_nDragDropRowNr = -1;
		private int             m_nDragDropMouseY = -1;
		private bool            m_bRowDragAndDrop = false;
		/// <summary>
		/// Colour overrides keyed by row index, not by row content, so every operation that
		/// reorders or replaces rows clears it.
		/// </summary>
		private Hashtable       m_RowColors = new Hashtable();
		/// <summary>
		/// While true, the many "if(!m_bUpdate) Refresh()" calls are skipped; beginUpdate and
		/// endUpdate switch it.
		/// </summary>
		private bool            m_bUpdate=false;
		#endregion

		#region Events
		public event System.EventHandler SelectedRowChanged;
		public event EditEventHandler    BeginEdit;
		public event EditEventHandler    EndEdit;
		public event System.EventHandler DataChanged;
		public event System.EventHandler RowAdd;
		public event DeleteRowEventHandler DeleteRow;
		/// <summary>
		/// Raised before deleteSelectedRows removes anything; a handler that sets cancel stops the
		/// deletion.
		/// </summary>
		public event DeleteRowEventHandler BeforeDeleteRow;
		/// <summary>
		/// Raised after the row has already been moved, with the target counted before the source
		/// was removed.
		/// </summary>
		public event DragAndDropRowEventHandler DragAndDropRow;
		/// <summary>
		/// Raised before any row is appended by a click, Tab or Enter; setting cancel suppresses
		/// the new row.
		/// </summary>
		public event BeforeAddRowHandler BeforeAddRow;
		/// <summary>
		/// Raised before a header-click sort; setting cancel leaves the table order untouched.
		/// </summary>
		public event SortingEventHandler Sorting;
		public delegate void EditEventHandler(object a_Sender, EditEventArgs a_EditEventArgs);
		public delegate void DeleteRowEventHandler(object a_Sender, DeleteRowEventArgs a_DeleteRowEventArgs);
		public delegate void DragAndDropRowEventHandler(object a_Sender, DragAndDropEventArgs a_DragAndDropEventArgs);
		public delegate void BeforeAddRowHandler(object a_Sender, BeforeRowAddEventArgs a_BeforeAddRowEventArgs);
		public delegate void SortingEventHandler(object a_Sender, SortingEventArgs a_SortingEventArgs);
		#endregion
		
		#region EventArgs-Klassen
		/// <summary>
		/// Carries the clicked column index from getMouseColumn and a cancel flag that OnClick
		/// reads after the handlers have run.
		/// </summary>
		public class SortingEventArgs : System.EventArgs
		{
			private int  m_nColumn;
			private bool m_bCancel=false;
			
			public SortingEventArgs(int a_nColumn)
			{
				m_nColumn=a_nColumn;
				m_bCancel=false;
			}
			
			public int column
			{
				get {return m_nColumn;}
			}
			
			public bool cancel
			{
				get {return m_bCancel;}
				set {m_bCancel=value;}
			}
		}
		
		/// <summary>
		/// sourceRow is the dragged row; targetRow is the drop position counted before the source
		/// is removed, where a value equal to the row count means after the last row.
		/// </summary>
		public class DragAndDropEventArgs : System.EventArgs
		{
			private int m_nRowSource;
			private int m_nRowTarget;

			public DragAndDropEventArgs(int a_nRowSource, int a_nRowTarget)
			{
				m_nRowSource = a_nRowSource;
				m_nRowTarget = a_nRowTarget;
			}

			public int sourceRow
			{
				get	{		return m_nRowSource;				}
			}

			public int targetRow
			{
				get	{		return m_nRowTarget;				}
			}
		}

		/// <summary>
		/// Only carries a cancel flag, which OnBeforeRowAdd returns to its caller.
		/// </summary>
		public class BeforeRowAddEventArgs : System.EventArgs
		{
			private bool m_bCancel=false;

			public BeforeRowAddEventArgs()
			{
			}

			public bool cancel
			{
				get {return m_bCancel;}
				set {m_bCancel=value;}
			}
		}

		/// <summary>
		/// Both events are built from getSelectedRows while the selection still holds the row
		/// numbers as they were before deletion.
		/// </summary>
		public class DeleteRowEventArgs : System.EventArgs
		{
			private int[] m_nRows;
			private bool m_bCancel=false;

			public DeleteRowEventArgs(int[] a_nRows)
			{
				m_nRows = a_nRows;
			}

			public int[] rows
			{
				get {return m_nRows;}
			}

			public bool cancel
			{
				get {return m_bCancel;}
				set {m_bCancel=value;}
			}
		}
			
		/// <summary>
		/// Gives handlers the shared edit box itself together with the cell's column and row.
		/// </summary>
		public class EditEventArgs : System.EventArgs
		{
			private TextBox m_ctrlTextBox;
			private int     m_nColumn;
			private int     m_nRow;
			
			public EditEventArgs(TextBox a_ctrlTextBox,int a_nColumn,int a_nRow)
			{
				m_ctrlTextBox=a_ctrlTextBox;
				m_nColumn=a_nColumn;
				m_nRow=a_nRow;
			}
			
			public TextBox textBox
			{
				get {return m_ctrlTextBox;}
			}
			
			public int column
			{
				get {return m_nColumn;}
			}
			
			public int row
			{
				get {return m_nRow;}
			}
		}
		#endregion

		#region general functions
		/// <summary>
		/// Double buffering and painting only in WM_PAINT avoid flicker since OnPaint redraws the
		/// whole area; Selectable and TabStop let the grid take focus so arrow keys reach
		/// OnKeyDown.
		/// </summary>
		public CMyGridControl()
		{
			InitializeComponent();
			SetStyle(ControlStyles.AllPaintingInWmPaint,true);
			SetStyle(ControlStyles.DoubleBuffer,true);
			SetStyle(ControlStyles.ResizeRedraw ,true);
			SetStyle(ControlStyles.UserMouse   ,true);
			SetStyle(ControlStyles.Selectable  ,true);
			m_nSelectAreaX=5;
			m_nSelectAreaY=2;
			this.TabStop = true;
			newTextBox();
		}

		protected override void Dispose( bool disposing )
		{
			base.Dispose(disposing);
			if(m_ctrlEditTextBox!=null)
			{
				m_ctrlEditTextBox.Dispose();
				m_ctrlEditTextBox=null;
			}
		}

		[Browsable(false)]
		public CTurboDataTable dataTable
		{
			// Ends any edit first so pending text is written to the old table, and clears row
			// colours because they are tied to old row indices.
			set
			{
				disableTextBox();
				m_dataTable=value;

				m_RowColors.Clear();
				updatedDataTable(true);
			}
			get {return m_dataTable;}
		}

		/// <summary>
		/// Repaints after clearing, unlike deselectAllInternal, which other methods call when they
		/// refresh themselves.
		/// </summary>
		public void deselectAll()
		{
			deselectAllInternal();

			if(!m_bUpdate) this.Refresh();
		}

		/// <summary>
		/// Raises SelectedRowChanged only when something was selected, so clearing an empty
		/// selection is silent.
		/// </summary>
		public void deselectAllInternal()
		{
			if(m_nSelectetRows.Count>0)
			{
				m_nSelectetRows.Clear();
				OnSelectedRowChanged(EventArgs.Empty);
			}
		}

		/// <summary>
		/// Passing false keeps the current column widths and alignments, which then must still have
		/// one entry per column; both paths reset scrolling to the top left.
		/// </summary>
		public void updatedDataTable(bool a_bNewSize)
		{
			deselectAllInternal();
			disableTextBox();

			if(m_dataTable==null)
			{
				m_ctrlYScrollBar.Value=0;
				m_ctrlXScrollBar.Value=0;
				UpdateScrollBars();
				if(!m_bUpdate) this.Refresh();
				return;
			}
			
			if(a_bNewSize)
			{
				int i;
				m_nColumnWidth=new int[m_dataTable.getColumnCount()];
				for(i=0;i<m_nColumnWidth.Length;i++)
					m_nColumnWidth[i]=m_nDefaultColumnWidth;
			
				m_textAlignment=new HorizontalAlignment[m_dataTable.getColumnCount()];
				for(i=0;i<m_textAlignment.Length;i++)
					m_textAlignment[i]=HorizontalAlignment.Left;
			}
			generateColumnLeft();

			m_ctrlYScrollBar.Value=0;
			m_ctrlXScrollBar.Value=0;

			UpdateScrollBars();
			if(!m_bUpdate) this.Refresh();
		}

		/// <summary>
		/// Running sum of widths after the select column, e.g. select width 30 and widths {60,80}
		/// give {30,90,170}; must run after any width change before painting or hit testing.
		/// </summary>
		private void generateColumnLeft()
		{
			m_nColumnLeft=new int[m_nColumnWidth.Length+1];
			m_nColumnLeft[0]=m_nLeftSelectColumnWidth;
			for(int i=1;i<m_nColumnLeft.Length;i++)
				m_nColumnLeft[i]=m_nColumnLeft[i-1]+m_nColumnWidth[i-1];
		}
		#endregion

		#region public Varibales
		/// <summary>
		/// Takes effect the next time newTextBox runs on the existing box, which happens at every
		/// showEditBox.
		/// </summary>
		[Category("Behavior")]
		public bool textScrollbar
		{
			get	{		return m_bTextScrollbar;	}
			set	{		m_bTextScrollbar=value;	}
		}
		[Category("Behavior")]
		public bool showLongerText
		{
			get	{		return m_bShowLongerText;	}
			set	
			{		
				m_bShowLongerText=value;	
				if(!m_bUpdate) this.Refresh();
			}
		}
		[Category("Behavior")]
		public bool MultiSelect
		{
			get	{ return m_bMultiSelect; }
			set	{ m_bMultiSelect=value;}
		}
		[Category("Behavior")]
		public bool keepSelection
		{
			get	{		return m_bKeepSelection; }
			set	{		m_bKeepSelection=value;}
		}
		/// <summary>
		/// Only affects painting here; the edit box copies m_bWordWrap once, when newTextBox
		/// creates it.
		/// </summary>
		[Category("Behavior")]
		public bool wordWrap
		{
			get	{		return m_bWordWrap; }
			set	
			{
				m_bWordWrap=value;
				if(!m_bUpdate) this.Refresh();
			}
		}
		/// <summary>
		/// Decides how Enter on the last row fills the new row; see selectNextTextBoxLine.
		/// </summary>
		public TNewLineCopyMode copyLine
		{
			get	{		return m_copyLine; }
			set	{		m_copyLine=value; }
		}
		[Category("Behavior")]
		public int ReadOnlyColumns
		{
			get	{ return m_nReadOnlyColumns; }
			set	{ m_nReadOnlyColumns = value; }
		}
		[Category("Behavior")]
		public bool AllowAddRow
		{
			get	{ return m_bAllowAddRow; }
			set	{ m_bAllowAddRow = value; }
		}
		[Category("Behavior")]
		public bool AllowDeleteRow
		{
			get	{ return m_bAllowDeleteRow; }
			set	{ m_bAllowDeleteRow = value; }
		}
		[Category("Behavior")]
		public bool AllowSorting
		{
			get	{ return m_bAllowSorting; }
			set	{ m_bAllowSorting = value; }
		}
		[Category("Behavior")]
		public bool ShowRowNumber
		{
			get	{ return m_bShowRowNumber; }
			set	{ m_bShowRowNumber = value; }
		}
		[Category("Behavior")]
		public bool AllowDragAndDrop
		{
			get	{ return m_bAllowDragAndDrop; }
			set	{ m_bAllowDragAndDrop = value; }
		}
		[Category("Layout")]
		public int RowHeight
		{
			get	{ return m_nRowHeight; }
			set	{ 
					m_nRowHeight = value; 
					UpdateScrollBars();
					if(!m_bUpdate) this.Refresh();
				}
		}
		/// <summary>
		/// Used only when updatedDataTable(true) rebuilds the width array, such as when a table is
		/// assigned.
		/// </summary>
		[Category("Layout")]
		public int DefaultColumnWidth
		{
			get	{ return m_nDefaultColumnWidth; }
			set	{ m_nDefaultColumnWidth = value; }
		}
		[Category("Layout")]
		public int LeftSelectColumnWidth
		{
			get { return m_nLeftSelectColumnWidth;}
			set { 
					m_nLeftSelectColumnWidth=value;
					generateColumnLeft();
					UpdateScrollBars();
					if(!m_bUpdate) this.Refresh();
				}
		}

		[Category("Appearance")]
		public Color SelectedRowColor
		{
			set	{ m_selectedColor=value;
					if(!m_bUpdate) this.Refresh();}
			get	{ return m_selectedColor; }
		}
		[Category("Appearance")]
		public Color SelectedTextColor
		{
			set	{ m_selectedTextColor=value;
					if(!m_bUpdate) this.Refresh();}
			get	{ return m_selectedTextColor; }
		}
		[Category("Appearance")]
		public Color BackColor1
		{
			set	{ m_backColor1=value;
					if(!m_bUpdate) this.Refresh();}
			get	{ return m_backColor1; }
		}
		[Category("Appearance")]
		public Color BackColor2
		{
			set	{ m_backColor2=value;
					if(!m_bUpdate) this.Refresh();}
			get	{ return m_backColor2; }
		}
		
		/// <summary>
		/// The array is stored as given, so later outside changes to it show up after the next
		/// repaint; it needs one entry per table column.
		/// </summary>
		[Browsable(false)]
		public int[] columnWidths
		{
			get { return m_nColumnWidth;}
			set { 
					m_nColumnWidth=value;
					generateColumnLeft();
					UpdateScrollBars();
					if(!m_bUpdate) this.Refresh();
				}
		}
		/// <summary>
		/// The length check compares against the current column count, so this can only be set
		/// after a table has been assigned.
		/// </summary>
		[Browsable(false)]
		public HorizontalAlignment[] textAlignment
		{
			get { return m_textAlignment; }
			set	{
					if(value.Length!=m_textAlignment.Length)
						throw new ArgumentException("Anzahl der Spalten ist nicht richtig.");
					m_textAlignment=value;
					if(!m_bUpdate) this.Refresh();
				}
		}
		#endregion

		public int getVisibleRowCount()
		{
			return m_nVisibleRowsCount;
		}

		/// <summary>
		/// Has no effect when the vertical bar is disabled, i.e. when all rows already fit.
		/// </summary>
		public void scrollTo(int a_nRow)
		{
			if(m_ctrlYScrollBar.Enabled)
			{
				m_ctrlYScrollBar.Value=Math.Min(m_ctrlYScrollBar.Maximum,a_nRow);
				UpdateScrollBars();
				if(!m_bUpdate) this.Refresh();
			}
		}

		/// <summary>
		/// The horizontal scroll value is in pixels, so the column's unscrolled left edge becomes
		/// the scroll value, capped at Maximum.
		/// </summary>
		public void scrollToColumn(int a_nColumn)
		{
			if(m_ctrlXScrollBar.Enabled)
			{
				m_ctrlXScrollBar.Value=Math.Min(m_ctrlXScrollBar.Maximum,m_nColumnLeft[a_nColumn]);
				UpdateScrollBars();
				if(!m_bUpdate) this.Refresh();
			}
		}

		public void scrollToColumn(string a_strColumn)
		{
			if(m_dataTable.containsColumn(a_strColumn))
				scrollToColumn(m_dataTable.indexOfColumn(a_strColumn));
		}

		public int getFirstVisibleRow()
		{
			if(m_ctrlYScrollBar.Enabled)
				return m_ctrlYScrollBar.Value;
			else
				return 0;
		}
		
		/// <summary>
		/// With the bar disabled the result is relative to row 0, e.g. 6 visible rows give 5.
		/// </summary>
		public int getLastVisibleRow()
		{
			if(m_ctrlYScrollBar.Enabled)
				return m_ctrlYScrollBar.Value+m_nVisibleRowsCount-1;
			else
				return m_nVisibleRowsCount-1;
		}

		/// <summary>
		/// Takes a client y: the first m_nRowHeight pixels are the header, e.g. height 20 and y 45
		/// give 45/20-1 = 1, so row scroll value + 1; returns -1 for the header or past the last
		/// row.
		/// </summary>
		public int getRowAt(int a_nY)
		{
			if(a_nY<m_nRowHeight) return -1;
			int nY=a_nY/m_nRowHeight-1;
			if(nY<0) return -1;
			nY=m_ctrlYScrollBar.Value+nY;
			if(nY>=m_dataTable.getRowCount()) return -1;
			
			return nY;
		}

		/// <summary>
		/// Height available for rows and header, without the horizontal scroll bar when it is
		/// enabled; never negative.
		/// </summary>
		private int getGridHeight()
		{
			if(m_ctrlXScrollBar.Enabled)
				return Math.Max(Height-m_ctrlXScrollBar.Height,0);
			else
				return this.Height;
		}

		private int getGridWidth()
		{
			if(m_ctrlYScrollBar.Enabled)
				return Math.Max(Width-m_ctrlYScrollBar.Width,0);
			else
				return this.Width;
		}

		/// <summary>
		/// Samples at most about 1000 rows with step 1+count/1000, e.g. 2500 rows give step 3;
		/// starts from at least 5, adds 2 pixels of margin after the largest measured cell, then
		/// caps the result at a_nMax.
		/// </summary>
		public void calcacuteFittingHeight(int a_nMin,int a_nMax)
		{
			m_nRowHeight=Math.Max(a_nMin,5);

			// The 1x1 bitmap only provides a Graphics object for MeasureString.
			Graphics graph = Graphics.FromImage(new Bitmap(1,1));
			int nPart = 1+m_dataTable.getRowCount()/1000;
			for(int i=0;i<m_dataTable.getRowCount();i+=nPart)
			{
				string[] item=m_dataTable.getRow(i);
				for(int j=0;j<item.Length;j++)
				{
					int nStrHeight=(int)graph.MeasureString(
						               item[j],this.Font).Height+3;
					if(m_nRowHeight<nStrHeight) m_nRowHeight=nStrHeight;
				}

			}
			m_nRowHeight+=2;
			if(m_nRowHeight>a_nMax) m_nRowHeight=a_nMax;
			graph.Dispose();

			UpdateScrollBars();
			if(!m_bUpdate) this.Refresh();
		}

		/// <summary>
		/// Sets m_bUpdate so each per-column call skips its own repaint, then restores the earlier
		/// value so an outer beginUpdate stays in force.
		/// </summary>
		public void calcacuteAllFittingColumnWidths(int a_nMin,int a_nMax)
		{
			bool bUpdatePrev=m_bUpdate;
			m_bUpdate=true;
			
			for(int i=0;i<m_dataTable.getColumnCount();i++)
				calcacuteFittingColumnWidth(i,a_nMin,a_nMax);

			m_bUpdate=bUpdatePrev;
			if(!m_bUpdate) this.Refresh();
		}

		[Browsable(false)]
		public int SelectedRow
		{
			// The setter does not check the row count and does not repaint for non-negative
			// values; a negative value clears the selection and repaints.
			set{
				if(value<0) 
				{
					deselectAll();
					return;
				}
				m_nSelectetRows.Clear();
				m_nSelectetRows.Add(value,value);
				OnSelectedRowChanged(System.EventArgs.Empty);
			}
			get{
				// Returns the first entry of the selection list, or -1 when nothing is selected.
				if(m_nSelectetRows.Count>0)
					return (int)m_nSelectetRows.GetByIndex(0);
				else
					return -1;
			}
		}

		/// <summary>
		/// Recomputes left edges and scroll bars at once, so the new width is used by the next hit
		/// test.
		/// </summary>
		public void setColumnWidth(int a_nColumnNr,int a_nWidth)
		{
			m_nColumnWidth[a_nColumnNr]=a_nWidth;
			generateColumnLeft();
			UpdateScrollBars();
			if(!m_bUpdate) this.Refresh();
		}

		public int getColumnWidth(int a_nColumnNr)
		{
			return m_nColumnWidth[a_nColumnNr];
		}

		public bool isRowSelected(int a_nRowNr)
		{
			return m_nSelectetRows.ContainsKey(a_nRowNr);
		}

		/// <summary>
		/// Values come in the list's enumeration order, which the offset arithmetic in
		/// deleteSelectedRows takes to be ascending.
		/// </summary>
		public int[] getSelectedRows()
		{
			int[] result=new int[m_nSelectetRows.Count];
			int i=0;
			foreach(DictionaryEntry entry in m_nSelectetRows) 
			{
				result[i]=(int)entry.Value;
				i++;
			}
			return result;
		}

		/// <summary>
		/// Ignores rows already selected and rows at or past the row count; in single-select mode
		/// it first drops the previous row. No event and no repaint.
		/// </summary>
		private void selectRowInternal(int a_nRowNr)
		{
			if(isRowSelected(a_nRowNr)) return;

			if(a_nRowNr>=m_dataTable.getRowCount()) return;

			if(!m_bMultiSelect) m_nSelectetRows.Clear();

			m_nSelectetRows.Add(a_nRowNr,a_nRowNr);
		}

		private void deselectRowInternal(int a_nRowNr)
		{
			if(!isRowSelected(a_nRowNr)) return;

			if(a_nRowNr>=m_dataTable.getRowCount()) return;

			m_nSelectetRows.Remove(a_nRowNr);
		}

		/// <summary>
		/// Also moves the keyboard anchor m_nLastRow, but raises no SelectedRowChanged, unlike
		/// selectManager.
		/// </summary>
		public void selectRow(int a_nRowNr)
		{
			selectRowInternal(a_nRowNr);
			m_nLastRow=a_nRowNr;
			if(!m_bUpdate) this.Refresh();
		}

		public void deselectRow(int a_nRowNr)
		{
			deselectRowInternal(a_nRowNr);
			if(!m_bUpdate) this.Refresh();
		}


		/// <summary>
		/// The last left-edge entry, so it includes the select column width.
		/// </summary>
		private int calculateTotalWidth()
		{
			int nWidth=m_nColumnLeft[m_nColumnLeft.Length-1];
			return nWidth;
		}

		/// <summary>
		/// The colour sticks to the row index, not the row data, which is why sorting and
		/// drag-and-drop clear all overrides.
		/// </summary>
		public void setRowColor(int a_nRow,Color a_Color)
		{
			if(m_RowColors.ContainsKey(a_nRow))
				m_RowColors[a_nRow]=a_Color;
			else
				m_RowColors.Add(a_nRow,a_Color);
			if(!m_bUpdate) this.Refresh();
		}

		/// <summary>
		/// Without an override, even rows use BackColor1 and odd rows BackColor2, matching what
		/// OnPaint draws.
		/// </summary>
		public Color getRowColor(int a_nRow)
		{
			if(m_RowColors.ContainsKey(a_nRow))
				return ((Color)m_RowColors[a_nRow]);
			else
				if(a_nRow%2==0)
					return m_backColor1;
				else
					return m_backColor2;

		}
		
		public void resetRowColorsToDefault()
		{
			m_RowColors.Clear();
			
			if(!m_bUpdate) this.Refresh();
		}
		
		/// <summary>
		/// Draws in layers: background, header captions, row backgrounds with cell text, the left
		/// select bar with row numbers and corner glyph, grid lines, raised header edges, the drop
		/// marker and the focus border. Every pen and brush made here except brushText2 and the
		/// string formats is disposed at the end.
		/// </summary>
		protected override void OnPaint(PaintEventArgs e)
		{
			if(m_dataTable==null) return;
			Graphics graph=e.Graphics;
			Pen penText=new Pen(ForeColor,1);
			Pen penBack=new Pen(SystemColors.Control,1);
			Brush brushBack1=new SolidBrush(BackColor);
			Brush brushHead =new System.Drawing.Drawing2D.LinearGradientBrush(new Point(0,0),new Point(0,m_nRowHeight),SystemColors.Control,SystemColors.ControlLight);
			Brush brushText1=new SolidBrush(ForeColor);
			Brush brushText2=new SolidBrush(SelectedTextColor);

			// Lightens a colour by 10% per channel, clamped at 255, e.g. 225 becomes 247.
			double   dblHelpFactor=1.1;
			// Vertical gradient that starts at y 0 and repeats every m_nRowHeight pixels; since
			// rows begin at multiples of the row height, each row gets the same band, lighter in
			// the middle.
			Brush brushSelectedActive=new System.Drawing.Drawing2D.LinearGradientBrush(
				                         new Point(0,0),
				                         new Point(0,m_nRowHeight),
				                         m_selectedColor,
				                         m_selectedColor);
			Color colHelp=Color.FromArgb(m_selectedColor.A,
				(int)Math.Min(m_selectedColor.R*dblHelpFactor,255),
				(int)Math.Min(m_selectedColor.G*dblHelpFactor,255),
				(int)Math.Min(m_selectedColor.B*dblHelpFactor,255));
			System.Drawing.Drawing2D.ColorBlend cb = new System.Drawing.Drawing2D.ColorBlend(3);
			cb.Colors=new Color[]{m_selectedColor,colHelp,m_selectedColor};
			cb.Positions=new float[]{0, 0.5f, 1 };
			((System.Drawing.Drawing2D.LinearGradientBrush)brushSelectedActive).InterpolationColors=cb;

			// Darker 80% version used for the selection when neither the grid nor the edit box has
			// focus, e.g. (255,225,255) becomes (204,180,204).
			Color colHelp2=Color.FromArgb(m_selectedColor.A,
				(int)(m_selectedColor.R*0.8),
				(int)(m_selectedColor.G*0.8),
				(int)(m_selectedColor.B*0.8));
			Brush brushSelectedNotActive=new System.Drawing.Drawing2D.LinearGradientBrush(
				                         new Point(0,0),
				                         new Point(0,m_nRowHeight),
				                         m_selectedColor,
				                         m_selectedColor);
			Color colHelp3=Color.FromArgb(colHelp2.A,
				(int)Math.Min(colHelp2.R*dblHelpFactor,255),
				(int)Math.Min(colHelp2.G*dblHelpFactor,255),
				(int)Math.Min(colHelp2.B*dblHelpFactor,255));
			cb = new System.Drawing.Drawing2D.ColorBlend(3);
			cb.Colors=new Color[]{colHelp2,colHelp3,colHelp2};
			cb.Positions=new float[]{0, 0.5f, 1 };
			((System.Drawing.Drawing2D.LinearGradientBrush)brushSelectedNotActive).InterpolationColors=cb;

			Brush brushBack2_1;
			Brush brushBack2_2;

			if(Enabled)
			{
				Color colHelp4=Color.FromArgb(m_backColor1.A,
					(int)Math.Min(m_backColor1.R*dblHelpFactor,255),
					(int)Math.Min(m_backColor1.G*dblHelpFactor,255),
					(int)Math.Min(m_backColor1.B*dblHelpFactor,255));
				Color colHelp5=Color.FromArgb(m_backColor2.A,
					(int)Math.Min(m_backColor2.R*dblHelpFactor,255),
					(int)Math.Min(m_backColor2.G*dblHelpFactor,255),
					(int)Math.Min(m_backColor2.B*dblHelpFactor,255));

				brushBack2_1=new System.Drawing.Drawing2D.LinearGradientBrush(
					             new Point(0,0),
					             new Point(0,m_nRowHeight),
					             m_backColor1,
					             m_backColor1);
				cb = new System.Drawing.Drawing2D.ColorBlend(3);
				cb.Colors=new Color[]{m_backColor1,colHelp4,m_backColor1};
				cb.Positions=new float[]{0, 0.5f, 1 };
				((System.Drawing.Drawing2D.LinearGradientBrush)brushBack2_1).InterpolationColors=cb;

				brushBack2_2=new System.Drawing.Drawing2D.LinearGradientBrush(
					             new Point(0,0),
					             new Point(0,m_nRowHeight),
					             m_backColor2,
					             m_backColor2);
				cb = new System.Drawing.Drawing2D.ColorBlend(3);
				cb.Colors=new Color[]{m_backColor2,colHelp5,m_backColor2};
				cb.Positions=new float[]{0, 0.5f, 1 };
				((System.Drawing.Drawing2D.LinearGradientBrush)brushBack2_2).InterpolationColors=cb;
			}
			else
			{
				// Disabled rows are drawn in grey whose level is the colour's HSL brightness
				// scaled from 0..1 to 0..255.
				int nBackColor1Height=(int)(m_backColor1.GetBrightness()*255f);
				int nBackColor2Height=(int)(m_backColor2.GetBrightness()*255f);

				brushBack2_1=new SolidBrush(Color.FromArgb(nBackColor1Height,nBackColor1Height,nBackColor1Height));
				brushBack2_2=new SolidBrush(Color.FromArgb(nBackColor2Height,nBackColor2Height,nBackColor2Height));
			}



			int nTotalWidth=calculateTotalWidth();

			/*
			 * background
			 */
			graph.FillRectangle(brushBack1,0,0,
				getGridWidth(),Height-m_ctrlXScrollBar.Height);
			graph.FillRectangle(brushHead,0,
				0,nTotalWidth,m_nRowHeight);


			StringFormat strFormat=new StringFormat(
				StringFormatFlags.NoWrap |
				StringFormatFlags.MeasureTrailingSpaces);
			strFormat.Trimming = StringTrimming.None;
			
			/*
			 * draw header
			 */
			int nCol;
			// Stops at the first column whose left edge lies past the visible width; columns
			// scrolled off to the left are still drawn and simply clipped.
			for(nCol=0;nCol<m_dataTable.getColumnCount();nCol++)
			{
				if(m_nColumnLeft[nCol]-m_ctrlXScrollBar.Value>getGridWidth()) 
					break;
				// The +1 keeps header text off the column separator line.
				RectangleF rect=new RectangleF(
					m_nColumnLeft[nCol]-m_ctrlXScrollBar.Value+1,
					m_nRowOffset,
					m_nColumnWidth[nCol]-1,m_nRowHeight);
				
				graph.DrawString(m_dataTable.getColumnName(nCol),Font,
					brushText1,rect,strFormat);

			}
			/*
			 * generate background
			 */
			int nY=m_nRowHeight;
			// Painting starts at the first visible row, the vertical scroll value, and stops at
			// the bottom of the grid or the last row.
			int nRow=m_ctrlYScrollBar.Value;
			while(nY < getGridHeight()
				&& nRow<m_dataTable.getRowCount())
			{
				if (isRowSelected(nRow)&&Enabled)
				{
					// The active selection brush is used while either the grid or its edit box has
					// focus.
					if(Focused || (m_ctrlEditTextBox!=null&&m_ctrlEditTextBox.Focused))
						graph.FillRectangle(brushSelectedActive,
							  0,nY,nTotalWidth,m_nRowHeight);
					else
						graph.FillRectangle(brushSelectedNotActive,
							  0,nY,nTotalWidth,m_nRowHeight);
				} 
					else 
				{
					if(m_RowColors.ContainsKey(nRow))
					{
						Brush b=new SolidBrush((Color)m_RowColors[nRow]);
						graph.FillRectangle(b,
							0,nY,nTotalWidth,m_nRowHeight);
						b.Dispose();
					}
					else
					if(nRow%2==0) graph.FillRectangle(brushBack2_1,
						              0,nY,nTotalWidth,m_nRowHeight);
					else          graph.FillRectangle(brushBack2_2,
						              0,nY,nTotalWidth,m_nRowHeight);
				}

				// Once word wrap is on the NoWrap flag is cleared from the shared format and stays
				// cleared for the rest of this paint.
				if(m_bWordWrap) strFormat.FormatFlags=
									strFormat.FormatFlags &
									~StringFormatFlags.NoWrap;

				for(nCol=0;nCol<m_dataTable.getColumnCount();nCol++)
				{
					// The shared format is reused for every cell, so the alignment is reset per
					// column before the column's own alignment is applied.
					strFormat.Alignment=StringAlignment.Near;
					if(m_textAlignment[nCol]==HorizontalAlignment.Center) 
						strFormat.Alignment = StringAlignment.Center;
					if(m_textAlignment[nCol]==HorizontalAlignment.Right ) 
						strFormat.Alignment = StringAlignment.Far;
					
					if(m_nColumnLeft[nCol]-m_ctrlXScrollBar.Value>getGridWidth()) 
						break;
					RectangleF rect=new RectangleF(m_nColumnLeft[nCol]+1-m_ctrlXScrollBar.Value,
						nY+m_nRowOffset,m_nColumnWidth[nCol],m_nRowHeight-2);

					string s=m_dataTable.getItem(nCol,nRow);
					// Measured without a width limit; when the text is more than 4 pixels wider
					// than the cell a red right arrow marks the cell's right edge, and when taller
					// a red down arrow marks its bottom.
					if(m_bShowLongerText) // Mehrzeiliger oder zu langer Text
					{
						SizeF size=graph.MeasureString(s,Font,Point.Empty,strFormat);
						Pen pen=new Pen(Color.Red);
						if(rect.Width<size.Width-4)
						{
							graph.DrawLine(pen,
								(int)(rect.Left+rect.Width-6),
								(int)(rect.Top+6),
								(int)(rect.Left+rect.Width-2),
								(int)(rect.Top+6));
							graph.DrawLine(pen,
								(int)(rect.Left+rect.Width-4),
								(int)(rect.Top+4),
								(int)(rect.Left+rect.Width-2),
								(int)(rect.Top+6));
							graph.DrawLine(pen,
								(int)(rect.Left+rect.Width-4),
								(int)(rect.Top+8),
								(int)(rect.Left+rect.Width-2),
								(int)(rect.Top+6));
						}
						if(rect.Height<size.Height-4)
						{
							graph.DrawLine(pen,
								(int)(rect.Left+rect.Width-4),
								(int)(rect.Bottom-2),
								(int)(rect.Left+rect.Width-4),
								(int)(rect.Bottom-6));
							graph.DrawLine(pen,
								(int)(rect.Left+rect.Width-6),
								(int)(rect.Bottom-4),
								(int)(rect.Left+rect.Width-4),
								(int)(rect.Bottom-2));
							graph.DrawLine(pen,
								(int)(rect.Left+rect.Width-2),
								(int)(rect.Bottom-4),
								(int)(rect.Left+rect.Width-4),
								(int)(rect.Bottom-2));
						}
						pen.Dispose();
					}

					if(isRowSelected(nRow)&&Enabled)
						graph.DrawString(s,Font,brushText2,rect,strFormat);
					else
						graph.DrawString(s,Font,brushText1,rect,strFormat);
				}
				nRow++;
				nY+=m_nRowHeight;
			}

			/*
			 * draw left select column
			 */
			strFormat.Alignment=StringAlignment.Near;
			
			/*
			 * draw bar
			 */
			int nBarWidth=m_nLeftSelectColumnWidth-m_ctrlXScrollBar.Value;
			// Two extra rows cover the header and the empty add row below the last row, or just
			// the header when adding rows is off.
			int nAddButtonRows=2;
			if(!m_bAllowAddRow) nAddButtonRows=1;
			if(nBarWidth>0)
			{
				// E.g. 10 rows, scroll 0, 8 visible and adding allowed give min(8+2+1, 10+2) = 11
				// rows of bar.
				int nBarHeight=m_nVisibleRowsCount+nAddButtonRows+1;
				if(nBarHeight>(m_dataTable.getRowCount()-
					           m_ctrlYScrollBar.Value+nAddButtonRows))
					nBarHeight=(m_dataTable.getRowCount()-m_ctrlYScrollBar.Value+
						nAddButtonRows);
				graph.FillRectangle(brushHead,0,0,nBarWidth,nBarHeight*m_nRowHeight);
			}
			/*
			 * draw minimize size to window
			 */
			if(nBarWidth>18 && m_nRowHeight>12)
			{
                Pen pen3=new Pen(Color.FromArgb(64,200,0,160));
				graph.DrawLine(pen3,6,              m_nRowHeight/2,nBarWidth-4,m_nRowHeight/2);
				if(m_bSizeToScreen)
				{
					graph.DrawLine(pen3,5,              m_nRowHeight/2-4,5,m_nRowHeight/2+4);
					graph.DrawLine(pen3,nBarWidth-3,    m_nRowHeight/2-4,nBarWidth-3,m_nRowHeight/2+4);
				}
				else
				{
					graph.DrawLine(pen3,13,             m_nRowHeight/2-4,13,m_nRowHeight/2+4);
					graph.DrawLine(pen3,nBarWidth-11,   m_nRowHeight/2-4,nBarWidth-11,m_nRowHeight/2+4);
				}

				graph.DrawLine(pen3,6,              m_nRowHeight/2,9,m_nRowHeight/2-3);
				graph.DrawLine(pen3,6,              m_nRowHeight/2,9,m_nRowHeight/2+3);
				graph.DrawLine(pen3,nBarWidth-4,    m_nRowHeight/2,nBarWidth-7,m_nRowHeight/2-3);
				graph.DrawLine(pen3,nBarWidth-4,    m_nRowHeight/2,nBarWidth-7,m_nRowHeight/2+3);

				graph.DrawLine(pen3,nBarWidth/2+2,  3,nBarWidth/2+2,m_nRowHeight-3);
				graph.DrawLine(pen3,nBarWidth/2-2,  2,nBarWidth/2+6,2);
				graph.DrawLine(pen3,nBarWidth/2-2,  m_nRowHeight-2,nBarWidth/2+6,m_nRowHeight-2);

				graph.DrawLine(pen3,nBarWidth/2+2,  3,nBarWidth/2-1,6);
				graph.DrawLine(pen3,nBarWidth/2+2,  3,nBarWidth/2+5,6);
				graph.DrawLine(pen3,nBarWidth/2+2,  m_nRowHeight-3,nBarWidth/2-1,m_nRowHeight-6);
				graph.DrawLine(pen3,nBarWidth/2+2,  m_nRowHeight-3,nBarWidth/2+5,m_nRowHeight-6);

				pen3.Dispose();
			}


			nY=m_nRowHeight;
			nRow=m_ctrlYScrollBar.Value;
			// Row numbers are right-aligned in the select bar and never wrap.
			StringFormat strFormat2=new StringFormat(StringFormatFlags.NoWrap);
			strFormat2.Alignment=StringAlignment.Far;
			while(nY<getGridHeight() && nRow<m_dataTable.getRowCount())
			{
				// The integer rectangle fills the selection highlight; the float one, one pixel
				// narrower, is the text box for the row number.
				Rectangle rect=new Rectangle(2-m_ctrlXScrollBar.Value,
					nY+m_nRowOffset,m_nLeftSelectColumnWidth,m_nRowHeight-2);
				RectangleF rectF=new RectangleF(2-m_ctrlXScrollBar.Value,
					nY+m_nRowOffset,m_nLeftSelectColumnWidth-1,m_nRowHeight-2);

				if (isRowSelected(nRow)&&Enabled)
				{
					if(Focused || (m_ctrlEditTextBox!=null&&m_ctrlEditTextBox.Focused))
						graph.FillRectangle(brushSelectedActive,rect);
					else
						graph.FillRectangle(brushSelectedNotActive,rect);
				}

				if(m_bShowRowNumber)
				{
					if (isRowSelected(nRow)&&Enabled)
						graph.DrawString(nRow.ToString(),Font,brushText2,rectF,
							             strFormat2);
					else
						graph.DrawString(nRow.ToString(),Font,brushText1,rectF,
							             strFormat2);
				}
				nY+=m_nRowHeight; nRow++;
			}

			// Lowest y for grid lines: the full content height with header and add row, or, when
			// that is taller than the grid, visible rows plus 2, or plus 1 when scrolled near the
			// end.
			int nBottom=(m_dataTable.getRowCount()+nAddButtonRows)*m_nRowHeight;
			if(nBottom>getGridHeight())
			{
				nBottom=m_nRowHeight*(m_nVisibleRowsCount+2);
				if(m_ctrlYScrollBar.Value>m_ctrlYScrollBar.Maximum-m_nVisibleRowsCount)
					nBottom=m_nRowHeight*(m_nVisibleRowsCount+1);
			}

			/*
			 * draw lines
			 */
			for(nCol=0;nCol<=m_dataTable.getColumnCount();nCol++)
				graph.DrawLine(penBack,m_nColumnLeft[nCol]-m_ctrlXScrollBar.Value,0,
					m_nColumnLeft[nCol]-m_ctrlXScrollBar.Value,nBottom);
			graph.DrawLine(penBack,nTotalWidth,0,nTotalWidth,nBottom);

			nY=m_nRowHeight;
			while(nY<=nBottom)
			{
				graph.DrawLine(penBack,0,nY,nTotalWidth,nY);
				nY+=m_nRowHeight;
			}

			// Fills the corner square where the two scroll bars meet.
			if (m_ctrlYScrollBar.Visible&&m_ctrlXScrollBar.Visible)
				graph.FillRectangle(brushHead, m_ctrlYScrollBar.Left,m_ctrlXScrollBar.Top,
					m_ctrlYScrollBar.Width,m_ctrlXScrollBar.Height);
			

			Pen penDark =new Pen(SystemColors.ControlDark,1);
			Pen penLight=new Pen(SystemColors.ControlLightLight,1);

			// Dark and light line pairs give the header and select bar a raised look.
			graph.DrawLine(penDark,1,m_nRowHeight,nTotalWidth,m_nRowHeight);
			nY=m_nRowHeight;
			if(nBarWidth>0)
			{
				while(nY<=nBottom)
				{
					graph.DrawLine(penDark, 1,nY,  nBarWidth,nY);
					graph.DrawLine(penLight,1,nY+1,nBarWidth,nY+1);

					graph.DrawLine(penLight,1,nY+1,1,nY+m_nRowHeight);
					nY+=m_nRowHeight;
				}
			}
			
			graph.DrawLine(penDark ,nBarWidth,1,nBarWidth,nBottom);
			graph.DrawLine(penLight,nBarWidth+1,1,nBarWidth+1,m_nRowHeight-1);

			// Same cut-off as the header loop, so no edges are drawn for columns beyond the
			// visible width.
			for(nCol=0;nCol<=m_dataTable.getColumnCount();nCol++)
			{
				if(m_nColumnLeft[nCol]-m_ctrlXScrollBar.Value>getGridWidth()) 
					break;
				graph.DrawLine(penDark, 
					m_nColumnLeft[nCol]-m_ctrlXScrollBar.Value,3,
					m_nColumnLeft[nCol]-m_ctrlXScrollBar.Value,m_nRowHeight-2);
				graph.DrawLine(penLight,
					m_nColumnLeft[nCol]-m_ctrlXScrollBar.Value+1,3,
					m_nColumnLeft[nCol]-m_ctrlXScrollBar.Value+1,m_nRowHeight-2);
			}
			
			/*
			 * row drag and drop
			 */
			if(m_bRowDragAndDrop)
			{
				// getMouseRowDrop rounds to the nearest row boundary; adding 1 skips the header
				// line, and the check keeps the marker within the rows plus the position after the
				// last row.
				int nY2=getMouseRowDrop()+1;
				if(nY2>0 && nY2<=m_dataTable.getRowCount()+1)
				{
					nY2-=m_ctrlYScrollBar.Value;
					Pen pen2=new Pen(SystemColors.ControlDark,3);
					graph.DrawLine(pen2,1,nY2*m_nRowHeight,getGridWidth(),nY2*m_nRowHeight);
					pen2.Dispose();
				}
			}
			
			/*
			 * border
			 */
			if(Focused || (m_ctrlEditTextBox!=null&&m_ctrlEditTextBox.Focused))
			{
				// A doubled border marks the grid as focused, including while its edit box has
				// focus.
				graph.DrawRectangle(penText,0,0,Width-1,Height-1);
				graph.DrawRectangle(penText,1,1,Width-3,Height-3);
			}
			else
			{
				graph.DrawRectangle(penDark,0,0,Width-1,Height-1);
			}

			penText.Dispose();
			penBack.Dispose();
			brushBack1.Dispose();
			brushHead.Dispose();
			brushText1.Dispose();
			brushSelectedActive.Dispose();
			brushSelectedNotActive.Dispose();
			brushBack2_1.Dispose();
			brushBack2_2.Dispose();
			penDark.Dispose();
			penLight.Dispose();
		}

		/// <summary>
		/// The vertical bar counts rows and the horizontal bar counts pixels, so SmallChange 100
		/// moves 100 pixels per arrow click; UpdateScrollBars replaces LargeChange, size and
		/// position later.
		/// </summary>
		private void InitializeComponent()
		{
			this.m_ctrlYScrollBar        = new VScrollBar();
			this.m_ctrlXScrollBar        = new HScrollBar();
			this.SuspendLayout();
			
			this.m_ctrlYScrollBar.Anchor=AnchorStyles.None;
			this.m_ctrlYScrollBar.LargeChange = 1;
			this.m_ctrlYScrollBar.Location = new Point(133,0);
			this.m_ctrlYScrollBar.Name="m_ctrlYScrollBar";
			this.m_ctrlYScrollBar.Size=new Size(17,136);
			this.m_ctrlYScrollBar.TabIndex=0;
			this.m_ctrlYScrollBar.ValueChanged+=new EventHandler(YScrollBar_ValueChanged);
			this.m_ctrlYScrollBar.SmallChange=1;
			
			this.m_ctrlXScrollBar.Anchor = AnchorStyles.None;
			this.m_ctrlXScrollBar.Location=new Point(0,136);
			this.m_ctrlXScrollBar.Name="m_ctrlXScrollBar";
			this.m_ctrlXScrollBar.Size=new Size(136,16);
			this.m_ctrlXScrollBar.TabIndex=1;
			this.m_ctrlXScrollBar.ValueChanged+=new EventHandler(XScrollBar_ValueChanged);
			this.m_ctrlXScrollBar.SmallChange = 100;

			m_ctrlDragDropScrollTimer.Interval=50;
			m_ctrlDragDropScrollTimer.Tick+=new EventHandler(m_ctrlDragDropScrollTimer_Tick);

			this.Controls.Add(m_ctrlXScrollBar);
			this.Controls.Add(m_ctrlYScrollBar);
			this.Controls.Add(m_ctrlEditTextBox);
			this.Name = "CMyGridControl";
			this.ResumeLayout(false);
		}
		
		/// <summary>
		/// Keeps the edit box font equal to the grid font; the box exists from the constructor
		/// onward.
		/// </summary>
		public override Font Font
		{
			get 
			{
				return base.Font;
			}
			set 
			{
				base.Font=value;
				m_ctrlEditTextBox.Font=value;
			}
		}
		
		#region private functions
		/// <summary>
		/// Creates and wires the box only once; later calls only switch its vertical scroll bar on
		/// or off according to textScrollbar.
		/// </summary>
		private void newTextBox()
		{
			if(m_ctrlEditTextBox==null)
			{
				m_ctrlEditTextBox=new CMyTextBox();

				m_ctrlEditTextBox.Visible        = false;
				m_ctrlEditTextBox.BorderStyle    = BorderStyle.None;
				m_ctrlEditTextBox.Multiline      = true;
				m_ctrlEditTextBox.Font           = this.Font;
				m_ctrlEditTextBox.LostFocus     +=new EventHandler(
					                               m_ctrlEditTextBox_LostFocus);
				m_ctrlEditTextBox.TextChanged   +=new EventHandler(
					                               m_ctrlEditTextBox_TextChanged);
				m_ctrlEditTextBox.KeyPress      +=new KeyPressEventHandler(
					                               m_ctrlEditTextBox_KeyPress);
				m_ctrlEditTextBox.KeyDown       +=new KeyEventHandler(
					                               m_ctrlEditTextBox_KeyDown);
				m_ctrlEditTextBox.MouseWheel    +=new MouseEventHandler(
					                               m_ctrlEditTextBox_MouseWheel);
				m_ctrlEditTextBox.WordWrap       =m_bWordWrap;
				m_ctrlEditTextBox.AcceptsTab     =true;
				this.Controls.Add(m_ctrlEditTextBox);
			}
			else
				if(m_bTextScrollbar)
				m_ctrlEditTextBox.ScrollBars = ScrollBars.Vertical;
			else
				m_ctrlEditTextBox.ScrollBars = ScrollBars.None;

		}

		/// <summary>
		/// Needs three passes: a first visible-row estimate from Height-25 decides the vertical
		/// bar, the grid width without that bar decides the horizontal bar, and then the visible
		/// count is recomputed from the real grid height.
		/// </summary>
		private void UpdateScrollBars()
		{
			if(m_dataTable==null)
			{
				m_ctrlYScrollBar.Visible = false;
				m_ctrlXScrollBar.Visible = false;
				m_ctrlYScrollBar.Enabled = false;
				m_ctrlXScrollBar.Enabled = false;
				m_nVisibleRowsCount = 0;
				return;
			}

			// E.g. Height 200 and row height 20 give 175/20-1 = 7 rows before the horizontal bar
			// is known.
			m_nVisibleRowsCount=Math.Min((Height-25)/m_nRowHeight-1,m_dataTable.getRowCount());

			if(m_dataTable.getRowCount()>m_nVisibleRowsCount)
			{
				// The vertical Maximum is the row count in rows, while the horizontal Maximum
				// below is the total width in pixels.
				m_ctrlYScrollBar.Maximum = m_dataTable.getRowCount();
				m_ctrlYScrollBar.Enabled = true;
				m_ctrlYScrollBar.Visible = true;
			}
			else
			{
				m_ctrlYScrollBar.Enabled     = false;
				m_ctrlYScrollBar.Visible     = false;
				m_ctrlYScrollBar.Value       = m_ctrlYScrollBar.Minimum;
			}
	
			int nTotalWidth=calculateTotalWidth();
			int nWidth=Math.Max(getGridWidth()-4,0);
			if(nTotalWidth>nWidth)
			{
				m_ctrlXScrollBar.Enabled=true;
				m_ctrlXScrollBar.Visible=true;
				m_ctrlXScrollBar.Maximum=nTotalWidth;
				// Page size for horizontal scrolling is the client width less the vertical bar.
				int nLargeWidth=Width-2;
				if(m_ctrlYScrollBar.Visible) 
				{
					nLargeWidth-=m_ctrlYScrollBar.Width;
					nLargeWidth++;
				}
				m_ctrlXScrollBar.LargeChange=Math.Max(nLargeWidth,1);
			}
			else
			{
				m_ctrlXScrollBar.Visible     = false;
				m_ctrlXScrollBar.Enabled     = false;
				m_ctrlXScrollBar.Value       = m_ctrlXScrollBar.Minimum;
			}

			m_nVisibleRowsCount=Math.Min(getGridHeight()/m_nRowHeight-1,m_dataTable.getRowCount());
			if(m_nVisibleRowsCount<0) m_nVisibleRowsCount=0;

			// Each page-click on the vertical bar scrolls by one screen of rows.
			m_ctrlYScrollBar.LargeChange=m_nVisibleRowsCount;
			// The vertical bar sits below the header row, along the right edge of the grid.
			m_ctrlYScrollBar.Height=getGridHeight()-3-m_nRowHeight;
			m_ctrlYScrollBar.Left=getGridWidth()-1;
			m_ctrlYScrollBar.Top=1+m_nRowHeight;

			m_ctrlXScrollBar.Width=getGridWidth()-3;
			m_ctrlXScrollBar.Top=getGridHeight()-2;
			m_ctrlXScrollBar.Left=2;
			// Pulls the scroll value back so the last page is full, e.g. Maximum 50, 10 visible,
			// value 45 becomes 41.
			if(m_ctrlYScrollBar.Value+m_nVisibleRowsCount
				>m_ctrlYScrollBar.Maximum)
			{
				m_ctrlYScrollBar.Value=
					Math.Max(
					m_ctrlYScrollBar.Maximum-m_nVisibleRowsCount+1,0);
			}
			if(m_ctrlXScrollBar.Value+m_ctrlXScrollBar.LargeChange>
				m_ctrlXScrollBar.Maximum)
			{
				m_ctrlXScrollBar.Value=
					Math.Max(
					m_ctrlXScrollBar.Maximum-m_ctrlXScrollBar.LargeChange+1,0);
			}
		}

		/// <summary>
		/// Ends any edit first because the edit box would stay at a now wrong position.
		/// </summary>
		protected override void OnResize(EventArgs e)
		{
			base.OnResize(e);
			disableTextBox();
			UpdateScrollBars();
			if(!m_bUpdate) this.Refresh();
		}

		/// <summary>
		/// Reads the current cursor position, not event coordinates; true only over the header
		/// right of the select bar and left of the last column's right edge.
		/// </summary>
		private bool isMouseInHeader()
		{
			if(m_dataTable==null) return false;

			Point pt=this.PointToClient(Control.MousePosition);
			int nTotalWidth=calculateTotalWidth();
			if(pt.Y<m_nRowHeight && nTotalWidth-m_ctrlXScrollBar.Value>pt.X)
			{
				int nLeftWidth=Math.Max(m_nLeftSelectColumnWidth-
					                    m_ctrlXScrollBar.Value,0);
				if(pt.X<=nLeftWidth) return false;
				return true;
			}
			return false;
		}

		/// <summary>
		/// Uses strict comparisons, so a pixel exactly on a column border, the select bar or the
		/// area right of the last column returns -1.
		/// </summary>
		private int getMouseColumn()
		{
			if(m_dataTable==null) return -1;

			Point pt=this.PointToClient(Control.MousePosition);
			for(int nCol=0;nCol<m_dataTable.getColumnCount();nCol++)
			{
				if(pt.X>m_nColumnLeft[nCol]  -m_ctrlXScrollBar.Value &&
					pt.X<m_nColumnLeft[nCol+1]-m_ctrlXScrollBar.Value)
					return nCol;
			}
			return -1;
		}

		private int getMouseInHeaderColumn()
		{
			if(!isMouseInHeader()) return -1;
			return getMouseColumn();
		}

		/// <summary>
		/// Matches when the cursor lies within m_nSelectAreaX of a column's right edge, e.g. edge
		/// 170, scroll 0 and area 5 give x 166..174.
		/// </summary>
		private int getMouseResizeColumn()
		{
			if(!isMouseInHeader()) return -1;

			Point pt=this.PointToClient(Control.MousePosition);
			for(int nCol=0;nCol<m_dataTable.getColumnCount();nCol++)
			{
				if(pt.X>m_nColumnLeft[nCol+1]-m_ctrlXScrollBar.Value-m_nSelectAreaX &&
					pt.X<m_nColumnLeft[nCol+1]-m_ctrlXScrollBar.Value+m_nSelectAreaX)
					return nCol;
			}
			return -1;
		}

		private bool isMouseInLeftSelectColumn()
		{
			if(m_dataTable==null) return false;

			Point pt=this.PointToClient(Control.MousePosition);
			int nLeftWidth=Math.Max(m_nLeftSelectColumnWidth-
				                    m_ctrlXScrollBar.Value,0);
			if(pt.Y<m_nRowHeight) return false;
			return pt.X<nLeftWidth;
		}

		/// <summary>
		/// May return numbers at or past the row count, such as the add row; callers check the
		/// range.
		/// </summary>
		private int getMouseRow()
		{
			if(m_dataTable==null) return -1;

			Point pt=this.PointToClient(Control.MousePosition);
			int nY=pt.Y/m_nRowHeight-1;
			if(nY<0) return -1;
			return m_ctrlYScrollBar.Value+nY;
		}
		
		/// <summary>
		/// Adding half a row rounds to the nearest boundary, e.g. row height 20 and y 52 give
		/// (52+10)/20-1 = 2: the lower half of visible row 1 drops before row 2.
		/// </summary>
		private int getMouseRowDrop()
		{
			Point pt=this.PointToClient(Control.MousePosition);
			int nY=(pt.Y+m_nRowHeight/2)/m_nRowHeight-1;
			if(nY<0) return -1;
			return m_ctrlYScrollBar.Value+nY;
		}
		
		/// <summary>
		/// Measures the distance to the nearest row boundary, e.g. height 20 and y 61 give 61-60 =
		/// 1, inside a 2-pixel zone; any held modifier disables it so Shift/Control clicks select
		/// instead.
		/// </summary>
		private bool isMouseResizeRow()
		{
			if(m_dataTable==null) return false;
			
			if(!isMouseInLeftSelectColumn()) return false;
			
			if(ModifierKeys!=Keys.None) return false;
			
			Point pt=this.PointToClient(Control.MousePosition);
			if(pt.Y>m_nRowHeight*(m_nVisibleRowsCount+1)) return false;
			
			int nDist=pt.Y-(pt.Y+m_nRowHeight/2)/m_nRowHeight*m_nRowHeight;
			
			return nDist<m_nSelectAreaY && nDist>-m_nSelectAreaY;
			
		}

		/// <summary>
		/// True in the header cell above the select bar, where double-clicks fit all columns.
		/// </summary>
		private bool isMouseInUpplerLeft()
		{
			if(m_dataTable==null) return false;

			Point pt=this.PointToClient(Control.MousePosition);
			int nLeftWidth=Math.Max(m_nLeftSelectColumnWidth-
				                    m_ctrlXScrollBar.Value,0);
			if(pt.X<nLeftWidth && pt.Y<m_nRowHeight)
				return true;
			else
				return false;
		}

		protected override void OnClick(EventArgs e)
		{
			// Click is raised before MouseUp clears these fields, so the click that ends a resize
			// or drag does nothing more.
			if(m_nAdjustingColumnNr!=-1) return;
			if(m_nAdjustingStartMouseY!=-1) return;
			if(m_bRowDragAndDrop) return;
			
			
			if(isMouseInHeader())
			{
				if(getMouseResizeColumn()==-1 && m_bAllowSorting) 
				{
					SortingEventArgs args=new SortingEventArgs(getMouseColumn());
					OnSorting(args);
					if(!args.cancel)
					{
						// Sorting changes row indices, so the selection and row colours are
						// dropped before DataChanged is raised.
						m_dataTable.sort(args.column);
						deselectAllInternal();
						m_RowColors.Clear();
						OnDataChanged(EventArgs.Empty);
						Refresh();
					}
				}
			}
			else if(isMouseInLeftSelectColumn())
			{
				if(isMouseResizeRow()) return;
				selectManager(getMouseRow());
			}
			else
			{
				disableTextBox();

				// With Shift or Control a click in a cell changes the selection instead of opening
				// the editor.
				if((ModifierKeys&Keys.Shift)==Keys.Shift ||
					(ModifierKeys&Keys.Control)==Keys.Control)
				{
					selectManager(getMouseRow());
					return;
				}

				int nCurrentColumnNr=getMouseColumn();
				int nNewRowNr      = getMouseRow();
				if(nCurrentColumnNr<0) return;
				// A click on the row just below the last one is the add row: it appends a row, if
				// allowed and not cancelled, and then edits it.
				if(nNewRowNr>m_dataTable.getRowCount()) return;
				if(nNewRowNr==m_dataTable.getRowCount())
				{
					if(!m_bAllowAddRow) return;
					if(OnBeforeRowAdd(new BeforeRowAddEventArgs())) return;
					m_dataTable.addRow();
					OnRowAdd(System.EventArgs.Empty);
					UpdateScrollBars();
				}
				if(nCurrentColumnNr<m_nReadOnlyColumns) return;
				// Columns with an empty name cannot be edited.
				if(m_dataTable.getColumnName(nCurrentColumnNr).Length==0) return;
				showEditBox(nCurrentColumnNr,nNewRowNr);
			}
			
		}

		public void showEditBox(string a_strColumn,int nCurrentRowNr)
		{
			showEditBox(m_dataTable.indexOfColumn(a_strColumn),nCurrentRowNr);
		}

		/// <summary>
		/// Places the edit box over the cell, scrolling horizontally or vertically to bring it into
		/// view, loads the cell text and focuses the box; the caller must have ended any earlier
		/// edit.
		/// </summary>
		public void showEditBox(int nCurrentColumnNr,int nCurrentRowNr)
		{
			newTextBox();
			m_ctrlEditTextBox.TextAlign=m_textAlignment[nCurrentColumnNr];
			m_ctrlEditTextBox.Left=m_nColumnLeft[nCurrentColumnNr]+2-
				                   m_ctrlXScrollBar.Value;
			// When the cell's left edge is scrolled off to the left, the view scrolls back so the
			// box starts at x 2.
			if(m_ctrlEditTextBox.Left<2 && 
				m_ctrlXScrollBar.Value+m_ctrlEditTextBox.Left-2>=0)
			{
				m_ctrlXScrollBar.Value+=m_ctrlEditTextBox.Left-2;
				m_ctrlEditTextBox.Left=2;
			}
			// The +1 skips the header row, e.g. row 5 with scroll 3 and height 20 gives top 20*3+2
			// = 62.
			m_ctrlEditTextBox.Top=m_nRowHeight*(nCurrentRowNr+1-m_ctrlYScrollBar.Value)+2;
			m_ctrlEditTextBox.Height=m_nRowHeight-2;
			m_ctrlEditTextBox.Width=m_nColumnWidth[nCurrentColumnNr]-2;
			// A box past the right edge scrolls the view by as much as its left margin allows and
			// is then narrowed to the grid width if it is still too wide.
			if(m_ctrlEditTextBox.Right>=getGridWidth()-2)
			{
				if(m_ctrlEditTextBox.Left>1)
				{
					int nDeltaX=Math.Min(
						m_ctrlEditTextBox.Right-getGridWidth()+2,
						m_ctrlEditTextBox.Left-2);
					m_ctrlXScrollBar.Value+=nDeltaX;
					m_ctrlEditTextBox.Left-=nDeltaX;
				}
				if(m_ctrlEditTextBox.Width>=getGridWidth()-4)
				{
					m_ctrlEditTextBox.Width=getGridWidth()-4;
				}
			}
			string strText=m_dataTable.getItem(nCurrentColumnNr,nCurrentRowNr);
			// Normalises line ends to CRLF for the multiline box, e.g. "a\nb" and "a\rb" both
			// become "a\r\nb".
			strText=strText.Replace("\r\n","\n");
			strText=strText.Replace("\r","\n");
			strText=strText.Replace("\n","\r\n");
			m_ctrlEditTextBox.Text=strText;
			m_strEditTextBackup=m_ctrlEditTextBox.Text;
			// A box running past the bottom scrolls down one row when that keeps it under the
			// header; otherwise it is shortened to fit.
			if(m_ctrlEditTextBox.Bottom>getGridHeight())
			{
				if(m_ctrlEditTextBox.Top>2*m_nRowHeight)
				{
					m_ctrlYScrollBar.Value++;
					m_ctrlEditTextBox.Top-=m_nRowHeight;
				}
				else
					m_ctrlEditTextBox.Height=getGridHeight()-m_ctrlEditTextBox.Top-1;
			}

			// Stored only after the scrolling above, because scroll changes call disableTextBox,
			// which would otherwise end this edit before it began.
			m_nEditColumnNr=nCurrentColumnNr;
			m_nEditRowNr=nCurrentRowNr;
			m_ctrlEditTextBox.Visible=true;
			
			// Detaching LostFocus during Focus keeps focus changes from ending the edit that is
			// just starting.
			m_ctrlEditTextBox.LostFocus-=new EventHandler(
				                          m_ctrlEditTextBox_LostFocus);
			m_ctrlEditTextBox.Focus();
			if(m_ctrlEditTextBox==null) return;
			m_ctrlEditTextBox.LostFocus+=new EventHandler(
				                          m_ctrlEditTextBox_LostFocus);
			m_ctrlEditTextBox.SelectAll();

			// Unless keepSelection is set, editing clears the row selection.
			if(!m_bKeepSelection) deselectAllInternal();

			OnBeginEdit(new EditEventArgs(m_ctrlEditTextBox,
				m_nEditColumnNr,m_nEditRowNr));
			
			if(!m_bUpdate) this.Refresh();
		}
		
		/// <summary>
		/// Double-clicking a row border fits row height to 16..100, a column border passes 5 and
		/// 1000 as width bounds, and the corner alternates between screen fit and content fit,
		/// flips m_bSizeToScreen for the glyph and then fits row height.
		/// </summary>
		protected override void OnDoubleClick(EventArgs e)
		{
			if(isMouseResizeRow()) 
				calcacuteFittingHeight(16,100);
			
			int nResizeColumn=getMouseResizeColumn();
			if(nResizeColumn>=0)
				calcacuteFittingColumnWidth(nResizeColumn,5,1000);
			if(isMouseInUpplerLeft())
			{
				if(m_bSizeToScreen) 
					calcacuteAllScreenFittingColumnWidths(10,1000);
				else 
					calcacuteAllFittingColumnWidths(5,1000);
				m_bSizeToScreen=!m_bSizeToScreen;
				calcacuteFittingHeight(16,100);
			}
		}

		
		protected override void OnMouseDown(MouseEventArgs e)
		{
			// Taking focus first makes later arrow keys reach this control.
			Focus(); 
			base.OnMouseDown(e);
			
			if(e.Button==System.Windows.Forms.MouseButtons.Left)
			{
				// A left press in the header on a column border starts a column resize; capturing
				// the mouse lets the drag continue outside the control.
				if(e.Y<m_nRowHeight)
				{
					disableTextBox();
					int nResizeColumn=getMouseResizeColumn();
					if(nResizeColumn>=0)
					{
						m_nAdjustingColumnNr      =nResizeColumn;
						m_nAdjustingStartMouseX   =e.X;
						m_nAdjustingStartColumnWidth=
							m_nColumnWidth[nResizeColumn];
						this.Cursor               =Cursors.SizeWE;
						Capture                   =true;
					}
				}
				else
				{
					if(isMouseResizeRow())
					{
						disableTextBox();
						m_nAdjustingStartMouseY   =e.Y;
						m_nAdjustingStartRowHeight=m_nRowHeight;
						this.Cursor               =Cursors.SizeNS;
						Capture                   =true;
					}
					else
					if(isMouseInLeftSelectColumn() && !isMouseResizeRow())
					{
						int nDragDropRowNr=getMouseRow();
						if(nDragDropRowNr<m_dataTable.getRowCount())
						{
							m_nDragDropRowNr  =nDragDropRowNr;
							m_nDragDropMouseY =e.Y;
						}
					}
				}
			}
		}

		/// <summary>
		/// With no button pressed it only sets the cursor shape; with the left button it applies
		/// the resize in progress or starts a row drag.
		/// </summary>
		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove(e);
			
			if(m_bRowDragAndDrop)
			{
				if(!m_bUpdate) this.Refresh();
			}
			
			if(e.Button==MouseButtons.None)
			{
				this.Cursor = Cursors.Default;
				if(getMouseResizeColumn()!=-1)    this.Cursor = Cursors.SizeWE;
				if(isMouseResizeRow())            this.Cursor = Cursors.SizeNS;
			}
			else if(e.Button==System.Windows.Forms.MouseButtons.Left)
			{
				if(m_nAdjustingColumnNr>=0)
				{
					// New width is the start width plus the horizontal mouse movement, e.g. 60 at
					// x 100 moved to x 70 gives 30, never below 8.
					m_nColumnWidth[m_nAdjustingColumnNr]=
						m_nAdjustingStartColumnWidth+(e.X-m_nAdjustingStartMouseX);
					if(m_nColumnWidth[m_nAdjustingColumnNr]<8)
						m_nColumnWidth[m_nAdjustingColumnNr]=8;
					generateColumnLeft();
					UpdateScrollBars();
					if(!m_bUpdate) this.Refresh();
				}
				if(m_nAdjustingStartRowHeight>0)
				{
					m_nRowHeight=m_nAdjustingStartRowHeight+
						(e.Y-m_nAdjustingStartMouseY);
					if(m_nRowHeight<5) m_nRowHeight=5;
					UpdateScrollBars();
					if(!m_bUpdate) this.Refresh();
				}
				// The drag starts only after more than 5 pixels of vertical movement, so a simple
				// click in the select bar still selects.
				if(m_nDragDropRowNr>=0 && !m_bRowDragAndDrop && m_bAllowDragAndDrop)
				{
					int nY=Math.Abs(e.Y-m_nDragDropMouseY);
					if(nY>5)
					{
						m_bRowDragAndDrop=true;
						m_ctrlDragDropScrollTimer.Enabled=true;
						if(!m_bUpdate) this.Refresh();
					}
				}
			}
		}
		private void m_ctrlDragDropScrollTimer_Tick(object sender, EventArgs e)
		{
			checkDropScroll();
		}

		/// <summary>
		/// Scrolls one row up while the cursor is on or above the first visible row and one row
		/// down within the last two visible rows; once no drag is active the timer turns itself
		/// off.
		/// </summary>
		private void checkDropScroll()
		{
			if(m_bRowDragAndDrop)
			{
				if(getMouseRow()-m_ctrlYScrollBar.Value<1) 
				{
					m_ctrlYScrollBar.Value=Math.Max(
						0,m_ctrlYScrollBar.Value-1);
					if(!m_bUpdate) this.Refresh();
				}
				if(getMouseRow()-m_ctrlYScrollBar.Value>m_nVisibleRowsCount-2) 
				{
					m_ctrlYScrollBar.Value=Math.Min(
						m_ctrlYScrollBar.Maximum,m_ctrlYScrollBar.Value+1);
					UpdateScrollBars();
				}
			}
			else
			{
				m_ctrlDragDropScrollTimer.Enabled=false;
			}
		}
		
		
		protected override void OnMouseUp(MouseEventArgs e)
		{
			base.OnMouseUp (e);
			
			// Moves the row: copies its data, deletes it and inserts the copy; a target below the
			// source is lowered by one because the deletion shifts later rows up, e.g. source 2
			// and drop 5 insert at index 4.
			if(m_bRowDragAndDrop)
			{
				int nDrop=getMouseRowDrop();
				if(nDrop!=m_nDragDropRowNr && nDrop>=0 && 
					nDrop<=m_dataTable.getRowCount())
				{
					DragAndDropEventArgs ddargs=
						new DragAndDropEventArgs(m_nDragDropRowNr,nDrop);
					string[] data=m_dataTable.getRow(m_nDragDropRowNr);
					m_dataTable.deleteRow(m_nDragDropRowNr);
					if(nDrop>m_nDragDropRowNr) nDrop--;
					m_dataTable.insertRow(nDrop,data);
					
					m_RowColors.Clear();
					// The event gets the target counted before the deletion, and row colours are
					// cleared because indices have moved.
					OnDragAndDropRow(ddargs);
				}
				deselectAllInternal();
				
				m_bRowDragAndDrop=false;
				Refresh();
			}


			if(m_nDragDropRowNr!=-1)
			{
				m_nDragDropRowNr  =-1;
				m_nDragDropMouseY =-1;
			}
			
			if(m_nAdjustingColumnNr!=-1) 
			{
				m_nAdjustingColumnNr      =-1;
				m_nAdjustingStartMouseX   =-1;
				m_nAdjustingStartColumnWidth=-1;
				Capture                   =false;
				UpdateScrollBars();
			}
			if(m_nAdjustingStartRowHeight!=-1) 
			{
				m_nAdjustingStartRowHeight=-1;
				m_nAdjustingStartMouseY   =-1;
				Capture                   =false;
				UpdateScrollBars();
			}
		}

		/// <summary>
		/// Scrolling ends the edit and hands focus back to the grid; UpdateScrollBars keeps the
		/// value within range.
		/// </summary>
		private void YScrollBar_ValueChanged(object sender, EventArgs e)
		{
			disableTextBox();
			Focus();
			UpdateScrollBars();
			if(!m_bUpdate) Invalidate();
		}

		private void XScrollBar_ValueChanged(object sender, EventArgs e)
		{
			disableTextBox();
			if(!m_bUpdate) Invalidate();
		}

		public void disableTextBox()
		{
			disableTextBox(true);
		}
		
		/// <summary>
		/// Clears m_nEditColumnNr before writing, so calls made again by setItem, focus changes or
		/// event handlers find no active edit and return at once. The LostFocus path passes false
		/// so focus is not pulled back to the grid.
		/// </summary>
		private void disableTextBox(bool a_bModifyFocus)
		{
			if(m_nEditColumnNr!=-1) 
			{
				int nIndex=m_nEditColumnNr;
				m_nEditColumnNr=-1;
				if(m_dataTable.getItem(nIndex,m_nEditRowNr)!=m_ctrlEditTextBox.Text)
				{
					m_dataTable.setItem(nIndex,m_nEditRowNr,m_ctrlEditTextBox.Text);
					OnDataChanged(EventArgs.Empty);
				}
				m_ctrlEditTextBox.Visible=false;
				if(a_bModifyFocus) Focus();
				OnEndEdit(new EditEventArgs(
					m_ctrlEditTextBox,nIndex,m_nEditRowNr));
				m_nEditRowNr      =-1;
			}

		}

		private void m_ctrlEditTextBox_LostFocus(object sender, EventArgs e)
		{
			disableTextBox(false);
		}

		/// <summary>
		/// Writes every change straight into the table, so Escape works by resetting the box text,
		/// which writes the old text back the same way.
		/// </summary>
		private void m_ctrlEditTextBox_TextChanged(object sender, EventArgs e)
		{
			if(m_nEditColumnNr!=-1)
			{
				m_dataTable.setItem(m_nEditColumnNr,m_nEditRowNr,
					m_ctrlEditTextBox.Text);
				OnDataChanged(EventArgs.Empty);
			}
		}

		/// <summary>
		/// Makes Up and Down count as input keys, so they reach OnKeyDown instead of moving focus
		/// to another control.
		/// </summary>
		protected override bool IsInputKey(Keys keyData)
		{
			if(((int)keyData & ((int)Keys.Down)) == (int)Keys.Down)
				return true;
			else
			if(((int)keyData & ((int)Keys.Up)) == (int)Keys.Up)
				return true;
			else
				return base.IsInputKey (keyData);
		}
		
		protected override void OnKeyDown (KeyEventArgs e)
		{
			base.OnKeyDown (e);
			
			// Pressing Shift fixes the range anchor at the current row, or row 0 when there is
			// none.
			if(e.KeyCode==Keys.ShiftKey) m_nLastShiftRow=m_nLastRow;
			if(e.KeyCode==Keys.ShiftKey && m_nLastShiftRow<0) m_nLastShiftRow=0;
			if(m_dataTable==null) return;
			
			// Arrow keys move one row from m_nLastRow through selectManager, so modifier keys
			// extend or toggle the selection, and scroll one row when the new row leaves the view.
			if(e.KeyCode==Keys.Down)
			{
				int nRow=m_nLastRow+1;
				nRow=Math.Min(m_dataTable.getRowCount()-1,nRow);
				selectManager(nRow);
				if(nRow>getLastVisibleRow())
				{
					m_ctrlYScrollBar.Value=Math.Min(m_ctrlYScrollBar.Maximum,
						                            m_ctrlYScrollBar.Value+1);
				}
			}
			if(e.KeyCode==Keys.Up)
			{
				int nRow=m_nLastRow-1;
				nRow=Math.Max(0,nRow);
				selectManager(nRow);
				if(nRow<m_ctrlYScrollBar.Value)
				{
					m_ctrlYScrollBar.Value=Math.Max(
						0,m_ctrlYScrollBar.Value-1);
				}
			}
			if(e.KeyCode==Keys.PageDown)
			{
				// First PageDown jumps to the last visible row, later ones move a page, e.g.
				// scroll 10, 8 visible, row 12: step 10+8-12-1 = 5 gives row 17; at 17 the step
				// becomes 7.
				int nStep=m_ctrlYScrollBar.Value+m_nVisibleRowsCount-m_nLastRow-1;
				if(nStep==0) nStep=m_nVisibleRowsCount-1;
				int nRow=m_nLastRow+nStep;
				nRow=Math.Min(m_dataTable.getRowCount()-1,nRow);
				selectManager(nRow);
				if(nRow>getLastVisibleRow())
				{
					m_ctrlYScrollBar.Value=Math.Min(m_ctrlYScrollBar.Maximum,
						                            m_ctrlYScrollBar.Value+nStep);
				}
			}
			if(e.KeyCode==Keys.PageUp)
			{
				// Same rule upward: first to the top visible row, then a page less one row.
				int nStep=m_nLastRow-m_ctrlYScrollBar.Value;
				if(nStep==0) nStep=m_nVisibleRowsCount-1;
				int nRow=m_nLastRow-nStep;
				nRow=Math.Max(0,nRow);
				selectManager(nRow);
				if(nRow<m_ctrlYScrollBar.Value)
				{
					m_ctrlYScrollBar.Value=Math.Max(
						0,m_ctrlYScrollBar.Value-nStep);
				}
			}
			if(e.KeyCode==Keys.End)
			{
				selectManager(m_dataTable.getRowCount()-1);
				m_ctrlYScrollBar.Value=m_ctrlYScrollBar.Maximum;
			}
			if(e.KeyCode==Keys.Home)
			{
				selectManager(0);
				m_ctrlYScrollBar.Value=0;
			}
			if(e.KeyCode==Keys.Delete && m_bAllowDeleteRow)
			{
				deleteSelectedRows();
			}
			// Space or Enter opens the editor in the first editable column of the selected row, or
			// of row 0 when nothing is selected.
			if(e.KeyCode==Keys.Space || e.KeyCode==Keys.Enter)
			{
				if(m_nReadOnlyColumns<m_dataTable.getColumnCount() && m_dataTable.getRowCount()>0)
				{
					if(SelectedRow<0)
						showEditBox(m_nReadOnlyColumns,0);
					else
						showEditBox(m_nReadOnlyColumns,SelectedRow);
				}
			}
			// Runs after any key so the scroll values set above are clamped.
			UpdateScrollBars();

		}

		/// <summary>
		/// Each deletion shifts later rows up, so the number of rows already deleted is subtracted,
		/// e.g. selected {2,5,7} deletes indices 2, 4 and 5; this needs the entries in ascending
		/// order.
		/// </summary>
		public void deleteSelectedRows()
		{
			int nOffset=0;
			if(m_nSelectetRows.Count==0) return;
			if(OnBeforeDeleteRow(new DeleteRowEventArgs(getSelectedRows()))) return;
			
			foreach(DictionaryEntry entry in m_nSelectetRows)
			{
				int nRow=(int)entry.Value;
				m_dataTable.deleteRow(nRow-nOffset);
				nOffset++;
			}
			// The selection still holds the original numbers here; it is cleared only afterwards
			// by deselectAll.
			OnDeleteRow(new DeleteRowEventArgs(getSelectedRows()));
			UpdateScrollBars();
			deselectAll();
		}


		protected override void OnKeyUp (KeyEventArgs e)
		{
			base.OnKeyUp (e);
			// Releasing Shift drops the range anchor, so the next Shift press takes a new one.
			if(!e.Shift) m_nLastShiftRow=-1;
		}

		/// <summary>
		/// Handling Tab and Escape keeps them from going into the multiline box as characters;
		/// Enter moves to the next line instead of adding a line break.
		/// </summary>
		private void m_ctrlEditTextBox_KeyPress(object sender, KeyPressEventArgs e)
		{
			if(e.KeyChar=='\t') 
				e.Handled=true;
			if(e.KeyChar==27) 
				e.Handled=true;
			if(e.KeyChar=='\r') 
			{
				selectNextTextBoxLine();
				e.Handled=true;
			}
		}

		/// <summary>
		/// At the last column the box stays in that column; a column with an empty name ends
		/// editing without reopening.
		/// </summary>
		private void moveEditBoxRight()
		{
			int nNewColumn=m_nEditColumnNr+1;
			int nNewRow=m_nEditRowNr;

			disableTextBox();

			if(nNewColumn==m_dataTable.getColumnCount()) 
				nNewColumn=m_dataTable.getColumnCount()-1;
			if(m_dataTable.getColumnName(nNewColumn).Length==0) return;
			
			showEditBox(nNewColumn,nNewRow);
		}

		/// <summary>
		/// Never moves into a read-only column.
		/// </summary>
		private void moveEditBoxLeft()
		{
			int nNewColumn=m_nEditColumnNr-1;
			int nNewRow=m_nEditRowNr;

			disableTextBox();

			if(nNewColumn<m_nReadOnlyColumns) nNewColumn=m_nReadOnlyColumns;
			if(nNewColumn<0) nNewColumn=0;
			if(m_dataTable.getColumnName(nNewColumn).Length==0) return;
			
			showEditBox(nNewColumn,nNewRow);
		}

		/// <summary>
		/// Stays on row 0 at the top and scrolls up one row when the target row is above the view.
		/// </summary>
		private void moveEditBoxUp()
		{
			int nNewColumn=m_nEditColumnNr;
			int nNewRow=m_nEditRowNr-1;

			disableTextBox();

			if(nNewRow<0) nNewRow=0;
			if(nNewRow<m_ctrlYScrollBar.Value) m_ctrlYScrollBar.Value--;
			
			showEditBox(nNewColumn,nNewRow);
		}

		private void moveEditBoxDown()
		{
			int nNewColumn=m_nEditColumnNr;
			int nNewRow=m_nEditRowNr+1;

			disableTextBox();

			if(nNewRow>=m_dataTable.getRowCount()) nNewRow=m_dataTable.getRowCount()-1;
			
			showEditBox(nNewColumn,nNewRow);
		}

		/// <summary>
		/// Control plus an arrow moves the edit cell; page keys go to the grid's own handler, whose
		/// selectManager call ends the edit; Tab and Shift+Tab step between cells; Escape restores
		/// the text from when editing began and ends the edit.
		/// </summary>
		private void m_ctrlEditTextBox_KeyDown(object sender, KeyEventArgs e)
		{
			if(e.Control)
			{
				if(e.KeyCode==Keys.Right) 
				{
					moveEditBoxRight();
					e.Handled=true;
				}
				if(e.KeyCode==Keys.Left) 
				{
					moveEditBoxLeft();
					e.Handled=true;
				}
				if(e.KeyCode==Keys.Up) 
				{
					moveEditBoxUp();
					e.Handled=true;
				}
				if(e.KeyCode==Keys.Down) 
				{
					moveEditBoxDown();
					e.Handled=true;
				}
			}
			if(e.KeyCode==Keys.PageDown) 
			{
				this.OnKeyDown(e);
			}
			if(e.KeyCode==Keys.PageUp) 
			{
				this.OnKeyDown(e);
			}
			if(e.KeyCode==Keys.Tab)
			{
				if(e.Shift)
				{
					selectPrevTextBox();
				}
				else
				{
					selectNextTextBox();
				}
				e.Handled=true;
			}
			if(e.KeyCode==Keys.Escape)
			{
				m_ctrlEditTextBox.Text=m_strEditTextBackup;
				disableTextBox();
				e.Handled=true;
			}
		}

		/// <summary>
		/// Scrolls by delta divided by row height, at least one row, e.g. delta 120 and height 20
		/// scroll 6 rows; a positive delta scrolls up.
		/// </summary>
		protected override void OnMouseWheel(MouseEventArgs e)
		{
			double dblValue=(double)(e.Delta)/(double)m_nRowHeight;
			if(Math.Abs(dblValue)<1) dblValue=1*Math.Sign(dblValue);
			
			m_ctrlYScrollBar.Value=Math.Min(m_ctrlYScrollBar.Maximum,
				Math.Max(0,m_ctrlYScrollBar.Value-(int)dblValue));
			if(!m_bUpdate) this.Refresh();
		}

		private void m_ctrlEditTextBox_MouseWheel(object sender, MouseEventArgs e)
		{
			this.OnMouseWheel(e);
		}

		/// <summary>
		/// Tab past the last column wraps to the first editable column of the next row; past the
		/// last row it appends a row when allowed and not cancelled, and otherwise passes focus to
		/// the next control with ProcessTabKey.
		/// </summary>
		private void selectNextTextBox()
		{
			int nNewColumn=m_nEditColumnNr+1;
			int nNewRow=m_nEditRowNr;

			disableTextBox();
			
			if(nNewColumn==m_dataTable.getColumnCount()) 
			{
				nNewColumn=m_nReadOnlyColumns;
				nNewRow++;
			}
			
			if(nNewColumn>=m_dataTable.getColumnCount())
			{
				this.ProcessTabKey(true);
				return;
			}
			
			if(m_dataTable.getColumnName(nNewColumn).Length==0)
			{
				this.ProcessTabKey(true);
				return;
			}
			
			if(nNewRow<0)
			{
				this.ProcessTabKey(true);
				return;
			}

			if(nNewRow>=m_dataTable.getRowCount())
			{
				nNewRow=m_dataTable.getRowCount();
				if(!m_bAllowAddRow) 
				{
					this.ProcessTabKey(true);
					return;
				}
				if(OnBeforeRowAdd(new BeforeRowAddEventArgs()))
				{
					this.ProcessTabKey(true);
					return;
					
				}
				m_dataTable.addRow();
				OnRowAdd(System.EventArgs.Empty);
				UpdateScrollBars();
			}
			
			showEditBox(nNewColumn,nNewRow);
		}

		/// <summary>
		/// Shift+Tab before the first editable column wraps to the last column of the previous row;
		/// before row 0 focus moves to the previous control.
		/// </summary>
		private void selectPrevTextBox()
		{
			int nNewColumn=m_nEditColumnNr-1;
			int nNewRow=m_nEditRowNr;

			disableTextBox();

			if(nNewColumn<m_nReadOnlyColumns)
			{
				nNewColumn=m_dataTable.getColumnCount()-1;
				nNewRow--;
			}
			
			if(nNewColumn<0)
			{
				this.ProcessTabKey(false);
				return;
			}
			
			if(m_dataTable.getColumnName(nNewColumn).Length==0)
			{
				this.ProcessTabKey(false);
				return;
			}
			
			if(nNewRow<0)
			{
				this.ProcessTabKey(false);
				return;
			}

			showEditBox(nNewColumn,nNewRow);
		}

		/// <summary>
		/// Enter moves down one row in the same column; on the last row it appends a row, if
		/// allowed and not cancelled, filled according to copyLine.
		/// </summary>
		private void selectNextTextBoxLine()
		{
			int nNewRow=m_nEditRowNr+1;
			int nNewColumn=m_nEditColumnNr;
			
			disableTextBox();
			
			if(nNewRow>=m_dataTable.getRowCount())
			{
				if(!m_bAllowAddRow) return;
				nNewRow=m_dataTable.getRowCount();
				if(OnBeforeRowAdd(new BeforeRowAddEventArgs())) return;
				switch(m_copyLine)
				{
					case TNewLineCopyMode.none:
						m_dataTable.addRow();
						break;
					case TNewLineCopyMode.line:
						m_dataTable.addRow((string[])(m_dataTable.getRow(
							            m_dataTable.getRowCount()-1)).Clone());
						break;
					case TNewLineCopyMode.item:
						m_dataTable.addRow();
						break;
					default:
						throw new Exception("Unbekannter copyLine Modus");
				}
				OnDataChanged(EventArgs.Empty);
				OnRowAdd(System.EventArgs.Empty);
				UpdateScrollBars();
			}

			// In item mode an empty target cell takes the value of the cell above, both for new
			// rows and for existing ones.
			if(m_copyLine==TNewLineCopyMode.item)
			{
				if(m_dataTable.getItem(nNewColumn,nNewRow)=="")
				{
					m_dataTable.setItem(nNewColumn,nNewRow,
						(m_dataTable.getItem(nNewColumn,nNewRow-1)));
					OnDataChanged(EventArgs.Empty);
				}
			}
			
			showEditBox(nNewColumn,nNewRow);
		}


		#region Events
		protected override void OnGotFocus(EventArgs e)
		{
			base.OnGotFocus(e);
			if(!m_bUpdate) this.Refresh();
		}

		protected override void OnLostFocus(EventArgs e)
		{
			base.OnLostFocus(e);
			if(!m_bUpdate) this.Refresh();
		}
		#endregion
		
		#region selection methods
		/// <summary>
		/// In multi-select mode a plain click selects one row, Control toggles a row and keeps the
		/// rest, and Shift selects from the anchor to this row, e.g. anchor 3 and row 7 select
		/// 3..7. Every call records the row, ends any edit and raises SelectedRowChanged.
		/// </summary>
		private void selectManager(int a_nRow)
		{
			if(m_dataTable==null) return;

			if(m_bMultiSelect)
			{
				if((ModifierKeys&Keys.Control)!=Keys.Control)
				{
					deselectAllInternal();
				}
				if((ModifierKeys&Keys.Shift)==Keys.Shift)
				{
					if(m_nLastShiftRow>=0)
					{
						for(int i=Math.Min(m_nLastShiftRow,a_nRow);
							i<=Math.Max(m_nLastShiftRow,a_nRow);i++)
							selectRowInternal(i);
					}
				}
				else if((ModifierKeys&Keys.Control)==Keys.Control)
				{
					if(isRowSelected(a_nRow))
					{
						deselectRowInternal(a_nRow);
					}
					else
					{
						selectRowInternal(a_nRow);
					}
				}
				else
					selectRowInternal(a_nRow);
			}
			else
			{
				deselectAllInternal();
				selectRowInternal(a_nRow);
			}

			m_nLastRow=a_nRow;
			disableTextBox();
			if(!m_bUpdate) this.Refresh();
			OnSelectedRowChanged(EventArgs.Empty);
		}
		#endregion

		/// <summary>
		/// A single flag, not a counter: the first endUpdate turns repainting back on and always
		/// refreshes.
		/// </summary>
		public void beginUpdate()
		{
			m_bUpdate=true;
		}

		public void endUpdate()
		{
			m_bUpdate=false;
			this.Refresh();
		}
		#endregion
		

		
		#region events
		protected virtual void OnSorting(SortingEventArgs e)
		{
			if(Sorting!=null) {Sorting(this, e);}
		}
		
		protected virtual void OnSelectedRowChanged(EventArgs e)
		{
			if(SelectedRowChanged!=null) {SelectedRowChanged(this, e);}
		}
		
		protected virtual void OnDataChanged(EventArgs e)
		{
			if(DataChanged!=null) {DataChanged(this, e);}
		}
		
		protected virtual void OnBeginEdit(EditEventArgs e)
		{
			if(BeginEdit!=null) {BeginEdit(this, e);}
		}
		
		protected virtual void OnEndEdit(EditEventArgs e)
		{
			if(EndEdit!=null) {EndEdit(this, e);}
		}

		/// <summary>
		/// DataChanged is raised before RowAdd, so data handlers run first.
		/// </summary>
		protected virtual void OnRowAdd(EventArgs e)
		{
			OnDataChanged(e);
			if(RowAdd!=null) {RowAdd(this, e);}
		}

		protected virtual void OnDeleteRow(DeleteRowEventArgs e)
		{
			OnDataChanged(e);
			if(DeleteRow!=null) {DeleteRow(this, e);}
		}
		
		/// <summary>
		/// Returns true when a handler cancelled the deletion.
		/// </summary>
		protected virtual bool OnBeforeDeleteRow(DeleteRowEventArgs e)
		{
			if(BeforeDeleteRow!=null) {BeforeDeleteRow(this, e);}
			return e.cancel;
		}

		/// <summary>
		/// Returns true when a handler cancelled adding the row.
		/// </summary>
		protected virtual bool OnBeforeRowAdd(BeforeRowAddEventArgs e)
		{
			if(BeforeAddRow!=null) {BeforeAddRow(this, e);}
			return e.cancel;
		}

		protected virtual void OnDragAndDropRow(DragAndDropEventArgs e)
		{
			OnDataChanged(e);
			if(DragAndDropRow!=null) {DragAndDropRow(this, e);}
		}
		#endregion

		/// <summary>
		/// Enter on the last row: none adds an empty row, line copies the whole last row, item adds
		/// an empty row and then fills the edited column from the row above.
		/// </summary>
		public enum TNewLineCopyMode {none,item,line};
	}
}
