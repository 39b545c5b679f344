/*
 * Exposes the public instance properties of a type as indexed, named fields and reads their values
 * from the one object given to SetObject. Init must run before any field method. The Type
 * constructor calls it itself; after the parameterless constructor, set ObjectType and then call
 * Init.
 */
using System;
using System.Reflection;

namespace AlreLor.InputOutput.ValueExtractors
{
	public class ObjectPropertiesValueExtractor : IValuesExtractor
	{

		private PropertyInfo[] m_Fields;

		private Object m_Object;

		public Type ObjectType { get; set; }

		public ObjectPropertiesValueExtractor()
		{
		}

		public ObjectPropertiesValueExtractor(Type t)
		{
			this.ObjectType = t;
			((IValuesExtractor)this).Init();
		}

		#region IValuesExtractor implementation
		public int GetFieldCount()
		{
			return this.m_Fields.Length;
		}

		public string GetFieldCaption(int index)
		{
			return this.m_Fields[index].Name;
		}

		public Type GetFieldType(int index)
		{
			return this.m_Fields[index].PropertyType;
		}

		public object GetValue(int index)
		{
			// While no object is set, every field reads as null.
			if (this.m_Object == null)
				return null;
			return this.m_Fields[index].GetValue(this.m_Object);
		}

		public void Init()
		{
			this.m_Fields = this.ObjectType.GetProperties(BindingFlags.Public | BindingFlags.Instance);
		}
		#endregion


		#region IAdapter SPECIFIC
		public void SetObject(Object o)
		{
			this.m_Object = o;
		}

		/// <summary>
		/// Case-insensitive lookup that returns the index of the first matching property, in the
		/// order reflection gave them, or -1 if none matches.
		/// </summary>
		public int GetFieldIndex(String name)
		{
			Int32 i = 0;
			foreach (var propertyInfo in this.m_Fields)
			{
				if (String.Compare(propertyInfo.Name, name, true) == 0)
					return i;
				i++;
			}
			return -1;
		}
		#endregion
	}
}
