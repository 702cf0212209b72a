/*
 * Picks a DataValue subclass for a CLR value and its declared type, then stores the value in it. A
 * value that is already a DataValue is returned unchanged. When no type is given, the value's
 * runtime type is used, and null with no type gives an empty ValueBox2. The type is first
 * unwrapped through TypeUtil.UnwrapElementType, and then a chain of checks chooses the wrapper.
 * Enums and other value types return early with their own wrappers. Every other path ends by
 * assigning the value through the Value setter.
 */
using System;

internal static class ValueFactory
{
	private static bool IsOfType<T>(Type type)
	{
		Type typeFromHandle = typeof(T);
		// IsSubclassOf is false for the type itself, so equality is checked too. Sealed primitives
		// can only match by equality, while Array and Enum also match types derived from them.
		return type == typeFromHandle || type.IsSubclassOf(typeFromHandle);
	}

	public static DataValue Wrap(object value, Type type)
	{
		DataValue result = value as DataValue;
		if (result != null)
		{
			return result;
		}
		if (type == null)
		{
			if (value != null)
			{
				type = value.GetType();
			}
			else
			{
				return new ValueBox2();
			}
		}
		type = TypeUtil.UnwrapElementType(type);
		if (type == ReflectionTypes.ObjectType)
		{
			result = new ValueBox2();
			// When the value's runtime type is not object, that runtime type is passed to bno.
			if (value != null && value.GetType() != ReflectionTypes.ObjectType)
			{
				result.bno(value.GetType());
			}
		}
		else if (IsOfType<Array>(type))
		{
			result = new ArrayVariant();
		}
		else if (IsOfType<string>(type))
		{
			result = new r();
		}
		else if (IsOfType<IntPtr>(type))
		{
			result = new IntPtrValue();
		}
		else if (IsOfType<UIntPtr>(type))
		{
			result = new UnsignedNativeValueNode();
		}
		else if (IsOfType<ulong>(type))
		{
			result = new UInt64DataValue();
		}
		else if (IsOfType<uint>(type))
		{
			result = new DoubleValue2();
		}
		else if (IsOfType<ushort>(type))
		{
			result = new DecimalCell();
		}
		else if (IsOfType<long>(type))
		{
			result = new LongValueNode();
		}
		else if (IsOfType<int>(type))
		{
			result = new IntegerValue();
		}
		else if (IsOfType<short>(type))
		{
			result = new ShortVariant();
		}
		else if (IsOfType<byte>(type))
		{
			result = new ByteDataValue();
		}
		else if (IsOfType<sbyte>(type))
		{
			result = new SByteValue();
		}
		else if (IsOfType<double>(type))
		{
			result = new CharValue();
		}
		else if (IsOfType<float>(type))
		{
			result = new ExtendedCell();
		}
		else if (IsOfType<bool>(type))
		{
			result = new BooleanValue();
		}
		else if (IsOfType<char>(type))
		{
			result = new CharValueNode();
		}
		else if (ReflectionTypes.IsNullableType(type))
		{
			ValueBox2 box = new ValueBox2();
			box.bno(type);
			result = box;
		}
		else if (IsOfType<Enum>(type))
		{
			Enum enumValue;
			if (value == null)
			{
				// A null enum becomes its type's zero value. The Enum base type itself cannot be
				// instantiated, so it stays null.
				enumValue = ((!(type == ReflectionTypes.EnumBase)) ? ((Enum)Activator.CreateInstance(type)) : null);
			}
			else if (type == ReflectionTypes.EnumBase && value is Enum)
			{
				enumValue = (Enum)value;
			}
			else
			{
				// Enum.ToObject turns an underlying number into the enum type; for example, 2
				// becomes the member whose value is 2.
				enumValue = (Enum)Enum.ToObject(type, value);
			}
			return new DoubleValue(enumValue);
		}
		else if (IsOfType<ValueType>(type))
		{
			if (value == null)
			{
				object boxed = ((!(type == ReflectionTypes.ValueBase)) ? Activator.CreateInstance(type) : null);
				return new ObjectValue(boxed);
			}
			if (value.GetType() != type)
			{
				try
				{
					// If the conversion fails, the error is swallowed and the original value is
					// wrapped unchanged.
					value = Convert.ChangeType(value, type);
				}
				catch
				{
				}
			}
			return new ObjectValue(value);
		}
		else
		{
			result = new ValueBox2();
		}
		// A null value leaves the new wrapper with its default contents.
		if (value != null)
		{
			result.Value = value;
		}
		return result;
	}
}
