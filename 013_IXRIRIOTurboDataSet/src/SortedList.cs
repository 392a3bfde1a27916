using System;

namespace IXRIRIO.TurboDataSet
{
    /// <summary>
    /// Key-ordered list of key/value pairs, enumerated as DictionaryEntry in key order.
    /// </summary>
    [Serializable]
    public class SortedList : System.Collections.SortedList
    {
    }
}
