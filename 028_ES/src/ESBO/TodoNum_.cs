/*
 * Carries one row of per-user, per-task counts; Text can be read freely but is set only through
 * SetText.
 */
namespace ESBO {    
    public class TodoNum_ {
        public int UserId { get; set; }
        public string RtId { get; set; }
        public string RtName { get; set; }
        public int TaskId { get; set; }
        public string TaskName { get; set; }
        public int Num { get; set; }
        /// <summary>
        /// Starts as "" so Text is never null before SetText is called.
        /// </summary>
        string _text = "";
        /// <summary>
        /// IconProp is a public field rather than a property, and starts as an empty string.
        /// </summary>
        public string IconProp = "";
        public string Text { get { return _text; } }
        public void SetText(string s) { _text = s; }
        public int ReadCount { get; set; }
    }
}
