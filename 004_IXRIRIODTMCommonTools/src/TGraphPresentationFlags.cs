using System;

namespace IXRIRIO.DTMCommonTools
{
    /// <summary>
    /// Display options of one curve (CGraphPresentation); given by name, joined with "|".
    /// </summary>
    [Flags]
    public enum TGraphPresentationFlags
    {
        None = 0,
        ShowAxis = 0x1,
        ShowGridX = 0x2,
        ShowGridY = 0x4,
        autoScaleY = 0x8,
        DataIsRelativ = 0x10,
        ShowPoints = 0x20,
        automaticXOffsetTrim = 0x40
    }

    /// <summary>
    /// Display options of a graph view (CGraphView).
    /// </summary>
    [Flags]
    public enum TGraphViewFlags
    {
        None = 0,
        showBackground = 0x1
    }
}
