using System;

namespace TlogmBizLogic
{
    #region Tabella CntConnectionManager
    /// <summary>
    /// Classe di gestione delle connessioni ai Database.
    /// Fornisce il test di connessione tramite stringa di connessione.
    /// </summary>
    public class CntConnectionDbaseManager
    {
        /// <summary>
        /// Verifica la correttezza della connessione a un determinato database tramite stringa di connessione.
        /// </summary>
        /// <param name="ConnectionString">Stringa di Connessione de utilizzare per la connessione</param>
        /// <returns>True se la connessione è corretta, False se la connessione fallisce</returns>
        public Boolean CntStringConnectionOk(String ConnectionString)
        {
            // Each check uses a new CntConnection, so calls share no state. The boolean result is
            // passed through unchanged.
            CntConnection cntConn = new CntConnection();
            return cntConn.CntStringConnectionOk(ConnectionString);
        }
    }
    #endregion

}
