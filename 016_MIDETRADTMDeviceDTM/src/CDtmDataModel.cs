/*
 * Loads Device.xml from the driver's form folder when constructed. Each Block element becomes a
 * directory parameter, and its Parameter elements are indexed by ID and by full name; each
 * Function element becomes a CPrivateFunction. Values and flags start from each parameter's
 * "default" and "flags" attributes and are saved to the property bag under "DeviceDTM." keys.
 * SetValue, GetLimit and Convert run private functions through BuildArguments and RunFunction, so
 * the description's rule, limit and convert entries decide edits, bounds and display text. Uploads
 * and downloads build commands through CreateCommand; the base class returns no protocol and no
 * commands, which a derived model must supply.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.FDT.Runtime.Comm;
using MIDETRA.DTM.PrivateFunctions;

namespace MIDETRA.DTM.DeviceDTM.Business
{
    /// <summary>
    /// Data model of a driver described by the device description Device.xml in its form folder: DTM properties,
    /// the parameter tree (blocks and parameters) with their values and flags, and the private functions the
    /// description names (rules, conversions, limits, extern controls, invokable functions).
    /// </summary>
    public class CDtmDataModel : IRTDataModel, IRTPersist
    {
        /// <summary>
        /// A parameter with ID "P1" is stored under "DeviceDTM.P1" and its flags under
        /// "DeviceDTM.P1.Flags".
        /// </summary>
        private const string PROPERTY_PREFIX = "DeviceDTM.";

        private readonly CRTContext m_RTContext;
        private readonly XmlElement m_Description;
        private readonly List<CDtmParameter> m_Blocks = new List<CDtmParameter>();
        /// <summary>
        /// Only parameters are indexed by ID; blocks sit in m_Blocks and m_ByFullName alone, so
        /// defaults, persistence and argument binding never touch a block. A duplicate ID or full
        /// name keeps the later element.
        /// </summary>
        private readonly Dictionary<string, CDtmParameter> m_ById = new Dictionary<string, CDtmParameter>();
        private readonly Dictionary<string, CDtmParameter> m_ByFullName = new Dictionary<string, CDtmParameter>();
        private readonly List<CPrivateFunction> m_Functions = new List<CPrivateFunction>();
        /// <summary>
        /// Keyed by RTDeviceDataKey; a key that was never set reads as null.
        /// </summary>
        private readonly Hashtable m_DeviceData = new Hashtable();
        private CRTDtmDataState.RTDtmDataSetState m_DataSetState = CRTDtmDataState.RTDtmDataSetState.dssDefault;
        private readonly CAppEnvironment m_AppEnvironment;
        private CDtmCommunication m_Communication;

        public CDtmDataModel(CRTContext aRTContext)
        {
            m_RTContext = aRTContext;
            XmlDocument doc = new XmlDocument();
            doc.Load(Path.Combine(aRTContext.XmlHelpers.XMLFormPath, "Device.xml"));
            m_Description = doc.DocumentElement;
            // Only direct Block children of the root are read, and only direct Parameter children
            // of each block.
            foreach (XmlElement block in m_Description.SelectNodes("Block"))
            {
                CDtmParameter dir = new CDtmParameter(this, null, block);
                dir.Children = new List<CDtmParameter>();
                m_Blocks.Add(dir);
                m_ByFullName[dir.FullName] = dir;
                foreach (XmlElement element in block.SelectNodes("Parameter"))
                {
                    CDtmParameter parameter = new CDtmParameter(this, dir, element);
                    dir.Children.Add(parameter);
                    m_ById[parameter.ID] = parameter;
                    m_ByFullName[parameter.FullName] = parameter;
                }
            }
            foreach (XmlElement element in m_Description.SelectNodes("Function"))
                m_Functions.Add(new CPrivateFunction(element));
            m_AppEnvironment = new CAppEnvironment(this);
            SetDefaults();
            // The defaults are set before the model registers for persistence, so a later
            // ReadFromPropBag falls back to them.
            aRTContext.DtmDataState.RegisterPersistObject(this, GetType().FullName, null, null);
        }

        public CRTContext RTContext
        {
            get { return m_RTContext; }
        }

        /// <summary>The driver's module name (attribute "module" of the description).</summary>
        public string ModuleName
        {
            get { return m_Description.GetAttribute("module"); }
        }

        public IAppEnvironment AppEnvironment
        {
            get { return m_AppEnvironment; }
        }

        public List<CPrivateFunction> Functions
        {
            get { return m_Functions; }
        }

        /// <summary>The parameter with the id that argument lists and communication items name.</summary>
        public CDtmParameter GetParameter(string aID)
        {
            CDtmParameter parameter;
            return m_ById.TryGetValue(aID, out parameter) ? parameter : null;
        }

        public CDtmParameter Lookup(string aFullName)
        {
            CDtmParameter parameter;
            if (aFullName == null)
                return null;
            // A missing leading separator is added first; the name is then tried as given and with
            // a trailing "/", so an entry stored with a trailing slash is found without one.
            CRTParameterPath.SupplyLeadingSeparator(ref aFullName);
            if (m_ByFullName.TryGetValue(aFullName, out parameter) || m_ByFullName.TryGetValue(aFullName + "/", out parameter))
                return parameter;
            return null;
        }

        private void SetDefaults()
        {
            foreach (CDtmParameter parameter in m_ById.Values)
            {
                parameter.Value = parameter["default"];
                parameter.Flags = ParseFlags(parameter["flags"]);
            }
            // Device data is cleared together with the values, so a new or re-created instance
            // starts without any.
            m_DeviceData.Clear();
        }

        private static TParameterFlags ParseFlags(string aFlags)
        {
            // "ReadOnly|Hidden" becomes "ReadOnly,Hidden", which Enum.Parse combines into one
            // value; an empty string gives None, and an unknown flag name throws.
            return aFlags.Length == 0 ? TParameterFlags.None : (TParameterFlags)Enum.Parse(typeof(TParameterFlags), aFlags.Replace('|', ','));
        }

        #region Values and the private functions

        /// <summary>
        /// An edit of a parameter (SetParameters, GUI): the value must suit the data type; the rules the
        /// description ties to the parameter run on it, and a rule that answers false rejects the edit.
        /// </summary>
        public bool SetValue(CDtmParameter aParameter, string aValue)
        {
            double number;
            // Directories are refused; a non-VisibleString value must parse as a float in
            // invariant culture, so "1.5" passes while "1,5" fails, since thousands separators are
            // not allowed.
            if (aParameter.IsDirectory || aParameter["type"] != "VisibleString" &&
                !double.TryParse(aValue, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
                return false;
            // An unchanged value succeeds without running the rules and without marking the data
            // set modified.
            if (aValue == aParameter.Value)
                return true;
            string oldValue = aParameter.Value;
            // The new value is stored before the rules run, so the cells they are handed are bound
            // to it.
            aParameter.Value = aValue;
            foreach (CPrivateFunction function in m_Functions)
            {
                if (function.Kind != "rule" || !function.IsTriggeredBy(aParameter.ID))
                    continue;
                CFunctionArgument[] args = BuildArguments(function, null, null);
                object result = RunFunction(function, args);
                // Any result other than true, including the null from a failed run, restores the
                // old value and stops; rules that accepted earlier have already committed their
                // cells.
                if (!(result is bool) || !(bool)result)
                {
                    aParameter.Value = oldValue;
                    return false;
                }
                foreach (CFunctionArgument arg in args)
                    arg.Commit();
            }
            // Limits are checked after every rule has accepted, against the value as finally
            // stored.
            CheckLimits(aParameter);
            m_RTContext.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.dssValidModified;
            return true;
        }

        private void CheckLimits(CDtmParameter aParameter)
        {
            double value, min, max;
            double.TryParse(aParameter.Value, NumberStyles.Float, CultureInfo.InvariantCulture, out value);
            // A value that does not parse counts as 0, and a limit that does not parse is ignored.
            // With min "0", max "100" and value "150", OutOfAllowedRange is set; with "50", it is
            // cleared.
            bool outside = double.TryParse(GetLimit(aParameter, "min"), NumberStyles.Float, CultureInfo.InvariantCulture, out min) && value < min ||
                           double.TryParse(GetLimit(aParameter, "max"), NumberStyles.Float, CultureInfo.InvariantCulture, out max) && value > max;
            if (outside)
                aParameter.Flags |= TParameterFlags.OutOfAllowedRange;
            else
                aParameter.Flags &= ~TParameterFlags.OutOfAllowedRange;
        }

        /// <summary>A limit ("min"/"max") of the parameter: from its limit function if the description names one.</summary>
        public string GetLimit(CDtmParameter aParameter, string aBound)
        {
            // The first matching limit function wins; a result that is not a string yields null,
            // so that bound is not checked.
            foreach (CPrivateFunction function in m_Functions)
                if (function.Kind == "limit" && function.Parameter == aParameter.ID && function.Bound == aBound)
                    return RunFunction(function, BuildArguments(function, null, null)) as string;
            return aParameter[aBound];
        }

        /// <summary>
        /// The parameter's value shown (aToDisplay) or entered as text, through its conversion function if the
        /// description names one ("$dir" in the argument list is 1 towards the display, 0 back).
        /// </summary>
        public string Convert(CDtmParameter aParameter, bool aToDisplay, string aText)
        {
            foreach (CPrivateFunction function in m_Functions)
                if (function.Kind == "convert" && function.Parameter == aParameter.ID)
                    return RunFunction(function, BuildArguments(function, aParameter, aText, aToDisplay ? "1" : "0")) as string;
            return aText;
        }

        /// <summary>
        /// The argument cells of a function: bound to the parameters its list names ("=text" is a constant,
        /// "$dir" the direction); aDetached gets a cell of its own holding aText.
        /// </summary>
        public CFunctionArgument[] BuildArguments(CPrivateFunction aFunction, CDtmParameter aDetached, string aText, string aDirection = "0")
        {
            // There is one cell per argument token, in order. For tokens "P1", "=10", "$dir", the
            // cells are bound to P1's value, the constant "10" and the direction; an unknown token
            // without "=" is passed as literal text.
            CFunctionArgument[] args = new CFunctionArgument[aFunction.Arguments.Length];
            for (int i = 0; i < args.Length; i++)
            {
                string token = aFunction.Arguments[i];
                CDtmParameter parameter;
                if (token == "$dir")
                    args[i] = new CFunctionArgument(null, token, aDirection);
                else if (m_ById.TryGetValue(token, out parameter))
                    args[i] = parameter == aDetached ? new CFunctionArgument(null, token, aText) : new CFunctionArgument(parameter, token, parameter.Value);
                else
                    args[i] = new CFunctionArgument(null, token, token.StartsWith("=") ? token.Substring(1) : token);
            }
            return args;
        }

        /// <summary>Calls the private function with its cells; a function that fails is logged and gives null.</summary>
        public object RunFunction(CPrivateFunction aFunction, IFunctionArgument[] aArgs)
        {
            try
            {
                // The method is resolved against the installation path and invoked without an
                // instance, with the cells and the application environment as its two arguments.
                return aFunction.GetMethod(m_RTContext.XmlHelpers.AppPath).Invoke(null, new object[] { aArgs, m_AppEnvironment });
            }
            catch (Exception ex)
            {
                // Invoking through reflection wraps the method's own exception, so the inner one
                // is logged when present.
                Exception inner = ex.InnerException ?? ex;
                m_RTContext.LogErrorMessage(aFunction.Method + ": " + inner.Message);
                return null;
            }
        }

        #endregion

        #region IRTDataModel

        public void CreateDataModel(CRTDtmInit aDtmInit)
        {
            SetDefaults();
        }

        /// <summary>
        /// Starts the upload (or download) of the parameters under the path; a download leaves read-only
        /// parameters out.
        /// </summary>
        public bool TriggerUpDownload(string aInvokeId, string aParameterPath, bool abDownload)
        {
            List<IRTCommand> commands = new List<IRTCommand>();
            List<CDtmParameter> items = new List<CDtmParameter>();
            IRTParameterList list = GetParameterList(aParameterPath);
            CollectLeaves(list, (CDtmParameter)list.First(), items);
            foreach (CDtmParameter parameter in items)
            {
                // A download writes each parameter's current value; an upload reads with aStore
                // true, so the value read goes into the parameter. Parameters without a command
                // are dropped, and read-only ones are dropped from downloads only.
                IRTCommand command = abDownload ? CreateCommand(parameter.ID, parameter.Value, false) : CreateCommand(parameter.ID, null, true);
                if (command != null && !(abDownload && (parameter.Flags & TParameterFlags.ReadOnly) != 0))
                    commands.Add(command);
            }
            CDtmCommandList commandList = new CDtmCommandList(commands, abDownload);
            return abDownload ? m_RTContext.OnlineParameters.DownloadRequest(aInvokeId, commandList, false)
                              : m_RTContext.OnlineParameters.UploadRequest(aInvokeId, commandList, false);
        }

        private static void CollectLeaves(IRTParameterList aList, CDtmParameter aParameter, List<CDtmParameter> aLeaves)
        {
            // Walks the siblings from the given parameter and descends into each directory, so
            // only non-directory parameters are collected, in tree order.
            for (; aParameter != null; aParameter = (CDtmParameter)aList.NextOf(aParameter))
                if (aParameter.IsDirectory)
                    CollectLeaves(aList, (CDtmParameter)aList.FirstChildOf(aParameter), aLeaves);
                else
                    aLeaves.Add(aParameter);
        }

        public bool CancelUpDownload(string aInvokeId)
        {
            return m_RTContext.OnlineParameters.CancelUpDownload(aInvokeId);
        }

        /// <summary>The protocol of the device's bus; none in a model without communication.</summary>
        public virtual CRTCommProtocol CreateCommProtocol()
        {
            return null;
        }

        /// <summary>
        /// A command that reads (aValue null) or writes one item: a parameter id, or an object index the
        /// bus addresses directly; aStore: the value read goes into the parameter.
        /// </summary>
        public virtual IRTCommand CreateCommand(string aItem, string aValue, bool aStore)
        {
            return null;
        }

        /// <summary>The private functions' connection to the device while the frame has set a channel.</summary>
        public ICommunication Communication
        {
            get
            {
                // The property is null while the frame has set no channel or the model has no
                // protocol; otherwise one connection object is created on first use and reused.
                if (m_RTContext.Communicator.FdtCommunication == null || CreateCommProtocol() == null)
                    return null;
                if (m_Communication == null)
                    m_Communication = new CDtmCommunication(this);
                return m_Communication;
            }
        }

        public IRTParameterList GetParameterList(string aParameterPath, CRTFunctionCall aFunctionCall = null)
        {
            // An empty path or "/" gives every block; any other path gives a list holding the one
            // parameter found, or an empty list.
            if (string.IsNullOrEmpty(aParameterPath) || aParameterPath == "/")
                return new CDtmParameterList(this, m_Blocks);
            List<CDtmParameter> top = new List<CDtmParameter>();
            CDtmParameter parameter = Lookup(aParameterPath);
            if (parameter != null)
                top.Add(parameter);
            return new CDtmParameterList(this, top);
        }

        public IRTChannelList GetChannelList()
        {
            return null;
        }

        public object this[IRTDataModel.RTDtmPropertyKey aKey]
        {
            get
            {
                // Every property comes from the Dtm element's attributes; the date is parsed in
                // invariant culture, and any key not listed returns the version.
                XmlElement dtm = (XmlElement)m_Description.SelectSingleNode("Dtm");
                switch (aKey)
                {
                    case IRTDataModel.RTDtmPropertyKey.DtmDate:
                        return DateTime.Parse(dtm.GetAttribute("date"), CultureInfo.InvariantCulture);
                    case IRTDataModel.RTDtmPropertyKey.DtmDescriptor:
                        return dtm.GetAttribute("descriptor");
                    case IRTDataModel.RTDtmPropertyKey.DtmName:
                        return dtm.GetAttribute("name");
                    case IRTDataModel.RTDtmPropertyKey.DtmVendor:
                        return dtm.GetAttribute("vendor");
                    default:
                        return dtm.GetAttribute("version");
                }
            }
        }

        public object get_DeviceData(IRTDataModel.RTDeviceDataKey aKey)
        {
            return m_DeviceData[aKey];
        }

        public void set_DeviceData(IRTDataModel.RTDeviceDataKey aKey, object aValue)
        {
            m_DeviceData[aKey] = aValue;
        }

        public CRTDtmDataState.RTDtmDataSetState DataSetState
        {
            get { return m_DataSetState; }
            set { m_DataSetState = value; }
        }

        #endregion

        #region IRTPersist: the values are saved with the instance

        public void InitNew(CRTDtmInit aDtmInit)
        {
            SetDefaults();
        }

        public void ReadFromPropBag(CRTPropertyBag aPropBag)
        {
            foreach (CDtmParameter parameter in m_ById.Values)
            {
                // A missing value falls back to the "default" attribute, and missing flags keep
                // the parameter's current flags.
                parameter.Value = (string)aPropBag.ReadProperty(PROPERTY_PREFIX + parameter.ID, parameter["default"]);
                parameter.Flags = (TParameterFlags)aPropBag.ReadProperty(PROPERTY_PREFIX + parameter.ID + ".Flags", parameter.Flags);
            }
            foreach (IRTDataModel.RTDeviceDataKey key in Enum.GetValues(typeof(IRTDataModel.RTDeviceDataKey)))
                m_DeviceData[key] = aPropBag.ReadProperty(PROPERTY_PREFIX + key, null);
        }

        public void WriteToPropBag(CRTPropertyBag aPropBag)
        {
            foreach (CDtmParameter parameter in m_ById.Values)
            {
                aPropBag.WriteProperty(PROPERTY_PREFIX + parameter.ID, parameter.Value, null);
                aPropBag.WriteProperty(PROPERTY_PREFIX + parameter.ID + ".Flags", parameter.Flags, null);
            }
            foreach (DictionaryEntry entry in m_DeviceData)
                if (entry.Value != null)
                    aPropBag.WriteProperty(PROPERTY_PREFIX + entry.Key, entry.Value, null);
        }

        #endregion
    }
}
