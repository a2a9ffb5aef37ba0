/*
 * Business-layer wrapper over UsersMergeData for a record that joins the Users columns with the
 * membership columns. Each method creates a new UsersMergeData and forwards to it. Only the two
 * lookups copy the data object's ErrorMessage into this manager afterwards, so ErrorMessage
 * reflects the last lookup and is not changed by Update, Insert or delete.
 */
using System;
using TlogmData;

public class UsersMergeManager
{

    private String vErrorMessage = "";

    public String ErrorMessage
    {
        get { return vErrorMessage; }
        set { vErrorMessage = value; }
    }
    public UsersMergeCollection GetAll()
    {
        UsersMergeData SUsersMerge = new UsersMergeData();
        return SUsersMerge.GetAll();
    }
    public UsersMerge GetRowById(Object UserId)
    {
        UsersMergeData SUsersMerge = new UsersMergeData();
        // The id is typed Object and handed on as is. Check ErrorMessage after the call, because
        // the data layer's error text is copied there.
        UsersMerge rUsersMerge = SUsersMerge.GetRowById(UserId);
        vErrorMessage = SUsersMerge.ErrorMessage;
        return rUsersMerge;
    }
    public UsersMerge GetRowByUsername(Object UserName)
    {
        UsersMergeData SUsersMerge = new UsersMergeData();
        // The data method is spelled GetRowByUserName, and its error text is captured the same way
        // as in GetRowById.
        UsersMerge rUsersMerge = SUsersMerge.GetRowByUserName(UserName);
        vErrorMessage = SUsersMerge.ErrorMessage;
        return rUsersMerge;
    }
    public String Update(UsersMerge UsersMerge)
    {
        UsersMergeData SUsersMerge = new UsersMergeData();
        // Twenty-seven values are passed by position: first the seven Users fields, UserName
        // through LastActivityDate, then the membership fields, Password through Comment. The
        // order must match UsersMergeData.Update.
        return SUsersMerge.Update(UsersMerge.UserName, UsersMerge.LoweredUserName, UsersMerge.MobileAlias, UsersMerge.Surname, UsersMerge.Name, UsersMerge.IsAnonymous, UsersMerge.LastActivityDate, UsersMerge.Password, UsersMerge.PasswordFormat, UsersMerge.PasswordSalt, UsersMerge.Administrator, UsersMerge.MobilePIN, UsersMerge.Email, UsersMerge.LoweredEmail, UsersMerge.IsApproved, UsersMerge.IsLockedOut, UsersMerge.LastLockoutDate, UsersMerge.LastLoginDate, UsersMerge.LastPasswordChangedDate, UsersMerge.CreateDate, UsersMerge.PasswordQuestion, UsersMerge.PasswordAnswer, UsersMerge.FailedPasswordAttemptCount, UsersMerge.FailedPasswordAttemptWindowStart, UsersMerge.FailedPasswordAnswerAttemptCount, UsersMerge.FailedPasswordAnswerAttemptWindowStart, UsersMerge.Comment);
    }
    public String Insert(UsersMerge UsersMerge)
    {
        UsersMergeData SUsersMerge = new UsersMergeData();
        // Uses the same twenty-seven-value order as Update.
        return SUsersMerge.Insert(UsersMerge.UserName, UsersMerge.LoweredUserName, UsersMerge.MobileAlias, UsersMerge.Surname, UsersMerge.Name, UsersMerge.IsAnonymous, UsersMerge.LastActivityDate, UsersMerge.Password, UsersMerge.PasswordFormat, UsersMerge.PasswordSalt, UsersMerge.Administrator, UsersMerge.MobilePIN, UsersMerge.Email, UsersMerge.LoweredEmail, UsersMerge.IsApproved, UsersMerge.IsLockedOut, UsersMerge.LastLockoutDate, UsersMerge.LastLoginDate, UsersMerge.LastPasswordChangedDate, UsersMerge.CreateDate, UsersMerge.PasswordQuestion, UsersMerge.PasswordAnswer, UsersMerge.FailedPasswordAttemptCount, UsersMerge.FailedPasswordAttemptWindowStart, UsersMerge.FailedPasswordAnswerAttemptCount, UsersMerge.FailedPasswordAnswerAttemptWindowStart, UsersMerge.Comment);
    }
    public String delete(String IdUser)
    {
        UsersMergeData SUsersMerge = new UsersMergeData();
        // Unlike the lookups, which take Object, this method takes the id as a string.
        return SUsersMerge.Delete(IdUser);
    }




}
