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
}
