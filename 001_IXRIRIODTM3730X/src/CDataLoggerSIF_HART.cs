/*
 * Builds a data logger control that, before each read, writes a fixed list of parameter name/value
 * pairs taken from its creation arguments, and only then requests the read group. The static
 * factory parses those arguments, prepares the instance from the application environment and
 * returns it inside an auto-scrolling container. startRead resets a write counter and issues one
 * asynchronous group write. The write event handler counts completions and starts the group read
 * once the count reaches the number of pairs; with no pairs, startRead reads at once.
 */
using System.Drawing;
using System.Windows.Forms;
using MIDETRA.DTM.PrivateFunctions;
using IXRIRIO.DTMCommonTools;
using IXRIRIO.IGfTV;

namespace IXRIRIO.DTM3730_X
{
  public class CDataLoggerSIF_HART: CDataLoggerSIF
  {
    /// <summary>
    /// Parallel arrays filled by parseHardParams: entry i of the names is written with entry i of
    /// the values.
    /// </summary>
    string[]    m_strWriteParameters;
    string[]    m_strWriteParameterValues;
    /// <summary>
    /// Write events received since the last startRead; compared with the pair count to decide when
    /// to read.
    /// </summary>
    int         m_nWriteCount = 0;
    
    public CDataLoggerSIF_HART (string a_strModule): base (a_strModule)
    {        
    }
    
    /// <summary>
    /// External function for IXRIRIO SIF creation
    /// This function creates a CKernelSIF derivate and returns a scorll control child with that CKernelSIF inside.
    /// </summary>
    public static IExternGUIControl DataLoggerSIF_HART (IFunctionArgument[] a_args, IAppEnvironment a_appEnv)
    {
      CCommon.logCall (a_args);

      CDataLoggerSIF_HART dataLoggerSIF = new CDataLoggerSIF_HART (a_appEnv.VersionInformationName);

      int nOffset = 0;
      // The offset starts at zero and is advanced past each consumed argument, so the order in
      // which the parsers run matters.
      dataLoggerSIF.applyCreateParameters (a_args, a_appEnv, ref nOffset);

      dataLoggerSIF.checkAppEnv (a_appEnv);
	    dataLoggerSIF.systemTag = a_appEnv.SystemTag;
	    dataLoggerSIF.restoreUserSettings ();

      // configure
	    dataLoggerSIF.setLanguage (a_appEnv.Language);

      CScrollSIF actuatorSIFScroll = new CScrollSIF (dataLoggerSIF);
	    actuatorSIFScroll.AutoScroll = true;
	    actuatorSIFScroll.AutoScrollMinSize = new Size (500, 200);
	    return (IExternGUIControl) actuatorSIFScroll;
    }

    protected override void applyCreateParameters (IFunctionArgument[]  a_dataList, IAppEnvironment a_appEnv, ref int a_nOffset)
    {
      // The write pairs come first in the argument list, so they are parsed before the base class
      // reads its own arguments from the advanced offset; swapping the calls would shift every
      // index.
      parseHardParams (a_dataList, ref a_nOffset);
      base.applyCreateParameters (a_dataList, a_appEnv, ref  a_nOffset);
    }

    private void parseHardParams (IFunctionArgument[]  a_args, ref int a_nPos)
    {
      // Layout: a count N, then N name/value pairs. Example: [2, a, 1, b, 0] gives names {a, b}
      // and values {1, 0} and leaves the offset at 5.
      int nHardParameters = a_args[  a_nPos].IntValue;
      ++a_nPos;

      m_strWriteParameters = new string[nHardParameters];
      m_strWriteParameterValues = new string [nHardParameters];

      for (int nParameterCount = 0; nParameterCount < nHardParameters; ++nParameterCount)
      {
        m_strWriteParameters      [nParameterCount] = a_args[  a_nPos].Value;        
        ++a_nPos;
        m_strWriteParameterValues [nParameterCount] = a_args[  a_nPos].Value;
        ++a_nPos;
      }
    }

    protected override void startRead ()
    {
      if (m_communication == null)
        return;

      registerEvents ();

      // disable all read buttons
      m_ctrlReadButton.Enabled = false;

      // Reset before the write is issued, because the event handler compares against it to start
      // the read exactly once.
      m_nWriteCount = 0;
      if (m_strWriteParameters.Length == 0)
      {
        m_communication.readAsyncGroup (makeCommunicationGroup ());
        return;
      }
      m_communication.writeAsyncGroup (m_strWriteParameters, m_strWriteParameterValues);
    }

    protected override void registerEvents ()
    {
      base.registerEvents ();

      if (m_communication == null)
        return;

      m_communication.WriteAsyncEvent += new CommunicationResultEventHandler (m_communication_WriteAsyncEvent);
    }

    protected override void unregisterEvents ()
    {
      if (m_communication != null) m_communication.WriteAsyncEvent -= new CommunicationResultEventHandler (m_communication_WriteAsyncEvent);

      base.unregisterEvents ();
    }

    private void m_communication_WriteAsyncEvent (ICommunicationItemEventArgs a_args)
    {
      ++m_nWriteCount;

      // Equality rather than greater-or-equal means the read is requested once, when the last
      // expected write event arrives.
      if (m_nWriteCount == m_strWriteParameters.Length)
        m_communication.readAsyncGroup (makeCommunicationGroup ());
    }
  }
}
