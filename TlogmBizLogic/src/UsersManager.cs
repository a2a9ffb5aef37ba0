/*
 * Business-layer wrapper over UsersData: each call builds a new UsersData and forwards to it,
 * unpacking a Users object into seven positional values for Insert and Update.
 */
using System;
using TlogmData;

public class UsersManager
{
    /// <summary>
    /// No method in this class assigns this field, so it stays empty unless a caller sets
    /// ErrorMessage.
    /// </summary>
    private String vErrorMessage = "";

    public String ErrorMessage
    {
        get { return vErrorMessage; }
        set { vErrorMessage = value; }
    }
    public UsersCollection GetAll()
    {
        UsersData SUsers = new UsersData();
        return SUsers.GetAll();
    }


    public Object Update(Users Users)
    {
        UsersData SUsers = new UsersData();
        return SUsers.Update(Users.UserName, Users.LoweredUserName, Users.MobileAlias, Users.Surname, Users.Name, Users.IsAnonymous, Users.LastActivityDate);
    }
    public Object Insert(Users Users)
    {
        UsersData SUsers = new UsersData();
        return SUsers.Insert(Users.UserName, Users.LoweredUserName, Users.MobileAlias, Users.Surname, Users.Name, Users.IsAnonymous, Users.LastActivityDate);
    }
    public Object delete(String IdUser)
    {
        UsersData SUsers = new UsersData();
        return SUsers.Delete(IdUser);
    }


}
