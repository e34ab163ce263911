using System;

// ObmeNix hides some of its strings (WiDealer's table and field names, the resource keys of LocalizedStrings) behind
// look-ups that are not in the repository. These members only let the files that call them build: they decode
// nothing, and a call fails, saying which look-up it stands for.
namespace eibMRcQ0Ks0IoRspGg
{
    internal static class e4C95TCrIaf4yGe7oL
    {
        internal static string e6ehhpDAp(int id)
        {
            throw new NotSupportedException("hidden string " + id + " (e4C95TCrIaf4yGe7oL.e6ehhpDAp): its table is not in the repository");
        }
    }
}

// ESListDesigner's messages come from a resource string table (ObmeNix.Library) that is not in the repository.
namespace ObmeNix.Library
{
    internal static class CommonLib
    {
        internal static string GetResourceString(int id)
        {
            throw new NotSupportedException("resource string " + id + " (ObmeNix.Library.CommonLib.GetResourceString): its table is not in the repository");
        }
    }
}

namespace KeyTable
{
    internal static class ResourceKeys
    {
        internal static string GetKey(int id)
        {
            throw new NotSupportedException("hidden resource key " + id + " (KeyTable.ResourceKeys.GetKey): its table is not in the repository");
        }
    }
}

// The input framework's constant tables (EsCln2.Client.录入框架: UIConst, EsConst …), which CustomHelpers' HTML helpers
// read, are not in the repository: each member fails when read, saying which table it stands for.
namespace EsCln2.Client.录入框架
{
    internal static class EsConst
    {
        static string Absent(string name) { throw new System.NotSupportedException("constant " + name + " (EsCln2.Client.录入框架.EsConst): its table is not in the repository"); }
        internal static string Suffix_Rowindex { get { return Absent("Suffix_Rowindex"); } }
        internal static string sysPp_KeyPrefix_rtFld { get { return Absent("sysPp_KeyPrefix_rtFld"); } }
    }
    internal static class ExceptionNotes_zh_cn
    {
        static string Absent(string name) { throw new System.NotSupportedException("constant " + name + " (EsCln2.Client.录入框架.ExceptionNotes_zh_cn): its table is not in the repository"); }
        internal static string Str_No中文输入法Prompt_default { get { return Absent("Str_No中文输入法Prompt_default"); } }
    }
    internal static class UIConst
    {
        static string Absent(string name) { throw new System.NotSupportedException("constant " + name + " (EsCln2.Client.录入框架.UIConst): its table is not in the repository"); }
        internal static string Attr_DataRole { get { return Absent("Attr_DataRole"); } }
        internal static string Attr_DataRole_ControlGroup { get { return Absent("Attr_DataRole_ControlGroup"); } }
        internal static string Attr_DataRole_None { get { return Absent("Attr_DataRole_None"); } }
        internal static string Attr_OnKeyPress { get { return Absent("Attr_OnKeyPress"); } }
        internal static string Attr_QRCodeContent { get { return Absent("Attr_QRCodeContent"); } }
        internal static string Attr_TypeButton { get { return Absent("Attr_TypeButton"); } }
        internal static string Attr_TypeDate { get { return Absent("Attr_TypeDate"); } }
        internal static string Attr_TypeRadio { get { return Absent("Attr_TypeRadio"); } }
        internal static string Attr_TypeText { get { return Absent("Attr_TypeText"); } }
        internal static string Attr_TypeTime { get { return Absent("Attr_TypeTime"); } }
        internal static string Attr_Type_HtmlClientDate { get { return Absent("Attr_Type_HtmlClientDate"); } }
        internal static string Attr_Type_HtmlClientTime { get { return Absent("Attr_Type_HtmlClientTime"); } }
        internal static string Attr_Value { get { return Absent("Attr_Value"); } }
        internal static string Attr_pattern { get { return Absent("Attr_pattern"); } }
        internal static string Attr_pattern_Date { get { return Absent("Attr_pattern_Date"); } }
        internal static string Attr_pattern_Time { get { return Absent("Attr_pattern_Time"); } }
        internal static string Button_Tag { get { return Absent("Button_Tag"); } }
        internal static string CHR_Required { get { return Absent("CHR_Required"); } }
        internal static string CLT_DataFormat_Date { get { return Absent("CLT_DataFormat_Date"); } }
        internal static string CLT_DataFormat_Time { get { return Absent("CLT_DataFormat_Time"); } }
        internal static string CSS_class_ActionButtonMain { get { return Absent("CSS_class_ActionButtonMain"); } }
        internal static string CSS_class_AutoFixedOnTopForField { get { return Absent("CSS_class_AutoFixedOnTopForField"); } }
        internal static string CSS_class_ClientControl { get { return Absent("CSS_class_ClientControl"); } }
        internal static string CSS_class_ClientControl_GridManaged { get { return Absent("CSS_class_ClientControl_GridManaged"); } }
        internal static string CSS_class_defineClientControlPrefix4Rt { get { return Absent("CSS_class_defineClientControlPrefix4Rt"); } }
        internal static string CSS_styleTag { get { return Absent("CSS_styleTag"); } }
        internal static string CSS_styleValue { get { return Absent("CSS_styleValue"); } }
        internal static string CSS_styleValue4Disabled { get { return Absent("CSS_styleValue4Disabled"); } }
        internal static string CallActHandler { get { return Absent("CallActHandler"); } }
        internal static string Css_App_TextbtnPrefix { get { return Absent("Css_App_TextbtnPrefix"); } }
        internal static string Css_App_TextbtnSuffix { get { return Absent("Css_App_TextbtnSuffix"); } }
        internal static string Css_ButtonClass { get { return Absent("Css_ButtonClass"); } }
        internal static string Css_ClassToPreventWordWrap { get { return Absent("Css_ClassToPreventWordWrap"); } }
        internal static string Css_ColPostfix { get { return Absent("Css_ColPostfix"); } }
        internal static string Css_RadioLabel { get { return Absent("Css_RadioLabel"); } }
        internal static string Css_RightAlign { get { return Absent("Css_RightAlign"); } }
        internal static string Css_TelNumType { get { return Absent("Css_TelNumType"); } }
        internal static string Css_TextBoxClass { get { return Absent("Css_TextBoxClass"); } }
        internal static string DataSrc { get { return Absent("DataSrc"); } }
        internal static string DisabledTag4Textbox { get { return Absent("DisabledTag4Textbox"); } }
        internal static string FontStyle_Color { get { return Absent("FontStyle_Color"); } }
        internal static string FontStyle_NoTrim { get { return Absent("FontStyle_NoTrim"); } }
        internal static string FontStyle_Size_Larger { get { return Absent("FontStyle_Size_Larger"); } }
        internal static string FontStyle_Size_Samller { get { return Absent("FontStyle_Size_Samller"); } }
        internal static string HTML_attr_maxlength { get { return Absent("HTML_attr_maxlength"); } }
        internal static string HTML_attr_placeholder { get { return Absent("HTML_attr_placeholder"); } }
        internal static string HTML_attr_readonly { get { return Absent("HTML_attr_readonly"); } }
        internal static string HmlTag_Show4Des { get { return Absent("HmlTag_Show4Des"); } }
        internal static string HmlTag_Show4Title { get { return Absent("HmlTag_Show4Title"); } }
        internal static string Href { get { return Absent("Href"); } }
        internal static string Html_Div { get { return Absent("Html_Div"); } }
        internal static string Html_DivPlaintext_redWarning { get { return Absent("Html_DivPlaintext_redWarning"); } }
        internal static string Html_I { get { return Absent("Html_I"); } }
        internal static string Html_Icon_Tag { get { return Absent("Html_Icon_Tag"); } }
        internal static string Html_Icon_TelPrefix { get { return Absent("Html_Icon_TelPrefix"); } }
        internal static string Html_Label { get { return Absent("Html_Label"); } }
        internal static string Html_Onclick { get { return Absent("Html_Onclick"); } }
        internal static string Html_Span { get { return Absent("Html_Span"); } }
        internal static string Html_Type { get { return Absent("Html_Type"); } }
        internal static string Html_button { get { return Absent("Html_button"); } }
        internal static string Html_checked { get { return Absent("Html_checked"); } }
        internal static string Html_dataSrc { get { return Absent("Html_dataSrc"); } }
        internal static string Html_disabled { get { return Absent("Html_disabled"); } }
        internal static string Html_fieldset { get { return Absent("Html_fieldset"); } }
        internal static string Html_for { get { return Absent("Html_for"); } }
        internal static string Html_hidden { get { return Absent("Html_hidden"); } }
        internal static string Html_id { get { return Absent("Html_id"); } }
        internal static string Html_idSuffix { get { return Absent("Html_idSuffix"); } }
        internal static string Html_input { get { return Absent("Html_input"); } }
        internal static string Html_name { get { return Absent("Html_name"); } }
        internal static string Html_option { get { return Absent("Html_option"); } }
        internal static string Html_placcholder { get { return Absent("Html_placcholder"); } }
        internal static string Html_select { get { return Absent("Html_select"); } }
        internal static string Html_selected { get { return Absent("Html_selected"); } }
        internal static string Html_submit { get { return Absent("Html_submit"); } }
        internal static string Html_text { get { return Absent("Html_text"); } }
        internal static string Html_txtarea { get { return Absent("Html_txtarea"); } }
        internal static string Html_type { get { return Absent("Html_type"); } }
        internal static string Html_value { get { return Absent("Html_value"); } }
        internal static string IconColor_Black { get { return Absent("IconColor_Black"); } }
        internal static string Js_Class_InputForm { get { return Absent("Js_Class_InputForm"); } }
        internal static string Js_Class_lockedCheck { get { return Absent("Js_Class_lockedCheck"); } }
        internal static string Js_Class_requiredCheck { get { return Absent("Js_Class_requiredCheck"); } }
        internal static string Js_Class_triggerCalcAction { get { return Absent("Js_Class_triggerCalcAction"); } }
        internal static string Login_AppName { get { return Absent("Login_AppName"); } }
        internal static string No中文输入法Prompt { get { return Absent("No中文输入法Prompt"); } }
        internal static string RadioGroup_IdPrefix { get { return Absent("RadioGroup_IdPrefix"); } }
        internal static string RadioItem_IdPrefix { get { return Absent("RadioItem_IdPrefix"); } }
        internal static string RadioItem_IndexSeperator { get { return Absent("RadioItem_IndexSeperator"); } }
        internal static string RadioItem_NamePrefix { get { return Absent("RadioItem_NamePrefix"); } }
        internal static string SelfValue_Client_rtFldPrefix { get { return Absent("SelfValue_Client_rtFldPrefix"); } }
        internal static string SelfValue_Client_rtFldSuffix { get { return Absent("SelfValue_Client_rtFldSuffix"); } }
        internal static string Signature_GridWs_RtFldPrefix { get { return Absent("Signature_GridWs_RtFldPrefix"); } }
        internal static string Signature_ViewMode_Writable { get { return Absent("Signature_ViewMode_Writable"); } }
        internal static string Signature_rtFldPrefix { get { return Absent("Signature_rtFldPrefix"); } }
        internal static string Std_type { get { return Absent("Std_type"); } }
        internal static string Str_KeyValueSeperator { get { return Absent("Str_KeyValueSeperator"); } }
        internal static string StyleTag5Label { get { return Absent("StyleTag5Label"); } }
        internal static string Suffix_StyleAssign { get { return Absent("Suffix_StyleAssign"); } }
        internal static string Suffix_Writable { get { return Absent("Suffix_Writable"); } }
        internal static string Tag_DebugInfo_hidden { get { return Absent("Tag_DebugInfo_hidden"); } }
        internal static string Tag_DebugInfo_plain { get { return Absent("Tag_DebugInfo_plain"); } }
        internal static string Tag_a { get { return Absent("Tag_a"); } }
        internal static string Tag_telLink { get { return Absent("Tag_telLink"); } }
        internal static string Title { get { return Absent("Title"); } }
    }
    internal static class 更新面板元素Tag4Json
    {
        static string Absent(string name) { throw new System.NotSupportedException("constant " + name + " (EsCln2.Client.录入框架.更新面板元素Tag4Json): its table is not in the repository"); }
        internal static string Str_Attri_FormId { get { return Absent("Str_Attri_FormId"); } }
    }
}

// EsConnHelper's resource names (ResID) are another version's table, not in the repository: a member fails when read.
namespace ObmeNix.Resource
{
    internal static class ResID
    {
        internal static string TipException_NotSupportedFunc { get { throw new System.NotSupportedException("constant TipException_NotSupportedFunc (ObmeNix.Resource.ResID): its table is not in the repository"); } }
    }
}
