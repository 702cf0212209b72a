/*
 * Holds one tree-view node's data: its IDs, a window handle, a child list and code text that may
 * be stored SM4-encrypted. The first read of CodeContentCache decodes the stored text, caches it
 * in DecryptCode and sets IsDecrypt so that later reads skip decoding. NodeText adds a recursive
 * descendant count to non-leaf names. Equality and hashing both go through ToString, which builds
 * the node's path from the inherited ParentNodePath and NodeName.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace VBACodeAssistantPro
{
    /// <summary>
    /// Treeview 节点内容
    /// </summary>
    class TreeNodeInfo : TableRecordBase, IEquatable<TreeNodeInfo>
    {
        /// <summary>
        /// 节点句柄
        /// </summary>
        public IntPtr TNodeHandle = IntPtr.Zero;
        string parentid;
        string nodeid;
        /// <summary>
        /// Plain-text cache filled by CodeContentCache; being public, writes here do not touch
        /// IsDecrypt or EncryptCodeContent.
        /// </summary>
        public string DecryptCode;

        /// <summary>
        /// 是否解密了
        /// </summary>
        bool isdecrypt;

        /// <summary>
        /// 是否中键加载下级
        /// </summary>
        public bool 中键下级已加载;

        /// <summary>
        /// 加密类别
        /// </summary>
        DBEnum.EncryptionType encryptionType;

        /// <summary>
        /// 代码内容
        /// </summary>
        string encryptCodeContent;

        /// <summary>
        /// 子结点
        /// </summary>
        LinkedList<TreeNodeInfo> childtreenodes;

        public TreeNodeInfo()
        {
            // Starting undecrypted makes the first CodeContentCache read decode
            // EncryptCodeContent.
            IsDecrypt = false;
            // Non-null by default, but the ChildTreeNodes setter can store null, which
            // ChildrenCount guards against.
            childtreenodes = new LinkedList<TreeNodeInfo>();
        }

        /// <summary>
        /// 父结点的ID
        /// </summary>
        public string ParentID
        {
            get { return parentid; }
            set { parentid = value; }
        }

        /// <summary>
        /// 结点ID
        /// </summary>
        public string NodeID
        {
            get { return nodeid; }
            set { nodeid = value; }
        }

        /// <summary>
        /// 代码内容的缓存
        /// </summary>
        public string CodeContentCache
        {
            get
            {
                // After the first read the cached text is returned, so later direct changes to
                // EncryptCodeContent are not seen until IsDecrypt is reset to false.
                if (IsDecrypt)
                {
                    return DecryptCode;
                }
                else
                {
                    #region 解决BUG代码

                    //因为最早版本的时候代码没有进行下面的三个验证，所以互相之间使用的时候就会出现错误。

                    if (EncryptCodeContent == null)
                    {
                        // Null, empty or space-containing content is forced to None, since text
                        // with a space cannot be a hex string for the SM4 call.
                        this.EncryptionType = DBEnum.EncryptionType.None;
                    }
                    else if (EncryptCodeContent.Contains(' '))
                    {
                        EncryptionType = DBEnum.EncryptionType.None;
                    }
                    else if (EncryptCodeContent == string.Empty)
                    {
                        EncryptionType = DBEnum.EncryptionType.None;
                    }

                    #endregion 解决BUG代码

                    if (EncryptionType == DBEnum.EncryptionType.SM4)
                    {
                        try
                        {
                            // Decodes the hex ciphertext in CBC mode with the key string built on
                            // this line.
                            DecryptCode = SmCrypto.SMUtilities.SM4DecryptCBCHexString(EncryptCodeContent, 585987448.ToString() + "-123.01f01");
                        }
                        catch (Exception)
                        {
                            // On any decryption error the raw stored text is used as-is, and the
                            // type stays None on this object from then on.
                            DecryptCode = EncryptCodeContent;
                            this.EncryptionType = DBEnum.EncryptionType.None;
                        }
                    }
                    else
                    {
                        DecryptCode = EncryptCodeContent;
                    }
                    // Also set when the content is null, so a null result is cached too.
                    IsDecrypt = true;
                    return DecryptCode;
                }
            }
            set
            {
                // Stores the same text as both plain and stored content, leaving EncryptionType
                // unchanged.
                DecryptCode = value;
                EncryptCodeContent = value;
                IsDecrypt = true;
            }
        }

        /// <summary>
        /// 是否解密了
        /// </summary>
        public bool IsDecrypt
        { get { return isdecrypt; } set { isdecrypt = value; } }

        /// <summary>
        /// 加密的类别
        /// </summary>
        public DBEnum.EncryptionType EncryptionType
        { get { return encryptionType; } set { encryptionType = value; } }

        /// <summary>
        /// 加密的文本内容
        /// </summary>
        public string EncryptCodeContent
        { get { return encryptCodeContent; } set { encryptCodeContent = value; } }

        /// <summary>
        /// 子结点
        /// </summary>
        public LinkedList<TreeNodeInfo> ChildTreeNodes
        { get { return childtreenodes; } set { childtreenodes = value; } }

        /// <summary>
        /// 显示名称文本
        /// </summary>
        public string NodeText
        {
            get
            {
                // Leaves show the bare name; other nodes show the name with a count, e.g. folder
                // "A" holding two leaves and one empty subfolder shows "A(3)".
                if (this.NodeType == DBEnum.NodeType.Leaf)
                {
                    return NodeName;
                }

                int icount;

                icount = ChildrenCount();

                return NodeName + "(" + icount.ToString() + ")";
            }
        }

        /// <summary>
        /// 名称的拼音缩写
        /// </summary>
        public string NodeTextPy
        {
            get
            {
                return PinyinConverter.ToPinyin(NodeName, true);
            }
        }

        /// <summary>
        /// 一共有多少个子节点
        /// </summary>
        /// <returns></returns>
        public int ChildrenCount()
        {
            int icount = 0;

            // A null child list gives 0; an empty list also gives 0, since the loop never runs.
            if (childtreenodes == null)
            {
                return 0;
            }

            // Each direct child goes through the recursion, e.g. one leaf plus a folder with two
            // leaves counts 1 + 2 = 3.
            foreach (var item in ChildTreeNodes)
            {
                递归计算子节点数量(item, ref icount);
            }

            return icount;
        }

        /// <summary>
        /// 递归计算子节点数量
        /// </summary>
        /// <param name="t"></param>
        /// <param name="icount"></param>
        public void 递归计算子节点数量(TreeNodeInfo t, ref int icount)
        {
            // Leaves and empty folders (no list, or an empty one) count as one each. A folder with
            // children adds only its descendants. The leaf test comes first, so a leaf's
            // ChildTreeNodes is never read.
            if (t.NodeType == DBEnum.NodeType.Leaf || t.ChildTreeNodes == null || t.ChildTreeNodes.Count == 0)
            {
                icount++;
                return;

            }
            else
            {
                foreach (var item in t.ChildTreeNodes)
                {
                    递归计算子节点数量(item, ref icount);
                }
            }
        }

        public bool Equals(TreeNodeInfo other)
        {
            if (other == null)
            { return false; }
            // Nodes with the same path and name compare equal even when their IDs or code differ.
            return this.ToString() == other.ToString();
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as TreeNodeInfo);
        }

        public override int GetHashCode()
        {
            // Uses the same string as Equals so that equal nodes hash alike; renaming a node or
            // changing its path while it is in a hash set changes its hash.
            return this.ToString().GetHashCode();
        }

        public override string ToString()
        {
            // E.g. ParentNodePath "Root\Mod" and NodeName "Sub1" give "Root\Mod\Sub1".
            return this.ParentNodePath + @"\" + NodeName;
        }
    }
}
