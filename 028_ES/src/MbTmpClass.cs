/// <summary>
/// 注释：模板分类实体类
/// 版本：1.0.0.0
/// </summary>
    public class MbTmpClass : ESTmpClass
    {
        public MbTmpClass()
        {

        }

        /// <summary>
        /// Copies the shared base values from b, and FolderName starts out as b's ClassName. Icon
        /// and IconProp are not copied, so they stay null until set.
        /// </summary>
        public MbTmpClass(ESTmpClass b)
        {
            this.ClassId = b.ClassId;
            this.ClassName = b.ClassName;
            this.FolderName = b.ClassName;
            this.FullName = b.FullName;
            this.Path = b.Path;
            this.SuperId = b.SuperId;
        }

        private string folderName;
        public string FolderName
        {
            get { return folderName; }
            set { folderName = value; }
        }

        private string icon;
        public string Icon
        {
            get { return icon; }
            set { icon = value; }
        }

        private string iconProp;
        public string IconProp
        {
            get { return iconProp; }
            set { iconProp = value; }
        }
    }
