namespace EsWeb.Models
{
    /// <summary>An id and its text (a tab of a form's tables).</summary>
    public class ZS<TKey, TText>
    {
        public ZS(TKey id, TText text)
        {
            Id = id;
            Text = text;
        }
        public TKey Id { get; set; }
        public TText Text { get; set; }
    }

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
