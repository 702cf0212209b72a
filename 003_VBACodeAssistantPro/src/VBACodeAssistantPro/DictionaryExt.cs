/*
 * Copies a dictionary's values or keys into a new List in the dictionary's enumeration order, so
 * later changes to the dictionary don't show in the returned list.
 */
using System.Collections.Generic;

namespace VBACodeAssistantPro
{
    // 扩展字典
    public static class DictionaryExt
    {
        // 扩展方法-字典取值成list
        public static List<U> ConvertValuesToList<T, U>(this Dictionary<T, U> dict)
        {
            var result = new List<U>();//定义一个空list
            foreach (var item in dict)
            {
                //将字典的value  加到list
                result.Add(item.Value);
            }
            //返回list
            return result;
        }
        // 扩展-字典取键成list
        public static List<T> ConvertKeysToList<T, U>(this Dictionary<T, U> dict)
        {
            // Keys are unique, so this list never holds duplicates.
            var result = new List<T>();
            foreach (var item in dict)
            {
                result.Add(item.Key);
            }
            return result;
        }
    }
}
