using System;
using System.Data;

namespace TlogmData
{
    /// <summary>
    /// Table Users. Update is keyed by UserName; Insert gives the row a new UserId.
    /// Writes return null on success, the error text on failure.
    /// </summary>
    public class UsersData
    {
        public UsersCollection GetAll()
        {
            UsersCollection rows = new UsersCollection();
            foreach (DataRow dr in Db.Query("SELECT * FROM Users").Rows)
                rows.Add(Db.Fill<Users>(dr));
            return rows;
        }

        /// <param name="values">The values of Db.UserColumns, in that order.</param>
        public String Update(params object[] values)
        {
            return Db.Execute(Db.Update("Users", Db.UserColumns, values));
        }

        public String Insert(params object[] values)
        {
            return Db.Execute(Db.Insert("Users", Db.Join("UserId", Db.UserColumns), Db.Join(Guid.NewGuid().ToString(), values)));
        }

        public String Delete(object UserId)
        {
            return Db.Execute(Tuple.Create("DELETE FROM Users WHERE UserId = @p0", new[] { UserId }));
        }
    }
}
