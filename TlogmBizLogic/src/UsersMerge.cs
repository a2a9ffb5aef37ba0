/// <summary>
/// Holds a user and its membership values in one flat object. The seven Users fields other than
/// UserId come first, then the 20 Memberships fields other than ApplicationId and UserId in the
/// same order, for 27 object-typed fields. Each property just reads or writes its field with no
/// conversion or checks, so null or any other object passes through unchanged and callers cast on
/// read. Because neither identifier is present, an instance on its own does not say which user or
/// application it belongs to; that has to come from the caller.
/// </summary>
public class UsersMerge
{
    #region Members

    /// <summary>
    /// All fields start as null, so a newly created instance reports null for every value, not 0,
    /// false or an empty string.
    /// </summary>
    private object vUserName;        // nvarchar(256)
    /// <summary>
    /// LoweredUserName and LoweredEmail are not computed from UserName and Email; each pair is set
    /// separately and can disagree.
    /// </summary>
    private object vLoweredUserName;     // nvarchar(256)
    private object vMobileAlias;     // nvarchar(16)
    private object vSurname;     // nvarchar(128)
    private object vName;        // nvarchar(128)
    private object vIsAnonymous;     // bit
    private object vLastActivityDate;        // datetime
    /// <summary>
    /// Password, PasswordFormat and PasswordSalt are kept side by side without any hashing or
    /// matching between them; the object stores exactly what is assigned.
    /// </summary>
    private object vPassword;        // nvarchar(128)
    private object vPasswordFormat;      // int
    private object vPasswordSalt;        // nvarchar(128)
    /// <summary>
    /// Administrator, like IsApproved and IsAnonymous, is a bit column but may hold any object
    /// here, so a check such as (bool)Administrator throws when the value is null.
    /// </summary>
    private object vAdministrator;       // bit
    private object vMobilePIN;       // nvarchar(16)
    private object vEmail;       // nvarchar(256)
    private object vLoweredEmail;        // nvarchar(256)
    private object vPasswordQuestion;        // nvarchar(256)
    private object vPasswordAnswer;      // nvarchar(128)
    private object vIsApproved;      // bit
    /// <summary>
    /// IsLockedOut and LastLockoutDate are not linked, so setting the lockout flag here does not
    /// stamp a date.
    /// </summary>
    private object vIsLockedOut;     // bit
    private object vCreateDate;      // datetime
    private object vLastLoginDate;       // datetime
    private object vLastPasswordChangedDate;     // datetime
    private object vLastLockoutDate;     // datetime
    /// <summary>
    /// Counts come back boxed. With 2 stored as int, (int)FailedPasswordAttemptCount + 1 yields 3,
    /// but a (long) cast on it throws InvalidCastException, and an (int) cast on a null count
    /// throws NullReferenceException.
    /// </summary>
    private object vFailedPasswordAttemptCount;      // int
    /// <summary>
    /// Each window start is a separate boxed value; nothing resets it when the matching count
    /// changes.
    /// </summary>
    private object vFailedPasswordAttemptWindowStart;        // datetime
    private object vFailedPasswordAnswerAttemptCount;        // int
    private object vFailedPasswordAnswerAttemptWindowStart;      // datetime
    private object vComment;     // ntext

    #endregion


    #region Properties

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

    public object Password     // nvarchar(128)
    {
        get { return vPassword; }
        set { vPassword = value; }
    }

    public object PasswordFormat       // int
    {
        get { return vPasswordFormat; }
        set { vPasswordFormat = value; }
    }

    public object PasswordSalt     // nvarchar(128)
    {
        get { return vPasswordSalt; }
        set { vPasswordSalt = value; }
    }
    public object MobilePIN        // nvarchar(16)
    {
        get { return vMobilePIN; }
        set { vMobilePIN = value; }
    }

    public object Administrator     // bit
    {
        get { return vAdministrator; }
        set { vAdministrator = value; }
    }

    public object Email        // nvarchar(256)
    {
        get { return vEmail; }
        set { vEmail = value; }
    }

    public object LoweredEmail     // nvarchar(256)
    {
        get { return vLoweredEmail; }
        set { vLoweredEmail = value; }
    }

    public object PasswordQuestion     // nvarchar(256)
    {
        get { return vPasswordQuestion; }
        set { vPasswordQuestion = value; }
    }

    public object PasswordAnswer       // nvarchar(128)
    {
        get { return vPasswordAnswer; }
        set { vPasswordAnswer = value; }
    }

    public object IsApproved       // bit
    {
        get { return vIsApproved; }
        set { vIsApproved = value; }
    }

    public object IsLockedOut      // bit
    {
        get { return vIsLockedOut; }
        set { vIsLockedOut = value; }
    }

    public object CreateDate       // datetime
    {
        get { return vCreateDate; }
        set { vCreateDate = value; }
    }

    public object LastLoginDate        // datetime
    {
        get { return vLastLoginDate; }
        set { vLastLoginDate = value; }
    }

    public object LastPasswordChangedDate      // datetime
    {
        get { return vLastPasswordChangedDate; }
        set { vLastPasswordChangedDate = value; }
    }

    public object LastLockoutDate      // datetime
    {
        get { return vLastLockoutDate; }
        set { vLastLockoutDate = value; }
    }

    public object FailedPasswordAttemptCount       // int
    {
        get { return vFailedPasswordAttemptCount; }
        set { vFailedPasswordAttemptCount = value; }
    }

    public object FailedPasswordAttemptWindowStart        // datetime
    {
        get { return vFailedPasswordAttemptWindowStart; }
        set { vFailedPasswordAttemptWindowStart = value; }
    }

    public object FailedPasswordAnswerAttemptCount     // int
    {
        get { return vFailedPasswordAnswerAttemptCount; }
        set { vFailedPasswordAnswerAttemptCount = value; }
    }

    public object FailedPasswordAnswerAttemptWindowStart       // datetime
    {
        get { return vFailedPasswordAnswerAttemptWindowStart; }
        set { vFailedPasswordAnswerAttemptWindowStart = value; }
    }

    public object Comment      // ntext
    {
        get { return vComment; }
        set { vComment = value; }
    }
    #endregion

}
