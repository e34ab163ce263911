/*
 * Builds an in-memory table description from an ESRtTable, turning each source field into an RtFld
 * held in Fields and looked up by name or position. RtFld copies a source field's id, name,
 * length, type and standard details, falling back to the name for a missing alias and to the first
 * standard entry for barcode usage.
 */
using System.Linq;

public class RtTable {
    public RtFlds Fields { get; set; }


    /// <summary>
    /// Starts with an empty field list so Fields is set after construction; the copying constructor
    /// runs this first through : this().
    /// </summary>
    public RtTable() {
        this.Fields = new RtFlds();
    }
    public RtTable(ESRtTable tbl )
        : this() {
        this.Name = tbl.Name;
        // A Style above 1 marks the table as multi-record, e.g. an integer value of 2 gives true
        // while 1 gives false.
        this.MultiRecords = (int)tbl.Style > 1;
        foreach ( var fld in tbl.Fields) {
            this.Fields.Add(fld.Name, new RtFld(fld), 0);
        }

        this.RttId = tbl.Id;
    }
    public RtFld Flds(string fldName) {
        // Linear search returning the first field whose FldName matches exactly, or null when none
        // does.
        return ( from m in this.Fields where m.FldName == fldName select m ).FirstOrDefault();
    }
    public BOList<RtFld> Flds() {
        // Hands back the table's own list, so changes made through it affect this table.
        return this.Fields;
    }
    public RtFld Flds(int index) {
        return this.Fields[index];
    }
    public int FldCount {
        get { return this.Fields.Count; }
    }
    public bool MultiRecords { get; set; }

    public int RttId {
        get;
        set;
    }

    public void AddFld(RtFld f) {
        this.Fields.Add(f);
    }

    public string Name {
        get;
        set;
    }
}

public class RtFlds : BOList<RtFld> {
}
public class RtFld {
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

    public RtFld() {
        // Location and UiProp start as new objects so a freshly built field has both set.
        this.Location = new RtLocation();
        this.UiProp = new FldUiProp();

    }
    public RtFld(ESRtField f)
        : this() {

        this.RtfId = f.Id;
        this.FldName = f.Name;

        this.StrLen = f.L;
        // A null or empty alias falls back to the name, so a field named Qty with no alias gets
        // FldAlias Qty.
        this.FldAlias = string.IsNullOrEmpty(f.Alias) ? f.Name : f.Alias;

        this.BaseType = f.BaseType;
        this.SpecialBaseType = f.SpecialBaseType;
        this.TimeFmt = f.TimeFmt;
        this.StdType = (int)f.StdType;
        this.StdId = f.StdId;
        this.HeadMark = f.HeadMark;
        this.IsPk = f.IsPk;
        this.StdName = f.StdName;
        var fldStds = f.FldStdList;
        // Only the first standard entry's barcode usage is kept; an empty list yields the enum's
        // default value.
        this.UseTypeOf2dBarcode = (from m in fldStds select m.UseTypeOf2dBarcode).FirstOrDefault();

        this.IsVirtual = f.IsVirtual;
    }
}
