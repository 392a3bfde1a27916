using System;
using Microsoft.Win32;

namespace IXRIRIO.SIT
{
	// The installed projects and modules as the installation engine records them:
	// HKLM\SOFTWARE\IXRIRIO AG\SIT\<project>\<module>; each key holds its name in the value
	// "Name" (key names may lose their case), the module key its version in "Version" (DWORD)
	public class CSITRegistry
	{
		private const string m_strKeyPath = "SOFTWARE\\IXRIRIO AG\\SIT";

		// version of the installed module, 0 if it is not installed
		public static int getInstalledVersion( string a_strProject, string a_strModule )
		{
			RegistryKey aKey = Registry.LocalMachine.OpenSubKey( 
				m_strKeyPath + "\\" + a_strProject + "\\" + a_strModule );
			if( aKey == null )
				return 0;
			int nVersion = Convert.ToInt32( aKey.GetValue( "Version", 0 ) );
			aKey.Close();
			return nVersion;
		}

		public static string[] getInstalledModules( string a_strProject )
		{
			return getNames( m_strKeyPath + "\\" + a_strProject );
		}

		public static string[] getInstalledProjects()
		{
			return getNames( m_strKeyPath );
		}

		private static string[] getNames( string a_strKeyPath )
		{
			RegistryKey aKey = Registry.LocalMachine.OpenSubKey( a_strKeyPath );
			if( aKey == null )
				return new string[0];
			string[] aNames = aKey.GetSubKeyNames();
			for( int i = 0; i < aNames.Length; i++ )
			{
				RegistryKey aSubKey = aKey.OpenSubKey( aNames[i] );
				aNames[i] = (string)aSubKey.GetValue( "Name", aNames[i] );
				aSubKey.Close();
			}
			aKey.Close();
			return aNames;
		}
	}
}
