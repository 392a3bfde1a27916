/*
 * Declares CTV3Module, a CModuleEx subclass whose parameterless constructor adds no setup of its
 * own.
 */
using System.Windows.Forms;

using IXRIRIO;
using IXRIRIO.SIT;

namespace SIT_TrovisView
{
    public class CTV3Module : CModuleEx
    {
        public CTV3Module()
        {

        }
    }
}
