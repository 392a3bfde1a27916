/*
 * Wraps the control supplied by an IExternGUIControl in a UserControl so that it can scroll. The
 * constructor adds the inner control as a child, and every resize stretches it to the client area,
 * or to AutoScrollMinSize when AutoScroll is on and the client area is smaller. Closing, language,
 * data transfer and event subscription are forwarded to the wrapped object. ExternControl returns
 * the wrapper itself, so hosts embed the scrolling container. A small static helper lazily creates
 * one shared language resource manager.
 */
using System;
using System.Windows.Forms;
using MIDETRA.DTM.PrivateFunctions;
using System.Drawing;


namespace IXRIRIO.DTMCommonTools {
    /// <summary>
    /// 
    /// Allows to create a container GUI, that contains a specific control as defined by the CExternGUIControl class.
    /// 
    /// The control NEED TO BE TOP LEFT ANCHORED
    /// 
    /// </summary>
    public class CScrollSIF : UserControl, IExternGUIControl, IDisposable {
        /// <summary>
        /// The wrapped object, which receives every forwarded interface call.
        /// </summary>
        private IExternGUIControl m_IExternGUIControl;
		/// <summary>
		/// Always reports unlocked, and assignments are ignored.
		/// </summary>
		public bool Locked{
			get{return false;}
			set{}
		}

        public CScrollSIF(IExternGUIControl a_IExternGUIControl) {
            m_IExternGUIControl = a_IExternGUIControl;
            Control newCtrl = m_IExternGUIControl.ExternControl;

            // ResizeRedraw makes the whole container repaint whenever its size changes.
            SetStyle(ControlStyles.ResizeRedraw, true);
            Controls.Add(newCtrl);
        }

        protected override void OnResize(EventArgs e) {
            Size newSizeCtrl = ClientSize;
            if (AutoScroll) {
                // Example: a 150x120 client with AutoScrollMinSize 200x200 gives the child
                // 200x200, and scrolling covers the rest. A 400x300 client gives the child
                // 400x300.
                newSizeCtrl.Width = Math.Max(newSizeCtrl.Width, AutoScrollMinSize.Width);
                newSizeCtrl.Height = Math.Max(newSizeCtrl.Height, AutoScrollMinSize.Height);
            }
            // Only the size is set and never the location, so the child is expected to sit at the
            // top-left.
            m_IExternGUIControl.ExternControl.Size = newSizeCtrl;
            base.OnResize(e);
        }

        #region IExternGUIControl Members

        bool IExternGUIControl.Close() {
            return m_IExternGUIControl.Close();
        }

        Control IExternGUIControl.ExternControl {
            // Returns the wrapper rather than the inner control, so the host places the scrolling
            // container.
            get { return this; }
        }

        void IExternGUIControl.SetLanguage(string a_strLanguage) {
            m_IExternGUIControl.SetLanguage(a_strLanguage);
        }

        void IExternGUIControl.UpdateDataFromExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env) {
            m_IExternGUIControl.UpdateDataFromExternalControl(a_parameters, a_env);
        }

        void IExternGUIControl.UpdateDataToExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env) {
            m_IExternGUIControl.UpdateDataToExternalControl(a_parameters, a_env);
        }

        event UpdateDataEventHandler IExternGUIControl.updateDataEvent {
            add { m_IExternGUIControl.updateDataEvent += value; }
            remove { m_IExternGUIControl.updateDataEvent -= value; }
        }

        #endregion

        #region IDisposable Members

        /// <summary>
        /// Disposes the wrapped object first when it implements IDisposable, then the UserControl
        /// itself.
        /// </summary>
        void IDisposable.Dispose() {
            if (m_IExternGUIControl is IDisposable) {
                ((IDisposable)m_IExternGUIControl).Dispose();
            }
            base.Dispose();
        }

        #endregion
    }

    internal class CStaticLanguage { 
        private static IXRIRIO.ResourceManager.CLanguageResourceManager m_rm = null;
        /// <summary>
        /// The module name is used only on the first call. Later calls return the same instance,
        /// whatever module they pass.
        /// </summary>
        public static IXRIRIO.ResourceManager.CLanguageResourceManager getRm(string a_strModule) {
            if (m_rm == null) {
                m_rm = new IXRIRIO.ResourceManager.CLanguageResourceManager(CCommon.getResourcePath(a_strModule) + "DTMCommonTools.xml");
            }
            return m_rm;
        }
    }
}
