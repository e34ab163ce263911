/// <summary>
/// 注释：模板实体类
/// 版本：1.0.0.0
/// </summary>
    public class MbTmp
    {
        private string rtId;
        private string title;
        /// <summary>
        /// MbTmpRepository.getIndexSpec derives this from IndexDesc as comma-separated table and
        /// field id references such as &lt;T3.F12&gt;.
        /// </summary>
        private string indexSpec;
        private string indexDesc;
        /// <summary>
        /// Kept as a bool here; MbTmpRepository stores it as 1 or 0 and reads only 1 back as true.
        /// </summary>
        private bool onlyShowCompletedFlds;

        public MbTmp()
        {

        }

        public string RtId
        {
            get { return rtId; }
            set { rtId = value; }
        }

        public string Title
        {
            get { return title; }
            set { title = value; }
        }

        public string IndexSpec
        {
            get { return indexSpec; }
            set { indexSpec = value; }
        }

        public string IndexDesc
        {
            get { return indexDesc; }
            set { indexDesc = value; }
        }

        public bool OnlyShowCompletedFlds
        {
            get { return onlyShowCompletedFlds; }
            set { onlyShowCompletedFlds = value; }
        }
    }
