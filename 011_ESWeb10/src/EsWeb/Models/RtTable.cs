/*
 * Converts ESRtTable and ESRtField objects into RtTable and RtFld models and decides how each
 * field is edited. RtTable's constructor copies the table's name and id and wraps every source
 * field in an RtFld. RtFld copies the field's type, standard and prompt settings, and starts with
 * an empty RtLocation and FldUiProp. FldUiProp turns an edit-style code into an InputDsType
 * through Refresh, and Init may then override that type from the special base type. InputDsName,
 * Hidden and Locked are all read back from InputDsType.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace EsWeb.Models
{
    public class RtTable
    {

        public RtTable()
        {
            Fields = new RtFlds();
        }



        /// <summary>
        /// MultiRecords is true when the table's style, taken as a number, is above 1. The chained
        /// constructor has already created the empty Fields list that the loop fills.
        /// </summary>
        public RtTable( ESRtTable tbl ) : this()
        {
            Name = tbl.Name;
            MultiRecords = (int)tbl.Style > 1;
            foreach( ESRtField f in tbl.Fields )
            {
                Fields.Add(new RtFld(f));
            }
            RttId = tbl.Id;
        }

        public RtFlds Fields { get; set; }

        /// <summary>
        /// Returns the first field whose name matches exactly, or null when none does.
        /// </summary>
        public RtFld Flds ( string fldName )
        {
            return Fields.Where(m => m.FldName == fldName).FirstOrDefault();
        }

        /// <summary>
        /// Returns the live list, so changes made through it change the table's fields.
        /// </summary>
        public List<RtFld> Flds()
        {
            return Fields;
        }

        /// <summary>
        /// The index is zero-based into Fields, and an index out of range throws.
        /// </summary>
        public RtFld Flds(int index)
        {
            return Fields[index];
        }

        public int FldCount
        {
            get
            {
                return Fields.Count;
            }
        }


        public bool MultiRecords { get; set; }
        public int RttId { get; set; }

        public void AddFld( RtFld f)
        {
            Fields.Add( f );
        }

        public String Name { get; set; }


    }

    public class RtFlds : List<RtFld>
    {
        public RtFlds()
        {

        }
    }

    public class RtFld
    {
        public RtFld()
        {
            Location = new RtLocation();
            UiProp = new FldUiProp();
        }

        /// <summary>
        /// Required, RequiredPrompt, MultiSelList and the UI and location settings are not taken
        /// from the source field and keep their defaults.
        /// </summary>
        public RtFld(ESRtField f) : this()
        {
            RtfId = f.Id;
            FldName = f.Name;
            StrLen = f.L;
            // A null or empty alias falls back to the field name.
            FldAlias = string.IsNullOrEmpty(f.Alias) ? f.Name : f.Alias;
            BaseType = f.BaseType;
            SpecialBaseType = f.SpecialBaseType;
            TimeFmt = f.TimeFmt;
            StdType = (int)f.StdType;
            StdId = f.StdId;
            HeadMark = f.HeadMark;
            IsPk = f.IsPk;
            StdName = f.StdName;
            ESRtFldStds fldStds = f.FldStdList;
            // Only the first standard in the field's list supplies the barcode use type; with an
            // empty list it keeps the enum's default value.
            UseTypeOf2dBarcode = fldStds.Select( Utd=> Utd.UseTypeOf2dBarcode ).FirstOrDefault();
            IsVirtual = f.IsVirtual;
            IgnoreChar = f.IgnoreChar;
            FillPrompt = f.FillPrompt;
        }


        public int RtfId { get; set; }
        public string FldName { get; set; }
        public int StrLen { get; set; }
        public bool Required { get; set; }
        public FldUiProp UiProp { get; set; }
        public string FldAlias { get; set; }
        public RtLocation Location { get; set; }
        public CESEnum_BaseType BaseType { get; set; }
        public CESEnum_SpecialBaseType SpecialBaseType { get; set; }
        public CESEnum_TimeFmt TimeFmt { get; set; }
        public int StdType { get; set; }
        public int StdId { get; set; }
        public string StdName { get; set; }
        public CesEnum_UseTypeOf2dBarcode UseTypeOf2dBarcode { get; set; }
        

        public bool MultiSelList { get; set; }
        public string RequiredPrompt { get; set; }
        public int HeadMark { get; set; }
        public bool IsPk { get; set; }
        public bool IsVirtual { get; set; }
        public string IgnoreChar { get; set; }
        public string FillPrompt { get; set; }
    }

    public class FldUiProp
    {
        public int ControlType { get; set; }
        public int Trigger { get; set; }
        public string DropdownName { get; set; }
        public CESEnum_InputDsType InputDsType { get; set; }

        public CESEnum_InputDsType InputDsTypeUnlock { get; set; }

        /// <summary>
        /// Resolves which name backs the input. Dropdowns use DropdownName, trees and lists use
        /// StdName, and signatures use StdName or "" when it is null. Every other type yields "".
        /// </summary>
        public string InputDsName
        {
            get
            {
                string _name = "";

                switch (InputDsType)
                {
                    case CESEnum_InputDsType.dropdown:
                        _name = DropdownName;
                        break;

                    case CESEnum_InputDsType.tree:
                    case CESEnum_InputDsType.list:
                        _name = StdName;
                        break;

                    case CESEnum_InputDsType.signature:
                        _name = StdName != null ? StdName : "";
                        break;

                    default:
                        _name = "";
                        break;
                }

                return _name;
            }
        }
        public string StdName { get; set; }

        /// <summary>
        /// Hidden and Locked are not stored. They only reflect InputDsType, so setting InputDsType
        /// to hidden or locked is what hides or locks a field.
        /// </summary>
        public Boolean Hidden
        {
            get
            {
                return InputDsType == CESEnum_InputDsType.hidden;
            }
        }

        public Boolean Locked
        {
            get
            {
                return InputDsType == CESEnum_InputDsType.locked;
            }
        }

        //特殊的
        public bool Readonly { get; set; }
        public int format { get; set; }
        public int Dvt { get; set; }
        public string Link { get; set; }
        public bool Fpb { get; set; }
        public string Txt { get; set; }
        public string St { get; set; }

        public string Xlcss;

        public FldUiProp()
        {

        }


        /// <summary>
        /// The first argument goes to Init as its special base type. sOld is left at 0, so s = -1
        /// here locks the field with edit style 0 underneath.
        /// </summary>
        public FldUiProp(int baseType, int s , string sn = "" )
        {
            Init(baseType, s, sn);
        }

        /// <summary>
        /// Copies only Trigger, InputDsType, the two names, Readonly, format, Txt and St.
        /// ControlType, InputDsTypeUnlock, Dvt, Link, Fpb and Xlcss keep their defaults, and
        /// everything does when the source is null.
        /// </summary>
        public FldUiProp(FldUiProp uiprop)
        {
            if (uiprop != null)
            {
                this.Trigger = uiprop.Trigger;
                this.InputDsType = uiprop.InputDsType;
                this.DropdownName = uiprop.DropdownName;
                this.StdName = uiprop.StdName;
                this.Readonly = uiprop.Readonly;
                this.format = uiprop.format;
                this.Txt = uiprop.Txt;
                this.St = uiprop.St;
            }
        }

        /// <summary>
        /// Updates the name for the current input type without changing the type; types not listed
        /// keep their names.
        /// </summary>
        public void Refresh(string sn )
        {
            switch(InputDsType)
            {
                case CESEnum_InputDsType.dropdown:
                    DropdownName = sn;
                    break;

                case CESEnum_InputDsType.tree:
                case CESEnum_InputDsType.list:
                    // Tree and list names keep only the text before the first comma, so
                    // "dept,extra" becomes "dept".
                    if (sn.IndexOf(",") == -1)
                        StdName = sn;
                    else
                        StdName = sn.Substring(0, sn.IndexOf(","));
                    break;


            case CESEnum_InputDsType.@dynamic:
            case CESEnum_InputDsType.qrcode:
                    StdName = sn;
                    break;
            }
        }

        /// <summary>
        /// An s below -1 hides the field and changes nothing else. An s of -1 locks the field,
        /// using sOld as the edit style. Any other s is cast to an edit style and mapped to an
        /// input type.
        /// </summary>
        public void Refresh( int s, string sn , int sOld )
        {
            if( s<-1 )
            {
                InputDsType = CESEnum_InputDsType.hidden;
                return;
            }


            bool locked = s == -1;
            if( locked)
            {
                s = sOld;
            }

            // Edit styles not handled below leave InputDsType as it was, apart from the lock step
            // at the end.
            CESEnum_ESWebCoreEditStyle __controlType = (CESEnum_ESWebCoreEditStyle)s;
            switch (__controlType)
            {
                case CESEnum_ESWebCoreEditStyle.textbox:
                    // A text box keeps the current input type and only turns a lock back into
                    // general.
                    if (InputDsType == CESEnum_InputDsType.locked )
                        InputDsType = CESEnum_InputDsType.general;
                    break;
                case CESEnum_ESWebCoreEditStyle.dropdown:
                    InputDsType = CESEnum_InputDsType.dropdown;
                    DropdownName = sn;
                    break;
                case CESEnum_ESWebCoreEditStyle.tree:
                    InputDsType = CESEnum_InputDsType.tree;
                    if( sn.IndexOf(",") == -1)
                         StdName = sn;
                    else
                        StdName = sn.Substring(0, sn.IndexOf(","));
                    break;
                case CESEnum_ESWebCoreEditStyle.list:
                    InputDsType = CESEnum_InputDsType.list;
                    if (sn.IndexOf(",") == -1)
                        StdName = sn;
                    else
                        StdName = sn.Substring(0, sn.IndexOf(","));
                    break;

                // Dynamic, QR and form-control styles set only the type. Sign and infoCollection
                // also store sn whole in StdName, without the comma trimming used for trees and
                // lists.
                case CESEnum_ESWebCoreEditStyle.dynamic:
                    InputDsType = CESEnum_InputDsType.@dynamic;
                    break;

                case CESEnum_ESWebCoreEditStyle.k2dBarcodeUseTypeEncode:
                    this.InputDsType = CESEnum_InputDsType.qrEncode;
                    break;
                case CESEnum_ESWebCoreEditStyle.k2dBarcodeUseTypeDecode:
                    this.InputDsType = CESEnum_InputDsType.qrcode;
                    break;
                case CESEnum_ESWebCoreEditStyle.sign:
                    this.InputDsType = CESEnum_InputDsType.signature;
                    this.StdName = sn;
                    break;
                case CESEnum_ESWebCoreEditStyle.infoCollection:
                    this.InputDsType = CESEnum_InputDsType.infoCollection;
                    this.StdName = sn;
                    break;
                case CESEnum_ESWebCoreEditStyle.formControl:
                    this.InputDsType = CESEnum_InputDsType.formControl;
                    break;
            }

            // The type chosen from sOld is saved before locking. For example, s = -1 with sOld set
            // to the dropdown style leaves InputDsType locked, InputDsTypeUnlock dropdown and
            // DropdownName set to sn.
            if( locked )
            {
                // 锁定
                InputDsTypeUnlock = InputDsType;
                InputDsType = CESEnum_InputDsType.locked;
            }
        }

        /// <summary>
        /// Refresh runs first, and for a hidden or locked field (s &lt; 0) the special base type is
        /// ignored.
        /// </summary>
        public void Init(  int specialBaseType, int s, string sn="" , int sOld = 0 )
        {
            Refresh(s, sn, sOld );

            if (s < 0)
                return;


            // An addr, location, pic, qrcode, signature, file or files base type overrides the
            // input type the edit style gave, but names set by Refresh stay. For example, a
            // dropdown style on a pic field ends as img while DropdownName still holds sn.
            switch ((CESEnum_SpecialBaseType)specialBaseType)
            {
                case CESEnum_SpecialBaseType.addr:
                    InputDsType = CESEnum_InputDsType.address;
                    break;
                case CESEnum_SpecialBaseType.location:
                    InputDsType = CESEnum_InputDsType.location;
                    break;
                case CESEnum_SpecialBaseType.pic:
                    InputDsType = CESEnum_InputDsType.img;
                    break;
                case CESEnum_SpecialBaseType.qrcode:
                    this.InputDsType = CESEnum_InputDsType.qrcode;
                    break;

                case CESEnum_SpecialBaseType.signature:
                    this.InputDsType = CESEnum_InputDsType.signature;
                    break;

                case CESEnum_SpecialBaseType.file:
                    this.InputDsType = CESEnum_InputDsType.file;
                    break;
                case CESEnum_SpecialBaseType.files:
                    this.InputDsType = CESEnum_InputDsType.files;
                    break;



            }
        }



    }

    public class RtLocation
    {
        public int SheetId { get; set; }
        public int R1 { get; set; }
        public int C1 { get; set; }
        public int R2 { get; set; }
        public int C2 { get; set; }
    }


    public class OperateUser
    {
        public int UserId { get; set; }
        public string UserName { get; set; }
        public int DeptId { get; set; }
        public string DeptName { get; set; }
    }

    public class RCInfo
    {
        public string RcId { get; set; }
        public string RtId { get; set; }
        public string RcDesc { get; set; }
        public OperateUser Operator { get; set; }
    }
}
