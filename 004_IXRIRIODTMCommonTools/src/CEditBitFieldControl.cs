/*
 * Shows one check box per bit of an integer value and keeps the boxes, the stored value and the
 * parameter's range flag in step. initControl reads the bit labels and the valid combinations from
 * the arguments, builds the boxes and applies the starting value. A click or a value from outside
 * goes through applyBitCombination, which stores the value and recolours the boxes. The value
 * lives in a static table keyed by argument id plus system tag, so controls with the same key
 * share it. A value missing from the valid list sets OutOfAllowedRange on the parameter.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Runtime.CompilerServices;

using MIDETRA.DTM.PrivateFunctions;

namespace IXRIRIO.DTMCommonTools
{
	/// <summary>
	/// Summary description for CEditBitFieldControl.
	/// </summary>
	public class CEditBitFieldControl : Panel, IExternGUIControl
	{
		#region Private Fields
		
		private const int ROW_WIDTH = 280;
		private const int ROW_HEIGHT = 30;

		private readonly Color DEFAULT_COLOR = SystemColors.ControlText;
		private readonly Color NOT_AVAILABLE_COLOR = Color.DarkGray;
		
		/// <summary>
		/// Shared by all instances; a key's entry exists once applyBitCombination has run for it,
		/// which the constructor ensures before the Update methods cast the entry to int.
		/// </summary>
		private static Hashtable m_bitFieldControlsHashtable = new Hashtable();
		
		/// <summary>
		/// Every value the parameter may take; filled by initControl and read by the validity and
		/// compatibility checks.
		/// </summary>
		private int[] m_nValidBitCombinations = null;
		private string m_strControlID = string.Empty;
		private string m_strModule = string.Empty;
		
		#endregion
		#region Private Properties

		private UpdateDataEventHandler m_updateDataEventHandler;

		#endregion
		#region Control State Properties

		/// <summary>
		/// Always reports unlocked; assigning has no effect.
		/// </summary>
		public bool Locked
		{
			get
			{
				return false;
			}
			set
			{
			}
		}

		#endregion

		//-------------------------------------------
		// CEditBitFieldControl()
		//
		// Constructor.
		//-------------------------------------------
		public CEditBitFieldControl (IFunctionArgument[] a_args, IAppEnvironment a_appEnv)
		{		
			//
			// Set Language 
			//
			m_strModule = a_appEnv.VersionInformationName;
			// m_strModule must already be set, because SetLanguage looks up the resources by
			// module name.
			SetLanguage(a_appEnv.Language);

			//
			// Designer support
			//
			CStaticLanguage.getRm(m_strModule).initForm(this);
			
			//
			// Control identifying
			//
			m_strControlID = a_args[0].ID + a_appEnv.SystemTag;
			
			//
			// Init control
			//
			initControl(a_args);
		}	

		public bool Close()
		{
            // Hidden before disposal; the method always reports success.
            Visible = false;
            Dispose();
			return true;
		}

		#region IExternGUIControl Members

		public Control ExternControl
		{
			get
			{
				return this;
			}
		}

		public void SetLanguage(string a_strLanguage)
		{
			CStaticLanguage.getRm(m_strModule).setLanguage(a_strLanguage);
			CStaticLanguage.getRm(m_strModule).initForm(this);
		}

		public void UpdateDataFromExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
		{
			// Copies the stored value out, then marks the parameter in or out of range against the
			// valid list.
			a_parameters[0].IntValue = (int)m_bitFieldControlsHashtable[m_strControlID];
			checkParameterFlags(a_parameters[0]);
		}
		
		public void UpdateDataToExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
		{
			// Boxes are redrawn only when the incoming value differs from the stored one; the
			// range flag is refreshed either way.
			if ((int)m_bitFieldControlsHashtable[m_strControlID] != a_parameters[0].IntValue)
			{
				applyBitCombination(a_parameters[0].IntValue);
			}
			checkParameterFlags(a_parameters[0]);
		}
		
		public event UpdateDataEventHandler updateDataEvent
		{
			// Synchronized accessors lock on the instance while the handler list is combined or
			// reduced.
			[MethodImpl(MethodImplOptions.Synchronized)]
			add 
			{
				m_updateDataEventHandler += value; 
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				m_updateDataEventHandler -= value;
			}
		}

		#endregion
		#region Control events

		//-------------------------------------------
		//
		// ctrlTmpCheckBox_Click()
		//
		// This event is called when a check box is clicked.
		// The event sets or clears the bit of the check box
		// and notifies the listeners.
		// 
		//-------------------------------------------
		private void ctrlTmpCheckBox_Click(Object a_sender, EventArgs a_eventArgs)
		{
			int nCurrentBitCombination = (int)m_bitFieldControlsHashtable[m_strControlID];

			CheckBox l_tmpControl = (CheckBox)a_sender;
			// Checked already holds the state after the click, so true means a bit is being set.
			if (l_tmpControl.Checked)
			{
				// A grey box's bit cannot join the current bits, so the value is replaced by that
				// bit alone; e.g. value 1 and grey box "2" give 4, not 5.
				if (l_tmpControl.ForeColor == NOT_AVAILABLE_COLOR)
				{
					nCurrentBitCombination = convertBitNumberToBitValue(int.Parse(l_tmpControl.Name));
				}
				else
				{
					nCurrentBitCombination = nCurrentBitCombination | convertBitNumberToBitValue(int.Parse(l_tmpControl.Name));
				}
			}
			else
			{
				// Clearing masks the bit out; e.g. value 5 with box "0" unchecked gives 4.
				nCurrentBitCombination = nCurrentBitCombination & ~convertBitNumberToBitValue(int.Parse(l_tmpControl.Name));
			}
			applyBitCombination(nCurrentBitCombination);

			// Listeners are told only after the value is stored and the boxes redrawn.
			if (m_updateDataEventHandler != null)
			{
				m_updateDataEventHandler(this, EventArgs.Empty);
			}
		}
		
		#endregion		
		//-------------------------------------------
		// applyBitCombination()
		// 
		// Stores the bit combination and updates the check boxes.
		//-------------------------------------------
		private void applyBitCombination(int a_nCurrentBitCombination)
		{
			//
			// Store current bit combination
			//
			if (!m_bitFieldControlsHashtable.ContainsKey(m_strControlID))
			{
				// The first call for a key adds the entry; later calls overwrite it.
				m_bitFieldControlsHashtable.Add(m_strControlID, a_nCurrentBitCombination);
			}
			else
			{
				m_bitFieldControlsHashtable[m_strControlID] = a_nCurrentBitCombination;
			}
			
			//
			// Get bit combinations compatible with the current one
			//
			int[] l_nCompatibleBitCombinations = getCompatibleBitCombinations(m_nValidBitCombinations, 
																			a_nCurrentBitCombination);

			//
			// Check valid bits on each control
			//
			CheckBox l_tmpControl = null;
			int nControlBitValue = 0;
			foreach (Control l_control in Controls)
			{
				l_tmpControl = l_control as CheckBox;
				if (l_tmpControl != null)
				{
					nControlBitValue = convertBitNumberToBitValue(int.Parse(l_tmpControl.Name));
					// A box is checked when its single bit is present in the value.
					if ((nControlBitValue & a_nCurrentBitCombination) == nControlBitValue)
					{
						l_tmpControl.Checked = true;
						l_tmpControl.ForeColor = DEFAULT_COLOR;
					}
					else
					{
						// An unset bit stays in the normal colour only if adding it can still lead
						// to a valid combination.
						if (isCompatibleBitValue(nControlBitValue, a_nCurrentBitCombination, 
												l_nCompatibleBitCombinations))
						{
							l_tmpControl.ForeColor = DEFAULT_COLOR;
						}
						else
						{
							l_tmpControl.ForeColor = NOT_AVAILABLE_COLOR;
						}
						l_tmpControl.Checked = false;
					}
				}
			}
		}

		//-------------------------------------------
		//
		// buildControl()
		// 
		//-------------------------------------------
		private void buildControl(string a_strControlTitle, Hashtable a_checkBoxHashtable)
		{
			int nCurYPos = 0;
			CheckBox l_tmpCheckBox = null;
			// Rows follow the table's enumeration order, which need not be bit order; each box's
			// Name is its bit number, which the click and apply code parse back.
			foreach (object key in a_checkBoxHashtable.Keys)
			{
				l_tmpCheckBox = new CheckBox();
				l_tmpCheckBox.Name = key.ToString();
				l_tmpCheckBox.Text = a_checkBoxHashtable[key].ToString();
				l_tmpCheckBox.Location = new Point(10, nCurYPos);
				l_tmpCheckBox.Size = new Size(ROW_WIDTH, ROW_HEIGHT);
				l_tmpCheckBox.Click += new EventHandler(ctrlTmpCheckBox_Click);
				Controls.Add(l_tmpCheckBox);
				// Each row adds 30 to the height; e.g. four bits give a panel 120 high.
				nCurYPos += ROW_HEIGHT;
			}
			
			//
			// Adjust panel size
			//
			this.Size = new Size(ROW_WIDTH, nCurYPos);
		}
		
		//-------------------------------------------
		//
		// checkParameterFlags()
		// 
		//-------------------------------------------
		private void checkParameterFlags(IFunctionArgument a_parameter)
		{
			if (isValidBitCombination(a_parameter.IntValue))
			{
				// Only the OutOfAllowedRange bit changes; all other flags are kept.
				a_parameter.ParameterFlags = a_parameter.ParameterFlags & ~TParameterFlags.OutOfAllowedRange;
				return;
			}
			
			a_parameter.ParameterFlags = a_parameter.ParameterFlags | TParameterFlags.OutOfAllowedRange;
		}
		
		//-------------------------------------------
		//
		// convertBitNumberToBitValue()
		// 
		//-------------------------------------------
		private int convertBitNumberToBitValue(int a_nBitNumber)
		{
			int nBitValue = 1;
			// Shifts 1 left once per bit number: bit 3 gives 8, and a bit number of zero or below
			// gives 1.
			for (int i = 0; i < a_nBitNumber; i++)
			{
				nBitValue = nBitValue << 1;
			}
			return nBitValue;
		}
		
		//-------------------------------------------
		//
		// getCompatibleBitCombinations()
		// 
		//-------------------------------------------
		private int[] getCompatibleBitCombinations(int[] a_nValidBitCombinations, 
												int a_nCurrentBitCombination)
		{
			ArrayList l_nCompatibleBitCombinations = new ArrayList(a_nValidBitCombinations.Length);
			foreach (int nValidBitCombination in a_nValidBitCombinations)
			{
				// Keeps the valid combinations that contain every current bit; e.g. current 1 with
				// valid {0, 1, 3, 4} keeps 1 and 3.
				if ((nValidBitCombination & a_nCurrentBitCombination) == a_nCurrentBitCombination)
				{
					l_nCompatibleBitCombinations.Add(nValidBitCombination);
				}
			}
			
			int[] nResult = new int[l_nCompatibleBitCombinations.Count];
			for (int i = 0; i < l_nCompatibleBitCombinations.Count; i++)
			{
				nResult[i] = (int)l_nCompatibleBitCombinations[i];
			}
			return nResult;
		}
		
		//-------------------------------------------
		// initControl()
		// 
		//-------------------------------------------
		private void initControl(IFunctionArgument[] a_args)
		{
			//
			// Create hashtable of all bits
			//
			int nNumberOfAllBits = a_args[2].IntValue;
			// Arguments from index 3 are read in sequence: pairs of bit number and label, then the
			// combination count, then the combinations; e.g. with two bits the count sits at index
			// 7.
			int nArgumentNumber = 3;
			Hashtable l_allBitsHashtable = new Hashtable(nNumberOfAllBits);
			int i;
			for (i = 0; i < nNumberOfAllBits; i++)
			{
				l_allBitsHashtable.Add(a_args[nArgumentNumber].IntValue, 
										a_args[nArgumentNumber + 1].Value);
				nArgumentNumber += 2;
			}
			//
			// Create array of all valid bit combinations
			//
			int nNumberOfCombinations = a_args[nArgumentNumber].IntValue;
			nArgumentNumber++;
			m_nValidBitCombinations = new int[nNumberOfCombinations];
			for (i = 0; i < nNumberOfCombinations; i++)
			{
				m_nValidBitCombinations[i] = a_args[nArgumentNumber].IntValue;
				nArgumentNumber++;
			}
			
			//
			// Build control
			//
			buildControl(a_args[1].Value, l_allBitsHashtable);
			// Runs after the boxes exist, so the starting value is both stored and shown.
			applyBitCombination(a_args[0].IntValue);
		}

		//-------------------------------------------
		// isCompatibleBitValue()
		// 
		//-------------------------------------------
		private bool isCompatibleBitValue(int a_nCheckBoxBitValue, 
										int a_nCurrentBitCombination, 
										int[] a_nCompatibleBitCombinations)
		{
			foreach (int nBitCombination in a_nCompatibleBitCombinations)
			{
				// Both tests are needed: with valid {0, 1, 7} and current 1, bit value 2 lies in 7
				// but 1 + 2 = 3 is not valid, so the box turns grey. The sum equals an OR here
				// because the caller only passes bits not yet set.
				if (((nBitCombination & a_nCheckBoxBitValue) == a_nCheckBoxBitValue)
					&& isValidBitCombination(a_nCurrentBitCombination + a_nCheckBoxBitValue))
				{
					return true;
				}
			}
			return false;
		}
		//-------------------------------------------
		// isValidBitCombination()
		// 
		//-------------------------------------------
		private bool isValidBitCombination(int a_nBitCombination)
		{
			// Exact match only; an empty list rejects every value.
			foreach (int nValidBitCombination in m_nValidBitCombinations)
			{
				if (nValidBitCombination == a_nBitCombination)
				{
					return true;
				}
			}
			return false;
		}
	}
}
