using System.Windows.Forms;
using System.Drawing.Drawing2D;


namespace IXRIRIO.IGfTV
{
	/// <summary>
	/// TDashStyle ist der Datentyp für die einzelnene Linienstile
	/// </summary>
	public enum TDashStyle {Solid, Dot, Dash}
}
