/*
 * Tests TlogmParameters reading ECVCON_Parameters.xml, where the first row holds the logger's
 * settings and the second the modem's. Port names are reduced to their number, and the text fields
 * are parsed into enums.
 */
using Xunit;

public class TlogmParametersTests
{
    [Fact]
    public void LoggerRowThenModemRow()
    {
        TlogmParameters p = Settings.WriteLines(new[] { "TlogM", "COM3", "9600", "8", "2", "Even", "1500" },
                                               new[] { "DigicomUsbWaveGprsM", "COM 12", "115200", "7", "1", "Mark", "3000" });
        // "COM3" becomes "3" and "COM 12" becomes "12", so the space before the number is dropped
        // as well.
        Assert.Equal("3", p.TlogmPort);
        Assert.Equal("9600", p.TlogmBaudRate);
        Assert.Equal(TlogmParameters.DataStopBit.StopBit_2, p.TlogmStopBit);
        Assert.Equal(TlogmParameters.DataParity.Parity_Even, p.TlogmParity);
        Assert.Equal(TlogmParameters.ModemTP.DigicomUsbWaveGprsM, p.ModemType);
        Assert.Equal("12", p.ModemPort);
        Assert.Equal("7", p.ModemDataBit);
        Assert.Equal(TlogmParameters.DataParity.Parity_Mark, p.ModemParity);
        Assert.Equal("3000", p.ModemTimeout);
    }

    [Fact]
    public void UnknownValues_FallBack()
    {
        TlogmParameters p = Settings.WriteLines(new[] { "", "COM1", "9600", "8", "3", "Space", "1500" },
                                               new[] { "Hayes", "COM2", "9600", "8", "", "", "1500" });
        // Stop bit "3", parity "Space", modem type "Hayes" and an empty modem stop bit each yield
        // the default asserted here.
        Assert.Equal(TlogmParameters.DataStopBit.StopBit_1, p.TlogmStopBit);
        Assert.Equal(TlogmParameters.DataParity.Parity_None, p.TlogmParity);
        Assert.Equal(TlogmParameters.ModemTP.TlogM, p.ModemType);
        Assert.Equal(TlogmParameters.DataStopBit.StopBit_1, p.ModemStopBit);
    }
}
