/// <summary>
/// Messages of the errors that the rule functions report to the user.
/// </summary>
public static class ErrPubInfo
{
    /// <summary>The system variables of a user are read for a user id that has no user.</summary>
    public const string ERR_USERID_NOT_EXIST = "The user does not exist.";
}
