/*
 * Tests two Utilities features: translating a sentence between language tables read from XML in
 * the current directory, and an encrypt and decrypt round trip with a key.
 */
using System;
using System.Data;
using System.IO;
using Xunit;

public class UtilitiesTests
{
    [Fact]
    public void TextTranslate_KnownSentenceTranslated_UnknownReturnedAsItIs()
    {
        string workingFolder = Environment.CurrentDirectory;
        // textTranslate looks for its tbl_*.xml files in the working directory. The test switches
        // to a temporary folder and restores the old one in finally, even when an assertion fails.
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "TLogm.Tests.Languages")).FullName;
        try
        {
            DataTable languages = Settings.Table("tbl_Languages", "ID", "Language");
            languages.Rows.Add("1", "Italiano");
            languages.Rows.Add("2", "English");
            languages.WriteXml("tbl_Languages.xml", XmlWriteMode.WriteSchema);
            DataTable italian = Settings.Table("tbl_Italiano", "ID", "Description");
            italian.Rows.Add("7", "Ottimo");
            italian.WriteXml("tbl_Italiano.xml", XmlWriteMode.WriteSchema);
            DataTable english = Settings.Table("tbl_English", "ID", "Description");
            english.Rows.Add("7", "Excellent");
            english.WriteXml("tbl_English.xml", XmlWriteMode.WriteSchema);

            Utilities cu = new Utilities();
            // Expected: "Ottimo" has ID 7, and language 2 names tbl_English, whose ID 7 is
            // "Excellent". "Buono" is in no table, so it comes back unchanged.
            Assert.Equal("Excellent", cu.textTranslate("Ottimo", 2));
            Assert.Equal("Ottimo", cu.textTranslate("Ottimo", 1));
            Assert.Equal("Buono", cu.textTranslate("Buono", 2));
        }
        finally
        {
            Environment.CurrentDirectory = workingFolder;
        }
    }

    [Fact]
    public void EncryptThenDecrypt_GivesTheTextBack()
    {
        Utilities cu = new Utilities();
        string secret = cu.EncryptString("password", "K3y!2026");
        Assert.NotEqual("password", secret);
        Assert.Equal("password", cu.DecryptString(secret, "K3y!2026"));
        // The CR LF inside the text must survive the round trip.
        Assert.Equal("line 1\r\nline 2", cu.DecryptString(cu.EncryptString("line 1\r\nline 2", "K3y!2026"), "K3y!2026"));
    }
}
