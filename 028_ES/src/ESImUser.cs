using System.Linq;
using CLDBCommon;

/// <summary>
/// A chat client user record, checked by password.
/// </summary>
public class ESImUser : BOItem
{
    //0:desktop,1:ios,2:android,3:web/wx,4:s_soap. flag[mbclient]
    public int UType;
    //切换用户的时候得切换appId
    public int AppId;
    //不同UType为ESUserId转成字符串后reguser的值，目的为解密
    public int ESUserId = 0;    //新增新用户时，必须设为0

    CESEnum_PwdType _st;
    internal CESEnum_PwdType ESPwdType
    {
        get { return _st; }
        set { _st = value; }
    }

    /// <summary>
    /// pwdUser is the ‘是“choose from pop-up‘’ or "typing-input", -- MD5 ,each(input or getit))<->TYPE!!!
    /// </summary>
    /// <param name="pwdUser">Md5 最终加密结果.</param>
    /// <returns></returns>
    public bool CheckPwd(string pwdUser) 
    {
        // CheckPwd compares the given value with Pwd_md5 according to ESPwdType. ESPwdType
        // keeps its default unless it is set before the check.
        return ESUser1.CheckPwd(pwdUser, Pwd_md5, ESPwdType);
    }

    public string ImId = "";
    public string Pwd_md5 = "";
}

public class ESImUsers : BOList<ESImUser>
{
}
