/*
 * Builds every statement from Db's column lists, so the position of each value in a params array
 * decides which column it fills.
 */
using System;
using System.Data;
using System.Linq;

namespace TlogmData
{
    /// <summary>
    /// A user row joined with its membership row; writes touch both in one transaction and return
    /// null on success, the error text on failure.
    /// </summary>
    public class UsersMergeData
    {
        /// <summary>
        /// Memberships' columns are named one by one rather than with m.*, so the result has a
        /// single UserId, the one from Users. The inner join leaves out users without a membership
        /// row.
        /// </summary>
        private static readonly String Select = "SELECT u.*, " + String.Join(", ", Db.MembershipColumns) + " FROM Users u JOIN Memberships m ON m.UserId = u.UserId";

        public String ErrorMessage = "";

        public UsersMergeCollection GetAll()
        {
            UsersMergeCollection rows = new UsersMergeCollection();
            foreach (DataRow dr in Db.Query(Select).Rows)
                rows.Add(Db.Fill<UsersMerge>(dr));
            return rows;
        }

        public UsersMerge GetRowById(object UserId)
        {
            return GetRow(" WHERE u.UserId = @p0", UserId);
        }

        public UsersMerge GetRowByUserName(object UserName)
        {
            return GetRow(" WHERE u.UserName = @p0", UserName);
        }

        /// <summary>
        /// Returns null both when no row matches and when the query fails; only a failure writes
        /// ErrorMessage.
        /// </summary>
        private UsersMerge GetRow(String where, object value)
        {
            try
            {
                DataTable dt = Db.Query(Select + where, value);
                return dt.Rows.Count > 0 ? Db.Fill<UsersMerge>(dt.Rows[0]) : null;
            }
            catch (Exception ex)
            {
                ErrorMessage = ex.Message;
                return null;
            }
        }

        /// <param name="values">The values of Db.UserColumns, then those of Db.MembershipColumns; keyed by UserName.</param>
        public String Update(params object[] values)
        {
            // Example: 7 user values followed by 20 membership values. The first 7 update Users,
            // and the Memberships statement gets the user name as @p0 and the other 20 as @p1 to
            // @p20. Its key condition finds the UserId through Users.
            object[] user = values.Take(Db.UserColumns.Length).ToArray();
            return Db.Execute(Db.Update("Users", Db.UserColumns, user),
                Db.Update("Memberships", Db.Join("UserName", Db.MembershipColumns), Db.Join(user[0], values.Skip(user.Length).ToArray()),
                    "UserId = (SELECT UserId FROM Users WHERE UserName = @p0)"));
        }

        public String Insert(params object[] values)
        {
            // One new GUID keys both rows, and Users is inserted before Memberships in the same
            // transaction.
            object UserId = Guid.NewGuid().ToString();
            return Db.Execute(Db.Insert("Users", Db.Join("UserId", Db.UserColumns), Db.Join(UserId, values.Take(Db.UserColumns.Length).ToArray())),
                Db.Insert("Memberships", Db.Join("UserId", Db.MembershipColumns), Db.Join(UserId, values.Skip(Db.UserColumns.Length).ToArray())));
        }

        public String Delete(object UserId)
        {
            // The membership row is deleted first, before the Users row it shares the UserId with.
            return Db.Execute(Tuple.Create("DELETE FROM Memberships WHERE UserId = @p0", new[] { UserId }),
                Tuple.Create("DELETE FROM Users WHERE UserId = @p0", new[] { UserId }));
        }
    }
}
