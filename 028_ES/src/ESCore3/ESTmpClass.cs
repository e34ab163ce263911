namespace ESCore3
{
    /// <summary>
    /// A template category (table ES_TmpClass), read and written by ESTmpClassRepo. SuperId_0 and
    /// ClassName_0 keep the values last read from or saved to the database.
    /// </summary>
    public class ESTmpClass : cBOClass
    {
        internal int SuperId_0;
        internal string ClassName_0;
        public string OrdPath;
        public string FullName;
        public int OtherCanUpd;
        /// <summary>Whether the category is a zone of the mobile site (no column holds it yet: false as read).</summary>
        public bool IsMbZone;

        internal override void RefreshByDB_()
        {
            base.RefreshByDB_();
            SuperId_0 = SuperId;
            ClassName_0 = ClassName;
        }
    }

    /// <summary>
    /// A list of template categories.
    /// </summary>
    public class ESTmpClasss : BOList<ESTmpClass>
    {
    }
}
