/*
 * Converts stored passwords and encrypted specs to SM4 through DBHelper, in the system database
 * ("ESSystem") and in a named enterprise database. The old values are either in the older
 * encryption or in plain text. Two public entry points run fixed sequences of private per-table
 * passes, and a third public pass rewrites ES_WorkFlow specs on its own. Each pass selects
 * candidate rows, transforms one column per row, and writes it back by the row's key, skipping any
 * row whose decrypt or encrypt returns empty. Every pass catches and discards its own exceptions,
 * so a failure ends only that table's pass and the next one still runs. AlertMsg is the only
 * shared state.
 */
using System;
using CLDBCommon;

class modPackDBResaveDataWithSM4
{
    /// <summary>
    /// Notice for the caller; it stays empty until ClearSysInfoSysPwd runs, and that method sets it
    /// every time it is called.
    /// </summary>
    public static string AlertMsg = "";

    /// <summary>
    /// 重新存储系统库的数据，密码加密方式使用SM4
    /// </summary>
    public static void UpgSysDataResaveWithSM4(IDBAccessor dba)
    {
        // All three steps target "ESSystem", and each catches its own errors, so one failing does
        // not stop the others.
        ClearSysInfoSysPwd(dba);
        ResaveImUserPwd(dba);
        // Reuses the enterprise ES_User pass with "ESSystem" as the database name, so the system
        // database's user table is converted the same way.
        ResaveUserUserPwd(dba, "ESSystem");

    }

    /// <summary>
    /// 重新存储企业库的数据，密码加密方式使用SM4
    /// </summary>
    public static void UpgAppDataResaveWithSM4(IDBAccessor dba, string dbName)
    {
        // The passes do not depend on each other's results; ResaveUserUserPwd and ResaveUserAddPwd
        // both update ES_User, but they touch different columns.
        ResaveTmpRtPwd(dba, dbName);
        ResaveFuncMapMapSpec(dba, dbName);
        ResaveWorkFlowPSpec(dba, dbName);
        ResaveDMREPOSITORYWinUserPWd(dba, dbName);
        ResaveUserUserPwd(dba, dbName);
        ResaveUserAddPwd(dba, dbName);
        ResaveUserPwdHisPwd(dba, dbName);
        ResaveUserRegInfoUserPwd(dba, dbName);
        ResaveUserRegInfoHisUserPwd(dba, dbName);
    }

    /// <summary>
    /// Instead of converting the password, blanks SysPwd on the ES_SysInfo row with Id 1, so that
    /// password must be set again after the upgrade.
    /// </summary>
    private static void ClearSysInfoSysPwd(IDBAccessor dba)
    {
        try
        {
            cESParams pwhere = new cESParams();
            pwhere.SetInt(0, "Id", 1);


            cESParams psets = new cESParams();
            psets.SetText(0, "SysPwd", "");

            dba.UpdateTable("ES_SysInfo", psets, pwhere, "ESSystem");
        }
        catch (Exception ex)
        {
        }

        // Set outside the try, so the notice is raised even when the update threw.
        AlertMsg = "本次升级清空了系统管理台的管理员密码，升级成功后请重新设置.";
    }

    /// <summary>
    /// Re-encrypts non-empty ES_Tmp.RtPwd values; rows are matched back by their RtId text.
    /// </summary>
    private static void ResaveTmpRtPwd(IDBAccessor dba, string dbName)
    { 
        try
        {
            cESParams pwhere = new cESParams();
            pwhere.SetText(0, "RtPwd", "", false, false, "<>");
            IESRecordset rs = dba.SelectTable("ES_Tmp", "RtPWd,RtId", pwhere, null, dbName);
            if (rs.eof)
                return;
     
            while (!rs.eof)
            {
                string val = rs.get_fieldsText("RtPWd", "") ;

                // A non-empty SM4 decrypt means the value was already converted, so it is left
                // untouched; this lets the pass run again without encrypting converted rows a
                // second time.
                string pwd = DBHelper.DecryptSM4(val, "<RT_PWD_KEY>");
                if (!string.IsNullOrEmpty(pwd))
                {
                    rs.MoveNext();
                    continue;
                }

                // Otherwise the value is read as the old format; a decrypt result that is empty or
                // equals "DraGon" is stored as an empty password rather than re-encrypted.
                val = DBHelper.Decrypt3(val, "<RT_PWD_KEY>");

                if (string.IsNullOrEmpty(val) ||  val == "DraGon")
                    val = "";
                else
                {
                    val = DBHelper.EncryptSM4(val, "<RT_PWD_KEY>");
                    // If SM4 encryption fails the row keeps its old value, while the
                    // empty-password branch above still writes its empty value.
                    if (string.IsNullOrEmpty(val))
                    {
                        rs.MoveNext();
                        continue;
                    }                      
                }              

                cESParams set = new cESParams();
                cESParams where = new cESParams();
                set.SetText(0, "RtPwd", val);
                where.SetText(0, "RtId", rs.get_fieldsText("RtId"));
                dba.UpdateTable("ES_Tmp", set, where, dbName);

                rs.MoveNext();


            }

            
        }
        catch (Exception ex)
        {
        }

    }

    /// <summary>
    /// Converts every ES_FuncMap.MapSpec with no row filter and no prior SM4 check, so values that
    /// Decrypt3 cannot read are simply skipped.
    /// </summary>
    private static void ResaveFuncMapMapSpec(IDBAccessor dba, string dbName)
    {
        try
        {
            cESParams pwhere = new cESParams();
            IESRecordset rs = dba.SelectTable("ES_FuncMap", "MapId,MapSpec", null, null, dbName);
            if (rs.eof)
                return;

            while (!rs.eof)
            {
                string val = rs.get_fieldsText("MapSpec", "");
                val = DBHelper.Decrypt3(val, "<WORKFLOW_KEY>");
                if (string.IsNullOrEmpty(val))
                {
                    rs.MoveNext();
                    continue;
                }

                val = DBHelper.EncryptSM4(val, "<WORKFLOW_KEY>");
                if (string.IsNullOrEmpty(val))
                {
                    rs.MoveNext();
                    continue;
                }

                cESParams set = new cESParams();
                cESParams where = new cESParams();
                set.SetText(0, "MapSpec", val);
                where.SetInt(0, "MapId", rs.get_fieldsInt("MapId"));
                dba.UpdateTable("ES_FuncMap", set, where, dbName);

                rs.MoveNext();


            }


        }
        catch (Exception ex)
        {
        }
    }

    /// <summary>
    /// Converts ES_WorkFlow.PSpec, which is read and written as a blob rather than through text
    /// fields.
    /// </summary>
    private static void ResaveWorkFlowPSpec(IDBAccessor dba, string dbName)
    {
        try
        { 
            IESRecordset rs = dba.SelectTable("ES_WorkFlow", "PId,PSpec", null, null, dbName);
            if (rs.eof)
                return;
           
            while (!rs.eof)
            {
                string val = "";
                bool isNull = false ;
                // isNull records whether the blob was null and is passed back to SetBlobStr
                // unchanged.
                rs.ReadBlobToStr("PSpec", ref val, ref isNull);

                val = DBHelper.Decrypt3(val, "<WORKFLOW_KEY>");

                // Only decrypted text that begins with "<" and ends with ">" is accepted; anything
                // else leaves the row as it is. For example "<a/>" passes, while "abc" or "<a" is
                // skipped.
                if ( string.IsNullOrEmpty(val) || (!val.StartsWith("<") || !val.EndsWith(">")) )
                {
                    rs.MoveNext();
                    continue;
                }

                val = DBHelper.EncryptSM4(val, "<WORKFLOW_KEY>");
                if (string.IsNullOrEmpty(val))
                {
                    rs.MoveNext();
                    continue;
                }

                cESParams set = new cESParams();
                cESParams where = new cESParams();
                set.SetBlobStr(0, "PSpec", val, isNull);
                where.SetInt(0, "PId", rs.get_fieldsInt("PId"));
                // SetBlob is used instead of UpdateTable because the column is a blob; the row is
                // matched by its integer PId.
                dba.SetBlob("ES_WorkFlow", set, where, dbName);

                rs.MoveNext();


            }


        }
        catch (Exception ex)
        {
        }
    }

    /// <summary>
    /// 补丁21173中使用这个升级程序，用于优化表单模板测试结果更新程序
    /// </summary>
    public static void ResaveWorkFlowPSpecFor21173(IDBAccessor dba, string dbName)
    {
        // Same conversion as ResaveWorkFlowPSpec with an extra first check, and public so it can
        // be called on its own.
        try
        {
            IESRecordset rs = dba.SelectTable("ES_WorkFlow", "PId,PSpec", null, null, dbName);
            if (rs.eof)
                return;

            while (!rs.eof)
            {
                string val = "";
                bool isNull = false;
                rs.ReadBlobToStr("PSpec", ref val, ref isNull);

                //如果是SM4加密，则不做处理
                string tmp = DBHelper.DecryptSM4(val, "<WORKFLOW_KEY>");
                // If SM4 decryption already yields bracketed text, the row was converted earlier
                // and is skipped, so repeated runs do not encrypt twice.
                if (!string.IsNullOrEmpty(tmp) && (tmp.StartsWith("<") && tmp.EndsWith(">")))
                {
                    rs.MoveNext();
                    continue;
                }
                        
                            
                val = DBHelper.Decrypt3(val, "<WORKFLOW_KEY>");

                if (string.IsNullOrEmpty(val) || (!val.StartsWith("<") || !val.EndsWith(">")))
                {
                    rs.MoveNext();
                    continue;
                }

                val = DBHelper.EncryptSM4(val, "<WORKFLOW_KEY>");
                if (string.IsNullOrEmpty(val))
                {
                    rs.MoveNext();
                    continue;
                }

                cESParams set = new cESParams();
                cESParams where = new cESParams();
                set.SetBlobStr(0, "PSpec", val, isNull);
                where.SetInt(0, "PId", rs.get_fieldsInt("PId"));
                dba.SetBlob("ES_WorkFlow", set, where, dbName);

                rs.MoveNext();


            }


        }
        catch (Exception ex)
        {
        }
    }

    /// <summary>
    /// Converts ES_DMREPOSITORY.WinUserPWd only for rows whose WinUser is non-empty; the password
    /// is decrypted with Decrypt3 and re-encrypted with SM4 under the same key.
    /// </summary>
    private static void ResaveDMREPOSITORYWinUserPWd(IDBAccessor dba, string dbName)
    {
        try
        {
            cESParams pwhere = new cESParams();
            pwhere.SetText(0, "WinUser", "", false, false, "<>");
            IESRecordset rs = dba.SelectTable("ES_DMREPOSITORY", "REPOSITORY_ID,WinUserPWd", pwhere, null, dbName);
            if (rs.eof)
                return;

            while (!rs.eof)
            {
                string val = rs.get_fieldsText("WinUserPWd", "");
                val = DBHelper.Decrypt3(val, "<DOC_REP_PWD_KEY>");
                if (string.IsNullOrEmpty(val))
                {
                    rs.MoveNext();
                    continue;
                }

                val = DBHelper.EncryptSM4(val, "<DOC_REP_PWD_KEY>");
                if (string.IsNullOrEmpty(val))
                {
                    rs.MoveNext();
                    continue;
                }

                cESParams set = new cESParams();
                cESParams where = new cESParams();
                set.SetText(0, "WinUserPWd", val);
                where.SetInt(0, "REPOSITORY_ID", rs.get_fieldsInt("REPOSITORY_ID"));
                dba.UpdateTable("ES_DMREPOSITORY", set, where, dbName);

                rs.MoveNext();


            }


        }
        catch (Exception ex)
        {
        }
    }

    /// <summary>
    /// User passwords with PwdType 0 are encrypted with SM4 directly, without decrypting first;
    /// writing PwdType 1 marks them converted, so a second run no longer selects them.
    /// </summary>
    private static void ResaveUserUserPwd(IDBAccessor dba, string dbName)
    {
        try
        {
            cESParams pwhere = new cESParams();
            pwhere.SetText(0, "UserPwd", "", false, false, "<>");
            pwhere.SetInt(1,"PwdType", 0);
            IESRecordset rs = dba.SelectTable("ES_User", "UserPwd,PwdType,UserId", pwhere, null, dbName);
            if (rs.eof)
                return;

            while (!rs.eof)
            {
                // Repeats the PwdType filter in code, so any row read with a type other than 0 is
                // passed over.
                if(rs.get_fieldsInt("PwdType",0) != 0)
                {
                    rs.MoveNext();
                    continue;

                }
                string val = rs.get_fieldsText("UserPwd", "");

                //SM4的密钥规定长度是32位
                val = DBHelper.EncryptSM4(val, "<USER_PWD_KEY>");

                if (string.IsNullOrEmpty(val))
                {
                    rs.MoveNext();
                    continue;
                }

                cESParams set = new cESParams();
                cESParams where = new cESParams();
                set.SetText(0, "UserPwd", val);
                set.SetInt(1, "PwdType", 1); //1表示SM4加密
                set.SetText(2, "P2", val); //备份原始密码用，反正是SM4加密的
                where.SetInt(0, "UserId", rs.get_fieldsInt("UserId"));
                // The update by UserId writes UserPwd, PwdType and P2 together, so the type flag
                // and the ciphertext change in one statement.
                dba.UpdateTable("ES_User", set, where, dbName);

                rs.MoveNext();


            }


        }
        catch (Exception ex)
        {
        }
    }

    /// <summary>
    /// Handles only the ES_User row with UserId 1, and only if its AddPwd is non-empty and
    /// AddPwdType is 0; there is no loop, so just the first matching row is read.
    /// </summary>
    private static void ResaveUserAddPwd(IDBAccessor dba, string dbName)
    {
        try
        {
            cESParams pwhere = new cESParams();
            pwhere.SetText(0, "AddPwd", "", false, false, "<>");
            pwhere.SetInt(1, "UserId", 1);
            pwhere.SetInt(2, "AddPwdType", 0);
            IESRecordset rs = dba.SelectTable("ES_User", "AddPwd,AddPwdType,UserId", pwhere, null, dbName);
            if (rs.eof)
                return;

            string val = rs.get_fieldsText("AddPwd", "");

            val = DBHelper.EncryptSM4(val, "<USER_PWD_KEY>");

            if (string.IsNullOrEmpty(val))
            {
                return ;
            }

            cESParams set = new cESParams();
            cESParams where = new cESParams();
            set.SetText(0, "AddPwd", val);
            // AddPwdType 1 marks the value as converted, so a second run no longer selects it.
            set.SetInt(1, "AddPwdType", 1); //1表示SM4加密
            where.SetInt(0, "UserId", rs.get_fieldsInt("UserId"));
            dba.UpdateTable("ES_User", set, where, dbName);

        }
        catch (Exception ex)
        {
        }
    }

    /// <summary>
    /// History rows are filtered on PwdType 0 only, so an empty Pwd is still passed to EncryptSM4;
    /// a row is skipped only if that call returns empty.
    /// </summary>
    private static void ResaveUserPwdHisPwd(IDBAccessor dba, string dbName)
    {
        try
        {
            cESParams pwhere = new cESParams();
            pwhere.SetInt(0, "PwdType", 0);
            IESRecordset rs = dba.SelectTable("ES_UserPwdHis", "Pwd,PwdType,UserId,CreTime", pwhere, null, dbName);
            if (rs.eof)
                return;

            while (!rs.eof)
            {
                string val = rs.get_fieldsText("Pwd", "");

                val = DBHelper.EncryptSM4(val, "<USER_PWD_KEY>");

                if (string.IsNullOrEmpty(val))
                {
                    rs.MoveNext();
                    continue;
                }

                cESParams set = new cESParams();
                cESParams where = new cESParams();
                set.SetText(0, "Pwd", val);
                set.SetInt(1, "PwdType", 1); //1表示SM4加密
                where.SetInt(0, "UserId", rs.get_fieldsInt("UserId"));
                where.SetDate(1, "CreTime", rs.get_fieldsDate("CreTime"));
                where.SetInt(2, "PwdType", 0 ); //旧版的密码使用SM4加密前不先解密，因为没有加密过
                // The key is UserId plus CreTime, since a user can have several history rows;
                // PwdType 0 in the where clause keeps an already converted row with the same key
                // from being overwritten.
                dba.UpdateTable("ES_UserPwdHis", set, where, dbName);

                rs.MoveNext();


            }


        }
        catch (Exception ex)
        {
        }
    } 

    /// <summary>
    /// Same plain-text-to-SM4 conversion as the ES_User pass, applied to ES_UserRegInfo, with P2
    /// also set to the new ciphertext.
    /// </summary>
    private static void ResaveUserRegInfoUserPwd(IDBAccessor dba, string dbName)
    {
        try
        {
            cESParams pwhere = new cESParams();
            pwhere.SetText(0, "UserPwd", "", false, false, "<>");
            pwhere.SetInt(1, "PwdType", 0);
            IESRecordset rs = dba.SelectTable("ES_UserRegInfo", "UserPwd,PwdType,UserId", pwhere, null, dbName);
            if (rs.eof)
                return;

            while (!rs.eof)
            {
                string val = rs.get_fieldsText("UserPwd", "");

                val = DBHelper.EncryptSM4(val, "<USER_PWD_KEY>");

                if (string.IsNullOrEmpty(val))
                {
                    rs.MoveNext();
                    continue;
                }

                cESParams set = new cESParams();
                cESParams where = new cESParams();
                set.SetText(0, "UserPwd", val);
                set.SetInt(1, "PwdType", 1); //1表示SM4加密
                set.SetText(2, "P2", val); //备份原始密码用，反正是SM4加密的
                where.SetInt(0, "UserId", rs.get_fieldsInt("UserId"));
                dba.UpdateTable("ES_UserRegInfo", set, where, dbName);

                rs.MoveNext();


            }


        }
        catch (Exception ex)
        {
        }
    }

    /// <summary>
    /// Same conversion for ES_UserRegInfoHis; rows are matched by UserId only.
    /// </summary>
    private static void ResaveUserRegInfoHisUserPwd(IDBAccessor dba, string dbName)
    {
        try
        {
            cESParams pwhere = new cESParams();
            pwhere.SetText(0, "UserPwd", "", false, false, "<>");
            pwhere.SetInt(1, "PwdType", 0);
            IESRecordset rs = dba.SelectTable("ES_UserRegInfoHis", "UserPwd,PwdType,UserId", pwhere, null, dbName);
            if (rs.eof)
                return;

            while (!rs.eof)
            {
                string val = rs.get_fieldsText("UserPwd", "");

                val = DBHelper.EncryptSM4(val, "<USER_PWD_KEY>");

                if (string.IsNullOrEmpty(val))
                {
                    rs.MoveNext();
                    continue;
                }

                cESParams set = new cESParams();
                cESParams where = new cESParams();
                set.SetText(0, "UserPwd", val);
                set.SetInt(1, "PwdType", 1); //1表示SM4加密
                set.SetText(2, "P2", val); //备份原始密码用，反正是SM4加密的
                where.SetInt(0, "UserId", rs.get_fieldsInt("UserId"));
                dba.UpdateTable("ES_UserRegInfoHis", set, where, dbName);

                rs.MoveNext();


            }


        }
        catch (Exception ex)
        {
        }
    }

    /// <summary>
    /// Converts ES_ImUser.Pwd, always in "ESSystem" whatever the caller; rows are keyed by the text
    /// ImId, and no P2 copy is kept.
    /// </summary>
    private static void ResaveImUserPwd(IDBAccessor dba)
    {
        try
        {
            cESParams pwhere = new cESParams();
            pwhere.SetText(0, "Pwd", "", false, false, "<>");
            pwhere.SetInt(1, "PwdType", 0);
            IESRecordset rs = dba.SelectTable("ES_ImUser", "Pwd,PwdType,ImId", pwhere, null, "ESSystem");
            if (rs.eof)
                return;

            while (!rs.eof)
            {
                string val = rs.get_fieldsText("Pwd", "");

                val = DBHelper.EncryptSM4(val, "<USER_PWD_KEY>");

                if (string.IsNullOrEmpty(val))
                {
                    rs.MoveNext();
                    continue;
                }

                cESParams set = new cESParams();
                cESParams where = new cESParams();
                set.SetText(0, "Pwd", val);
                set.SetInt(1, "PwdType", 1); //1表示SM4加密
                where.SetText(0, "ImId", rs.get_fieldsText("ImId"));
                dba.UpdateTable("ES_ImUser", set, where, "ESSystem");

                rs.MoveNext();


            }


        }
        catch (Exception ex)
        {
        }
    }
}
