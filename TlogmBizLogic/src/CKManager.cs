using System;
using TlogmData;

/// <summary>
/// Thin wrapper over CKData for the encryption key.
/// </summary>
public class CKManager
{
    private String vErrorMessage = "";
    public String ErrorMessage
    {
        get { return vErrorMessage; }
        set { vErrorMessage = value; }
    }
    /// <summary>
    /// Recupera la chiave crittografica di Tlogm
    /// </summary>
    /// <returns>La chiave letta dal database sotto forma di stringa.</returns>
    public String GetKey()
    {
        CKData cKData = new CKData();
        // The message is copied from CKData after the read, so a caller should check ErrorMessage
        // as well as the returned key.
        string strCrypt = cKData.GetKey();
        this.vErrorMessage = cKData.ErrorMessage;
        return strCrypt;
    }
    /// <summary>
    /// Consente l'inserimento di una nuova chiave di criptaggio.
    /// </summary>
    /// <param name="CryptKey">Chiave di criptaggio sotto forma di stringa</param>
    /// <returns>Restituisce null se è andato tutto bene, la stringa dell'errore in caso di errore.</returns>
    public String InsertKey(string CryptKey)
    {
        CKData cKData = new CKData();
        // The success or error result comes back as the return value, and ErrorMessage is not
        // updated.
        return cKData.InsertKey(CryptKey);
    }
}
