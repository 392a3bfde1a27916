using System.Windows.Forms;
using System.Drawing.Drawing2D;


namespace IXRIRIO.IGfTV
{
	/// <summary>
	/// Der Rahmenstil des Legenden-Fensters
	/// </summary>
	public enum TLegendBorderStyle {Etched, Raised, Sunken, HighLight}
}
