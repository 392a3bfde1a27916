// Stand-in for the frame's Foundation Fieldbus H1 communication channel (IFdtCommunication) and the positioner
// behind it: the channel answers each request asynchronously through the requester's IFdtCommunicationEvents,
// as a channel does; the device is a parameter store addressed by block and index.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;
using System.Xml;
using Jigfdt.Fdt100;

namespace FdtFrame
{
    /// <summary>
    /// A Foundation Fieldbus positioner: object index -> stored bytes. Reads answer the stored bytes, writes
    /// store theirs; an index it lacks answers with an error.
    /// </summary>
    public class CFFDevice
    {
        /// <summary>
        /// Builds a parameter store from a device description XML. Each key is the block index plus
        /// the parameter index, and the default value is replaced by a given value where the id
        /// matches. Float entries are then added at 3000-3009, and five 100-sample series at
        /// 3100-3599. Numbers are stored big-endian. The channel accepts connections only for its
        /// one protocol GUID and keeps each requester's callback under a new reference. It answers
        /// connect, read, write and disconnect by calling that callback from a thread-pool thread
        /// after ResponseTime milliseconds. Reading an index missing from the store gives a
        /// CommunicationError. Abort drops the connection without an answer, and the sequence calls
        /// do nothing but return true.
        /// </summary>
        public readonly Dictionary<int, byte[]> Store = new Dictionary<int, byte[]>();

        /// <summary>
        /// The positioner's objects as its driver's device description lists them (block index + index, default
        /// value by data type), then the values given (description id -> value), the histogram items at 3000-3009
        /// and the pressure data logger's series at 3100-3599 (time, x, w, e, pressure; 100 samples each).
        /// </summary>
        public CFFDevice(string aDescriptionFile, IDictionary<string, string> aValues)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(aDescriptionFile);
            foreach (XmlElement parameter in doc.SelectNodes("//Block/Parameter"))
            {
                int index = int.Parse(((XmlElement)parameter.ParentNode).GetAttribute("index")) + int.Parse(parameter.GetAttribute("index"));
                string id = parameter.GetAttribute("id");
                string value = aValues.ContainsKey(id) ? aValues[id] : parameter.GetAttribute("default");
                Store[index] = Encode(parameter.GetAttribute("type"), value, parameter.GetAttribute("length"));
            }
            for (int i = 0; i < 10; i++)
                Store[3000 + i] = Encode("Float", (10 * i + 5).ToString(CultureInfo.InvariantCulture), "");
            // 100 samples of the logger's ring buffer (oldest at 70): time (0.1 s), x, w, e (%), output pressure (mbar)
            for (int i = 0; i < 100; i++)
            {
                double x = 50 + 40 * Math.Sin(i / 8.0);
                double[] sample = { 500 + (i + 30) % 100, x, 50, 50 - x, 1500 + 15 * x };
                for (int j = 0; j < sample.Length; j++)
                    Store[3100 + 100 * j + i] = Encode("Float", sample[j].ToString(CultureInfo.InvariantCulture), "");
            }
        }

        private static byte[] Encode(string aType, string aValue, string aLength)
        {
            double number;
            double.TryParse(aValue, NumberStyles.Float, CultureInfo.InvariantCulture, out number);
            byte[] bytes;
            switch (aType)
            {
                case "Float": bytes = BitConverter.GetBytes((float)number); break;
                case "Unsigned8": case "Integer8": return new[] { (byte)(int)number };
                case "Unsigned16": case "Integer16": bytes = BitConverter.GetBytes((short)number); break;
                case "Unsigned32": case "Integer32": bytes = BitConverter.GetBytes((int)(long)number); break;
                default:
                    bytes = new byte[int.Parse(aLength)];
                    for (int i = 0; i < aValue.Length && i < bytes.Length; i++)
                        bytes[i] = (byte)aValue[i];
                    return bytes;
            }
            if (BitConverter.IsLittleEndian)
                Array.Reverse(bytes);
            return bytes;
        }
    }

    public class CFdtChannel : IFdtCommunication
    {
        public const string FFH1_GUID = "036D1691-387B-11D4-86E1-00E0987270B9";
        private const string NS = "x-schema:FDTFFH1CommunicationSchema.xml";
        private readonly Dictionary<string, IFdtCommunicationEvents> m_Connections = new Dictionary<string, IFdtCommunicationEvents>();
        public readonly CFFDevice Device;
        /// <summary>How long the device takes to answer a request (ms).</summary>
        public int ResponseTime = 10;

        public CFdtChannel(CFFDevice aDevice)
        {
            Device = aDevice;
        }

        private void Answer(Action aResponse)
        {
            ThreadPool.QueueUserWorkItem(delegate
            {
                Thread.Sleep(ResponseTime);
                aResponse();
            });
        }

        private static XmlElement Parse(string aFrame)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(aFrame);
            return (XmlElement)doc.DocumentElement.FirstChild;
        }

        private static string Response(string aName, string aReference, string aAttributes)
        {
            return "<FDT xmlns=\"" + NS + "\"><" + aName + " communicationReference=\"" + aReference + "\"" + aAttributes + "/></FDT>";
        }

        public bool ConnectRequest(IFdtCommunicationEvents callBack, string invokeId, string protocolId, string fieldbusFrame)
        {
            if (string.Compare(protocolId, FFH1_GUID, StringComparison.OrdinalIgnoreCase) != 0)
                return false;
            string reference = Guid.NewGuid().ToString();
            lock (m_Connections)
                m_Connections[reference] = callBack;
            Answer(() => callBack.OnConnectResponse(invokeId, Response("ConnectResponse", reference, "")));
            return true;
        }

        private IFdtCommunicationEvents Connection(XmlElement aRequest, bool aRemove)
        {
            string reference = aRequest.GetAttribute("communicationReference");
            IFdtCommunicationEvents callBack;
            lock (m_Connections)
            {
                if (!m_Connections.TryGetValue(reference, out callBack))
                    return null;
                if (aRemove)
                    m_Connections.Remove(reference);
            }
            return callBack;
        }

        public bool TransactionRequest(string invokeId, string fieldbusFrame)
        {
            XmlElement request = Parse(fieldbusFrame);
            IFdtCommunicationEvents callBack = Connection(request, false);
            if (callBack == null)
                return false;
            string reference = request.GetAttribute("communicationReference");
            int index = int.Parse(request.GetAttribute("index"), CultureInfo.InvariantCulture);
            string response;
            lock (Device.Store)
            {
                byte[] data;
                if (request.LocalName == "WriteRequest")
                {
                    Device.Store[index] = Hex(request.GetAttribute("data"));
                    response = Response("WriteResponse", reference, " index=\"" + index + "\"");
                }
                else if (Device.Store.TryGetValue(index, out data))
                    response = Response("ReadResponse", reference, " index=\"" + index + "\" data=\"" + BitConverter.ToString(data).Replace("-", "") + "\"");
                else
                    response = "<FDT xmlns=\"" + NS + "\"><CommunicationError communicationError=\"dtmSpecific\" tag=\"" + index +
                               "\" errorCode=\"0607\" descriptor=\"Object does not exist\"/></FDT>";
            }
            Answer(() => callBack.OnTransactionResponse(invokeId, response));
            return true;
        }

        private static byte[] Hex(string aHex)
        {
            byte[] bytes = new byte[aHex.Length / 2];
            for (int i = 0; i < bytes.Length; i++)
                bytes[i] = byte.Parse(aHex.Substring(2 * i, 2), NumberStyles.HexNumber);
            return bytes;
        }

        public bool DisconnectRequest(string invokeId, string fieldbusFrame)
        {
            XmlElement request = Parse(fieldbusFrame);
            IFdtCommunicationEvents callBack = Connection(request, true);
            if (callBack == null)
                return false;
            Answer(() => callBack.OnDisconnectResponse(invokeId, Response("DisconnectResponse", request.GetAttribute("communicationReference"), "")));
            return true;
        }

        public void Abort(string fieldbusFrame)
        {
            Connection(Parse(fieldbusFrame), true);
        }

        public string GetSupportedProtocols()
        {
            return "<FDT xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\"><fdt:BusCategories><fdt:BusCategory busCategory=\"" + FFH1_GUID + "\"/></fdt:BusCategories></FDT>";
        }

        public bool SequenceBegin(string fieldbusFrame) { return true; }
        public bool SequenceStart(string fieldbusFrame) { return true; }
        public bool SequenceEnd(string fieldbusFrame) { return true; }
    }
}
