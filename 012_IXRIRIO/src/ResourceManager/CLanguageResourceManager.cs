using System;
using System.Windows.Forms;
using System.Globalization;

using IXRIRIO.TurboDataSet;

namespace IXRIRIO.ResourceManager
{

	// ***************************************************************
	// * Class CLanguageResourceManager  
	// * provides access to the string resources of an XML language table
	// ***************************************************************
	public class CLanguageResourceManager
	{
	
		// member variables
	
		// main table
		private CTurboDataTable m_mainTable;

		// returns the current language
		public string getLanguage()
		{
			return m_strLanguage;
		}
		
		// current language
		private string m_strLanguage = "eng";
		
	
		// ***************************************************************
		// * Constructor 
		// * RetunsValue: void
		// *
		// * Parameterlist:
		// *
		// * @param CTurboDataTable
		// * The main table must contain a column called ID and at least two other columns
		// * containing the strings in the desired language.
		// *
		// * Remarks:
		// * 
		// ***************************************************************
		
		public CLanguageResourceManager( CTurboDataTable a_LanguageTable )
		{
			// check and store the source table
			m_mainTable = a_LanguageTable;
			if( m_mainTable == null )
				throw new Exception();
			if( !m_mainTable.containsColumn( "ID" ) )
				throw new Exception();
			if( m_mainTable.getColumnCount() < 2 )
				throw new Exception();

			// determine the current language
			m_strLanguage = CultureInfo.CurrentUICulture.ThreeLetterISOLanguageName;

			// check if we have a column for the current language. If not default english
			// otherwise take the first language column
			if( !m_mainTable.containsColumn( m_strLanguage ) )
			{
				m_strLanguage = "eng";

				if( !m_mainTable.containsColumn( m_strLanguage ) )
					m_strLanguage = m_mainTable.getColumnName( 1 );
		
			}
		}


		// ***************************************************************
		// * Constructor 
		// * RetunsValue: void
		// *
		// * Parameterlist:
		// *
		// * @param string
		// * Name of the XML file containing the string translations.
	    // * The XML file must contain a table called Strings
		// * containing the strings in the desired language.
		// *
		// * Remarks:
		// * If there is no path included, the file is being searched in the following directories:
		// * 1. The directory of the calling module
		// * 2. The module directory of the executed prozess
		// * 3. Upto 6 directory levels above 1 and
		// * 4. Upto 6 directory levels above 2
		// * In all cases an additional 'Languages' directory is also checked.
		// * Upon failure, the file could not be found message box will appear.
		// * If the manager could not be constructed, all requests return a not found text.
		// *
		// ***************************************************************
		
		public CLanguageResourceManager( string a_strXMLFile )
		{
			// determine the location of the datafile
			int nPos = a_strXMLFile.LastIndexOf( "\\" );
			string strModPath = "";
			string strFilename = a_strXMLFile;
			if( nPos >= 0 )
			{
				strModPath = a_strXMLFile.Substring( 0, nPos + 1 );
				strFilename = a_strXMLFile.Substring( nPos + 1 );
			}
			StringCollection aPaths = new StringCollection();
			aPaths.Add( a_strXMLFile );



			// if no path is included search in modules path and the location of the calling module
			if( strModPath == "" )
			{
				string strModulePath = new System.Diagnostics.StackTrace(1, false).GetFrame(0).GetMethod().DeclaringType.Assembly.CodeBase;
				strModulePath = strModulePath.Replace( '/', '\\' );
				strModPath = strModulePath.Substring( 8,
						strModulePath.LastIndexOf( '\\' ) - 8 );
				addPath( aPaths, strModPath, strFilename );

				string strPath = System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName;
				string strModPath2 = strPath.Substring(0, strPath.LastIndexOf( "\\" ) );
				addPath( aPaths, strModPath2, strFilename );

			}

			// search the existing paths					
			bool bFound = false;
			foreach( string strPossiblePath in aPaths )
			{
				

				if( System.IO.File.Exists( strPossiblePath ) )
				{
					try
					{
						CTurboDataSet aDataSet = new CTurboDataSet();
						aDataSet.readXml( strPossiblePath, false );
						m_mainTable = aDataSet.getTable( "Strings" );
						if( m_mainTable == null )
							throw new Exception();
						if( !m_mainTable.containsColumn( "ID" ) )
							throw new Exception();
						if( m_mainTable.getColumnCount() < 2 )
							throw new Exception();

						// determine the current language
						m_strLanguage = CultureInfo.CurrentUICulture.ThreeLetterISOLanguageName;

						// check if we have a column for the current language. If not default english
						// otherwise take the first language column
						if( !m_mainTable.containsColumn( m_strLanguage ) )
						{
							m_strLanguage = "eng";

							if( !m_mainTable.containsColumn( m_strLanguage ) )
								m_strLanguage = m_mainTable.getColumnName( 1 );

						}

						bFound = true;
						break;
					}
					catch(Exception)
					{}
				}
			}

			if( !bFound )
			{
				string strPaths = "Die Datei :" + strFilename + " konnte nicht gefunden werden. Untersucht wurden:";
				foreach( string strPossiblePath in aPaths )
					strPaths += "\r\n" + strPossiblePath;
				MessageBox.Show( strPaths, "Fehler", MessageBoxButtons.OK,
					MessageBoxIcon.Error );
			}
		}
		
		// add the file in the path, its Languages directory and up to 6 parent directories
		private void addPath( StringCollection a_Paths,
				string a_strPath, string a_strFilename )
		{
			a_Paths.Add( a_strPath + "\\" + a_strFilename );
			a_Paths.Add( a_strPath + "\\Languages\\" + a_strFilename );
			for( int i = 0; i < 6; i++ )
			{
				int nPos = a_strPath.LastIndexOf( "\\" );
				if( nPos < 0 )
					break;
				a_strPath = a_strPath.Substring( 0, nPos );
				a_Paths.Add( a_strPath + "\\" + a_strFilename );
				a_Paths.Add( a_strPath + "\\Languages\\" + a_strFilename );
			}
		}
		
		// ***************************************************************
		// * Method getString 
		// * RetunsValue: string
		// *
		// * Parameterlist:
		// *
		// * @param string a_strDesc
		// * id of the requested string in the table
		// * @return string
		// * the requested text in current language or <ID not found id> if not found
		// ***************************************************************
		public string getString( string a_strDesc )
		{
			return getString( a_strDesc, false );	
		}
		
		private string getString( string a_strDesc, bool a_bReturnNull )
		{
			if( m_mainTable == null )
				return "<NOT FOUND ID:" + a_strDesc + ">";
			string[] aRow = m_mainTable.findRow( "ID", a_strDesc );
			if( aRow == null )
			{
				if( a_bReturnNull )
					return null;
				return "<NOT FOUND ID:" + a_strDesc + ">";
			}
			if( !m_mainTable.containsColumn( m_strLanguage ) )
			{
				if( a_bReturnNull )
					return null;
				return "<NOT FOUND Language:" + m_strLanguage + ">";
			}
			int nCol = m_mainTable.indexOfColumn( m_strLanguage );
			if( nCol >= aRow.Length )
			{
				if( a_bReturnNull )
					return null;
				return "<NOT FOUND ID:" + a_strDesc + "> in Language:" + m_strLanguage + ">";
			}
			return aRow[nCol];
		}


		// ***************************************************************
		// * Method getString 
		// * RetunsValue: string
		// *
		// * Parameterlist:
		// *
		// * @param string a_strDesc
		// * id of the requested string in the table
		// * @param string a_strLanguage
		// * overrides the default language for this single function call
		// * @return string
		// * the requested text in current language or <ID not found id> if not found
		// ***************************************************************
		public string getString( string a_strDesc, string a_strLanguage )
		{
			if( m_mainTable == null )
				return "<NOT FOUND ID:" + a_strDesc + ">";
			string[] aRow = m_mainTable.findRow( "ID", a_strDesc );
			if( aRow == null )
				return "<NOT FOUND ID:" + a_strDesc + ">";
			if( !m_mainTable.containsColumn( a_strLanguage ) )
				return "<NOT FOUND Language:" + a_strLanguage + ">";
			int nCol = m_mainTable.indexOfColumn( a_strLanguage );
			if( nCol >= aRow.Length )
				return "<NOT FOUND ID:" + a_strDesc + "> in Language:" + a_strLanguage + ">";
			return aRow[nCol];
		}

		// ***************************************************************
		// * Method setLanguage 
		// * RetunsValue: bool
		// *
		// * Parameterlist:
		// *
		// * @param string a_strLanguage
		// * new language
		// * @return bool
		// * the requested language exists
		// * 
		// * Remarks:
		// * If the new language does not exist, english or else the first language will be used
		// ***************************************************************
		public bool setLanguage( string a_strLanguage )
		{
			if( m_mainTable == null )
			{
				m_strLanguage = a_strLanguage;
				return true;
			}
			if( m_mainTable.containsColumn( a_strLanguage ) )
			{
				m_strLanguage = a_strLanguage;
				return true;
			}
			m_strLanguage = "eng";
			if( !m_mainTable.containsColumn( m_strLanguage ) )
				m_strLanguage = m_mainTable.getColumnName( 1 );
			return false;
		}


		// ***************************************************************
		// * Method setLanguages 
		// * RetunsValue: void
		// *
		// * Parameterlist:
		// *
		// * @param string[] a_strLanguages
		// * Collection of prefered languages
		// * @param string a_strPreferedLanguage
		// * specifies the language that should be taken first, "" if no prefered language
		// * exists
		// *
		// * Remarks:
		// * Searches for a language in the collection. If none could be found, use english.
		// * if no english exists, use the first language.
		// ***************************************************************
		public void setLanguages( string[] a_strLanguages, string a_strPreferedLanguage )
		{
			if( m_mainTable == null )
			{
				m_strLanguage = a_strPreferedLanguage;
				return;
			}

			if( a_strPreferedLanguage != "" )
			{
				if( setLanguage( a_strPreferedLanguage ) )
					return;
			}

			foreach( string strLanguage in a_strLanguages )
			{
				if( setLanguage( strLanguage ) )
					return;
			}

			// no language found. set english or default back
			setLanguage( "eng" );
		}

		// ***************************************************************
		// * Method initForm 
		// * RetunsValue: void
		// *
		// * Parameterlist:
		// *
		// * @param Form a_Form
		// * the form to translate
		// *
		// * Remarks:
		// * searches in the table after the name of the form and sets the title
		// * afterwards all controls will be translated
		// ***************************************************************
		public void initForm( Form a_Form )
		{
			string strTranslation = getString( a_Form.Name, true );
			if( strTranslation != null )
				a_Form.Text = strTranslation;
			
			foreach( Control aDescendant in a_Form.Controls )
			{
				translateControl( aDescendant );
			}
		}
		
		// ***************************************************************
		// * Method translateControl 
		// * RetunsValue: void
		// *
		// * Parameterlist:
		// *
		// * @param Control a_Control
		// * the control to translate
		// *
		// * Remarks:
		// * all child controls will be translated too
		// ***************************************************************
		private void translateControl( Control a_Control )
		{
			if( a_Control.Name != "" )
			{
				string strTranslation = getString( a_Control.Name, true );
				if( strTranslation != null )
					a_Control.Text = strTranslation;
			}
			foreach( Control aDescendant in a_Control.Controls )
			{
				translateControl( aDescendant );
			}
		}
		

	}

}
