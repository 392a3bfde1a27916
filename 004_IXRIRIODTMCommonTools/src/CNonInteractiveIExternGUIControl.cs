using System;
using MIDETRA.DTM.PrivateFunctions;
using System.Windows.Forms;
using System.Drawing;

namespace IXRIRIO.DTMCommonTools {
	/// <summary>
	/// Nicht interaktive PaintPanels.
	/// </summary>
	public class CNonInteractiveIExternGUIControl : UserControl, IExternGUIControl {
		/// <summary>
		/// PaintPanelInvoker.
		/// </summary>
		public delegate void drawDelegate(IFunctionArgument[] a_parameters, IAppEnvironment a_env, Graphics  a_graphics, Rectangle  a_rect);

		/// <summary>
		/// Malevent.
		/// </summary>
		private event drawDelegate m_drawEvent;
		
		/// <summary>
		/// Die bekannten Argumente.
		/// </summary>
		private IFunctionArgument[] m_arguments;
		
		/// <summary>
		/// Die bekannte Umgebung.
		/// </summary>
		private IAppEnvironment m_appEnvironment;
		
		/// <summary>
		/// Die aktuelle Sprache.
		/// </summary>
		private string m_strLanguage = "eng";
		
		/// <summary>
		/// Locked.
		/// </summary>
		public bool Locked {
			get {
				return false;
			}
			set {
			}
		}
		
		/// <summary>
		/// Event hinzufügen.
		/// </summary>
		public event drawDelegate draw {
			add {
				m_drawEvent += value;
			}
			remove {
				m_drawEvent -= value;
			}
		}

		/// <summary>
		/// Konstruktor.
		/// </summary>
		/// <param name="a_parameters">Die DTM-Argumente.</param>
		/// <param name="a_env">Die DTM-Umgebung.</param>
		public CNonInteractiveIExternGUIControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env) {
			m_arguments = a_parameters;
			m_appEnvironment = a_env;
			
			//Zeichenstile setzen.
			SetStyle(ControlStyles.AllPaintingInWmPaint, true);
			SetStyle(ControlStyles.ResizeRedraw, true);
			SetStyle(ControlStyles.UserPaint, true);
		}
		
		/// <summary>
		/// OnPaint, interne Zeichenroutine, wird durch System aufgerufen.
		/// </summary>
		/// <param name="e">Argumente.</param>
		protected override void OnPaint (PaintEventArgs e) {
			base.OnPaint (e);
			
			//Zeichenrechteck bestimmen.
			Rectangle clientRect = ClientRectangle;
			if (AutoScroll) {
				clientRect.Width = Math.Max(clientRect.Width, AutoScrollMinSize.Width);
				clientRect.Height = Math.Max(clientRect.Height, AutoScrollMinSize.Height);
				// With AutoScroll, the draw rectangle is at least the virtual scroll size and is
				// shifted by the (non-positive) scroll position, so handlers draw in scrolled
				// coordinates.
				clientRect.Location = AutoScrollPosition;
			}

			//Zeichenroutine aufrufen.
			if (m_drawEvent != null) {
				m_drawEvent (m_arguments, m_appEnvironment, e.Graphics, clientRect);
			} else {
				// With no draw handler attached, a red ellipse is drawn as a visible placeholder.
				e.Graphics.DrawEllipse(Pens.Red,  clientRect);
			}
		}

		/// <summary>
		/// Close.
		/// </summary>
		/// <returns>true.</returns>
		bool IExternGUIControl.Close() {
			Visible = false;
			
			Dispose();
			
			return true;
		}
		/// <summary>
		/// ExternControl.
		/// </summary>
		Control IExternGUIControl.ExternControl {
			get {
				return this;
			}
		}
		/// <summary>
		/// SetLanguage.
		/// </summary>
		/// <param name="a_strLanguage">Sprache.</param>
		void IExternGUIControl.SetLanguage(string a_strLanguage) {
			m_strLanguage = a_strLanguage;
			
			// The language is only stored; repainting lets draw handlers pick up the change.
			Invalidate();
		}
		/// <summary>
		/// UpdateDataFromExternalControl, wird niemals aufgerufen.
		/// </summary>
		/// <param name="a_parameters">Paramter.</param>
		/// <param name="a_env">Umgebung.</param>
		void IExternGUIControl.UpdateDataFromExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env) {
			// This panel only displays data, so writing data back from it is rejected.
			throw new InvalidOperationException();
		}
		/// <summary>
		/// UpdateDataToExternalControl.
		/// </summary>
		/// <param name="a_parameters">Paramter.</param>
		/// <param name="a_env">Umgebung.</param>
		void IExternGUIControl.UpdateDataToExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env) {
			// New arguments replace the stored ones, and the next paint passes them to the draw
			// handlers.
			m_arguments = a_parameters;
			m_appEnvironment = a_env;

			Invalidate();
		}
		/// <summary>
		/// Dieser Update wird nie aufgerufen.
		/// </summary>
		public event UpdateDataEventHandler updateDataEvent;
		
	}
}
