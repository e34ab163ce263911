/*
 * Holds fifteen independent boolean flags, each exposed as a public read/write property that reads
 * and writes its own private backing field with no checks or side effects. No member reads
 * another, so callers may set the flags in any order. A new instance starts with every flag false
 * until a caller assigns it.
 */
namespace ESCore
{
    /// <summary>
    /// No constructor is declared, so only the implicit parameterless one exists. Copying or
    /// comparing two instances means handling each of the fifteen properties one by one, since none
    /// of them are grouped.
    /// </summary>
    public class cUserTmpAcl
    {
        /// <summary>
        /// Each backing field carries its property's name plus a Field suffix, and only that
        /// property's accessors touch it. Adding a flag therefore means adding both a field and a
        /// matching property.
        /// </summary>
        private bool canLockField;
        private bool canUnLockField;
        private bool createField;
        private bool deleteDetailField;
        private bool exportField;
        private bool exportListField;
        private bool initDataField;
        private bool initPicField;
        private bool printField;
        private bool readField;
        private bool relaDocField;
        private bool saveLocalField;
        private bool allowSysColField;
        private bool wfProcField;
        private bool batchUpdField;

        /// <summary>
        /// Every property below follows this pattern: the getter returns the field unchanged and
        /// the setter overwrites it. Assigning the same value twice is harmless, and no change
        /// notification is raised.
        /// </summary>
        public bool export
        {
            get
            {
                return this.exportField;
            }
            set
            {
                this.exportField = value;
            }
        }

        /// <summary>
        /// This flag is stored apart from export, so either one can be true while the other is
        /// false.
        /// </summary>
        public bool exportList
        {
            get
            {
                return this.exportListField;
            }
            set
            {
                this.exportListField = value;
            }
        }

        public bool print
        {
            get
            {
                return this.printField;
            }
            set
            {
                this.printField = value;
            }
        }

        public bool saveLocal
        {
            get
            {
                return this.saveLocalField;
            }
            set
            {
                this.saveLocalField = value;
            }
        }

        public bool deleteDetail
        {
            get
            {
                return this.deleteDetailField;
            }
            set
            {
                this.deleteDetailField = value;
            }
        }

        public bool relaDoc
        {
            get
            {
                return this.relaDocField;
            }
            set
            {
                this.relaDocField = value;
            }
        }

        public bool create
        {
            get
            {
                return this.createField;
            }
            set
            {
                this.createField = value;
            }
        }

        /// <summary>
        /// canLock and canUnLock are separate fields, and setting one never alters the other. Both
        /// can be true, or both false, at the same time.
        /// </summary>
        public bool canLock
        {
            get
            {
                return this.canLockField;
            }
            set
            {
                this.canLockField = value;
            }
        }

        public bool canUnLock
        {
            get
            {
                return this.canUnLockField;
            }
            set
            {
                this.canUnLockField = value;
            }
        }

        public bool read
        {
            get
            {
                return this.readField;
            }
            set
            {
                this.readField = value;
            }
        }

        public bool allowSysCol
        {
            get
            {
                return this.allowSysColField;
            }
            set
            {
                this.allowSysColField = value;
            }
        }

        public bool initData
        {
            get
            {
                return this.initDataField;
            }
            set
            {
                this.initDataField = value;
            }
        }

        public bool initPic
        {
            get
            {
                return this.initPicField;
            }
            set
            {
                this.initPicField = value;
            }
        }

        public bool wfProc
        {
            get
            {
                return this.wfProcField;
            }
            set
            {
                this.wfProcField = value;
            }
        }

        /// <summary>
        /// The last flag works the same way as the rest and keeps its value on the instance until
        /// it is reassigned.
        /// </summary>
        public bool batchUpd
        {
            get
            {
                return this.batchUpdField;
            }
            set
            {
                this.batchUpdField = value;
            }
        }
    }
}
