/*
 * Static helpers shared by the data classes. Query and Execute each open their own connection from
 * the current Parameters.SqlConnection and close it when done. Insert and Update only build a SQL
 * text paired with its values, which Execute then runs, several in one transaction. Join prepends
 * a key column or value so callers can reuse the column lists, and Fill maps a result row onto an
 * object. The column arrays fix the order in which callers must pass values.
 */
using System;
using System.Data;
using MySqlConnector;

namespace TlogmData
{
    /// <summary>
    /// Shared access to the database named by Parameters.SqlConnection. Every value travels as a
    /// parameter @p0, @p1, ... in the order of the column list.
    /// </summary>
    internal static class Db
    {
        public static readonly string[] UserColumns = { "UserName", "LoweredUserName", "MobileAlias", "Surname", "Name", "IsAnonymous", "LastActivityDate" };

        public static readonly string[] MembershipColumns = { "Password", "PasswordFormat", "PasswordSalt", "Administrator", "MobilePIN", "Email", "LoweredEmail", "IsApproved", "IsLockedOut", "LastLockoutDate", "LastLoginDate", "LastPasswordChangedDate", "CreateDate", "PasswordQuestion", "PasswordAnswer", "FailedPasswordAttemptCount", "FailedPasswordAttemptWindowStart", "FailedPasswordAnswerAttemptCount", "FailedPasswordAnswerAttemptWindowStart", "Comment" };

        public static MySqlConnection Open()
        {
            // A new Parameters is read on every call, so a changed connection string takes effect
            // at the next query.
            MySqlConnection conn = new MySqlConnection(new Parameters().SqlConnection);
            conn.Open();
            return conn;
        }

        public static MySqlCommand Command(MySqlConnection conn, string sql, object[] values)
        {
            MySqlCommand cmd = new MySqlCommand(sql, conn);
            // Value i is bound to @p followed by i, and a null value becomes DBNull.Value so it
            // binds as SQL NULL.
            for (int i = 0; i < values.Length; i++)
                cmd.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
            return cmd;
        }

        public static DataTable Query(string sql, params object[] values)
        {
            using (MySqlConnection conn = Open())
            {
                DataTable dt = new DataTable();
                using (MySqlDataReader reader = Command(conn, sql, values).ExecuteReader())
                    dt.Load(reader);
                return dt;
            }
        }

        /// <summary>
        /// Runs the statements in one transaction. Returns null on success, the error text on failure.
        /// </summary>
        public static string Execute(params Tuple<string, object[]>[] statements)
        {
            try
            {
                // If any statement throws, Commit is never reached and disposing the transaction
                // rolls all of them back; the error text is returned instead of thrown.
                using (MySqlConnection conn = Open())
                using (MySqlTransaction tr = conn.BeginTransaction())
                {
                    foreach (Tuple<string, object[]> statement in statements)
                    {
                        MySqlCommand cmd = Command(conn, statement.Item1, statement.Item2);
                        cmd.Transaction = tr;
                        cmd.ExecuteNonQuery();
                    }
                    tr.Commit();
                }
                return null;
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        public static Tuple<string, object[]> Insert(string table, string[] columns, object[] values)
        {
            string[] names = new string[columns.Length];
            for (int i = 0; i < columns.Length; i++)
                names[i] = "@p" + i;
            // For example, Insert("CryptKeys", {"CryptKey"}, {k}) yields "INSERT INTO CryptKeys
            // (CryptKey) VALUES (@p0)" with k bound as @p0.
            return Tuple.Create("INSERT INTO " + table + " (" + string.Join(", ", columns) + ") VALUES (" + string.Join(", ", names) + ")", values);
        }

        /// <summary>
        /// Sets every column but the first, keyed by the first unless another condition on @p0 is given.
        /// </summary>
        public static Tuple<string, object[]> Update(string table, string[] columns, object[] values, string key = null)
        {
            string[] sets = new string[columns.Length - 1];
            for (int i = 1; i < columns.Length; i++)
                sets[i - 1] = columns[i] + " = @p" + i;
            // Example: with Db.UserColumns this gives "UPDATE Users SET LoweredUserName = @p1,
            // ..., LastActivityDate = @p6 WHERE UserName = @p0", so values must start with the
            // key.
            return Tuple.Create("UPDATE " + table + " SET " + string.Join(", ", sets) + " WHERE " + (key ?? columns[0] + " = @p0"), values);
        }

        /// <summary>
        /// Returns a new array with first at index 0 followed by the columns; the input array is
        /// left unchanged.
        /// </summary>
        public static string[] Join(string first, string[] columns)
        {
            string[] all = new string[columns.Length + 1];
            all[0] = first;
            columns.CopyTo(all, 1);
            return all;
        }

        public static object[] Join(object first, object[] values)
        {
            object[] all = new object[values.Length + 1];
            all[0] = first;
            values.CopyTo(all, 1);
            return all;
        }

        /// <summary>
        /// Copies each column of the row into the property of the same name; a database null becomes null.
        /// </summary>
        public static T Fill<T>(DataRow dr) where T : new()
        {
            T row = new T();
            foreach (DataColumn column in dr.Table.Columns)
            {
                // Result columns with no matching property are skipped.
                System.Reflection.PropertyInfo property = typeof(T).GetProperty(column.ColumnName);
                if (property != null)
                    property.SetValue(row, dr.IsNull(column) ? null : dr[column], null);
            }
            return row;
        }
    }
}
