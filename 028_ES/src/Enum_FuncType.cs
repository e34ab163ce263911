/// <summary>
/// Kind of a database function as the catalogue reports it (PostgreSQL/Kingbase proretset): a
/// function that returns a set is a table function.
/// </summary>
public enum Enum_FuncType
{
    esTableFun = 1
}
