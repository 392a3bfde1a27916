namespace IXRIRIO.CDTM373x_5_rev3
{
    /// <summary>COM class interface of CDTM373x_5_rev3.</summary>
    public interface _CDTM373x_5_rev3
    {
    }

    /// <summary>COM class interface of CDtmGUIControl.</summary>
    public interface _CDtmGUIControl
    {
    }
}
