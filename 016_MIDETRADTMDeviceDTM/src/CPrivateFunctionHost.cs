using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using MIDETRA.DTM.PrivateFunctions;

namespace MIDETRA.DTM.DeviceDTM.Business
{
    /// <summary>
    /// A private function the description names: Method ("Namespace.Class.Method") with its argument list, and
    /// what it is for (Kind: rule, convert, limit, gui, invoke). The list is the attribute "args" (separated by
    /// blanks) or, for constants with blanks, one Arg element per argument.
    /// </summary>
    public class CPrivateFunction
    {
        private static readonly Dictionary<string, MethodInfo> s_Methods = new Dictionary<string, MethodInfo>();
        private readonly XmlElement m_Description;

        public CPrivateFunction(XmlElement aDescription)
        {
            m_Description = aDescription;
            Arguments = aDescription.GetAttribute("args").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            XmlNodeList args = aDescription.SelectNodes("Arg");
            if (args.Count > 0)
            {
                Arguments = new string[args.Count];
                for (int i = 0; i < args.Count; i++)
                    Arguments[i] = args[i].InnerText;
            }
        }

        public readonly string[] Arguments;
        public string Kind { get { return m_Description.GetAttribute("kind"); } }
        public string Method { get { return m_Description.GetAttribute("method"); } }
        /// <summary>The parameter a conversion, limit or post-edit rule belongs to.</summary>
        public string Parameter { get { return m_Description.GetAttribute("parameter"); } }
        /// <summary>"min" or "max" for a limit.</summary>
        public string Bound { get { return m_Description.GetAttribute("bound"); } }
        /// <summary>The title of an extern control.</summary>
        public string Label { get { return m_Description.GetAttribute("label"); } }
        /// <summary>The FDT function id of an invokable function or extern control.</summary>
        public string FunctionId { get { return m_Description.GetAttribute("functionId"); } }

        /// <summary>A rule runs on an edit of its parameter, or of any of its arguments if it names none.</summary>
        public bool IsTriggeredBy(string aParameterId)
        {
            return Parameter.Length > 0 ? Parameter == aParameterId : Array.IndexOf(Arguments, aParameterId) >= 0;
        }

        /// <summary>
        /// Finds the method in the assemblies deployed beside the driver: the one named like the class's
        /// namespace (or a shorter prefix of it) first, then any other.
        /// </summary>
        public MethodInfo GetMethod(string aAppPath)
        {
            MethodInfo method;
            lock (s_Methods)
            {
                if (s_Methods.TryGetValue(Method, out method))
                    return method;
                string typeName = Method.Substring(0, Method.LastIndexOf('.'));
                List<string> files = new List<string>();
                for (string prefix = typeName; prefix.LastIndexOf('.') > 0; prefix = prefix.Substring(0, prefix.LastIndexOf('.')))
                    files.Add(Path.Combine(aAppPath, prefix.Substring(0, prefix.LastIndexOf('.')) + ".dll"));
                files.AddRange(Directory.GetFiles(aAppPath, "*.dll"));
                Type type = null;
                foreach (string file in files)
                {
                    if (!File.Exists(file))
                        continue;
                    try
                    {
                        type = Assembly.LoadFrom(file).GetType(typeName);
                    }
                    catch (BadImageFormatException)
                    {
                    }
                    if (type != null)
                        break;
                }
                if (type == null)
                    throw new TypeLoadException("Private function class " + typeName + " not found in " + aAppPath);
                method = type.GetMethod(Method.Substring(typeName.Length + 1), new[] { typeof(IFunctionArgument[]), typeof(IAppEnvironment) });
                if (method == null)
                    throw new MissingMethodException(typeName, Method.Substring(typeName.Length + 1));
                s_Methods[Method] = method;
                return method;
            }
        }
    }

    /// <summary>
    /// An argument cell of a private function: bound to one parameter (or holding a constant); the function
    /// changes the cell, and Commit hands value and flags on to the parameter.
    /// </summary>
    public class CFunctionArgument : IFunctionArgument
    {
        private readonly CDtmParameter m_Parameter;
        private readonly string m_ID;

        public CFunctionArgument(CDtmParameter aParameter, string aID, string aValue)
        {
            m_Parameter = aParameter;
            m_ID = aID;
            Value = aValue ?? "";
            if (aParameter != null)
                ParameterFlags = aParameter.Flags;
        }

        /// <summary>The parameter the cell is bound to; null for a constant.</summary>
        public CDtmParameter Parameter
        {
            get { return m_Parameter; }
        }

        public string Value { get; set; }

        public int IntValue
        {
            get { return (int)DoubleValue; }
            set { Value = value.ToString(CultureInfo.InvariantCulture); }
        }

        public double DoubleValue
        {
            get
            {
                if (Value.Length == 0)
                    return 0;
                string text = Value.Trim();
                if (text.StartsWith("0x", StringComparison.OrdinalIgnoreCase))
                    return System.Convert.ToInt64(text.Substring(2), 16);
                return double.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture);
            }
            set { Value = value.ToString("r", CultureInfo.InvariantCulture); }
        }

        public TParameterFlags ParameterFlags { get; set; }
        public TTreeItemFlags TreeItemFlags { get; set; }

        public string ID
        {
            get { return m_ID; }
        }

        public int IconIndex { get; set; }

        public void Commit()
        {
            if (m_Parameter == null)
                return;
            m_Parameter.Value = Value;
            m_Parameter.Flags = ParameterFlags;
        }
    }

    /// <summary>
    /// What the driver tells its private functions about itself and its host.
    /// </summary>
    public class CAppEnvironment : IAppEnvironment
    {
        private readonly CDtmDataModel m_Model;

        public CAppEnvironment(CDtmDataModel aModel)
        {
            m_Model = aModel;
        }

        public string VersionInformationName
        {
            get { return m_Model.ModuleName; }
        }

        public string SystemTag
        {
            get { return m_Model.RTContext.SystemTag; }
        }

        public string Language
        {
            get { return new CultureInfo(m_Model.RTContext.CurrentLanguageId).ThreeLetterISOLanguageName; }
        }

        public bool PrivateDialogEnabled
        {
            get { return m_Model.RTContext.PrivateDialogEnabled; }
        }

        public string AppPath
        {
            get { return m_Model.RTContext.XmlHelpers.AppPath; }
        }

        public ICommunication Communication
        {
            get { return m_Model.Communication; }
        }

        public DialogResult ShowMessage(string a_strText, string a_strCaption, MessageBoxButtons a_buttons, MessageBoxIcon a_icon, MessageBoxDefaultButton a_defaultButton)
        {
            return m_Model.RTContext.DisplayMessage(a_strText, a_strCaption, a_buttons, a_icon, a_defaultButton);
        }
    }
}
