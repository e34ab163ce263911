/*
 * Holds plain data for form layout and for the items placed in a range. DynamicLayout keeps public
 * fields, and MbRangeItem wraps private fields in get/set properties that store and return values
 * with no checks or conversions. Nothing here computes, validates or calls other code, so any rule
 * on these values lives in the code that fills and reads them.
 */
namespace ES.Model
{
    /// <summary>
    /// Has only public fields and no constructor, so its strings start as null and ScenarioType
    /// starts as 0 until a caller assigns them.
    /// </summary>
    public class DynamicLayout
    {
        public string Fid;
        public string FidName;
        public string HiddenFldNames;
        public string HiddenFlds;
        public string Wftid;
        public int ScenarioType;
        public string Label;
        public string V;
    }

    //列表与范围关系
    public class MbRangeItem
    {
        /// <summary>
        /// The backing fields start at their defaults: 0 for ints, null for strings and the list
        /// reference, false for notNull, and the zero value for each enum. An item built without
        /// setting them reports those values through its properties.
        /// </summary>
        int itemId;
        int rangeId;
        int rtfId;
        string title;
        int fldOrder;
        int rttId;
        int listId;
        MbInventoryList stdList;
        string style;
        string attrs;
        int onlyCamera;
        int baseType;
        int hidden;
        int colSpan;
        string inputStyle;
        string dynamicLayout;
        int hideLabel;
        int headMark;
        bool notNull;
        int stdId;
        CESEnum_StdType stdType;
        string aliasOrName;
        Enum_MbInventoryItemAdvShowType showType;
        string dataType;
        int chartId;
        string switchOpt;
        string taOpt;
        string styleFactor;

		//属性	
		public int ItemId { get { return itemId; } set { itemId = value; } }
		public int RangeId { get { return rangeId; } set { rangeId = value; } }
		public int RtfId { get { return rtfId; } set { rtfId = value; } }
		public string Title { get { return title; } set { title = value; } }
		public int FldOrder { get { return fldOrder; } set { fldOrder = value; } }
		public int RttId { get { return rttId; } set { rttId = value; } }
		public int ListId { get { return listId; } set { listId = value; } }
		public MbInventoryList StdList { get { return stdList; } set { stdList = value; } }
		public string Style { get { return style; } set { style = value; } }
		public string Attrs { get { return attrs; } set { attrs = value; } }
		/// <summary>
		/// OnlyCamera, Hidden, HideLabel and HeadMark are ints, not bools, and their setters accept
		/// any int, including negatives, without a range check.
		/// </summary>
		public int OnlyCamera { get { return onlyCamera; } set { onlyCamera = value; } }
		public int BaseType { get { return baseType; } set { baseType = value; } }
		public int Hidden { get { return hidden; } set { hidden = value; } }
		public int ColSpan { get { return colSpan; } set { colSpan = value; } }
		public string InputStyle { get { return inputStyle; } set { inputStyle = value; } }
		/// <summary>
		/// Holds a raw string, and nothing in this class turns it into a DynamicLayout object.
		/// </summary>
		public string DynamicLayout { get { return dynamicLayout; } set { dynamicLayout = value; } }
		public int HideLabel { get { return hideLabel; } set { hideLabel = value; } }
        public int HeadMark { get { return headMark; } set { headMark = value; } }
        public bool NotNull { get { return notNull; } set { notNull = value; } }
        public int StdId { get { return stdId; } set { stdId = value; } }
        public CESEnum_StdType StdType { get { return stdType; } set { stdType = value; } }
        /// <summary>
        /// This lower-case property wraps the aliasOrName field, and callers must use the name
        /// fldAliasOrName as it is spelled.
        /// </summary>
        public string fldAliasOrName { get { return aliasOrName; } set { aliasOrName = value; } }
        public Enum_MbInventoryItemAdvShowType ShowType { get { return showType; } set { showType = value; } }
        public string DataType { get { return dataType; } set { dataType = value; } }
        public int ChartId { get { return chartId; } set { chartId = value; } }
        public string SwitchOpt { get { return switchOpt; } set { switchOpt = value; } }
        public string TAOpt { get { return taOpt; } set { taOpt = value; } }
        public string StyleFactor { get { return styleFactor; } set { styleFactor = value; } }
        /// <summary>ObmeNix's item settings: a phone number (dialled on the phone), shown expanded, the title's style.</summary>
        public int Phone { get; set; }
        /// <summary>
        /// Phone, Expand and TitleStyle are auto-properties with no field declared here, unlike the
        /// members above. They default to 0, 0 and null.
        /// </summary>
        public int Expand { get; set; }
        public string TitleStyle { get; set; }

    }

}
