/// <summary>
/// Negative values mark hidden or non-editable styles, and textbox starts the editable ones at
/// zero.
/// </summary>
public enum CESEnum_ESWebCoreEditStyle{
		DisplayNone = -5,
        VisibitiHidden = -4,
        hiddenV = -3,
        cantEdit = -1,
		textbox,
		dropdown,
		tree,
		list,
        dynamic,
        k2dBarcodeUseTypeEncode,
    	k2dBarcodeUseTypeDecode,
		sign,
        infoCollection
	};
