using System.Windows.Forms;

namespace MIDETRA.DTM.DeviceDTM.Presentation
{
    /// <summary>
    /// The driver's user interface that the frame opens for a function (see CDtmFunctionMan.GetActiveXControl).
    /// </summary>
    public class CDtmActiveXInterface : UserControl
    {
        public CDtmActiveXInterface()
        {
        }
    }
}
