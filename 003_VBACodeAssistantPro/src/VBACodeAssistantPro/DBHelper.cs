using FastLogAsync;
using SQLiteSugar;
using System;
using System.Threading;

namespace VBACodeAssistantPro
{
    /// <summary>
    /// 数据库帮助类
    /// </summary>
    internal class DBHelper
    {
        internal static DBHelper Instance { get; } = new DBHelper();

        /// <summary>
        /// 索引数据库名
        /// </summary>
        internal string IndexDBName => "VBA.sqlite";

        /// <summary>
        /// 索引数据库目录
        /// </summary>
        internal string IndexDBPath => AppConstants.DefaultDbDirectory;

        private string IndexDBConnectionrString(string p)
        {
            // The directory is joined to the file name with no separator, so it must end in one:
            // "db\" + "VBA.sqlite" gives "db\VBA.sqlite". FailIfMissing=false creates the file if
            // it is absent.
            return $"Data Source={AppConstants.DefaultDbDirectory}{IndexDBName};Pooling=true;FailIfMissing=false;{p}";
        }
        SQLiteSugar.SqlSugarClient IndexDB;

        internal SqlSugarClient GetIndexDBInstance()
        {
            // Once created, the client is cached and every later call reuses it.
            if (IndexDB != null) return IndexDB;
            var ee = IndexDBConnectionrString("Version=3;PRAGMA journal_mode=WAL;");
            try
            {
                Thread.Sleep(2);
                IndexDB = new SqlSugarClient(ee);
            }
            catch (Exception)
            {
                // A failed first attempt is retried once after 100 ms. A second failure is
                // logged and thrown to the caller.
                try
                {
                    Thread.Sleep(100);
                    IndexDB = new SQLiteSugar.SqlSugarClient(ee);
                }
                catch (Exception e2)
                {
                    FastLogAsync.Log.Info(e2.ToString());
                    throw;
                }
            }
            Log.Info($"数据库文件存于{AppConstants.DefaultDbDirectory}，索引使用数据库{IndexDBName}");
            // Applied only when the client is first created, since cached calls return earlier.
            IndexDB.IsIgnoreErrorColumns = true;
            return IndexDB;
        }
    }
}
