/// <summary>
/// Holds one user row as eight object-typed fields behind plain get/set properties, with no
/// conversion, checks or derived values, so any assigned object, null included, is returned as is.
/// Its UserId matches the UserId field of Memberships, and UsersMerge repeats its other seven
/// fields ahead of the membership values.
/// </summary>
public class Users
{
    #region Members

    private object vUserId;      // uniqueidentifier
    private object vUserName;        // nvarchar(256)
    /// <summary>
    /// LoweredUserName is not derived from UserName, so the caller has to set both and keep them
    /// alike.
    /// </summary>
    private object vLoweredUserName;     // nvarchar(256)
    private object vMobileAlias;     // nvarchar(16)
    private object vSurname;     // nvarchar(128)
    private object vName;        // nvarchar(128)
    /// <summary>
    /// IsAnonymous starts as null, not false, until it is assigned.
    /// </summary>
    private object vIsAnonymous;     // bit
    private object vLastActivityDate;        // datetime

    #endregion


    #region Properties

    public object UserId       // uniqueidentifier
    {
        get { return vUserId; }
        set { vUserId = value; }
    }

    public object UserName     // nvarchar(256)
    {
        get { return vUserName; }
        set { vUserName = value; }
    }

    public object LoweredUserName      // nvarchar(256)
    {
        get { return vLoweredUserName; }
        set { vLoweredUserName = value; }
    }

    public object MobileAlias      // nvarchar(16)
    {
        get { return vMobileAlias; }
        set { vMobileAlias = value; }
    }

    public object Surname      // nvarchar(128)
    {
        get { return vSurname; }
        set { vSurname = value; }
    }

    public object Name     // nvarchar(128)
    {
        get { return vName; }
        set { vName = value; }
    }

    public object IsAnonymous      // bit
    {
        get { return vIsAnonymous; }
        set { vIsAnonymous = value; }
    }

    public object LastActivityDate     // datetime
    {
        get { return vLastActivityDate; }
        set { vLastActivityDate = value; }
    }
    #endregion


}
