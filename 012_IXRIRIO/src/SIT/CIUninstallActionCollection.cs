/*
 * Holds IUninstallAction objects in a typed CollectionBase list and orders them by
 * uninstallSortId. The collection passes itself to ArrayList.Sort as the comparer, and its nested
 * enumerator reads the live list by position on each MoveNext.
 */
using System;
using System.Collections;

namespace IXRIRIO.SIT
{

	// Collection of uninstall actions
	public class CIUninstallActionCollection : 
		System.Collections.CollectionBase, IComparer
	{
		public CIUninstallActionCollection()
		{

		}

		public IUninstallAction this[int index]
		{ 
			get
			{ 
				return( (IUninstallAction) List[index]);
			}
			set
			{
				List[index] = value;
			}
		}		

		public int Add( IUninstallAction value )
		{
			return( List.Add( value ) );
		}

		public bool Contains( IUninstallAction value )
		{ 
			return( List.Contains( value ) );
		}

		public int IndexOf( IUninstallAction value )
		{ 
			return( List.IndexOf( value ) );
		}


		public void Remove( IUninstallAction value )
		{ 
			List.Remove( value );
		}

		/// <summary>
		/// Orders ascending by uninstallSortId, so ids 5, 2, 9 become 2, 5, 9. Entries with equal
		/// ids may end up in any order, because ArrayList.Sort is not stable.
		/// </summary>
		public void sort()
		{
			InnerList.Sort( this );
		}

		public class CIUninstallActionCollectionEnumerator : 
			System.Collections.IEnumerator
		{
			int _index;
			IUninstallAction _currentElement;
			CIUninstallActionCollection _collection;

			internal CIUninstallActionCollectionEnumerator( 
				CIUninstallActionCollection collection )
			{
				_index = -1;
				_collection = collection;
			}

			public IUninstallAction Current
			{ 
				get
				{
					// Current is only valid between a MoveNext that returned true and the next one
					// that returns false. Outside that window _index is -1 or Count, so the getter
					// throws.
					if ( _index == -1 || _index >= _collection.Count )
						throw new System.IndexOutOfRangeException(
							"Enumerator not started.");

					return _currentElement;
				}
			}

			object System.Collections.IEnumerator.Current
			{ 
				get
				{
					if ( _index == -1 || _index >= _collection.Count )
						throw new System.IndexOutOfRangeException(
							"Enumerator not started.");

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
					// Parks the index at Count, so Current keeps throwing and further MoveNext
					// calls keep returning false until Reset.
					_index = _collection.Count;
					return false;
				}
			}
		}

		/// <summary>
		/// A new enumerator starts before the first element. Items added during a loop are still
		/// seen, because MoveNext compares against the current Count each time.
		/// </summary>
		public CIUninstallActionCollectionEnumerator GetEnumerator()
		{ 
			return new CIUninstallActionCollectionEnumerator( this );
		}

		public void Insert( int index, IUninstallAction value )
		{ 
			List.Insert( index, value );
		}


		public int Compare(object x, object y)
		{

			return ((IUninstallAction)x).uninstallSortId.CompareTo( 
				((IUninstallAction)y).uninstallSortId );
		}
	}
}
