using System;
using System.Data;
using System.IO;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// The settings files in a temporary config folder, found with the same expressions the program uses.
/// </summary>
static class Settings
{
    public const string TestDatabase = "Data Source=localhost;Initial Catalog=tlogm_test;User ID=tlogm;Password=tlogm";

    public static string Folder
    {
        get
        {
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "TLogm.Tests")).FullName);
            string folder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\ECVCON_Configurator";
            Directory.CreateDirectory(folder);
            return folder;
        }
    }

    public static string ParametersFile { get { return Folder + "\\Parameters.xml"; } }

    /// <summary>Fresh default Parameters.xml, pointed at the test database.</summary>
    public static void Reset()
    {
        File.Delete(ParametersFile);
        Parameters options = new Parameters();
        if (options.SqlConnection != TestDatabase) // the first read creates the file
            options.SqlConnection = TestDatabase;
    }

    /// <summary>ECVCON_Parameters.xml with these rows: the logger's, then the modem's.</summary>
    public static TlogmParameters WriteLines(params string[][] rows)
    {
        DataTable dt = Table("ECVCON_Parameters", "ModemType", "Port", "BaudRate", "DataBit", "StopBit", "Parity", "TimeOut");
        foreach (string[] row in rows)
            dt.Rows.Add(row);
        dt.WriteXml(Folder + "\\ECVCON_Parameters.xml", XmlWriteMode.WriteSchema);
        return new TlogmParameters();
    }

    public static DataTable Table(string name, params string[] columns)
    {
        DataTable dt = new DataTable(name);
        foreach (string column in columns)
            dt.Columns.Add(column);
        return dt;
    }
}
