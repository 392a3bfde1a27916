/*
 * Keeps IInstallAction objects in a typed list built on CollectionBase and can reorder them by
 * installSortId. The collection acts as its own IComparer, so sort passes it to the inner
 * ArrayList and Compare casts both items back to IInstallAction. The nested enumerator walks the
 * live list by index for foreach.
 */
using System;
using System.Collections;

namespace IXRIRIO.SIT
{

	// collection of install actions
	public class CIInstallActionCollection : 
		System.Collections.CollectionBase, IComparer
    {

		public CIInstallActionCollection()
		{

		}

		public IInstallAction this[int index]
		{ 
			get
			{ 
				return( (IInstallAction) List[index]);
			}
			set
			{
				List[index] = value;
			}
		}		

		public int Add( IInstallAction value )
		{
			return( List.Add( value ) );
		}

		public bool Contains( IInstallAction value )
		{ 
			return( List.Contains( value ) );
		}

		public int IndexOf( IInstallAction value )
		{ 
			return( List.IndexOf( value ) );
		}


		public void Remove( IInstallAction value )
		{ 
			List.Remove( value );
		}


		/// <summary>
		/// Sorts ascending by installSortId, so ids 30, 10, 20 end up as 10, 20, 30. ArrayList.Sort
		/// is not stable, so actions that share an id may swap places.
		/// </summary>
		public void sort()
		{
			InnerList.Sort( this );
		}

		public class IInstallActionCollectionEnumerator : System.Collections.IEnumerator
		{
			int _index;
			IInstallAction _currentElement;
			CIInstallActionCollection _collection;

			internal IInstallActionCollectionEnumerator( CIInstallActionCollection collection )
			{
				_index = -1;
				_collection = collection;
			}

			public IInstallAction Current
			{ 
				get
				{
					// Throws before the first MoveNext and after MoveNext has returned false,
					// because both leave _index at -1 or at Count.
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

		/// <summary>
		/// foreach binds to this public method rather than to the non-generic IEnumerable one, so
		/// loops get typed IInstallAction items without a cast.
		/// </summary>
		public IInstallActionCollectionEnumerator GetEnumerator()
		{ 
			return new IInstallActionCollectionEnumerator( this );
		}

		public void Insert( int index, IInstallAction value )
		{ 
			List.Insert( index, value );
		}


		/// <summary>
		/// Only installSortId decides the order. Both arguments must be IInstallAction, or the cast
		/// throws InvalidCastException during the sort.
		/// </summary>
		public int Compare(object x, object y)
		{

			return ((IInstallAction)x).installSortId.CompareTo( 
				((IInstallAction)y).installSortId );
		}
    }
}
