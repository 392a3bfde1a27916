/*
 * Encodes and decodes Foundation Fieldbus H1 communication XML and turns parameter values into
 * bytes and back. For each transaction the protocol builds a packet carrying the communication
 * reference it holds, and the command adds the index and, for a write, the data. The packet is
 * then serialised. On the response side the protocol parses the XML and checks that the schema
 * type is the one expected. It records the error state, keeps the reference from a connect
 * response for later requests, and passes the packet to the command. The command converts between
 * its text Value and typed bytes according to the parameter's "type" attribute, and it can store a
 * read value back into the parameter.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.FDT.Runtime.Comm;

namespace MIDETRA.DTM.DeviceDTM.Business
{
    /// <summary>
    /// One Foundation Fieldbus H1 request or response: the communication reference, the object index and the
    /// data (hex) of a read or write, or the channel's communication error.
    /// </summary>
    public class CFFCommPacket : CRTCommPacket
    {
        /// <summary>
        /// Both the FDT root and the request or response element are created in this namespace.
        /// </summary>
        public const string NAMESPACE = "x-schema:FDTFFH1CommunicationSchema.xml";
        public int Index;

        /// <summary>
        /// Indexed by the integer value of the schema type, so each name must stay at its enum
        /// position; the empty entries are types with no element here.
        /// </summary>
        private static readonly string[] s_Names =
        {
            "", "ConnectRequest", "ConnectResponse", "DisconnectRequest", "DisconnectResponse", "", "", "ReadRequest",
            "ReadResponse", "WriteRequest", "WriteResponse", "", "", "", "", "", "CommunicationError", "Abort"
        };

        public override string CreateXML(CRTContext aRTContext, RTCommSchemaType aSchemaType)
        {
            XmlDocument doc = new XmlDocument();
            XmlElement root = (XmlElement)doc.AppendChild(doc.CreateElement("FDT", NAMESPACE));
            // The element name comes from the schema type's position in the name table.
            XmlElement element = (XmlElement)root.AppendChild(doc.CreateElement(s_Names[(int)aSchemaType], NAMESPACE));
            element.SetAttribute("communicationReference", CommunicationReference);
            // Only read and write requests carry the object index; connect, disconnect and abort
            // carry just the reference.
            if (aSchemaType == RTCommSchemaType.cstReadRequest || aSchemaType == RTCommSchemaType.cstWriteRequest)
                element.SetAttribute("index", Index.ToString(CultureInfo.InvariantCulture));
            if (aSchemaType == RTCommSchemaType.cstWriteRequest)
                element.SetAttribute("data", CRTConvStr.ByteArrayToHexStr(CommData.Bytes));
            return doc.OuterXml;
        }

        public override bool ReadXML(string aXmlString, CRTContext aRTContext)
        {
            // Resets the packet so that no value from an earlier use survives a response that
            // lacks an attribute.
            Clear();
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(aXmlString);
            XmlElement element = (XmlElement)doc.DocumentElement.FirstChild;
            // Reverse lookup: the element's local name gives back its position, which is the
            // schema type.
            SchemaCommType = (RTCommSchemaType)Array.IndexOf(s_Names, element.LocalName);
            if (SchemaCommType == RTCommSchemaType.cstCommunicationError)
                return ReadFdtCommunicationErrorElement(aRTContext, element);
            CommunicationReference = element.GetAttribute("communicationReference");
            if (element.HasAttribute("index"))
                Index = int.Parse(element.GetAttribute("index"), CultureInfo.InvariantCulture);
            if (element.HasAttribute("data"))
            {
                CommData = new CRTByteStream();
                // Data comes as hex text and is converted back into a byte stream that the command
                // evaluates.
                CommData.Bytes = CRTConvStr.HexStrToByteArray(element.GetAttribute("data"), false);
            }
            return true;
        }
    }

    /// <summary>
    /// Foundation Fieldbus H1 protocol of the communicator: connect, disconnect, read, write and abort requests;
    /// the device needs no communication init.
    /// </summary>
    public class CFFCommProtocol : CRTCommProtocol
    {
        /// <summary>
        /// Reset on every response, so it describes only the latest transaction.
        /// </summary>
        private CRTCommPacket.RTCommErrorCode m_CommError = CRTCommPacket.RTCommErrorCode.cecNone;
        private CRTCommPacket.RTFdtCommErrorInfo m_CommErrorInfo;

        public override string CreateRequestXML(CRTContext aRTContext, CRTCommPacket.RTCommSchemaType aCst, IRTCommand aCommand)
        {
            if (aCst == CRTCommPacket.RTCommSchemaType.cstCommInitRequest)
                return "";
            CFFCommPacket packet = new CFFCommPacket { CommunicationReference = m_CommunicationReference };
            // The command fills in index and data; the download flag is true only for a write, and
            // a refusal gives an empty request.
            if (aCommand != null && !aCommand.BuildTransactionRequest(aRTContext, packet, aCst == CRTCommPacket.RTCommSchemaType.cstWriteRequest))
                return "";
            return packet.CreateXML(aRTContext, aCst);
        }

        public override bool ReadResponseXML(CRTContext aRTContext, CRTCommPacket.RTCommSchemaType aCstExpected, string aXml, IRTCommand aCommand)
        {
            CFFCommPacket packet = new CFFCommPacket();
            m_CommError = CRTCommPacket.RTCommErrorCode.cecNone;
            // A parse failure or a response of another type is a failure; a communication-error
            // element supplies its own code, and any other mismatch reports an unknown error.
            if (!packet.ReadXML(aXml, aRTContext) || packet.SchemaCommType != aCstExpected)
            {
                m_CommErrorInfo = packet.CommErrorInfo;
                m_CommError = packet.SchemaCommType == CRTCommPacket.RTCommSchemaType.cstCommunicationError
                    ? packet.CommErrorInfo.CommunicationError : CRTCommPacket.RTCommErrorCode.cecUnknownError;
                return false;
            }
            if (aCstExpected == CRTCommPacket.RTCommSchemaType.cstConnectResponse)
                m_CommunicationReference = packet.CommunicationReference;
            // Without a command the matching response alone counts as success.
            return aCommand == null || aCommand.EvaluateTransactionResponse(aRTContext, packet, aCstExpected == CRTCommPacket.RTCommSchemaType.cstWriteResponse);
        }

        public override bool ValidationNotFinished
        {
            // Validation always counts as finished.
            get { return false; }
        }

        public override CRTCommPacket.RTCommErrorCode CommError
        {
            get { return m_CommError; }
        }

        public override CRTCommPacket.RTFdtCommErrorInfo CommErrorInfo
        {
            get { return m_CommErrorInfo; }
        }

        public override string ProtocolGUID
        {
            get { return CRTRegisterServices.PROTOCOL_FFH1_GUID; }
        }
    }

    /// <summary>
    /// Reads or writes one parameter (or, for a private function, one object index read as Float) by its index;
    /// Value holds the text written or read, and an upload stores what it reads into the parameter.
    /// </summary>
    public class CFFCommand : IRTCommand
    {
        /// <summary>
        /// Null for an index-only command, which is then read as Float.
        /// </summary>
        private readonly CDtmParameter m_Parameter;
        private readonly int m_Index;
        /// <summary>
        /// Whether an evaluated read writes its Value back into the parameter.
        /// </summary>
        private readonly bool m_Store;
        public string Value;

        public CFFCommand(CDtmParameter aParameter, int aIndex, string aValue, bool aStore)
        {
            m_Parameter = aParameter;
            m_Index = aIndex;
            Value = aValue;
            m_Store = aStore;
        }

        private string DataType
        {
            // With no parameter the data is always treated as Float.
            get { return m_Parameter == null ? "Float" : m_Parameter["type"]; }
        }

        public string FullName
        {
            // Index-only commands are named by their decimal index.
            get { return m_Parameter == null ? m_Index.ToString(CultureInfo.InvariantCulture) : m_Parameter.FullName; }
        }

        public CRTCommPacket.RTCommErrorCode CommError { get; set; }

        public bool BuildTransactionRequest(CRTContext aRTContext, CRTCommPacket aRequestObj, bool aDownload)
        {
            ((CFFCommPacket)aRequestObj).Index = m_Index;
            if (!aDownload)
                return true;
            CRTByteStream data = new CRTByteStream();
            double number;
            // A failed parse leaves number at 0, so unreadable text writes zero for numeric types;
            // casts truncate, so "12.7" becomes 12 for Unsigned8.
            double.TryParse(Value, NumberStyles.Float, CultureInfo.InvariantCulture, out number);
            switch (DataType)
            {
                case "Float": data.WriteSingle((float)number); break;
                case "Unsigned8": data.WriteUI1((byte)number); break;
                case "Unsigned16": data.WriteUI2((int)number); break;
                case "Unsigned32": data.WriteUI4((long)number); break;
                case "Integer8": data.WriteI1((short)number); break;
                case "Integer16": data.WriteI2((short)number); break;
                case "Integer32": data.WriteI4((int)number); break;
                // Any other type is written as ASCII text, sized by the parameter's "length"
                // attribute; this case needs a parameter, which it always has, since index-only
                // commands use Float.
                default: data.WriteString(Value ?? "", int.Parse(m_Parameter["length"], CultureInfo.InvariantCulture), CRTByteStream.RTByteStreamStringCoding.bsscASCII); break;
            }
            aRequestObj.CommData = data;
            return true;
        }

        public bool EvaluateTransactionResponse(CRTContext aRTContext, CRTCommPacket aResponseObj, bool aDownload)
        {
            if (aDownload)
                return true;
            CRTByteStream data = aResponseObj.CommData;
            // A response without data fails the read.
            if (data == null)
                return false;
            // Rewinds so that decoding starts at the first byte.
            data.Position = 0;
            switch (DataType)
            {
                // The single is widened to double and formatted round-trip, so 0.1f reads back as
                // "0.10000000149011612".
                case "Float": Value = ((double)data.ReadSingle()).ToString("r", CultureInfo.InvariantCulture); break;
                case "Unsigned8": Value = data.ReadUI1().ToString(CultureInfo.InvariantCulture); break;
                case "Unsigned16": Value = data.ReadUI2().ToString(CultureInfo.InvariantCulture); break;
                case "Unsigned32": Value = data.ReadUI4().ToString(CultureInfo.InvariantCulture); break;
                case "Integer8": Value = data.ReadI1().ToString(CultureInfo.InvariantCulture); break;
                case "Integer16": Value = data.ReadI2().ToString(CultureInfo.InvariantCulture); break;
                case "Integer32": Value = data.ReadI4().ToString(CultureInfo.InvariantCulture); break;
                // Text takes the whole stream, with trailing NUL and blank padding trimmed.
                default: Value = data.ReadString(data.Size, CRTByteStream.RTByteStreamStringCoding.bsscASCII).TrimEnd('\0', ' '); break;
            }
            // The parameter is updated only when storage was requested.
            if (m_Store)
                m_Parameter.Value = Value;
            return true;
        }
    }
}
