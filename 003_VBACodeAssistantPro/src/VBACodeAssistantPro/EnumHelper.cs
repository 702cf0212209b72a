/*
 * Translates between enum values and the text of their DescriptionAttribute through reflection,
 * falling back to the member name when a member has no description. GetDescription and
 * GetDescriptAttr give the text for a value. GetEnumName goes the other way, and it is what the
 * Excel loader uses to turn cell text into enum values. ToArrayList and EnumToList pair every
 * value of an enum type with its text.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;

namespace VBACodeAssistantPro
{
    /// <summary>
    /// 枚举管理类
    /// </summary>
    public static class EnumHelper
    {
        /// <summary>
        /// 获取枚举类值的from types的描述信息.
        /// </summary>
        /// <param name="enumName"></param>
        /// <returns>返回描述字符串</returns>
        public static string GetDescription(this Enum enumName)
        {
            string value = string.Empty;
            // The field is looked up by the value's name; a value that isn't a single named
            // member, such as a flags combination or an undefined number, finds no field, so the
            // plain ToString text is returned.
            var attrs = GetDescriptAttr(enumName.GetType().GetField(enumName.ToString()));
            if (attrs != null && attrs.Length > 0)
                value = attrs[0].Description;
            else
                value = enumName.ToString();
            return value;
        }

        /// <summary>
        /// 获取描述属性
        /// </summary>
        /// <param name="fieldInfo"></param>
        /// <returns></returns>
        public static DescriptionAttribute[] GetDescriptAttr(this FieldInfo fieldInfo)
        {
            if (fieldInfo != null)
            {
                // Reads only attributes declared on the field itself (inherit false); a field
                // without one yields an empty array, while a null field yields null.
                return (DescriptionAttribute[])fieldInfo.GetCustomAttributes(typeof(DescriptionAttribute), false);
            }
            return null;
        }

        /// <summary>
        /// 根据from types的描述属性获取from types值
        /// </summary>
        /// <param name="description">描述属性</param>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        /// <exception cref="ArgumentException"></exception>
        public static T GetEnumName<T>(string description)
        {
            FieldInfo[] fields = typeof(T).GetFields();
            // A field that has a description is matched only by that text, never by its name; a
            // field without one is matched by name. Comparison is exact and case-sensitive and the
            // first hit wins, e.g. a member Foo described as "Bar" is found by "Bar" but not by
            // "Foo".
            foreach (var field in fields)
            {
                var attrs = GetDescriptAttr(field);
                if (attrs != null && attrs.Length > 0)
                {
                    if (attrs[0].Description == description)
                    {
                        return (T)field.GetValue(null);
                    }
                }
                else
                {
                    if (field.Name == description)
                    {
                        return (T)field.GetValue(null);
                    }
                }
            }
            // No match throws; the Excel loader catches this per row and counts the row invalid.
            throw new ArgumentException(string.Format("{0}在枚举类型中不存在!", description), "description");
        }

        /// <summary>
        /// 将一个from types转换为ArrayList
        /// </summary>
        /// <param name="type"></param>
        /// <returns></returns>
        public static ArrayList ToArrayList(this Type type)
        {
            if (type.IsEnum)
            {
                var result = new ArrayList();
                // Values come in the order Enum.GetValues returns them; a non-enum type gives null
                // rather than an empty list.
                foreach (Enum value in Enum.GetValues(type))
                {
                    result.Add(new KeyValuePair<Enum, string>(value, value.GetDescription()));
                }
                return result;
            }
            return null;
        }

        /// <summary>
        /// 将枚举转换成泛型
        /// </summary>
        /// <param name="type"></param>
        /// <returns></returns>
        public static List<KeyValuePair<Enum, string>> EnumToList(this Type type)
        {
            if (type.IsEnum)
            {
                var result = new List<KeyValuePair<Enum, string>>();
                foreach (Enum value in Enum.GetValues(type))
                {
                    result.Add(new KeyValuePair<Enum, string>(value, value.GetDescription()));
                }
                return result;
            }
            return null;
        }
    }
}
