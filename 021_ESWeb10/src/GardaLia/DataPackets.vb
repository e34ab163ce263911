' Turns server-side state into plain nested Hashtable and ArrayList trees, one class per message's
' data part, each exposing only public fields and a ToJson that implements IClassSendToMb. Callers
' fill the fields and then call ToJson on the outermost object. Container classes hold ArrayLists
' of other IClassSendToMb objects (tables, fields, rows, cells, cases, list items) and call ToJson
' on every element in order, so one call serializes the whole tree. Reference fields are often
' left out when Nothing or empty, while most Boolean and Integer fields are written as they are.
' No state is shared between instances.
Imports RalreTro3.LibCommon
Imports CLDBCommon

Namespace GardaLia
''' <summary>
'''  2018-11-8
''' </summary>
Public Class DataDynamicListToMb : Implements IClassSendToMb
    ''' <summary>
    ''' Each of these string fields is written only when not Nothing; an empty string is still sent.
    ''' </summary>
    Public sn As String
    Public mia As String
    Public style As String
    Public bMultiSel As Boolean

    Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
        Dim results As Hashtable = New Hashtable()

        If sn IsNot Nothing Then results.Add("sn", sn)
        ' Only the exact string "multi" becomes True, and any other non-Nothing value becomes
        ' False, so the "mia" key carries a Boolean rather than the string. When mia is Nothing
        ' the key is absent, which a receiver can tell apart from False.
        If mia IsNot Nothing Then results.Add("mia", IIf(mia = "multi", True, False))
        If style IsNot Nothing Then results.Add("style", style)
        ' Always present, so a receiver gets False rather than a missing key when multi-select is
        ' off.
        results.Add("multiSel", bMultiSel)

        Return results
    End Function
End Class
''' <summary>
'''   "UsersInfo"  消息中的  data.
'''   UsersInfoChanged 的，有 2018-11-9
''' </summary>
Public Class DataUsersInfoToMb : Implements IClassSendToMb
    Public sUserInfos As String
    Public sClassInfos As String

    Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
        Dim results As Hashtable = New Hashtable()

        ' The two strings are passed through unparsed under the short keys "us" and "cs"; only
        ' Nothing suppresses them.
        If sUserInfos IsNot Nothing Then results.Add("us", sUserInfos)
        If sClassInfos IsNot Nothing Then results.Add("cs", sClassInfos)

        Return results
    End Function
End Class
''' <summary>
'''   "UserSign"  消息中的  data.
'''   独立验证身份的， 提交请求时附件， 2018-11-9
''' </summary>
Public Class DataUserSignToMb : Implements IClassSendToMb
    Public UserId As String
    ''' <summary>
    ''' Starts as an empty list, so "sis" is sent as an empty list unless the field is set to
    ''' Nothing.
    ''' </summary>
    Public SignsInfo As New ArrayList()
    Public bUseSignPad As Boolean    '使用签名板，要有此标志。 2019.5.31
    Public SignFlds As String

    Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
        Dim results As Hashtable = New Hashtable()

        If UserId IsNot Nothing Then results.Add("uid", UserId)
        If SignsInfo IsNot Nothing Then results.Add("sis", SignsInfo)
        If SignFlds IsNot Nothing Then results.Add("sif", SignFlds)
        ' Written even when False, unlike the optional string keys above.
        results.Add("buseSignPad", bUseSignPad)

        Return results
    End Function
End Class
''' <summary>
'''   "SaveRepCase"  消息中的  data.
'''   包括 1类字段值保存错误，2类 提示信息 
''' </summary>
Public Class DataSaveCaseToMb : Implements IClassSendToMb
    Public errDesc As String     '消息中文提示信息
    Public okDesc As String     '对于正常提交后的自动保存动作，需要知道是正常保存，可以不提示。 2020.1.23
    Public errSpec As New ArrayList()    'List<此结构>， 说明 字段号，字段值的错误信息 
    Public dataCal As New DataRequestCalToMb() '所有字段的计算
    Public tasksInfo As String      '当前用户的 任务信息。xml
    Public promptMsg As String      '正常记录信息，不会驻留在消息栏中。 2018.11.13
    Public updId As String      '最后新增/更新的表行标识 2016.6.2
    Public promptNextSilent As Boolean      '下一个动作是否等默执行。  2019.8.28

    Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
        Dim results As Hashtable = New Hashtable()

        ' Unlike most classes here, this uses IsNullOrEmpty, so both Nothing and "" leave out
        ' errDesc and okDesc.
        If Not String.IsNullOrEmpty(errDesc) Then results.Add("errDesc", errDesc)
        If Not String.IsNullOrEmpty(okDesc) Then results.Add("okDesc", okDesc)
        ' An empty errSpec is left out entirely instead of sent as an empty list. Count is read
        ' directly, so errSpec must never be set to Nothing or ToJson throws.
        If errSpec.Count > 0 Then results.Add("errSpec", errSpec)
        ' dataCal is serialized through its own ToJson and always present. Like errSpec, it must
        ' not be Nothing. With a fresh instance the value is a Hashtable holding an empty
        ' "resArrV" and an empty "tbs".
        results.Add("dataCal", dataCal.ToJson())
        ' The field is named tasksInfo but the key is "tasks".
        If tasksInfo IsNot Nothing Then results.Add("tasks", tasksInfo)
        If promptMsg IsNot Nothing Then results.Add("promptMsg", promptMsg)
        If updId IsNot Nothing Then results.Add("updId", updId)

        Return results
    End Function
End Class
''' <summary>
'''   "UiSettings"  消息中的  data.
''' </summary>
Public Class DataUiSettingsToMb : Implements IClassSendToMb
    Public bShowSavePwd As Boolean    '显示用户存取按钮
    Public sNewsUrl As String
    Public sWindowCaption As String     '页面  居中方式。   2020.4.25
    Public sTitle As String             '消息模版的  标题
    Public bNewsImg As Boolean      '是否 消息展开为图片  2016.11.25
    Public sVersion As String       'UI版本号  为了支持更新了UI，不清除本地缓存  2020.1.23

    Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
        Dim results As Hashtable = New Hashtable()

        ' Both flags are always sent, while the string settings below appear only when not
        ' Nothing.
        results.Add("shSavePwd", bShowSavePwd)
        results.Add("newsImg", bNewsImg)
        If sNewsUrl IsNot Nothing Then results.Add("newsUrl", sNewsUrl)
        If sWindowCaption IsNot Nothing Then results.Add("wndCaption", sWindowCaption)
        If sTitle IsNot Nothing Then results.Add("title", sTitle)

        If sVersion IsNot Nothing Then results.Add("version", sVersion)
        Return results
    End Function
End Class
''' <summary>
'''   "RepCase"  消息中的  data.
''' </summary>
Public Class DataRepCaseToMb : Implements IClassSendToMb
    Public kk As String
    Public title As String
    Public qryOnly As Boolean = False
    Public tables As ArrayList = New ArrayList()
    Public ops As Hashtable
    Public treeSpec As Hashtable
    Public rulesManual As String
    Public canDeleteDetails As Boolean = True   '能删除  从表中的  行。

    Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
        Dim results As Hashtable = New Hashtable()

        ' kk and title are added even when Nothing, because Hashtable accepts Nothing as a value.
        ' A receiver can therefore rely on these keys existing.
        results.Add("kk", kk)
        results.Add("title", title)
        results.Add("qryOnly", qryOnly)

        Dim arr As ArrayList = New ArrayList()
        ' Every element of tables must implement IClassSendToMb, or CType throws
        ' InvalidCastException. For an empty list the loop body never runs and "tbs" is an empty
        ' list. For two DataTable objects, "tbs" holds two Hashtables in list order.
        For index = 0 To tables.Count - 1
            arr.Add(CType(tables(index), IClassSendToMb).ToJson())
        Next
        results.Add("tbs", arr)

        ' Defaults to True, so detail rows can be deleted unless a caller clears it.
        results.Add("canDeleteDetails", canDeleteDetails)

        ' ops and treeSpec are inserted as given, not converted, so their contents must already be
        ' in sendable form.
        If ops IsNot Nothing Then results.Add("ops", ops)
        If treeSpec IsNot Nothing Then results.Add("treeSpec", treeSpec)
        If rulesManual IsNot Nothing Then results.Add("rulesManual", rulesManual)

        Return results
    End Function
End Class
''' <summary>
'''   "AddRowOnMaster"  消息中的  data.
'''   "DelRowOnDetail"  消息中的  data.
'''   2018-11-9
''' </summary>
Public Class DataAddRowToMb : Implements IClassSendToMb
    ''' <summary>
    ''' Produces the same "tbs" shape as DataRepCaseToMb, carrying only the tables that changed.
    ''' </summary>
    Public tables As ArrayList = New ArrayList()

    Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
        Dim results As Hashtable = New Hashtable()

        Dim arr As ArrayList = New ArrayList()
        For index = 0 To tables.Count - 1
            arr.Add(CType(tables(index), IClassSendToMb).ToJson())
        Next
        results.Add("tbs", arr)

        Return results
    End Function
End Class
''' <summary>
'''   "DelRowOnDetail"  消息中的  data.
'''   2020-9-8
''' </summary>
Public Class DataDelRowToMb : Implements IClassSendToMb
    Public resArrV As New ArrayList()    '删除操作后  的 资源变量

    Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
        Dim results As Hashtable = New Hashtable()

        ' Sent even when empty, and the list's elements are passed through without conversion.
        results.Add("resArrV", resArrV)

        Return results
    End Function
End Class
''' <summary>
'''   "RequestCal"  消息中的  data.
'''   "NextColChosen","NextColChosen" 消息中的  data.
'''   2018-11-9
''' </summary>
Public Class DataRequestCalToMb : Implements IClassSendToMb
    ''' <summary>The keys of an entry of resArrV (a field's result): table, field, value, row, source, style, mia.</summary>
    Public NotInheritable Class DataSlot
        ''' <summary>
        ''' Single-letter and short key names keep each result entry small; code building resArrV
        ''' entries should use these constants rather than literals.
        ''' </summary>
        Public Const RttId As String = "t", RtfId As String = "f", Val As String = "v", Rn As String = "pos"
        Public Const Src As String = "src", FldStyle As String = "s", Mia As String = "mia"
    End Class
    ''' <summary>
    ''' ToJson does not convert the elements of this list, so callers must put in values that are
    ''' already sendable, such as Hashtables keyed by DataSlot constants.
    ''' </summary>
    Public resArrV As New ArrayList()    '表达式计算返回值的布尔值 ("10101")
    Public ops As Hashtable      '禁止/可访问 的 按钮，控制(<sn>,<op间逗号分割>)
    Public tables As New ArrayList()

    Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
        Dim results As Hashtable = New Hashtable()

        results.Add("resArrV", resArrV)
        ' ops is optional here, while resArrV and "tbs" are always written.
        If ops IsNot Nothing Then
            results.Add("ops", ops)
        End If
        Dim arr As ArrayList = New ArrayList()
        For index = 0 To tables.Count - 1
            arr.Add(CType(tables(index), IClassSendToMb).ToJson())
        Next
        results.Add("tbs", arr)

        Return results
    End Function
End Class
''' <summary>
'''   DataTable{}。用于多行输出（主表或从表的）。
'''   变化的表 也 用此结构
'''   2018-11-9
''' </summary>
Public Class DataTable : Implements IClassSendToMb
    ''' <summary>
    ''' Every scalar below from id to extRightward is written on each call, so a receiver always
    ''' sees them, with 0, False or Nothing as defaults.
    ''' </summary>
    Public id As Integer    '字段号
    Public title As String = ""     '标题（显示)
    '  对于反显，在选择了 填表中的数据s 时
    Public style As Integer
    ''' <summary>
    ''' A negative value marks multi-line text rather than a selection length, so range checks must
    ''' allow values below zero.
    ''' </summary>
    Public sh As Integer   '多选长度(<0时，表示时多行文本)
    Public maxRn As Integer
    Public rowIndexSpec As String   '行编号 列定义
    ''' <summary>
    ''' Holds DataField objects, serialized into "flds" in order; a non-IClassSendToMb element makes
    ''' the cast below throw.
    ''' </summary>
    Public flds As ArrayList = New ArrayList()      'List<DataField>
    ''' <summary>
    ''' Holds DataRow objects. An empty list still yields an empty "rows" array rather than a
    ''' missing key.
    ''' </summary>
    Public rows As ArrayList = New ArrayList()       'List<DataRow> 可以缺省
    Public extDownward As Boolean    '是否可以从上向下追加空行
    Public extRightward As Boolean    '是否可以从左向右（张冠）追加空列（动态表格）
    Public pp As String

    Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
        Dim arrFlds As ArrayList
        Dim results As Hashtable = New Hashtable()

        results.Add("id", id)
        results.Add("title", title)
        results.Add("style", style)
        results.Add("sh", sh)
        results.Add("maxRn", maxRn)
        results.Add("rowIndexSpec", rowIndexSpec)
        results.Add("extDownward", extDownward)
        results.Add("extRightward", extRightward)

        ' Fields are serialized before rows, but each goes under its own key, so the order of keys
        ' in the Hashtable carries no meaning.
        arrFlds = New ArrayList()
        For index = 0 To flds.Count - 1
            arrFlds.Add(CType(flds(index), IClassSendToMb).ToJson())
        Next
        results.Add("flds", arrFlds)

        Dim arrRows As ArrayList = New ArrayList()
        For index = 0 To rows.Count - 1
            arrRows.Add(CType(rows(index), IClassSendToMb).ToJson())
        Next
        results.Add("rows", arrRows)

        Return results
    End Function

    ''' <summary>
    '''   2018-11-9
    ''' </summary>
    Public Class DataField : Implements IClassSendToMb
        Public id As Integer    '字段号
        Public name As String = ""      '名数字字母下划线（英文）
        Public title As String = ""     '标题（显示)
        Public baseType As Integer      ' BaseTypeEnum
        Public timeFmt As Integer ' TimeFmtEnum
        Public locType As Integer
        Public r As Integer
        Public c As Integer
        Public l As Integer
        Public s As Integer
        Public notNull As Boolean      '非空
        Public notNullPrompt As String = ""  '非空时  提示信息
        Public mia As Integer
        Public specialBaseType As Integer
        Public hidden As Boolean  '隐藏
        Public openLinkParam As String = "" 'openLink控制，换链接 (resurl.dll.abc,,single)
        Public headMark As Integer      '应用  列的  头部图标（多文件上传时，用  圆点，就可以了）
        Public multiSelList As Boolean      '多值列表（当前修正了字段值的验证程序）
        Public dvt As Integer       'DaoValueType 填写值的值  2019.3.15， 基于列表日期时的扩充。

        Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
            Dim results As Hashtable = New Hashtable()

            ' The field's scalars are written on each call, whatever their values.
            results.Add("id", id)
            results.Add("name", name)
            ' The display title goes out under the short key "ti", unlike DataTable, which uses
            ' "title".
            results.Add("ti", title)
            results.Add("baseType", baseType)
            results.Add("timeFmt", timeFmt)
            results.Add("locType", locType)
            results.Add("r", r)
            results.Add("c", c)
            results.Add("l", l)
            results.Add("notNull", notNull)
            results.Add("notNullPrompt", notNullPrompt)
            results.Add("mia", mia)
            results.Add("specialBaseType", specialBaseType)
            results.Add("openLinkParam", openLinkParam)
            results.Add("headMark", headMark)
            results.Add("multiSelList", multiSelList)

            Return results
        End Function
    End Class
    ''' <summary>
    '''   2018-11-9
    ''' </summary>
    Public Class DataRow : Implements IClassSendToMb
        Public indexText As String = ""    '编号
        ''' <summary>
        ''' Holds DataCell objects, and their list order gives the order of "cells" in the output.
        ''' </summary>
        Public cells As ArrayList = New ArrayList()      'List<DataCell>

        Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
            Dim results As Hashtable = New Hashtable()

            ' Written even when empty, since it defaults to "".
            results.Add("indexText", indexText)

            Dim arr As ArrayList = New ArrayList()
            For index = 0 To cells.Count - 1
                arr.Add(CType(cells(index), IClassSendToMb).ToJson())
            Next
            results.Add("cells", arr)

            Return results
        End Function

        ''' <summary>
        '''   2018-11-9
        ''' </summary>
        Public Class DataCell : Implements IClassSendToMb
            Public s As Integer 'int    状态    
            Public v As String  '<>    带值      值。空串时，不必发 2019.2.2
            Public format As Integer  '  输出格式  3 位（填写/显示/查询）BaseFormatEnum
            Public sn As String '<> 单元格内容的 源 dataSn
            Public src As String  '<> 脚本数据的资源编号
            Public auto As Integer   '指示系统自动填写的值。添加取
            Public mia As Integer   'MonitorItemAttr 值，当这里不等于默认 MIA 时发；否则，由脚本 改写
            Public lnk As String    '(待决定) 超链接(包括外站)

            Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
                Dim results As Hashtable = New Hashtable()

                ' Only the status is unconditional. Strings are sent when non-empty and integers
                ' only when greater than zero, so for example mia = 0 or -1 is left out while mia
                ' = 3 is sent. The receiver must treat a missing key as the default.
                results.Add("s", s)
                If Not String.IsNullOrEmpty(v) Then results.Add("v", v)
                If Not String.IsNullOrEmpty(sn) Then results.Add("sn", sn)
                If Not String.IsNullOrEmpty(src) Then results.Add("src", src)
                If auto > 0 Then results.Add("auto", auto)
                If format > 0 Then results.Add("format", format)
                If mia > 0 Then results.Add("mia", mia)

                Return results
            End Function
        End Class
    End Class
End Class
''' <summary>
'''   "DataRepCases"  消息中的  data.
''' </summary>
Public Class DataRepCases : Implements IClassSendToMb
    Public rtId As String = ""
    ''' <summary>
    ''' page, totalPage and rowCount default to 0 and are always sent, so a query with no results
    ''' still carries a well-formed paging header.
    ''' </summary>
    Public page As Integer = 0      '页数（第几页）
    Public totalPage As Integer = 0      '总页数
    Public rowCount As Integer = 0      '总行数（备用）
    ''' <summary>
    ''' Holds DataRepCase objects, and each one becomes one Hashtable in "cases".
    ''' </summary>
    Public cases As ArrayList = New ArrayList()     'List<DataRepCase>

    ''' <summary>
    '''   2018-11-9
    ''' </summary>
    '''  2022.1.12 增加 进度信息
    Public Class DataRepCase : Implements IClassSendToMb
        Public index As String = ""     '排号(表达式)
        Public rcId As String = ""      '记录id
        Public wiId As String = ""      '工作id
        Public u As Integer = 0         'updated：表示在服务器当日的修改次数 (黑、绿，不用管）
        ''' <summary>
        ''' A single signed integer carries both progress and end state, so code reading d must take
        ''' its sign into account, not only its size.
        ''' </summary>
        Public d As Integer = 0         'done<1024   进行中为负值，最大-（done-1023)；完成为 done, 下一环节未发起处理的记录为0，
        ' 2022.1.11 recStatus 表示记录结束状态，也是这里非0值。0正常，其他(<0)作废
        Public undo As Integer = 0      'undoStre(是否可撤回工作)

        Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
            Dim results As Hashtable = New Hashtable()

            ' All six values are written on each call, with "" or 0 as the defaults.
            results.Add("index", index)
            results.Add("rcId", rcId)
            results.Add("wiId", wiId)
            results.Add("u", u)
            results.Add("d", d)
            results.Add("undo", undo)

            Return results
        End Function
    End Class

    Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
        Dim results As Hashtable = New Hashtable()

        results.Add("rtId", rtId)
        results.Add("page", page)
        results.Add("totalPage", totalPage)
        ' The field rowCount is sent under the key "cnRec".
        results.Add("cnRec", rowCount)

        Dim arr As ArrayList = New ArrayList()
        For index = 0 To cases.Count - 1
            arr.Add(CType(cases(index), IClassSendToMb).ToJson())
        Next
        results.Add("cases", arr)

        Return results
    End Function
End Class
''' <summary>
'''   "DataMbTmpsWiTodo"  消息中的  data.
'''   2018-11-9
''' </summary>
Public Class DataMbTmpsWiTodo : Implements IClassSendToMb
    ''' <summary>
    ''' Holds DataMbTmpWiTodo objects, one per table with pending items.
    ''' </summary>
    Public list As ArrayList = New ArrayList()

    Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
        Dim results As Hashtable = New Hashtable()

        Dim arr As ArrayList = New ArrayList()
        ' As in the other containers, each element is cast to IClassSendToMb; an element of
        ' another type throws InvalidCastException.
        For index = 0 To list.Count - 1
            arr.Add(CType(list(index), IClassSendToMb).ToJson())
        Next
        results.Add("list", arr)

        Return results
    End Function

    Public Class DataMbTmpWiTodo : Implements IClassSendToMb
        Public rtId As String = ""
        Public title As String = ""     '表的名称(应用）
        Public num As Integer = 0       '记录数量

        ''' <summary>
        ''' The only constructor takes all three values, so an item cannot be created without
        ''' arguments. Its field defaults are always overwritten here.
        ''' </summary>
        Public Sub New(paraRtId As String, paraTitle As String, paraNum As Integer)
            rtId = paraRtId
            title = paraTitle
            num = paraNum
        End Sub

        Public Function ToJson() As Hashtable Implements IClassSendToMb.ToJson
            Dim results As Hashtable = New Hashtable()

            results.Add("rtId", rtId)
            results.Add("title", title)
            results.Add("num", num)

            Return results
        End Function
    End Class
End Class
End Namespace
