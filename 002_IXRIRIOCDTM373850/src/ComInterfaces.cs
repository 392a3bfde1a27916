namespace IXRIRIO.CDTM3738_50
{
    /// <summary>COM class interface of CDTM3738_50.</summary>
    public interface _CDTM3738_50
    {
    }

    /// <summary>COM class interface of CDtmGUIControl.</summary>
    public interface _CDtmGUIControl
    {
    }
}
