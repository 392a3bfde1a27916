namespace IXRIRIO.SIT
{
	// The project object is constructed with the name of the project that is installed.
	// It may check the modules the user selected before they get installed.
	public class CProjectEx
	{
		protected string m_strProjectName = "";

		public CProjectEx( string a_strProjectName )
		{
			m_strProjectName = a_strProjectName;
		}

		public string projectName
		{
			get
			{
				return m_strProjectName;
			}
		}

		// called after the user selected the modules; false stops the installation
		public virtual bool afterModuleSelectionShow( CModuleDescriptionCollection a_Modules )
		{
			return true;
		}
	}
}
