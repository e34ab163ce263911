/*
 * Keeps one error record per object and fills it through SetErr overloads instead of throwing.
 * Overloads given only a code take their text from ResourceExternal.ErrMsg, exception overloads
 * pick the error type from the exception class, PushErr stacks a new message above the current
 * one, and ThrowError turns an error into an ESCustomedException.
 */
using System;
using System.Runtime.CompilerServices;

public abstract class ESBaseObj {
    /// <summary>
    /// Code recorded or thrown when a message or exception arrives without a code of its own.
    /// </summary>
    private const int DefaultErrCode = -1;

    protected CESError m_err;

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void SetErr( string errMsg, CESEnum_ErrType errType = CESEnum_ErrType.Customed, string errSource = "" ) {
        m_err.SetError( DefaultErrCode, errMsg, "", errType );
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void SetErr( string errMsg, int errCode, CESEnum_ErrType errType = CESEnum_ErrType.Customed ) {
        m_err.SetError( errCode, errMsg, "", errType );
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void SetErr( int errCode, CESEnum_ErrType errType = CESEnum_ErrType.Customed, params string[] paras ) {
        string em = "";
        em = ResourceExternal.ErrMsg( errCode, paras );
        m_err.SetError( errCode, em, "", errType );
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void SetErr( int errCode, params string[] paras ) {
        string em = "";
        em = ResourceExternal.ErrMsg( errCode, paras );
        m_err.SetError( errCode, em, "", CESEnum_ErrType.Customed );
    }

    /// <summary>
    /// ESProgException is recorded as ProgramErr, ESUserInputException as UserError,
    /// ESCustomedException with its own number, and any other Exception as Undefined; every type
    /// except ESCustomedException gets code -1.
    /// </summary>
    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void SetErr( ESProgException ex ) {
        m_err.SetError( ex, DefaultErrCode, CESEnum_ErrType.ProgramErr );
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void SetErr( ESUserInputException ex ) {
        m_err.SetError( ex, DefaultErrCode, CESEnum_ErrType.UserError );
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void SetErr( ESCustomedException ex ) {
        m_err.SetError( ex, ex.errNumber, CESEnum_ErrType.Customed );
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void SetErr( Exception ex ) {
        m_err.SetError( ex, DefaultErrCode, CESEnum_ErrType.Undefined );
    }

    /// <summary>
    /// Replaces the stored record with e as a whole rather than setting its fields.
    /// </summary>
    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void SetErr( CESError e ) {
        m_err = e;
    }

    /// <summary>
    /// Puts the new message above the current one with a newline, so current "A" and new "B" give
    /// "B\nA", and sets the type to Customed.
    /// </summary>
    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void PushErr( string errMsg ) {
        string msg = m_err.ErrDescription;
        m_err.SetError( errMsg + "\n" + msg, CESEnum_ErrType.Customed );
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void PushErr( CESError e ) {
        string msg = m_err.ErrDescription;
        m_err.SetError( e.ErrDescription + "\n" + msg, CESEnum_ErrType.Customed );
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void ClearErr() {
        m_err.Reset();
    }

    public CESError ErrInfo {
        [MethodImpl( MethodImplOptions.NoInlining )]
        get { return m_err; }
    }

    public int ErrNumber {
        [MethodImpl( MethodImplOptions.NoInlining )]
        get { return m_err.ErrNumber; }
    }

    public string ErrDescription {
        [MethodImpl( MethodImplOptions.NoInlining )]
        get { return m_err.ErrDescription; }
    }

    public string ErrSource {
        [MethodImpl( MethodImplOptions.NoInlining )]
        get { return m_err.ErrSource; }
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected string GetErrMsg( int errcode, params string[] paras ) {
        return ResourceExternal.ErrMsg( errcode, paras );
    }

    /// <summary>
    /// The message is the description, a CRLF and the number, so description "Timeout" with number
    /// 5 gives "Timeout\r\n5"; the number is also passed to the exception.
    /// </summary>
    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void ThrowError( CESError e ) {
        string msg = e.ErrDescription + "\r\n" + e.ErrNumber.ToString() + "";
        throw new ESCustomedException( msg, e.ErrNumber );
    }

    /// <summary>
    /// Same as ThrowError(CESError) but static, for callers with no instance.
    /// </summary>
    [MethodImpl( MethodImplOptions.NoInlining )]
    protected static void ThrowError1( CESError e ) {
        string msg = e.ErrDescription + "\r\n" + e.ErrNumber.ToString() + "";
        throw new ESCustomedException( msg, e.ErrNumber );
    }

    /// <summary>
    /// The exception is built from the code and the parameters.
    /// </summary>
    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void ThrowError( int errcode, params string[] paras ) {
        string msg = ResourceExternal.ErrMsg( errcode, paras ) + "\r\n" + errcode.ToString() + "";
        throw new ESCustomedException( errcode, paras );
    }

    [MethodImpl( MethodImplOptions.NoInlining )]
    protected void ThrowError( string msg ) {
        throw new ESCustomedException( msg, DefaultErrCode );
    }

    /// <summary>
    /// Starts with a fresh error record so the Err properties can be read before any error is set.
    /// </summary>
    [MethodImpl( MethodImplOptions.NoInlining )]
    protected ESBaseObj() {
        m_err = new CESError();
    }
}
