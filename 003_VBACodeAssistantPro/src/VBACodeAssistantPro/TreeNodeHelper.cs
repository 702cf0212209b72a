/*
 * Keeps an in-memory tree of code nodes mirrored from a database table, where each row stores its
 * parent ID and the IDs of its previous and next siblings. Loading walks that table depth-first
 * from a fixed root ID and builds one LinkedList per parent, in sibling order. It also fills three
 * lookup maps: path string to node, node ID to its child list, and node ID to the LinkedListNode
 * that holds it. Add, insert, rename, update, move and delete first edit the lists and maps, then
 * rewrite the affected rows so PrevID/NextID in the table match the list order. Callers use the
 * singleton Instance and must load it with BindingNodeTable2DList before any mutation, because
 * every mutation looks nodes up in the maps.
 */
using SQLiteSugar;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using FastLogAsync;

namespace VBACodeAssistantPro
{
    internal partial class TreeNodeHelper
    {
        /// <summary>
        /// Runs once, through the static Instance. It creates each container only if it is still
        /// null and registers the top-level list under ROOTID. It also takes the database client
        /// from DBHelper, so the first use of the type opens the database.
        /// </summary>
        private TreeNodeHelper()
        {
            if (DlistAllTreeNodes == null)
            {
                DlistAllTreeNodes = new LinkedList<TreeNodeInfo>();
            }

            if (DicNodePath == null)
            {
                DicNodePath = new Dictionary<string, TreeNodeInfo>();
            }

            if (DicNodeIDChildDlist == null)
            {
                DicNodeIDChildDlist = new Dictionary<string, LinkedList<TreeNodeInfo>>();
            }
            // Top-level nodes carry ParentID = ROOTID, so mapping ROOTID to DlistAllTreeNodes lets
            // lookups by parent ID treat the top level like any folder. This is the same lookup
            // AddOrUpdateNode and RecursivelyBindingNode use.
            DicNodeIDChildDlist.Add(ROOTID, DlistAllTreeNodes);

            if (DicNodeIDdListnode == null)
            {
                DicNodeIDdListnode = new Dictionary<string, LinkedListNode<TreeNodeInfo>>();
            }

            if (DicTags == null)
            {
                DicTags = new Dictionary<string, string>();
            }

            NodeDB = DBHelper.Instance.GetIndexDBInstance();
        }

        /// <summary>
        /// Created on first use of the type; the constructor's database call happens then.
        /// </summary>
        internal static TreeNodeHelper Instance { get; } = new TreeNodeHelper();
        internal SqlSugarClient NodeDB;
        /// <summary>
        /// ParentID value for top-level nodes. It is used only as a dictionary key and as the query
        /// value for top-level rows; no node here is given this NodeID.
        /// </summary>
        private const string ROOTID = "ROOT8888-8888-8888-8888-888888888888";
        /// <summary>
        /// Counts leaves only: RecursivelyBindingNode and AddOrUpdateNode increment it for Leaf
        /// nodes, never for root or branch nodes.
        /// </summary>
        internal int TotalNodesCount = 0;
        /// <summary>
        /// False while a load runs and set to true after it, whether the load succeeded or threw.
        /// </summary>
        internal bool IsCompleted = false;
        /// <summary>
        /// When true, RenameNode, InsertNode, UpdateNode and DeleteNode return false with a message
        /// before touching anything.
        /// </summary>
        internal bool IsExpired = false;
        internal LinkedList<TreeNodeInfo> DlistAllTreeNodes;
        /// <summary>
        /// Keyed by node.ToString(). The duplicate checks in InsertNode and GetUniqueNodeName
        /// compare against parent path + "\" + name, so a key must be unique within the whole tree,
        /// and Add throws on a repeated key.
        /// </summary>
        internal Dictionary<string, TreeNodeInfo> DicNodePath;
        /// <summary>
        /// Maps a node ID to the LinkedList holding its children, the same object as that node's
        /// ChildTreeNodes. This lets a child find its parent's list from ParentID alone.
        /// </summary>
        private Dictionary<string, LinkedList<TreeNodeInfo>> DicNodeIDChildDlist;
        /// <summary>
        /// Maps a node ID to its own LinkedListNode. That gives direct removal, insertion next to
        /// it, and access to all its siblings through .List without searching.
        /// </summary>
        private Dictionary<string, LinkedListNode<TreeNodeInfo>> DicNodeIDdListnode;
        internal Dictionary<string, string> DicTags;

        /// <summary>
        /// Raised with the leaf count at the end of every load attempt, including one that threw.
        /// </summary>
        internal event Action<int> Completed;

        /// <summary>
        /// Rows are handled strictly in list order, and a branch or leaf finds its parent only
        /// among paths already in DicNodePath. A parent row must therefore come before its
        /// children. Example: with 3 rows where the second fails, success = 2, failed = 1 and the
        /// result is false. msg carries the message from the last row processed.
        /// </summary>
        internal bool AddExcelRows(List<ExcelModel> datas, out int success, out int failed
            , out string msg)
        {
            success = 0;
            failed = 0;
            msg = string.Empty;
            for (int rowidx = 0; rowidx < datas.Count; rowidx++)
            {
                var tmpdata = datas[rowidx];
                if (AddExcel2DB(tmpdata, out msg))
                {
                    success++;
                }
                else
                {
                    failed++;
                }
            }
            return failed == 0;
        }

        /// <summary>
        /// Builds a TreeNodeInfo according to the row's NodeType and resolves ParentID from
        /// ParentNodePath through DicNodePath. It then hands the node to AddOrUpdateNode, which
        /// decides between inserting a new row and updating an existing one.
        /// </summary>
        private bool AddExcel2DB(ExcelModel data, out string msg)
        {
            bool isok = true;
            msg = string.Empty;
            switch (data.NodeType)
            {
                case DBEnum.NodeType.RootNode:
                    {
                        // An empty parent path and ParentID = ROOTID put the node at the top
                        // level, and the empty child list lets it receive children later.
                        var rtm = new TreeNodeInfo();
                        rtm.ParentNodePath = string.Empty;
                        rtm.NodeType = DBEnum.NodeType.RootNode;
                        rtm.ParentID = ROOTID;
                        rtm.NodeName = data.NodeName;
                        rtm.ChildTreeNodes = new LinkedList<TreeNodeInfo>();

                        isok = AddOrUpdateNode(rtm, out msg);
                        break;
                    }
                case DBEnum.NodeType.BranchNode:
                    {
                        var mb = new TreeNodeInfo();
                        mb.ParentNodePath = data.ParentNodePath;
                        mb.NodeType = DBEnum.NodeType.BranchNode;

                        // The parent must already be loaded or added earlier in the same batch;
                        // the lookup is by the exact path string.
                        if (DicNodePath.ContainsKey(data.ParentNodePath))
                        {
                            mb.ParentID = DicNodePath[data.ParentNodePath].NodeID;
                            mb.NodeName = data.NodeName;
                            mb.ChildTreeNodes = new LinkedList<TreeNodeInfo>();
                            isok = AddOrUpdateNode(mb, out msg);
                        }
                        else
                        {
                            isok = false;
                            msg = data.NodeName + "节点的" + data.ParentNodePath + "为路径的父节点无法查询到;";
                        }
                        break;
                    }
                case DBEnum.NodeType.Leaf:
                default:
                    {

                        // Leaf and every unlisted type take this branch. Fields are first copied
                        // from the Excel model by ObjectMapper, then path, name and code are set
                        // explicitly. ChildTreeNodes stays null because a leaf holds no children.
                        var lt = ObjectMapper.MappingSource<TreeNodeInfo, ExcelModel>(data);
                        lt.ParentNodePath = data.ParentNodePath;
                        lt.NodeName = data.NodeName;
                        lt.CodeContentCache = data.CodeContent;
                        lt.ChildTreeNodes = null;
                        // An empty parent path makes this a top-level leaf under ROOTID, with no
                        // parent lookup.
                        if (lt.ParentNodePath == string.Empty)
                        {
                            lt.ParentID = ROOTID;
                            isok = AddOrUpdateNode(lt, out msg);
                        }
                        else
                        {
                            if (DicNodePath.ContainsKey(data.ParentNodePath))
                            {
                                lt.ParentID = DicNodePath[data.ParentNodePath].NodeID;
                                isok = AddOrUpdateNode(lt, out msg);
                            }
                            else
                            {
                                isok = false;
                                msg = data.NodeName + "节点的" + data.ParentNodePath + "为路径的父节点无法查询到;";
                            }
                        }
                        break;
                    }
            }
            // The Excel row number is prepended only on failure, so a successful row leaves msg as
            // AddOrUpdateNode set it.
            if (!isok)
            {
                msg = "Excel第" + data.RowNumber.ToString() + "行数据在插入过程中发生错误：" + msg;
            }
            return isok;
        }

        /// <summary>
        /// Performs the same reload as the parameterless overload but logs the full exception text.
        /// It skips the workbook hooks and the database timestamp step that the other overload runs
        /// after loading.
        /// </summary>
        internal void BindingNodeTable2DList(bool b)
        {
            IsCompleted = false;
            TotalNodesCount = 0;
            // Clearing the containers and re-adding ROOTID restores the constructor's starting
            // state. Without the ROOTID entry, RecursivelyBindingNode(ROOTID) would throw
            // KeyNotFoundException on its first lookup.
            DlistAllTreeNodes.Clear();
            DicNodePath.Clear();
            DicNodeIDChildDlist.Clear();
            DicNodeIDChildDlist.Add(ROOTID, DlistAllTreeNodes);
            DicNodeIDdListnode.Clear();
            try
            {
                Log.Info("开始加载数据库...");
                // An exception here is only logged, so the maps keep whatever was loaded before
                // the failure and TotalNodesCount reflects that partial tree.
                RecursivelyBindingNode(ROOTID, ref TotalNodesCount);
                Log.Info(string.Format("数据库加载完成；共有{0}个代码节点", TotalNodesCount));
            }
            catch (Exception ex)
            {
                Log.Info("数据库加载错误：" + ex.ToString());
            }
            // Set before the event so handlers already see the load as finished.
            IsCompleted = true;
            //添加指事件：无论成功与失败都会产生
            Completed?.Invoke(TotalNodesCount);
        }

        /// <summary>
        /// Reloads the whole tree from the table, then runs the workbook hooks on CodeLibraryMenu,
        /// raises Completed and records the database timestamp. Only the stack trace of the inner
        /// exception, or of the exception itself when there is no inner one, is logged.
        /// </summary>
        internal void BindingNodeTable2DList()
        {
            IsCompleted = false;
            TotalNodesCount = 0;
            DlistAllTreeNodes.Clear();
            DicNodePath.Clear();
            DicNodeIDChildDlist.Clear();
            DicNodeIDChildDlist.Add(ROOTID, DlistAllTreeNodes);
            DicNodeIDdListnode.Clear();
            try
            {
                Log.Info("开始加载数据库...");
                RecursivelyBindingNode(ROOTID, ref TotalNodesCount);
                Log.Info(string.Format("数据库加载完成；共有{0}个代码节点", TotalNodesCount));
            }
            catch (Exception ex)
            {
                Log.Info("数据库加载错误：" + (ex.InnerException ?? ex).StackTrace);
            }
            Log.Info("BindingNodeTable2DList 绑定ExcelVBA工作簿Wb_Open函数是否可用信息");
            // These calls run even when loading threw, because the catch above swallows the
            // exception.
            CodeLibraryMenu.LoadResources().Wb_Open();
            CodeLibraryMenu.LoadResources().StartDelayTimer();
            IsCompleted = true;
            //添加指事件：无论成功与失败都会产生
            Completed?.Invoke(TotalNodesCount);
            // Runs after the Completed handlers return.
            DatabaseBackup.RecordDbTimestamp();
        }

        //使用深度优先遍历 递归算法 构信一次性构建所有离节点
        internal void RecursivelyBindingNode(string ParentID, ref int count)
        {
            // Precondition: ParentID must already map to a list; the caller registers each
            // folder's child list before recursing. The rows for this parent are fetched once,
            // then ordered by following NextID from the row with an empty PrevID. Example: A(Prev
            // null, Next B), B(Prev A, Next C), C(Prev B, Next null) loads as A, B, C. Rows not
            // reachable from that head through NextID are not loaded.
            LinkedList<TreeNodeInfo> Dlist = DicNodeIDChildDlist[ParentID];
            List<NodeTable> 子节点表记录集 = NodeDB.Queryable<NodeTable>().Where(m => m.ParentID == ParentID).ToList();
            if (子节点表记录集 is List<NodeTable> && 子节点表记录集.Count > 0)
            {
                // If no row has an empty PrevID, firstid stays null and this parent gets no
                // children.
                NodeTable firsttable = 子节点表记录集.FirstOrDefault(m => string.IsNullOrEmpty(m.PrevID));
                string firstid = firsttable == null ? null : firsttable.NodeID;
                while (!string.IsNullOrEmpty(firstid))
                {
                    // Each step searches the fetched list linearly by NodeID.
                    NodeTable ntbl = 子节点表记录集.FirstOrDefault(m => m.NodeID == firstid);
                    // NextID named an ID with no row under this parent. A placeholder node
                    // carrying a warning name is built, and it is added to the list and maps only
                    // when some row's NextID points at the missing ID.
                    if (ntbl == null)
                    {
                        //创建一个错误的Node节点
                        TreeNodeInfo EnNode = new TreeNodeInfo();
                        EnNode.NodeID = firstid;
                        EnNode.NodeName = "此节点已损坏请删除，此节点读取时发生错误，可能是由于前后节点关系断裂引起的";
                        EnNode.NodeType = DBEnum.NodeType.RootNode;
                        EnNode.ParentID = ParentID;
                        EnNode.PrevID = 子节点表记录集.Where(m => m.NextID == firstid).Select(m => m.NodeID).FirstOrDefault();
                        if (!string.IsNullOrEmpty(EnNode.PrevID))
                        {
                            DicNodePath.Add(EnNode.ToString(), EnNode);
                            var ennode = Dlist.AddLast(EnNode);
                            DicNodeIDdListnode.Add(EnNode.NodeID, ennode);
                        }
                        // Ends the walk for this parent, so no sibling after the broken link is
                        // loaded.
                        firstid = string.Empty;
                        break;
                    }
                    TreeNodeInfo node;
                    node = ObjectMapper.MappingSource<TreeNodeInfo, NodeTable>(ntbl);
                    //根据呢用户的默认权限，将内容放入CodeContentCache节点中
                    GetContentByUserPermission(node, ntbl);
                    // Add throws when two loaded nodes produce the same path. The exception leaves
                    // the recursion and is caught by the calling load method, which ends the load
                    // at that point.
                    DicNodePath.Add(node.ToString(), node);
                    var node1 = Dlist.AddLast(node);
                    DicNodeIDdListnode.Add(node.NodeID, node1);

                    // A folder registers its child list and recurses before the walk moves to its
                    // next sibling, which makes the traversal depth-first. A leaf only adds to
                    // count. Example: a root holding one leaf and a branch with two leaves yields
                    // count = 3.
                    switch (node.NodeType)
                    {
                        case DBEnum.NodeType.BranchNode:
                        case DBEnum.NodeType.RootNode:
                            {
                                DicNodeIDChildDlist.Add(node.NodeID, node.ChildTreeNodes);
                                RecursivelyBindingNode(node.NodeID, ref count);
                                break;
                            }
                        case DBEnum.NodeType.Leaf:
                            {
                                count++;
                                break;
                            }
                    }
                    // A null or empty NextID marks the last sibling and ends the loop.
                    firstid = node.NextID;
                }
            }
        }

        /// <summary>
        /// Chooses which column fills CodeContentCache. The only call in this file passes no
        /// edition, so the Free branch applies and the cache takes CodeContent. Under Standard,
        /// EncryptionVer1 rows use EncryptCodeContent, and other encryption types leave the cache
        /// unchanged.
        /// </summary>
        private void GetContentByUserPermission(TreeNodeInfo TreeNode, NodeTable nodetable, ShortcutHandler.Edition UserPermissionGroup = ShortcutHandler.Edition.Free)
        {
            switch (UserPermissionGroup)
            {
                case ShortcutHandler.Edition.Free:
                    TreeNode.CodeContentCache = nodetable.CodeContent;
                    break;
                case ShortcutHandler.Edition.Standard:
                    switch (nodetable.EncryptionType)
                    {
                        case DBEnum.EncryptionType.None:
                            TreeNode.CodeContentCache = nodetable.CodeContent;
                            break;
                        case DBEnum.EncryptionType.EncryptionVer1:
                            TreeNode.CodeContentCache = nodetable.EncryptCodeContent;
                            break;
                    }
                    break;
                case ShortcutHandler.Edition.Professional:
                    TreeNode.CodeContentCache = nodetable.CodeContent;
                    break;
            }
        }
        /// <summary>
        /// Chooses between update and insert by the node's path. If the path exists with the same
        /// NodeID, the row is updated. If it exists with another NodeID, the name clashes and the
        /// call is refused. If the path is new, the node gets a new GUID and is appended as the
        /// last child of its parent. The old last sibling's NextID is then pointed at it, and a row
        /// is inserted with PrevID set to that sibling.
        /// </summary>
        internal bool AddOrUpdateNode(TreeNodeInfo node, out string msg)
        {
            bool isok = true;
            msg = string.Empty;
            NodeTable nodetable = null;
            // For a Free-edition license, the call is refused before any change once
            // TotalNodesCount exceeds a limit computed from RegistryTimeProbe.LatestKnownDate.
            if ((int)LicenseManager.GetInstance().GetLicenseInfo() == (int)ShortcutHandler.Edition.Free)
            {
                if (TotalNodesCount > (RegistryTimeProbe.LatestKnownDate.Year / 100 * 10))
                {
                    msg += LicenseManager.DecodeValue(@"免费用户无法添加超过100行的节点，请升级到正式用户。免费用户最大可添加超过100行的代码节点数据。");
                    return false;
                }
            }

            //通过检查是否存在相同的路径，判断是否可安全插入
            var currentFullName = node.ToString();

            if (DicNodePath.ContainsKey(currentFullName))
            {
                // The same path under a different ID means another node in that parent already
                // uses this name.
                if (DicNodePath[currentFullName].NodeID != node.NodeID)
                {
                    isok = false;
                    msg = "父节点" + node.ParentNodePath + "父节点中已有一个名为" + node.NodeName + "的节点，请换个名字;";
                    return isok;
                }
                else
                {
                    // The path map now points at the passed object rather than the one loaded
                    // earlier.
                    var CurrNode = DicNodePath[currentFullName];
                    CurrNode = node;
                    DicNodePath[currentFullName] = CurrNode;
                    // Single throws if no row or more than one row has this NodeID.
                    nodetable = NodeDB.Queryable<NodeTable>().Where(t => t.NodeID == node.NodeID).Single();
                    // The row holds the node's place among its siblings; the copy below keeps it.
                    node.PrevID = nodetable.PrevID;
                    node.NextID = nodetable.NextID;
                    // Saved before the mapping copy overwrites them, so an empty code cache can
                    // put the stored content and encryption type back.
                    var storedType = nodetable.EncryptionType;
                    var storedCode = nodetable.EncryptCodeContent;
                    ObjectMapper.Update<NodeTable, TreeNodeInfo>(nodetable, node);
                    // Non-empty code is stored unencrypted in EncryptCodeContent with
                    // EncryptionType None.
                    if (!string.IsNullOrEmpty(node.CodeContentCache))
                    {
                        nodetable.EncryptionType = DBEnum.EncryptionType.None;
                        nodetable.EncryptCodeContent = node.CodeContentCache;
                    }
                    else
                    {
                        //当代码数据为空的情况下，保持已有节点的源代码数据不变
                        nodetable.EncryptionType = storedType;
                        nodetable.EncryptCodeContent = storedCode;
                    }
                    nodetable.ModifyDate = DateTime.Now;
                    if (!NodeDB.Update(nodetable))
                    {
                        isok = false;
                        msg = msg + "更新数据库中的节点失败;";
                    }
                }
            }
            else
            {
                // A new node always gets a fresh GUID, replacing any ID it carried.
                node.NodeID = Guid.NewGuid().ToString();
                // The parent is looked up by ParentID; top-level nodes pass because ROOTID was
                // registered by the constructor or by the last load.
                if (!DicNodeIDChildDlist.ContainsKey(node.ParentID))
                {
                    isok = false;
                    msg = node.NodeName + "节点的父节点" + node.ParentNodePath + "不存在;";
                    return isok;
                }
                string xid = null;
                var tmdl = DicNodeIDChildDlist[node.ParentID];
                // The current last sibling becomes the new node's predecessor. In an empty parent
                // list xid stays null, so the new node becomes the head with PrevID null.
                LinkedListNode<TreeNodeInfo> dlstlastnode = tmdl.Last;
                if (dlstlastnode != null)
                {
                    xid = dlstlastnode.Value.NodeID;
                }
                // The lists and maps change before any database write, and a later database
                // failure does not undo these changes.
                var refnode = tmdl.AddLast(node);
                DicNodeIDdListnode.Add(node.NodeID, refnode);
                DicNodePath.Add(currentFullName, node);
                //将节点子节点中数据表写入字典中
                DicNodeIDChildDlist.Add(node.NodeID, node.ChildTreeNodes);

                // Only leaves count toward TotalNodesCount, matching the load.
                if (node.NodeType == DBEnum.NodeType.Leaf)
                {
                    TotalNodesCount++;
                }

                // Links the predecessor row to the new node. If that row is missing or its update
                // fails, a message box is shown and the insert below is skipped.
                if (!string.IsNullOrEmpty(xid))
                {
                    NodeTable prevtable = QueryNodeDBbyNodeID(xid);
                    if (prevtable != null)
                    {
                        prevtable.NextID = node.NodeID;
                        if (!NodeDB.Update(prevtable))
                        {
                            isok = false;
                            MessageBox.Show("修改前一个数据节点后一个节点属性的时候发生错误");
                        }
                    }
                    else
                    {
                        isok = false;
                        MessageBox.Show("查询到的节点【" + xid + "】不存在，修改频一个数据节点后一个节点属性的时候发生错误");
                    }
                }
                if (isok)
                {
                    nodetable = new NodeTable();
                    nodetable = ObjectMapper.MappingSource<NodeTable, TreeNodeInfo>(node);
                    // PrevID is the old last sibling and NextID is null because the node was
                    // appended at the end.
                    nodetable.PrevID = xid;
                    nodetable.NextID = null;
                    if (!string.IsNullOrEmpty(node.CodeContentCache))
                    {
                        nodetable.EncryptionType = DBEnum.EncryptionType.None;
                        nodetable.EncryptCodeContent = node.CodeContentCache;
                    }
                    else
                    {
                        //当代码数据为空的情况下，保持已有节点的源代码数据不变
                        nodetable.EncryptionType = DBEnum.EncryptionType.None;
                        nodetable.EncryptCodeContent = string.Empty;
                    }
                    nodetable.SaveDate = DateTime.Now;
                    nodetable.ModifyDate = nodetable.SaveDate;
                    // The insert result is tested both as a long and as a bool; a non-positive
                    // long or false counts as failure.
                    var xlong = NodeDB.Insert(nodetable, true);
                    if ((xlong is long && (long)xlong <= 0) || (xlong is bool && !(bool)xlong))
                    {
                        isok = false;
                        msg = msg + "数据插入到数据库时发生错误;";
                    }
                }
            }
            return isok;
        }

        /// <summary>
        /// Rejects the rename if any other node in the same list has newname, using an ordinal,
        /// case-sensitive comparison. Otherwise it re-keys the path map, updates every descendant's
        /// path in memory and in its row, then writes the new name to the node's own row.
        /// </summary>
        internal bool RenameNode(TreeNodeInfo node, string newname, out string msg)
        {
            if (IsExpired)
            {
                msg = "您的VCA设置文件密钥有更新，请重新启动VCA，再进行此操作！";
                return false;
            }
            bool isok = true;
            msg = string.Empty;
            // Throws KeyNotFoundException if the node is not in the loaded tree.
            LinkedListNode<TreeNodeInfo> dlstnode = DicNodeIDdListnode[node.NodeID];
            bool intheSameLevel = true;
            foreach (TreeNodeInfo dnde in dlstnode.List)
            {
                if ((newname == dnde.NodeName) && (node.NodeID != dnde.NodeID))
                {
                    intheSameLevel = false;
                    break;
                }
            }
            if (intheSameLevel)
            {
                // The path key comes from the name, so the old key must be removed before the name
                // changes; removing it afterwards would leave the old key behind.
                DicNodePath.Remove(node.ToString());
                node.NodeName = newname;
                DicNodePath.Add(node.ToString(), node);
                // Descendants are updated before the node's own row, so they are already changed
                // if that row turns out to be missing.
                UpdateChildrenParentPath(node);

                NodeTable nodetable = QueryNodeDBbyNodeID(node.NodeID);
                if (nodetable != null)
                {
                    nodetable.NodeName = newname;
                    nodetable.ModifyDate = DateTime.Now;
                    if (!NodeDB.Update(nodetable))
                    {
                        isok = false;
                        // The message already shows the new name, since it was assigned above.
                        msg = "重命名节点" + node.NodeName + "是发生错误";
                    }
                }
                else
                {
                    isok = false;
                    msg = "重命名节点 “" + node.NodeName + "”（NodeID=" + node.NodeID + "）时发生错误;";
                }
            }
            else
            {
                isok = false;
                msg = "同级节点中已有一个同名的节点;";
            }

            return isok;
        }

        /// <summary>
        /// For each child, removes its old path key, sets ParentID and ParentNodePath from the
        /// parent's current values, re-adds the key and writes the row, recursing into folders. The
        /// parent's name or path must already be changed, because each child's new path is taken
        /// from node.ToString(). Example: renaming folder A to B recomputes every key under A from
        /// B's path.
        /// </summary>
        private void UpdateChildrenParentPath(TreeNodeInfo node)
        {
            if (node.NodeType == DBEnum.NodeType.Leaf) return;
            foreach (TreeNodeInfo tnode in node.ChildTreeNodes)
            {
                DicNodePath.Remove(tnode.ToString());
                tnode.ParentID = node.NodeID;
                tnode.ParentNodePath = node.ToString();
                DicNodePath.Add(tnode.ToString(), tnode);

                // The row is fetched per child, and the write happens before recursing into that
                // child's own children.
                NodeTable nodetable = QueryNodeDBbyNodeID(tnode.NodeID);
                nodetable.ParentID = tnode.ParentID;
                nodetable.ParentNodePath = tnode.ParentNodePath;
                nodetable.ModifyDate = DateTime.Now;
                NodeDB.Update(nodetable);
                if (tnode.NodeType != DBEnum.NodeType.Leaf) UpdateChildrenParentPath(tnode);
            }
        }

        /// <summary>
        /// Places moved directly after target, as a sibling inside target's parent. It detaches
        /// moved from its list and maps, then closes the gap in the old chain's rows. Next, in one
        /// transaction, it writes rows so moved sits between target and target's old next sibling.
        /// Finally it renames moved on a name clash, re-adds it to the maps and re-paths its
        /// descendants.
        /// </summary>
        internal void MoveNode(TreeNodeInfo target, TreeNodeInfo moved)
        {
            NodeTable nodetable;

            LinkedListNode<TreeNodeInfo> targetnode = DicNodeIDdListnode[target.NodeID];
            LinkedListNode<TreeNodeInfo> xnode = DicNodeIDdListnode[moved.NodeID];
            // The path key is removed before ParentNodePath changes, because the key derives from
            // it.
            xnode.List.Remove(xnode);
            DicNodePath.Remove(moved.ToString());
            DicNodeIDdListnode.Remove(moved.NodeID);

            nodetable = NodeDB.Queryable<NodeTable>().Where(m => m.NodeID == moved.NodeID).Single();
            // Closes the old chain: prev.NextID = next and next.PrevID = prev. Example: A→M→B
            // becomes A→B.
            NodeTable prevnode = QueryNodeDBbyNodeID(nodetable.PrevID);
            NodeTable nextnode = QueryNodeDBbyNodeID(nodetable.NextID);
            if (prevnode != null)
            {
                prevnode.NextID = nextnode == null ? null : nextnode.NodeID;
            }
            if (nextnode != null)
            {
                nextnode.PrevID = prevnode == null ? null : prevnode.NodeID;
            }
            if (prevnode != null) NodeDB.Update(prevnode);
            if (nextnode != null) NodeDB.Update(nextnode);

            // Target's row is read after the old neighbours were written. If target was one of
            // moved's old neighbours, its links already reflect the unlink.
            NodeTable targettable = NodeDB.Queryable<NodeTable>().Where(m => m.NodeID == target.NodeID).Single();

            LinkedListNode<TreeNodeInfo> movedtreenode = null;
            // Taking target's parent path and ID makes moved a sibling of target.
            moved.ParentNodePath = target.ParentNodePath;
            moved.ParentID = target.ParentID;
            // A non-leaf moved to the top level becomes a RootNode.
            if (moved.ParentNodePath == string.Empty && moved.NodeType != DBEnum.NodeType.Leaf)
            {
                moved.NodeType = DBEnum.NodeType.RootNode;
            }
            movedtreenode = targetnode.List.AddAfter(targetnode, moved);

            // Target's row is read again here, and nextnode becomes target's current next sibling.
            prevnode = QueryNodeDBbyNodeID(targettable.NodeID);
            nextnode = QueryNodeDBbyNodeID(targettable.NextID);
            nodetable.ParentNodePath = moved.ParentNodePath;
            nodetable.ParentID = moved.ParentID;
            // Example: target T with next U gives moved Prev T, Next U, then T.Next = moved and
            // U.Prev = moved. When T was last, moved becomes last with NextID null.
            nodetable.PrevID = prevnode.NodeID;
            nodetable.NextID = nextnode == null ? null : nextnode.NodeID;

            // Only these three writes are inside the transaction; the unlink writes above are
            // outside it.
            NodeDB.BeginTran();
            NodeDB.Update(nodetable);
            prevnode.NextID = nodetable.NodeID;
            NodeDB.Update(prevnode);
            if (nextnode != null)
            {
                nextnode.PrevID = nodetable.NodeID;
                NodeDB.Update(nextnode);
            }
            NodeDB.CommitTran();

            // If the new parent already holds the name, GetUniqueNodeName appends a numbered
            // suffix and the row is written again with it.
            if (DicNodePath.ContainsKey(moved.ToString()))
            {
                string newNodeName = GetUniqueNodeName(moved.ParentNodePath, moved.NodeName);
                moved.NodeName = newNodeName;
                nodetable.NodeName = newNodeName;
                NodeDB.Update(nodetable);
            }
            DicNodePath.Add(moved.ToString(), moved);
            DicNodeIDdListnode.Add(moved.NodeID, movedtreenode);
            // Descendants are re-pathed after moved's own path is final.
            UpdateChildrenParentPath(moved);

        }

        /// <summary>
        /// Inserts InsertInfo before or after target as a sibling, or as target's first or last
        /// child, then inserts its row. NodeID is not generated here: the caller's value is written
        /// into the neighbours' links and used as the map key. For Before and After, InsertInfo's
        /// ParentID and ParentNodePath are used as passed.
        /// </summary>
        public bool InsertNode(TreeNodeInfo TargetInfo, TreeNodeInfo InsertInfo, InsertPosition InsertPos, out string msg)
        {
            if (IsExpired)
            {
                msg = LicenseManager.DecodeValue("您的VCA设置文件密钥有更新，请重新启动VCA，再进行此操作！");
                return false;
            }
            bool isok = true;
            msg = string.Empty;
            LinkedListNode<TreeNodeInfo> targetnode = DicNodeIDdListnode[TargetInfo.NodeID];
            // For a sibling position, the new path is target's parent path + "\" + name; for a
            // child position it is target's own path + "\" + name. An existing key in DicNodePath
            // refuses the insert before anything changes.
            if (((InsertPos == InsertPosition.BeforeTarget || InsertPos == InsertPosition.AfterTarget)
                && DicNodePath.ContainsKey(TargetInfo.ParentNodePath + @"\" + InsertInfo.NodeName))
                || ((InsertPos == InsertPosition.FirstInset || InsertPos == InsertPosition.LastInset)
                && DicNodePath.ContainsKey(TargetInfo.ToString() + @"\" + InsertInfo.NodeName)))
            {
                isok = false;
                msg = "新插入的节点与父节点的子节点中已经有同名的节点";
                return isok;
            }

            NodeTable nodetable = null;
            NodeTable prevnodetable = null;
            NodeTable nextnodetable = null;
            NodeTable TargetNodeTable = null;
            LinkedListNode<TreeNodeInfo> insertednode = null;
            var xlong = new object();

            // Defaults only. Every branch replaces nodetable through the mapping, and the content
            // fields are set again after the switch.
            nodetable = new NodeTable();
            nodetable.EncryptionType = DBEnum.EncryptionType.None;
            nodetable.EncryptCodeContent = string.Empty;


            switch (InsertPos)
            {
                // Example: P→T becomes P→N→T. Target's PrevID and P's NextID are pointed at N, and
                // N gets Prev P and Next T; with no P, N becomes the head.
                case InsertPosition.BeforeTarget:
                    nodetable = ObjectMapper.MappingSource<NodeTable, TreeNodeInfo>(InsertInfo);
                    insertednode = targetnode.List.AddBefore(targetnode, InsertInfo);
                    TargetNodeTable = NodeDB.Queryable<NodeTable>().Where(m => m.NodeID == TargetInfo.NodeID).Single();
                    prevnodetable = QueryNodeDBbyNodeID(TargetNodeTable.PrevID);
                    TargetNodeTable.PrevID = InsertInfo.NodeID;
                    NodeDB.Update(TargetNodeTable);
                    if (prevnodetable != null)
                    {
                        prevnodetable.NextID = InsertInfo.NodeID;
                        NodeDB.Update(prevnodetable);
                    }
                    nodetable.PrevID = prevnodetable == null ? null : prevnodetable.NodeID;
                    nodetable.NextID = TargetNodeTable.NodeID;
                    break;
                // Example: T→U becomes T→N→U, with N last when T had no next sibling.
                case InsertPosition.AfterTarget:
                    nodetable = ObjectMapper.MappingSource<NodeTable, TreeNodeInfo>(InsertInfo);
                    insertednode = targetnode.List.AddAfter(targetnode, InsertInfo);
                    TargetNodeTable = NodeDB.Queryable<NodeTable>().Where(m => m.NodeID == TargetInfo.NodeID).Single();
                    nextnodetable = QueryNodeDBbyNodeID(TargetNodeTable.NextID);
                    TargetNodeTable.NextID = InsertInfo.NodeID;
                    NodeDB.Update(TargetNodeTable);
                    if (nextnodetable != null)
                    {
                        nextnodetable.PrevID = InsertInfo.NodeID;
                        NodeDB.Update(nextnodetable);
                    }
                    nodetable.PrevID = TargetNodeTable.NodeID;
                    nodetable.NextID = nextnodetable == null ? null : nextnodetable.NodeID;
                    break;
                // Target becomes the parent. When it has children, the old first child's row gets
                // PrevID = new node, and TargetInfo is reused to hold that child.
                case InsertPosition.FirstInset:
                    InsertInfo.ParentID = TargetInfo.NodeID;
                    InsertInfo.ParentNodePath = TargetInfo.ToString();
                    nodetable = ObjectMapper.MappingSource<NodeTable, TreeNodeInfo>(InsertInfo);
                    if (targetnode.Value.ChildTreeNodes.Any())
                    {
                        TargetInfo = targetnode.Value.ChildTreeNodes.First();
                        insertednode = targetnode.Value.ChildTreeNodes.AddFirst(InsertInfo);
                        nodetable.PrevID = null;
                        nodetable.NextID = TargetInfo.NodeID;
                        nextnodetable = QueryNodeDBbyNodeID(TargetInfo.NodeID);
                        if (nextnodetable != null)
                        {
                            nextnodetable.PrevID = InsertInfo.NodeID;
                            NodeDB.Update(nextnodetable);
                        }
                        else
                        {
                            MessageBox.Show(TargetInfo.NodeName + "节点" + TargetInfo.NodeID + "为右路径的后一个节点，但是不存在");
                        }
                    }
                    else
                    {
                        insertednode = targetnode.Value.ChildTreeNodes.AddFirst(InsertInfo);
                        nodetable.PrevID = null;
                        nodetable.NextID = null;
                    }
                    break;
                // Mirrors FirstInset at the tail: the old last child's NextID is pointed at the
                // new node.
                case InsertPosition.LastInset:
                    InsertInfo.ParentID = TargetInfo.NodeID;
                    InsertInfo.ParentNodePath = TargetInfo.ToString();
                    nodetable = ObjectMapper.MappingSource<NodeTable, TreeNodeInfo>(InsertInfo);
                    if (targetnode.Value.ChildTreeNodes.Any())
                    {
                        TargetInfo = targetnode.Value.ChildTreeNodes.Last();
                        insertednode = targetnode.Value.ChildTreeNodes.AddLast(InsertInfo);
                        nodetable.PrevID = TargetInfo.NodeID;
                        nodetable.NextID = null;
                        prevnodetable = QueryNodeDBbyNodeID(TargetInfo.NodeID);
                        if (prevnodetable != null)
                        {
                            prevnodetable.NextID = InsertInfo.NodeID;
                            NodeDB.Update(prevnodetable);
                        }
                        else
                        {
                            MessageBox.Show(TargetInfo.NodeName + "节点" + TargetInfo.NodeID + "为右路径的前一个节点，但是不存在");
                        }
                    }
                    else
                    {
                        // In an empty list AddFirst gives the same result as AddLast.
                        insertednode = targetnode.Value.ChildTreeNodes.AddFirst(InsertInfo);
                        nodetable.PrevID = null;
                        nodetable.NextID = null;
                    }
                    break;
            }

            // Add throws on a duplicate path or ID. By this point the neighbour rows have already
            // been written.
            DicNodePath.Add(InsertInfo.ToString(), InsertInfo);
            DicNodeIDdListnode.Add(InsertInfo.NodeID, insertednode);
            DicNodeIDChildDlist.Add(InsertInfo.NodeID, InsertInfo.ChildTreeNodes);

            // Empty or whitespace-only code is stored as an empty string.
            if (!string.IsNullOrWhiteSpace(InsertInfo.CodeContentCache))
            {
                nodetable.EncryptionType = DBEnum.EncryptionType.None;
                nodetable.EncryptCodeContent = InsertInfo.CodeContentCache;
            }
            else
            {
                nodetable.EncryptionType = DBEnum.EncryptionType.None;
                nodetable.EncryptCodeContent = string.Empty;
            }
            nodetable.SaveDate = DateTime.Now;
            nodetable.ModifyDate = DateTime.Now;
            // The neighbour updates and this insert are separate writes, not grouped in a
            // transaction.
            xlong = NodeDB.Insert(nodetable, true);

            if ((xlong is long && (long)xlong <= 0) || (xlong is bool && !(bool)xlong))
            {
                isok = false;
                msg = msg + "数据插入到数据库时发生错误;";
            };

            return isok;
        }

        /// <summary>
        /// Applies the same sibling-name check as RenameNode, then sets name, code type, tags, code
        /// and x64 on the node. It copies the node onto its row, keeping the stored PrevID/NextID,
        /// writes the row, and then re-paths all descendants.
        /// </summary>
        public bool UpdateNode(TreeNodeInfo originalnode, string nodename, DBEnum.CodeType codetype, string Tagstring, string codecontent, bool x64, out string msg)
        {
            if (IsExpired)
            {
                msg = LicenseManager.DecodeValue("您的VCA设置文件密钥有更新，请重新启动VCA，再进行此操作！");
                return false;
            }
            bool isok = true;
            msg = string.Empty;
            LinkedListNode<TreeNodeInfo> dlstnode = DicNodeIDdListnode[originalnode.NodeID];
            bool intheSameLevel = true;
            foreach (TreeNodeInfo dnde in dlstnode.List)
            {
                if ((nodename == dnde.NodeName) && (originalnode.NodeID != dnde.NodeID))
                {
                    intheSameLevel = false;
                    break;
                }
            }
            if (intheSameLevel)
            {
                // The path map is keyed by the node's path, which takes the new name.
                DicNodePath.Remove(originalnode.ToString());
                originalnode.NodeName = nodename;
                // The indexer is used instead of Add, so an existing entry under the new key is
                // overwritten rather than throwing.
                DicNodePath[originalnode.ToString()] = originalnode;
                originalnode.CodeType = codetype;
                originalnode.Tagstring = Tagstring;
                originalnode.EncryptCodeContent = codecontent;
                originalnode.CodeContentCache = codecontent;
                //原有的代码内容数据不变
                originalnode.SupportX64 = x64;

                // If the row is missing, the in-memory changes above stay in place and false is
                // returned.
                NodeTable nodetable = QueryNodeDBbyNodeID(originalnode.NodeID);
                if (nodetable != null)
                {
                    // The row holds the node's place among its siblings; the copy below keeps it.
                    originalnode.PrevID = nodetable.PrevID;
                    originalnode.NextID = nodetable.NextID;
                    ObjectMapper.Update<NodeTable, TreeNodeInfo>(nodetable, originalnode);
                    // Whitespace-only code counts as empty here, and the column is then written as
                    // an empty string.
                    if (!string.IsNullOrWhiteSpace(originalnode.CodeContentCache))
                    {
                        nodetable.EncryptionType = DBEnum.EncryptionType.None;
                        nodetable.EncryptCodeContent = originalnode.CodeContentCache;
                    }
                    else
                    {
                        //数据为空的时候，发生的是类别或名称的变化，问题变化后保持原有的文本内容
                        nodetable.EncryptionType = DBEnum.EncryptionType.None;
                        nodetable.EncryptCodeContent = string.Empty;
                    }
                    nodetable.ModifyDate = DateTime.Now;
                    NodeDB.Update(nodetable);
                    // Descendants are re-pathed after the node's row is written, using the new
                    // name.
                    UpdateChildrenParentPath(originalnode);
                }
                else
                {
                    isok = false;
                    msg = "更新节点" + originalnode.NodeName + "（NodeID=" + originalnode.NodeID + "）时发生错误;";
                }
            }
            else
            {
                isok = false;
                msg = "同级节点中已有一个同名的节点;";
            }

            return isok;
        }



        /// <summary>
        /// Exports the database to a backup file first. Then, in one transaction, it rewrites the
        /// row of every node in DicNodePath with its cached code stored unencrypted and
        /// EncryptionType None. Nodes without a row are skipped, and an empty cache stores an empty
        /// string.
        /// </summary>
        public void 压缩数据库取消加密保存()
        {
            // The file name carries a yyyyMMddHHmmss timestamp, so each run writes a new backup
            // file.
            string DBbakPath = AppConstants.AppdataDirectory + @"\AppData\DBBak_" + DateTime.Now.ToString("yyyyMMddHHmmss") + @".db.bak";
            DatabaseBackup.ExportDatabase(DBbakPath);
            NodeDB.BeginTran();
            // Only nodes in the loaded tree are touched; rows not reached during the last load are
            // left as they are.
            foreach (var keyValuePair in DicNodePath)
            {
                var tnfo = keyValuePair.Value;
                var cbgcode = tnfo.CodeContentCache;
                var nodetable = QueryNodeDBbyNodeID(tnfo.NodeID);
                if (nodetable == null) continue;
                if (!string.IsNullOrWhiteSpace(tnfo.CodeContentCache))
                {
                    nodetable.EncryptionType = DBEnum.EncryptionType.None;
                    nodetable.EncryptCodeContent = cbgcode;
                }
                else
                {
                    //当代码数据为空的情况下，保持已有节点的源代码数据不变
                    nodetable.EncryptionType = DBEnum.EncryptionType.None;
                    nodetable.EncryptCodeContent = string.Empty;
                }
                nodetable.ModifyDate = DateTime.Now;
                NodeDB.Update(nodetable);
            }
            NodeDB.CommitTran();
        }
        /// <summary>
        /// Deletes children first, recursively, then removes the node from its list and the three
        /// maps. It joins its old neighbours' rows and deletes its own row. Child results are
        /// discarded, so the return value reflects only this node.
        /// </summary>
        public bool DeleteNode(TreeNodeInfo removednode, out string msg)
        {
            if (IsExpired)
            {
                msg = "您的VCA设置文件密钥有更新，请重新启动VCA，再进行此操作！";
                return false;
            }
            bool isok = true;
            msg = string.Empty;
            NodeTable nodetable, prevnode, nextnode;
            // A folder's descendants go first, from the database and the maps alike.
            if (removednode.NodeType != DBEnum.NodeType.Leaf && removednode.ChildTreeNodes != null)
                foreach (var child in removednode.ChildTreeNodes.ToList()) DeleteNode(child, out _);
            // Throws KeyNotFoundException if the node is not in the loaded tree.
            LinkedListNode<TreeNodeInfo> removeddlnode = DicNodeIDdListnode[removednode.NodeID];
            removeddlnode.List.Remove(removeddlnode);
            DicNodePath.Remove(removednode.ToString());
            DicNodeIDdListnode.Remove(removednode.NodeID);
            DicNodeIDChildDlist.Remove(removednode.NodeID);

            // If the row is missing, the in-memory removal has already happened and false is
            // returned.
            nodetable = QueryNodeDBbyNodeID(removednode.NodeID);
            if (nodetable != null)
            {
                // Example: A→R→B becomes A→B; removing the head R in R→B leaves B with PrevID
                // null.
                prevnode = QueryNodeDBbyNodeID(nodetable.PrevID);
                nextnode = QueryNodeDBbyNodeID(nodetable.NextID);
                if (prevnode != null) prevnode.NextID = nextnode == null ? null : nextnode.NodeID;
                if (nextnode != null) nextnode.PrevID = prevnode == null ? null : prevnode.NodeID;
                if (prevnode != null) NodeDB.Update(prevnode);
                if (nextnode != null) NodeDB.Update(nextnode);

                isok = NodeDB.Delete(nodetable);
                if (!isok)
                {
                    msg = "删除节点“" + removednode.NodeName + "”是数据库操作错误";
                }
            }
            else
            {
                isok = false;
                msg = "删除节点“" + removednode.NodeName + "”（NodeID=" + removednode.NodeID + "）时发生错误;";
            }

            return isok;
        }

        /// <summary>
        /// In one transaction, deletes every row with ID &gt; 2 and clears NextID on the row with
        /// ID 2. Any exception, including a missing row 2, rolls the transaction back. The
        /// in-memory lists and maps are not changed.
        /// </summary>
        public void DeleteAll()
        {
            try
            {
                NodeDB.BeginTran();
                NodeDB.Delete<NodeTable>(m => m.ID > 2);
                var nt = QueryNodeDBbyID(2);
                nt.NextID = null;
                NodeDB.Update(nt);
                NodeDB.CommitTran();
            }
            catch (Exception)
            {
                NodeDB.RollbackTran();
            }

        }

        /// <summary>
        /// Tries suffixes (1), (2), … after parent path + "\" + name until the resulting path is
        /// unused, and returns only name plus suffix. A suffix is always added. Example: with
        /// Foo(1) taken, the result is Foo(2).
        /// </summary>
        private string GetUniqueNodeName(string NodeParentPath, string ModeName)
        {
            int count = 0;
            string prw = NodeParentPath + @"\" + ModeName;
            string extpw = string.Empty;
            do
            {
                count++;
                extpw = @"(" + count.ToString() + @")";
            } while (DicNodePath.ContainsKey(prw + extpw));
            return ModeName + extpw;
        }

        /// <summary>
        /// Returns null for a blank ID or when no row matches; otherwise the first matching row.
        /// </summary>
        private NodeTable QueryNodeDBbyNodeID(string NodeID)
        {
            NodeTable nodetable = null;
            if (string.IsNullOrWhiteSpace(NodeID)) return nodetable;
            List<NodeTable> CbgTables = NodeDB.Queryable<NodeTable>().Where(m => m.NodeID == NodeID).ToList();
            if (CollectionUtils.HasElements(CbgTables))
            {
                nodetable = CbgTables.First();
                return nodetable;
            }
            return null;
        }

        /// <summary>
        /// Returns null rather than an empty list when no row has ID &gt; 2.
        /// </summary>
        private List<NodeTable> QueryNodeDBAll()
        {
            List<NodeTable> CbgTables = NodeDB.Queryable<NodeTable>().Where(m => m.ID > 2).ToList();
            if (CollectionUtils.HasElements<NodeTable>(CbgTables)) return CbgTables;
            return null;
        }

        /// <summary>
        /// Returns the first row with this ID, or null when there is none.
        /// </summary>
        private NodeTable QueryNodeDBbyID(int ID)
        {
            NodeTable nodetable = null;
            List<NodeTable> CbgTables = NodeDB.Queryable<NodeTable>().Where(m => m.ID == ID).ToList();
            if (CollectionUtils.HasElements(CbgTables))
            {
                nodetable = CbgTables.First();
                return nodetable;
            }
            return null;
        }
    }
}
