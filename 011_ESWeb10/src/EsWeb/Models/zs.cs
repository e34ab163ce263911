namespace EsWeb.Models
{
    /// <summary>An item of a list with its position in the list (as the forms hand a workflow's steps to the client).</summary>
    public class zs<T1, T2>
    {
        public T1 a;
        public T2 b;
        public int idx;
    }
}
