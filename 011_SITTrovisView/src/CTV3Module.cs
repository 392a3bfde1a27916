using System.Windows.Forms;

using IXRIRIO;
using IXRIRIO.SIT;
using IXRIRIO.Graphics;

namespace SIT_TrovisView
{
    public class CTV3Module : CModuleEx
    {
        public CTV3Module()
        {

        }
    }
}
