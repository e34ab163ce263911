/*
 * Maps the configuration row of table ES_HomeInfo, and its one-to-one row in ES_HomeInfo_Sub, to
 * and from an ESHome object with a nested ESUiOption, on top of the BOSet base class. Init_
 * declares the columns. Tab2BO_ turns a loaded row into an ESHome, and BO2Tab_ writes an ESHome
 * back into the table buffers; GetBO_ and SetBO_ pass data between these and the shared bo field.
 * GetOne filters for Id 1 and converts the result. Save and SetBatchOption first copy the caller's
 * object into the buffers through SetBO_, then write inside one transaction and copy chosen UI
 * options into the Role table.
 */
using System;

using System.Runtime.CompilerServices;


using System.DirectoryServices.Protocols;
using System.DirectoryServices;
using System.Security.Cryptography;


using Oak.NCL;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;


using CLDBCommon;



/// <summary>
/// Repository for the single configuration record. MainTable, SubTable, the transaction calls,
/// m_oDba and m_oConnState all come from the BOSet base. Init_ must have defined the columns, which
/// the constructor does, before any of them are read or written.
/// </summary>
public class ESHomeRepo : BOSet
{
    const int m_FId = 55600;

    //Members
  	private ESHome bo;

    //Methods
    [MethodImpl(MethodImplOptions.NoInlining)]
    protected override void Init_()
    {
        /* define up,sub,sub.f and Fk ... */
        SetMainTable("ES_HomeInfo", "", "", "", "", "");

        // Only Id gets the extra true argument here, as Id does in the sub table. It is also the
        // column GetOne filters on and the one BO2Tab_ always sets to 1.
        AddFldInMain("Id", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInMain("UpdTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        // The last number is the column size for VarChar columns, so CompanyName holds up to 100
        // characters. Int, DateTime and Text columns pass 0.
        AddFldInMain("CompanyName", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100);
        AddFldInMain("Address", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
        AddFldInMain("Zip", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 10);
        AddFldInMain("Tel", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 40);
        AddFldInMain("Fax", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        AddFldInMain("Email", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInMain("WebUrl", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100);
        AddFldInMain("BankName", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100);
        AddFldInMain("BankAccount", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInMain("TaxNo", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInMain("JPerson", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        AddFldInMain("AcctMonthType", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("AcctMonth", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("AcctDay", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("AcctTime", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        // DBName is also copied, together with CompanyName, into ES_InstanceInfo when Save gets a
        // non-empty company name.
        AddFldInMain("DBName", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);

        // These yes/no options are stored as Int. Tab2BO_ turns each one into a bool by testing
        // for exactly 1.
        AddFldInMain("DomainUser", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("AllowRoleGrp", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("AllowOuter", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);

        // The LD group, from LDEnable to LDLoginNameProp, is read into ESHome and written back as
        // plain values. LDUidFirst is the one flag in the group tested with != 0 instead of == 1.
        AddFldInMain("LDEnable", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("LDHost", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100);
        AddFldInMain("LDPort", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("LDBaseDN", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 255);
        AddFldInMain("LDBindDN", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 255);
        AddFldInMain("LDPasswd", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 255);
        AddFldInMain("LDUidFirst", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("LDLoginNameProp", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);

        // AttLimit is kept as a string of up to 20 characters and is not parsed in this class.
        AddFldInMain("AttLimit", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        AddFldInMain("MenuStyle", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("HideHead", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("HideGridline", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("HideEditbox", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        // WorkSectionPromptStyle has the widest VarChar size in the main table, 4000.
        AddFldInMain("WorkSectionPromptStyle", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 4000);
        AddFldInMain("Security", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("WfConExec", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);

        // The Primary* and Assistant* columns, together with AdminDisplayAssistant, are loaded
        // into bo.UiOption, not into ESHome itself. Save can also copy them into Role.
        AddFldInMain("PrimaryTitle", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100);
        AddFldInMain("PrimaryContentType", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("PrimaryContent", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("AdminDisplayAssistant", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("AssistantTitle", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100);
        AddFldInMain("AssistantContentType", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("AssistantContent", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("HasAppTitle", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("AppTitle", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
        AddFldInMain("AppWindowCaption", ESDataTypes.VarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);

        // AppBackgroundImage is the only Text column. It is read with GetFldSource and written
        // through the longer SetFldValue overload, not the typed accessors.
        AddFldInMain("AppBackgroundImage", ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        // DirectSql passes the same extra arguments as the UseSms group below. It is also kept in
        // the sub table, where BO2Tab_ writes it again.
        AddFldInMain("DirectSql", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, true);

        AddFldInMain("UseFingerPrint", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);

        AddFldInMain("TodoOrderBy", ESDataTypes.Int, "", "", 0);
        AddFldInMain("TodoOrd", ESDataTypes.Int, "", "", 0);
        AddFldInMain("MultiPage", ESDataTypes.Int, "", "", 0);
        AddFldInMain("PageSize", ESDataTypes.Int, "", "", 0);
        AddFldInMain("ShowDoneWi", ESDataTypes.Int, "", "", 0);
        AddFldInMain("WiDateUnit", ESDataTypes.Int, "", "", 0);
        AddFldInMain("WiDateNum", ESDataTypes.Int, "", "", 0);
        AddFldInMain("ShowRecentUse", ESDataTypes.Int, "", "", 0);
        AddFldInMain("ShowTodo", ESDataTypes.Int, "", "", 0);
        AddFldInMain("ShowDoing", ESDataTypes.Int, "", "", 0);
        AddFldInMain("ShowOffLineFillIn", ESDataTypes.Int, "", "", 0);
        AddFldInMain("MbFirstPage", ESDataTypes.Int, "", "", 0);
        AddFldInMain("UseDateObj", ESDataTypes.Int, "", "", 0);
        AddFldInMain("UseTreeObj", ESDataTypes.Int, "", "", 0);
        AddFldInMain("UsePicObj", ESDataTypes.Int, "", "", 0);

        // SmsValidPeriod stays an int. SmsVerify becomes a bool through the == 1 test.
        AddFldInMain("SmsVerify", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("SmsValidPeriod", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);

        // NFSEnable is one of the five flags that Tab2BO_ forces to false when the login feature
        // value is not positive.
        AddFldInMain("NFSEnable", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("SaveFileInNFS", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("NFSMenuEnable", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);

        // This block shares the trailing arguments false, none and true with DirectSql.
        // EnableUserAutoTask, at the end of the group, is declared without them.
        AddFldInMain("UseSms", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("UseSmtp", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("UseOtpAuth", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("MultiPwd", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("RegUserEnabled", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("ResetPwd", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("ConsolidatedAccount", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("EnableUserAutoTask", ESDataTypes.Int, "", "", 0);

        // UseBI is tested with != 0 when read. BIUrl allows up to 1500 characters, the
        // second-largest VarChar size here.
        AddFldInMain("UseBI", ESDataTypes.Int, "", "", 0);
        AddFldInMain("BIUrl", ESDataTypes.VarChar, "", "", 1500);
         // Both strings are copied unchanged by Tab2BO_ and BO2Tab_, and no check is applied to
         // them.
         AddFldInMain("TencentCloudId", ESDataTypes.VarChar, "", "", 100);
        AddFldInMain("TencentCloudKey", ESDataTypes.VarChar, "", "", 100);

        // The sub table is declared One2One with the add_upd save action. Its Id and DirectSql are
        // the only columns written for it.
        AddSubTable("ES_HomeInfo_Sub", "", "", "", false, Enum_SaveAction.add_upd, Enum_RelaType.One2One);

        /*Start fields of the BOTable "ES_HomeInfo_Sub" */
        AddFldInSub("ES_HomeInfo_Sub", "Id", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        // This DirectSql column is filled by BO2Tab_ from the same bo.DirectSql that goes into the
        // main table's DirectSql.
        AddFldInSub("ES_HomeInfo_Sub", "DirectSql", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0); 
        // Links the sub table's Id to the main Id, with restrict as one delete action and none as
        // the other.
        AddFk("ES_HomeInfo_Sub", "Id", "Id", Enum_DelAction.restrict, Enum_DelAction.none);

        /*End fields of the BOTable "ES_HomeInfo_Sub" */
    }



    //some funcs return BO

    [MethodImpl(MethodImplOptions.NoInlining)]
    ESHome Tab2BO_(int iRow = 0, Boolean checkFeature=true)
    {
        // Builds a new ESHome from row iRow of MainTable. ExistsInDB is set because the values
        // come from a loaded row, not a new one.
        ESHome bo = new ESHome();
        bo.ExistsInDB = true;
        bo.Id = MainTable.GetFldValue<int>("Id", iRow);
        bo.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", iRow);

        bo.CompanyName = MainTable.GetFldValue<string>("CompanyName", iRow);
        bo.Address = MainTable.GetFldValue<string>("Address", iRow);
        bo.Zip = MainTable.GetFldValue<string>("Zip", iRow);
        bo.Tel = MainTable.GetFldValue<string>("Tel", iRow);
        bo.Fax = MainTable.GetFldValue<string>("Fax", iRow);
        bo.Email = MainTable.GetFldValue<string>("Email", iRow);
        bo.WebUrl = MainTable.GetFldValue<string>("WebUrl", iRow);
        bo.BankName = MainTable.GetFldValue<string>("BankName", iRow);
        bo.BankAccount = MainTable.GetFldValue<string>("BankAccount", iRow);

        bo.TaxNo = MainTable.GetFldValue<string>("TaxNo", iRow);
        bo.JPerson = MainTable.GetFldValue<string>("JPerson", iRow);
        // The stored int is cast to the enum without a range check. An int with no named member
        // gives an unnamed enum value rather than an exception.
        bo.AcctMonthType = (CESEnum_FiscalMonthInYear)MainTable.GetFldValue<int>("AcctMonthType", iRow);
        bo.AcctMonth = MainTable.GetFldValue<int>("AcctMonth", iRow);
        bo.AcctDay = MainTable.GetFldValue<int>("AcctDay", iRow);
        bo.AcctTime = MainTable.GetFldValue<int>("AcctTime", iRow);
        bo.DBName = MainTable.GetFldValue<string>("DBName", iRow);
        // With == 1, only the value 1 counts as true: a stored 2 reads as false here. With the !=
        // 0 tests on LDUidFirst and UseBI, the same 2 would read as true.
        bo.DomainUser = MainTable.GetFldValue<int>("DomainUser", iRow) == 1;
        bo.AllowRoleGrp = MainTable.GetFldValue<int>("AllowRoleGrp", iRow) == 1;
        bo.AllowOuter = MainTable.GetFldValue<int>("AllowOuter", iRow) == 1;

        bo.LDEnable = MainTable.GetFldValue<int>("LDEnable", iRow) == 1;
        bo.LDHost = MainTable.GetFldValue<string>("LDHost", iRow);
        bo.LDPort = MainTable.GetFldValue<int>("LDPort", iRow);
        bo.LDBaseDN = MainTable.GetFldValue<string>("LDBaseDN", iRow);
        bo.LDBindDN = MainTable.GetFldValue<string>("LDBindDN", iRow);
        bo.LDPasswd = MainTable.GetFldValue<string>("LDPasswd", iRow);
        bo.LDUidFirst = MainTable.GetFldValue<int>("LDUidFirst", iRow) != 0;
        bo.LDLoginNameProp = MainTable.GetFldValue<string>("LDLoginNameProp", iRow);

        bo.AttLimit = MainTable.GetFldValue<string>("AttLimit", iRow);

        bo.MenuStyle = (CESEnum_MenuStyle)MainTable.GetFldValue<int>("MenuStyle", iRow);
        bo.HideHead = MainTable.GetFldValue<int>("HideHead", iRow) == 1;
        bo.HideGridline = MainTable.GetFldValue<int>("HideGridline", iRow) == 1;
        bo.HideEditbox = MainTable.GetFldValue<int>("HideEditbox", iRow) == 1;
        bo.WorkSectionPromptStyle = MainTable.GetFldValue<string>("WorkSectionPromptStyle", iRow);
        bo.Security = MainTable.GetFldValue<int>("Security", iRow) == 1;
        bo.WfConExec = MainTable.GetFldValue<int>("WfConExec", iRow) == 1;

        bo.UseFingerPrint = MainTable.GetFldValue<int>("UseFingerPrint", iRow) == 1;

        bo.NFSEnable = MainTable.GetFldValue<int>("NFSEnable", iRow) == 1;
        bo.SaveFileInNFS = MainTable.GetFldValue<int>("SaveFileInNFS", iRow) == 1;
        bo.NFSMenuEnable = MainTable.GetFldValue<int>("NFSMenuEnable", iRow) == 1;

        bo.SmsVerify = MainTable.GetFldValue<int>("SmsVerify", iRow) == 1;
        bo.SmsValidPeriod = MainTable.GetFldValue<int>("SmsValidPeriod", iRow);

        /* ESUiOption */
        ESUiOption uiOption = new ESUiOption();
        // UiOption is attached before it is filled. The object is shared by reference, so the
        // assignments below land in bo.UiOption.
        bo.UiOption = uiOption;

        uiOption.PrimaryTitle = MainTable.GetFldValue<string>("PrimaryTitle", iRow);
        uiOption.PrimaryContentType = (CESEnum_UserContentType)MainTable.GetFldValue<int>("PrimaryContentType", iRow);
        uiOption.PrimaryContent = MainTable.GetFldValue<int>("PrimaryContent", iRow);

        uiOption.AdminDisplayAssistant = MainTable.GetFldValue<int>("AdminDisplayAssistant", iRow) == 1;
        uiOption.AssistantTitle = MainTable.GetFldValue<string>("AssistantTitle", iRow);
        uiOption.AssistantContentType = (CESEnum_UserContentType)MainTable.GetFldValue<int>("AssistantContentType", iRow);
        uiOption.AssistantContent = MainTable.GetFldValue<int>("AssistantContent", iRow);

        bo.HasAppTitle = MainTable.GetFldValue<int>("HasAppTitle", iRow) == 1;
        bo.AppTitle = MainTable.GetFldValue<string>("AppTitle", iRow);
        bo.AppWindowCaption = MainTable.GetFldValue<string>("AppWindowCaption", iRow);

       // The Text column is read through its raw source and turned into a string with ToString.
       // BO2Tab_ writes it back through the matching SetFldValue overload.
       bo.AppBackgroundImage = MainTable.GetFldSource("AppBackgroundImage", iRow).ToString();
        bo.DirectSql = MainTable.GetFldValue<int>("DirectSql", iRow) == 1;

        uiOption.TodoOrderBy = MainTable.GetFldValue<int>("TodoOrderBy", iRow);
        uiOption.TodoOrd = MainTable.GetFldValue<int>("TodoOrd", iRow);
        uiOption.MultiPage = MainTable.GetFldValue<int>("MultiPage", iRow) == 1;
        uiOption.PageSize = MainTable.GetFldValue<int>("PageSize", iRow);
        uiOption.ShowDoneWi = (CESEnum_ShowDoneWi)MainTable.GetFldValue<int>("ShowDoneWi", iRow);
        uiOption.WiDateUnit = (CESEnum_TimeUnit)MainTable.GetFldValue<int>("WiDateUnit", iRow);
        uiOption.WiDateNum = MainTable.GetFldValue<int>("WiDateNum", iRow);
        uiOption.ShowRecentUse = MainTable.GetFldValue<int>("ShowRecentUse", iRow) == 1;
        uiOption.ShowTodo = MainTable.GetFldValue<int>("ShowTodo", iRow) == 1;
        uiOption.ShowDoing = MainTable.GetFldValue<int>("ShowDoing", iRow) == 1;
        uiOption.ShowOffLineFillIn = MainTable.GetFldValue<int>("ShowOffLineFillIn", iRow);
        uiOption.MbFirstPage = (CESEnum_MbFirstPage)MainTable.GetFldValue<int>("MbFirstPage", iRow);
        uiOption.UseDateObj = MainTable.GetFldValue<int>("UseDateObj", iRow) == 1;
        uiOption.UseTreeObj = MainTable.GetFldValue<int>("UseTreeObj", iRow) == 1;
        uiOption.UsePicObj = MainTable.GetFldValue<int>("UsePicObj", iRow) == 1;

        bo.UseSms = MainTable.GetFldValue<int>("UseSms", 0) == 1;
        bo.UseSmtp = MainTable.GetFldValue<int>("UseSmtp", 0) == 1;
        bo.UseOtpAuth = MainTable.GetFldValue<int>("UseOtpAuth", 0) == 1;
        bo.MultiPwd = MainTable.GetFldValue<int>("MultiPwd", 0) == 1;
        bo.RegUserEnabled = MainTable.GetFldValue<int>("RegUserEnabled", 0) == 1;
        bo.ResetPwd = MainTable.GetFldValue<int>("ResetPwd", 0) == 1;
        bo.ConsolidatedAccount = MainTable.GetFldValue<int>("ConsolidatedAccount", 0) == 1;
        bo.EnableUserAutoTask = MainTable.GetFldValue<int>("EnableUserAutoTask", 0) == 1;

        bo.UseBI = (MainTable.GetFldValue<int>("UseBI", iRow) != 0);
        bo.BIUrl = MainTable.GetFldValue<string>("BIUrl", iRow);

        bo.TencentCloudId = MainTable.GetFldValue<string>("TencentCloudId", iRow);
        bo.TencentCloudKey = MainTable.GetFldValue<string>("TencentCloudKey", iRow);

        // Feature gate. When loginInfo.feature is 0 or less and checkFeature is true, five flags
        // are cleared on the returned object only, and the stored row keeps its values. For
        // example, with feature 0 and UseBI stored as 1, bo.UseBI comes back false. With
        // checkFeature false, the stored value passes through.
        if (m_oConnState.loginInfo.feature <= 0)
        {
            if (checkFeature)
            {
                bo.UseFingerPrint = false;
                bo.UseBI = false;
                bo.UseSms = false;
                bo.UseSmtp = false;
                bo.NFSEnable = false;
            }
        }

        // The returned object is a new instance on each call. The shared bo field is set only when
        // GetBO_ calls this method.
        return bo;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    protected override void GetBO_()
    {
        // Always reads row 0 with the default checkFeature of true, so the feature gate applies to
        // what lands in bo.
        bo = Tab2BO_(0);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    void BO2Tab_(ESHome bo, int iRow = 0)
    {
        // ClearValues runs before any field is set, so it cannot undo the values assigned below.
        ClearValues();

        // Id is always written as 1 in both tables, whatever bo.Id holds. This matches the Id = 1
        // filter in GetOne.
        MainTable.SetFldValue("Id", 1, (object)1);
        // UpdTime is stamped with the local current time. Any bo.UpdTime value is not written.
        MainTable.SetFldValue("UpdTime", System.DateTime.Now);

        MainTable.SetFldValue("CompanyName", bo.CompanyName);
        MainTable.SetFldValue("Address", bo.Address);
        MainTable.SetFldValue("Zip", bo.Zip);
        MainTable.SetFldValue("Tel", bo.Tel);
        MainTable.SetFldValue("Fax", bo.Fax);
        MainTable.SetFldValue("Email", bo.Email);
        MainTable.SetFldValue("WebUrl", bo.WebUrl);
        MainTable.SetFldValue("BankName", bo.BankName);
        MainTable.SetFldValue("BankAccount", bo.BankAccount);

        MainTable.SetFldValue("TaxNo", bo.TaxNo);
        MainTable.SetFldValue("JPerson", bo.JPerson);
        MainTable.SetFldValue("AcctMonthType", (int)bo.AcctMonthType);
        MainTable.SetFldValue("AcctMonth", bo.AcctMonth);
        MainTable.SetFldValue("AcctDay", bo.AcctDay);
        MainTable.SetFldValue("AcctTime", bo.AcctTime);
        MainTable.SetFldValue("DBName", bo.DBName);
        MainTable.SetFldValue("DomainUser", bo.DomainUser ? 1 : 0);
        MainTable.SetFldValue("AllowRoleGrp", bo.AllowRoleGrp ? 1 : 0);
        MainTable.SetFldValue("AllowOuter", bo.AllowOuter ? 1 : 0);

        MainTable.SetFldValue("LDEnable", bo.LDEnable ? 1 : 0);
        MainTable.SetFldValue("LDHost", bo.LDHost);
        MainTable.SetFldValue("LDPort", bo.LDPort);
        MainTable.SetFldValue("LDBaseDN", bo.LDBaseDN);
        MainTable.SetFldValue("LDBindDN", bo.LDBindDN);
        MainTable.SetFldValue("LDPasswd", bo.LDPasswd);
        MainTable.SetFldValue("LDUidFirst", bo.LDUidFirst ? 1:0);
        MainTable.SetFldValue("LDLoginNameProp", bo.LDLoginNameProp);

        MainTable.SetFldValue("AttLimit", bo.AttLimit);
        MainTable.SetFldValue("MenuStyle", bo.MenuStyle);
        MainTable.SetFldValue("HideHead", bo.HideHead ? 1 : 0);
        MainTable.SetFldValue("HideGridline", bo.HideGridline ? 1 : 0);
        MainTable.SetFldValue("HideEditbox", bo.HideEditbox ? 1 : 0);
        MainTable.SetFldValue("WorkSectionPromptStyle", bo.WorkSectionPromptStyle);
        MainTable.SetFldValue("Security", bo.Security ? 1 : 0);
        MainTable.SetFldValue("WfConExec", bo.WfConExec ? 1 : 0);

        MainTable.SetFldValue("AppTitle", bo.AppTitle);
        MainTable.SetFldValue("AppWindowCaption", bo.AppWindowCaption);
        MainTable.SetFldValue("UseFingerPrint", bo.UseFingerPrint ? 1 : 0);

        MainTable.SetFldValue("NFSEnable", bo.NFSEnable ? 1 : 0);
        MainTable.SetFldValue("SaveFileInNFS", bo.SaveFileInNFS ? 1 : 0);
        MainTable.SetFldValue("NFSMenuEnable", bo.NFSMenuEnable ? 1 : 0);

        MainTable.SetFldValue("SmsVerify", bo.SmsVerify ? 1 : 0);
        MainTable.SetFldValue("SmsValidPeriod", bo.SmsValidPeriod);

        /* ESUiOption */
        ESUiOption uiOption = bo.UiOption;

        // bo.UiOption must be set, because its members are read here without a null check.
        MainTable.SetFldValue("PrimaryTitle", uiOption.PrimaryTitle);
        MainTable.SetFldValue("PrimaryContentType", uiOption.PrimaryContentType);
        MainTable.SetFldValue("PrimaryContent", uiOption.PrimaryContent);

        MainTable.SetFldValue("AdminDisplayAssistant", uiOption.AdminDisplayAssistant ? 1 : 0);
        MainTable.SetFldValue("AssistantTitle", uiOption.AssistantTitle);
        MainTable.SetFldValue("AssistantContentType", uiOption.AssistantContentType);
        MainTable.SetFldValue("AssistantContent", uiOption.AssistantContent);

        MainTable.SetFldValue("HasAppTitle", bo.HasAppTitle ? 1 : 0);

       // The image string goes in as the last argument of the longer overload, with "" as the
       // value argument. This mirrors the GetFldSource read in Tab2BO_.
       MainTable.SetFldValue("AppBackgroundImage", "", 0, false, bo.AppBackgroundImage);

        MainTable.SetFldValue("TodoOrderBy", uiOption.TodoOrderBy);
        MainTable.SetFldValue("TodoOrd", uiOption.TodoOrd);
        MainTable.SetFldValue("MultiPage", uiOption.MultiPage ? 1 : 0);
        MainTable.SetFldValue("PageSize", uiOption.PageSize);
        MainTable.SetFldValue("ShowDoneWi", (int)uiOption.ShowDoneWi);
        MainTable.SetFldValue("WiDateUnit", (int)uiOption.WiDateUnit);
        MainTable.SetFldValue("WiDateNum", uiOption.WiDateNum);
        MainTable.SetFldValue("ShowRecentUse", uiOption.ShowRecentUse ? 1 : 0);
        MainTable.SetFldValue("ShowTodo", uiOption.ShowTodo ? 1 : 0);
        MainTable.SetFldValue("ShowDoing", uiOption.ShowDoing ? 1 : 0);
        MainTable.SetFldValue("ShowOffLineFillIn", uiOption.ShowOffLineFillIn);
        MainTable.SetFldValue("MbFirstPage", (int)uiOption.MbFirstPage);
        MainTable.SetFldValue("UseDateObj", uiOption.UseDateObj ? 1 : 0);
        MainTable.SetFldValue("UseTreeObj", uiOption.UseTreeObj ? 1 : 0);
        MainTable.SetFldValue("UsePicObj", uiOption.UsePicObj ? 1 : 0);

        MainTable.SetFldValue("EnableUserAutoTask", bo.EnableUserAutoTask ? 1 : 0);

        MainTable.SetFldValue("UseBI", bo.UseBI ? 1 : 0);
        MainTable.SetFldValue("BIUrl", bo.BIUrl);

        MainTable.SetFldValue("TencentCloudId", bo.TencentCloudId);
        MainTable.SetFldValue("TencentCloudKey", bo.TencentCloudKey);

        /* ESHome SubTable ES_HomeInfo_Sub*/
        {
            // Fills the one-to-one sub row with Id 1 and DirectSql as 1 or 0, taken from the same
            // bool as the main column.
            BOTable vTab = SubTable("ES_HomeInfo_Sub");
            vTab.SetFldValue("Id", 1, (object)1);
            vTab.SetFldValue("DirectSql", bo.DirectSql ? 1 : 0);
        }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    protected override void SetBO_()
    {
        // Reads the shared bo field, so callers assign it first. Save and SetBatchOption both do
        // this.
        BO2Tab_(bo);
    }

    //public methods
    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESHomeRepo()
    {
        // bo starts as an empty ESHome. Init_ then declares every column, so the object is ready
        // for GetOne or Save.
        this.bo = new ESHome();
        Init_();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESHome GetOne(bool checkFeature=true)
    {
        // The filter fixes the lookup to the row with Id 1, the same Id that BO2Tab_ writes.
        MainTable.SetFilter("Id", 1, FilterCondition.Equal);

        // A false result means the read itself failed, and the base class is left to report the
        // error.
        Boolean bFind = GetOne(false, "", "", true, false);
        if (!bFind)  return null; //DB or DBA error

        // The read succeeded but found no row. Error 24609 is set with a bracketed table label,
        // and null is returned. Callers get null in both failure cases and must check the error
        // state to tell them apart.
        if (MainTable.RecordNum == 0)      //rec not found, no DB or DBA error
        {
                SetErr(24609, new string[] { "[<%客户端配置表%>]" });
                return null;
        }

        // The fresh ESHome is replaced at once by the result of Tab2BO_. checkFeature is passed
        // through, so callers can skip the feature gate.
        ESHome ret = new ESHome();
        ret = Tab2BO_(0, checkFeature);
        return ret;
    }

    /// <summary>
    /// Saves the whole record. The object is copied into the buffers, and then, inside one
    /// transaction, the main and sub rows are updated, the instance info is refreshed, Role may get
    /// the UI options, and a log entry is written before the commit.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public Boolean Save(ESHome x, Boolean applyUiOption2AllUsers=false)
    {
        //Trans Control For This save action
        Boolean bLocalTransCtrl = false;

        // The buffers are filled before BeginTrans is called. Only the database writes below run
        // inside the transaction.
        this.bo = x;  //will not be modified in side this SaveInstance!
        SetBO_();

        // The try/finally makes EndTrans run even if Update or logging throws. BeginTrans takes
        // bLocalTransCtrl by ref, and the same flag is passed to CommitTrans and EndTrans.
        try
        {
            //-------------------save action for this DBServer begine
            BeginTrans(ref bLocalTransCtrl);

            //save BO ===> DB TABS
            Update();

            // The ES_InstanceInfo write happens only when CompanyName is neither null nor empty.
            // Otherwise that table is left untouched.
            if (!string.IsNullOrEmpty(x.CompanyName))
            {
                BOTable vTab1 = new BOTable();
                vTab1.SetTableName("ES_InstanceInfo", "", "", "", "");

                vTab1.AddField("Id", ESDataTypes.VarChar, "", "", 0);
                vTab1.AddField("Name", ESDataTypes.VarChar, "", "", 0);
                vTab1.AddField("DBName", ESDataTypes.VarChar, "", "", 0);

                // The row's Id and its key value both come from Common_Fun_DB.iESCompanyInfoId,
                // not from the home record's Id.
                vTab1.SetFldValue("Id", Common_Fun_DB.iESCompanyInfoId, (object)Common_Fun_DB.iESCompanyInfoId);
                vTab1.SetFldValue("Name", x.CompanyName);
                vTab1.SetFldValue("DBName", x.DBName);
                // JoinTrans hands it m_oDba, so this write runs on the same transaction that
                // BeginTrans opened.
                vTab1.JoinTrans(m_oDba);

                vTab1.Update2DB(-1, "", "");
            }

            // The Role table object is always created. When applyUiOption2AllUsers is false, no
            // field is added and nothing is written to Role.
            BOTable vTab2 = new BOTable();
            vTab2.SetTableName("Role", "", "", "", "");
            if (applyUiOption2AllUsers)
            {
                vTab2.AddField("PrimaryTitle", ESDataTypes.VarChar, "", "", 0);
                vTab2.AddField("PrimaryContentType", ESDataTypes.Int, "", "", 0);
                vTab2.AddField("PrimaryContent", ESDataTypes.Int, "", "", 0);
                vTab2.AddField("AdminDisplayAssistant", ESDataTypes.Int, "", "", 0);
                vTab2.AddField("AssistantTitle", ESDataTypes.VarChar, "", "", 0);
                vTab2.AddField("AssistantContentType", ESDataTypes.Int, "", "", 0);
                vTab2.AddField("AssistantContent", ESDataTypes.Int, "", "", 0);
                // ShowOffLineFillIn is the only option from outside the Primary/Assistant set
                // copied to Role here. SetBatchOption copies it too.
                vTab2.AddField("ShowOffLineFillIn", ESDataTypes.Int, "", "", 0);

                ESUiOption uiOption = x.UiOption;

                vTab2.SetFldValue("PrimaryTitle", uiOption.PrimaryTitle);
                // The enum values are cast to int before they are stored.
                vTab2.SetFldValue("PrimaryContentType", (int)uiOption.PrimaryContentType);
                vTab2.SetFldValue("PrimaryContent", uiOption.PrimaryContent);

                vTab2.SetFldValue("AdminDisplayAssistant", uiOption.AdminDisplayAssistant ? 1 : 0);
                vTab2.SetFldValue("AssistantTitle", uiOption.AssistantTitle);
                vTab2.SetFldValue("AssistantContentType", (int)uiOption.AssistantContentType);
                vTab2.SetFldValue("AssistantContent", uiOption.AssistantContent);

                vTab2.SetFldValue("ShowOffLineFillIn", uiOption.ShowOffLineFillIn);

                vTab2.JoinTrans(m_oDba);
                vTab2.Update2DB(-1, "", "");
            }

            // The log entry uses message 55601 for both text arguments. It is logged through
            // m_oDba, so it shares the transaction and its commit or rollback.
            ESLogItem oLog = new ESLogItem(GetErrMsg(55601), GetErrMsg(55601), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            DBHelper.LogAction(oLog, m_oDba, m_oConnState);

            //save action for this DBServer end, for many DBServer: success；all success，commit；else rollback
            return CommitTrans(ref bLocalTransCtrl);
        }
        finally
        {
            //如果前面已经commit了，这里的EndTrans实际上不起做用
            EndTrans(bLocalTransCtrl);                                  //will close DBa
        }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public Boolean SetBatchOption(ESHome x)
    {
        //Trans Control For This save action
        Boolean bLocalTransCtrl = false;

        // As in Save, the buffers are filled through SetBO_ before the transaction starts.
        this.bo = x;  //will not be modified in side this SaveInstance!
        SetBO_();

        try
        {
            //-------------------save action for this DBServer begine
            BeginTrans(ref bLocalTransCtrl);

            // In SQL, where 1=1 matches every row, so the main-table update is not limited to Id
            // 1.
            String sWhere = " where 1=1";
            MainTable.Update2DB(-1, "", sWhere);

            BOTable vTab1 = new BOTable();
            vTab1.SetTableName("Role", "", "", "", "");

            vTab1.AddField("TodoOrderBy", ESDataTypes.Int, "", "", 0);
            vTab1.AddField("TodoOrd", ESDataTypes.Int, "", "", 0);
            vTab1.AddField("MultiPage", ESDataTypes.Int, "", "", 0);
            vTab1.AddField("PageSize", ESDataTypes.Int, "", "", 0);
            vTab1.AddField("ShowDoneWi", ESDataTypes.Int, "", "", 0);
            vTab1.AddField("WiDateUnit", ESDataTypes.Int, "", "", 0);
            vTab1.AddField("WiDateNum", ESDataTypes.Int, "", "", 0);
            vTab1.AddField("ShowRecentUse", ESDataTypes.Int, "", "", 0);
            vTab1.AddField("ShowTodo", ESDataTypes.Int, "", "", 0);
            vTab1.AddField("ShowDoing", ESDataTypes.Int, "", "", 0);

            vTab1.AddField("ShowOffLineFillIn", ESDataTypes.Int, "", "", 0);
            vTab1.AddField("MbFirstPage", ESDataTypes.Int, "", "", 0);
            vTab1.AddField("UseDateObj", ESDataTypes.Int, "", "", 0);
            vTab1.AddField("UseTreeObj", ESDataTypes.Int, "", "", 0);
            vTab1.AddField("UsePicObj", ESDataTypes.Int, "", "", 0);

            /* ESUiOption */
            ESUiOption uiOption = x.UiOption;

            vTab1.SetFldValue("TodoOrderBy", uiOption.TodoOrderBy);
            vTab1.SetFldValue("TodoOrd", uiOption.TodoOrd);
            vTab1.SetFldValue("MultiPage", uiOption.MultiPage ? 1 : 0);
            vTab1.SetFldValue("PageSize", uiOption.PageSize);
            vTab1.SetFldValue("ShowDoneWi", (int)uiOption.ShowDoneWi);
            vTab1.SetFldValue("WiDateUnit", (int)uiOption.WiDateUnit);
            vTab1.SetFldValue("WiDateNum", uiOption.WiDateNum);
            vTab1.SetFldValue("ShowRecentUse", uiOption.ShowRecentUse ? 1 : 0);
            vTab1.SetFldValue("ShowTodo", uiOption.ShowTodo ? 1 : 0);
            vTab1.SetFldValue("ShowDoing", uiOption.ShowDoing ? 1 : 0);
            vTab1.SetFldValue("ShowOffLineFillIn", uiOption.ShowOffLineFillIn);
            vTab1.SetFldValue("MbFirstPage", (int)uiOption.MbFirstPage);

            vTab1.SetFldValue("UseDateObj", uiOption.UseDateObj ? 1 : 0);
            vTab1.SetFldValue("UseTreeObj", uiOption.UseTreeObj ? 1 : 0);
            vTab1.SetFldValue("UsePicObj", uiOption.UsePicObj ? 1 : 0);

            // JoinTrans puts the Role update on the open transaction, so it commits or rolls back
            // together with the ES_HomeInfo update above.
            vTab1.JoinTrans(m_oDba);
            vTab1.Update2DB(-1, "", "");

            //save action for this DBServer end, for many DBServer: success；all success，commit；else rollback
            return CommitTrans(ref bLocalTransCtrl);
        }
        finally
        {
            //如果前面已经commit了，这里的EndTrans实际上不起做用
            EndTrans(bLocalTransCtrl);                                  //will close DBa
        }
    }
}
