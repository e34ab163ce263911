namespace EsWeb.Utility.ESWebCore {
    //ES Excel Control Type Structure
    //	int			lTemplCtrlType;		// 서식 컨트롤 속성 
    public enum CESxlEnum_ctlType
    {
        /// <summary>
        /// The negative values mean the control is hidden or takes no input. -2, 1, 2, 7 and 8 are
        /// unassigned, so a cast from stored data can give an unnamed value.
        /// </summary>
        eXlHidden = -3,                        //	숨김 
        eXlReadOnly = -1,                        //	회계마감 또는 퇴직자(입력불가) 
        eXlGeneral = 0,                        //	일반 Input   Control 가능 textbox
        eXlDropDown = 3,                        //	콤보박스(드롭다운)
        eXlTree = 4,                        //	Tree관계	
        eXlListSel = 5,                        //	듀얼리스박스
        eXlDynamic = 6,                        //	Dynamic  Change	(드롭다운 + 리스트) 
        /// <summary>
        /// There is a gap at 7 and 8, so each value must be kept as written.
        /// </summary>
        eXlInfoCollection = 9,                        //	정보 수집 
        eXlPic = 10,                       //	그림 Ctrl
        eXlLink = 11,                       //	Link Ctrl
        eXlDate = 12,                       //	Date Ctrl
        eXlSignature = 13,                       //	Signature Ctrl
        eXlOCR = 14,
    };
}
