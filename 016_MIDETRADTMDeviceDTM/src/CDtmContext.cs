using MIDETRA.DTM.FDT.Runtime;

namespace MIDETRA.DTM.DeviceDTM.Business
{
    /// <summary>
    /// The runtime context of a device driver; CDeviceDtm.Create fills its slots.
    /// </summary>
    public class CDtmContext : CRTContext
    {
    }
}
