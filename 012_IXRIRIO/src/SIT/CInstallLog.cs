using System;
using System.IO;
using System.Text;

namespace IXRIRIO.SIT
{

	// provides access to a log string which is filled by more than one object
	public class CInstallLog
	{

		private static StringBuilder m_stringBuilder = null;

		private static object m_LockObject = new Object();

		// If the install or uninstall does not complete normally, the
		// log is lost. To ensure a log regardless of process execution we have to
		// write the log manually direct to file.
		// However .NET makes it quite difficult to write a text file without buffering
		// so we write the UTF-8-encoded log directly so that if the operation is
		// interrupted we can read the log as string afterwards.
		private static FileStream m_directLogFileStream = null;
		private static string m_strDirectFileName = 
			Path.Combine( Path.Combine( Environment.GetFolderPath( Environment.SpecialFolder.CommonProgramFiles ), "SIT" ),
			Guid.NewGuid().ToString( "N" ) + ".log" );

		public static void writeLogLine( string a_strMessage )
		{
			lock( m_LockObject )
			{
				if( m_stringBuilder == null )
					m_stringBuilder = new StringBuilder( 1024 * 512 );

				m_stringBuilder.Append( a_strMessage );
				m_stringBuilder.Append( "\r\n" );

				// Write direct to file
				try
				{
					if( m_directLogFileStream == null )
						m_directLogFileStream = new FileStream( m_strDirectFileName, FileMode.Create, 
							FileAccess.Write, FileShare.None, 1, FileOptions.WriteThrough );

					byte[] aText = Encoding.UTF8.GetBytes( a_strMessage + "\r\n" );
					m_directLogFileStream.Write( Encoding.UTF8.GetBytes( a_strMessage + "\r\n" ),
						0, aText.Length );
				}
				catch
				{
				}

			}
		}

		public static void clearLog()
		{
			lock( m_LockObject )
			{
				m_stringBuilder = null;
				if( m_directLogFileStream != null )
				{
					try
					{
						m_directLogFileStream.Close();
						m_directLogFileStream = null;
						File.Delete( m_strDirectFileName );

					}
					catch
					{
					}
				}
	
			}
		}

		public static string getLogString()
		{
			if( m_stringBuilder == null )
				return null;
			return m_stringBuilder.ToString();
		}

	}
}
