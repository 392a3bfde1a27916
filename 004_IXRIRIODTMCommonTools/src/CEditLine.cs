/*
 * Shows a list of X/Y points in an editable two-column grid with an error label above it, reading
 * the points from a flat argument array and writing them back into one. initData copies settings
 * from fixed argument slots and reads the point pairs from slot 21 on; updateGridFromPoints then
 * sorts the points by X, drops points that sit too close together and rebuilds the grid text.
 * After each finished edit or row deletion, updatePointsFromGrid parses every row and colours the
 * bad ones. Only if every row passes does it replace the point list and redraw the grid. The
 * m_bValidGraph result of that pass decides whether rows may be added or edited, and which invalid
 * flags UpdateDataFromExternalControl writes back.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using System.Globalization;
using IXRIRIO.TurboDataSet;
using IXRIRIO.MyGridControl;
using IXRIRIO.CommonTools2;
using MIDETRA.DTM.PrivateFunctions;

namespace IXRIRIO.DTMCommonTools
{
	public partial class CEditLine : System.Windows.Forms.Panel, IExternGUIControl
	{
		private CMyGridControl	m_ctrlGrid;
		private System.Windows.Forms.Label				m_ctrlErrorLabel;

		/// <summary>
		/// Holds CGraphPoint entries; after updateGridFromPoints they are in ascending X order with
		/// too-close neighbours removed.
		/// </summary>
		private System.Collections.ArrayList m_data = new ArrayList();
		private string m_strFileName;
		private string m_strXShortName;
		private string m_strUnitX;
		private string m_strYShortName;
		private string m_strUnitY;
		private string m_strFormatX;
		private string m_strFormatY;
		/// <summary>
		/// Inclusive bounds: a value equal to a bound is accepted by updatePointsFromGrid and
		/// isValidRow.
		/// </summary>
		private double m_fMinX;
		private double m_fMaxX;
		private double m_fMinY;
		private double m_fMaxY;
		/// <summary>
		/// m_nMinPoints is passed to interpolateToPointCount before writing back, and m_nMaxPoints
		/// caps the grid row count in BeforeAddRow.
		/// </summary>
		private int    m_nMinPoints;
		private int	m_nMaxPoints;
		/// <summary>
		/// Minimum gaps between neighbouring points in X and in Y, checked after sorting with a
		/// 1e-12 tolerance.
		/// </summary>
		private double m_fDeltaX;
		private double m_fDeltaY;
		/// <summary>
		/// Result of the last parse pass; false blocks adding rows and editing valid rows, and
		/// marks written-back values invalid.
		/// </summary>
		private bool   m_bValidGraph = true;
		private string m_strModule;
		
		/// <summary>
		/// Always reports false and ignores assignments.
		/// </summary>
		public bool Locked 
		{
			get {return false;}
			set {}
		}

		private void InitializeComponent()
		{
			this.m_ctrlGrid = new CMyGridControl();
			this.m_ctrlErrorLabel = new System.Windows.Forms.Label();

			// 
			// CMyGridControl
			// 
			this.m_ctrlGrid.AllowAddRow = true;
			this.m_ctrlGrid.AllowDeleteRow = true;
			this.m_ctrlGrid.AllowDragAndDrop = false;
			this.m_ctrlGrid.AllowSorting = true;
			this.m_ctrlGrid.BackColor = System.Drawing.SystemColors.Window;
			this.m_ctrlGrid.BackColor1 = System.Drawing.SystemColors.Window;
			this.m_ctrlGrid.BackColor2 = System.Drawing.SystemColors.Window;
			this.m_ctrlGrid.columnWidths = new int[0];
			this.m_ctrlGrid.copyLine = CMyGridControl.TNewLineCopyMode.none;
			this.m_ctrlGrid.dataTable = null;
			this.m_ctrlGrid.DefaultColumnWidth = 60;
			this.m_ctrlGrid.keepSelection = false;
			this.m_ctrlGrid.LeftSelectColumnWidth = 30;
			this.m_ctrlGrid.Location = new System.Drawing.Point(0, 0);
			this.m_ctrlGrid.MultiSelect = false;
			this.m_ctrlGrid.Name = "m_ctrlGrid";
			this.m_ctrlGrid.ReadOnlyColumns = 0;
			this.m_ctrlGrid.RowHeight = 20;
			this.m_ctrlGrid.SelectedRow = -1;
			this.m_ctrlGrid.SelectedRowColor = System.Drawing.SystemColors.Highlight;
			this.m_ctrlGrid.SelectedTextColor = System.Drawing.SystemColors.HighlightText;
			this.m_ctrlGrid.showLongerText = false;
			this.m_ctrlGrid.ShowRowNumber = true;
			this.m_ctrlGrid.Size = new System.Drawing.Size(180, 280);
			this.m_ctrlGrid.TabIndex = 1;
			this.m_ctrlGrid.Text = "m_ctrlGrid";
			this.m_ctrlGrid.textAlignment = new System.Windows.Forms.HorizontalAlignment[0];
			this.m_ctrlGrid.textScrollbar = false;
			this.m_ctrlGrid.wordWrap = false;
			this.m_ctrlGrid.EndEdit += new IXRIRIO.MyGridControl.CMyGridControl.EditEventHandler(this.m_ctrlGrid_EndEdit);
			this.m_ctrlGrid.DeleteRow += new IXRIRIO.MyGridControl.CMyGridControl.DeleteRowEventHandler(this.m_ctrlGrid_DeleteRow);
			this.m_ctrlGrid.BeforeAddRow += new IXRIRIO.MyGridControl.CMyGridControl.BeforeAddRowHandler(this.m_ctrlGrid_BeforeAddRow);
			this.m_ctrlGrid.BeginEdit += new IXRIRIO.MyGridControl.CMyGridControl.EditEventHandler(this.m_ctrlGrid_BeginEdit);
			this.m_ctrlGrid.BeforeDeleteRow += new IXRIRIO.MyGridControl.CMyGridControl.DeleteRowEventHandler(this.m_ctrlGrid_BeforeDeleteRow);
			// 
			// m_ctrlErrorLabel
			// 
			this.m_ctrlErrorLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.m_ctrlErrorLabel.ForeColor = System.Drawing.Color.Red;
			this.m_ctrlErrorLabel.Name = "m_ctrlErrorLabel";
			this.m_ctrlErrorLabel.Location = new System.Drawing.Point(0,280);
			this.m_ctrlErrorLabel.Size = new System.Drawing.Size(180, 40);
			this.m_ctrlErrorLabel.TabIndex = 2;
			this.m_ctrlErrorLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.m_ctrlErrorLabel.BackColor = System.Drawing.Color.White;
			// 
			// external Panel
			//
		this.Controls.Add(m_ctrlErrorLabel);
			this.Controls.Add(this.m_ctrlGrid);
			this.Size = new System.Drawing.Size(280, 320);
			this.m_ctrlErrorLabel.Dock = DockStyle.Top;
			this.m_ctrlGrid.Dock = DockStyle.Top;
		}

		/// <summary>
		/// InitializeComponent must run first because initForm and initData both use the grid and
		/// the label it creates.
		/// </summary>
		public CEditLine(IFunctionArgument[] a_args, IAppEnvironment a_appEnv)
		{
			// This call is required by the Windows Form Designer.
			InitializeComponent();

			CStaticLanguage.getRm(a_appEnv.VersionInformationName).initForm(this);			

			initData(a_args, a_appEnv);
		}

		protected override void OnResize(EventArgs eventargs) 
		{
			base.OnResize(eventargs);
		}

		/// <summary>
		/// Raised after every finished edit, even an invalid one, and on Close; listeners attach
		/// through the interface event.
		/// </summary>
		private event UpdateDataEventHandler m_updateDataEvent;

		/// <summary>
		/// Argument slots: 0 file name, 5/6 X name and unit, 8/9 Y name and unit, 10/11 formats,
		/// 12-15 ranges, 16/17 point limits, 18/19 deltas, 20 point count. Point i then sits in
		/// slots 21+2i and 22+2i, so three points fill slots 21 to 26.
		/// </summary>
		private void initData(IFunctionArgument[] a_args, IAppEnvironment a_appEnv)
		{
			m_strModule = a_appEnv.VersionInformationName;
			m_strFileName      = a_args[0].Value;
			m_strXShortName    = a_args[5].Value;
			m_strUnitX         = a_args[6].Value;
			m_strYShortName    = a_args[8].Value;
			m_strUnitY         = a_args[9].Value;
			m_strFormatX       = a_args[10].Value;
			m_strFormatY       = a_args[11].Value;
			m_fMinX            = a_args[12].DoubleValue;
			m_fMaxX            = a_args[13].DoubleValue;
			m_fMinY            = a_args[14].DoubleValue;
			m_fMaxY            = a_args[15].DoubleValue;
			m_nMinPoints       = a_args[16].IntValue;
			m_nMaxPoints       = a_args[17].IntValue;
			m_fDeltaX          = a_args[18].DoubleValue;
			m_fDeltaY          = a_args[19].DoubleValue;
			int nNumGraphPoints = a_args[20].IntValue;
			m_data.Clear();
			m_data.Capacity = nNumGraphPoints;
			for(int i=0; i<nNumGraphPoints; ++i)
			{
				m_data.Add(new CGraphPoint(a_args[21+i*2].DoubleValue, a_args[22+i*2].DoubleValue));
			}
			// Reloading resets validity, so the state left by an earlier bad edit does not block
			// the new data.
			validGraph = true;
			updateGridFromPoints();
		}

		private void updateGridFromPoints()
		{
			int i,j;
			// Exchange sort by ascending X, comparing each position with every later one.
			for(i=0; i<m_data.Count; i++)
			{
				for(j=i+1; j<m_data.Count; j++)
				{
					if ( ((CGraphPoint) m_data[i]).X > ((CGraphPoint) m_data[j]).X)
					{
						CGraphPoint test = (CGraphPoint) m_data[j];
						m_data[j] = m_data[i];
						m_data[i] = test;
					}
				}
			}
			// Each point is compared with its predecessor. If either gap is below its delta, the
			// later point is removed and k steps back, so the next point is tested against the
			// same predecessor. Example with deltaX 0.5 and deltaY 0: for X values 1.0, 1.2, 1.6,
			// the point at 1.2 is dropped, then 1.6 is kept because its gap to 1.0 is 0.6.
			for(int k=1; k<m_data.Count; ++k)
			{
				if (Math.Abs(((CGraphPoint) m_data[k-1]).X - ((CGraphPoint) m_data[k]).X) < m_fDeltaX - (1e-12) 
					|| Math.Abs(((CGraphPoint) m_data[k-1]).Y - ((CGraphPoint) m_data[k]).Y) < m_fDeltaY - (1e-12) )
				{
					m_data.RemoveAt(k);
					--k;
					m_ctrlErrorLabel.Text = CStaticLanguage.getRm(m_strModule).getString("strPointTooNear");
				}
			}

			CTurboDataTable dataTable = new CTurboDataTable();

			// add table header
			string str = m_strXShortName;
			// The header is the short name with the unit in brackets when one is given, e.g. "t"
			// and "s" give "t[s]".
			if(m_strUnitX != "")
			{
				str += "[" + m_strUnitX + "]";
			}
			dataTable.addColumn(str);

			str = m_strYShortName;
			if(m_strUnitY != "")
			{
				str += "[" + m_strUnitY + "]";
			}
			dataTable.addColumn(str);

			for(i=0; i<m_data.Count; i++)
			{
				// The cell text comes from formatting with the configured format strings, so the
				// grid shows rounded values rather than the typed text.
				dataTable.addRow(new string[] { CAnsiCFormatter.formatString(m_strFormatX, ((CGraphPoint) m_data[i]).X),
												CAnsiCFormatter.formatString(m_strFormatY, ((CGraphPoint) m_data[i]).Y)});
			}
			m_ctrlGrid.beginUpdate();
			m_ctrlGrid.dataTable = dataTable;
			m_ctrlGrid.textAlignment[0] = System.Windows.Forms.HorizontalAlignment.Right;
			m_ctrlGrid.textAlignment[1] = System.Windows.Forms.HorizontalAlignment.Right;
			m_ctrlGrid.endUpdate();
		}

		/// <summary>
		/// Builds a candidate list from the grid. Fully empty rows are skipped; a row with one
		/// empty cell is orange if the other cell is a number and red otherwise; non-numeric rows
		/// are red and out-of-range rows orange. A single flagged row makes the whole pass invalid
		/// and leaves m_data unchanged; the label keeps the message of the last flagged row.
		/// </summary>
		private void updatePointsFromGrid()
		{
			bool bValidGraph = true;

			ArrayList newPoints = new ArrayList();

			// Clearing the colours first lets rows the user has corrected lose their old marking.
			m_ctrlGrid.resetRowColorsToDefault();
			for(int i=0; i<m_ctrlGrid.dataTable.getRowCount(); i++)
			{
				try
				{
					// A comma is turned into a dot so that "1,5" parses as 1.5 under the invariant
					// culture.
					string strX = m_ctrlGrid.dataTable.getItem(0, i).Replace(",", ".").Trim();
					string strY = m_ctrlGrid.dataTable.getItem(1, i).Replace(",", ".").Trim();
					if(strX == "" && strY == "")
						continue;
					if(strX == "")
					{
						if(isNumber(strY))
						{
							m_ctrlGrid.setRowColor(i, System.Drawing.Color.Orange);
							m_ctrlErrorLabel.Text = CStaticLanguage.getRm(m_strModule).getString("strNumberMissing");
						}
						else
						{
							m_ctrlGrid.setRowColor(i, System.Drawing.Color.Red);
							m_ctrlErrorLabel.Text = CStaticLanguage.getRm(m_strModule).getString("strInvalidNumber");
						}
						bValidGraph = false;
						continue;
					}
					if(strY == "")
					{
						if(isNumber(strX))
						{
							m_ctrlErrorLabel.Text = CStaticLanguage.getRm(m_strModule).getString("strNumberMissing");
							m_ctrlGrid.setRowColor(i, System.Drawing.Color.Orange);
						}
						else
						{
							m_ctrlGrid.setRowColor(i, System.Drawing.Color.Red);
							m_ctrlErrorLabel.Text = CStaticLanguage.getRm(m_strModule).getString("strInvalidNumber");
						}
						bValidGraph = false;
						continue;
					}

					if ( !isNumber(strX) )
					{
						m_ctrlErrorLabel.Text = CStaticLanguage.getRm(m_strModule).getString("strInvalidNumber");
						m_ctrlGrid.setRowColor(i, System.Drawing.Color.Red);
						bValidGraph = false;
						continue;
					}
					if ( !isNumber(strY) )
					{
						m_ctrlErrorLabel.Text = CStaticLanguage.getRm(m_strModule).getString("strInvalidNumber");
						m_ctrlGrid.setRowColor(i, System.Drawing.Color.Red);
						bValidGraph = false;
						continue;
					}

					// isNumber is looser than double.Parse, so a parse can still fail here; the
					// catch below treats that as an invalid number.
					double fX = double.Parse(strX, NumberFormatInfo.InvariantInfo);
					double fY = double.Parse(strY, NumberFormatInfo.InvariantInfo);

					if(fX < m_fMinX || fX > m_fMaxX || fY < m_fMinY || fY > m_fMaxY)
					{
						m_ctrlErrorLabel.Text = CStaticLanguage.getRm(m_strModule).getString("strInvalidRange");
						m_ctrlGrid.setRowColor(i, System.Drawing.Color.Orange);
						bValidGraph = false;
						continue;
					}

					newPoints.Add(new CGraphPoint(fX, fY));
				} 
				catch (FormatException)
				{
					m_ctrlErrorLabel.Text = CStaticLanguage.getRm(m_strModule).getString("strInvalidNumber");
					m_ctrlGrid.setRowColor(i, System.Drawing.Color.Red);
					bValidGraph = false;
				}
			}
			// On success, updateGridFromPoints re-sorts, thins and reformats the points, so empty
			// rows disappear and the typed text is replaced by formatted values.
			if (bValidGraph)
			{
				m_data.Clear();
				for (int i = 0; i < newPoints.Count; i++)
				{
					m_data.Add(newPoints[i]);
				}
				validGraph = true;
				updateGridFromPoints();
			}
			else
				validGraph = false;
		}

		/// <summary>
		/// Strips every minus sign, then requires at most one dot. Each part is cut to 8 characters
		/// and must pass CCommon.tryParseDouble. Example: "-12.5" gives parts "12" and "5" and is
		/// accepted; "1.2.3" has three parts and is rejected.
		/// </summary>
		private bool isNumber(string strNumber)
		{
			strNumber = strNumber.Trim();
			if(strNumber.IndexOf(".") >= 0)
			{
				string[] list = strNumber.Split(new char[] { '.' });
				if(list.Length > 2)
				{
					return false;
				}
				for(int i=0; i<list.Length; ++i)
				{
					list[i] = list[i].Replace("-", "");
					if(list[i].Length > 8)
					{
						list[i] = list[i].Substring(0, 8);
					}
		
					if(!CCommon.tryParseDouble(list[i], out double fNumber))
					{
						return false;
					}
				}
				return true;
			}

			strNumber = strNumber.Replace("-", "");

			if(!CCommon.tryParseDouble(strNumber, out double fNumber2))
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Write-only access to m_bValidGraph.
		/// </summary>
		private bool validGraph
		{
			set{m_bValidGraph = value;}
		}

		/// <summary>
		/// Clearing the label first means only messages from this pass are shown.
		/// </summary>
		private void m_ctrlGrid_EndEdit(object a_Sender, CMyGridControl.EditEventArgs a_EditEventArgs)
		{
			m_ctrlErrorLabel.Text = "";
			updatePointsFromGrid();
			if(m_updateDataEvent != null)
				m_updateDataEvent(this, System.EventArgs.Empty);
		}

		private int getValidRowCount()
		{
			CTurboDataTable dataTable = m_ctrlGrid.dataTable;
			int count = 0;
			for(int i=0; i<dataTable.getRowCount(); ++i)
			{
				if(isValidRow(i))
				{
					++count;
				}
			}
			return count;
		}

		/// <summary>
		/// Uses the same checks as updatePointsFromGrid, but only returns the verdict and changes
		/// no colours or labels.
		/// </summary>
		private bool isValidRow(int a_nRow)
		{
			CTurboDataTable dataTable = m_ctrlGrid.dataTable;
			string strX = dataTable.getItem(0, a_nRow);
			string strY = dataTable.getItem(1, a_nRow);
			if(strX == "" || strY == "")
				return false;

			// explicitly replace comma with dot, because the rounding for for
			// example 123.456 can otherwise yield 123.456e-011
			strX = strX.Replace(",", ".");
			strY = strY.Replace(",", ".");

			if(!isNumber(strX))
				return false;
			if(!isNumber(strY))
				return false;

			try
			{
				double fX = double.Parse(strX, NumberFormatInfo.InvariantInfo);
				if(fX < m_fMinX)
					return false;
				if(fX > m_fMaxX)
					return false;

				double fY = double.Parse(strY, NumberFormatInfo.InvariantInfo);
				if(fY < m_fMinY)
					return false;
				if(fY > m_fMaxY)
					return false;
			} 
			catch (FormatException)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Cancels deleting a single valid row when exactly two valid rows exist. Example: with
		/// three valid rows the deletion goes ahead; with two it is refused. Multi-row deletions
		/// are not checked.
		/// </summary>
		private void m_ctrlGrid_BeforeDeleteRow(object a_Sender, CMyGridControl.DeleteRowEventArgs a_DeleteRowEventArgs)
		{
			// if only one row will be deleted and also the last valid row
			if(a_DeleteRowEventArgs.rows.Length == 1 
				&& isValidRow(a_DeleteRowEventArgs.rows[0]) 
				&& getValidRowCount() == 2)
			{
				m_ctrlErrorLabel.Text = CStaticLanguage.getRm(m_strModule).getString("strCanNotDelete");
				a_DeleteRowEventArgs.cancel = true;
				return;
			}
		}
		
		private void m_ctrlGrid_DeleteRow(object a_Sender, CMyGridControl.DeleteRowEventArgs a_DeleteRowEventArgs)
		{
			updatePointsFromGrid();
		}

		private void m_ctrlGrid_BeforeAddRow(object a_Sender, CMyGridControl.BeforeRowAddEventArgs a_BeforeAddRowEventArgs)
		{
			// Adding rows is refused while the grid holds invalid input.
			if(!m_bValidGraph)
			{
				a_BeforeAddRowEventArgs.cancel = true;
			}
			// The limit counts every grid row, including empty or invalid ones.
			if(m_ctrlGrid.dataTable.getRowCount() == m_nMaxPoints)
			{
				m_ctrlErrorLabel.Text = CStaticLanguage.getRm(m_strModule).getString("strCanNotAdd");
				a_BeforeAddRowEventArgs.cancel = true;
			}
		}

		private void m_ctrlGrid_BeginEdit(object a_Sender, CMyGridControl.EditEventArgs a_EditEventArgs)
		{
			// While the graph is invalid, valid rows are locked against editing, so only flagged
			// rows can be changed.
			if(!m_bValidGraph)
			{
				if(isValidRow(a_EditEventArgs.row))
				{
					m_ctrlGrid.disableTextBox();
				}
			}
		}

		/// <summary>
		/// Listeners are notified before the control is hidden and disposed.
		/// </summary>
		bool IExternGUIControl.Close()
		{
			if(m_updateDataEvent != null)
				m_updateDataEvent(this, System.EventArgs.Empty);
			Visible = false;
			this.Dispose();
			return true;
		}

		Control IExternGUIControl.ExternControl
		{
			get { return this; }
		}

		void IExternGUIControl.SetLanguage(string a_strLanguage)
		{
			CStaticLanguage.getRm(m_strModule).setLanguage(a_strLanguage);
			CStaticLanguage.getRm(m_strModule).initForm(this);
		}

		/// <summary>
		/// Uses the same slot layout as initData. If there are still fewer than m_nMinPoints points
		/// after interpolateToPointCount, nothing is written. Otherwise every written slot gets its
		/// ParameterInvalid flag set or cleared from m_bValidGraph. When the graph is invalid,
		/// m_data still holds the last valid points.
		/// </summary>
		void IExternGUIControl.UpdateDataFromExternalControl(IFunctionArgument[] a_data, IAppEnvironment a_env)
		{
			interpolateToPointCount(m_nMinPoints);
			if (m_data.Count < m_nMinPoints)
				return;
			a_data[0].Value = m_strFileName;

			if (m_bValidGraph)
				a_data[0].ParameterFlags &= ~TParameterFlags.ParameterInvalid;
			else
				a_data[0].ParameterFlags |= TParameterFlags.ParameterInvalid;

			// a_data must have at least 21 + 2 × Count slots; for example, 4 points use slots 21
			// to 28.
			a_data[20].IntValue = m_data.Count;
			int idx = 21;
			for(int i=0; i<m_data.Count; ++i)
			{
				a_data[idx].DoubleValue = ((CGraphPoint) m_data[i]).X; idx++;
				a_data[idx].DoubleValue = ((CGraphPoint) m_data[i]).Y; idx++;

				if (m_bValidGraph)
				{
					a_data[idx-2].ParameterFlags &= ~TParameterFlags.ParameterInvalid;
					a_data[idx-1].ParameterFlags &= ~TParameterFlags.ParameterInvalid;
				}
				else
				{
					a_data[idx-2].ParameterFlags |= TParameterFlags.ParameterInvalid;
					a_data[idx-1].ParameterFlags |= TParameterFlags.ParameterInvalid;
				}
			}
		}

		void IExternGUIControl.UpdateDataToExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
		{
			initData(a_parameters, a_env);
		}

		event UpdateDataEventHandler IExternGUIControl.updateDataEvent
		{
			add    { m_updateDataEvent += value; }
			remove { m_updateDataEvent -= value; }
		}
	}
}
