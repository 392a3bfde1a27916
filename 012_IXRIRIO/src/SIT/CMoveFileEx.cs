using System;
using System.Reflection;
using System.Text;
using System.IO;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Collections;
using Microsoft.Win32;

namespace IXRIRIO.SIT
{
	/// <summary>
	/// Implements the moveFileEx api in more than one way.
	/// </summary>
	public class CMoveFileEx
	{
		#region Private Members

		// The win32 api import
		[DllImport("Kernel32.dll", CharSet=CharSet.Auto)]
		private static extern bool MoveFileEx( string lpExistingFileName, 
			string lpNewFileName, uint dwFlags );

		// for getting short path name to rename files on windows 9x
		[DllImport("Kernel32.dll", CharSet=CharSet.Auto)]
		private static extern uint GetShortPathName(string lpszLongPath, 
			[Out] StringBuilder lpszShortPath, uint cchBuffer);
		[DllImport("Kernel32.dll",CharSet=CharSet.Auto)]
		private static extern uint GetLongPathName(string lpszShortPath, 
			[Out] StringBuilder lpszLongPath, uint cchBuffer);


		// list of all files and folders that should be deleted at next restart
		private static ArrayList m_willDeleted = new ArrayList();
		
		// Options
		public const uint MOVEFILE_DELAY_UNTIL_REBOOT = 0x00000004;
		public const uint MOVEFILE_REPLACE_EXISTING = 0x00000001;

		// flag if a restart is needed
		static private bool m_bRestartPending = false;

		#endregion

		// true if the path is scheduled for deletion at next restart
		public static bool willBeDeleted( string a_strPath )
		{
			// loop through the list of all folders and files the system wants
			// to delete using MoveFileEx
			foreach( string strPath in m_willDeleted )
			{
				if( a_strPath.ToLower( CultureInfo.InvariantCulture ) == 
					strPath.ToLower( CultureInfo.InvariantCulture ) )
				{
					return true;
				}
			}
			return false;
		}

		// invoke the moveFileEx method the right way depending on the os version
		// All files will be added to a list that can be checked by willBeDeleted.
		public static void DeleteFile( string a_strPath )
		{
			if( System.Environment.OSVersion.Platform == PlatformID.Win32NT )
				DeleteFileNT( a_strPath );
			else
				DeleteFile9x( a_strPath );
			
			m_willDeleted.Add( a_strPath );
		}				
		
		// invoke the moveFileEx the right way
		public static void MoveFileEx( string a_strOldPath, string a_strNewPath )
		{
			CInstallLog.writeLogLine( "MoveFileEx from:" + a_strOldPath + 
				" to " + a_strNewPath );

			if( System.Environment.OSVersion.Platform == PlatformID.Win32NT )
				MoveFileExNT( a_strOldPath, a_strNewPath );
			else
				MoveFileEx9x( a_strOldPath, a_strNewPath );
		}
		
		
		// moveFileEx for windows NT and above
		private static void MoveFileExNT( string a_strOldPath, string a_strNewPath )
		{
			MoveFileEx( a_strOldPath, a_strNewPath,
				MOVEFILE_DELAY_UNTIL_REBOOT | MOVEFILE_REPLACE_EXISTING );
		}

		private static void MoveFileEx9x( string a_strOldPath, string a_strNewPath )
		{
			DeleteFile9x( a_strNewPath ); // ensure that file at new position won't be
			// overwrited. remove it at next restart
			
			string strBatFile = Environment.GetFolderPath(
				Environment.SpecialFolder.System )[0].ToString() + ":\\SITRd9x.bat";
			string strPifFile = strBatFile.Replace( ".bat", ".pif" );
			FileStream aFileStream = File.Create( strPifFile );
			Stream aInputStream = Assembly.GetExecutingAssembly().GetManifestResourceStream( 
				"SITEx.SITRD9X.dat" );
			byte[] aBuffer = new byte[4096];
			while( true )
			{
				int nLen = aInputStream.Read( aBuffer, 0, 4096 );
				if( nLen == 0 )
					break;
				aFileStream.Write( aBuffer, 0, nLen );
			}
			aFileStream.Close();
			aInputStream.Close();

			// read entire file front
			ArrayList aOldContents = new ArrayList();
			if( File.Exists( strBatFile ) )
			{
				StreamReader aReader = File.OpenText( strBatFile );
				while( true )
				{
					string strLine = aReader.ReadLine();
					if( strLine == null )
						break;
					aOldContents.Add( strLine );
				}
				aReader.Close();

				if( aOldContents.Count > 1 )
				{
					aOldContents.RemoveAt( aOldContents.Count - 1 );
					aOldContents.RemoveAt( aOldContents.Count - 1 );
				}
			}
			
			StreamWriter aWriter = File.CreateText( strBatFile );
			foreach( string strLine in aOldContents )
				aWriter.WriteLine( strLine );

			aWriter.WriteLine( "move \"" + a_strOldPath + "\" \"" + 
				a_strNewPath + "\"" );
			aWriter.WriteLine( "del \"" + strPifFile + "\"" );
			aWriter.WriteLine( "del \"" + strBatFile + "\"" );
			aWriter.Close();

			RegistryKey aRunOnceKey = 
				Registry.LocalMachine.OpenSubKey( 
					"SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\RunOnce",
					true );
			aRunOnceKey.SetValue( "SIT_Rd9x", strBatFile );
			aRunOnceKey.Close();
		}


		// Delete file on Windows NT and above
		private static void DeleteFileNT( string a_strPath )
		{
			MoveFileEx( a_strPath, null, MOVEFILE_DELAY_UNTIL_REBOOT );
		}

		
		// delete directory on Windows 9x using SITRd9x.pif
		private static void deleteDirectory9x( string a_strPath )
		{
			string strBatFile = Environment.GetFolderPath(
				Environment.SpecialFolder.System )[0].ToString() + ":\\SITRd9x.bat";
			string strPifFile = strBatFile.Replace( ".bat", ".pif" );
			FileStream aFileStream = File.Create( strPifFile );
			Stream aInputStream = Assembly.GetExecutingAssembly().GetManifestResourceStream( 
				"SITEx.SITRD9X.dat" );
			byte[] aBuffer = new byte[4096];
			while( true )
			{
				int nLen = aInputStream.Read( aBuffer, 0, 4096 );
				if( nLen == 0 )
					break;
				aFileStream.Write( aBuffer, 0, nLen );
			}
			aFileStream.Close();
			aInputStream.Close();

			// read entire file front
			ArrayList aOldContents = new ArrayList();
			if( File.Exists( strBatFile ) )
			{
				StreamReader aReader = File.OpenText( strBatFile );
				while( true )
				{
					string strLine = aReader.ReadLine();
					if( strLine == null )
						break;
					aOldContents.Add( strLine );
				}
				aReader.Close();

				if( aOldContents.Count > 1 )
				{
					aOldContents.RemoveAt( aOldContents.Count - 1 );
					aOldContents.RemoveAt( aOldContents.Count - 1 );
				}
			}
			
			StreamWriter aWriter = File.CreateText( strBatFile );
			foreach( string strLine in aOldContents )
				aWriter.WriteLine( strLine );

			aWriter.WriteLine( "rd \"" + a_strPath + "\"" );
			aWriter.WriteLine( "del \"" + strPifFile + "\"" );
			aWriter.WriteLine( "del \"" + strBatFile + "\"" );
			aWriter.Close();

			RegistryKey aRunOnceKey = 
				Registry.LocalMachine.OpenSubKey( 
				"SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\RunOnce",
				true );
			aRunOnceKey.SetValue( "SIT_Rd9x", strBatFile );
			aRunOnceKey.Close();
		}


		// Delete file on Windows 9x using the [rename] section of WININIT.INI
		private static void DeleteFile9x( string a_strPath )
		{
			// directories are removed by a batch file at next restart
			
			if( Directory.Exists( a_strPath ) )
			{
				deleteDirectory9x( a_strPath );
				return;
			}

			StringBuilder aShortPath = new StringBuilder( 256 );
			GetShortPathName( a_strPath, aShortPath, 256 );
			a_strPath = aShortPath.ToString(); 
			
			string strPath = Environment.GetFolderPath(
				Environment.SpecialFolder.System );
			if( strPath.ToLower( CultureInfo.InvariantCulture ).EndsWith( "\\system32" ) )
				strPath = strPath.Substring( 0, strPath.Length - 9 );
			if( strPath.ToLower( CultureInfo.InvariantCulture ).EndsWith( "\\system" ) )
				strPath = strPath.Substring( 0, strPath.Length - 7 );
			strPath += "\\WININIT.INI";
			string strLine = "NUL=" + a_strPath;

			ArrayList aLines = new ArrayList();
			if( File.Exists( strPath ) )
			{
				StreamReader aReader = new StreamReader( strPath, 
					System.Text.Encoding.ASCII , false );
				while( true )
				{
					string strRead = aReader.ReadLine();
					if( strRead == null )
						break;
					aLines.Add( strRead );
				}
				aReader.Close();
			}

			int nPos = -1;

			// move to [rename] section or add a new one at the end
			for( int i = 0; i < aLines.Count; i++ )
			{
				if( aLines[i].ToString().ToLower( CultureInfo.InvariantCulture ).
					Trim() == "[rename]" )
				{
					nPos = i;
					break;
				}
			}

			if( nPos < 0 )
			{
				nPos = aLines.Count;
				aLines.Add( "[rename]" );
			}


			// skip all entries in this section
			int nEnd = -1;
			for( int i = nPos + 1; i < aLines.Count; i++ )
			{
				if( aLines[i].ToString().Trim().StartsWith( "[" ) )
				{
					nEnd = i;
					break;
				}
			}
			
			if( nEnd < 0 )
			{
				aLines.Add( strLine );
			}
			else
			{
				aLines.Insert( nEnd, strLine );
			}

			StreamWriter aWriter = new StreamWriter( strPath, false, 
				System.Text.Encoding.ASCII );
			foreach( string strWriteLine in aLines )
			{
				aWriter.WriteLine( strWriteLine );
			}
			aWriter.Close();			
		}

		

		// true if any module wants to restart the system
		public static bool isRestartPending()
		{
			if( m_bRestartPending )
				return true;

			// get a list of all files and folders that are in the list to 
			// delete at next system restart
			ArrayList aPendingDelete = new ArrayList();

			// get the registry key of windows nt and above
			if( System.Environment.OSVersion.Platform == PlatformID.Win32NT )
			{

				RegistryKey aKey = 
					Registry.LocalMachine.OpenSubKey( 
					"SYSTEM\\CurrentControlSet\\Control\\Session Manager\\");
				if( aKey != null )
				{
					object aValue = aKey.GetValue( 
						"PendingFileRenameOperations" );
					if( aValue != null )
					{
						if( aValue is string[] )
						{
							string[] aStrings = (string[])aValue;
							aKey.Close();
							foreach( string strLine in aStrings )
							{
								string strDelete = strLine;
								if( strDelete.StartsWith( "\\??\\" ) )
								{
									// remove the system-internal preceding
									// characters
									strDelete = strDelete.Substring( 4 );
								}
								aPendingDelete.Add( strDelete );
							}
						}
					}
				}
			}

			// WININIT.INI is available on windows 9x
			else
			{
				string strPath = Environment.GetFolderPath(
					Environment.SpecialFolder.System );
				if( strPath.ToLower( CultureInfo.InvariantCulture ).EndsWith( "\\system32" ) )
					strPath = strPath.Substring( 0, strPath.Length - 9 );
				if( strPath.ToLower( CultureInfo.InvariantCulture ).EndsWith( "\\system" ) )
					strPath = strPath.Substring( 0, strPath.Length - 7 );
				strPath += "\\WININIT.INI";

				if( File.Exists( strPath ) )
				{
					StreamReader aReader = new StreamReader( strPath, 
						System.Text.Encoding.ASCII , false );
					bool bFound = false;
					while( true )
					{
						string strLine = aReader.ReadLine();
						if( strLine == null )
							break;
						if( strLine.ToLower( CultureInfo.InvariantCulture ).Trim() == 
							"[rename]" )
						{
							bFound = true;
							continue;
						}
						if( bFound )
						{
							if( strLine.StartsWith( "[" ) )
							{
								bFound = false;
								break;
							}
							else
							{
								string[] aStrArray = strLine.Split( new Char[] { '=' } );
								StringBuilder aShortPath = new StringBuilder( 32767 );
								GetLongPathName( aStrArray[1], aShortPath, 32767 );
								aPendingDelete.Add( aShortPath.ToString() );
							}
						}

					}
					aReader.Close();
				}
			}

			// check all entries if one of them belongs to this product.
			// this will indicate an intention to remove files of this product
			
			if( aPendingDelete.Count > 0 )
			{
				foreach( string strPath in aPendingDelete )
				{
					if( strPath.ToLower( CultureInfo.InvariantCulture ).IndexOf( "ixririo" ) >= 0 )
					{
						CInstallLog.writeLogLine( 
							"CMoveFileEx::isRestartPending called. Return true because of " +
							strPath );
						return true;
					}
				}
			}

			return false;
		}

		// set the restart indicator to true. This may be the case if any module checks
		// for files in use and is not sure if the system need to reboot
		// thereafter
		public static void setRestartNeeded()
		{	
			CInstallLog.writeLogLine( 
				"CMoveFileEx::setRestartNeeded called." );
			m_bRestartPending = true;
		}
	}
}
