using System.Windows.Forms;
using System.Drawing.Drawing2D;


namespace IXRIRIO.IGfTV
{
	/// <summary>
	/// Die möglichen Formen für Datenpunkte
	/// </summary>
	public enum TDrawPointStyles {None, Circle, Cross, Square, Triangle} ;
}
