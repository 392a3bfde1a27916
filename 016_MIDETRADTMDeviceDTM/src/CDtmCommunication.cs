/*
 * CDtmCommandList hands the runtime a fixed command list one command at a time, with one direction
 * flag for the whole list. CDtmCommunication serves reads and writes: Enqueue builds commands
 * through the data model and queues them, then Next steps a small state machine. That machine
 * connects while offline, sends one read or write transaction at a time while online, and
 * disconnects once the queue is empty. Each response callback moves the state on and calls Next
 * again. Queue and state changes happen under a lock on m_Queue, while channel calls and events
 * happen outside it; Fail and abortAllAsync drop all open work and return to Offline.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Jigfdt.Fdt100;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.FDT.Runtime.Comm;
using MIDETRA.DTM.PrivateFunctions;

namespace MIDETRA.DTM.DeviceDTM.Business
{
    /// <summary>The commands of an upload or download, in order.</summary>
    public class CDtmCommandList : IRTCommandList
    {
        private readonly List<IRTCommand> m_Commands;
        private readonly bool m_Download;
        /// <summary>
        /// The index of the next command to hand out; First resets it to 0, so the list can be
        /// walked again.
        /// </summary>
        private int m_Next;

        public CDtmCommandList(List<IRTCommand> aCommands, bool aDownload)
        {
            m_Commands = aCommands;
            m_Download = aDownload;
        }

        public void First(ref IRTCommand aCommand, ref bool aDownLoad)
        {
            m_Next = 0;
            NextElement(ref aCommand, ref aDownLoad);
        }

        public void NextElement(ref IRTCommand aCommand, ref bool aDownLoad)
        {
            // Past the end the command is null, which ends the walk; every call reports the list's
            // single direction.
            aCommand = m_Next < m_Commands.Count ? m_Commands[m_Next++] : null;
            aDownLoad = m_Download;
        }
    }

    /// <summary>The result of one item's read, write or failure.</summary>
    public class CCommunicationItemEventArgs : IReadItemEventArgs
    {
        public CCommunicationItemEventArgs(string aItem, TResponseCodeClass aClass, string aText, string aValue)
        {
            Item = aItem;
            ResponseCodeClass = aClass;
            ResponseCodeText = aText;
            Value = aValue;
        }

        public string Item { get; private set; }
        public TResponseCodeClass ResponseCodeClass { get; private set; }
        public string ResponseCodeText { get; private set; }
        public string Value { get; private set; }

        public double DoubleValue
        {
            // A null or empty value gives 0; otherwise the value is parsed in invariant culture,
            // so "1.5e3" gives 1500 and text that is not a number throws.
            get { return string.IsNullOrEmpty(Value) ? 0 : double.Parse(Value, NumberStyles.Float, CultureInfo.InvariantCulture); }
        }
    }

    /// <summary>
    /// The private functions' reads and writes: a connection of its own on the frame's channel, one request at a
    /// time; the events are raised on the channel's thread as its responses arrive (never queued to the caller's
    /// UI thread, which may be waiting for them).
    /// </summary>
    public class CDtmCommunication : ICommunication, IFdtCommunicationEvents
    {
        private class CRequest
        {
            public string Item;
            public IRTCommand Command;
            /// <summary>
            /// True for writeAsyncGroup requests; it chooses the write or read transaction and
            /// which event reports the result.
            /// </summary>
            public bool Write;
        }

        private enum TState { Offline, Connecting, Online, Disconnecting }

        private readonly CDtmDataModel m_Model;
        private readonly CRTCommProtocol m_Protocol;
        private readonly Queue<CRequest> m_Queue = new Queue<CRequest>();
        /// <summary>
        /// The request whose transaction response is awaited; at most one is in flight at any time.
        /// </summary>
        private CRequest m_Current;
        private TState m_State = TState.Offline;

        public CDtmCommunication(CDtmDataModel aModel)
        {
            m_Model = aModel;
            m_Protocol = aModel.CreateCommProtocol();
        }

        public event ReadResultEventHandler ReadAsyncEvent;
        public event CommunicationResultEventHandler WriteAsyncEvent;
        public event CommunicationResultEventHandler ErrorAsyncEvent;

        private CRTContext RTContext
        {
            get { return m_Model.RTContext; }
        }

        public void readAsync(string a_strItem)
        {
            Enqueue(new[] { a_strItem }, null);
        }

        public void readAsyncGroup(string[] a_strItems)
        {
            Enqueue(a_strItems, null);
        }

        public void writeAsyncGroup(string[] a_strItems, string[] a_strValues)
        {
            // The values are matched to the items by index, so aValues needs at least as many
            // entries as aItems.
            Enqueue(a_strItems, a_strValues);
        }

        public void abortAllAsync()
        {
            // The abort XML is built only when a connection was started; queued and current
            // requests are dropped without error events.
            string abort = null;
            lock (m_Queue)
            {
                m_Queue.Clear();
                m_Current = null;
                if (m_State != TState.Offline)
                    abort = m_Protocol.CreateRequestXML(RTContext, CRTCommPacket.RTCommSchemaType.cstAbort, null);
                m_State = TState.Offline;
                m_Protocol.ClearComm();
            }
            if (abort != null)
                RTContext.Communicator.CommunicationSink.Abort(abort);
        }

        private void Enqueue(string[] aItems, string[] aValues)
        {
            for (int i = 0; i < aItems.Length; i++)
            {
                // aStore is false: a read's value is not stored into a parameter, but is read from
                // the command when the response arrives.
                IRTCommand command = m_Model.CreateCommand(aItems[i], aValues == null ? null : aValues[i], false);
                if (command == null)
                {
                    // An item the model has no command for gets its error event at once, while the
                    // other items are still queued.
                    RaiseError(aItems[i], "unknown item");
                    continue;
                }
                lock (m_Queue)
                    m_Queue.Enqueue(new CRequest { Item = aItems[i], Command = command, Write = aValues != null });
            }
            // Next is called once after everything is queued; if a connect or transaction is
            // already pending it does nothing, and the response handler carries on.
            Next();
        }

        /// <summary>Connects, sends the next request, or disconnects when nothing is left.</summary>
        private void Next()
        {
            CRTFdtCommunicationInterface sink = RTContext.Communicator.CommunicationSink;
            string invokeId = CRTContext.CreateInvokeId();
            string request;
            CRTCommPacket.RTCommSchemaType type;
            lock (m_Queue)
            {
                // Offline with work connects; Online, idle and with work takes the next request;
                // Online, idle and empty disconnects; Connecting, Disconnecting, busy, or Offline
                // with nothing queued sends nothing.
                if (m_State == TState.Offline && m_Queue.Count > 0)
                    type = CRTCommPacket.RTCommSchemaType.cstConnectRequest;
                else if (m_State == TState.Online && m_Current == null && m_Queue.Count > 0)
                {
                    m_Current = m_Queue.Dequeue();
                    type = m_Current.Write ? CRTCommPacket.RTCommSchemaType.cstWriteRequest : CRTCommPacket.RTCommSchemaType.cstReadRequest;
                }
                else if (m_State == TState.Online && m_Current == null)
                    type = CRTCommPacket.RTCommSchemaType.cstDisconnectRequest;
                else
                    return;
                request = m_Protocol.CreateRequestXML(RTContext, type, m_Current == null ? null : m_Current.Command);
                // The state is set before sending, so a response arriving at once on the channel
                // thread already sees it.
                m_State = type == CRTCommPacket.RTCommSchemaType.cstConnectRequest ? TState.Connecting
                        : type == CRTCommPacket.RTCommSchemaType.cstDisconnectRequest ? TState.Disconnecting : TState.Online;
            }
            // The send happens outside the lock; the channel's callbacks take the lock themselves.
            bool sent = type == CRTCommPacket.RTCommSchemaType.cstConnectRequest ? sink.ConnectRequest(this, invokeId, m_Protocol.ProtocolGUID, request)
                      : type == CRTCommPacket.RTCommSchemaType.cstDisconnectRequest ? sink.DisconnectRequest(invokeId, request)
                      : sink.TransactionRequest(invokeId, request);
            // A refused send ends the current request and every queued one with an error.
            if (!sent)
                Fail("request refused by the channel");
        }

        /// <summary>Ends every request still open with an error event.</summary>
        private void Fail(string aText)
        {
            // Open requests are collected and cleared under the lock, but their error events are
            // raised after the lock is released.
            List<CRequest> failed = new List<CRequest>();
            lock (m_Queue)
            {
                if (m_Current != null)
                    failed.Add(m_Current);
                failed.AddRange(m_Queue);
                m_Queue.Clear();
                m_Current = null;
                m_State = TState.Offline;
                m_Protocol.ClearComm();
            }
            foreach (CRequest request in failed)
                RaiseError(request.Item, aText);
        }

        private void RaiseError(string aItem, string aText)
        {
            CommunicationResultEventHandler handler = ErrorAsyncEvent;
            if (handler != null)
                handler(new CCommunicationItemEventArgs(aItem, TResponseCodeClass.Error, aText, null));
        }

        public void OnConnectResponse(string invokeId, string response)
        {
            // An unreadable connect response fails every queued request with "no connection".
            if (!m_Protocol.ReadResponseXML(RTContext, CRTCommPacket.RTCommSchemaType.cstConnectResponse, response, null))
            {
                Fail("no connection");
                return;
            }
            lock (m_Queue)
                m_State = TState.Online;
            Next();
        }

        public void OnTransactionResponse(string invokeId, string response)
        {
            CRequest request;
            lock (m_Queue)
            {
                request = m_Current;
                m_Current = null;
            }
            // A response with no current request, as after an abort cleared it, is ignored without
            // moving the state machine on.
            if (request == null)
                return;
            CRTCommPacket.RTCommSchemaType type = request.Write ? CRTCommPacket.RTCommSchemaType.cstWriteResponse : CRTCommPacket.RTCommSchemaType.cstReadResponse;
            if (!m_Protocol.ReadResponseXML(RTContext, type, response, request.Command))
                RaiseError(request.Item, m_Protocol.CommError.ToString());
            else if (request.Write)
            {
                CommunicationResultEventHandler handler = WriteAsyncEvent;
                if (handler != null)
                    handler(new CCommunicationItemEventArgs(request.Item, TResponseCodeClass.Information, "OK", null));
            }
            else
            {
                ReadResultEventHandler handler = ReadAsyncEvent;
                if (handler != null)
                    handler(new CCommunicationItemEventArgs(request.Item, TResponseCodeClass.Information, "OK", ((CFFCommand)request.Command).Value));
            }
            // After each result, the next queued request is sent, or the disconnect once the queue
            // is empty.
            Next();
        }

        public void OnDisconnectResponse(string invokeId, string response)
        {
            lock (m_Queue)
            {
                m_State = TState.Offline;
                m_Protocol.ClearComm();
            }
            // Requests queued while the disconnect was under way make Next connect again.
            Next();
        }

        public void OnAbort(string communicationReference)
        {
            Fail("aborted");
        }
    }
}
