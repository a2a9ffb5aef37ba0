/*
 * Checks how Parameters creates, persists and migrates its XML file in the temporary config folder
 * set up by Settings. Each test starts with no file, then either lets the first read write the
 * defaults or writes an older file by hand and reads it through a fresh instance.
 */
using System.Data;
using System.IO;
using Xunit;

public class ParametersTests
{
    public ParametersTests()
    {
        // Runs before every test so no test sees another's file; deleting a file that is absent
        // raises no error.
        File.Delete(Settings.ParametersFile);
    }

    [Fact]
    public void FirstRead_CreatesTheFileWithTheDefaults()
    {
        Parameters options = new Parameters();
        Assert.False(options.MultiUser);
        Assert.Equal("admin", options.LastUser);
        Assert.Equal(200, options.TimeoutRS232);
        Assert.True(File.Exists(Settings.ParametersFile));
    }

    [Fact]
    public void ValueSet_ReadsBackFromANewInstance()
    {
        Parameters options = new Parameters();
        Assert.Equal("admin", options.LastUser);
        options.LastUser = "mario";
        options.MultiUser = true;
        // Fresh instances read from disk, so this shows each setter writes the file at once.
        Assert.Equal("mario", new Parameters().LastUser);
        Assert.True(new Parameters().MultiUser);
    }

    [Fact]
    public void OldFile_SmsTimeoutBecomesSmsReadingsNumber()
    {
        DataTable dt = Settings.Table("Parameters", "SmsTimeout");
        dt.Rows.Add("7");
        dt.WriteXml(Settings.ParametersFile, XmlWriteMode.WriteSchema);

        Assert.Equal(7, new Parameters().SmsReadingsNumber);
        dt = new DataTable();
        dt.ReadXml(Settings.ParametersFile);
        Assert.False(dt.Columns.Contains("SmsTimeout"));
    }

    [Fact]
    public void TimeoutRS232Under200_IsRaisedTo200_AndAMissingColumnIsAdded()
    {
        DataTable dt = Settings.Table("Parameters", "TimeoutRS232");
        dt.Rows.Add("50");
        dt.WriteXml(Settings.ParametersFile, XmlWriteMode.WriteSchema);

        Assert.Equal(200, new Parameters().TimeoutRS232);
        dt = new DataTable();
        dt.ReadXml(Settings.ParametersFile);
        // Columns from Settings.Table are untyped strings, so the stored values are compared as
        // text.
        Assert.Equal("200", dt.Rows[0]["TimeoutRS232"]);
        Assert.Equal("1", dt.Rows[0]["LanguageID"]);
    }
}
