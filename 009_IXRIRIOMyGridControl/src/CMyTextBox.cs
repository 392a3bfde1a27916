/*
 * A TextBox subclass that adds nothing to the base TextBox.
 */
using System;
using System.Windows.Forms;

namespace IXRIRIO.MyGridControl
{
	public class CMyTextBox : TextBox
	{
		public CMyTextBox()
		{
		}
	}
}
