/*
 * Holds one table column's definition: name, data type, key, reference, display and encryption
 * flags, plus copies in the _0 members that RefreshByDB_ takes from the current values.
 * IsStructChanged and IsTypeChanged compare current values against those copies. Until
 * RefreshByDB_ runs, the copies are null or default, so a new field with Name "" already reports a
 * structure change against a null m_Name_0. ToXmlElement and LoadFromXml move the definition to
 * and from a Field element with one dataType child. FormatClass reads a number out of the XML kept
 * in DataFormat.
 */
using CLDBCommon;
using System.Xml;

public class ESDBField : BOItem 
{
		public int DtId;
        private int m_Id;
		/// <summary>
		/// The new modifier hides BOItem's Id. The setter is internal, so only code in this
		/// assembly, such as ESDBFields.Add, can assign it.
		/// </summary>
		new public int Id 
        {
            get
            {
                return this.m_Id;
            }
            internal set
            {
                this.m_Id = value;
            }
        }
        /// <summary>
        /// DataDec and DataLen travel only on the dataType child element in ToXmlElement and
        /// LoadFromXml, not as Field attributes.
        /// </summary>
        internal int DataDec;
        internal int DataLen;
		public string DtName = "";
		public string DtRefName = "";
		public string Name = "";
        private int m_Id_0;
        public int Id_0
        {
            get
            {
                return this.m_Id_0;
            }
            internal set
            {
                this.m_Id_0 = value;
            }
        }
		public int No;
		public string DataType = "";
		public CESEnum_BaseType BaseType = CESEnum_BaseType.esBaseTypeNum;
		public string InnerType = "";
		/// <summary>
		/// Written as the Len attribute and read back with int.Parse, so a missing or non-numeric
		/// Len makes LoadFromXml throw.
		/// </summary>
		public int L;
		public bool NotNull;
		public string PicType = "";
		public string Expr = "";
		/// <summary>How the designer shows the field, whether on mobile too, and the table and form a reference field points at.</summary>
		public int DispType;
		public bool DispInMobile;
		public bool IsRef;
		public int RefTableId;
		public string RtId = "";
		internal string Description = "";
		/// <summary>The field's description under the name VeltaVia's table dialog reads (frmDgn_Table_1).</summary>
		public string Comment { get { return Description; } set { Description = value; } }
		/// <summary>
		/// MatchPattern, OtherCanDesign and PreDefined, like Description, are serialized only on
		/// the dataType child.
		/// </summary>
		internal string MatchPattern = "";
		public bool IsPk;
        internal bool OtherCanDesign;
        internal bool PreDefined;
        private string m_Name_0;
        public string Name_0
        {
            get
            {
                return this.m_Name_0;
            }
            internal set
            {
                this.m_Name_0 = value;
            }
        }
		public string DataFormat = "";
        private string m_RealName;
		public string RealName 
        {
            get
            {
                return this.m_RealName;
            }
            set
            {
                this.m_RealName = value;
            }
        }
        private string m_InnerType_0;
        public string InnerType_0
        {
            get
            {
                return this.m_InnerType_0;
            }
            internal set
            {
                this.m_InnerType_0 = value;
            }
        }
		/// <summary>
		/// Assigned only through the internal IsPk_0 setter. IsStructChanged compares IsPk against
		/// it.
		/// </summary>
		private bool m_IsPk_0;
        public bool IsPk_0
        {
            get
            {
                return this.m_IsPk_0;
            }
            internal set
            {
                this.m_IsPk_0 = value;
            }
        }
        private bool m_IsIdentity;
		public bool IsIdentity 
        {
            get
            {
                return this.m_IsIdentity;
            }
            internal set
            {
                this.m_IsIdentity = value;
            }
        }
        private bool m_IsVirtual_0;
        public bool IsVirtual_0
        {
            get
            {
                return this.m_IsVirtual_0;
            }
            internal set
            {
                this.m_IsVirtual_0 = value;
            }
        }
		public bool WaitAdd;
		public bool DataEncrypt;
		public bool DataEncrypt_0;
		public bool DataDecrypt;
		public bool DataDecrypt_0;
        private bool m_IsVirtual;
		public bool IsVirtual 
        {
            get
            {
                return this.m_IsVirtual;
            }
            set
            {
                this.m_IsVirtual = value;
            }
        }
        private bool m_IsUnique;
        public bool IsUnique 
        {
            get
            {
                return this.m_IsUnique;
            }
            set
            {
                this.m_IsUnique = value;
            }
        }

        /// <summary>
        /// Parses DataFormat as XML and returns the integer class attribute of a numeral element
        /// directly under the root. For example, &lt;fmt&gt;&lt;numeral class="2"/&gt;&lt;/fmt&gt;
        /// gives 2. A null or empty DataFormat returns 0 without parsing, while text that is not
        /// XML makes LoadXml throw.
        /// </summary>
        public int FormatClass
        {
            get {
                if(!string.IsNullOrEmpty(this.DataFormat)) {

                    XmlDocument x = new XmlDocument();
                    x.LoadXml (this.DataFormat);
                    XmlElement e = x.DocumentElement;
                    e = (XmlElement)e.SelectSingleNode("numeral");
                    return int.Parse(e.GetAttribute("class"));
                }
                return 0;
            }
        }

        internal bool IsStructChanged
        {
            get
            {
                // True when Name, InnerType or IsPk differs from its copy. For example, after
                // RefreshByDB_ with Name "Qty", renaming the field to "Quantity" makes this true
                // even though the type is unchanged.
                bool flag = this.Name != this.m_Name_0 || this.InnerType != this.m_InnerType_0 || this.IsPk != this.m_IsPk_0;
                return flag;
            }
        }

        internal bool IsTypeChanged
        {
            get
            {
                // Narrower than IsStructChanged: only a change of InnerType since the last copy
                // counts.
                return this.InnerType != this.m_InnerType_0;
            }
        }

        /// <summary>
        /// Copies Id, Name, InnerType and IsVirtual into their _0 counterparts and marks the field
        /// as stored. Later change checks compare against these values.
        /// </summary>
        internal override void RefreshByDB_()
        {
            this.m_Id_0 = this.Id;
            this.m_Name_0 = this.Name;
            this.m_InnerType_0 = this.InnerType;
            this.m_IsVirtual_0 = this.IsVirtual;
            this.ExistsInDB = true;
        }

        /// <summary>
        /// Returns a Field element created by x but not attached; the caller appends it. Booleans
        /// become "1" or "0", and IdxId, Hidden, IsCond and OrdType are always "0". DataType,
        /// BaseType, InnerType and IsIdentity are written twice, as Field attributes and again on
        /// the dataType child.
        /// </summary>
        internal XmlElement ToXmlElement(XmlDocument x)
        {
            XmlElement xmlElement = x.CreateElement("Field");
            xmlElement.SetAttribute("FldName", this.Name);
            xmlElement.SetAttribute("FldNo", this.No.ToString());
            xmlElement.SetAttribute("DataType", this.DataType);
            xmlElement.SetAttribute("BaseType", ((int)this.BaseType).ToString());
            xmlElement.SetAttribute("InnerType", this.InnerType);
            xmlElement.SetAttribute("NotNull", this.NotNull ? "1" : "0");
            xmlElement.SetAttribute("RealName", this.RealName);
            xmlElement.SetAttribute("IfPk", this.IsPk ? "1" : "0");
            xmlElement.SetAttribute("IdxId", "0");
            xmlElement.SetAttribute("PicType", this.PicType);
            xmlElement.SetAttribute("Len", this.L.ToString());
            xmlElement.SetAttribute("Expr", this.Expr);
            xmlElement.SetAttribute("IsIdentity", this.IsIdentity ? "1" : "0");
            xmlElement.SetAttribute("Id", this.Id.ToString());
            xmlElement.SetAttribute("DataFormat", this.DataFormat);
            xmlElement.SetAttribute("Hidden", "0");
            xmlElement.SetAttribute("IsCond", "0");
            xmlElement.SetAttribute("OrdType", "0");
            // The dataType element is the only child appended, which LoadFromXml depends on when
            // it reads FirstChild.
            XmlElement xmlElement2 = x.CreateElement("dataType");
            xmlElement.AppendChild(xmlElement2);
            xmlElement2.SetAttribute("Name", this.DataType);
            xmlElement2.SetAttribute("BaseType", ((int)this.BaseType).ToString());
            xmlElement2.SetAttribute("DataDec", this.DataDec.ToString());
            xmlElement2.SetAttribute("DataLen", this.DataLen.ToString());
            xmlElement2.SetAttribute("description", this.Description);
            xmlElement2.SetAttribute("InnerType", this.InnerType);
            xmlElement2.SetAttribute("MatchPattern", this.MatchPattern);
            xmlElement2.SetAttribute("otherCanDesign", this.OtherCanDesign ? "1" : "0");
            xmlElement2.SetAttribute("PreDefined", this.PreDefined ? "1" : "0");
            xmlElement2.SetAttribute("isIdentity", this.IsIdentity ? "1" : "0");
            return xmlElement;
        }

        /// <summary>
        /// Reverses ToXmlElement. A boolean attribute is true unless it equals "0", so a missing
        /// one, which GetAttribute returns as an empty string, reads as true. Integer attributes
        /// use int.Parse and throw on empty or non-numeric text.
        /// </summary>
        internal void LoadFromXml(XmlElement e)
        {
            this.Name = e.GetAttribute("FldName");
            this.No = int.Parse(e.GetAttribute("FldNo"));
            this.DataType = e.GetAttribute("DataType");
            this.BaseType = (CESEnum_BaseType)int.Parse(e.GetAttribute("BaseType"));
            this.InnerType = e.GetAttribute("InnerType");
            this.NotNull = (e.GetAttribute("NotNull") == "0" ? false : true);
            this.RealName = e.GetAttribute("RealName");
            this.IsPk = (e.GetAttribute("IfPk") == "0" ? false : true);
            this.PicType = e.GetAttribute("PicType");
            this.L = int.Parse(e.GetAttribute("Len"));
            this.Expr = e.GetAttribute("Expr");
            this.IsIdentity = (e.GetAttribute("IsIdentity") == "0" ? false : true);
            this.DataFormat = e.GetAttribute("DataFormat");
            // The first child must be the dataType element, because the cast throws for any other
            // node type. Its Name, BaseType, InnerType and isIdentity overwrite the values just
            // read from the Field attributes.
            XmlElement xmlElement = (XmlElement)e.FirstChild;
            this.DataType = xmlElement.GetAttribute("Name");
            this.BaseType = (CESEnum_BaseType)int.Parse(xmlElement.GetAttribute("BaseType"));
            this.DataDec = int.Parse(xmlElement.GetAttribute("DataDec"));
            this.DataLen = int.Parse(xmlElement.GetAttribute("DataLen"));
            this.Description = xmlElement.GetAttribute("description");
            this.InnerType = xmlElement.GetAttribute("InnerType");
            this.MatchPattern = xmlElement.GetAttribute("MatchPattern");
            this.OtherCanDesign = (xmlElement.GetAttribute("otherCanDesign") == "0" ? false : true);
            this.PreDefined = (xmlElement.GetAttribute("PreDefined") == "0" ? false : true);
            this.IsIdentity = (xmlElement.GetAttribute("isIdentity") == "0" ? false : true);
        }
}
