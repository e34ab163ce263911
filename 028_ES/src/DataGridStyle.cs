/*
 * Holds one list-style record as plain fields behind get/set properties, in two groups:
 * Tit-prefixed settings and CIn-prefixed settings, each with colour strings, a font name and size,
 * five font-style flags and further integers. Only RefreshByDB_ has behaviour: it overrides a
 * BOItem hook by copying the current Id into OriginalId and marking the object as present in the
 * database. After that call, Id can be reassigned while OriginalId keeps the value it had then.
 */
using System.Data.SqlClient;

/// <summary>
/// 列表样式表
/// </summary>
public class DataGridStyle : BOItem
{
    /// <summary>
    /// Publicly settable key; the setter stores any value, with no check for duplicates or sign.
    /// </summary>
    private int id;
    /// <summary>
    /// Starts at 0 and takes Id's value only when RefreshByDB_ runs or internal code sets it, so an
    /// Id that differs from it was reassigned afterwards.
    /// </summary>
    private int originalId;
    private string name;
    /// <summary>
    /// Colours are kept as strings and stored unparsed, so null or empty values pass through
    /// unchanged.
    /// </summary>
    private string titBackColor;
    private string titFontColor;
    private string titFontName;
    /// <summary>
    /// Stored as given; zero or negative sizes are not rejected here.
    /// </summary>
    private int titFontSize;
    private bool titBold;
    private bool titItalic;
    private bool titOverLine;
    private bool titUnderLine;
    private bool titStrikeout;
    private int titClrj;
    private int titHeight;
    /// <summary>
    /// The CIn fields repeat the Tit fields in the same order, from back colour to height, then add
    /// two flags, a row number and four more strings.
    /// </summary>
    private string cInBackColor;
    private string cInFontColor;
    private string cInFontName;
    private int cInFontSize;
    private bool cInBold;
    private bool cInItalic;
    private bool cInOverline;
    private bool cInUnderline;
    private bool cInStrikeout;
    private int cInClrj;
    private int cInHeight;
    /// <summary>
    /// Plain integers with no range check; whatever values callers assign are kept as is.
    /// </summary>
    private int cInStyleFlag;
    private int cInWidthFlag;
    private int cInRowNum;
    private string cInTurnOne;
    private string cInTurnTwo;
    private string cInSelect;
    private string cInOver;

    public int Id
    {
        get
        {
            return id;
        }
        set
        {
            id = value;
        }
    }

    /// <summary>
    /// Internal, so only code in the same assembly can change the remembered key outside
    /// RefreshByDB_.
    /// </summary>
    internal int OriginalId
    {
        get
        {
            return originalId;
        }
        set
        {
            originalId = value;
        }
    }

    public string Name
    {
        get
        {
            return name;
        }
        set
        {
            name = value;
        }
    }

    public string TitBackColor
    {
        get
        {
            return titBackColor;
        }
        set
        {
            titBackColor = value;
        }
    }

    public string TitFontColor
    {
        get
        {
            return titFontColor;
        }
        set
        {
            titFontColor = value;
        }
    }

    public string TitFontName
    {
        get
        {
            return titFontName;
        }
        set
        {
            titFontName = value;
        }
    }

    public int TitFontSize
    {
        get
        {
            return titFontSize;
        }
        set
        {
            titFontSize = value;
        }
    }

    public bool TitBold
    {
        get
        {
            return titBold;
        }
        set
        {
            titBold = value;
        }
    }

    public bool TitItalic
    {
        get
        {
            return titItalic;
        }
        set
        {
            titItalic = value;
        }
    }

    public bool TitOverLine
    {
        get
        {
            return titOverLine;
        }
        set
        {
            titOverLine = value;
        }
    }

    public bool TitUnderLine
    {
        get
        {
            return titUnderLine;
        }
        set
        {
            titUnderLine = value;
        }
    }

    public bool TitStrikeout
    {
        get
        {
            return titStrikeout;
        }
        set
        {
            titStrikeout = value;
        }
    }

    public int TitClrj
    {
        get
        {
            return titClrj;
        }
        set
        {
            titClrj = value;
        }
    }

    public int TitHeight
    {
        get
        {
            return titHeight;
        }
        set
        {
            titHeight = value;
        }
    }

    public string CInBackColor
    {
        get
        {
            return cInBackColor;
        }
        set
        {
            cInBackColor = value;
        }
    }

    public string CInFontColor
    {
        get
        {
            return cInFontColor;
        }
        set
        {
            cInFontColor = value;
        }
    }

    public string CInFontName
    {
        get
        {
            return cInFontName;
        }
        set
        {
            cInFontName = value;
        }
    }

    public int CInFontSize
    {
        get
        {
            return cInFontSize;
        }
        set
        {
            cInFontSize = value;
        }
    }

    public bool CInBold
    {
        get
        {
            return cInBold;
        }
        set
        {
            cInBold = value;
        }
    }

    public bool CInItalic
    {
        get
        {
            return cInItalic;
        }
        set
        {
            cInItalic = value;
        }
    }

    public bool CInOverline
    {
        get
        {
            return cInOverline;
        }
        set
        {
            cInOverline = value;
        }
    }

    public bool CInUnderline
    {
        get
        {
            return cInUnderline;
        }
        set
        {
            cInUnderline = value;
        }
    }

    public bool CInStrikeout
    {
        get
        {
            return cInStrikeout;
        }
        set
        {
            cInStrikeout = value;
        }
    }

    public int CInClrj
    {
        get
        {
            return cInClrj;
        }
        set
        {
            cInClrj = value;
        }
    }

    public int CInHeight
    {
        get
        {
            return cInHeight;
        }
        set
        {
            cInHeight = value;
        }
    }

    public int CInStyleFlag
    {
        get
        {
            return cInStyleFlag;
        }
        set
        {
            cInStyleFlag = value;
        }
    }

    public int CInWidthFlag
    {
        get
        {
            return cInWidthFlag;
        }
        set
        {
            cInWidthFlag = value;
        }
    }

    public int CInRowNum
    {
        get
        {
            return cInRowNum;
        }
        set
        {
            cInRowNum = value;
        }
    }

    /// <summary>
    /// Like the colour fields, these four strings are stored without validation.
    /// </summary>
    public string CInTurnOne
    {
        get
        {
            return cInTurnOne;
        }
        set
        {
            cInTurnOne = value;
        }
    }

    public string CInTurnTwo
    {
        get
        {
            return cInTurnTwo;
        }
        set
        {
            cInTurnTwo = value;
        }
    }

    public string CInSelect
    {
        get
        {
            return cInSelect;
        }
        set
        {
            cInSelect = value;
        }
    }

    public string CInOver
    {
        get
        {
            return cInOver;
        }
        set
        {
            cInOver = value;
        }
    }

    /// <summary>
    /// Example: with Id 7, a call sets OriginalId to 7 and ExistsInDB to true; setting Id to 9
    /// later leaves OriginalId at 7. Calling again just repeats the same assignments, so repeated
    /// calls are harmless.
    /// </summary>
    internal override void RefreshByDB_()
    {
        OriginalId = this.Id;
        // Set to true regardless of its earlier value; this class never sets it back to false.
        base.ExistsInDB = true;
    }
}
