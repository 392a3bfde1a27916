using System;

namespace MIDETRA.DTM.PrivateFunctions
{
    /// <summary>
    /// State flags of a parameter; private functions set and clear them, also by name
    /// (see IXRIRIO.DTMCommonTools.CEdit.prePostSetFlags).
    /// </summary>
    [Flags]
    public enum TParameterFlags
    {
        None = 0,
        ReadOnly = 0x1,
        Hidden = 0x2,
        Disabled = 0x4,
        highlight = 0x8,
        OutOfAllowedRange = 0x10,
        ParameterInvalid = 0x20,
        F_STATE_WRITE = 0x40,
        F_STATE_READ = 0x80,
        F_STATE_LOCKED = 0x100,
        F_STATE_VISIBLE = 0x200
    }

    /// <summary>
    /// State flags of the tree item that shows a parameter (set by name, e.g. "T_disabled+").
    /// </summary>
    [Flags]
    public enum TTreeItemFlags
    {
        None = 0,
        disabled = 0x1
    }

    /// <summary>
    /// One argument handed to a private function: a cell bound to one parameter of the driver.
    /// </summary>
    public interface IFunctionArgument
    {
        /// <summary>The value as string.</summary>
        string Value { get; set; }
        /// <summary>The value as integer.</summary>
        int IntValue { get; set; }
        /// <summary>The value as double.</summary>
        double DoubleValue { get; set; }
        /// <summary>The state flags of the parameter.</summary>
        TParameterFlags ParameterFlags { get; set; }
        /// <summary>The state flags of the tree item that shows the parameter.</summary>
        TTreeItemFlags TreeItemFlags { get; set; }
        /// <summary>The id of the parameter.</summary>
        string ID { get; }
        /// <summary>The icon shown beside the parameter.</summary>
        int IconIndex { set; }
    }
}
