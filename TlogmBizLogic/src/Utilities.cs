/*
 * Translates messages through XML tables in the current directory, and encrypts or decrypts
 * strings with DES.
 */
using System;
using System.IO;
using System.Data;
using System.Security.Cryptography;
using System.Text;

public class Utilities
{
    /// <summary>
    /// tbl_Languages.xml maps an id in its first column to a name in its second; a row (2,
    /// "English") sends lookups to tbl_English.xml. The message comes back unchanged when no file
    /// or row matches, or when any step throws.
    /// </summary>
    public string textTranslate(string Message, int languageID)
    {
        DataTable dtLanguages = new DataTable();
        try
        {
            if (File.Exists("tbl_Languages.xml"))
            {
                dtLanguages.ReadXml("tbl_Languages.xml");
                foreach (DataRow dr in dtLanguages.Rows)
                {
                    if (languageID == Convert.ToInt32(dr[0]))
                    {
                        return sentenceTranslated("tbl_" + dr[1].ToString() + ".xml", Message);
                    }
                }
            }
        }
        catch
        {
        }
        return Message;
    }

    private string sentenceTranslated(String file, String message)
    {
        DataTable dtItalianLanguage = new DataTable();        
        if (File.Exists("tbl_Italiano.xml"))
        {
            dtItalianLanguage.ReadXml("tbl_Italiano.xml");
            // Looks the text up by its Italian Description. Single quotes are doubled because
            // DataTable.Select parses the text as a filter expression.
            DataRow[] drg = dtItalianLanguage.Select("Description = '" + (message ?? "").Replace("'", "''") + "'");
            if (drg.Length > 0)
            {
                return translated(drg[0], file);
            }
        }
        return message;
    }

    private string translated(DataRow dr, string file)
    {
        DataTable dtLanguage = new DataTable();
        if (File.Exists(file))
        {
            dtLanguage.ReadXml(file);
            foreach (DataRow dritem in dtLanguage.Rows)
            {
                // Rows are matched on the id in the first column; with no match, the Italian row's
                // second column is returned.
                if (Convert.ToInt32(dr[0]) == Convert.ToInt32(dritem[0])) return dritem[1].ToString();
            }
        }
        return dr[1].ToString();
    }

    public string EncryptString(string data, string sKey)
    {
        MemoryStream m = new MemoryStream();
        DESCryptoServiceProvider des = new DESCryptoServiceProvider();
        // DES takes an 8-byte key, so sKey must give 8 bytes or setting Key throws. Using the key
        // as IV makes the output depend only on data and key, which the login comparison relies
        // on.
        des.Key = Encoding.ASCII.GetBytes(sKey);
        des.IV = des.Key;
        CryptoStream c = new CryptoStream(m, des.CreateEncryptor(), CryptoStreamMode.Write);
        StreamWriter w = new StreamWriter(c);
        w.WriteLine(data);
        // Closing the writer flushes the final padded block before the buffer is read.
        w.Close();
        c.Close();
        return Convert.ToBase64String(m.ToArray());
    }

    public string DecryptString(string data, string sKey)
    {
        DESCryptoServiceProvider des = new DESCryptoServiceProvider();
        des.Key = Encoding.ASCII.GetBytes(sKey);
        des.IV = des.Key;
        MemoryStream m = new MemoryStream(Convert.FromBase64String(data));
        CryptoStream c = new CryptoStream(m, des.CreateDecryptor(), CryptoStreamMode.Read);
        StreamReader r = new StreamReader(c);
        // EncryptString ends the text with WriteLine's line break: drop that one, keep the rest.
        string msg = r.ReadToEnd();
        if (msg.EndsWith("\n")) msg = msg.Remove(msg.Length - (msg.EndsWith("\r\n") ? 2 : 1));
        r.Close();
        c.Close();
        m.Close();
        return msg;
    }
}
