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

    /// <summary>Three values (a, b, c) for the client, as zs carries two.</summary>
    public class bbi<T1, T2, T3>
    {
        public T1 a;
        public T2 b;
        public T3 c;

        public bbi(T1 a, T2 b, T3 c)
        {
            this.a = a;
            this.b = b;
            this.c = c;
        }
    }

    /// <summary>One value (a) for the client, as zs carries two.</summary>
    public class ans<T>
    {
        public T a;

        public ans(T a)
        {
            this.a = a;
        }
    }
}
