/*
 * Copies public property values by matching names from a source object of type B onto an object of
 * type A. MappingSource does this onto a fresh A. Update does it onto an existing target. A
 * property is copied only when A's property has a public setter and B's property with the same
 * name has a public getter.
 */
using System;
using System.Reflection;

internal sealed class ObjectMapper
{
	/// <summary>
	/// Activator.CreateInstance&lt;A&gt; needs A to have a public parameterless constructor.
	/// Unmatched properties keep whatever that constructor set. Properties are looked up on
	/// typeof(B), the static type, so extra properties of a derived runtime type of source are not
	/// seen.
	/// </summary>
	public static A MappingSource<A, B>(B source)
	{
		A a = Activator.CreateInstance<A>();
		try
		{
			Type type = typeof(B);
			PropertyInfo[] properties = typeof(A).GetProperties();
			for (int i = 0; i < properties.Length; i++)
			{
				PropertyInfo propertyInfo = properties[i];
				PropertyInfo property = type.GetProperty(propertyInfo.Name);
				if (property != null && propertyInfo.GetSetMethod() != null && property.GetGetMethod() != null)
				{
					// No type conversion is done: if the source value does not fit the target
					// property type, PropertyInfo.SetValue throws and mapping stops part way.
					propertyInfo.SetValue(a, property.GetValue(source, null), null);
				}
			}
		}
		catch (Exception ex)
		{
			throw ex;
		}
		return a;
	}

	/// <summary>
	/// Same matching rules as MappingSource, applied to an existing target. Target properties with
	/// no readable counterpart in B are left unchanged. A failure part way leaves the earlier
	/// properties already overwritten.
	/// </summary>
	public static void Update<A, B>(A target, B source)
	{
		try
		{
			Type type = typeof(B);
			PropertyInfo[] properties = typeof(A).GetProperties();
			for (int i = 0; i < properties.Length; i++)
			{
				PropertyInfo propertyInfo = properties[i];
				PropertyInfo property = type.GetProperty(propertyInfo.Name);
				if (property != null && propertyInfo.GetSetMethod() != null && property.GetGetMethod() != null)
				{
					propertyInfo.SetValue(target, property.GetValue(source, null), null);
				}
			}
		}
		catch (Exception ex)
		{
			throw ex;
		}
	}
}
