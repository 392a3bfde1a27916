namespace MIDETRA.DTM.PrivateFunctions
{
    /// <summary>
    /// Class of a device's or channel's response to a request.
    /// </summary>
    public enum TResponseCodeClass
    {
        Information,
        Warn,
        Error,
        PROPERTY_FAILED,
        BAD_COMMUNICATION,
        COMMUNICATION_FAILED
    }

    /// <summary>
    /// Result of one communication request.
    /// </summary>
    public interface ICommunicationItemEventArgs
    {
        /// <summary>The item (parameter id) the request was for.</summary>
        string Item { get; }
        /// <summary>The class of the response.</summary>
        TResponseCodeClass ResponseCodeClass { get; }
        /// <summary>The response as text.</summary>
        string ResponseCodeText { get; }
    }

    /// <summary>
    /// Result of a read request.
    /// </summary>
    public interface IReadItemEventArgs : ICommunicationItemEventArgs
    {
        /// <summary>The value read, as string.</summary>
        string Value { get; }
        /// <summary>The value read, as double.</summary>
        double DoubleValue { get; }
    }

    public delegate void ReadResultEventHandler(IReadItemEventArgs a_args);

    public delegate void CommunicationResultEventHandler(ICommunicationItemEventArgs a_args);

    /// <summary>
    /// Asynchronous reads and writes of device parameters; results come back as events.
    /// </summary>
    public interface ICommunication
    {
        void readAsync(string a_strItem);
        void readAsyncGroup(string[] a_strItems);
        void writeAsyncGroup(string[] a_strItems, string[] a_strValues);
        void abortAllAsync();
        event ReadResultEventHandler ReadAsyncEvent;
        event CommunicationResultEventHandler WriteAsyncEvent;
        event CommunicationResultEventHandler ErrorAsyncEvent;
    }
}
