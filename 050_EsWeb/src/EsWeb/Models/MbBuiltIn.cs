namespace EsWeb.Models
{
    /// <summary>The built-in mobile menus (MbMenu.BuiltIn); None is a menu of the user's own.</summary>
    public enum MbBuiltIn
    {
        None = 0,
        Todo = 1,
        Message = 2
    }
}
