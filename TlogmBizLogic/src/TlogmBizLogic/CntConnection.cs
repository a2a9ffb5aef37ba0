using System;
using MySqlConnector;

namespace TlogmBizLogic
{
    /// <summary>
    /// Test di connessione al database tramite stringa di connessione.
    /// </summary>
    public class CntConnection
    {
        public Boolean CntStringConnectionOk(String ConnectionString)
        {
            try
            {
                using (MySqlConnection conn = new MySqlConnection(ConnectionString))
                    conn.Open();
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
