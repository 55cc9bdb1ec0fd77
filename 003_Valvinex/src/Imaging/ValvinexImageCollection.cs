/*
 * Keeps a name-keyed set of ValvinexImage objects on top of DictionaryBase, whose inner Hashtable
 * holds the entries while the overridden hooks check each add, replace and remove before it
 * reaches that table. Add and Remove absorb every exception, so a rejected or duplicate entry
 * leaves the collection unchanged without telling the caller; the indexer setter does not catch,
 * so the same rejection surfaces there as an exception.
 */
using System;
using System.Collections;

namespace Valvinex.Imaging
{
	/// <summary>
	/// Holds captured images by name. Keys must be strings and values exactly ValvinexImage; the
	/// hooks below enforce this on every change.
	/// </summary>
	public class ValvinexImageCollection :
		DictionaryBase
	{
		public ValvinexImageCollection()
		{
		}

		/// <summary>
		/// Reading an absent key yields null, because the Hashtable returns null for a missing key
		/// and the cast passes it through; writing replaces an existing entry or adds a new one.
		/// </summary>
		public ValvinexImage this[string key]
		{	
			get
			{
				return (ValvinexImage)Dictionary[key];
			}

			set
			{
				Dictionary[key] = value;
			}
		}
		public ICollection Keys
		{
			get
			{
				return(Dictionary.Keys);
			}
		}
		public ICollection Values
		{
			get
			{
				return(Dictionary.Values);
			}
		}

		public void Add(string key,ValvinexImage value)
		{
			try

			{                               


				Dictionary.Add( key, value );

			}

			catch (Exception)
			{
			}
		}
		public bool Contains(string key)
		{
			return(Dictionary.Contains(key));
		}
		public void Remove(string key)
		{
			try
			{
				Dictionary.Remove(key);
			}
			catch (Exception)
			{
			}
		}

		protected override void OnInsert(Object key, Object value)
		{
			if (key.GetType() != Type.GetType("System.String"))
			{
				throw new ArgumentException("key must be of type String.","key");
			}
			// The check is for the exact type, so an instance of a class derived from
			// ValvinexImage is rejected.
			if (value.GetType() != Type.GetType("Valvinex.Imaging.ValvinexImage"))
			{
				throw new ArgumentException("value must be of type ValvinexImage.","value");
			}
		}

		protected override void OnRemove(Object key, Object value)
		{
			if (key.GetType() != Type.GetType("System.String"))
			{
				throw new ArgumentException("key must be of type String.","key");
			}
		}

		protected override void OnSet(Object key, Object oldValue, Object newValue)
		{
			if (key.GetType() != Type.GetType("System.String"))
			{
				throw new ArgumentException("key must be of type String.","key");
			}
			if (newValue.GetType() != Type.GetType("Valvinex.Imaging.ValvinexImage"))
			{
				throw new ArgumentException("newValue must be of type ValvinexImage.","newValue");
			}
		}

		/// <summary>
		/// DictionaryBase runs this ahead of the insert, set and remove hooks, so a null value
		/// fails here from GetType rather than with an ArgumentException.
		/// </summary>
		protected override void OnValidate(Object key, Object value)
		{
			if (key.GetType() != Type.GetType("System.String"))
			{
				throw new ArgumentException("key must be of type String.","key");
			}
			if (value.GetType() != Type.GetType("Valvinex.Imaging.ValvinexImage"))
			{
				throw new ArgumentException("value must be of type ValvinexImage.","value");
			}
		}
	}
}
