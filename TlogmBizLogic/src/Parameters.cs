/*
 * Keeps eight application settings in a one-row XML table under the user's application-data folder
 * and mirrors them in private fields. Every property getter calls GetParameters, which creates the
 * folder and a default file when they are absent, migrates an old SmsTimeout column, and reloads
 * all fields from row 0. Every setter updates its field, and then SetParameters rewrites just that
 * column. A column missing from the file is detected by the exception its read raises; AddCol then
 * adds it and fills it from the current field. Getters and setters go to disk on every call, with
 * nothing cached between calls.
 */
using System;
using System.IO;
using System.Data;
using System.Data.SqlClient;

public class Parameters
{
    /// <summary>
    /// These are the values used until the file is read. They equal the row CreateParametersFileXML
    /// writes, and AddCol copies them into any column the file lacks. A value in the file that
    /// cannot be converted leaves its field as it was.
    /// </summary>
    private bool vMultiUser = false;
    private string vLastUser = "admin";
    private string vSqlConnection = "Data Source=PC-USER\\SQLEXPRESS;Initial Catalog=Tlogm;Persist Security Info=True;User ID=sa";

    private int vSmsReadingsNumber = 5;
    /// <summary>
    /// GetParameters sets this folder path, or SetParameters sets it when a setter runs first.
    /// CreateParametersFileXML and AddCol build the file path from it, so it must be set before
    /// they run.
    /// </summary>
    private String DirApp = "";

    private int vLanguageID = 1;

    private int vTimeoutRS232 = 200;
    private int vTimeoutSMS = 2000;
    private int vTimeoutGSM = 2000;

    /// <summary>
    /// Getters re-read the whole file on each call, so edits made to the file outside this object
    /// are picked up. Setters change the field first because SetParameters takes the value to save
    /// from the field.
    /// </summary>
    public bool MultiUser
    {
        get
        {
            GetParameters();
            return vMultiUser;
        }
        set
        {
            vMultiUser = value;
            SetParameters("MultiUser");
        }
    }

    public String LastUser
    {
        get
        {
            GetParameters();
            return vLastUser;
        }
        set
        {
            vLastUser = value;
            SetParameters("LastUser");
        }
    }

    public String SqlConnection
    {
        get
        {
            GetParameters();
            return vSqlConnection;
        }
        set
        {
            vSqlConnection = value;
            SetParameters("SqlConnection");
        }
    }

    public int SmsReadingsNumber
    {
        get
        {
            GetParameters();
            return vSmsReadingsNumber;
        }
        set
        {
            vSmsReadingsNumber = value;
            SetParameters("SmsReadingsNumber");
        }
    }

    public int LanguageID
    {
        get
        {
            GetParameters();
            return vLanguageID;
        }
        set
        {
            vLanguageID = value;
            SetParameters("LanguageID");
        }
    }

    /// <summary>
    /// The three timeouts have no setters, so the file is the only way to change them. The RS232
    /// getter raises a stored value below 200 to 200 and writes that back to the file.
    /// </summary>
    public int TimeoutRS232
    {
        get
        {
            GetParameters();
            return vTimeoutRS232;
        }
    }
    
    public int TimeoutSMS
    {
        get
        {
            GetParameters();
            return vTimeoutSMS;
        }
    }
    
    public int TimeoutGSM
    {
        get
        {
            GetParameters();
            return vTimeoutGSM;
        }
    }

    private void GetParameters()
    {        
        // This is recomputed on every call, so DirApp is always set before CreateParametersFileXML
        // and AddCol build paths from it.
        DirApp = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
        if (!Directory.Exists(DirApp + "\\ECVCON_Configurator"))
            Directory.CreateDirectory(DirApp + "\\ECVCON_Configurator");

        if (!File.Exists(DirApp + "\\ECVCON_Configurator\\Parameters.xml"))
            CreateParametersFileXML();

        // There is one pass per setting, and index i matches both the switch cases here and the
        // AddCol cases 0 to 7. The file is reloaded on each pass because an earlier pass may have
        // rewritten it through the migration, the RS232 floor or AddCol.
        for (int i = 0; i < 8; i++)
        {
            DataTable dtConfig = new DataTable();
            dtConfig.ReadXml(DirApp + "\\ECVCON_Configurator\\Parameters.xml");
            // A table with no rows skips the pass, leaving the field at its current value.
            if (dtConfig.Rows.Count > 0)
            {
                // This migrates an old column. When SmsTimeout sits beside SmsReadingsNumber, the
                // old column is dropped and the file saved. When SmsTimeout is alone, it is
                // renamed so its value becomes SmsReadingsNumber. After the save, the next pass
                // reloads a table without SmsTimeout, so the migration does not repeat.
                if (dtConfig.Columns.Contains("SmsTimeout") && dtConfig.Columns.Contains("SmsReadingsNumber"))
                {
                    dtConfig.Columns.Remove("SmsTimeout");
                    dtConfig.WriteXml(DirApp + "\\ECVCON_Configurator\\Parameters.xml", XmlWriteMode.WriteSchema);
                }
                if (dtConfig.Columns.Contains("SmsTimeout"))
                {
                    dtConfig.Columns["SmsTimeout"].ColumnName = "SmsReadingsNumber";
                    dtConfig.WriteXml(DirApp + "\\ECVCON_Configurator\\Parameters.xml", XmlWriteMode.WriteSchema);
                }
                DataRow dr = dtConfig.Rows[0];
                // Reading a column the file does not have throws, and so does converting a value
                // of the wrong form; both end up in the catch.
                try
                {
                    switch (i)
                    {
                        case 0:
                            vMultiUser = Convert.ToBoolean(dr["MultiUser"]);
                            break;
                        case 1:
                            vLastUser = Convert.ToString(dr["LastUser"]);
                            break;
                        case 2:
                            vSqlConnection = Convert.ToString(dr["SqlConnection"]);
                            break;
                        case 3:
                            vSmsReadingsNumber = Convert.ToInt32(dr["SmsReadingsNumber"]);
                            break;
                        case 4:
                            vLanguageID = Convert.ToInt32(dr["LanguageID"]);
                            break;
                        case 5:
                            // This sets a floor of 200 for the RS232 timeout. For a stored 150,
                            // the row is set to "200" and the file is saved. dr is the same row
                            // object, so the next line reads 200.
                            if (Convert.ToInt32(dr["TimeoutRS232"]) < 200)
                            {
                                dtConfig.Rows[0]["TimeoutRS232"] = "200";
                                dtConfig.WriteXml(DirApp + "\\ECVCON_Configurator\\Parameters.xml", XmlWriteMode.WriteSchema);
                            }
                            vTimeoutRS232 = Convert.ToInt32(dr["TimeoutRS232"]);
                            break;
                        case 6:
                            vTimeoutSMS = Convert.ToInt32(dr["TimeoutSMS"]);
                            break;
                        case 7:
                            vTimeoutGSM = Convert.ToInt32(dr["TimeoutGSM"]);
                            break;
                    }
                }
                catch
                {                    
                   // AddCol acts only when the column is absent. If the column exists but its
                   // value failed conversion, nothing is written and the field keeps its previous
                   // value, which is initially the default.
                   AddCol(i, dtConfig);
                }
            }
        }
    }

    /// <summary>
    /// Adds the column for setting index aggcol (the same numbering as the GetParameters loop) when
    /// dt lacks it, saves the table, then fills the new column with the current field value through
    /// SetParameters. The save has to come first because SetParameters reloads the file from disk
    /// and writes into the column it finds there. MultiUser gets a Boolean column and the rest get
    /// String, matching CreateParametersFileXML.
    /// </summary>
    private void AddCol(int aggcol, DataTable dt)
    {
        switch (aggcol)
        {
            case 0: if (!dt.Columns.Contains("MultiUser"))
                {
                    DataColumn column = new DataColumn();
                    column.ColumnName = "MultiUser";
                    column.DataType = System.Type.GetType("System.Boolean");
                    dt.Columns.Add(column);
                    dt.WriteXml(DirApp + "\\ECVCON_Configurator\\Parameters.xml", XmlWriteMode.WriteSchema);

                    SetParameters("MultiUser");
                };
                break;
            case 1: if (!dt.Columns.Contains("LastUser"))
                {
                    DataColumn column = new DataColumn();
                    column.ColumnName = "LastUser";
                    column.DataType = System.Type.GetType("System.String");
                    dt.Columns.Add(column);
                    dt.WriteXml(DirApp + "\\ECVCON_Configurator\\Parameters.xml", XmlWriteMode.WriteSchema);

                    SetParameters("LastUser");
                };
                break;
            case 2: if (!dt.Columns.Contains("SqlConnection"))
                {
                    DataColumn column = new DataColumn();
                    column.ColumnName = "SqlConnection";
                    column.DataType = System.Type.GetType("System.String");
                    dt.Columns.Add(column);
                    dt.WriteXml(DirApp + "\\ECVCON_Configurator\\Parameters.xml", XmlWriteMode.WriteSchema);

                    SetParameters("SqlConnection");
                };
                break;
            case 3: if (!dt.Columns.Contains("SmsReadingsNumber"))
                {
                    DataColumn column = new DataColumn();
                    column.ColumnName = "SmsReadingsNumber";
                    column.DataType = System.Type.GetType("System.String");
                    dt.Columns.Add(column);
                    dt.WriteXml(DirApp + "\\ECVCON_Configurator\\Parameters.xml", XmlWriteMode.WriteSchema);

                    SetParameters("SmsReadingsNumber");
                };
                break;
            case 4:if (!dt.Columns.Contains("LanguageID"))
                {
                    DataColumn column = new DataColumn();
                    column.ColumnName = "LanguageID";
                    column.DataType = System.Type.GetType("System.String");
                    dt.Columns.Add(column);
                    dt.WriteXml(DirApp + "\\ECVCON_Configurator\\Parameters.xml", XmlWriteMode.WriteSchema);

                    SetParameters("LanguageID");
                };
                break;
            case 5:if (!dt.Columns.Contains("TimeoutRS232"))
                {
                    DataColumn column = new DataColumn();
                    column.ColumnName = "TimeoutRS232";
                    column.DataType = System.Type.GetType("System.String");
                    dt.Columns.Add(column);
                    dt.WriteXml(DirApp + "\\ECVCON_Configurator\\Parameters.xml", XmlWriteMode.WriteSchema);

                    SetParameters("TimeoutRS232");
                };
                break;
            case 6:if (!dt.Columns.Contains("TimeoutSMS"))
                {
                    DataColumn column = new DataColumn();
                    column.ColumnName = "TimeoutSMS";
                    column.DataType = System.Type.GetType("System.String");
                    dt.Columns.Add(column);
                    dt.WriteXml(DirApp + "\\ECVCON_Configurator\\Parameters.xml", XmlWriteMode.WriteSchema);

                    SetParameters("TimeoutSMS");
                };
                break;
            case 7:if (!dt.Columns.Contains("TimeoutGSM"))
                {
                    DataColumn column = new DataColumn();
                    column.ColumnName = "TimeoutGSM";
                    column.DataType = System.Type.GetType("System.String");
                    dt.Columns.Add(column);
                    dt.WriteXml(DirApp + "\\ECVCON_Configurator\\Parameters.xml", XmlWriteMode.WriteSchema);

                    SetParameters("TimeoutGSM");
                };
                break;
        }
    }

    /// <summary>
    /// Rewrites one setting: it reloads the file, copies the named field into row 0 and saves the
    /// whole table. Numeric fields are stored as strings to fit their String columns, while
    /// MultiUser goes in as a bool. A name matching no case changes nothing, but the file is still
    /// rewritten. A table with no rows writes nothing.
    /// </summary>
    private void SetParameters(String ColumnName)
    {
        // DirApp is still empty when a setter runs before any getter on this instance.
        if (DirApp == "")
            DirApp = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
        if (!Directory.Exists(DirApp + "\\ECVCON_Configurator"))
            Directory.CreateDirectory(DirApp + "\\ECVCON_Configurator");

        // A missing file is recreated with defaults before the value is written, so the write
        // always finds row 0 in a new file.
        if (!File.Exists(DirApp + "\\ECVCON_Configurator\\Parameters.xml"))
            CreateParametersFileXML();

        DataTable dtConfig = new DataTable();
        dtConfig.ReadXml(DirApp + "\\ECVCON_Configurator\\Parameters.xml");
        if (dtConfig.Rows.Count > 0)
        {
            switch (ColumnName)
            {
                case "MultiUser": dtConfig.Rows[0]["MultiUser"] = vMultiUser; break;
                case "LastUser": dtConfig.Rows[0]["LastUser"] = vLastUser; break;
                case "SqlConnection": dtConfig.Rows[0]["SqlConnection"] = vSqlConnection; break;
                case "SmsReadingsNumber": dtConfig.Rows[0]["SmsReadingsNumber"] = vSmsReadingsNumber.ToString(); break;
                case "LanguageID": dtConfig.Rows[0]["LanguageID"] = vLanguageID.ToString(); break;
                case "TimeoutRS232": dtConfig.Rows[0]["TimeoutRS232"] = vTimeoutRS232.ToString(); break;
                case "TimeoutSMS": dtConfig.Rows[0]["TimeoutSMS"] = vTimeoutSMS.ToString(); break;
                case "TimeoutGSM": dtConfig.Rows[0]["TimeoutGSM"] = vTimeoutGSM.ToString(); break;
            }
            dtConfig.WriteXml(DirApp + "\\ECVCON_Configurator\\Parameters.xml", XmlWriteMode.WriteSchema);
        }
    }

    /// <summary>
    /// Writes a new file holding one row of defaults, the same values as the field initializers.
    /// WriteSchema embeds the column definitions, which lets the later ReadXml calls on new, empty
    /// DataTable objects load the file and keeps MultiUser typed as Boolean.
    /// </summary>
    private void CreateParametersFileXML()
    {
        DataTable dt = new DataTable("Parameters");

        DataColumn multiUserColumn = new DataColumn();
        multiUserColumn.ColumnName = "MultiUser";
        multiUserColumn.DataType = System.Type.GetType("System.Boolean");
        dt.Columns.Add(multiUserColumn);

        DataColumn lastUserColumn = new DataColumn();
        lastUserColumn.ColumnName = "LastUser";
        lastUserColumn.DataType = System.Type.GetType("System.String");
        dt.Columns.Add(lastUserColumn);

        DataColumn sqlConnectionColumn = new DataColumn();
        sqlConnectionColumn.ColumnName = "SqlConnection";
        sqlConnectionColumn.DataType = System.Type.GetType("System.String");
        dt.Columns.Add(sqlConnectionColumn);

        DataColumn smsReadingsNumberColumn = new DataColumn();
        smsReadingsNumberColumn.ColumnName = "SmsReadingsNumber";
        smsReadingsNumberColumn.DataType = System.Type.GetType("System.String");
        dt.Columns.Add(smsReadingsNumberColumn);

        DataColumn languageIDColumn = new DataColumn();
        languageIDColumn.ColumnName = "LanguageID";
        languageIDColumn.DataType = System.Type.GetType("System.String");
        dt.Columns.Add(languageIDColumn);

        DataColumn timeoutRS232Column = new DataColumn();
        timeoutRS232Column.ColumnName = "TimeoutRS232";
        timeoutRS232Column.DataType = System.Type.GetType("System.String");
        dt.Columns.Add(timeoutRS232Column);

        DataColumn timeoutSMSColumn = new DataColumn();
        timeoutSMSColumn.ColumnName = "TimeoutSMS";
        timeoutSMSColumn.DataType = System.Type.GetType("System.String");
        dt.Columns.Add(timeoutSMSColumn);

        DataColumn timeoutGSMColumn = new DataColumn();
        timeoutGSMColumn.ColumnName = "TimeoutGSM";
        timeoutGSMColumn.DataType = System.Type.GetType("System.String");
        dt.Columns.Add(timeoutGSMColumn);

        // This single row is the only one the class reads or writes.
        DataRow dr = dt.NewRow();
        dr["MultiUser"] = false;
        dr["LastUser"] = "admin";
        dr["SqlConnection"] = "Data Source=PC-USER\\SQLEXPRESS;Initial Catalog=Tlogm;Persist Security Info=True;User ID=sa";
        dr["SmsReadingsNumber"] = "5";
        dr["LanguageID"] = "1";
        dr["TimeoutRS232"] = "200";
        dr["TimeoutSMS"] = "2000";
        dr["TimeoutGSM"] = "2000";
        dt.Rows.Add(dr);

        dt.WriteXml(DirApp + "\\ECVCON_Configurator\\Parameters.xml", XmlWriteMode.WriteSchema);
    }
}
