/*
 * Business-layer facade over MembershipsData: each method creates a fresh MembershipsData,
 * forwards its arguments and returns whatever the data layer returns, with no validation and no
 * state kept between calls. Insert and Update unpack a Memberships row into twenty-one separate
 * column values, passed in a fixed order.
 */
using System;
using TlogmData;

public class MembershipsManager
{
    public MembershipsCollection GetAll()
    {
        MembershipsData someMem = new MembershipsData();
        return someMem.GetAll();
    }
 


    /// <summary>
    /// The lookup is by user name string, and whatever the data layer returns for an unknown name
    /// is passed back unchanged.
    /// </summary>
    public Memberships GetRowById(String UserName)
    {
        MembershipsData someMem = new MembershipsData();
        return someMem.GetRowById(UserName);
    }
    public Object Update(String Username, Memberships RowData)
    {
        MembershipsData someMem = new MembershipsData();
        // The values, starting with RowData.UserId, are passed by position. Their order must match
        // the parameter order of MembershipsData.Update, or columns of the same type would be
        // written into each other's fields without any error.
        return someMem.Update(RowData.UserId,
        RowData.Password,
        RowData.PasswordFormat,
        RowData.PasswordSalt,
        RowData.Administrator,
        RowData.MobilePIN,
        RowData.Email,
        RowData.LoweredEmail,
        RowData.IsApproved,
        RowData.IsLockedOut,
        RowData.LastLockoutDate,
        RowData.LastLoginDate,
        RowData.LastPasswordChangedDate,
        RowData.CreateDate,
        RowData.PasswordQuestion,
        RowData.PasswordAnswer,
        RowData.FailedPasswordAttemptCount,
        RowData.FailedPasswordAttemptWindowStart,
        RowData.FailedPasswordAnswerAttemptCount,
        RowData.FailedPasswordAnswerAttemptWindowStart,
        RowData.Comment);

    }
    public Object Insert(Memberships RowData)
    {
        MembershipsData someMem = new MembershipsData();
        // Uses the same twenty-one-value order as Update, so any change to one list must be made
        // to the other and to the data layer's Insert signature.
        return someMem.Insert(RowData.UserId,
        RowData.Password,
        RowData.PasswordFormat,
        RowData.PasswordSalt,
        RowData.Administrator,
        RowData.MobilePIN,
        RowData.Email,
        RowData.LoweredEmail,
        RowData.IsApproved,
        RowData.IsLockedOut,
        RowData.LastLockoutDate,
        RowData.LastLoginDate,
        RowData.LastPasswordChangedDate,
        RowData.CreateDate,
        RowData.PasswordQuestion,
        RowData.PasswordAnswer,
        RowData.FailedPasswordAttemptCount,
        RowData.FailedPasswordAttemptWindowStart,
        RowData.FailedPasswordAnswerAttemptCount,
        RowData.FailedPasswordAnswerAttemptWindowStart,
        RowData.Comment);


    }
    public Object Delete(String UserName)
    {
        MembershipsData someMem = new MembershipsData();
        // The result comes back typed as Object, so callers must know what runtime type the data
        // layer returns.
        return someMem.Delete(UserName);
    }

}
