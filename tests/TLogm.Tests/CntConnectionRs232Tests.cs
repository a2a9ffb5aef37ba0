/*
 * Exercises CntConnectionRs232 against a port name, COM97, that the tests treat as absent. The
 * connection test fails, StartCnt throws with the Italian interruption message, and a worker
 * already asked to cancel makes StartCnt set Cancel.
 */
using System;
using System.ComponentModel;
using System.IO.Ports;
using TlogmBizLogic;
using Xunit;

public class CntConnectionRs232Tests
{
    private static CntConnectionRs232 MissingPort()
    {
        Settings.Reset();
        return new CntConnectionRs232 { PortName = "COM97", BaudRate = 9600, Parity = Parity.None, DataBits = 8, StopBits = StopBits.One, ReadTimeout = 500, WriteTimeout = 500 };
    }

    [Fact]
    public void MissingPort_TestIsFalse_StartCntEndsInTheInterruptedMessage()
    {
        CntConnectionRs232 connection = MissingPort();
        Assert.False(connection.TestConnRs232());
        Exception ex = Assert.Throws<Exception>(() => connection.StartCnt(new BackgroundWorker(), new DoWorkEventArgs(null)));
        Assert.Equal("Il collegamento RS232 è stato interrotto.", ex.Message);
    }

    [Fact]
    public void StartCnt_CancelledThroughItsWorker()
    {
        BackgroundWorker worker = new BackgroundWorker { WorkerSupportsCancellation = true };
        // Cancellation is requested before StartCnt runs; the test expects e.Cancel to be set and
        // no exception.
        worker.CancelAsync();
        DoWorkEventArgs e = new DoWorkEventArgs(null);
        MissingPort().StartCnt(worker, e);
        Assert.True(e.Cancel);
    }
}
