namespace IXRIRIO.SIT
{
	// The module object is constructed for install or target directory change, as well
	// as uninstall. Ensure that install, uninstall info is written completely in order
	// to update system and install directory.
	// All definitions are csv-based. Relative paths for target directories and files are 
	// relative to the installation directory of the module. Absolute paths may also be 
	// used. Please be sure to end directories with a backslash ('\').
	// definitions that do not contain a backslash are considered to be files
	public class CModuleEx
	{
		protected string m_strName = "";
		protected string m_strInstallPath = "";
		protected string m_strModuleType = "";
		protected string m_strLanguage = "eng";

	
	
		public virtual void setName( string a_strName )
		{
			m_strName = a_strName;
		}
		public virtual void setInstallPath( string a_strInstallPath )
		{
			m_strInstallPath = a_strInstallPath;
		}
		public virtual void setLanguage( string a_strLanguage )
		{
			m_strLanguage = a_strLanguage;
		}

		public virtual void setModuleType( string a_strModuleType )
		{
			m_strModuleType = a_strModuleType;
		}
		
		// gets the description that should be shown inside the component description 
		public virtual string getModuleDescription( string a_strDescription )
		{
			return a_strDescription;
		}

		// ability to control the displayed space that will be needed by the module
		// total size in MB
		public virtual long getModuleInstallPathSize( long a_nSize )
		{
			return a_nSize;
		}
		
		// total size in MB
		public virtual long getModuleSystemPathSize( long a_nSize )
		{
			return a_nSize;
		}

		// add the installation steps that will be checked for return code == 0 before the
		// module will get installed.
		public virtual void addInstallStepsBeforeInstall()
		{
		}
		
		// add the installation steps that will be checked for return code == 0 after the
		// module was installed
		public virtual void addInstallStepsAfterInstall()
		{
		}

		// add the uninstallation steps that will be checked for return code == 0 before the 
		// module will get uninstalled
		public virtual void addUninstallStepsBeforeUninstall()
		{
		}
		
		// add the uninstallation steps that will be checked for return code == 0 after the
		// module was uninstalled
		public virtual void addUninstallStepsAfterUninstall()
		{
		}
	}
}
