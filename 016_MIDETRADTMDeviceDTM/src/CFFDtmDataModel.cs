using System.Globalization;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.FDT.Runtime.Comm;

namespace MIDETRA.DTM.DeviceDTM.Business
{
    /// <summary>
    /// The Foundation Fieldbus data model: every parameter is addressed by its block and its index in the block
    /// (attribute "index" of Block and Parameter in the description); the bus is FF H1.
    /// </summary>
    public class CFFDtmDataModel : CDtmDataModel
    {
        public CFFDtmDataModel(CRTContext aRTContext) : base(aRTContext)
        {
        }

        public override CRTCommProtocol CreateCommProtocol()
        {
            return new CFFCommProtocol();
        }

        public override IRTCommand CreateCommand(string aItem, string aValue, bool aStore)
        {
            CDtmParameter parameter = GetParameter(aItem);
            int index;
            if (parameter != null)
                return new CFFCommand(parameter, int.Parse(parameter.Parent["index"], CultureInfo.InvariantCulture) +
                                                 int.Parse(parameter["index"], CultureInfo.InvariantCulture), aValue, aStore);
            if (int.TryParse(aItem, NumberStyles.Integer, CultureInfo.InvariantCulture, out index))
                return new CFFCommand(null, index, aValue, false);
            return null;
        }
    }
}
