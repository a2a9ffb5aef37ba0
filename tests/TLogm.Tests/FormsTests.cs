/*
 * Drives the two forms through their named controls. It covers a successful login that opens
 * MainForm, the two login messages, and a connect-and-send against a serial port the test expects
 * to fail.
 */
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using TLogmConfigurator;
using Xunit;

public class FormsTests
{
    public FormsTests()
    {
        Settings.Reset();
    }

    private static T Find<T>(Form form, string name) where T : Control
    {
        // Searches nested controls too; indexing [0] throws if no control has the name.
        return (T)form.Controls.Find(name, true)[0];
    }

    private static LogInForm LogIn(string userName, string password)
    {
        LogInForm form = new LogInForm();
        // Shown first because PerformClick raises Click only when the button can be selected,
        // which needs a visible form.
        form.Show();
        Find<TextBox>(form, "txtUserName").Text = userName;
        Find<TextBox>(form, "txtPassword").Text = password;
        Find<Button>(form, "btnOk").PerformClick();
        return form;
    }

    [Fact]
    public void LogIn_RightPassword_SavesLastUserAndOpensMainForm_WhoseClosingEndsIt()
    {
        string key = new CKManager().GetKey();
        // The password is stored encrypted with the current key, the same way LogInForm compares
        // it.
        Assert.Null(new UsersMergeManager().Insert(new UsersMerge { UserName = "ferrari", Password = new Utilities().EncryptString("pw", key) }));

        LogInForm form = LogIn("ferrari", "pw");
        MainForm main = Application.OpenForms.OfType<MainForm>().Single();
        Assert.Equal("ferrari", new Parameters().LastUser);
        Assert.False(form.Visible);
        main.Close();
        // Closing MainForm fires the handler that closes the hidden login form, which disposes it.
        Assert.True(form.IsDisposed);
    }

    [Fact]
    public void LogIn_WrongPasswordOrNoUserName_GivesTheMessage()
    {
        using (LogInForm form = LogIn("admin", "wrong"))
        {
            Assert.Equal("Nome utente o password errati", Find<Label>(form, "lblMessage").Text);
            Assert.Empty(Application.OpenForms.OfType<MainForm>());
        }
        // A name of one space is trimmed to empty.
        using (LogInForm form = LogIn(" ", ""))
            Assert.Equal("Inserire il nome utente", Find<Label>(form, "lblMessage").Text);
    }

    [Fact]
    public void MainForm_ConnectToAMissingPort_ThenSendACommand()
    {
        Settings.WriteLines(new[] { "TlogM", "COM96", "9600", "8", "1", "None", "500" });
        using (MainForm form = new MainForm())
        {
            form.Show();
            Find<Button>(form, "btnConnect").PerformClick();
            string status = Find<Label>(form, "lblStatus").Text;
            Assert.StartsWith("Stato: NotReady", status);
            // Something, such as Io's error message, must follow the status.
            Assert.NotEqual("Stato: NotReady", status.Trim());

            ComboBox commands = Find<ComboBox>(form, "cboCommand");
            commands.SelectedItem = commands.Items.Cast<MethodInfo>().Single(m => m.Name == "AddTelephoneNumber");
            // Split on ';' and trimmed, this gives two arguments, "2" and "+39333444555".
            Find<TextBox>(form, "txtArguments").Text = "2; +39333444555";
            Find<Button>(form, "btnSend").PerformClick();
            Assert.Equal("Error on Write to RS232", Find<TextBox>(form, "txtReply").Text);
            Assert.Equal("ResponseOk: False  ErrorType: GSMLIST", Find<Label>(form, "lblResponse").Text);
        }
    }
}
