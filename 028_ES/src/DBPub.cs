/*
 * Maps each CESEnum_SysFld value to the name of a system column, such as sysRcId to
 * "ExcelServerRCID".
 */
using CLDBCommon;

public static class DBPub
{
    /// <summary>
    /// 取得系统字段
    /// </summary>
    /// <param name="fldName"></param>
    /// <returns></returns>
    public static string GetSysFldName(CESEnum_SysFld fldName)
    {
        string ret = "";
        if (fldName == CESEnum_SysFld.sysRcId)
        {
            ret = "ExcelServerRCID";
        }
        else if (fldName == CESEnum_SysFld.sysWiId)
        {
            ret = "ExcelServerWIID";
        }
        else if (fldName == CESEnum_SysFld.sysRn)
        {
            ret = "ExcelServerRN";
        }
        else if (fldName == CESEnum_SysFld.sysCn)
        {
            ret = "ExcelServerCN";
        }
        else if (fldName == CESEnum_SysFld.sysRc1)
        {
            ret = "ExcelServerRC1";
        }
        else if (fldName == CESEnum_SysFld.sysChanged)
        {
            ret = "ExcelServerCHG";
        }
        else if (fldName == CESEnum_SysFld.sysRtId)
        {
            ret = "ExcelServerRTID";
        }
        else
        {
            ret = "";
        }

        return ret;
    }
}
