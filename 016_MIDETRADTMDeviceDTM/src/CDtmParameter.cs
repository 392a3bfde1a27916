/*
 * Models the device description as a tree of text-valued parameters and serves it to the runtime.
 * A node whose Children list is set is a block, and any other node is a leaf that holds its value
 * as text together with its flags. Attributes are read live from the description element, and full
 * names are built up through the parent chain. Values pass through the owning data model on the
 * way in (SetValue) and on the way out for documentation (Convert). CDtmParameterList walks the
 * tree from a chosen set of top items and passes name lookups on to the model.
 */
using System.Collections.Generic;
using System.Xml;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.PrivateFunctions;

namespace MIDETRA.DTM.DeviceDTM.Business
{
    /// <summary>
    /// A parameter of the device description, or a block (directory) holding parameters.
    /// </summary>
    public class CDtmParameter : IRTParameter
    {
        private readonly CDtmDataModel m_Model;
        private readonly CDtmParameter m_Parent;
        private readonly XmlElement m_Description;

        public List<CDtmParameter> Children;
        public string Value;
        public TParameterFlags Flags;

        public CDtmParameter(CDtmDataModel aModel, CDtmParameter aParent, XmlElement aDescription)
        {
            m_Model = aModel;
            m_Parent = aParent;
            m_Description = aDescription;
        }

        /// <summary>An attribute of the parameter's description; empty if not given.</summary>
        public string this[string aAttribute]
        {
            // XmlElement.GetAttribute returns an empty string for a missing attribute, so callers
            // test Length rather than null.
            get { return m_Description.GetAttribute(aAttribute); }
        }

        public CDtmParameter Parent
        {
            get { return m_Parent; }
        }

        /// <summary>The id that function argument lists name (blocks: their name).</summary>
        public string ID
        {
            // Blocks are named by "name" and leaves by "id", so a leaf's "name" attribute is never
            // used here.
            get { return IsDirectory ? this["name"] : this["id"]; }
        }

        public string FullName
        {
            // Built recursively: a root block "AI" gives "/" + "AI" + "/" = "/AI/", and its leaf
            // "PV" then gives "/AI/" + "PV" = "/AI/PV".
            get { return (m_Parent == null ? "/" : m_Parent.FullName) + ID + (IsDirectory ? "/" : ""); }
        }

        public string Label
        {
            // Falls back to ID when the label attribute is missing or empty.
            get { return this["label"].Length > 0 ? this["label"] : ID; }
        }

        public bool IsDirectory
        {
            // Only a non-null Children list makes a block, so a block with an empty list still
            // counts as a directory.
            get { return Children != null; }
        }

        object IRTParameter.Value
        {
            get { return Value; }
            // Non-string values are stored as their ToString text, and null stays null.
            set { Value = value == null ? null : value.ToString(); }
        }

        public bool ReadFromDtmVariable(XmlElement aDOMNode)
        {
            // Only the first Variant child is applied, and its SetValue result is returned; with
            // no Variant the value stays unchanged and the call reports success.
            foreach (XmlNode node in aDOMNode.ChildNodes)
                if (node.LocalName == "Variant")
                    return m_Model.SetValue(this, ((XmlElement)node).GetAttribute("value"));
            return true;
        }

        public bool WriteToDtmVariable(XmlElement aDOMNode)
        {
            CRTXmlHelpers xml = m_Model.RTContext.XmlHelpers;
            xml.AddAttribute("descriptor", Label, aDOMNode);
            // The state attribute is written only when some flag is set.
            if (Flags != TParameterFlags.None)
                xml.AddAttribute("state", Flags.ToString(), aDOMNode);
            XmlElement variant = xml.AddElement("fdt:Variant", aDOMNode);
            xml.AddAttribute("dataType", this["type"], variant);
            xml.AddAttribute("value", Value, variant);
            if (this["unit"].Length > 0)
                xml.AddAttribute("unit", this["unit"], variant);
            return true;
        }

        public bool WriteToDocVariable(XmlElement aDOMNode)
        {
            CRTXmlHelpers xml = m_Model.RTContext.XmlHelpers;
            // Writes the model's converted value, or the raw text when Convert returns null.
            xml.AddAttribute("value", m_Model.Convert(this, true, Value) ?? Value, aDOMNode);
            if (this["unit"].Length > 0)
                xml.AddAttribute("unit", this["unit"], aDOMNode);
            return true;
        }
    }

    /// <summary>
    /// A view on the parameter tree: the given top items and everything below them.
    /// </summary>
    public class CDtmParameterList : IRTParameterList
    {
        private readonly CDtmDataModel m_Model;
        private readonly List<CDtmParameter> m_Top;

        public CDtmParameterList(CDtmDataModel aModel, List<CDtmParameter> aTop)
        {
            m_Model = aModel;
            m_Top = aTop;
        }

        public IRTParameter First()
        {
            return m_Top.Count > 0 ? m_Top[0] : null;
        }

        public IRTParameter FirstChildOf(IRTParameter aCurrent)
        {
            List<CDtmParameter> children = ((CDtmParameter)aCurrent).Children;
            return children != null && children.Count > 0 ? children[0] : null;
        }

        public IRTParameter NextOf(IRTParameter aCurrent)
        {
            CDtmParameter current = (CDtmParameter)aCurrent;
            // Top items count as siblings of one another even if their tree parents differ; any
            // other item steps along its parent's children.
            List<CDtmParameter> siblings = m_Top.Contains(current) ? m_Top : current.Parent.Children;
            int index = siblings.IndexOf(current) + 1;
            // Returns null after the last sibling, which ends that level of the walk.
            return index < siblings.Count ? siblings[index] : null;
        }

        public IRTParameter Lookup(string aFullName)
        {
            return m_Model.Lookup(aFullName);
        }
    }
}
