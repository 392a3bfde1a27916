// Stands in for the installation engine: the host program that loads a SIT module or project class
// and calls its hooks. It does the engine's part for one class and no more; copying the module's
// files is left out (put them into the install folder beforehand).
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using IXRIRIO.SIT;
using Microsoft.Win32;

namespace SitEngine
{
	class Program
	{
		// the engine's records of the installed projects and modules, as CSITRegistry reads them
		private const string m_strKeyPath = "SOFTWARE\\IXRIRIO AG\\SIT";

		[STAThread]
		static int Main( string[] args )
		{
			if( args.Length < 4 || ( args[0] != "select" && args.Length < 6 ) || 
				( args[0] == "install" && args.Length < 7 ) )
			{
				Console.WriteLine( "usage: SitEngine install   <assembly> <class> <project> <module> <installPath> <version> [language] [moduleType]" );
				Console.WriteLine( "       SitEngine uninstall <assembly> <class> <project> <module> <installPath> [language] [moduleType]" );
				Console.WriteLine( "       SitEngine select    <assembly> <class> <project> [<module>[:<type>] ...]" );
				return 2;
			}
			int nResult = 0;
			try
			{
				Type aType = Assembly.LoadFrom( args[1] ).GetType( args[2], true );
				if( args[0] == "select" )
					nResult = select( aType, args ) ? 0 : 1;
				else if( args[0] == "install" )
					install( (CModuleEx)Activator.CreateInstance( aType ), args );
				else if( args[0] == "uninstall" )
					uninstall( (CModuleEx)Activator.CreateInstance( aType ), args );
				else
					throw new ArgumentException( "unknown job " + args[0] );
			}
			catch( Exception e )
			{
				Console.WriteLine( args[0] + " failed: " + e );
				nResult = 1;
			}
			Console.WriteLine( "--- install log ---" );
			Console.Write( CInstallLog.getLogString() );
			CInstallLog.clearLog();
			Console.WriteLine( "--- restart needed: " + CMoveFileEx.isRestartPending() );
			return nResult;
		}

		private static void setUp( CModuleEx a_module, string[] args, int a_nFirstOption )
		{
			a_module.setName( args[4] );
			a_module.setInstallPath( args[5] );
			if( args.Length > a_nFirstOption )
				a_module.setLanguage( args[a_nFirstOption] );
			if( args.Length > a_nFirstOption + 1 )
				a_module.setModuleType( args[a_nFirstOption + 1] );
		}

		private static void install( CModuleEx a_module, string[] args )
		{
			setUp( a_module, args, 7 );
			long nInstallSize = 0;
			if( Directory.Exists( args[5] ) )
				foreach( string strFile in Directory.GetFiles( args[5], "*", SearchOption.AllDirectories ) )
					nInstallSize += new FileInfo( strFile ).Length;
			Console.WriteLine( "description: " + a_module.getModuleDescription( args[4] ) );
			Console.WriteLine( "install path size: " + a_module.getModuleInstallPathSize( nInstallSize ) );
			Console.WriteLine( "system path size: " + a_module.getModuleSystemPathSize( 0 ) );

			a_module.addInstallStepsBeforeInstall();
			// the record as it was before this run, put back when the install fails
			string strModuleKey = m_strKeyPath + "\\" + args[3] + "\\" + args[4];
			bool bProjectRecorded = Registry.LocalMachine.OpenSubKey( m_strKeyPath + "\\" + args[3] ) != null;
			RegistryKey aOldKey = Registry.LocalMachine.OpenSubKey( strModuleKey );
			object aOldVersion = aOldKey == null ? null : aOldKey.GetValue( "Version" );
			RegistryKey aProjectKey = Registry.LocalMachine.CreateSubKey( m_strKeyPath + "\\" + args[3] );
			aProjectKey.SetValue( "Name", args[3] );
			RegistryKey aKey = aProjectKey.CreateSubKey( args[4] );
			aKey.SetValue( "Name", args[4] );
			aKey.SetValue( "Version", int.Parse( args[6] ), RegistryValueKind.DWord );
			aKey.Close();
			aProjectKey.Close();
			try
			{
				a_module.addInstallStepsAfterInstall();
			}
			catch
			{
				if( !bProjectRecorded )
					Registry.LocalMachine.DeleteSubKeyTree( m_strKeyPath + "\\" + args[3], false );
				else if( aOldKey == null )
					Registry.LocalMachine.DeleteSubKeyTree( strModuleKey, false );
				else
				{
					aKey = Registry.LocalMachine.CreateSubKey( strModuleKey );
					if( aOldVersion != null )
						aKey.SetValue( "Version", aOldVersion, RegistryValueKind.DWord );
					else
						aKey.DeleteValue( "Version", false );
					aKey.Close();
				}
				throw;
			}
			Console.WriteLine( "installed " + args[3] + " / " + args[4] + " " + args[6] );
		}

		private static void uninstall( CModuleEx a_module, string[] args )
		{
			setUp( a_module, args, 6 );
			a_module.addUninstallStepsBeforeUninstall();
			RegistryKey aProjectKey = Registry.LocalMachine.OpenSubKey( m_strKeyPath + "\\" + args[3], true );
			if( aProjectKey != null )
			{
				aProjectKey.DeleteSubKeyTree( args[4], false );
				bool bEmpty = aProjectKey.SubKeyCount == 0;
				aProjectKey.Close();
				if( bEmpty )
					Registry.LocalMachine.DeleteSubKey( m_strKeyPath + "\\" + args[3], false );
			}
			a_module.addUninstallStepsAfterUninstall();
			Console.WriteLine( "uninstalled " + args[3] + " / " + args[4] );
		}

		private static bool select( Type a_type, string[] args )
		{
			CProjectEx aProject = (CProjectEx)Activator.CreateInstance( a_type, args[3] );
			CModuleDescriptionCollection aModules = new CModuleDescriptionCollection();
			for( int i = 4; i < args.Length; i++ )
			{
				string[] aParts = args[i].Split( ':' );
				aModules.Add( new CModuleDescription( aParts[0], aParts[0], 0, true, true, 
					new CModulInfo[0], aParts.Length > 1 ? aParts[1] : "", null, true ) );
			}
			bool bResult = aProject.afterModuleSelectionShow( aModules );
			Console.WriteLine( "afterModuleSelectionShow: " + bResult );
			return bResult;
		}
	}
}
