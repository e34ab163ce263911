' Turns sheet cell definitions into per-cell property hashtables, settles each cell's displayed
' text and edit style, and checks, records and saves sign content. ProcCellInTab_setAtt_ copies
' attributes from a cell's XML rule element into that cell's hashtable in moArrV. ProcOneCell_
' later reads the same hashtable to decide the cell's text and edit style, and passes any change
' to EsoSPlnyAe.PushCell. Signature fields are checked by validSign against the records in
' geUSGJl3Wj. SetSignContent queues records in that collection, GetRttId finds a field's table,
' and SaveSign recomputes the protected content of each changed record and writes it through
' ESSignRcRepo.
Option Strict Off
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports ESWeb10.ESWeb10
Imports ESWeb10.ExcelView
Imports ESCal
Imports ESCal.cESCal
Imports ES
Imports ESCal.ESEnum
Imports ESCal.ESCalFun
Imports ES.ESEnum
Imports ES.UDA
Imports ESCal.cESDef
Imports ESSql
Imports ES.cESM
Imports ES.cESPub
Imports ESEnum
Imports ESWeb10.ESWeb10.inc
Imports ESBA

Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook
    '选项
#If DUPLICATE_COPY Then ' the book's thisConn (011's BaseBook.vb)
    ''' <summary>
    ''' SaveSign connects both the sign repository and cESM with this value's m_stateForEsCore3 and
    ''' localDBKey.
    ''' </summary>
    Private UdiSM0F8q5 As connInfo
#End If
#If DUPLICATE_COPY Then ' the book's m_oESTabs (011's BaseBook pieces)
    ''' <summary>
    ''' Tables are indexed by "Tbl" plus a table id, and their Fields by a local name or by "Fld"
    ''' plus a field id; validSign and SaveSign read the first FldStdList entry's FldSign.BindRtfIds
    ''' this way, and GetRttId scans it.
    ''' </summary>
    Private Mg6Sx2cRpg As ESRtTables
#End If
#If DUPLICATE_COPY Then ' the book's m_oTabs (011's BaseBook.vb)
    Private y3ASUkfBhP As xlTables
#End If
#If DUPLICATE_COPY Then ' the book's m_oPushResult (011's BaseBook pieces)
    ''' <summary>
    ''' ProcOneCell_ calls PushCell on this only when a cell's value or edit style actually changed.
    ''' </summary>
    Private EsoSPlnyAe As IPushResult
#End If
#If DUPLICATE_COPY Then ' the book's m_oSignRcs (011's BaseBook pieces)
    ''' <summary>
    ''' Sign records: validSign loads them by RcId the first time it needs them, SetSignContent
    ''' creates an empty set when none exists, and SaveSign walks them.
    ''' </summary>
    Private geUSGJl3Wj As ESSignRcInfos
#End If

#If DUPLICATE_COPY Then ' another version's ProcCellInTab_setAtt_ (011's BaseBook.CellsAndSigns.vb holds the built copy)
    ''' <summary>
    ''' c, d and e index the cell hashtable in moArrV, f is the cell's rule element, and h is a row
    ''' index where "00" means no row is written.
    ''' </summary>
    Private Sub ProcCellInTab_setAtt_(ByVal c As Integer, ByVal d As Integer, ByVal e As Integer, ByRef f As Xml.XmlElement, Optional ByVal h As String = "00")
        '某一个单元格属性设置
        Dim cellProps As Hashtable   '某一个单元格的set属性
        Dim fldId As String
        Dim layNum As String
        '可编辑格式 -------------
        Dim style As editStyle
        Dim fld As xlField
        Dim barCode As ESStd2dBarCode
        Dim barCodeRepo As ESStd2dBarCodeRepo
        Dim fldStd As ESRtFldStd

        ' The hashtable is taken straight from moArrV, so every appendProp below changes the
        ' shared cell properties.
        cellProps = moArrV(c)(d)(e)
        fldId = f.GetAttribute("fldId")   'xml中对应的计算规则内的fldid的值

        ' Sign codes: 20 for system sign fields, 21 for fill-in ones; any other type looks up the
        ' field, so 2D barcodes get 22 or 23 and other fields get the sign text as an input
        ' placeholder.
        If f.Attributes.GetNamedItem("SignFld") IsNot Nothing AndAlso f.GetAttribute("SignFld") <> "" Then
            If f.GetAttribute("SignType") = CStr(SignFldType.System) Then
                appendProp(cellProps, "SignFld", 20)
            ElseIf f.GetAttribute("SignType") = CStr(SignFldType.FillIn) Then
                appendProp(cellProps, "SignFld", 21)
            Else
                fld = m_oTabs.GetFld(CInt(fldId))
                If fld.Is2dBarcode Then
                    barCode = New ESStd2dBarCode
                    barCodeRepo = New ESStd2dBarCodeRepo
                    ' The repository must be connected with thisConn's state before GetOne; the
                    ' fetched barcode replaces the freshly created one and supplies CodeType.
                    barCodeRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                    barCode = barCodeRepo.GetOne(CInt(fld.StdId))
                    appendProp(cellProps, "CodeType", barCode.CodeType)

                    ' Only standards of type t_Sign are looked at, in list order;
                    ' calculated-character ones add BarcodeMia together with code 22.
                    For Each fldStd In fld.m_oFldStdList
                        If fldStd.StdType = CESEnum_StdType.t_Sign Then
                            If fldStd.UseTypeOf2dBarcode = CESEnum_UseTypeOf2dBarcode.CalculateChar Then
                                appendProp(cellProps, "SignFld", 22)
                                appendProp(cellProps, "BarcodeMia", fldStd.BarcodeMia)
                            ElseIf fldStd.UseTypeOf2dBarcode = CESEnum_UseTypeOf2dBarcode.UserSelect Then
                                appendProp(cellProps, "SignFld", 23)
                            End If
                        End If
                    Next
                Else
                    appendProp(cellProps, "InputPlaceHold", f.GetAttribute("SignFld"))
                End If
            End If
        End If
        If thisBook.LinkFlds <> "" Then
            ' fldId must match a whole item of the comma-separated LinkFlds list; the check is
            ' skipped when the list is empty.
            If f_itemExists(fldId, thisBook.LinkFlds, ",") Then
                appendProp(cellProps, "LinkFld", fldId)
            End If
        End If
        layNum = f.GetAttribute("layNum")  '如果有，则表示所有行的处理规则参考第一行的配置
        If layNum.Length > 0 Then
            appendProp(cellProps, "layNum", layNum)
        End If

        '是否隐藏单元格属性
        If cellProps.ContainsKey("ShowLevel") AndAlso cellProps("ShowLevel") <= editStyle.hiddenV Then
            '允许前端显示调整。提示文字做些不同显示。
            style = CType(cellProps("CurrEditType"), editStyle)
        Else
            '可编辑格式 
            style = CType(CInt(f.GetAttribute("editStyle")), editStyle)
            appendProp(cellProps, "editStyle", CInt(style))
        End If

        appendProp(cellProps, "fldId", fldId)

        If f.Attributes.GetNamedItem("colType") IsNot Nothing AndAlso f.GetAttribute("colType") <> "" Then
            '列类型
            appendProp(cellProps, "CellType", f.GetAttribute("colType"))
        End If

        ' Only non-negative styles receive the row index, layName, import type, tree range and key
        ' column id.
        If style > -1 Then
            If h <> "00" Then
                '行 
                appendProp(cellProps, "Index", h)
            End If
            If f.Attributes.GetNamedItem("extendAttr") IsNot Nothing AndAlso f.GetAttribute("extendAttr") <> "" Then
                appendProp(cellProps, "layName", f.GetAttribute("extendAttr"))
            End If
            If style = editStyle.dropdown OrElse style = editStyle.tree OrElse style = editStyle.list Then
                If f.Attributes.GetNamedItem("Source") IsNot Nothing AndAlso f.GetAttribute("Source") = "StdCode" Then
                    appendProp(cellProps, "ImportType", f.GetAttribute("ImportType"))
                End If
            End If
            If style = editStyle.tree OrElse style = editStyle.list Then
                ' For example codeFrom "2" and codeTo "5" give TreeList "2,5".
                appendProp(cellProps, "TreeList", f.GetAttribute("codeFrom") & "," & f.GetAttribute("codeTo"))
            End If

            If f.Attributes.GetNamedItem("colId") IsNot Nothing AndAlso f.GetAttribute("colId") <> "" Then
                '列id
                appendProp(cellProps, "keyColId", f.GetAttribute("colId"))
            End If
        End If
    End Sub
#End If

    '根据单元格属性，确定一个单元格的值还有是否可以修改值
#If DUPLICATE_COPY Then ' another version's ProcOneCell_ (011's BaseBook.CellsAndSigns.vb holds the built copy)
    ''' <summary>
    ''' c is the cell's property hashtable; d is the new value; e is the field; f forces text to be
    ''' rebuilt. h indexes moSheetInfo, and h, k and l go on to the helpers and to PushCell. The
    ''' ByRef ai returns whether the value changed.
    ''' </summary>
    Private Sub ProcOneCell_(ByRef c As Hashtable, ByVal d As String, ByVal e As xlField,
                         ByVal f As Boolean, ByVal h As Integer, ByVal k As Integer,
                         ByVal l As Integer, Optional ByVal o As Boolean = False, Optional ByVal r As Boolean = False,
                         Optional ByVal s As String = "", Optional ByVal u As Integer = 0, Optional ByVal v As Boolean = False,
                         Optional ByVal x As Boolean = False, Optional ByRef ai As Boolean = False, Optional ByVal aj As Boolean = False,
                         Optional ByVal ak As Boolean = False, Optional ByVal al As Boolean = False)
        Dim styleChanged As Boolean
        ' Cells flagged mergeCell or LinkCell are left untouched and nothing is pushed for them.
        If c.ContainsKey("mergeCell") = False Then     '单元格如果有合并，则需要里面的单元格各自设置。只让第一个单元格进入
            If c.ContainsKey("LinkCell") Then
                Exit Sub   '引用本表的单元格
            End If
            Dim keepStyle As Boolean
            Dim valueChanged As Boolean = False '是否单元格内容发生了变化，发生变化就需要对该行其他单元格赋值

            ' A signature whose content check fails has its value swapped for resource text S01097
            ' before any other step, so that text is what gets stored and pushed.
            If d <> "" AndAlso thisBook.IsReadOnly = False _
            AndAlso e.IsSignature AndAlso validSign(e) = False Then
                '签名不一致的，需要改变内容
                d = Global.ESWeb10.Resources.res.S01097
            End If

            '获取cell基本属性
            feGl1955QJ(c, d, e, f, h, k, l,
                                           valueChanged, r, u, s)
            ' ai gets the real change flag before aj forces valueChanged, so the caller never sees
            ' the forced value.
            ai = valueChanged '为item2Cell函数服务
            If aj Then valueChanged = True '外面的hash表为空的时候，存值有问题的，强制为true

            ' With the book hidden only the basic attributes are set: no style change, formatting
            ' or push happens.
            If thisBook.Visible = False Then
                Exit Sub
            End If

            Dim baseType As Integer
            Dim fldId As String   '字段id
            Dim cmbList As String

            Dim style As editStyle = CType(c("CurrEditType"), editStyle)   '单元格编辑格式
            ' Styles of -3 or below are kept as they are; for example -1 goes through the style
            ' branches below.
            If style.ToString = "" OrElse style > -3 Then
                keepStyle = False
            Else
                keepStyle = True
            End If
            If keepStyle Then
            Else
                styleChanged = False
                ' Branches are tried in order: a linked list in s turns the cell into a dropdown,
                ' o locks it, x with v undoes a dropdown, and v alone restores OldCurrEditType.
                If r AndAlso s.Length > 0 Then
                    style = editStyle.dropdown
                    styleChanged = True
                    appendProp(c, "EditList", s)
                    appendProp(c, "LinkCell", u)
                ElseIf o Then
                    '有值或者强制更新才更改状态
                    If String.IsNullOrEmpty(d) = False OrElse ak Then
                        ' Locking needs a non-empty value or the ak force, and it only applies to
                        ' non-negative styles.
                        If style > -1 Then
                            style = editStyle.cantEdit
                            styleChanged = True
                        End If
                    End If
                ElseIf x AndAlso v Then
                    ' 参数更新列的范围
                    If style = editStyle.dropdown Then
                        ' Example: a dropdown cell whose field is itself a dropdown becomes a
                        ' textbox; otherwise it returns to the field's own style.
                        If e.EditStyle = editStyle.dropdown Then
                            style = editStyle.textbox
                        Else
                            style = e.EditStyle
                        End If
                        styleChanged = True
                    End If
                ElseIf v AndAlso c.ContainsKey("OldCurrEditType") Then
                    If style <> c("OldCurrEditType") Then
                        style = CType(c("OldCurrEditType"), editStyle)
                        ' When the restored style is a dropdown, r and s are refilled from
                        ' EditList so that the push carries the list again.
                        If style = editStyle.dropdown Then
                            r = True
                            s = CStr(getProp(c, "EditList", Nothing))
                        End If
                        styleChanged = True
                    End If
                    c.Remove("OldCurrEditType") '完成功能后即清除。一般也是在参数赋值或参数初始时候的紧接其后的一个单元格
                End If

                ' Without v, the style before the first change is saved once as OldCurrEditType,
                ' which a later v call restores and then removes.
                If styleChanged Then
                    If v = False AndAlso c.ContainsKey("OldCurrEditType") = False _
                    AndAlso c.ContainsKey("CurrEditType") Then
                        c.Add("OldCurrEditType", CInt(c("CurrEditType")))
                    End If
                    appendProp(c, "CurrEditType", CInt(style))
                End If

                ' With al, a cantEdit cell switches to the plain style for its field's standard
                ' type and remembers its old style the same way.
                If al AndAlso c("CurrEditType") = editStyle.cantEdit Then  '签名等固定格式也要自动变灰色的 ，按照默认的文本的格式即可
                    style = ExcelView.stdType2TdStyle(CInt(e.StdType))
                    If c.ContainsKey("OldCurrEditType") = False AndAlso c.ContainsKey("CurrEditType") Then
                        c.Add("OldCurrEditType", CInt(c("CurrEditType")))
                    End If
                    styleChanged = True
                    appendProp(c, "CurrEditType", CInt(style))
                End If
            End If '单元格可编辑属性判断

            Dim cellText As String
            Dim cellValue As String = d
            ' Text is the new value when it changed; otherwise it is the stored Text, or d when
            ' none is stored.
            cellText = CStr(IIf(valueChanged, cellValue, getProp(c, "Text", d)))  '自动获取实时的Text
            fldId = CStr(e.fldId)   '这里不区分行列的id
            baseType = CInt(e.BaseType)
            cmbList = ""   '单元格下拉项目，下拉时候才需要取。
            ' Formatting runs only when f is set or the value changed; base types 6 and 7 skip
            ' getValByStyle and are filled by their own helpers.
            If f OrElse valueChanged Then
                If cellValue IsNot Nothing AndAlso cellValue.Length > 0 AndAlso baseType <> 7 _
                AndAlso baseType <> 6 Then
                    moFormat.getValByStyle(fldId, cellValue, cellText)
                End If
                If TypeName(Me) = "BaseBook" AndAlso
                  PubWeb.GetWorkBookOptions(moOptions, "tableData", "zeroToBlank") = "true" AndAlso IsNumeric(d) Then
                    cellText = CStr(IIf(CDbl(d) = 0, "", cellText))
                End If

                appendProp(c, "Text", cellText)
                ' Kept-style cells stop here unless the login type is form, doc or form template,
                ' so for other logins they get no list and no push.
                If keepStyle Then
                    If Not ((thisConn.loginType = CESEnum_LoginType.t_Form) Or (thisConn.loginType = CESEnum_LoginType.t_Doc) Or (thisConn.loginType = CESEnum_LoginType.t_FormTemplate)) Then
                        Exit Sub
                    End If
                ElseIf baseType = 6 Then
                    '下拉列表
                    If cellValue <> "" Then
                        qpGl7xQDMw(c, cellValue, k, l)
                    End If
                    cmbList = CStr(getProp(c, "fCmbList", ""))
                ElseIf baseType = 7 Then
                    If cellValue <> "" Then
                        rgZlmfJvMn(c, cellValue, k, l)
                        ' Text is read back from c because the type-7 helper rewrites it.
                        cellText = CStr(getProp(c, "Text", ""))   '有逗号分隔问题
                    End If
                    cmbList = CStr(getProp(c, "fCmbList", ""))
                End If
            End If

            ' Nothing is pushed without mhResult or when the sheet's LocalScanText flag is set; an
            ' unchanged style is sent as an empty string.
            If Not mhResult Is Nothing AndAlso Not moSheetInfo(h).Item("LocalScanText") Then
                If valueChanged OrElse styleChanged Then
                    EsoSPlnyAe.PushCell(mhResult, h, k, l,
                                    baseType,
                                    CInt(fldId), cellValue, cellText, r,
                                    CStr(IIf(styleChanged, style, "")),
                                    s, u, cmbList)
                End If
            End If
        End If
    End Sub
#End If

    '--#################################第二大类：填单写入Excel 部分  #################################

#If DUPLICATE_COPY Then ' another version's validSign (011's BaseBook.CellsAndSigns.vb holds the built copy)
    ''' <summary>
    ''' True only when a sign record exists for the field's local name and the current values of its
    ''' bound fields equal the stored ProtectContent. Bound ids come from the record or, failing
    ''' that, from the field's first standard. If both BindRtfIds and ProtectContent are empty, ""
    ''' equals "" and the result is true.
    ''' </summary>
    Private Function validSign(ByVal c As xlField) As Boolean
        If geUSGJl3Wj Is Nothing Then
            Dim signRepo As New ESSignRcRepo
            signRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            geUSGJl3Wj = signRepo.GetListByRcId(thisBook.RcId)
        End If
        Dim signInfo As ESSignRcInfo
        signInfo = geUSGJl3Wj.Item(c.LocalName)
        If signInfo Is Nothing Then Return False

        Dim esm As New cESM
        esm.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        Dim signValues As String
        signValues = ""
        If signInfo.BindRtfIds <> "" Then
            signValues = esm.GetSignFldsValues(thisBook.kk, thisBook.RtId, signInfo.BindRtfIds)
        ElseIf signInfo.ProtectContent <> "" Then
            Dim tbl As xlTable
            tbl = c.Parent
            Dim rtFld As ESRtField
            rtFld = Mg6Sx2cRpg.Item("Tbl" & CStr(tbl.tabId)).Fields.Item(c.LocalName)
            signValues = esm.GetSignFldsValues(thisBook.kk, thisBook.RtId, rtFld.FldStdList(0).FldSign.BindRtfIds)
        End If
        Return signValues.Equals(signInfo.ProtectContent)
    End Function
#End If

#If DUPLICATE_COPY Then ' 011's BaseBook.CellsAndSigns.vb holds the built copy
    ''' <summary>
    ''' The book is first written to the local database by xl_2_localDb. A changed record is then
    ''' stored under "k" plus the field id, replacing any earlier one; fId 15 gives key "k15". The
    ''' result is always True.
    ''' </summary>
    Public Function SetSignContent(ByVal fId As Integer, ByVal rttId As Integer, ByVal SignId As Integer) As Boolean
        Dim esm As New cESM
        Me.xl_2_localDb("", False, Nothing)
        If geUSGJl3Wj Is Nothing Then geUSGJl3Wj = New ESSignRcInfos
        Dim signInfo As New ESSignRcInfo
        signInfo.RtfId = fId
        signInfo.RtId = sgWSKCfx6A.RtId
        signInfo.RttId = rttId
        signInfo.SignId = SignId

        signInfo.changed = True
        If geUSGJl3Wj.ContainsKey("k" & signInfo.RtfId.ToString) Then geUSGJl3Wj.Remove("k" & signInfo.RtfId.ToString)
        geUSGJl3Wj.Add("k" & signInfo.RtfId.ToString, signInfo, 0)
        Return True
    End Function
#End If

#If DUPLICATE_COPY Then ' 011's BaseBook.CellsAndSigns.vb holds the built copy
    ''' <summary>
    ''' The first table holding a field with that Id sets rttId; if none matches, rttId keeps
    ''' whatever the caller passed in.
    ''' </summary>
    Public Sub GetRttId(ByVal rtfId As Integer, ByRef rttId As Integer)
        Dim tbl As ESRtTable
        Dim rtFld As ESRtField
        For Each tbl In Mg6Sx2cRpg
            For Each rtFld In tbl.Fields
                If rtFld.Id = rtfId Then
                    rttId = tbl.Id
                    Exit Sub
                End If
            Next
        Next

    End Sub
#End If

#If DUPLICATE_COPY Then ' 011's BaseBook.CellsAndSigns.vb holds the built copy
    ''' <summary>
    ''' Each record gets the current RcId. Only changed records have ProtectContent recomputed from
    ''' live values and are saved. A null or empty collection returns True at once, and a failed
    ''' save raises the repository's error.
    ''' </summary>
    Public Function SaveSign() As Boolean
        If geUSGJl3Wj Is Nothing = False AndAlso geUSGJl3Wj.Count > 0 Then
            Dim esm As New cESM
            Dim rtFld As ESRtField
            Dim signRepo As New ESSignRcRepo
            signRepo.Connect(UdiSM0F8q5.m_stateForEsCore3, "", "")
            For Each signInfo As ESSignRcInfo In geUSGJl3Wj
                Dim bindRtfIds As String

                signInfo.RcId = sgWSKCfx6A.RcId '由于是动态创建的，id不存在 
                If signInfo.changed Then
                    ' Example: RttId 3 and RtfId 15 look up table "Tbl3" and field "Fld15".
                    rtFld = Mg6Sx2cRpg.Item("Tbl" & CStr(signInfo.RttId)).Fields.Item("Fld" & CStr(signInfo.RtfId))
                    bindRtfIds = rtFld.FldStdList(0).FldSign.BindRtfIds
                    esm.Connect(UdiSM0F8q5.m_stateForEsCore3, "", UdiSM0F8q5.localDBKey)
                    ' The protected content is captured from the current field values at save
                    ' time. validSign later compares against it.
                    signInfo.ProtectContent = esm.GetSignFldsValues(sgWSKCfx6A.kk, sgWSKCfx6A.RtId, bindRtfIds)

                    signInfo.BindRtfIds = bindRtfIds
                    If signRepo.Save(signInfo) = False Then
                        Err.Raise(signRepo.ErrNumber, , signRepo.ErrDescription)
                        Return False
                    End If
                    ' The flag is cleared only after a successful save, so a record that failed is
                    ' still marked changed on the next call.
                    signInfo.changed = False
                End If
            Next
        End If

        Return True
    End Function
#End If

End Class
End Namespace
