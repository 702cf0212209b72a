/*
 * Singleton that makes sure the index database exists. Unless forced, it checks the index file
 * under DBHelper's path and name. When that file is absent or empty, the method calls itself with
 * forceCreate set, which creates the NodeTable table through ORMHelper and shows any failure in a
 * message box.
 */
using System;
using Microsoft.Vbe.Interop;
using System.Windows.Forms;
using VBACodeAssistantPro;

sealed class IndexDbChecker
{
    static IndexDbChecker()
    {
    }

    internal static IndexDbChecker Instance { get; }
        = new IndexDbChecker();

    internal void CheckIndexDB(bool forceCreate = false)
    {
        if (forceCreate)
        {
            try
            {
                string tbName = nameof(NodeTable);
                string dbPath = DBHelper.Instance.IndexDBPath;
                string mdbName = DBHelper.Instance.IndexDBName;
                ORMHelper.CreatDBTable<NodeTable>(dbPath, mdbName, tbName);
            }
            catch (Exception excep)
            {
                // The error is shown, not rethrown, so the caller goes on even when creation
                // failed.
                MessageBox.Show("创建索引数据库出错\r\n" + excep.Message);
            }
        }
        else
        {
            // The index file counts as missing while it is empty: opening the database makes the file before any table.
            var indexFile = new System.IO.FileInfo(System.IO.Path.Combine(DBHelper.Instance.IndexDBPath, DBHelper.Instance.IndexDBName));
            if (!indexFile.Exists || indexFile.Length == 0)
            {
                CheckIndexDB(true);
            }
        }
    }
}
