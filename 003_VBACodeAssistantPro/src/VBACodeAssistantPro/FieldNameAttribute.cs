/*
 * Attribute carrying a column name given at construction; Value has a private setter, so it can't
 * change afterwards.
 */
using System;

namespace VBACodeAssistantPro
{
    /// <summary>
    /// 字段(列名)标签特性...供不同数据库的列名不一样时统一用
    /// </summary>
    public class FieldNameAttribute : Attribute
    {
        private string _value;

        public FieldNameAttribute(string name)
        {
            Value = name;
        }

        public string Value
        {
            get { return _value; }
            private set { _value = value; }
        }
    }
}
