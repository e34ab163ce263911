/// <summary>
/// Where the expression engine reads the current form's variables (CESExpresstion.FormDataIn):
/// 1 from the saved case in the database only, 2 from the database and the form's data.
/// </summary>
public enum VarInDBType
{
    cstOnlyDB = 1,
    cstAll = 2
}
