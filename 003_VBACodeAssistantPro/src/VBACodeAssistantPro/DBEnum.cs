using System;
using System.ComponentModel;

namespace VBACodeAssistantPro
{
    /// <summary>The codes stored in the library database's columns.</summary>
    internal static class DBEnum
    {
        internal enum NodeType
        {
            [Description("LeafNode")]
            Leaf,
            BranchNode,
            RootNode
        }

        /// <summary>In the order of the code manager's code-type list.</summary>
        internal enum CodeType
        {
            text,
            statement,
            FunctionOrSub,
            StandardModule,
            ClassModule,
            FormModule,
            UnkonwType
        }

        internal enum EncryptionType
        {
            None,
            EncryptionVer1,
            SM4
        }

        internal enum CodeOwnership
        {
            Private,
            Public
        }

        internal enum IndustryCategory
        {
            None
        }

        [Flags]
        internal enum CodeApplication
        {
            All = 0
        }

        /// <summary>The licence states, as LicenseManager.GetLicenseInfo gives them.</summary>
        internal static class StateCode
        {
            internal const ShortcutHandler.Edition ProgramCanJoyReg = ShortcutHandler.Edition.None;
        }
    }

    /// <summary>Where a node goes relative to the target node.</summary>
    internal enum InsertPosition
    {
        BeforeTarget,
        AfterTarget,
        FirstInset,
        LastInset
    }

    /// <summary>A text column's longest length in the database.</summary>
    [AttributeUsage(AttributeTargets.Property)]
    internal sealed class MaxLengthAttribute : Attribute
    {
        internal MaxLengthAttribute(int length)
        {
            Length = length;
        }

        internal int Length { get; }
    }

    /// <summary>A library node as stored: CodeNode's columns plus its place among its siblings.</summary>
    internal class TableRecordBase : CodeNode
    {
        public string PrevID { get; set; }

        public string NextID { get; set; }
    }

    /// <summary>A row of the library database's one table.</summary>
    internal class NodeTable : TableRecordBase
    {
        public int ID { get; set; }

        public string NodeID { get; set; }

        public string ParentID { get; set; }

        /// <summary>The stored code, which EncryptionType says how to read: the same column as EncryptCodeContent.</summary>
        public string CodeContent
        {
            get => EncryptCodeContent;
            set => EncryptCodeContent = value;
        }

        public string EncryptCodeContent { get; set; }

        public DBEnum.EncryptionType EncryptionType { get; set; }

        public DateTime SaveDate { get; set; }

        public DateTime ModifyDate { get; set; }
    }
}
