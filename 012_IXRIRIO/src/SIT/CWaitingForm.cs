/*
 * Builds a small, centred, always-on-top dialog with no caption buttons and no taskbar entry. It
 * shows one message that fills its client area.
 */
using System.Drawing;
using System.Windows.Forms;

namespace IXRIRIO.SIT
{
	// shown while a module waits for a process it started
	public class CWaitingForm : Form
	{
		public CWaitingForm( string a_strMessage )
		{
			Label aLabel = new Label();
			aLabel.Text = a_strMessage;
			aLabel.Dock = DockStyle.Fill;
			aLabel.TextAlign = ContentAlignment.MiddleCenter;
			Controls.Add( aLabel );

			Text = "";
			ClientSize = new Size( 320, 90 );
			FormBorderStyle = FormBorderStyle.FixedDialog;
			// With no control box the user cannot close it, so the caller must close it.
			ControlBox = false;
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.CenterScreen;
			TopMost = true;
		}
	}
}
