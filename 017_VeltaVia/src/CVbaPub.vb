' Copies data from one record of a set of source runtime tables into a new record of destination
' tables, driven by field pairs collected beforehand. The constructor calls Init, which opens a
' local database accessor. InitRt then binds a route id and its source tables. PushFldsPair
' gathers destination-to-source mappings or fixed values, and GetSrcFlds turns the source side
' into XML. TransData resolves every pair through GetFldObj and ESF2XLF and writes the values with
' SQL inside a transaction. The field-name cache, the mapping dictionary and the initialised flag
' are shared by these calls and are reset only by Clear.
Option Compare Text
Option Explicit On
Imports System.Xml
Imports System.Runtime.InteropServices
Imports ESBasic
Imports ESBasic.Xml
Imports ESBasic.Security
Imports CLDBCommon
Imports ESBasic.Helpers
Imports ESBasic.Db.Dao
Imports ESEventProvider

<ProgId("CVbaPub_NET.CVbaPub")> Public Class CVbaPub

    ''' <summary>
    ''' Used only as a factory for the elements built in GetSrcFlds and TransData; nothing is ever
    ''' loaded into it.
    ''' </summary>
    Private m_oXml As XmlDocument = New XmlDocument
    ''' <summary>
    ''' Cache from a "table&lt;separator&gt;field" name to the resolved field object, filled by
    ''' GetFldObj and emptied only by Clear.
    ''' </summary>
    Private m_hFlds As Dictionary(Of String, ESRtField) = New Dictionary(Of String, ESRtField)
    '逗号分隔的，带有表名的全名
    Private m_hInitFlds As Dictionary(Of String, Collection) = New Dictionary(Of String, Collection)
    ''' <summary>
    ''' Named parameters set through SetWordParam and handed out by WordParam.
    ''' </summary>
    Private m_hWordParam As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
    Public m_oSrcTabs As ESRtTables
    ''' <summary>
    ''' Gates TransData and WordParam; set by InitRt and SetWordParam, cleared by Clear.
    ''' </summary>
    Public m_bHasInitData As Boolean
    Public m_sRtId As String

    Private m_sConn As String
    Private m_oDba As IDBAccessor

    ''' <summary>
    ''' Resets only the per-route state; the connection string and accessor survive, so the instance
    ''' can be reused for another route.
    ''' </summary>
    Friend Sub Clear()

        m_bHasInitData = False
        m_sRtId = ""
        m_hFlds.Clear()
        m_hInitFlds.Clear()
        m_oSrcTabs = Nothing
        m_hWordParam.Clear()

    End Sub

    ''' <summary>
    ''' Creates the accessor that TransData and RollBackTrans depend on; conn is only read despite
    ''' ByRef.
    ''' </summary>
    Friend Sub Init(ByRef conn As String)
        m_sConn = conn
        m_oDba = DBHelper.CreateDba2Local(m_sConn, "")

    End Sub

    Friend Sub InitRt(rtId As String, ByRef srcTabs As ESRtTables)
        ' A repeated call with the same route id keeps the collected pairs, the cache and the
        ' first srcTabs, so later calls add to the existing state.
        If m_sRtId <> rtId Then
            Me.Clear()
            m_sRtId = rtId
            m_oSrcTabs = srcTabs
        End If
        m_bHasInitData = True

    End Sub

    'srcFld的值是ESVBA接口的，一般都是显示名全称
    Friend Sub PushFldsPair(destFld As String, srcFld As String, Optional isValue As Boolean = False)
        ' Nothing is stored as an empty string, so every item in a collection is a string.
        If srcFld Is Nothing Then srcFld = ""
        Dim c As Collection
        ' Repeated destination names append to the same collection in call order; that order
        ' matters because simple tables use only the last item.
        If m_hInitFlds.ContainsKey(destFld) Then
            c = m_hInitFlds.Item(destFld)
            If isValue Then
                ' A fixed value's key is the collection hash code plus the count before adding;
                ' with hash 500, a fixed third item gets key "502", which TransData tests as
                ' 500+3-1.
                c.Add(srcFld, c.GetHashCode + c.Count)
            Else
                c.Add(srcFld)
            End If
            m_hInitFlds.Item(destFld) = c
        Else
            c = New Collection
            If isValue Then
                c.Add(srcFld, c.GetHashCode)
            Else
                c.Add(srcFld)
            End If

            m_hInitFlds.Add(destFld, c)
        End If

    End Sub

    ''名称可以为TableName.FieldName 名称或者是路由表字段名称
    Friend Function GetFldObj(fldName As String, ByRef tabs As ESRtTables, ByRef t As ESRtTable) As ESRtField
        Dim tabName As String = String.Empty
        Dim fName As String = String.Empty
        If InStr(fldName, ESEventProvider.ESConst.c_TblFldSprtr) > 0 Then
            If m_hFlds.ContainsKey(fldName) Then
                Dim f0 = m_hFlds.Item(fldName)
                t = tabs.ItemById(f0.RttId)
                Return f0
            Else
                ' Only the first two parts are used, so text after a second separator is ignored.
                tabName = Split(fldName, ESEventProvider.ESConst.c_TblFldSprtr)(0)
                fName = Split(fldName, ESEventProvider.ESConst.c_TblFldSprtr)(1)
            End If
        Else
            fName = fldName
        End If

        Dim t1 As ESRtTable
        Dim f As ESRtField
        t1 = Nothing
        f = Nothing
        If Len(tabName) > 0 Then
            If Not tabs.ContainsKey(tabName) Then Return Nothing
            t1 = tabs.Item(tabName)
            If Not t1.Fields.Exists(fName) Then Return Nothing
            f = t1.Fields.Item(fName)
        Else


            For i = 0 To tabs.Count - 1
                t1 = tabs.Item(i)

                If t1.Fields.Exists(fName) Then
                    f = t1.Fields.Item(fName)
                    Exit For
                End If

            Next
        End If
        If f Is Nothing Then Return Nothing
        ' For an unqualified name, t1 is still the table where the loop stopped, so the cache key
        ' names the table that actually owns the field.
        If tabName = "" Then tabName = t1.Name
        If Not m_hFlds.ContainsKey(tabName & ESEventProvider.ESConst.c_TblFldSprtr & fName) Then
            m_hFlds.Add(tabName & ESEventProvider.ESConst.c_TblFldSprtr & fName, f)
        End If
        t = tabs.ItemById(f.RttId)
        Return f
    End Function

    Friend Function ESF2XLF(ByRef esf As ESRtField, t As ESRtTable, ByRef xlTabs As XlTables) As XlField
        If esf Is Nothing Then Return Nothing
        ' Vertical tables append the field's HeadMark to the key, so each head mark maps to its
        ' own XlTable; other styles use the table id alone.
        Dim key As String = t_RUL & t.Id
        If t.Style = CESEnum_TabStyle.vertical Then key &= esf.HeadMark
        If Not xlTabs.Exists(key) Then Return Nothing
        Return xlTabs.Item(key).Fields.Item(f_RUL & esf.Id)
    End Function

    ''' <summary>
    ''' Walks every collected source entry for all destinations; entries that resolve to no field,
    ''' such as most fixed values, are skipped. Returns an empty string when no pairs exist.
    ''' </summary>
    Friend Function GetSrcFlds() As String
        If m_hInitFlds.Count = 0 Then Return ""

        Dim tX As XmlElement = m_oXml.CreateElement(e_srcFlds)
        Dim c As Integer = m_hInitFlds.Count
        Dim t As ESRtTable
        Dim f As ESRtField
        Dim col As Collection
        Dim tNode As XmlElement
        Dim s As String = ""
        Dim j As Integer
        For Each col In m_hInitFlds.Values

            For j = 1 To col.Count
                f = GetFldObj(col(j), m_oSrcTabs, t)


                If Not f Is Nothing Then
                    ' Horizontal tables record "tableId<separator>fieldId" in the table node's a_T
                    ' list, while other styles get one child element per field.
                    If t.Style = CESEnum_TabStyle.horizontal Then
                        tNode = Me.PushTNode(t.Id, t.Name, tX)
                        s = tNode.GetAttribute(a_T)
                        PubFunc.AppItemToList(t.Id.ToString & ESEventProvider.ESConst.c_RuntTabFldValSrpt & f.Id.ToString, s, ESEventProvider.ESConst.c_ssprtr, False)
                        tNode.SetAttribute(a_T, s)
                    Else
                        tNode = Me.PushTNode(t.Id, t.Name, tX)
                        Me.PushFNode(f.Id, f.Name, tNode)
                    End If


                End If
            Next
        Next
        Return tX.OuterXml
    End Function

    Private Function PushTNode(iD As Integer, name As String, ByRef parentNode As XmlElement) As XmlElement

        ' Reuses the child whose i attribute equals the id; otherwise a new one is appended, so
        ' repeated ids do not duplicate nodes.
        Dim tNode As XmlElement = parentNode.SelectSingleNode("TABLE[@i='" & iD & "']")

        If tNode Is Nothing Then
            tNode = m_oXml.CreateElement(e_Flds)
            parentNode.AppendChild(tNode)

            tNode.SetAttribute(a_I, iD)
            tNode.SetAttribute(a_N, name)
        End If
        Return tNode
    End Function

    Private Sub PushFNode(iD As Integer, name As String, ByRef parentNode As XmlElement)

        ' Same reuse-or-append rule as PushTNode, applied one level down for field elements.
        Dim fNode As XmlElement = parentNode.SelectSingleNode("F[@i='" & iD & "']")

        If fNode Is Nothing Then
            fNode = m_oXml.CreateElement(e_Fld)
            parentNode.AppendChild(fNode)

            fNode.SetAttribute(a_I, iD)
            fNode.SetAttribute(a_N, name)
        End If

    End Sub


    'changedFlds的格式 表wolamp.wol_tabID=控件fldA,fldB,fldC;表wolamp.tabxx=控件fld1,fld2,fld3
    '表名和控件名用等号
    'changedFlds里面是创建新的Xml对象节点的

    Friend Sub TransData(newkk As String, oldkk As String, ByRef destTabs As ESRtTables, ByRef destXlTabs As XlTables, ByRef srcXlTabs As XlTables, ByRef changedFlds As String)
        If Not m_bHasInitData Then Return
        Dim arrTabFlds() As String
        Dim i As Integer
        Dim j As Integer
        Dim c As cESParams
        Dim sql As String
        Dim isNewCreate As Boolean
        Dim isValue As Boolean
        Dim destRtTab As ESRtTable = Nothing
        Dim srcRtTab As ESRtTable = Nothing
        Dim destTab As XlTable = Nothing
        Dim srcTab As XlTable = Nothing

        Dim hChangedFldsOnDestTabs As Dictionary(Of String, String)
        Dim tFldInfX As XmlElement
        Dim k As String
        Dim m As Integer
        Dim e3 As IESRecordset
        Dim destFieldX As XlField = Nothing
        Dim sourceFieldX As XlField = Nothing
        Dim inD As Integer
        Dim colField As Collection
        Dim fldInfX As XmlElement
        Dim xlfNode As XmlElement
        c = New cESParams
        hChangedFldsOnDestTabs = New Dictionary(Of String, String)
        '确定表“目标表（保存后的表）-字段列表”，key是表名，value是当前界面中的控件名
        If Len(changedFlds) > 0 Then
            ' For input "tabA=f1,f2;tabB=f3", each piece splits into a table name and its field
            ' list; a repeated table name makes Dictionary.Add throw.
            arrTabFlds = Split(changedFlds, c_hashSprtr_OutTab)
            For i = 0 To UBound(arrTabFlds)
                hChangedFldsOnDestTabs.Add(Split(arrTabFlds(i), c_hashSprtr_TabFld)(0), Split(arrTabFlds(i), c_hashSprtr_TabFld)(1))
            Next
        End If

        'isNewCreate表示是否启动过一个事务，currTrans标示目前过程结束时，是否处于事务保护之中，
        '有可能是之前就有事务，也可能是刚启动
        isNewCreate = Not m_oDba.inTrans
        ' A transaction is opened only if none is active, and only one opened here is committed
        ' here; exceptions leave it open for RollBackTrans.
        If isNewCreate Then
            m_oDba.BeginTrans()
        End If

        Dim srcFld As ESRtField = Nothing
        Dim tInfXtyp As String = ""
        Dim fVal0 As Object = Nothing
        Dim tgtFldInf As XmlElement = m_oXml.CreateElement(e_vbaFM)

        For Each k In m_hInitFlds.Keys
            ' An empty destination key could come from PushFldsPair with an empty name and is
            ' never processed.
            If k = "" Then Continue For

            Dim fldA = GetFldObj(k, destTabs, destRtTab)
            destFieldX = ESF2XLF(fldA, destRtTab, destXlTabs)
            ' The parent XlTable's style chooses between the simple, horizontal and cross handling
            ' below.
            destTab = CType(destFieldX.Parent, XlTable)

            colField = m_hInitFlds(k)


            For inD = 1 To colField.Count
                ' A simple table's field takes its last item only.
                If destTab.Style = CESEnum_TabStyle.simple AndAlso inD < colField.Count Then Continue For

                ' Cross-style destinations never enter this block or the branches below, so they
                ' copy nothing and are left out of changedFlds.
                If (destTab.Style <> CESEnum_TabStyle.simple AndAlso destTab.Style <> CESEnum_TabStyle.cross) OrElse _
                    (destTab.Style = CESEnum_TabStyle.simple AndAlso inD = colField.Count) Then
                    '如果固定值的，以固定值方式直接设置，也不需要知道原来就有什么值就能覆盖，直接覆盖给一个值
                    If colField.Contains(colField.GetHashCode + inD - 1) Then
                        isValue = True
                        fVal0 = colField.Item(inD)
                    Else
                        '普通方式，用来源字段值来设置目的字段值
                        srcFld = GetFldObj(colField.Item(inD), m_oSrcTabs, srcRtTab)
                        isValue = False
                        sourceFieldX = ESF2XLF(srcFld, srcRtTab, srcXlTabs)

                        srcTab = CType(sourceFieldX.Parent, XlTable)
                    End If

                End If

                '1、简单表

                If destTab.Style = CESEnum_TabStyle.simple Then
                    If isValue Then
                        ' An empty or missing fixed value leaves the destination column as it was.
                        If Not fVal0 Is Nothing AndAlso CStr(fVal0).Length > 0 Then
                            sql = "UPDATE " & destTab.LocalName & " SET " & destFieldX.LocalName & "='" & _
                            Replace(CStr(fVal0), "'", "''") & "' WHERE keyValue='" & Replace(newkk, "'", "''") & "'"
                            m_oDba.ExecSql(sql, c, Nothing, False, Nothing)
                        End If
                    Else
                        ' Only the first row's value from the old record is copied, and an empty
                        ' value skips the UPDATE.
                        sql = "SELECT " & sourceFieldX.LocalName & " FROM " & srcTab.LocalName & " WHERE " & m_sKKLocalName & "='" & Replace(oldkk, "'", "''") & "'"
                        e3 = m_oDba.ExecQuery(sql, c, Nothing)

                        Using e3
                            If CStr(e3.fields(0, "")) <> "" Then
                                sql = "UPDATE " & destTab.LocalName & " SET " & destFieldX.LocalName & "='" & _
                                    Replace(CStr(e3.fields(0, "")), "'", "''") & "' WHERE keyValue='" & Replace(newkk, "'", "''") & "'"
                                m_oDba.ExecSql(sql, c, Nothing, False, Nothing)
                            End If
                        End Using

                    End If

                ElseIf destTab.Style <> CESEnum_TabStyle.cross Then

                    '2、横排表
                    tFldInfX = CType(tgtFldInf.SelectSingleNode("ai/rutTabs[@v='" & destTab.LocalName & "']"), XmlElement)
                    ' One plan element per destination table, holding its style, its row count in
                    ' a_RC and its column list in a_Tps; i keeps the row count recorded before
                    ' this key.
                    If tFldInfX Is Nothing Then
                        tFldInfX = CType(tgtFldInf.AppendChild(m_oXml.CreateElement(e_vbaT)), XmlElement)
                        tFldInfX.SetAttribute(a_N, destTab.LocalName)
                        tFldInfX.SetAttribute(a_St, CStr(destTab.Style))
                        tFldInfX.SetAttribute(a_RC, "0")
                        i = 0
                        tInfXtyp = ""
                    Else
                        i = CType(tFldInfX.GetAttribute(a_RC), Integer)
                        tInfXtyp = tFldInfX.GetAttribute(a_Tps)
                    End If

                    PubFunc.AppItemToList(destFieldX.LocalName, tInfXtyp, c_ssprtr, False)

                    tFldInfX.SetAttribute(a_Tps, tInfXtyp)

                    fldInfX = CType(tFldInfX.SelectSingleNode("k[@n=" & k & "]"), XmlElement)
                    ' One child per destination key; m counts its existing values, so new values
                    ' are numbered from m+1.
                    If fldInfX Is Nothing Then
                        fldInfX = CType(tFldInfX.AppendChild(m_oXml.CreateElement(e_K)), XmlElement)
                        fldInfX.SetAttribute(a_N, k)
                        m = 0
                    Else
                        m = fldInfX.ChildNodes.Count
                    End If

                    If isValue Then
                        If Not fVal0 Is Nothing AndAlso CStr(fVal0) <> "" Then
                            xlfNode = Me.m_oXml.CreateElement(e_F)
                            fldInfX.AppendChild(xlfNode)
                            xlfNode.SetAttribute(a_V, fVal0)
                            xlfNode.SetAttribute(a_SN, m + 1)
                            m = m + 1
                        End If

                    Else

                        '普通方式，用来源字段值来设置目的字段值

                        sql = "SELECT " & sourceFieldX.LocalName & " FROM " & srcTab.LocalName & " WHERE " & m_sKKLocalName & "='" & Replace(oldkk, "'", "''") & "'"
                        e3 = m_oDba.ExecQuery(sql, c, Nothing)
                        Using e3
                            If Not (e3.eof) AndAlso e3.rowCount > 0 Then
                                ' Each source row becomes one value element, numbered
                                ' consecutively after any already present.
                                For n As Integer = 1 To e3.rowCount
                                    xlfNode = Me.m_oXml.CreateElement(e_F)
                                    fldInfX.AppendChild(xlfNode)
                                    xlfNode.SetAttribute(a_V, e3.fields(0, ""))
                                    xlfNode.SetAttribute(a_SN, m + n)
                                    e3.moveNext()
                                Next
                                m = m + e3.rowCount
                            End If
                        End Using
                    End If
                    ' A table's row count becomes the largest count among its keys, so a key with
                    ' fewer values leaves later rows blank.
                    If m > i Then
                        tFldInfX.SetAttribute(a_RC, m)
                    End If

                End If
            Next

            If destTab.Style <> CESEnum_TabStyle.cross Then
                Dim tNam = destTab.LocalName
                If hChangedFldsOnDestTabs.ContainsKey(tNam) Then
                    tInfXtyp = hChangedFldsOnDestTabs(tNam)
                    ' The destination column is added to the table's list, so a table already
                    ' present in changedFlds keeps its earlier fields.
                    PubFunc.AppItemToList(destFieldX.LocalName, tInfXtyp, c_ssprtr, False)
                    hChangedFldsOnDestTabs(tNam) = tInfXtyp
                Else
                    hChangedFldsOnDestTabs.Add(tNam, destFieldX.LocalName)
                End If
            End If

        Next

        If hChangedFldsOnDestTabs.Count > 0 Then
            ' Pairs are joined with valueFirst True; if no table was touched and none was passed
            ' in, changedFlds is left as it was.
            changedFlds = ModESClient.JoinHash(hChangedFldsOnDestTabs, c_hashSprtr_OutTab, c_hashSprtr_TabFld, True)
        End If


        ' With no horizontal work planned, only the transaction opened here is committed before
        ' returning.
        If Not tgtFldInf.HasChildNodes Then
            If isNewCreate AndAlso m_oDba.inTrans Then
                m_oDba.CommitTrans()
            End If

            Return
        End If


        For Each tFldInfX In tgtFldInf.ChildNodes
            i = CType(tFldInfX.GetAttribute(a_RC), Integer)
            Dim bVal As Object

            Dim m1 = tFldInfX.GetAttribute(a_N)
            Dim m2 = tFldInfX.GetAttribute(a_V)

            Dim kkLit As String = "'" & Replace(newkk, "'", "''") & "'"
            ' Rows are selected by key column and row column from the source named in the plan
            ' element; the new key is written as a quoted literal.
            sql = "INSERT INTO " & m2 & " SELECT DISTINCT " & m_sKKLocalName & "," & kkLit & ",n0," & m_sRowLocalName & " FROM " & m1

            ' One INSERT per planned row j; a key with no value for that row contributes an empty
            ' string to the condition.
            For j = 1 To i
                ''将j行，k列的值赋值到下面
                Dim s2 = ""

                For Each fldInfX In tFldInfX.ChildNodes

                    xlfNode = CType(fldInfX.SelectSingleNode("k[@n=" & j & "]"), XmlElement)
                    If xlfNode Is Nothing Then
                        bVal = ""
                    Else
                        bVal = xlfNode.GetAttribute(a_V)
                    End If
                    PubFunc.AppItemToList("此处将可能存在逗号的我们要先转换一下标记" & bVal & "此处将可能存在逗号的我们要先转换一下标记", s2, c_ssprtr, True)
                Next

                ' Each INSERT is restricted to rows of the new key at position j.
                m_oDba.ExecSql(sql & " WHERE " & s2 & " AND n1=" & kkLit & " AND n0=" & j, c, Nothing, False, Nothing)

            Next

        Next

        If isNewCreate AndAlso m_oDba.inTrans Then
            m_oDba.CommitTrans()
        End If
    End Sub


#Region "权限相关"

#End Region

    Public Sub New()
        ' Reads the connection from the global state that OpenEventsConnect sets, so the accessor
        ' exists as soon as the object does.
        Init(gModule.g_newConnState.db)

    End Sub

    Friend Sub RollBackTrans()
        ' Rolls back only an open transaction, so a call when none is active does nothing.
        If m_oDba.inTrans Then m_oDba.RollbackTrans()
    End Sub

    ''' <summary>
    ''' Inserts or overwrites the parameter and sets the initialised flag, which also lets TransData
    ''' run.
    ''' </summary>
    Friend Sub SetWordParam(paramName As String, v As Object)
        If Me.m_hWordParam.ContainsKey(paramName) Then
            m_hWordParam(paramName) = v
        Else
            m_hWordParam.Add(paramName, v)
        End If
        Me.m_bHasInitData = True
    End Sub

    ''' <summary>
    ''' Returns the live dictionary, not a copy, only when the flag is set and at least one
    ''' parameter exists; otherwise Nothing.
    ''' </summary>
    Friend Function WordParam() As Dictionary(Of String, Object)
        Dim i = If(Me.m_bHasInitData AndAlso m_hWordParam.Count > 0, 1, 0)
        Return IIf(i, m_hWordParam, Nothing)
    End Function

End Class
