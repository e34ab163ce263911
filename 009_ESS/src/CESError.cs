/*
 * Holds the outcome of an operation in one mutable object: a numeric code, where 0 means success
 * and anything else an error, plus description, source, type, stack location and failing method
 * name. Callers fill it through the SetError overloads (explicit code, message only, caught
 * exception, or another CESError), test it with IsOk or HasError, and clear it with Reset for
 * reuse. ToString renders the fields as a multi-line message, and GetErrMsg fills '@' placeholders
 * in message templates. Four serializable ApplicationException subclasses follow, two of them with
 * an integer error code field.
 */
using System;
using System.Linq;
using System.Text;
using System.Diagnostics;
using System.Runtime.CompilerServices;

/// <summary>
/// 错误类
/// </summary>
public class CESError
{
    /// <summary>
    /// 错误描述
    /// </summary>
    private string errDesc;
    /// <summary>
    /// 错误代码
    /// </summary>
    private int errNum;
    /// <summary>
    /// 错误源
    /// </summary>
    private string errSource;
    /// <summary>
    /// 错误类型
    /// </summary>
    private CESEnum_ErrType errType;
    /// <summary>
    /// 错误发生位置
    /// </summary>
    private string errLocation;
    /// <summary>
    /// 发生错误的函数
    /// </summary>
    private string errMethod;
    /// <summary>
    /// This flag is kept apart from the error fields. Reset does not clear it and
    /// SetError(CESError) does not copy it, so it keeps its value across reuse until it is set
    /// explicitly.
    /// </summary>
    private bool needRelogin;
    public bool NeedRelogin
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        get { return needRelogin; }
        [MethodImpl(MethodImplOptions.NoInlining)]
        set { needRelogin = value; }
    }
    /// <summary>
    /// 错误代码
    /// </summary>
    public int ErrNumber
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        get { return errNum; }
    }

    /// <summary>
    /// 错误描述
    /// </summary>
    public string ErrDescription
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        get { return errDesc; }
    }

    /// <summary>
    /// 错误源
    /// </summary>
    public string ErrSource
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        get { return errSource; }
    }

    /// <summary>
    /// 错误类型
    /// </summary>
    public CESEnum_ErrType ErrType
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        get { return errType; }
    }

    /// <summary>
    /// 错误位置
    /// </summary>
    public string ErrLocation
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        get { return errLocation; }
    }

    /// <summary>
    /// 错误函数名
    /// </summary>
    public string ErrMethodName
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        get { return errMethod; }
    }

    /// <summary>
    /// 错误描述
    /// </summary>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public override string ToString()
    {
        // Builds the message line by line: a fixed heading, then a location line only when
        // errSource is not the empty string, then the description and code lines. Each line break
        // comes from the verbatim literal itself. With source "Db", description "timeout" and code
        // 5, the text ends with a location line "Db.", a description line "timeout" and a code
        // line "5" followed by a full stop.
        StringBuilder sbErr = new StringBuilder();
        sbErr.Append("发生错误。");
        if (errSource != "")
        {
            sbErr.Append(@"
位置：");
            sbErr.Append(errSource);
            sbErr.Append(".");
        }
        sbErr.Append(@"
错误描述：");
        sbErr.Append(errDesc);
        sbErr.Append(@"
错误代码：");
        sbErr.Append(errNum.ToString());
        sbErr.Append("。");
        return sbErr.ToString();
    }

    /// <summary>
    /// 是否执行完成，无错误
    /// </summary>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public bool IsOk()
    {
        // Success depends only on the code being 0. Description, type and source are not
        // consulted, so a description stored with code 0 still counts as OK.
        return (this.errNum == 0);
    }

    /// <summary>
    /// 是否有发生错误
    /// </summary>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public bool HasError()
    {
        return (this.errNum != 0);
    }

    /// <summary>
    /// 重置错误状态
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void Reset()
    {
        // Returns the object to the no-error state. Code 0 satisfies IsOk, empty strings make
        // ToString skip the location line, and the type goes back to Customed.
        this.errDesc = "";
        this.errNum = 0;
        this.errSource = "";
        this.errType = CESEnum_ErrType.Customed;
        this.errLocation = "";
        this.errMethod = "";
    }

    /// <summary>
    /// 设置错误信息
    /// </summary>
    /// <param name="errCode">错误代码</param>
    /// <param name="errMsg">错误描述</param>
    /// <param name="source">错误源</param>
    /// <param name="errType">错误类型</param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void SetError(int errCode, string errMsg, string source = "", CESEnum_ErrType errType = CESEnum_ErrType.Customed)
    {
        // Code and message are always overwritten, but the source only when a non-empty value is
        // given, so an earlier source is otherwise kept. Location and method name are left
        // untouched. Passing errCode 0 stores a message while IsOk still reports success.
        this.errNum = errCode;
        this.errDesc = errMsg;

        if (!String.IsNullOrEmpty(source))
        {
            this.errSource = source;
        }

        this.errType = errType;
    }

    /// <summary>
    /// 设置错误信息
    /// </summary>
    /// <param name="errMsg">错误描述</param>
    /// <param name="errType">错误类型</param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void SetError(string errMsg, CESEnum_ErrType errType = CESEnum_ErrType.Customed)
    {
        // Uses -1 as the generic error code, so HasError becomes true without the caller choosing
        // a number. Source, location and method name keep their previous values.
        this.errNum = -1;
        this.errDesc = errMsg;
        this.errType = errType;
    }

    /// <summary>
    /// 设置异常错误信息
    /// </summary>
    /// <param name="ex">异常错误</param>
    /// <param name="errCode">错误代码</param>
    /// <param name="errType">错误类型</param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void SetError(Exception ex, int errCode = -1, CESEnum_ErrType errType = CESEnum_ErrType.Undefined)
    {
        // Copies message, source, stack trace and failing method name from the exception.
        // TargetSite can be null, in which case the method name becomes empty. The code defaults
        // to -1 and the type to Undefined.
        this.errDesc = ex.Message;
        this.errSource = ex.Source;
        this.errLocation = ex.StackTrace;
        this.errMethod = ex.TargetSite == null ? "" : ex.TargetSite.Name;
        this.errNum = errCode;
        this.errType = errType;
    }


    /// <summary>
    /// 设置错误信息
    /// </summary>
    /// <param name="err">设置错误对象</param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void SetError(CESError err)
    {
        // Copies field by field through the public getters, so this object takes on every error
        // field of err. NeedRelogin is not part of the copy.
        this.errDesc = err.ErrDescription;
        this.errNum = err.ErrNumber;
        this.errSource = err.ErrSource;
        this.errType = err.ErrType;
        this.errLocation = err.ErrLocation;
        this.errMethod = err.ErrMethodName;
    }

    /// <summary>
    /// 根据错误代码获取错误描述
    /// </summary>
    /// <param name="errMsg">错误代码</param>
    /// <param name="pars">替换参数数据</param>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public string GetErrMsg(string errMsg, params string[] pars)
    {
        // Fills '@' placeholders from left to right, one per parameter: each pass replaces the
        // first remaining '@' with pars[i]. For "File @ in @" with pars "a.txt" and "dir", the
        // result is "File a.txt in dir". Surplus parameters are ignored once no '@' remains, and
        // surplus '@' stay in the text. Object state is neither read nor changed.
        int i, iAtPos;
        string sTemp = errMsg;
        for (i = 0; i < pars.Length; i++)
        {
            iAtPos = sTemp.IndexOf('@');
            if (iAtPos < 0)
                break;
            sTemp = sTemp.Substring(0, iAtPos) + pars[i] + sTemp.Substring(iAtPos + 1);
        }
        return sTemp;
    }


    /// <summary>
    /// 附加错误描述
    /// </summary>
    /// <param name="errMsg"></param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void AppendErrMsg(string errMsg)
    {
        // Appends to the current description with no separator, so the caller supplies any spacing
        // or punctuation.
        this.errDesc += errMsg;
    }

    /// <summary>
    /// 初始化
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public CESError()
    {
        // Only description and source are initialised. The code starts at 0, so a new object
        // reports IsOk, while location and method name stay null until Reset or the exception or
        // copy overloads of SetError assign them.
        errDesc = "";
        errSource = "";
    }
}

/// <summary>
/// The Serializable attribute and the protected (info, context) constructor let runtime
/// serialization rebuild instances. The other three constructors forward to ApplicationException.
/// </summary>
[Serializable]
public class ESProgException : System.ApplicationException
{
    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESProgException()
    {
    }
    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESProgException(string message)
        : base(message)
    {
    }
    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESProgException(string message, Exception inner)
        : base(message, inner)
    {
    }
    [MethodImpl(MethodImplOptions.NoInlining)]
    protected ESProgException(
  System.Runtime.Serialization.SerializationInfo info,
  System.Runtime.Serialization.StreamingContext context)
        : base(info, context)
    {
    }
}

[Serializable]
public class ESUserInputException : System.ApplicationException
{
    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESUserInputException()
    {
    }
    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESUserInputException(string message)
        : base(message)
    {
    }
    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESUserInputException(string message, Exception inner)
        : base(message, inner)
    {
    }
    [MethodImpl(MethodImplOptions.NoInlining)]
    protected ESUserInputException(
  System.Runtime.Serialization.SerializationInfo info,
  System.Runtime.Serialization.StreamingContext context)
        : base(info, context)
    {
    }
}

/// <summary>
/// Adds a public error code field that only the (message, errCode) constructor sets. Every other
/// constructor leaves it at 0.
/// </summary>
[Serializable]
public class ESCustomedException : System.ApplicationException
{
    /// <summary>
    /// 错误代码
    /// </summary>
    public int errNumber;

    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESCustomedException()
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESCustomedException(string message)
        : base(message)
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESCustomedException(string message, Exception inner)
        : base(message, inner)
    {
    }
    [MethodImpl(MethodImplOptions.NoInlining)]
    protected ESCustomedException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
        : base(info, context)
    {
    }
    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESCustomedException(string message, int errCode)
        : base(message)
    {
        this.errNumber = errCode;
    }
}

/// <summary>
/// ErrNumber is a public field that no constructor assigns, so it stays 0 unless the thrower sets
/// it after construction.
/// </summary>
[Serializable]
public class ESDBException : System.ApplicationException
{
    public int ErrNumber;

    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESDBException()
    {
    }
    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESDBException(string message)
        : base(message)
    {
    }
    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESDBException(string message, Exception inner)
        : base(message, inner)
    {
    }
    [MethodImpl(MethodImplOptions.NoInlining)]
    protected ESDBException(
  System.Runtime.Serialization.SerializationInfo info,
  System.Runtime.Serialization.StreamingContext context)
        : base(info, context)
    {
    }
}
