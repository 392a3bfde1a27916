using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.CodeDom.Compiler;
using Microsoft.CSharp;

namespace IXRIRIO.IGfTV
{
	/// <summary>
	/// ein Interface für alle, die gezeichnet werden wollen
	/// </summary>
	public interface IPaint
	{
		/// <summary>
		/// Zeichne alles
		/// </summary>
		/// <param name="a_graphics">mit Graphics</param>
		/// <param name="a_LayoutManager">der LayoutManager</param>
		/// <param name="a_bPreview">handelt es sich um ein Preview?</param>
		void paint(Graphics a_graphics,CLayoutManager a_LayoutManager,bool a_bPreview);
	}
}
