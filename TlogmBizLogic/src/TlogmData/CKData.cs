/*
 * Reads and stores encryption keys in CryptKeys. GetKey returns the CryptKey of the row with the
 * highest Id, or returns null and sets ErrorMessage when the table is empty or the query fails.
 * InsertKey adds a row and returns null or the error text.
 */
using System;
using System.Data;

namespace TlogmData
{
    /// <summary>
    /// The encryption key in table CryptKeys; the newest row is the key in use.
    /// </summary>
    public class CKData
    {
        public String ErrorMessage = "";

        public String GetKey()
        {
            try
            {
                DataTable dt = Db.Query("SELECT CryptKey FROM CryptKeys ORDER BY Id DESC LIMIT 1");
                if (dt.Rows.Count > 0)
                    return Convert.ToString(dt.Rows[0][0]);
                ErrorMessage = "Chiave crittografica non trovata";
            }
            catch (Exception ex)
            {
                ErrorMessage = ex.Message;
            }
            return null;
        }

        public String InsertKey(String CryptKey)
        {
            return Db.Execute(Db.Insert("CryptKeys", new[] { "CryptKey" }, new object[] { CryptKey }));
        }
    }
}
