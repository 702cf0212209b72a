// Stand-in for SQLiteSugar, a small ORM over SQLite: a table per class (named as the class),
// a column per public property; rows are read whole and filtered by the predicate in memory.
// It works over Mono.Data.Sqlite (the system's libsqlite3), which loads on x86 and Arm alike.
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Globalization;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using Mono.Data.Sqlite;

namespace SQLiteSugar
{
    public class SqlSugarClient : IDisposable
    {
        readonly SqliteConnection connection;
        SqliteTransaction transaction;

        public SqlSugarClient(string connectionString)
        {
            var kept = connectionString.Split(';').Where(p => p.Contains("=") && !p.TrimStart().StartsWith("PRAGMA", StringComparison.OrdinalIgnoreCase)
                && !p.TrimStart().StartsWith("FailIfMissing", StringComparison.OrdinalIgnoreCase));
            connection = new SqliteConnection(string.Join(";", kept));
            connection.Open();
        }

        /// <summary>When set, properties that have no column are left alone instead of failing.</summary>
        public bool IsIgnoreErrorColumns { get; set; }

        public Queryable<T> Queryable<T>() where T : new() => new Queryable<T>(this);

        public int ExecuteCommand(string sql, params SQLiteParameter[] pars)
        {
            using (var command = Command(sql, (pars ?? new SQLiteParameter[0]).Select(p => new SqliteParameter(p.ParameterName, p.Value))))
                return command.ExecuteNonQuery();
        }

        /// <summary>Inserts the row; with isIdentity the ID column is left to the database. Returns the new row id.</summary>
        public object Insert<T>(T row, bool isIdentity = true)
        {
            var columns = Columns(typeof(T)).Where(p => !(isIdentity && p.Name == "ID")).ToList();
            var sql = $"INSERT INTO {typeof(T).Name} ({string.Join(",", columns.Select(c => c.Name))}) VALUES ({string.Join(",", columns.Select(c => "@" + c.Name))})";
            using (var command = Command(sql, columns.Select(c => new SqliteParameter("@" + c.Name, ToDb(c.GetValue(row))))))
                command.ExecuteNonQuery();
            using (var command = Command("SELECT last_insert_rowid()", Enumerable.Empty<SqliteParameter>()))
                return command.ExecuteScalar();
        }

        /// <summary>Updates the row with the same ID; false when there is none.</summary>
        public bool Update<T>(T row)
        {
            var columns = Columns(typeof(T)).ToList();
            var sql = $"UPDATE {typeof(T).Name} SET {string.Join(",", columns.Where(c => c.Name != "ID").Select(c => c.Name + "=@" + c.Name))} WHERE ID=@ID";
            using (var command = Command(sql, columns.Select(c => new SqliteParameter("@" + c.Name, ToDb(c.GetValue(row))))))
                return command.ExecuteNonQuery() > 0;
        }

        public bool Delete<T>(T row)
        {
            using (var command = Command($"DELETE FROM {typeof(T).Name} WHERE ID=@ID", new[] { new SqliteParameter("@ID", typeof(T).GetProperty("ID").GetValue(row)) }))
                return command.ExecuteNonQuery() > 0;
        }

        public bool Delete<T>(Expression<Func<T, bool>> where) where T : new()
        {
            var rows = Queryable<T>().Where(where).ToList();
            foreach (var row in rows) Delete(row);
            return rows.Count > 0;
        }

        public void BeginTran() => transaction = connection.BeginTransaction();

        public void CommitTran()
        {
            transaction?.Commit();
            transaction = null;
        }

        public void RollbackTran()
        {
            transaction?.Rollback();
            transaction = null;
        }

        public void Dispose() => connection.Dispose();

        internal List<T> ReadAll<T>() where T : new()
        {
            var rows = new List<T>();
            var properties = typeof(T).GetProperties().Where(p => p.CanWrite).ToDictionary(p => p.Name, StringComparer.OrdinalIgnoreCase);
            using (var command = Command("SELECT * FROM " + typeof(T).Name, Enumerable.Empty<SqliteParameter>()))
            using (var reader = command.ExecuteReader())
                while (reader.Read())
                {
                    var row = new T();
                    for (int i = 0; i < reader.FieldCount; i++)
                    {
                        if (!properties.TryGetValue(reader.GetName(i), out var p))
                        {
                            if (IsIgnoreErrorColumns) continue;
                            throw new InvalidOperationException($"{typeof(T).Name} has no property {reader.GetName(i)}");
                        }
                        p.SetValue(row, FromDb(reader.GetValue(i), p.PropertyType));
                    }
                    rows.Add(row);
                }
            return rows;
        }

        SqliteCommand Command(string sql, IEnumerable<SqliteParameter> parameters)
        {
            var command = new SqliteCommand(sql, connection, transaction);
            foreach (var p in parameters) command.Parameters.Add(p);
            return command;
        }

        IEnumerable<PropertyInfo> Columns(Type type)
        {
            var names = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            using (var command = Command($"PRAGMA table_info({type.Name})", Enumerable.Empty<SqliteParameter>()))
            using (var reader = command.ExecuteReader())
                while (reader.Read()) names.Add(reader.GetString(1));
            return type.GetProperties().Where(p => p.CanRead && names.Contains(p.Name));
        }

        static object ToDb(object value) => value is Enum e ? Convert.ToInt32(e) : value is DateTime d ? d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) : value ?? DBNull.Value;

        static object FromDb(object value, Type type)
        {
            if (value == null || value is DBNull) return type.IsValueType ? Activator.CreateInstance(type) : null;
            var target = Nullable.GetUnderlyingType(type) ?? type;
            if (target.IsEnum) return Enum.ToObject(target, Convert.ToInt64(value));
            if (target == typeof(DateTime)) return value is DateTime d ? d : DateTime.Parse(Convert.ToString(value), CultureInfo.InvariantCulture);
            if (target == typeof(bool)) return value is bool b ? b : Convert.ToInt64(value) != 0;
            return Convert.ChangeType(value, target, CultureInfo.InvariantCulture);
        }
    }

    public class Queryable<T> where T : new()
    {
        readonly SqlSugarClient client;
        readonly List<Func<T, bool>> filters = new List<Func<T, bool>>();

        internal Queryable(SqlSugarClient client) { this.client = client; }

        public Queryable<T> Where(Expression<Func<T, bool>> expression)
        {
            filters.Add(expression.Compile());
            return this;
        }

        public List<T> ToList() => client.ReadAll<T>().Where(r => filters.All(f => f(r))).ToList();

        public T Single() => ToList().Single();
    }
}
