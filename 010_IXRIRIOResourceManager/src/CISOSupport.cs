/*
 * Builds lookup tables once, in the static constructor, from the neutral .NET cultures to their
 * CultureInfo. The tables are keyed by lowercase three-letter ISO code, display name, English name
 * and native name, plus display and English names trimmed at "(". A culture enters the tables only
 * if its ISO code is not yet present, so the first culture returned for a code wins. Each getFrom
 * method is a plain table read that returns null when the key is absent.
 */
using System;
using System.Globalization;
using System.Collections;

namespace IXRIRIO.ResourceManager {
	public class CISOSupport {

		private static CultureInfo[] m_cultures;
		private static Hashtable m_ISO3HashTable;
		private static Hashtable m_DisplayNameHashTable;
		private static Hashtable m_ShortDisplayNameHashTable;
		private static Hashtable m_EnglishNameHashTable;
		private static Hashtable m_ShortEnglishNameHashTable;
		private static Hashtable m_NativeNameHashTable;

		static CISOSupport() {
			m_cultures = CultureInfo.GetCultures(CultureTypes.NeutralCultures);

			m_ISO3HashTable = new Hashtable();
			m_DisplayNameHashTable = new Hashtable();
			m_ShortDisplayNameHashTable = new Hashtable();
			m_EnglishNameHashTable = new Hashtable();
			m_ShortEnglishNameHashTable = new Hashtable();
			m_NativeNameHashTable = new Hashtable();

			foreach (CultureInfo cultureInfo in m_cultures) {
				if (cultureInfo.Name == "zh-CHT") {
					continue;
				}
				// Only the first culture per lowercase ISO code is kept. The short-name tables
				// likewise keep the first culture for each trimmed name.
				if (m_ISO3HashTable.ContainsKey(cultureInfo.ThreeLetterISOLanguageName.ToLower()) == false) {
					m_ISO3HashTable.Add(cultureInfo.ThreeLetterISOLanguageName.ToLower(), cultureInfo);
					m_DisplayNameHashTable.Add(cultureInfo.DisplayName, cultureInfo);
					if (m_ShortDisplayNameHashTable.ContainsKey(CISOSupport.shortName(cultureInfo.DisplayName)) == false) {
						m_ShortDisplayNameHashTable.Add(CISOSupport.shortName(cultureInfo.DisplayName), cultureInfo);
					}
					m_EnglishNameHashTable.Add(cultureInfo.EnglishName, cultureInfo);
					if (m_ShortEnglishNameHashTable.ContainsKey(CISOSupport.shortName(cultureInfo.EnglishName)) == false) {
						m_ShortEnglishNameHashTable.Add(CISOSupport.shortName(cultureInfo.EnglishName), cultureInfo);
					}
					m_NativeNameHashTable.Add(cultureInfo.NativeName, cultureInfo);
				}
			}
		}

		/// <summary>
		/// Cuts at the first "(" without trimming, so "Chinese (Simplified)" becomes "Chinese "
		/// with a trailing space, and lookups must use that exact form. A name without "(" is
		/// returned unchanged.
		/// </summary>
		public static string shortName(string a_strName) {
			string strName = a_strName;
			if (strName.IndexOf("(") >= 0) {
				strName = strName.Substring(0, strName.IndexOf("("));
			}
			return strName;
		}

		public static CultureInfo getFromISO(string a_strTreeLetterISO) {
			// The input is lowercased to match the stored keys. The other getters compare keys
			// exactly and case-sensitively.
			return (CultureInfo) m_ISO3HashTable[a_strTreeLetterISO.ToLower()];
		}

		public static CultureInfo getFromDisplayName(string a_strDisplayName) {
			return (CultureInfo) m_DisplayNameHashTable[a_strDisplayName];
		}

		public static CultureInfo getFromShortDisplayName(string a_strShortDisplayName) {
			return (CultureInfo) m_ShortDisplayNameHashTable[a_strShortDisplayName];
		}
	
		public static CultureInfo getFromEnglishName(string a_strEnglishName) {
			return (CultureInfo) m_EnglishNameHashTable[a_strEnglishName];
		}

		public static CultureInfo getFromShortEnglishName(string a_strShortEnglishName) {
			return (CultureInfo) m_ShortEnglishNameHashTable[a_strShortEnglishName];
		}

		public static CultureInfo getFromNativeName(string a_strNativeName) {
			return (CultureInfo) m_NativeNameHashTable[a_strNativeName];
		}
	}
}
