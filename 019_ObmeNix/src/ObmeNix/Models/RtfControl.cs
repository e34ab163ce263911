/*
 * Carries one input field's settings for a form: its type, value, source, validation, display and
 * lookup options. TypeStr turns the special base type into a short bracketed label.
 */
using System.Web;
using System.Web.Mvc;
using ESCore3;
namespace ObmeNix.Models
{
    public class RtfControl
    {
        public int RtfId { get; set; }
        public string Name { get; set; }
        public CESEnum_BaseType BaseType { get; set; }
        public CESEnum_SpecialBaseType SpecialBaseType { get; set; }
        public string Value { get; set; }
        public string Source { get; set; }
        public int Length { get; set; }
        public bool Required { get; set; }
        public string RequiredPrompt { get; set; }
        public CESEnum_InputDsType InputDsType { get; set; }
        public string InputDsName { get; set; }
        public bool Hidden { get; set; }
        public bool Locked { get; set; }
        public object DdOptions { get; set; }
        public bool Readonly { get; set; }
        public bool QryOnly { get; set; }
        public string openLinkParam { get; set; }
        public bool Expand { get; set; }
        public bool Phone { get; set; }
        public int format { get; set; }
        public bool TriggerAction { get; set; }
        public bool MultiSelList { get; set; }
        public int Dvt { get; set; }
        public MbInventoryList StdList { get; set; }
        public bool IsQry { get; set; }
        public string Style { get; set; }
        public string TitleStyle { get; set; }
        public string Attrs { get; set; }

        /// <summary>
        /// RequiredPrompt starts as an empty string rather than null, and all other properties keep
        /// their defaults.
        /// </summary>
        public RtfControl()
        {
            RequiredPrompt = "";
        }


        /// <summary>
        /// Read-only and computed on each read from SpecialBaseType alone. For example, cst_YesNo
        /// gives "(Yes-No)", the four selection kinds, fixed or free, all give "(Selection)", and
        /// any other value gives an empty string.
        /// </summary>
        public string TypeStr
        {
            get
            {
                string c_html_bool = "";
                switch (SpecialBaseType)
                {
                    // cst_TrueFalse and cst_YesNo get distinct labels that name their two answers.
                    case CESEnum_SpecialBaseType.cst_TrueFalse:
                        c_html_bool = "(True-False)";
                        break;
                    case CESEnum_SpecialBaseType.cst_YesNo:
                        c_html_bool = "(Yes-No)";
                        break;
                    // cst_Select and cst_MbNo get the same label as the free kinds below, so the
                    // label does not tell fixed and free selections apart.
                    case CESEnum_SpecialBaseType.cst_Select:
                    case CESEnum_SpecialBaseType.cst_MbNo:
                        c_html_bool = "(Selection)";
                        break;
                    case CESEnum_SpecialBaseType.cst_FreeSelect:
                    case CESEnum_SpecialBaseType.cst_FreeNo:
                        c_html_bool = "(Selection)";
                        break;
                    default:
                        c_html_bool = "";
                        break;
                }
                return c_html_bool;
            }
        }
    }
}
