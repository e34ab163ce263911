namespace EsWeb.Models
{
    /// <summary>A pair of values (a, b) for the client, with its position idx in a list where that counts.</summary>
    public class zs<T1, T2>
    {
        public T1 a;
        public T2 b;
        public int idx;

        public zs() { }

        public zs(T1 a, T2 b)
        {
            this.a = a;
            this.b = b;
        }
    }
}
