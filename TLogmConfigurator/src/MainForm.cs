/*
 * Lets the user pick a connection type and phone number, open a TlogmIO link and run any of its
 * string-returning commands by reflection. Connect replaces the shared Io with a new TlogmIO,
 * opens it and, for GSM, dials the remote modem; Disconnect hangs up and closes it. Send needs a
 * prior Connect: it converts the ';'-separated text to the chosen method's parameter types,
 * invokes the method on Io, and shows the reply plus Io's ResponseOk and ErrorType. The status
 * label is refreshed from Io after connect and disconnect.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using RalmeRio;

namespace TLogmConfigurator
{
    /// <summary>
    /// Connects to a logger (RS232) or to its GSM modem (a data call, or SMS) and sends it TlogmIO's
    /// commands: each public String function of TlogmIO, with its arguments separated by ';'.
    /// </summary>
    public class MainForm : Form
    {
        private readonly Parameters Options = new Parameters();
        private readonly Utilities cu = new Utilities();
        private readonly ComboBox cboConnectionType = new ComboBox { Name = "cboConnectionType", Location = new Point(175, 12), Width = 100, DropDownStyle = ComboBoxStyle.DropDownList };
        private readonly TextBox txtTelephoneNumber = new TextBox { Name = "txtTelephoneNumber", Location = new Point(175, 42), Width = 150 };
        private readonly Button btnConnect = new Button { Name = "btnConnect", Location = new Point(345, 10), Width = 100 };
        private readonly Button btnDisconnect = new Button { Name = "btnDisconnect", Location = new Point(345, 40), Width = 100 };
        private readonly Label lblStatus = new Label { Name = "lblStatus", Location = new Point(12, 75), Size = new Size(560, 50) };
        private readonly ComboBox cboCommand = new ComboBox { Name = "cboCommand", Location = new Point(175, 130), Width = 395, DropDownStyle = ComboBoxStyle.DropDownList };
        private readonly TextBox txtArguments = new TextBox { Name = "txtArguments", Location = new Point(175, 160), Width = 285 };
        private readonly Button btnSend = new Button { Name = "btnSend", Location = new Point(470, 158), Width = 100 };
        private readonly TextBox txtReply = new TextBox { Name = "txtReply", Location = new Point(12, 190), Size = new Size(560, 120), Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical };
        private readonly Label lblResponse = new Label { Name = "lblResponse", Location = new Point(12, 315), Size = new Size(560, 20) };
        private readonly Label lblMessage = new Label { Name = "lblMessage", Location = new Point(12, 340), Size = new Size(560, 40), ForeColor = Color.DarkRed };
        /// <summary>
        /// Null until the first Connect; each Connect builds a new one, and Send refuses to run
        /// while it is null.
        /// </summary>
        private TlogmIO Io;

        public MainForm()
        {
            Text = "TLogm Configurator";
            ClientSize = new Size(585, 385);
            StartPosition = FormStartPosition.CenterScreen;
            btnConnect.Text = Translate("Connetti");
            btnDisconnect.Text = Translate("Disconnetti");
            btnSend.Text = Translate("Invia");
            Controls.AddRange(new Control[] {
                new Label { Text = Translate("Tipo di connessione"), Location = new Point(12, 15), AutoSize = true }, cboConnectionType,
                new Label { Text = Translate("Numero di telefono"), Location = new Point(12, 45), AutoSize = true }, txtTelephoneNumber,
                btnConnect, btnDisconnect, lblStatus,
                new Label { Text = Translate("Comando"), Location = new Point(12, 133), AutoSize = true }, cboCommand,
                new Label { Text = Translate("Argomenti (separati da ;)"), Location = new Point(12, 163), AutoSize = true }, txtArguments,
                btnSend, txtReply, lblResponse, lblMessage });

            // The items are the boxed enum values themselves, in ascending value order, which lets
            // the ConnectionType property cast SelectedItem straight back.
            cboConnectionType.Items.AddRange(Enum.GetValues(typeof(TlogmIO.ConnectionType)).Cast<object>().ToArray());
            cboConnectionType.SelectedIndex = 0;
            // DeclaredOnly keeps out inherited members such as ToString, and IsSpecialName drops
            // property getters, so only TlogmIO's own string-returning methods remain. The items
            // are MethodInfo objects, displayed by their ToString as return type, name and
            // parameter types.
            cboCommand.Items.AddRange(typeof(TlogmIO).GetMethods(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly)
                .Where(m => m.ReturnType == typeof(string) && !m.IsSpecialName).OrderBy(m => m.Name).ToArray());
            // Needs at least one such method; on an empty list setting index 0 throws.
            cboCommand.SelectedIndex = 0;

            btnConnect.Click += btnConnect_Click;
            btnDisconnect.Click += btnDisconnect_Click;
            btnSend.Click += btnSend_Click;
        }

        private TlogmIO.ConnectionType ConnectionType
        {
            get { return (TlogmIO.ConnectionType)cboConnectionType.SelectedItem; }
        }

        /// <summary>
        /// The old link is closed before it is replaced. The remote modem is dialled only if
        /// OpenComm left the GSM link Ready, and its reply replaces the cleared text box.
        /// </summary>
        private void btnConnect_Click(object sender, EventArgs e)
        {
            if (Io != null)
                Io.CloseComm();
            Io = new TlogmIO(ConnectionType);
            Io.TelephoneNumber = txtTelephoneNumber.Text;
            Io.OpenComm();
            txtReply.Text = "";
            if (ConnectionType == TlogmIO.ConnectionType.GSM && Io.Status == TlogmIO.TlogmStatus.Ready)
                txtReply.Text = Io.ConnettiModemRemoto(txtTelephoneNumber.Text);
            ShowStatus();
        }

        private void btnDisconnect_Click(object sender, EventArgs e)
        {
            if (Io == null)
                return;
            // For GSM the remote call is hung up before the local link is closed, and the reply is
            // shown.
            if (ConnectionType == TlogmIO.ConnectionType.GSM)
                txtReply.Text = Io.SconnettiModemRemoto();
            Io.CloseComm();
            ShowStatus();
        }

        /// <summary>
        /// Reads Io without a null check; it runs only after Connect has set Io or after
        /// Disconnect's null guard has passed.
        /// </summary>
        private void ShowStatus()
        {
            lblStatus.Text = Translate("Stato") + ": " + Io.Status + "  " + Io.ErrorMessage;
            // Every connection type except RS232 gets a second line with SIM, network, operator
            // and signal.
            if (ConnectionType != TlogmIO.ConnectionType.RS232)
                lblStatus.Text += Environment.NewLine + "SIM: " + Io.SimStatus + "  " + Translate("Rete") + ": " + Io.SimRegNetwork + "  "
                    + Translate("Operatore") + ": " + Io.GsmOperatorCode + "  " + Translate("Segnale") + ": " + Io.QualityOfSignal;
        }

        private void btnSend_Click(object sender, EventArgs e)
        {
            lblMessage.Text = "";
            if (Io == null)
            {
                lblMessage.Text = Translate("Nessuna connessione aperta");
                return;
            }
            MethodInfo command = (MethodInfo)cboCommand.SelectedItem;
            ParameterInfo[] parameters = command.GetParameters();
            // Values map to parameters by position: extra values are ignored, and too few make
            // values[i] throw, which the catch below shows. Empty text splits into one empty
            // string.
            string[] values = txtArguments.Text.Split(';');
            try
            {
                object[] arguments = new object[parameters.Length];
                // Convert.ChangeType parses each trimmed value into its parameter type. For "2;
                // +39333444555" and a method taking an Int32 and a String, this gives 2 and
                // "+39333444555"; text that does not parse lands in the catch.
                for (int i = 0; i < parameters.Length; i++)
                    arguments[i] = Convert.ChangeType(values[i].Trim(), parameters[i].ParameterType);
                txtReply.Text = (string)command.Invoke(Io, arguments);
                // Read after the call, so these show the outcome of this command.
                lblResponse.Text = "ResponseOk: " + Io.ResponseOk + "  ErrorType: " + Io.ErrorType;
            }
            catch (Exception ex)
            {
                // Invoke wraps exceptions thrown by the command in a TargetInvocationException, so
                // the inner exception holds the real message.
                lblMessage.Text = (ex.InnerException ?? ex).Message;
            }
        }

        private string Translate(string message)
        {
            return cu.textTranslate(message, Options.LanguageID);
        }
    }
}
