/*
 * Declares a module that adds no members and takes all of its behavior from CModuleEx.
 */
using System.Windows.Forms;

using IXRIRIO.SIT;

namespace SIT_TrovisView
{
    public class CSCSModule : CModuleEx
    {

    }
}
