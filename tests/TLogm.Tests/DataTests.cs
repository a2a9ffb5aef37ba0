/*
 * Integration tests against a live database. They round-trip rows through the managers for
 * UsersMerge, Users, Memberships and the encryption key, and two tests check failure reporting
 * with an unreachable server or a wrong password. xUnit creates a new instance for each test, so
 * the constructor resets Settings before every test.
 */
using System;
using System.Linq;
using TlogmBizLogic;
using Xunit;

public class DataTests
{
    public DataTests()
    {
        Settings.Reset();
    }

    private static object UserId(string userName)
    {
        // Single throws unless exactly one user has that name.
        return new UsersManager().GetAll().Single(u => (string)u.UserName == userName).UserId;
    }

    [Fact]
    public void UsersMerge_InsertReadUpdateListDelete()
    {
        UsersMergeManager manager = new UsersMergeManager();
        UsersMerge row = new UsersMerge { UserName = "rossi", LoweredUserName = "rossi", Surname = "Rossi", Name = "Mario", IsAnonymous = false, Password = "secret", PasswordFormat = 1, Administrator = true, Email = "m@r.it", FailedPasswordAttemptCount = 0, CreateDate = new DateTime(2026, 1, 2) };
        // Null means success, following the data layer's null-or-error-text convention.
        Assert.Null(manager.Insert(row));

        UsersMerge read = manager.GetRowByUsername("rossi");
        // ErrorMessage stays empty after a successful read.
        Assert.Equal("", manager.ErrorMessage);
        Assert.Equal("Mario", read.Name);
        Assert.Equal("secret", read.Password);
        Assert.Equal(true, read.Administrator);
        Assert.Equal(new DateTime(2026, 1, 2), read.CreateDate);
        Assert.Equal("Rossi", manager.GetRowById(UserId("rossi")).Surname);

        row.Surname = "Bianchi";
        row.Email = "m@b.it";
        Assert.Null(manager.Update(row));
        read = manager.GetRowByUsername("rossi");
        Assert.Equal("Bianchi", read.Surname);
        Assert.Equal("m@b.it", read.Email);
        Assert.Contains(manager.GetAll(), u => (string)u.UserName == "rossi");

        // Deleting by UserId must also remove the membership row, which is checked below through
        // its e-mail.
        Assert.Null(manager.delete(UserId("rossi").ToString()));
        Assert.Null(manager.GetRowByUsername("rossi"));
        Assert.Null(new MembershipsManager().GetAll().FirstOrDefault(m => (string)m.Email == "m@b.it"));
    }

    [Fact]
    public void Users_ListAddUpdateDelete()
    {
        UsersManager manager = new UsersManager();
        Users user = new Users { UserName = "verdi", Surname = "Verdi", IsAnonymous = false };
        Assert.Null(manager.Insert(user));
        user.Surname = "Neri";
        Assert.Null(manager.Update(user));
        Assert.Equal("Neri", manager.GetAll().Single(u => (string)u.UserName == "verdi").Surname);
        Assert.Null(manager.delete(UserId("verdi").ToString()));
        Assert.DoesNotContain(manager.GetAll(), u => (string)u.UserName == "verdi");
    }

    [Fact]
    public void Memberships_ListAddUpdateDelete()
    {
        MembershipsManager manager = new MembershipsManager();
        string id = Guid.NewGuid().ToString();
        Memberships membership = new Memberships { UserId = id, Email = "a@b.it", IsApproved = true, FailedPasswordAttemptCount = 2 };
        Assert.Null(manager.Insert(membership));
        Assert.Contains(manager.GetAll(), m => m.UserId.ToString() == id);
        membership.Email = "c@d.it";
        Assert.Null(manager.Update("", membership));
        Assert.Equal("c@d.it", manager.GetRowById(id).Email);
        Assert.Equal(2, manager.GetRowById(id).FailedPasswordAttemptCount);
        Assert.Null(manager.Delete(id));
        Assert.Null(manager.GetRowById(id));
    }

    [Fact]
    public void Key_InsertThenGet()
    {
        CKManager manager = new CKManager();
        Assert.Null(manager.InsertKey("Ab3$Ab3$"));
        // GetKey returns the row with the highest Id, so the key just inserted comes back.
        Assert.Equal("Ab3$Ab3$", manager.GetKey());
        Assert.Equal("", manager.ErrorMessage);
    }

    [Fact]
    public void DatabaseUnreachable_ErrorsAreReported()
    {
        // Port 1 makes every later connection in this test fail; the calls must return null or
        // error text rather than throw.
        new Parameters().SqlConnection = "Data Source=localhost;Port=1;Initial Catalog=tlogm_test;User ID=tlogm;Password=tlogm";

        CKManager keys = new CKManager();
        Assert.Null(keys.GetKey());
        Assert.NotEqual("", keys.ErrorMessage);

        UsersMergeManager users = new UsersMergeManager();
        Assert.Null(users.GetRowByUsername("admin"));
        Assert.NotEqual("", users.ErrorMessage);
        // Insert reports the failure as non-null error text.
        Assert.NotNull(users.Insert(new UsersMerge { UserName = "nobody" }));
    }

    [Fact]
    public void CntStringConnectionOk_TrueForTheDatabase_FalseForAWrongPassword()
    {
        CntConnectionDbaseManager manager = new CntConnectionDbaseManager();
        Assert.True(manager.CntStringConnectionOk(Settings.TestDatabase));
        // Only the password is changed, so the false result comes from the failed login alone.
        Assert.False(manager.CntStringConnectionOk(Settings.TestDatabase.Replace("Password=tlogm", "Password=wrong")));
    }
}
