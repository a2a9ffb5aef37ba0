/*
 * Loads serial-port settings for two devices from ECVCON_Parameters.xml in the application-data
 * folder, once, in the constructor, and is read-only afterwards. Row 0 supplies the Tlogm link and
 * row 1 the modem link. If the folder, the file or a row is missing, the matching fields keep
 * their initial values. Stop bit, parity and modem type arrive as text and are mapped to enums,
 * with unrecognised text falling back to each enum's first member. Nothing here creates or writes
 * the file.
 */
using System;
using System.Data;
using System.IO;

public class TlogmParameters
{
    public enum ModemTP { TlogM, DigicomPocketMicro, Wavecom, DigicomUsbWaveGprsM };
    public enum DataParity { Parity_None, Parity_Odd, Parity_Even, Parity_Mark };
    /// <summary>
    /// The members carry the numbers 1 and 2 explicitly, so a cast to int gives the stop-bit count.
    /// </summary>
    public enum DataStopBit { StopBit_1 = 1, StopBit_2 = 2 };

    private String DirApp = "";

    /// <summary>
    /// These stay empty until loaded, while the timeouts start at "1500" instead.
    /// </summary>
    private String vTlogmBaudRate = "";
    private String vTlogmDataBit = "";
    private String vTlogmPort = "";
    
    private DataStopBit vTlogmStopBit = DataStopBit.StopBit_1;
    private DataParity vTlogmParity = DataParity.Parity_None;
    private String vTlogmTimeout = "1500";

    private ModemTP vModemType = ModemTP.TlogM;
    private String vModemBaudRate = "";
    private String vModemDataBit = "";
    private String vModemPort = "";

    private DataStopBit vModemStopBit = DataStopBit.StopBit_1;    
    private DataParity vModemParity = DataParity.Parity_None;
    private String vModemTimeout = "1500";


    public TlogmParameters()
    {
        GetParameters();
    }

    /// <summary>
    /// Each row used must contain BaudRate, DataBit, Port, TimeOut, StopBit and Parity, and row 1
    /// also ModemType. Otherwise the column indexer throws out of the constructor.
    /// </summary>
    private void GetParameters()
    {
        DataTable dt = new DataTable();
        DirApp = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
        if (Directory.Exists(DirApp + "\\ECVCON_Configurator"))
        {
            if (File.Exists(DirApp + "\\ECVCON_Configurator\\ECVCON_Parameters.xml"))
            {
                dt.ReadXml(DirApp + "\\ECVCON_Configurator\\ECVCON_Parameters.xml");
                if (dt.Rows.Count > 0)
                {
                    DataRow dr = dt.Rows[0];
                    vTlogmBaudRate = Convert.ToString(dr["BaudRate"]);
                    vTlogmDataBit = Convert.ToString(dr["DataBit"]);
                    // Only the port number is kept: "COM3" gives "3".
                    vTlogmPort = Convert.ToString(dr["Port"]).Replace("COM", "").Trim();
                    vTlogmTimeout = Convert.ToString(dr["TimeOut"]);
                    vTlogmStopBit = GetDataStopBit(Convert.ToString(dr["StopBit"]));
                    vTlogmParity = GetDataParity(Convert.ToString(dr["Parity"]));
                }
                // Modem settings need a second row. With just one row, the modem fields stay at
                // their defaults.
                if (dt.Rows.Count > 1)
                {
                    DataRow dr = dt.Rows[1];
                    vModemType = GetModemType(Convert.ToString(dr["ModemType"]));
                    vModemBaudRate = Convert.ToString(dr["BaudRate"]);
                    vModemDataBit = Convert.ToString(dr["DataBit"]);
                    vModemPort = Convert.ToString(dr["Port"]).Replace("COM", "").Trim();
                    vModemTimeout = Convert.ToString(dr["TimeOut"]);
                    vModemStopBit = GetDataStopBit(Convert.ToString(dr["StopBit"]));
                    vModemParity = GetDataParity(Convert.ToString(dr["Parity"]));
                }                
            }
        }
    }

    /// <summary>
    /// Matches exactly "1" or "2"; anything else, including an empty string, yields StopBit_1.
    /// </summary>
    private DataStopBit GetDataStopBit(String StopBit)
    {
        switch (StopBit)
        {
            case "1": return DataStopBit.StopBit_1;
            case "2": return DataStopBit.StopBit_2;
        }
        return DataStopBit.StopBit_1;
    }
    /// <summary>
    /// Needs an exact, case-sensitive match of the enum member name, so "wavecom" falls back to
    /// TlogM.
    /// </summary>
    private ModemTP GetModemType(String Modem)
    {
        switch (Modem)
        {
            case "TlogM": return ModemTP.TlogM;
            case "DigicomPocketMicro": return ModemTP.DigicomPocketMicro;
            case "Wavecom": return ModemTP.Wavecom;
            case "DigicomUsbWaveGprsM": return ModemTP.DigicomUsbWaveGprsM;
        }
        return ModemTP.TlogM;
    }
    /// <summary>
    /// Needs an exact, case-sensitive match, so "odd" or an empty string gives Parity_None. No text
    /// maps to a Space parity.
    /// </summary>
    private DataParity GetDataParity(String Parity)
    {
        switch (Parity)
        {
            case "None": return DataParity.Parity_None;
            case "Odd": return DataParity.Parity_Odd;
            case "Even": return DataParity.Parity_Even;
            case "Mark": return DataParity.Parity_Mark;
        }
        return DataParity.Parity_None;
    }

    public ModemTP ModemType
    { get { return vModemType; } }

    public String ModemBaudRate
    { get { return vModemBaudRate; } }

    public String ModemDataBit
    { get { return vModemDataBit; } }

    public String ModemPort
    { get { return vModemPort; } }

    public DataStopBit ModemStopBit
    { get { return vModemStopBit; } }

    public DataParity ModemParity
    { get { return vModemParity; } }

    public String ModemTimeout
    { get { return vModemTimeout; } }

    public String TlogmBaudRate
    { get { return vTlogmBaudRate; } }

    public String TlogmDataBit
    { get { return vTlogmDataBit; } }

    public String TlogmPort
    { get { return vTlogmPort; } }

    public DataStopBit TlogmStopBit
    { get { return vTlogmStopBit; } }

    public DataParity TlogmParity
    { get { return vTlogmParity; } }

    public String TlogmTimeout
    { get { return vTlogmTimeout; } }
}
