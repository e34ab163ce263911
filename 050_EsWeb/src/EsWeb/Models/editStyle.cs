/*
 * Lists the editor kinds a field can have. Negative values hide the field or block editing, while
 * zero and above pick an input control such as textbox, dropdown, tree, barcode or sign.
 */
namespace EsWeb.Models {
    /// <summary>
    /// editCtrlStlye list
    /// editCtrlStyle.h
    /// </summary>
    public enum editStyle
    {
        /// <summary>
        /// Three members (-5, -4 and -3) all carry the hidden comment, and no member uses -2, so
        /// casting -2 gives an unnamed value.
        /// </summary>
        DisplayNone = -5,                                               //숨김
        VisibitiHidden = -4,                                            //숨김

        hiddenV = -3,                                                   //숨김
        cantEdit = -1,                                                  //변경불가
        /// <summary>
        /// textbox is 0, so default(editStyle) is textbox.
        /// </summary>
        textbox = 0,                                                    //textbox
        dropdown = 1,                                                   //dropdown
        tree = 2,                                                       //트리구조
        list = 3,                                                       //목록
        dynamic = 4,                                                    //동적화
        k2dBarcodeUseTypeEncode = 5,                                    //바코드
        k2dBarcodeUseTypeDecode = 6,                                    //바코드
        sign = 7,                                                       //서명
        infoCollection =8,                                              //정보수집
        formControl =9,                                                 //Form control
    }
}
