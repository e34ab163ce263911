/*
 * Declares shared enumerations that map names to integers for fingerprint match scope, SMS states,
 * kinds and senders, special base field types, start targets, standard field options and types,
 * system fields, system id kinds, tab styles, alignment, time formats and units, user content,
 * filter and account kinds, date-part styles, database date functions, object kinds and operator
 * kinds. No member carries logic. Where values are implicit they are positional, so inserting or
 * removing a member shifts every later value.
 */
namespace ESS.Framework.Common
{
    public enum CESEnum_ScopeOfFpMatch : int
    {
        /// <summary>
        /// kUserOnThisSession is 0, so an unset CESEnum_ScopeOfFpMatch equals it.
        /// </summary>
        kUserOnThisSession,
        kUsersCanLoginWithFp,
        kUsersThisWiTodo,
        kUsersInFldScope
    }
    public enum CESEnum_SmState
    {
        /// <summary>
        /// smAll is 0 and the default; smRecv is 4.
        /// </summary>
        smAll,
        smwait,
        smSucc,
        smFail,
        smRecv
    }

    public enum CESEnum_SmType
    {
        /// <summary>
        /// Starting at 1 makes smDm 2, smQuery 3, smQryRmd 4 and smVerify 5, and leaves 0 unnamed.
        /// </summary>
        smWi = 1,
        smDm, // 发送验证码
        smQuery,
        smQryRmd,
        smVerify // 验证验证码
    }

    public enum CESEnum_SmsSenderType : int
    {
        isSmsModem,
        isSmsHttpPlatform
    }

    public enum CESEnum_SpecialBaseType
    {
        /// <summary>
        /// Values are explicit and grouped by tens: 10s for numbers, 20s for text-like kinds, 30s
        /// for date and time, 60s for pictures, QR codes and signatures, 70s for attachments. A new
        /// kind keeps this grouping only if given an explicit value in its band.
        /// </summary>
        num = 10, // 数字
               autoId = 11, // 自增ID
               str = 20,
               addr = 21,
               location = 22, // 手机定位转换后的字段.
               url = 23,
               fp = 24,      // 指纹
               dateortime = 30,
               date = 31,
               time = 32,
               dateandtime = 33,
               pic = 60,  // 图片
               qrcode = 61, // 二维码
               signature = 65, // 签名
               file = 70, // 附件
               files = 71, // 多附件
    }

    public enum CESEnum_StartType : int
    {
        stToRec,
        stToMap,
        stToModule
    }

    public enum CESEnum_StdFldOp
    {
        /// <summary>
        /// sfDropdown to sfList take 1 to 8 in order; sfDropdownOrder is set to 10, so 9 has no
        /// name.
        /// </summary>
        sfUnknown = 0, // 未知
        sfDropdown,
        sfTreeGrade,    // 按级取
        sfTreeId,       // 按指定的节点取（根据节点Id取）
        sfTreeK,        // 按叶子节点取（卡控Key）
        sfTreeFk,       // 按父帐套取（Fk）
        sfTreeDisp,     // 按摸底结点取
        sfTreeRtn,      // 选定的节点返回字段
        sfList,
        sfDropdownOrder = 10,    // 前几条
    }

    public enum CESEnum_StdType
    {
        /// <summary>
        /// stdQry is an alias of stdDynamic (both 6), so stdNotQry, the next member, is 7, and
        /// std2dBarcode, stdInfoCollection and stdSignature are 8, 9 and 10. .NET does not
        /// guarantee which of the two names ToString gives for 6.
        /// </summary>
        unknown = 0,
        stdSysvar,
        stdAutoId,
        stdDropdown,
        stdTree,
        stdList,
        stdDynamic,
        stdQry = stdDynamic,
        stdNotQry,
        std2dBarcode,  // 二维码
        stdInfoCollection, // 电信采集指标项
        stdSignature  // 电子签名
    }

    public enum CESEnum_SysFld : int
    {
        /// <summary>
        /// Implicit values run from sysRcId 0 to sysRtId 6.
        /// </summary>
        sysRcId,   //记录ID
        sysWiId,
        sysRn,     //查询时流水号,用于标识行;本记录表时,为整个记录表的统一流水号.
        sysCn,     //查询时流水号,用于标识列;本记录表时,为整个记录表的统一流水号.
        sysRc1,
        sysChanged, //记录是否被修改
        sysRtId,    // 记录表ID
    }

    public enum CESEnum_SysId : int
    {
        /// <summary>
        /// none is 0 and SysIdDsId 1; each later member is one higher in order, e.g. SysIdRuleId is
        /// 10, SysIdLinkNo 34 and SysIdCaxWriterClassId 67. Removing any member, SysIdLinkNo
        /// included, renumbers everything after it.
        /// </summary>
        none = 0,

        SysIdDsId = 1,      //数据源ID
        SysIdDeptId,        //部门ID 
        SysIdRoleId,        //角色ID
        SysIdUserId,        //用户ID
        SysIdTmpId,

        SysIdDtId,          //数据表ID
        SysIdFldId,         //字段ID
        SysIdRttId,
        SysIdRtfId,
        SysIdRuleId,        //规则ID

        SysIdPid,           //PID ID
        SysIdTId,           //Transver ID
        SysIdRouteId,       //WfRouteID
        SysIdSesId,         //Web Session ID

        SysIdLogId,
        SysIdGroupId,       //附件 Group ID
        SysIdDataDomainId,  //数据域 ID
        SysIdLinkId,        // 链接Id
        SysIdAgentSetId,    // 委托关系ID
        SysIdWebStyle,      // 界面风格配置ID

        SysIdNoticeTmpId,    // 通知模板ID
        SysIdAuthId,
        SysIdStdId,
        SysIdPiId,
        SysIdWiId,
        SysIdRcId,
        SysIdAutoTaskId,
        SysIdSmId,
        SysIdSmCmdId,
        SysIdEmailId,
        SysIdDFId,
        SysIdHandOverId,
        SysIdPicNo, // 附件ID
        SysIdLinkNo, // 链接==> 已下线.
        SysIdSchNo,
        SysIdTmpClass, // 自定义模板ID
        SysIdNotice, // 告知Id
        SysIdImId, // 消息ID
        SysIdNFSServerId,   // NFS Server Id
        SysIdNFSFolderId,   // NFS Folder Id
        SysIdNFSAuthId,     // NFS Auth Id
        SysIdIdxId,         // 动态建立的Index的Id比如 yk,yf,ye等等.
        SysIdObjId,
        SysIdDmRepoId,      // DM资料库ID
        SysIdDmDocId,       // DM资料ID
        SysIdDmFileId,      // DM文件id
        SysIdDmBaseLineId,  // DM基线Id
        SysIdDmFolderId,
        SysIdMbFuncId,      // 微功能ID
        SysIdStdClass,      // 标准应用类型ID
        SysIdViewClass,     // 应用类型ID
        SysIdRoleClassId,   // 角色固化ID
        SysIdWxApp,         // 微信应用ID
        SysIdMbListId,
        SysIdMbListItemId,
        SysIdMbScenarioId,
        SysIdMbPageId,
        SysIdMbRangeId,
        SysIdMbRangeItemId,
        SysIdDingApp,       // 钉钉ID
        SysIdWordParamId,   // 生成数据
        SysIdMbChartId,
        SysIdMbChartItemId,
        SysIdMbStyleId,
        SysIdSignId,
        SysIdMbThemeId,// 移动页面主题3.5
        SysIdCaxWriterClassId, // cax书写器固化
    }

    public enum CESEnum_TabStyle : int
    {
        unknown = 0,
        simple,
        byRow,
        byCol,
        cross
    }

    public enum CESEnum_TextAlign : int
    {
        /// <summary>
        /// Starting at 1 means a default CESEnum_TextAlign is 0, which is none of the three
        /// alignments.
        /// </summary>
        alignLeft = 1,
        alignMiddle,
        alignRight
    }

    public enum CESEnum_TimeFmt
    {
        /// <summary>
        /// Same order as the 30-band of CESEnum_SpecialBaseType: dateortime 30 pairs with
        /// DateOrTime 0, up to dateandtime 33 with DateTime 3, a difference of 30.
        /// </summary>
        DateOrTime = 0,
        pureDate,
        pureTime,
        DateTime
    }

    public enum CESEnum_TimeUnit
    {
        /// <summary>
        /// tuNone is 0, so tuMinute is 2 and tuQuarter 8, placed after tuYear. CESEnum_wftimeUnit
        /// numbers the same names differently, so casting between the two by number mismatches
        /// units.
        /// </summary>
        tuNone = 0,
        tuSecond,
        tuMinute,
        tuHour,
        tuDay,
        tuWeek,
        tuMonth,
        tuYear,
        tuQuarter
    }

    public enum CESEnum_UserContentType : int
    {
        Default = 0,
        Map, // Map模式
        Todo, // 待办列表
        qry // 查询的结果
    }

    public enum CESEnum_UserFilterType
    {
        userName,
        mobilePhone,
        email,
        userLogin,
        openId
    }

    public enum CESEnum_UserType : int
    {
        General = 0,
        DomainUser,
        autoReg, // auto Reg by mobilephone.
        ldapUser
    }

    public enum CESEnum_YmdStyle : int
    {
        /// <summary>
        /// none is 0; yymm through mmdd are 1 to 7.
        /// </summary>
        none = 0,
        yymm,
        yyyymm,
        yymmdd,
        yyyymmdd,
        yy,
        yyyy,
        mmdd
    }

    public enum CESEnum_dbFunc
    {
        dbfNone = 0,
        dbfSysDateTime,
        dbfSysDate
    }

    public enum CESEnum_objType
    {
        /// <summary>
        /// objUnknown is 0, the default; objWord is 6.
        /// </summary>
        objUnknown,
        objRt,
        objQry,
        objSmsQry,
        objBanner,
        objMap,
        objWord
    }

    public enum CESEnum_opType
    {
        opUnknown = 0,
        opOperator = 1,
        opDisplay = 2
    }

    public enum CESEnum_wftimeUnit
    {
        /// <summary>
        /// There is no none member: tuMinute is 0, so a default value is tuMinute, and tuMonth is
        /// 4.
        /// </summary>
        tuMinute,
        tuHour,
        tuDay,
        tuWeek,
        tuMonth
    }
}
