using System;
using System.Data;

namespace TlogmData
{
    /// <summary>
    /// Table Memberships, keyed by UserId. Writes return null on success, the error text on failure.
    /// </summary>
    public class MembershipsData
    {
        public MembershipsCollection GetAll()
        {
            MembershipsCollection rows = new MembershipsCollection();
            foreach (DataRow dr in Db.Query("SELECT * FROM Memberships").Rows)
                rows.Add(Db.Fill<Memberships>(dr));
            return rows;
        }

        public Memberships GetRowById(object UserId)
        {
            DataTable dt = Db.Query("SELECT * FROM Memberships WHERE UserId = @p0", UserId);
            return dt.Rows.Count > 0 ? Db.Fill<Memberships>(dt.Rows[0]) : null;
        }

        /// <param name="values">UserId, then the values of Db.MembershipColumns, in that order.</param>
        public String Update(params object[] values)
        {
            return Db.Execute(Db.Update("Memberships", Db.Join("UserId", Db.MembershipColumns), values));
        }

        public String Insert(params object[] values)
        {
            return Db.Execute(Db.Insert("Memberships", Db.Join("UserId", Db.MembershipColumns), values));
        }

        public String Delete(object UserId)
        {
            return Db.Execute(Tuple.Create("DELETE FROM Memberships WHERE UserId = @p0", new[] { UserId }));
        }
    }
}
