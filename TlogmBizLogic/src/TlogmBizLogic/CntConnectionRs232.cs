using System;
using System.IO.Ports;
using System.ComponentModel;
using System.Threading;

namespace TlogmBizLogic
{
    /// <summary>
    /// Classe di gestione delle Connessioni RS232
    /// </summary>
    public class CntConnectionRs232
    {
        /// <summary>
        /// The serial settings are public fields copied onto a new SerialPort on each call. Set
        /// them before calling StartCnt or TestConnRs232.
        /// </summary>
        public string PortName;
        public int BaudRate;
        public System.IO.Ports.Parity Parity;
        public int DataBits;
        public System.IO.Ports.StopBits StopBits;
        public int ReadTimeout;
        public int WriteTimeout;
        Parameters par;
        TlogmParameters TlogmPar;

        /// <summary>
        /// Avvia il processo di connessione e ne verifica la correttezza (Sincrono)
        /// </summary>
        public void StartCnt(BackgroundWorker worker, DoWorkEventArgs e)
        {
            System.IO.Ports.SerialPort sp = new System.IO.Ports.SerialPort();
            par = new Parameters();
            TlogmPar = new TlogmParameters();
            //Proprietà della connessione
            sp.PortName = this.PortName;
            sp.BaudRate = this.BaudRate;
            sp.Parity = this.Parity;
            sp.DataBits = this.DataBits;
            sp.StopBits = this.StopBits;
            sp.ReadTimeout = this.ReadTimeout;
            sp.WriteTimeout = this.WriteTimeout;

            // Continue starts true and is only set to false on success or cancellation. It is
            // never reset, so after one of those a later StartCnt on the same instance skips the
            // loop.
            while (Continue)
            {
                //si attende il ModemTimeout definito in TlogmParameters
                System.Threading.Thread.Sleep(Convert.ToInt32(TlogmPar.ModemTimeout));
                //Calcelazione, se arrivato un segnale dalla worker thread
                if (worker.CancellationPending == true)
                {
                    // Cancellation clears Continue so the check after the loop does not throw. The
                    // caller sees only e.Cancel.
                    e.Cancel = true;
                    this.Continue = false;
                    break;
                }
                // Processo di connessione
                try
                {
                    sp.Open();
                    // The port is only opened to prove it can be opened, and is released at once
                    // so the real user of the line can take it.
                    sp.Close();//fa il test e chiude subito la porta
                    this.Continue = false;// connessione ok, esce

                }
                catch (System.IO.IOException)
                {
                    // An IOException stops retrying while Continue is still true, so the method
                    // ends with the translated exception below.
                    break;
                }
                catch
                {
                    //il processo di connessione continua
                }
            }

            // Continue is still true here only after an IOException.
            if (this.Continue)
            {
                throw new Exception(cu.textTranslate("Il collegamento RS232 è stato interrotto.", par.LanguageID));
            }
        }
        /// <summary>
        /// Avvia il processo di connessione e ne testa la correttezza
        /// </summary>
        /// <returns>Ritorna False se l'apertura riesce o fallisce per un errore di I/O, True per ogni altro errore</returns>
        public Boolean TestConnRs232()
        {
            System.IO.Ports.SerialPort sp = new System.IO.Ports.SerialPort();
            //Proprietà della connessione
            sp.PortName = this.PortName;
            sp.BaudRate = this.BaudRate;
            sp.Parity = this.Parity;
            sp.DataBits = this.DataBits;
            sp.StopBits = this.StopBits;
            sp.ReadTimeout = this.ReadTimeout;
            sp.WriteTimeout = this.WriteTimeout;

            try
            {
                // Unlike StartCnt, this makes a single attempt with no wait.
                sp.Open();
                sp.Close();
                return false;
            }
            catch (System.IO.IOException)
            {
                return false;
            }
            catch
            {
                // True comes back only for errors other than IOException, so a false result does
                // not by itself mean the port opened.
                return true;
            }
        }

        Boolean Continue = true;
        Utilities cu = new Utilities();

    }
}
