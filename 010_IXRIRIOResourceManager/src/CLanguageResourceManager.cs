/*
 * Provides localized strings from a table whose "ID" column holds string keys and whose other
 * columns each hold one language, named by three-letter ISO code. The table is either passed in or
 * read as the "Strings" table of an XML file searched for in several places. Both constructors
 * pick the current language column: the UI culture's code, else "eng", else the second column.
 * getString reads the current column for an ID, and setLanguage and setLanguages move it. initForm
 * walks a control tree, replacing each control's Text with the string whose ID equals the
 * control's Name.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Windows.Forms;
using System.IO;
using IXRIRIO.TurboDataSet;
using System.Globalization;
using System.Collections;
using Microsoft.Win32;
using System.Collections.Specialized;

namespace IXRIRIO.ResourceManager {
	public class CLanguageResourceManager {

		// Member variables
		// mainTable has a m_strLanguage as column name
		// and a "ID" as first column

		private CTurboDataTable m_mainTable = null;
		private String m_strLanguage = "eng";
		/// <summary>
		/// Set only by the file constructor on success, to the name as passed rather than the path
		/// that was found.
		/// </summary>
		private String m_strFilename = "";

		public String getLanguage() {
			return m_strLanguage;
		}

		// Constructor
		public CLanguageResourceManager(CTurboDataTable a_LanguageTable) {
			m_mainTable = a_LanguageTable;

			// check this table layout!
			if (m_mainTable == null) {
				throw new Exception();
			}
			if (!m_mainTable.containsColumn("ID")) {
				throw new Exception();
			}
			if (m_mainTable.getColumnCount() < 2) {
				throw new Exception();
			}

			// basic language
			m_strLanguage = CultureInfo.CurrentUICulture.ThreeLetterISOLanguageName;
			if (!m_mainTable.containsColumn(m_strLanguage)) {
				m_strLanguage = "eng";
				if (!m_mainTable.containsColumn(m_strLanguage)) {
					// The column count is at least 2 here, so index 1 exists.
					m_strLanguage = m_mainTable.getColumnName(1);
				}
			}
		}

		public CLanguageResourceManager(String a_strXMLFile) {

			// Try to determine the path from the filename
			int pos = a_strXMLFile.LastIndexOfAny(new char[] { '\\', '/' });
			string path ="";
			string filenameWithoutPath =a_strXMLFile;
			if (pos>=0) {
				path = a_strXMLFile.Substring(0,pos+1);
				filenameWithoutPath = a_strXMLFile.Substring(pos+1);
			}

			// Candidates are tried in insertion order. First comes the name as given, then each
			// registry-listed directory. Only when the name has no directory part do the callers'
			// assembly directories and the process directory, with their parents, follow.
			StringCollection paths = new StringCollection();

			// always add the file in the current directory!
			paths.Add(a_strXMLFile);

			// Install path
			RegistryKey softwareKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\IXRIRIO AG");
			if (softwareKey != null) {
				object o = softwareKey.GetValue("LanguagePathes");
				if (o != null) {
					string value = o.ToString();
					foreach (string strPath in value.Split(';')) {
						// Path.Combine returns the second argument unchanged when it is rooted, so
						// an absolute name is simply listed again.
						paths.Add(Path.Combine(strPath, a_strXMLFile));
					}
				}				
				softwareKey.Close();
			}

			if (path == "") {
				//   try from the call hierarchy
				StackTrace st = new StackTrace(1, false);
				for (int i = 0; i < Math.Min(3, st.FrameCount); i++) {
					if (st.GetFrame(i).GetMethod().DeclaringType != null) {
						Assembly a = st.GetFrame(i).GetMethod().DeclaringType.Assembly;
						String t = new Uri(a.CodeBase).LocalPath;
						path = Path.GetDirectoryName(t);
						addPath(paths, path, filenameWithoutPath);
					}
				}
				// try from the current process
				String s = System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName;
				addPath(paths, Path.GetDirectoryName(s), filenameWithoutPath);
			}

			// try all pathes and files
			bool fileOK = false;
			foreach (string file in paths) {
				if (File.Exists(file)) {
					try {
						CTurboDataSet ds = new CTurboDataSet();
						ds.readXml(file, false);
						// The table is assigned before the layout checks. A failing check throws
						// into the catch below, which moves on to the next candidate.
						m_mainTable = ds.getTable("Strings");
						// check this table layout!
						if (m_mainTable == null) {
							throw new Exception();
						}
						if (!m_mainTable.containsColumn("ID")) {
							throw new Exception();
						}
						if (m_mainTable.getColumnCount() < 2) {
							throw new Exception();
						}

						// basic language
						m_strLanguage = CultureInfo.CurrentUICulture.ThreeLetterISOLanguageName;
						if (!m_mainTable.containsColumn(m_strLanguage)) {
							m_strLanguage = "eng";
							if (!m_mainTable.containsColumn(m_strLanguage)) {
								m_strLanguage = m_mainTable.getColumnName(1);
							}
						}

						fileOK = true;
						m_strFilename = a_strXMLFile;

						break;
					} catch (Exception) {
						continue;
					}
				}
			}

			// With no usable file the constructor still completes after listing every searched
			// path in an error box. If no table was loaded, the single-argument getString then
			// answers with placeholders.
			if (!fileOK) {
				string strMsg = "Die Datei :" + filenameWithoutPath + " konnte nicht gefunden werden. Untersucht wurden:";
				foreach (string file in paths) {
					strMsg = strMsg + "\r\n" + file;
				}
				MessageBox.Show(strMsg, "Fehler", System.Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
			}
		}

		/// <summary>
		/// Adds the file directly in a_strPath and in its Languages subfolder, then repeats for up
		/// to five ancestors, stopping when no separator remains. "C:\App\bin\Debug" gives
		/// candidates in Debug, bin, App and "C:", each with and without Languages.
		/// </summary>
		private void addPath(StringCollection a_Paths, String a_strPath, String a_strFilename) {
			a_Paths.Add(Path.Combine(a_strPath, a_strFilename));
			a_Paths.Add(Path.Combine(a_strPath, "Languages", a_strFilename));
			for (int i = 0; i < 5; i++) {
				int pos1 = a_strPath.LastIndexOf(Path.DirectorySeparatorChar);
				if (pos1 < 0) {
					break;
				}
				a_strPath = a_strPath.Substring(0, pos1);
				a_Paths.Add(Path.Combine(a_strPath, a_strFilename));
				a_Paths.Add(Path.Combine(a_strPath, "Languages", a_strFilename));
			}
		}

		// getString
		public String getString(String a_strDesc) {
			return getString(a_strDesc, false);
		}

		/// <summary>
		/// With a_bReturnNull set, every miss yields null so callers can keep existing text;
		/// otherwise a bracketed placeholder naming the ID or language is returned. The checks run
		/// in order: no table, unknown ID, missing language column, then a row shorter than the
		/// column index.
		/// </summary>
		private String getString(String a_strDesc, bool a_bReturnNull) {
			// error
			if (m_mainTable == null) {
				return "<ID:" + a_strDesc + ">";
			}
			String[] line = m_mainTable.findRow("ID", a_strDesc);
			if (line == null) {
				if (a_bReturnNull) {
					return null;
				}
				return "<ID:" + a_strDesc + ">";
			}
			if (!m_mainTable.containsColumn(m_strLanguage)) {
				if (a_bReturnNull) {
					return null;
				}
				return "<NOT FOUND Language:" + m_strLanguage + ">";
			}
			int i = m_mainTable.indexOfColumn(m_strLanguage);

			if (i >= line.Length) {
				if (a_bReturnNull) {
					return null;
				}
				return "<NOT FOUND ID:" + a_strDesc + "> in Language:" + m_strLanguage + ">";
			}
			return line[i];
		}

		/// <summary>
		/// Reads one language column without changing the current language. Misses produce
		/// placeholders, never null.
		/// </summary>
		public String getString(String a_strDesc, String a_strLanguage) {
			// error
			String[] line = m_mainTable.findRow("ID", a_strDesc);
			if (line == null) {
				return "<ID:" + a_strDesc + ">";
			}
			if (!m_mainTable.containsColumn(a_strLanguage)) {
				return "<NOT FOUND Language:" + a_strLanguage + ">";
			}
			int i = m_mainTable.indexOfColumn(a_strLanguage);

			if (i >= line.Length) {
				return "<NOT FOUND ID:" + a_strDesc + "> in Language:" + a_strLanguage + ">";
			}
			return line[i];
		}

		/// <summary>
		/// Returns false when the column is missing but still moves the current language to "eng",
		/// or to the second column if "eng" is absent. Without a table any value is accepted.
		/// </summary>
		public bool setLanguage(String a_strLanguage) {
			if (m_mainTable == null) {
				m_strLanguage = a_strLanguage;
				return true;
			}
			if (m_mainTable.containsColumn(a_strLanguage)) {
				m_strLanguage = a_strLanguage;
				return true;
			} else {
				m_strLanguage = "eng";
				if (!m_mainTable.containsColumn(m_strLanguage)) {
					 m_strLanguage = m_mainTable.getColumnName(1);
				}
				return false;
			}
		}

		/// <summary>
		/// Tries the preferred language unless it is empty, then each listed language in order,
		/// stopping at the first existing column. If none exists, the current language ends as
		/// "eng" or the second column.
		/// </summary>
		public void setLanguages(String[] a_strLanguages, String a_strPreferedLanguage) {
			// no table available => language is not important
			if (m_mainTable == null) {
				m_strLanguage = a_strPreferedLanguage;
				return;
			}

			// there is a table
			// first try prefered language
			if (a_strPreferedLanguage != "") {
				if (setLanguage(a_strPreferedLanguage)) {
					return;
				}
			}
			foreach (string s in a_strLanguages) {
				if (setLanguage(s)) {
					return;
				}
			}
			setLanguage("eng");
		}

		// Language form
		public void initForm(Form a_Form) {
			translateControl(a_Form);
		}

		public void initForm(Control a_Form) {
			translateControl(a_Form);
		}

		private void translateControl(Control a_Control) {
			// translate control
			if (a_Control.Name != "") {
				// The control's Name serves as the ID. A missing entry leaves Text untouched
				// because the null-returning lookup is used.
				String strText = getString(a_Control.Name, true);
				if (strText != null) {
					a_Control.Text = strText;
				}
			}

			// go through all properties
			// find Container
			PropertyInfo[] pis = a_Control.GetType().GetProperties();
			foreach (PropertyInfo pi in pis) {
				// must implement IList
				Type type = pi.PropertyType.GetInterface("IList");
				if (type == null) {
					continue;
				}
				if (!pi.CanRead) {
					continue;
				}
				IList ilist = (IList) pi.GetValue(a_Control,null);
				if (ilist == null) {
					continue;
				}
				foreach (Object o in ilist) {
					if (o is Control) {
						translateControl((Control) o);
					}
				}
			}
		}

		public CultureInfo[] getAvailableLanguages() {
			System.Collections.ArrayList list = new System.Collections.ArrayList();
			for (int i=0; i<m_mainTable.getColumnCount(); i++) {
				string strColumn = m_mainTable.getColumnName(i);
				// Only three-character column names count as languages, which excludes "ID". A
				// code unknown to CISOSupport adds a null entry to the array.
				if (strColumn.Length == 3) {
					list.Add(CISOSupport.getFromISO(strColumn));
				}
			}
			return (CultureInfo[]) list.ToArray(typeof(CultureInfo));
		}
	}
}
