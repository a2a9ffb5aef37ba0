/*
 * Checks a login in a fixed order, stopping at the first failure with a translated message in
 * lblMessage and leaving the form open. The order is a non-blank user name, a reachable database,
 * an available encryption key, then a user row whose stored Password equals the typed password
 * encrypted with that key. On success it remembers the user name in Parameters, hides itself and
 * shows a MainForm, whose FormClosed event then closes this form.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using TlogmBizLogic;

namespace TLogmConfigurator
{
    /// <summary>
    /// Accesso in modalità multiutente: la password digitata, criptata con la chiave del database,
    /// deve essere uguale a quella dell'utente. Poi si apre MainForm, e chiuderla chiude il programma.
    /// </summary>
    public class LogInForm : Form
    {
        private readonly Parameters Options = new Parameters();
        private readonly Utilities cu = new Utilities();
        private readonly TextBox txtUserName = new TextBox { Name = "txtUserName", Location = new Point(110, 12), Width = 180 };
        private readonly TextBox txtPassword = new TextBox { Name = "txtPassword", Location = new Point(110, 42), Width = 180, PasswordChar = '*' };
        private readonly Button btnOk = new Button { Name = "btnOk", Text = "OK", Location = new Point(110, 74) };
        private readonly Button btnCancel = new Button { Name = "btnCancel", Location = new Point(200, 74) };
        private readonly Label lblMessage = new Label { Name = "lblMessage", Location = new Point(12, 108), Size = new Size(290, 40), ForeColor = Color.DarkRed };

        public LogInForm()
        {
            Text = "TLogm Configurator";
            ClientSize = new Size(310, 155);
            StartPosition = FormStartPosition.CenterScreen;
            // Field initializers run before this body, so Options and cu are ready when Translate
            // is called here.
            btnCancel.Text = Translate("Annulla");
            Controls.AddRange(new Control[] {
                new Label { Text = Translate("Utente"), Location = new Point(12, 15), AutoSize = true }, txtUserName,
                new Label { Text = "Password", Location = new Point(12, 45), AutoSize = true }, txtPassword,
                btnOk, btnCancel, lblMessage });
            AcceptButton = btnOk;
            CancelButton = btnCancel;
            // Prefills the name saved by the last successful login.
            txtUserName.Text = Options.LastUser;
            btnOk.Click += btnOk_Click;
            btnCancel.Click += (sender, e) => Close();
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            // Trimmed, so a name of only spaces counts as empty; the password is used exactly as
            // typed.
            string userName = txtUserName.Text.Trim();
            if (userName == "")
            {
                lblMessage.Text = Translate("Inserire il nome utente");
                return;
            }
            // Tested before the key is read, so an unreachable database gets its own message
            // instead of the key lookup's error.
            if (!new CntConnectionDbaseManager().CntStringConnectionOk(Options.SqlConnection))
            {
                lblMessage.Text = Translate("Impossibile connettersi al database");
                return;
            }
            CKManager keys = new CKManager();
            string key = keys.GetKey();
            if (key == null)
            {
                lblMessage.Text = Translate(keys.ErrorMessage);
                return;
            }
            UsersMerge user = new UsersMergeManager().GetRowByUsername(userName);
            // An unknown user and a wrong password give the same message. The match works only
            // because EncryptString turns the same text and key into the same string every time.
            if (user == null || cu.EncryptString(txtPassword.Text, key) != Convert.ToString(user.Password))
            {
                lblMessage.Text = Translate("Nome utente o password errati");
                return;
            }

            Options.LastUser = userName;
            MainForm main = new MainForm();
            // The handler is attached before Show. This form is only hidden, so it lives until
            // MainForm closes; then it closes itself, which also disposes it.
            main.FormClosed += (s, a) => Close();
            Hide();
            main.Show();
        }

        private string Translate(string message)
        {
            return cu.textTranslate(message, Options.LanguageID);
        }
    }
}
