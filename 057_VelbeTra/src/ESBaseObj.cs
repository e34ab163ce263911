/*
 * Abstract root holding an error object, shared by the database operators and business items;
 * subclasses must supply DBMSType2.
 */
using CLDBCommon;
using System.Data.Common;
using AsIccBO;

public abstract class ESBaseObj
{
    private const int m_iErrNumber = -1;

    protected CESError m_err;

    public abstract CLDBCommon.DBMSTypes DBMSType2
    {
        get;
        set;
    }

    public CESError ErrInfo
    {
        get
        {
            return m_err;
        }
    }

    /// <summary>
    /// These read m_err's members directly, so m_err must be set before they are called; only
    /// ErrInfo returns null.
    /// </summary>
    public int ErrNumber
    {
        get
        {
            return m_err.Number;
        }
    }

    public string ErrDescription
    {
        get
        {
            return m_err.Description;
        }
    }

    public string ErrSource
    {
        get
        {
            return m_err.Source;
        }
    }
}
