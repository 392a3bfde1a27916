using MIDETRA.DTM.FDT.Runtime;

namespace MIDETRA.DTM.DeviceDTM.Business
{
    /// <summary>
    /// The Foundation Fieldbus data model: every parameter is addressed by its block and its index in the block
    /// (attribute "index" of Block and Parameter in the description).
    /// </summary>
    public class CFFDtmDataModel : CDtmDataModel
    {
        public CFFDtmDataModel(CRTContext aRTContext) : base(aRTContext)
        {
        }
    }
}
