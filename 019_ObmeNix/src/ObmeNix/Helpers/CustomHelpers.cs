/*
 * Renders HTML fragments for MVC views as HtmlHelper extension methods: form containers, text,
 * password and read-only boxes, drop-downs, list-row cells, field labels and controls, buttons,
 * and radio groups. Every method builds one or more TagBuilder elements, fills in attributes and
 * CSS classes from the shared UIConst and EsConst constants, renders them to a string and wraps
 * the result in MvcHtmlString so Razor emits it without encoding it again. Field controls get
 * their id from the rtFld key prefix plus the relation field id, with a row-index suffix added for
 * grid rows, and the client script finds controls by these ids and classes. All methods are static
 * and keep no state between calls.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Linq.Expressions;
using System.Web;
using System.Web.Mvc;
using System.Web.Mvc.Html;
using System.Web.Routing;

namespace ObmeNix.Helpers
{
    public static class CustomHelpers
    {
        public enum EnumControlSize
        {
            none,
            small,
            medium,
            large
        }

        public enum EnumBgColor
        {
            red,
            green,
            blue,
            yellow,
            grey
        }

        #region 窗体相关

        /// <summary>
        /// Renders a complete empty div with the input-form class, because TagBuilder.ToString
        /// writes both the opening and closing tag. The form id attribute is written only when
        /// formId is not the empty string, so the default call gives a div that carries just the
        /// class.
        /// </summary>
        public static MvcHtmlString Form_H(this HtmlHelper html, string formId = "")
        {
            TagBuilder tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_Div);
            tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Js_Class_InputForm);
            if (formId != "")
            {
                tag.Attributes.Add(EsCln2.Client.录入框架.更新面板元素Tag4Json.Str_Attri_FormId, formId);
            }
            return new MvcHtmlString(tag.ToString());
        }

        #endregion

        #region 录入控件系列

        #region -----------Kendo-样式的录入控件------------

        /// <summary>
        /// Delegates to MVC's TextBoxFor, which takes the element name, id and current value from
        /// the lambda, so this method only supplies extra attributes. When forJqm is false the
        /// shared style attribute is added; when it is true the style is left off. The placeholder
        /// attribute is added only for a non-empty string.
        /// </summary>
        public static MvcHtmlString Form_TextboxFor<TModel, TValue>(this HtmlHelper<TModel> html, Expression<Func<TModel, TValue>> expression, string placeholder = "", bool forJqm = false)
        {
            IDictionary<string, Object> htmlAttributes = new Dictionary<string, Object>();
            if (forJqm == false)
            {
                htmlAttributes.Add(EsCln2.Client.录入框架.UIConst.CSS_styleTag, EsCln2.Client.录入框架.UIConst.CSS_styleValue);
            }
            if (placeholder != "")
            {
                htmlAttributes.Add(EsCln2.Client.录入框架.UIConst.Html_placcholder, placeholder);
            }
            return InputExtensions.TextBoxFor<TModel, TValue>(html, expression, htmlAttributes);
        }

        /// <summary>
        /// Applies the same attribute rules as Form_TextboxFor but renders through PasswordFor, so
        /// the model value is shown in a password input.
        /// </summary>
        public static MvcHtmlString Form_PasswordFor<TModel, TValue>(this HtmlHelper<TModel> html, Expression<Func<TModel, TValue>> expression, string placeholder = "", bool forJqm = false)
        {
            IDictionary<string, Object> htmlAttributes = new Dictionary<string, Object>();
            if (forJqm == false)
            {
                htmlAttributes.Add(EsCln2.Client.录入框架.UIConst.CSS_styleTag, EsCln2.Client.录入框架.UIConst.CSS_styleValue);
            }
            if (placeholder != "")
            {
                htmlAttributes.Add(EsCln2.Client.录入框架.UIConst.Html_placcholder, placeholder);
            }
            return InputExtensions.PasswordFor<TModel, TValue>(html, expression, htmlAttributes);
        }

        /// <summary>
        /// Always adds the disabled-look style value and the disabled-textbox attribute set to
        /// true. There is no placeholder and no jqm switch. A new dictionary is built on each call,
        /// so attributes are never carried over from one control to the next.
        /// </summary>
        public static MvcHtmlString Form_ReadonlyFor<TModel, TValue>(this HtmlHelper<TModel> html, Expression<Func<TModel, TValue>> expression)
        {
            IDictionary<string, Object> htmlAttributes = new Dictionary<string, Object>();
            htmlAttributes.Add(EsCln2.Client.录入框架.UIConst.CSS_styleTag, EsCln2.Client.录入框架.UIConst.CSS_styleValue4Disabled);
            htmlAttributes.Add(EsCln2.Client.录入框架.UIConst.DisabledTag4Textbox, true);
            return InputExtensions.TextBoxFor<TModel, TValue>(html, expression, htmlAttributes);
        }

        /// <summary>
        /// The name argument becomes the placeholder and the id, while the name attribute is name
        /// plus Html_idSuffix, so the id and the posted name differ; for example "city" gives id
        /// "city" and name "city" followed by the suffix. options must be null or an ArrayList, and
        /// any other type makes the cast throw InvalidCastException. No blank first option is added
        /// here.
        /// </summary>
        public static MvcHtmlString Form_DropDownFor(this HtmlHelper html, string value, object options, string name)
        {
            TagBuilder tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_select);
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_placcholder, name);
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_id, name);
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_name, name + EsCln2.Client.录入框架.UIConst.Html_idSuffix);

            ArrayList dropItems;
            if (options == null)
            {
                dropItems = new ArrayList();
            }
            else
            {
                dropItems = (ArrayList)options;
            }

            StringBuilder innerHtml = new StringBuilder();
            TagBuilder tagOption = null;
            string tmpStr = "";
            foreach (object obj in dropItems)
            {
                // Each item's ToString is used both as the option value and as its visible text.
                // SetInnerText HTML-encodes the text, and a null item throws on ToString.
                tmpStr = obj.ToString();
                tagOption = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_option);
                tagOption.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_value, tmpStr);
                tagOption.SetInnerText(tmpStr);
                // The match ignores case, so value "Beijing" selects item "beijing". Every item
                // that matches is marked selected. value must not be null, because ToLower is
                // called on it for each item.
                if (tmpStr.ToLower() == value.ToLower())
                {
                    tagOption.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_selected, EsCln2.Client.录入框架.UIConst.Html_selected);
                }
                innerHtml.Append(tagOption.ToString());
            }
            tag.InnerHtml = innerHtml.ToString();
            return new MvcHtmlString(tag.ToString());
        }
        #endregion


        #region 列表显示界面元素时的布局相关

        /// <summary>
        /// Builds one column cell of a list row. The width picks the column class, so width 4 adds
        /// Css_ColPostfix followed by "4". Only align 1 right-aligns the cell, and other values are
        /// ignored. fldId is fldName, a dash and the row index, so "price" with i 3 gives
        /// "price-3". An empty fldName leaves the id empty and no id is written.
        /// </summary>
        public static MvcHtmlString LayoutItem(this HtmlHelper html, string fldName, int i, string v, int itemType, int width, int align = 0, string rtId = "", string pars = "")
        {
            TagBuilder tag = null;
            tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_Div);     //---统一采用DIV作为分栏标签
            string fldId = "";
            if (fldName != "")
            {
                fldId = fldName + '-' + i.ToString();
            }
            tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Css_ColPostfix + width.ToString());
            if (align == 1)
            { //---向右靠齐
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Css_RightAlign);
            }
            // For a telephone cell the id is put on the inner link, not on the div. The
            // right-alignment flag is passed down, so the div and the link both carry the class.
            if (itemType == (int)Enum_LayoutItemType.Tel)
            {
                tag.InnerHtml = _LayoutTel(fldId, v, align == 1);
            }
            else if (itemType == (int)Enum_LayoutItemType.Action)   // --- action 
            {
                // For an action cell v becomes the button caption and fldId is not used. pullRight
                // is passed as false, so the button never gets the right-align class even when the
                // surrounding div does.
                tag.InnerHtml = _LayoutAction(v, rtId, i, pars, false);
            }
            else
            {
                if (fldId != "")
                {
                    tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_id, fldId);
                }
                string tmp = "";
                // Only Ttitle and Description pick a display class, and any other item type leaves
                // tmp empty. The value is set with SetInnerText, so it is HTML-encoded.
                switch ((Enum_LayoutItemType)itemType)
                {
                    case Enum_LayoutItemType.Ttitle:
                        tmp = EsCln2.Client.录入框架.UIConst.HmlTag_Show4Title;
                        break;
                    case Enum_LayoutItemType.Description:
                        tmp = EsCln2.Client.录入框架.UIConst.HmlTag_Show4Des;
                        break;
                }
                tag.AddCssClass(tmp);
                tag.SetInnerText(v);
            }
            return new MvcHtmlString(tag.ToString());
        }

        /// <summary>
        /// ---电话号码输出
        /// </summary>
        /// <param name="telNumber"></param>
        /// <param name="pullRight">是否右靠齐</param>
        /// <returns></returns>
        static string _LayoutTel(string id, string telNumber, bool pullRight = false)
        {
            // Builds the icon element first, then a link whose href is "tel:" followed by the
            // number, so a tap on the cell starts a phone call on devices that handle the tel
            // scheme.
            TagBuilder tagIcon = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_I);
            tagIcon.AddCssClass(EsCln2.Client.录入框架.UIConst.Html_Icon_Tag);
            tagIcon.AddCssClass(EsCln2.Client.录入框架.UIConst.Html_Icon_TelPrefix);
            TagBuilder tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Tag_telLink);
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Href, "tel:" + telNumber);
            if (pullRight == true)
            {
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Css_RightAlign);
            }
            if (id != "")
            {
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_id, id);
            }
            // InnerHtml is assigned directly so the icon markup is kept as is, and for that reason
            // the number is encoded by hand with HtmlEncode; SetInnerText would also escape the
            // icon tag.
            tag.InnerHtml = tagIcon.ToString() + HttpUtility.HtmlEncode(telNumber);   //---将telIcon标签作为前置图片
            return tag.ToString();
        }

        /// <summary>
        /// Renders a plain button whose onclick calls the client action handler with the relation
        /// id, the row index and a parameter string.
        /// </summary>
        static string _LayoutAction(string caption, string rtId,int i, string pars = "",bool pullRight = false)
        {
            TagBuilder tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Button_Tag);
            tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Css_ButtonClass);

            if (pullRight == true)
            {
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Css_RightAlign);
            }

            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_Type, EsCln2.Client.录入框架.UIConst.Attr_TypeButton);

            // rtId is written without quotes and pars is placed between single quotes; for example
            // rtId "12", i 0 and pars "a" give CallActHandler followed by "(12,0,'a')".
            string statement = EsCln2.Client.录入框架.UIConst.CallActHandler + "(" + rtId + "," + i.ToString() + ",'" + pars + "')";
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_Onclick, statement);

            tag.SetInnerText(caption);
            return tag.ToString();
        }


        #endregion

        #region 常用的jqm的样式

        /// <summary>
        /// ---分行形式的表单（输入）：小标题（可以指定必输项）+输入框
        /// </summary>
        /// <param name="html"></param>
        /// <returns></returns>
        public static MvcHtmlString Form_FldLabel_jqm(this HtmlHelper html, int rtfId, string caption, bool required = false, string requiredPrompt = "", bool fixedOnTop = false, int rowIndex = -1)
        {
            TagBuilder tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_Label);
            // A negative rowIndex marks a stand-alone field, so rtfId 5 gives
            // Signature_rtFldPrefix followed by "5". A row index of 0 or more marks a grid row, so
            // rtfId 5 with rowIndex 2 gives the grid prefix, "5", Suffix_Rowindex and "2".
            if (rowIndex < 0)
            {
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.DataSrc, EsCln2.Client.录入框架.UIConst.Signature_rtFldPrefix + rtfId.ToString());   //---这里是用关系+字段名称标识控件
            }
            else
            {
                //---这里是用工作表实体类名+字段名称标识控件
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.DataSrc, EsCln2.Client.录入框架.UIConst.Signature_GridWs_RtFldPrefix + rtfId.ToString() + EsCln2.Client.录入框架.EsConst.Suffix_Rowindex + rowIndex.ToString());
            }

            tag.AddCssClass(EsCln2.Client.录入框架.UIConst.CSS_class_defineClientControlPrefix4Rt);
            if (fixedOnTop)
            {
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.CSS_class_AutoFixedOnTopForField);
            }
            tag.SetInnerText(caption);
            // MergeAttribute only sets the attribute when it is absent, which it always is here.
            // An empty requiredPrompt falls back to the default prompt text. The attribute is
            // written whether or not the field is required.
            tag.MergeAttribute(EsCln2.Client.录入框架.UIConst.No中文输入法Prompt, requiredPrompt == "" ? EsCln2.Client.录入框架.ExceptionNotes_zh_cn.Str_No中文输入法Prompt_default : requiredPrompt);
            if (required == true)
            {
                // The required marker span is appended after SetInnerText because SetInnerText
                // replaces InnerHtml; if the steps were swapped, the span would be lost. The span
                // is tagged with the writable-view signature in its data source attribute.
                TagBuilder tagRequired = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_Span);
                tagRequired.Attributes.Add(EsCln2.Client.录入框架.UIConst.DataSrc, EsCln2.Client.录入框架.UIConst.Signature_ViewMode_Writable);
                tagRequired.SetInnerText(EsCln2.Client.录入框架.UIConst.CHR_Required);   //---紧接手待的label之后的红色*号
                tag.InnerHtml += tagRequired.ToString();
                return new MvcHtmlString(tag.ToString());
            }
            else
            {
                return new MvcHtmlString(tag.ToString());
            }
        }

        /// <summary>
        /// The id and the name attribute share fldId. rtfId 8 with rowIndex -1 gives the rtFld
        /// prefix followed by "8", and rowIndex 1 adds Suffix_Rowindex and "1". The control is
        /// marked as a relation-field client control, and triggerAction adds the class that fires
        /// client-side calculation.
        /// </summary>
        public static MvcHtmlString Form_FldDropDown(this HtmlHelper html, int rtfId, string value, object options, bool triggerAction = false, bool readOnly = true, int rowIndex = -1)
        {
            TagBuilder tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_select);
            string fldId = "";
            if (rowIndex < 0)
            {
                fldId = EsCln2.Client.录入框架.EsConst.sysPp_KeyPrefix_rtFld + rtfId.ToString();
            }
            else
            {
                fldId = EsCln2.Client.录入框架.EsConst.sysPp_KeyPrefix_rtFld + rtfId.ToString() + EsCln2.Client.录入框架.EsConst.Suffix_Rowindex + rowIndex.ToString();
            }
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_id, fldId);
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_name, fldId);
            tag.AddCssClass(EsCln2.Client.录入框架.UIConst.CSS_class_defineClientControlPrefix4Rt);
            // The data source attribute wraps fldId between the SelfValue client prefix and
            // suffix, which ties the select back to its own field value.
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.DataSrc, EsCln2.Client.录入框架.UIConst.SelfValue_Client_rtFldPrefix + fldId + EsCln2.Client.录入框架.UIConst.SelfValue_Client_rtFldSuffix);
            if (triggerAction == true)
            {
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Js_Class_triggerCalcAction);
            }

            ArrayList dropItems;
            if (options == null)
            {
                dropItems = new ArrayList();
            }
            else
            {
                dropItems = (ArrayList)options;
            }

            // A blank first option is inserted when the list is empty or its first item is not
            // empty: ["A","B"] becomes ["","A","B"], ["","A"] stays as it is, and [] becomes [""].
            // The insert changes the caller's ArrayList, because the cast does not copy it, so a
            // second call with the same list finds the blank already there. The first item must be
            // a string or null, or the cast throws.
            if (dropItems.Count == 0 || !string.IsNullOrEmpty((string)dropItems[0]))
            {
                dropItems.Insert(0, "");
            }

            StringBuilder innerHtml = new StringBuilder();
            TagBuilder tagOption = null;
            string tmpStr = "";
            foreach (object obj in dropItems)
            {
                tmpStr = obj.ToString();
                tagOption = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_option);
                tagOption.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_value, tmpStr);
                tagOption.SetInnerText(tmpStr);
                // This match is exact and case-sensitive, unlike Form_DropDownFor. An empty value
                // selects the inserted blank option.
                if (tmpStr == value)
                {
                    tagOption.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_selected, EsCln2.Client.录入框架.UIConst.Html_selected);
                }
                innerHtml.Append(tagOption.ToString());
            }
            tag.InnerHtml = innerHtml.ToString();
            return new MvcHtmlString(tag.ToString());
        }

        /// <summary>
        /// Renders the input or textarea for one relation field. Options choose the element type,
        /// id, input type, value format, read-only state, the classes the client script checks and
        /// keyboard navigation.
        /// </summary>
        public static MvcHtmlString Form_FldControl_jqm(this HtmlHelper html, int rtfId, string value,                                                                                               
                                                                          string placeholder = "",        //---备选项1
                                                                          bool multiline = false,
                                                                          int maxLength = 0, //---备选项2
                                                                          bool isReadOnly = false,//---备选项3
                                                                          bool triggerAction = false,
                                                                          string type = "",//---备选项4
                                                                          bool required = false,
                                                                          bool locked = false,//---备选项5
                                                                          string stdtype = "",//---备选项6
                                                                          int format = 0,//---备选项7
                                                                          int rowIndex=-1,
                                                                          bool phone=false)//---备选项8
        {
            TagBuilder tag = null;
            if (multiline == true)
            {
                tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_txtarea);
            }
            else
            {
                tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_input);
            }
            string fldId = EsCln2.Client.录入框架.EsConst.sysPp_KeyPrefix_rtFld + rtfId.ToString();
            // A row index of 0 or more adds the row suffix, so rtfId 3 with rowIndex 0 gives the
            // rtFld prefix, "3", Suffix_Rowindex and "0"; the id and the name attribute stay the
            // same.
            if (rowIndex >= 0)
            {
                //---如果是网格工作表类型
                fldId = EsCln2.Client.录入框架.EsConst.sysPp_KeyPrefix_rtFld + rtfId.ToString() + EsCln2.Client.录入框架.EsConst.Suffix_Rowindex + rowIndex.ToString();
            }
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_id, fldId);
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_name, fldId);

            if (stdtype != "")
            {
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Std_type, stdtype);
            }

            // An empty type falls back to the text type, but tmpType is used only in the final
            // branch. Date and time types instead write the HTML client date or time type together
            // with a pattern attribute.
            string tmpType = type;
            if (type == "")
            {
                tmpType = EsCln2.Client.录入框架.UIConst.Attr_TypeText;
            }
            if (type == EsCln2.Client.录入框架.UIConst.Attr_TypeDate)
            {
                //---日期型的控件比较特殊，用jqm的时候，要设置input类型为date,但无数据校验
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_Type, EsCln2.Client.录入框架.UIConst.Attr_Type_HtmlClientDate);
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Attr_pattern, EsCln2.Client.录入框架.UIConst.Attr_pattern_Date);
            }
            else if (type == EsCln2.Client.录入框架.UIConst.Attr_TypeTime)
            {
                //---时间类型的控件比较特殊，用jqm的时候，要设置input类型为time,但无数据校验
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_Type, EsCln2.Client.录入框架.UIConst.Attr_Type_HtmlClientTime);
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Attr_pattern, EsCln2.Client.录入框架.UIConst.Attr_pattern_Time);
            }
            else
            {
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_Type, tmpType);
            }

            //---2015年9月27日添加，因为jqm框架中，input type="time|date"是知识界面风格，但并不限制数据类型，因此需确保赋初值为24HH:mm:ss的值
            if (type == EsCln2.Client.录入框架.UIConst.Attr_TypeDate && value!="")
            {
                // Convert.ToDateTime parses with the current culture and throws FormatException on
                // text it cannot read. The parsed date is then written again in the client date
                // format.
                DateTime d = Convert.ToDateTime(value);
                value = d.ToString(EsCln2.Client.录入框架.UIConst.CLT_DataFormat_Date);
            }
            else if (type == EsCln2.Client.录入框架.UIConst.Attr_TypeTime && value!="")
            {
                // The time is formatted with the client time format and only the text after the
                // first 'T' is kept. If the format produced no 'T', index 1 would be out of range
                // and throw IndexOutOfRangeException.
                value = Convert.ToDateTime(value).ToString(EsCln2.Client.录入框架.UIConst.CLT_DataFormat_Time).Split('T')[1];
            }

            // A textarea gets the value as encoded inner text, and an input gets it as the value
            // attribute.
            if (multiline == true)
            {
                tag.SetInnerText(value);
            }
            else
            {
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Attr_Value, value);
            }
            // A maxLength of 0 or less writes no maxlength attribute.
            if (maxLength > 0)
            {
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.HTML_attr_maxlength, maxLength.ToString());
            }
            // Being read-only and being locked both make the control readonly. The telephone class
            // is added only when the control is readonly or locked, has no explicit type, and
            // phone is true.
            if (isReadOnly == true || locked == true)
            {
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.HTML_attr_readonly, EsCln2.Client.录入框架.UIConst.HTML_attr_readonly);
            }
            if (isReadOnly == true || locked == true)
            {
                if (type == "")
                {
                    if (phone == true)
                    {
                        tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Css_TelNumType);
                    }
                }
            }
            if (placeholder != "")
            {
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.HTML_attr_placeholder, placeholder);
            }
            // The row index also picks the client control class, so grid rows get the grid-managed
            // class and stand-alone fields get the plain one.
            if (rowIndex < 0)
            {
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.CSS_class_ClientControl);
            }
            else
            {
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.CSS_class_ClientControl_GridManaged);
            }
            if (triggerAction == true)
            {
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Js_Class_triggerCalcAction);
            }
            // A required field gets the required-check class and the writable-view signature in
            // its data source attribute.
            if (required == true)
            {
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Js_Class_requiredCheck);
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_dataSrc, EsCln2.Client.录入框架.UIConst.Signature_ViewMode_Writable);  //---当View设置为写态时，客户端脚本在OnLoad时才处理 “正则表达式的便捷校验机制”
            }
            if (locked == true)
            {
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Js_Class_lockedCheck);
            }

            // Only editable single-line inputs get the keypress hook. Because the handler returns
            // navigationDown's result, a false result cancels the key in the browser.
            if (multiline == false && isReadOnly == false && locked == false)
            {
                //---将录入框架js中的navigationDown函数绑定到onkeypress
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Attr_OnKeyPress, "return navigationDown(event); ");
            }
            return new MvcHtmlString(tag.ToString());
        }
        #endregion

        #region 常用的bootstrap的样式

        /// <summary>
        /// ---2015年5月22日之前使用
        /// </summary>
        /// <param name="html"></param>
        /// <param name="name"></param>
        /// <param name="value"></param>
        /// <param name="multiline"></param>
        /// <returns></returns>
        public static MvcHtmlString Form_Textbox(this HtmlHelper html,
            string name, string value, string placeholder = "", bool multiline = false
            , bool disabled = false, bool hidden = false, string className = "")
        {
            // hidden true gives the hidden type and false gives the text type. The value, id and
            // name come straight from the arguments, and the id and name are the same. A non-empty
            // className is added after the base textbox class.
            TagBuilder tag = null;

            if (multiline == true)
            {
                tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_txtarea);
            }
            else
            {
                tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_input);
            }

            if (hidden == true)
            {
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_type, EsCln2.Client.录入框架.UIConst.Html_hidden);
            }
            else
            {
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_type, EsCln2.Client.录入框架.UIConst.Html_text);
            }

            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_value, value);
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_id, name);
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_name, name);

            if (disabled == true)
            {
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_disabled, EsCln2.Client.录入框架.UIConst.Html_disabled);
            }

            if (placeholder != "")
            {
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_placcholder, placeholder);
            }

            tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Css_TextBoxClass);
            if (!string.IsNullOrEmpty(className))
            {
                tag.AddCssClass(className);
            }
            return new MvcHtmlString(tag.ToString());
        }

        /// <summary>
        /// ---2015年5月22日之前使用
        /// </summary>
        /// <param name="html"></param>
        /// <param name="text"></param>
        /// <param name="url"></param>
        /// <param name="color"></param>
        /// <param name="size"></param>
        /// <returns></returns>
        public static MvcHtmlString LinkButton(this HtmlHelper html, string text, string url, string color = "default", string size = "")
        {
            // The default color "default" adds the color prefix followed by "default", and passing
            // "" skips the color class. A non-empty size adds the size class. The text is encoded
            // through SetInnerText.
            TagBuilder tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Tag_a);
            if (color != "")
            {
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Css_App_TextbtnPrefix + color);
            }
            if (size != "")
            {
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Css_App_TextbtnSuffix + size);
            }
            tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Css_TextBoxClass);
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Href, url);
            tag.SetInnerText(text);
            return new MvcHtmlString(tag.ToString());
        }

        /// <summary>
        /// ---2015年5月22日之前使用
        /// </summary>
        /// <param name="html"></param>
        /// <param name="name"></param>
        /// <param name="txt"></param>
        /// <param name="color"></param>
        /// <param name="size"></param>
        /// <returns></returns>
        public static MvcHtmlString SubmitButton(this HtmlHelper html, string name, string txt, string color = "default", string size = "")
        {
            // Renders a submit button. Its name and value attributes are sent with the form when
            // this button submits it, so the posted pair shows which button was used; the caption
            // is passed in as the value.
            TagBuilder tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_button);
            if (color != "")
            {
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Css_App_TextbtnPrefix + color);
            }
            if (size != "")
            {
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Css_App_TextbtnSuffix + size);
            }
            tag.AddCssClass(EsCln2.Client.录入框架.UIConst.CSS_class_ActionButtonMain);
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_type, EsCln2.Client.录入框架.UIConst.Html_submit);
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_name, name);
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_value, txt);
            return new MvcHtmlString(tag.ToString());
        }


        #endregion
        #endregion

        #region 表单的列表视（Form List View）的录入项样式
        /// <summary>
        /// Chooses the element by showType. A QR code hides the value in an attribute, an HTML tag
        /// type stores it in an attribute with no-wrap styling, and plain or warning text shows it
        /// with inline style built from color, size and spacing.
        /// </summary>
        public static MvcHtmlString FormList_FldControl(this HtmlHelper html, Enum_ListItemType showType, string value, string color = "#000000", int font_size = 1,string title="",bool keepSpace=false)
        {
            TagBuilder tag = null;
            if (showType == Enum_ListItemType.QRCode)
            {

                // The value goes only into the QR content attribute and is not shown as text.
                tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Tag_DebugInfo_hidden); // ---不展示值，仅客户端js使用
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Attr_QRCodeContent, value);
            }
            else if (showType == Enum_ListItemType.HtmlTag)
            {
                // The value is stored in the Login_AppName attribute. No inner text or style is
                // written.
                tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Tag_DebugInfo_plain);
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Css_ClassToPreventWordWrap);
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Login_AppName, value);
            }
            else //--- str, STR_KeyValue
            {
                // Only PlainText and 红色警告 assign a tag here. Any other showType leaves tag null,
                // so the title check and SetInnerText below throw NullReferenceException.
                if (showType == Enum_ListItemType.PlainText)
                {
                    tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Tag_DebugInfo_plain);
                }
                else if (showType == Enum_ListItemType.红色警告)
                {
                    tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_DivPlaintext_redWarning);
                }
                if (title != "")
                {
                    tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Title, title);  //---鼠标指着时，显示标题栏
                    // Title "Qty" with value "5" gives "Qty", the key-value separator, then "5" as
                    // the shown text.
                    value = title + EsCln2.Client.录入框架.UIConst.Str_KeyValueSeperator + value;//---采用k: v的格式，加入标题内容
                }
                
                tag.SetInnerText(value);
                string styleDef = "";
                // The color is added only when it differs from the IconColor_Black constant; for
                // example "#ff0000" adds FontStyle_Color, ":#ff0000" and Suffix_StyleAssign.
                if (color != EsCln2.Client.录入框架.UIConst.IconColor_Black)   //---默认字体颜色是黑色
                {
                    styleDef = styleDef +EsCln2.Client.录入框架.UIConst.FontStyle_Color +":"+ color + EsCln2.Client.录入框架.UIConst.Suffix_StyleAssign;
                }
                // font_size is compared with the enum values for large and small, and any other
                // number adds no size style.
                if (font_size == (int)Enum_ListItemFontSize.大)
                {
                    styleDef += EsCln2.Client.录入框架.UIConst.FontStyle_Size_Larger;  //---如果字体大小大于1，则样式系统增加一个“字号加大”的配置项
                }
                else if (font_size == (int)Enum_ListItemFontSize.小)
                {
                    styleDef += EsCln2.Client.录入框架.UIConst.FontStyle_Size_Samller;  //---如果字体大小小于1，则样式系统增加一个“字号减少”的配置项
                }

                if (keepSpace)
                {
                    styleDef += EsCln2.Client.录入框架.UIConst.FontStyle_NoTrim;
                }
                // The style attribute is always written, even when styleDef is empty.
                tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.StyleTag5Label, styleDef);
            }
            return new MvcHtmlString(tag.ToString());
        }

        /// <summary>
        /// ---展开形式的单选项列表，选中值保存在隐藏的录入控件中
        /// </summary>
        public static MvcHtmlString Form_FldDropDown_expanded(this HtmlHelper html, int rtfId, string value, object options, bool triggerAction = false, bool readOnly = true)
        {
            // Renders a jqm control-group fieldset with one radio button and label for each
            // option, followed by a hidden input that holds the chosen value.
            TagBuilder tag = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_fieldset);
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_id, EsCln2.Client.录入框架.UIConst.RadioGroup_IdPrefix + rtfId.ToString());
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_name, EsCln2.Client.录入框架.UIConst.RadioGroup_IdPrefix + rtfId.ToString());
            tag.Attributes.Add(EsCln2.Client.录入框架.UIConst.Attr_DataRole, EsCln2.Client.录入框架.UIConst.Attr_DataRole_ControlGroup);
            tag.AddCssClass(EsCln2.Client.录入框架.UIConst.CSS_class_ClientControl);
            if (triggerAction == true)
            {
                tag.AddCssClass(EsCln2.Client.录入框架.UIConst.Js_Class_triggerCalcAction);
            }

            ArrayList dropItems;
            if (options == null)
            {
                dropItems = new ArrayList();
            }
            else
            {
                dropItems = (ArrayList)options;
            }

            // The same blank-option rule as Form_FldDropDown applies, with the same change to the
            // caller's list, so the first radio button is the blank one at index 0.
            if (dropItems.Count == 0 || !string.IsNullOrEmpty((string)dropItems[0]))
            {
                dropItems.Insert(0, "");
            }

            StringBuilder innerHtml = new StringBuilder();
            TagBuilder tagRadio = null;
            string tmpStr = "";
            int index = 0;
            TagBuilder tagLabel;
            foreach (object obj in dropItems)
            {
                tmpStr = obj.ToString();
                tagRadio = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_input);
                tagRadio.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_Type, EsCln2.Client.录入框架.UIConst.Attr_TypeRadio);
                tagRadio.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_value, tmpStr);
                // All radio buttons share one name, so only one of them can be checked. Each id
                // adds the item index, so rtfId 7 at index 2 gives RadioItem_IdPrefix, "7", the
                // separator and "2".
                tagRadio.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_name, EsCln2.Client.录入框架.UIConst.RadioItem_NamePrefix + rtfId.ToString());
                tagRadio.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_id, EsCln2.Client.录入框架.UIConst.RadioItem_IdPrefix + rtfId.ToString() + EsCln2.Client.录入框架.UIConst.RadioItem_IndexSeperator + index);
                if (tmpStr == value)
                {
                    tagRadio.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_checked, EsCln2.Client.录入框架.UIConst.Html_checked);
                }

                tagLabel = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_Label);
                // The label's for attribute repeats the radio id built above, so a click on the
                // label selects its radio button.
                tagLabel.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_for, EsCln2.Client.录入框架.UIConst.RadioItem_IdPrefix + rtfId.ToString() + EsCln2.Client.录入框架.UIConst.RadioItem_IndexSeperator + index);
                tagLabel.AddCssClass(EsCln2.Client.录入框架.UIConst.Css_RadioLabel);
                tagLabel.SetInnerText(tmpStr);

                innerHtml.Append(tagRadio.ToString());
                innerHtml.Append(tagLabel.ToString());
                index++;
            }

            //---隐藏的录入控件，保存选中的值
            TagBuilder tagValue = new TagBuilder(EsCln2.Client.录入框架.UIConst.Html_input);
            tagValue.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_Type, EsCln2.Client.录入框架.UIConst.Html_hidden);
            // The hidden input's id is the rtFld prefix plus rtfId, with Suffix_Writable added
            // only when readOnly is false; rtfId 7 with readOnly false gives the prefix, "7" and
            // Suffix_Writable. It starts with the passed value, whether or not any radio button
            // matched it.
            string fldId = EsCln2.Client.录入框架.EsConst.sysPp_KeyPrefix_rtFld + rtfId.ToString() + (readOnly ? "" : EsCln2.Client.录入框架.UIConst.Suffix_Writable);
            tagValue.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_id, fldId);
            tagValue.Attributes.Add(EsCln2.Client.录入框架.UIConst.Html_name, fldId);
            tagValue.AddCssClass(EsCln2.Client.录入框架.UIConst.CSS_class_ClientControl);
            tagValue.Attributes.Add(EsCln2.Client.录入框架.UIConst.Attr_DataRole, EsCln2.Client.录入框架.UIConst.Attr_DataRole_None);
            tagValue.Attributes.Add(EsCln2.Client.录入框架.UIConst.Attr_Value, value);
            innerHtml.Append(tagValue.ToString());

            tag.InnerHtml = innerHtml.ToString();
            return new MvcHtmlString(tag.ToString());
        }

        #endregion
    }
}
