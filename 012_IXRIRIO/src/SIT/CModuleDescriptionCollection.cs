/*
 * Describes installable modules by name, version and UI state, and stores them in a list that also
 * keeps a Hashtable from name to description. CModulInfo and CModuleDescription both count as
 * equal when name and version match, and List.Contains, IndexOf and Remove rely on that equality.
 * Every adding path (Add, Insert and the indexer setter) first drops any hash entry with the same
 * name. As a result getModuleDesc returns the description most recently stored under that name,
 * while the list itself may still hold several.
 */
using System;
using System.Collections;

namespace IXRIRIO.SIT
{

	public struct CModulInfo
	{
		public string strModuleName;
		public string strDisplayName;
		public int nVersion;

		/// <summary>
		/// Display name is ignored, so two infos with the same module name and version are equal
		/// even if their display names differ.
		/// </summary>
		public override bool Equals(object obj)
		{
			return( obj is CModulInfo &&
				strModuleName == ((CModulInfo)obj ).strModuleName &&
				nVersion == ((CModulInfo)obj ).nVersion );
		}

		public override int GetHashCode()
		{
			// Hashes only name and version, matching Equals. strModuleName must not be null here,
			// or the call throws.
			return strModuleName.GetHashCode() + nVersion.GetHashCode();
		}

	}

	// Modules may check other modules while installing. 
	// These are identified by name and version
	// This object is held inside components collection
	public class CModuleDescription
	{
		protected string m_strName;
		protected string m_strDisplayName;
		protected int m_nVersion;
		protected bool m_bSelected;
		protected bool m_bVisible;
		protected object m_tag;
		protected string m_strType;
		protected bool m_bEnabled;

		/// <summary>
		/// Starts as an empty array rather than null, so a description built with the parameterless
		/// constructor can be iterated without a null check. The full constructor replaces it with
		/// whatever a_dep holds.
		/// </summary>
		protected CModulInfo[] m_dependentModules = new CModulInfo[0];

		public CModuleDescription()
		{}
		public  CModuleDescription( string a_strName, string a_strDisplayName,
			int a_nVersion, bool a_bSelected, bool a_bVisible, CModulInfo[] a_dep,
			string a_strType, object a_tag, bool a_bEnabled ) 
		{ 
			m_strName = a_strName;
			m_strDisplayName = a_strDisplayName;
			m_nVersion = a_nVersion;
			m_bVisible = a_bVisible;
			m_bSelected = a_bSelected;
			m_dependentModules = a_dep;
			m_tag = a_tag;
			m_strType = a_strType;
			m_bEnabled = a_bEnabled;
		}

		public object tag
		{
			get
			{
				return m_tag;
			}
			set
			{
				m_tag = value;
			}
		}
		
		public CModulInfo[] dependentModules
		{
			get
			{
				return m_dependentModules;
			}
			set
			{
				m_dependentModules = value;
			}
		}
		
		public string name
		{
			get
			{
				return m_strName;
			}
			set
			{
				m_strName = value;
			}
		}
		
		public string displayName
		{
			get
			{
				return m_strDisplayName;
			}
			set
			{
				m_strDisplayName = value;
			}
		}
		
		public int version
		{
			get
			{
				return m_nVersion;
			}
			set
			{
				m_nVersion = value;
			}
		}
		
		public bool selected
		{
			get
			{
				return m_bSelected;
			}
			set
			{
				m_bSelected = value;
			}
		}

		public bool visible
		{
			get
			{
				return m_bVisible;
			}
			set
			{
				m_bVisible = value;
			}
		}

		public string type
		{
			get
			{
				return m_strType;
			}
			set
			{
				m_strType = value;
			}
		}

		
		public bool enabled
		{
			get
			{
				return m_bEnabled;
			}
			set
			{
				m_bEnabled = value;
			}
		}

		public override bool Equals(object obj)
		{
			// Follows the same rule as CModulInfo. Selection, visibility, type, tag and display
			// name take no part, so a copy with a different selection state still counts as equal
			// in Contains, IndexOf and Remove.
			return( obj is CModuleDescription &&
				m_strName == ((CModuleDescription)obj ).m_strName &&
				m_nVersion == ((CModuleDescription)obj ).m_nVersion );
		}

		public override int GetHashCode()
		{
			return m_strName.GetHashCode() + m_nVersion.GetHashCode();
		}

	}

	// Collection of readable components
	public class CModuleDescriptionCollection : System.Collections.CollectionBase
	{

		// aux hash for fast search by name
		private Hashtable m_Hash = new Hashtable();


		public CModuleDescriptionCollection()
		{

		}

		public CModuleDescription this[int index]
		{ 
			get
			{ 
				return( (CModuleDescription) List[index]);
			}
			set
			{
				List[index] = value;
				// The hash holds one entry per name, so the existing entry is removed first;
				// Hashtable.Add would otherwise throw on a duplicate key. A null name throws here.
				if( m_Hash.ContainsKey( value.name ) )
					m_Hash.Remove( value.name );
				m_Hash.Add( value.name, value );
			}
		}		

		public int Add( CModuleDescription value )
		{
			if( m_Hash.ContainsKey( value.name ) )
				m_Hash.Remove( value.name );
			m_Hash.Add( value.name, value );
			return( List.Add( value ) );
		}

		public bool Contains( CModuleDescription value )
		{ 
			return( List.Contains( value ) );
		}

		public int IndexOf( CModuleDescription value )
		{ 
			return( List.IndexOf( value ) );
		}


		public void Remove( CModuleDescription value )
		{ 
			// Clears the name from the hash first. List.Remove then takes out the first item that
			// is equal by name and version, and does nothing if none matches.
			if( m_Hash.ContainsKey( value.name ) )
				m_Hash.Remove( value.name );
			List.Remove( value );
		}

		public class CModuleDescriptionCollectionEnumerator : System.Collections.IEnumerator
		{
			int _index;
			CModuleDescription _currentElement;
			CModuleDescriptionCollection _collection;

			internal CModuleDescriptionCollectionEnumerator( CModuleDescriptionCollection collection )
			{
				_index = -1;
				_collection = collection;
			}

			public CModuleDescription Current
			{ 
				get
				{
					if ( _index == -1 || _index >= _collection.Count )
						throw new System.IndexOutOfRangeException("Enumerator not started.");

					return _currentElement;
				}
			}

			object System.Collections.IEnumerator.Current
			{ 
				get
				{
					if ( _index == -1 || _index >= _collection.Count )
						throw new System.IndexOutOfRangeException("Enumerator not started.");

					return _currentElement;
				}
			}

			public void Reset()
			{ 
				_index = -1;
				_currentElement = null;
			}

			public bool MoveNext()
			{ 
				if ( _index < _collection.Count - 1 )
				{
					_index++;
					_currentElement = _collection[_index];
					return true;
				}
				else
				{
					_index = _collection.Count;
					return false;
				}
			}
		}

		public CModuleDescriptionCollectionEnumerator GetEnumerator()
		{ 
			return new CModuleDescriptionCollectionEnumerator( this );
		}

		public void Insert( int index, CModuleDescription value )
		{ 
			if( m_Hash.ContainsKey( value.name ) )
				m_Hash.Remove( value.name );
			m_Hash.Add( value.name, value );
			List.Insert( index, value );
		}

		/// <summary>
		/// Returns null for a name that was never stored or has been removed, because the Hashtable
		/// indexer yields null for a missing key. The default comparer makes the lookup
		/// case-sensitive.
		/// </summary>
		public CModuleDescription getModuleDesc( string a_strName )
		{ 
			return (CModuleDescription)m_Hash[a_strName];
		}
	}
}
