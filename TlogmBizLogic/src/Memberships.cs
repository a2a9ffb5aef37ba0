/*
 * Holds one membership record as loose values. Each of the 22 fields is typed object and is
 * exposed by a property whose getter and setter only read and write it; the column type from the
 * storage schema is noted beside each one. No step here converts, checks or derives a value, so
 * whatever a caller assigns, including null or a value of another type, comes back unchanged, and
 * callers cast on read. UserId is shared with Users, and UsersMerge carries the other 20 values
 * next to the user fields.
 */
using System;

public class Memberships
{
    #region Members

    /// <summary>
    /// Every field starts as null until it is set, so a new instance reads null from each property
    /// rather than a default like 0 or false.
    /// </summary>
    private object vApplicationId;       // uniqueidentifier
    private object vUserId;      // uniqueidentifier
    /// <summary>
    /// Password, PasswordFormat and PasswordSalt are stored independently; nothing here hashes the
    /// password or checks that the format and salt match it.
    /// </summary>
    private object vPassword;        // nvarchar(128)
    private object vPasswordFormat;      // int
    private object vPasswordSalt;        // nvarchar(128)
    private object vAdministrator;       // bit
    private object vMobilePIN;       // nvarchar(16)
    private object vEmail;       // nvarchar(256)
    /// <summary>
    /// LoweredEmail is not computed from Email, so a caller that changes Email has to set
    /// LoweredEmail as well, or the two will differ.
    /// </summary>
    private object vLoweredEmail;        // nvarchar(256)
    private object vPasswordQuestion;        // nvarchar(256)
    private object vPasswordAnswer;      // nvarchar(128)
    private object vIsApproved;      // bit
    /// <summary>
    /// IsLockedOut and LastLockoutDate are likewise independent; setting one leaves the other as it
    /// was.
    /// </summary>
    private object vIsLockedOut;     // bit
    private object vCreateDate;      // datetime
    private object vLastLoginDate;       // datetime
    private object vLastPasswordChangedDate;     // datetime
    private object vLastLockoutDate;     // datetime
    /// <summary>
    /// A count comes back boxed, so reading it takes an unboxing cast to the exact type. With 3
    /// stored as int, (int)FailedPasswordAttemptCount + 1 gives 4. A (long) cast on it throws
    /// InvalidCastException, and an (int) cast on a null count throws NullReferenceException.
    /// </summary>
    private object vFailedPasswordAttemptCount;      // int
    private object vFailedPasswordAttemptWindowStart;        // datetime
    private object vFailedPasswordAnswerAttemptCount;        // int
    private object vFailedPasswordAnswerAttemptWindowStart;      // datetime
    private object vComment;     // ntext

    #endregion


    #region Properties

    public object ApplicationId        // uniqueidentifier
    {
        get { return vApplicationId; }
        set { vApplicationId = value; }
    }

    public object UserId       // uniqueidentifier
    {
        get { return vUserId; }
        set { vUserId = value; }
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
