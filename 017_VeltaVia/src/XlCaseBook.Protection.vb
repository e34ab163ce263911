' Manages workbook protection for a case book, toggles events and screen refresh, and applies a
' single update rule. Protection runs in one of two modes, chosen by
' m_oOperator.IsSheetProtected(): per-sheet mode tracks protected sheets in m_sSheetIdsProtected,
' while whole-book mode tracks them with the m_bBookProtected flag. ProtectBook and UnProtectBook
' both stop early when m_sProtectSheetIds is empty. Rule_ApplyU runs picture, link and format
' pre-save checks when fst is True, then merges substitution variables as XML. For insert-detail
' rules it prepares a mail copy of the book, then executes the rule through g_oEMnew and appends
' the returned ids to the caller's ByRef lists.
Option Compare Text
Imports System.Xml

Imports System.Windows.Forms
Imports ESBasic
Imports ESBasic.Constants
Imports ESBasic.Logger
Imports ESBasic.Security
Imports ESCommonDefine
Imports ESBasic.Algorithm
Imports ESBasic.Helpers
Imports ESBasic.ObjectManagement
Imports ESBasic.Collections
Imports ESCore
Imports ESCore.ObjectPool
Imports ESCommonByCs.CommDefine
Imports ESDataMapping.DataDictionary
Imports ESCore.FileUtils
Imports ESCore.KeyPickup


Partial Friend Class XlCaseBook : Inherits XlBook


#Region "成员变量"

#End Region

#Region "公共属性"
#End Region

#Region "普通处理"

#Region "私有方法"

    ''' <summary>
    ''' Clears the cell range of every field, in every table, whose id is absent from the comma list
    ''' fldIds. Both the list and the id are wrapped in commas so that only whole ids match: with
    ''' fldIds "12,3", field "1" tests ",12,3," for ",1," and is cleared, while a bare
    ''' "12,3".Contains("1") would have matched. String.Contains is ordinal, so Option Compare Text
    ''' does not make this test case-insensitive.
    ''' </summary>
    Private Sub ClearRngValNotSend(ByVal fldIds As String)
        Dim xlTabCur As XlTable
        Dim fldIDCur As String = ""

        For i As Integer = 1 To m_oXlTabs.Count()
            xlTabCur = m_oXlTabs.Item(i)
            For j As Integer = 1 To xlTabCur.FieldCount
                fldIDCur = xlTabCur(j).fldId
                If Not ("," & fldIds & ",").Contains("," & fldIDCur & ",") Then
                    ' Set only when at least one range is actually cleared.
                    MarkEnblRefresh = True
                    With xlTabCur.Item("fld" & fldIDCur)
                        m_oOperator.Clear(.Rng.sheetIdx, .Rng.r1, .Rng.r2, .Rng.c1, .Rng.c2, , , True, , , , True)
                    End With
                End If
            Next
        Next

    End Sub

#End Region

#End Region

#Region "文件保护和事件处理的操作"

#Region "公共方法"

    ''' <summary>保护控件文件，同时设置保护属性(排他保护，即保护所有工作表，这是和ProtectSheet的区别)</summary>
    Friend Sub ProtectBook(Optional ByVal activingSheetId As Integer = 0)

        ''此功能需控件支持
        If Len(m_sProtectSheetIds) = 0 Then
            Return '未定义任何锁定和保护区域
        End If

        ''文件中每个工作表如果单独保护，则设置整个文件保护可能会影响使用；所以保护文件时去掉其中一个工作表，达到保护且可用的效果，根据这个特征判断是否是保护单独工作表
        If CBool(m_oOperator.IsSheetProtected()) Then
            ''这里是保护单独工作表的模式
            If activingSheetId > 0 Then
                ' In per-sheet mode, a sheet already listed in m_sSheetIdsProtected is skipped, so
                ' its protection is not applied a second time.
                If PubFunc.ItemExists(activingSheetId, m_sSheetIdsProtected) Then
                    ''针对控件不回发模式，所有工作表只能加载一次数据，后续对数据的操作都要发到服务器，所以在本地控件不保护
                    Return
                End If
            End If

            ''执行到此，控件需要被保护
        Else
            ' In whole-book mode, the flag stops a repeated protect call.
            If m_bBookProtected Then
                Return ''文件处于保护状态，不用再保护
            End If
        End If

        '禁止执行事件
        Dim bEnableEvt As Boolean = False
        ' Events stay off while protection is applied. Any exception from the operator is caught
        ' without action, and the Finally block still runs.
        Try
            bEnableEvt = DisableEvent()
            m_oOperator.ProtectBook(m_sProtectSheetIds, m_oTmpProp.ProtectPwd, m_oTmpProp.SelLockedCell, m_oTmpProp.SetFormat, m_sFileName, m_sSheetIdsProtected)
            If Not m_oOperator.IsSheetProtected() Then
                ' The flag is set only when the operator reports no per-sheet protection after the
                ' call, so per-sheet mode never sets m_bBookProtected.
                m_bBookProtected = True
            End If
        Catch ex As Exception

        Finally
            ' Events are re-enabled only when DisableEvent returned True.
            If bEnableEvt Then EnableEvent()
        End Try
    End Sub

    ''' <summary>解除控件文件保护，如果是事件处理中，需解除文件保护</summary>
    ''' <param name="forSaveFile">用一个参数，指示释放保护的情景要求，True,要修复因保护显示问题的文件，已经方面取消文件保护后，能知道根据哪个保护设置读取被保护的工作表属性等；False直接控件快速解除</param>
    ''' <returns></returns>
    Friend Function UnProtectBook(Optional ByVal forSaveFile As Boolean = False) As Boolean
        ''此功能支持需要控件支持
        If Len(m_sProtectSheetIds) = 0 Then
            ' Returns False without calling the operator when there are no protection settings.
            Return False
        End If
        If CBool(m_oOperator.IsSheetProtected()) Then
            ''这里是保护单独工作表的模式
            If String.IsNullOrEmpty(m_sSheetIdsProtected) Then
                ' In per-sheet mode with nothing recorded as protected, the operator is not
                ' called.
                Return False
            Else
                ' The record is cleared before the operator call, so a later ProtectBook will
                ' protect again even if unprotecting fails.
                m_sSheetIdsProtected = ""
            End If
        Else
            If Not m_bBookProtected Then
                Return False
            Else
                m_bBookProtected = False
            End If
        End If

        ' The Boolean result comes from the operator. forSaveFile is passed through unchanged.
        Return m_oOperator.UnProtectBook(m_sProtectSheetIds, m_oTmpProp.ProtectPwd, m_sFileName, forSaveFile)

    End Function

    Friend Function EnableEvent() As Boolean
        Return m_oOperator.EnableEvent(True)
    End Function

    ''' <summary>
    ''' ProtectBook uses this return value to decide whether to call EnableEvent afterwards.
    ''' </summary>
    Friend Function DisableEvent() As Boolean
        Return m_oOperator.EnableEvent(False)
    End Function

    Friend Function EnableRefresh() As Boolean
        Return m_oOperator.EnableRefresh(True)
    End Function

    Friend Function DisableRefresh() As Boolean
        Return m_oOperator.EnableRefresh(False)
    End Function

    ''' <summary>触发AutoId字段，形成字典集合</summary>
    ''' <param name="triggerAutoIds">[源字段索引%#%触发AutoId字段]，多个以逗号分隔，没有则触发为0，表示不触发，如1%#%3,2%#%0,3%#%3</param>
    Private Sub GetFldsAutoId(ByRef hTab As Dictionary(Of String, String), ByVal triggerAutoIds As String)
        ' Builds a map from source index to target ids. For entries "1→3", "2→0", "1→5" joined by
        ' the group separator, key "2" maps to "0" and key "1" starts as "3" with "5" appended
        ' through PubFunc.AppItemToList. Every entry, including the single entry produced by an
        ' empty input, must contain the separator, or aryRet(1) raises IndexOutOfRangeException.
        Dim aryRet() As String
        Dim aryData() As String = Split(triggerAutoIds, ",")
        Dim i As Integer

        For i = 0 To UBound(aryData)
            aryRet = Split(aryData(i), keys.K_SPLIT_BETWEEN_GROUPS)
            Dim strSrcId As String = aryRet(0)
            Dim strTrgId As String = aryRet(1)
            If hTab.ContainsKey(strSrcId) Then
                Dim sTrgIds As String = hTab(strSrcId)
                PubFunc.AppItemToList(strTrgId, sTrgIds)
                hTab(strSrcId) = sTrgIds
            Else
                hTab.Add(strSrcId, strTrgId)
            End If
        Next
    End Sub

#End Region

#End Region

''' <summary>
''' Applies one update rule. When the user declines to delete missing pictures, the method exits
''' without running the rule and leaves openIds and reSaveRcIds unchanged. Failures are raised
''' through Err.Raise using m_err or g_oEMnew.
''' </summary>
Private Sub Rule_ApplyU(ByVal upd As cRuleBase, ByVal fst As Boolean, ByRef openIds As String, ByRef reSaveRcIds As String)

    Dim rs As cRules
    Dim xmlSubst_ As String
    Dim innerBkPath As String
    If fst Then
        Dim sNotExistPics As String = ""
        If Not PreSave_NotExistPics(sNotExistPics) Then '是否有不存在的图片
            Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
        End If
        If Not String.IsNullOrEmpty(sNotExistPics) Then
            If ErrorControl.EchoMsg(ResourceControl.LoadResString("R28629", "表单中含有不存在的图片，是否删除？"), MessageBoxButtons.YesNo).Equals(DialogResult.Yes) Then
                If Not PreSave_RemoveNotExistPics(sNotExistPics) Then '删除
                    Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
                End If
            Else
                Exit Sub
            End If
        End If


        ' Pictures, links and format are read in this order. Any failure raises the error recorded
        ' in m_err.
        If Not PreSave_GetPics() Then '获取图片
            Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
        End If
        If Not PreSave_GetLinks() Then '获取链接
            Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
        End If
        If Not PreSave_getFormat() Then '从Excel读取格式（有资源）
            Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
        End If
    End If

    ' The single rule is wrapped in a cRules collection so that the collection-based agent and
    ' executor calls can be used.
    rs = New cRules
    rs.Add(upd.RuleId, upd, 0)

    '变量替换
    xmlSubst_ = m_oRuleAgent.GetRepVarInRules(rs, Enum_DataIn.XlDialog) '查找所有替换量


    If Not String.IsNullOrEmpty(upd.ExecCondSpec) Then
        Dim sXmlSPecSubst_ As String = ""
        sXmlSPecSubst_ = m_oRuleAgent.getRepVar(upd.ExecCondSpec)
        '将提醒回写放到一个节点
        Dim xDoc2 As XmlDocument = New XmlDocument
        Dim xeRetNode As XmlElement

        ' Both fragments go under one root so they parse as a single document. Each must be
        ' well-formed XML.
        xDoc2.LoadXml(String.Format("<root>{0}{1}</root>", xmlSubst_, sXmlSPecSubst_))
        xeRetNode = xDoc2.CreateElement("rtts")
        Dim sItemId As String
        Dim sNodeFilter As String
        For Each n As XmlElement In xDoc2.SelectNodes("//t")
            sItemId = n.GetAttribute("id")

            ' The first t element for each id is moved into rtts. Later duplicates are merged into
            ' it, with fid lists unioned (for example "a,b" plus "b,c" gives "a,b,c").
            sNodeFilter = String.Format("./t[@id='{0}']", sItemId)
            Dim xeNote As XmlElement = xeRetNode.SelectSingleNode(sNodeFilter)

            If xeNote Is Nothing Then
                xeRetNode.AppendChild(n)
            Else
                If Not String.IsNullOrEmpty(n.GetAttribute("fid")) Then
                    Dim fNotes As List(Of String) = New List(Of String)

                    Dim sfid As String
                    sfid = xeNote.GetAttribute("fid")
                    If sfid IsNot Nothing Then fNotes.AddRange(sfid.Split(","))

                    sfid = n.GetAttribute("fid")
                    If sfid IsNot Nothing Then
                        For Each newN As String In sfid.Split(",")
                            If Not fNotes.Contains(newN) Then
                                fNotes.Add(newN)
                            End If
                        Next
                    End If
                    xeNote.SetAttribute("fid", String.Join(",", fNotes))
                End If

                ' An f child is copied only when the kept t has no f with the same id, so the
                ' first occurrence wins.
                For Each xeNewFld As XmlElement In n.SelectNodes("./f")
                    sItemId = xeNewFld.GetAttribute("id")
                    Dim xeFld As XmlElement = xeNote.SelectSingleNode(String.Format("./f[@id='{0}']", sItemId))
                    If xeFld Is Nothing Then
                        xeNote.AppendChild(xeNewFld)
                    End If
                Next

            End If
        Next
        ' When the rule has an execution condition, the substitution XML becomes the merged rtts
        ' element.
        xmlSubst_ = xeRetNode.OuterXml
    End If
    Rule_GetRepVar(xmlSubst_, 0, False, Nothing, False)
    innerBkPath = ""

#Region "发送邮件"

    ' Only insert-detail rules produce a book file path for the executor. For every other rule
    ' type, innerBkPath stays empty.
    If upd.RuleType = Enum_RuleType.TiggerInsDt Then '插入明细表-发送邮件
        Dim bkName As String
        Dim lDotI As Integer
        Dim bkExtName As String
        bkName = SaveCaseLocal()
        Dim insDt As cRuleInsDT
        insDt = m_oRuleMail.Item(upd.RuleId)

        ' The extension runs from the last dot, so "case.xlsx" gives ".xlsx". A name with no dot
        ' makes InStrRev return 0, and Mid then raises an ArgumentException.
        lDotI = InStrRev(bkName, ".")
        bkExtName = Mid(bkName, lDotI)
        Dim sKKWkDir As String = DBHelper.GetKKWkDir(g_newConnState, Me.m_sKk)
        innerBkPath = sKKWkDir & "\" & insDt.RuleName & bkExtName
        ' File.Copy without overwrite throws when the target exists, so any previous copy is
        ' deleted first.
        If IO.File.Exists(innerBkPath) Then IO.File.Delete(innerBkPath)
        System.IO.File.Copy(bkName, innerBkPath)

        If insDt.AttForm Then '标识是否将明细表作为邮件正文
            ' With display ids, the copy is opened, fields outside the list are cleared, and the
            ' copy is saved. Otherwise the record file is written to the same path through
            ' ESCasePic.
            If insDt.AttShowRtfIds <> "" Then '更新需要展示的图片数据
                m_oOperator.openBook(sKKWkDir, innerBkPath, CESEnum_BookType.BkCase)
                ClearRngValNotSend(insDt.AttShowRtfIds)
                m_oOperator.saveBook(sKKWkDir, innerBkPath, "", "", False, FileFormat)
                If insDt.AttPdf AndAlso SpireHelper.SpireHelper.HasBindKey = False Then
                    m_oOperator.SavePdf(innerBkPath)
                End If
                m_oOperator.CloseBook(True, False, "")
            Else
                Dim sf As ESCasePic = New ESCasePic
                sf.Connect(g_newConnState, "", "")
                sf.SaveRcFile_(RtId, RcId, innerBkPath)
                If insDt.AttPdf AndAlso SpireHelper.SpireHelper.HasBindKey = False Then '生成PDF
                    m_oOperator.openBook(sKKWkDir, innerBkPath, CESEnum_BookType.BkCase)
                    m_oOperator.SavePdf(innerBkPath)
                    m_oOperator.CloseBook(True, False, "")
                End If
            End If
        End If
        ' Only the local save is deleted. The renamed copy remains for ExecURules.
        IO.File.Delete(bkName)
    End If

#End Region

    Dim sReSaveRcIds As String = ""
    Dim openId_ As String = ""
    Dim sReportIds As String = ""
    If Not g_oEMnew.ExecURules(rs, RtId, RcId, openId_, sReportIds, sReSaveRcIds, KK, WftId, WftName, innerBkPath) Then _
        Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)

    ' Results are appended to the ByRef lists, so repeated calls accumulate ids.
    PubFunc.AppItemToList(openId_, openIds, ",", False)
    PubFunc.AppItemToList(sReSaveRcIds, reSaveRcIds, ",", False)
    ' Report ids returned by the executor are passed to DownWordFile.
    DownWordFile(sReportIds)

End Sub
End Class
