' Prepares the tree shown in a popup form and places chart images on a page. EsPopTree is built
' with a connection, a flag that gates case data and local table loading, and the book. Callers
' then supply template XML through SetTpXml or SetTpRoot and set the current cell through
' InitForCase or InitFldWithId. Init loads the tree, copies its nodes into the local table
' Tree_<tree id> and reads selection and fill settings into the read-only properties, recording
' failures in m_err; GetLocalData then reads the rows back. chartCLs walks a charts node and adds,
' for each chart, a positioned panel holding an image label inside the sheet's main panel.
Imports ESWeb10.ESWeb10
Imports ESCore
Imports System.Xml

Namespace ESWeb10.ESWeb10

    ''' <summary>
    ''' popup frm中使用的树
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class EsPopTree

        ''' <summary>
        ''' Collects the error number and text whenever Init or a helper returns False, so callers
        ''' should read it after a False result.
        ''' </summary>
        Public m_err As New CesError

        ''' <summary>
        ''' Supplies the local database key and the core state used by every repository and database
        ''' accessor in this class.
        ''' </summary>
        Dim thisConn As connInfo
        ''' <summary>
        ''' Created in Init and reused by TreeData2Local to fill the local tree table, so Init must
        ''' run first.
        ''' </summary>
        Dim m_oTreeRepo As ESStdTreeRepo
        Dim thisBook As BookProp

        ''' <summary>
        ''' Filled through the ByRef argument of CreateLocalData during Init; it stays 0 until then.
        ''' </summary>
        Dim m_iNodeCount As Integer     '树的节点个数

        ''' <summary>
        ''' Set only by the rtfId path of Init; for a dynamic tree it holds the standard built from
        ''' the tree name instead of the field's first standard.
        ''' </summary>
        Public ReadOnly Property FldStd() As ESRtFldStd
            Get
                Return m_oFldStd
            End Get
        End Property
        Public ReadOnly Property tree() As ESStdTree
            Get
                Return m_oTree
            End Get
        End Property

        Friend Sub New(ByVal conn As connInfo, hasKK As Boolean, paraThisBook As BookProp)
            thisConn = conn
            thisBook = paraThisBook
            m_bHasKK = hasKK
        End Sub
        ''' <summary>
        ''' Stays 0 unless Init ran getSpecAttForPopupTree, which stores the table style value minus
        ''' one.
        ''' </summary>
        Public ReadOnly Property FillStyle() As Integer
            Get
                Return m_iFillStyle
            End Get
        End Property

        '返回方式：0 代码 1 名称 2 代码中文
        Public ReadOnly Property RetType() As Integer
            Get
                Return m_iRetType
            End Get
        End Property
        Public ReadOnly Property Style() As Integer
            Get
                Return m_iStyle
            End Get
        End Property

        '树形有四种填充方式，向右的独立填充，3）向下的独立填充，4）向右的联动填充，5）向下的联动填充。
        '规定：向右向下独立填充时，不符合独立填充的限制的，卡控，如，要求向右填充的区域只有一行，且向右填充的是不同条目，此时只有树的某一枝的最后一级节点能向右填充。
        Public ReadOnly Property IsSeparateFill() As Integer
            Get
                ' Init sets 1 when the field standard asks for separate fill and 0 otherwise; the
                ' rtfId = 0 path forces 0.
                Return m_iIsSeparateFill
            End Get
        End Property
        ''' <summary>
        ''' Non-zero only after getSpecAttForPopupTree counts the cells left between the current
        ''' cell and the field's far edge.
        ''' </summary>
        Public ReadOnly Property MaxSelNum() As Integer
            Get
                Return m_iMaxSelNum
            End Get
        End Property
        Public ReadOnly Property IsMultiSelect() As Boolean
            Get
                Return m_bIsMultiSelect
            End Get
        End Property

        Public ReadOnly Property CheckDescendant() As Boolean
            Get
                Return m_bCheckDescendant
            End Get
        End Property
        Public ReadOnly Property NodeCount() As Integer
            Get
                Return m_iNodeCount
            End Get
        End Property
        ''' <summary>
        ''' The bytes are decrypted with the template operation, parsed, and the document element
        ''' becomes the template root used by getParasD and getSpecAttForPopupTree.
        ''' </summary>
        Public Sub SetTpXml(tpXml As Byte())
            Dim param As String = PubWeb.Decrypt(tpXml, PubWeb.esSec_op.Tpxml)
            moTpXml.LoadXml(param)
            moTpRoot = moTpXml.DocumentElement
        End Sub
        ''' <summary>
        ''' Alternative to SetTpXml when the caller already holds the parsed template; the element
        ''' is stored as given.
        ''' </summary>
        Public Sub SetTpRoot(xml As XmlElement)
            moTpRoot = xml
        End Sub
        '-------------------------------------------------------------------------------------------
        '初始化moArrV的值，以便求得填充的参数++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Private moArrV As Collections.ArrayList
        ''' <summary>
        ''' Does nothing unless the constructor received hasKK = True, so the case values, cell and
        ''' filter then keep their previous state. An empty filter leaves any earlier msParas in
        ''' place.
        ''' </summary>
        Public Sub InitForCase(arrV As Collections.ArrayList, r As Integer, c As Integer, filter As String)
            If Not m_bHasKK Then Exit Sub
            moArrV = arrV
            m_iR = r
            m_iC = c
            '不管是哪种形式的传入参数：ex. CreateTree(true,0,gsParas) or CreateTree(true,0),都是 这个值为 gsParas
            If Not String.IsNullOrEmpty(filter) Then
                msParas = filter
            End If
        End Sub
        ''' <summary>
        ''' Sets the table collection, table and field directly, so a later Init skips loading
        ''' tables. The cell starts at the field's top-left corner and moves by pos along rows for a
        ''' horizontal table or along columns for a vertical one; for example r1 = 5, pos = 2 and a
        ''' horizontal style give row 7.
        ''' </summary>
        Public Sub InitFldWithId(tabs As ESRtTables, tId As Integer, fId As Integer, pos As Integer, xlTabs As xlTables)
            m_oTabs = tabs
            m_oT = m_oTabs.Item("T" & tId)
            m_oF = m_oT.Fields.Item("F" & fId)
            Dim oXlF As xlField
            Dim oXlT As xlTable = xlTabs.item(xlTable.MakeLocalName(tId))
            oXlF = oXlT(xlField.MakeLocalName(fId))
            m_iR = oXlF.rng.r1
            m_iC = oXlF.rng.c1
            If oXlT.Style = CESEnum_TabStyle.nv0sTypeHor Then
                m_iR += pos
            ElseIf oXlT.Style = CESEnum_TabStyle.nv0sTypeVer Then
                m_iC += pos
            End If
        End Sub
        ''' <summary>
        ''' Set by the constructor; it gates InitForCase and makes Init load tables from the local
        ''' database instead of the server.
        ''' </summary>
        Private m_bHasKK As Boolean
        Private msRtfId As Integer
        Private m_iR As Integer, m_iC As Integer '当前格子的行列号

        Private moTpXml As New XmlDocument
        Private moTpRoot As XmlElement
        Private moRcXml As New XmlDocument
        ''' <summary>
        ''' Comma-separated parameter expressions; getParasD runs only when this is non-empty.
        ''' </summary>
        Private msParas As String = ""

        Private m_oF As ESRtField
        Private m_oT As ESRtTable
        Private m_oTabs As ESRtTables
        Private m_oFldStd As ESRtFldStd

        Private m_iFillStyle As Integer = 0   '树的填充方式：1向下，2向右，3区域
        Private m_iStyle As CESEnum_TreeStyle = 0
        Private m_iIsSeparateFill As Integer = 0 '向右独立填充（0）或联动填充（1）
        Private m_bIsMultiSelect As Boolean = False '是否多选   目前的树有单选、单条目（节点）多选多条目（节点）多选的方式
        Private m_iMaxSelNum As Integer = 0 '最大可选择的个数
        Private m_iRetType As Integer
        Private m_bCheckDescendant As Boolean  '是否选中后一起选中子孙节点

        ''' <summary>
        ''' 获得本地树的，包含n个节点的node 的数据记录集
        ''' </summary>
        ''' <param name="arrRs"></param>
        ''' <returns>记录集的最后一行的索引号；如果记录集 是bof也是eof，则返回-1</returns>
        ''' <remarks></remarks>
        Public Function GetLocalData(ByRef arrRs As Object) As Integer
            ' Reads every row of the local table that Init filled, so Init must have succeeded
            ' first. An empty table gives -1; otherwise the rows go to arrRs and the result is the
            ' last zero-based index, for example 4 for five rows.
            Dim sSql As String, Params As CLDBCommon.cESParams, rs As CLDBCommon.IESRecordset, dba As CLDBCommon.IDBAccessor

            sSql = "select k,v,fk from Tree_" & m_oTree.Id

            Params = New CLDBCommon.cESParams
            dba = DBHelper.CreateDba2Local(thisConn.localDBKey, "")
            rs = dba.ExecQuery(sSql, Params)
            Using rs
                If rs.eof Then
                    Return -1
                End If
                arrRs = rs.GetRows(0, 0)
                Return rs.rowCount - 1 '索引从0起
            End Using
        End Function

        ''' <summary>
        ''' 由树的名字，创建本地的树；若失败，返回false；
        ''' </summary>
        ''' <param name="treeName">目录树的名字</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private m_oTree As ESStdTree
        ''' <summary>
        ''' Loads the named tree through the repository and rebuilds its local table. With rtfId = 0
        ''' the whole tree is copied and multi-select is forced on. Otherwise the field
        ''' F&lt;rtfId&gt; supplies the return type, selection and fill settings, and filtered data
        ''' is copied. Any failure leaves an error in m_err and returns False.
        ''' </summary>
        Public Function Init(treeName As String, rtfId As Integer) As Boolean
            m_oTree = New ESStdTree

            m_oTreeRepo = New ESStdTreeRepo()
            m_oTreeRepo.Connect(thisConn.m_stateForEsCore3)
            m_oTree = m_oTreeRepo.GetOne(treeName)
            ' A lookup failure is reported only through the repository's error number, so it is
            ' checked before the tree is used.
            If m_oTreeRepo.ErrNumber <> 0 Then
                m_err.CheckExecIsOk(m_oTreeRepo.ErrNumber, m_oTreeRepo.ErrDescription)
                Return False
            End If

            m_iStyle = m_oTree.Style
            msRtfId = rtfId

            '确保本地树表存在 以及 数据
            Dim Params As CLDBCommon.cESParams = New CLDBCommon.cESParams

            '不同模块的local db是不同的
            Dim dba As CLDBCommon.IDBAccessor = DBHelper.CreateDba2Local(thisConn.localDBKey, "")
            Dim oT As ESRtTable

            ' The table name depends only on the tree id, so every tree gets its own table in the
            ' module's local database and repeated calls reuse it.
            Dim sSql As String = "create table if not exists Tree_" & m_oTree.Id & " ("
            sSql &= "id int,"
            sSql &= "k nvarchar(50) not null,"
            sSql &= "v nvarchar(50) not null,"
            sSql &= "fk nvarchar(50) null,"
            sSql &= "flag int DEFAULT 0 not null,"
            sSql &= "primary key(id)"
            sSql &= ");"


            dba.ExecSql(sSql, Params)

            ' The table is emptied on every Init so that nodes from an earlier call never mix with
            ' the fresh copy.
            sSql = "delete from Tree_" & m_oTree.Id
            dba.ExecSql(sSql, Params)

            If rtfId = 0 Then
                If Not m_oTreeRepo.CreateLocalData(thisConn.localDBKey, m_oTree, m_iNodeCount) Then
                    m_err.CheckExecIsOk(m_oTreeRepo.ErrNumber, m_oTreeRepo.ErrDescription)
                    Return False
                End If

                m_iIsSeparateFill = 0
                m_bIsMultiSelect = True
            Else

                ' When InitFldWithId already supplied the tables, this search is skipped and its
                ' field is used.
                If m_oTabs Is Nothing Then
                    m_oTabs = New ESRtTables

                    Dim oTAR As New ESRtTableRepo()
                    oTAR.Connect(thisConn.m_stateForEsCore3, , thisConn.localDBKey)
                    If m_bHasKK Then
                        m_oTabs = oTAR.GetAll_Local(thisBook.RtId, dba)
                    Else
                        m_oTabs = oTAR.GetAll(thisBook.RtId)
                    End If

                    ' The first table whose fields contain F<rtfId> wins; if none does, m_oF stays
                    ' Nothing and the check below fails with -250.
                    For Each oT In m_oTabs
                        m_oF = oT.Fields.Item("F" & msRtfId)
                        If Not m_oF Is Nothing Then
                            Exit For
                        End If
                    Next
                End If

                If m_oF Is Nothing Then
                    m_err.SetError(-250, "F" & msRtfId & " not found")
                    Return False
                End If
                ''遍历  数据库-表-字段-字段标准 表，可能有多个 字段标准
                m_iRetType = m_oF.FldStdList.Item(0).TreeRtnType
                m_oFldStd = m_oF.FldStdList.Item(0)
                If m_oF.StdType = CESEnum_StdType.dynamicTree Then
                    '动态树时，已经是用用户实际操作的数据，故不用设置m_oFldStd
                    m_oFldStd = EsWebCore.SetFldStdInfoOnDynamic(m_oF, treeName, CESEnum_StdType.Tree)

                End If

                If Not m_oF Is Nothing Then
                    m_iIsSeparateFill = IIf(m_oFldStd.TreeSeparateFill, 1, 0)
                End If
                If Not m_oF Is Nothing Then
                    m_bIsMultiSelect = m_oFldStd.MultiSel
                End If
                If Not m_oF Is Nothing Then
                    m_bCheckDescendant = m_oFldStd.CheckDescendant
                End If

                ' Fill style and the maximum selection count are computed only for multi-select
                ' separate fill; otherwise both keep their defaults of 0. This step reads the
                ' template root, so SetTpXml or SetTpRoot must come before Init.
                If m_bIsMultiSelect AndAlso m_iIsSeparateFill = 1 Then
                    Me.getSpecAttForPopupTree(m_oTree, m_iFillStyle, m_iMaxSelNum)
                End If

                If Not TreeData2Local(m_oTree, m_oT, m_oF, m_oTabs) Then Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Runs the optional filter and parameter step first, then copies the tree into the local
        ''' table, passing the book's id and kk to the repository. COM errors keep their error code
        ''' and the failing method's name; any other exception becomes -250 with its message.
        ''' </summary>
        Private Function TreeData2Local(ByRef oTree As ESStdTree, ByRef t As ESRtTable, ByRef f As ESRtField, ByRef oTabs As ESRtTables) As Boolean
            Try

                If Not GetRsOfTree(oTree, t, f, oTabs) Then Return False

                '把Tree的 记录集内容 放到本地临时表中，以便动态添加树节点 
                If Not m_oTreeRepo.CreateLocalData(thisConn.localDBKey, oTree, m_iNodeCount, thisBook.RtId, thisBook.kk) Then
                    m_err.CheckExecIsOk(m_oTreeRepo.ErrNumber, m_oTreeRepo.ErrDescription)
                    Return False
                End If

                Return True
            Catch ex As System.Runtime.InteropServices.COMException

                m_err.SetError(ex.ErrorCode, ex.TargetSite.DeclaringType.FullName + "." + ex.TargetSite.Name + ": " + ex.Message)
                Return False
            Catch ex As System.Exception
                m_err.SetError(-250, ex.Message)
                Return False
            Finally
            End Try
        End Function
        Private Function GetRsOfTree(ByRef oTree As ESStdTree, ByRef t As ESRtTable, ByRef f As ESRtField, ByRef oTabs As ESRtTables) As Boolean

            ' Only trees whose data source type is 1 get filter handling; every other type passes
            ' straight on to copying.
            If oTree.Ds.DsType <> 1 Then Return True
            '如果定义了树的字段的筛选语句，则根据语句取数
            If Len(f.StdFilter) Then
                ' A non-zero length of the field's filter counts as true here. The tree's
                ' expression is then set from the standard's filter spec before the rule agent is
                ' prepared for this book, user and record.
                Dim sFilter As String = m_oFldStd.StdFilterSpec
                oTree.ExpSpec = sFilter

                Dim objRules As cRuleAgent = New cRuleAgent()
                objRules.Connect(thisConn.m_stateForEsCore3, , thisConn.localDBKey)

                objRules.InitForApp(thisBook.RtId, thisConn.m_stateForEsCore3.loginInfo.userId, thisBook.RcId, thisBook.kk, thisBook.wftName, oTabs)

                '如果有参数，则获得参数
                If Not String.IsNullOrEmpty(msParas) Then
                    '获得参数的值，放到数组dParams中；若需要参数，则必须有参数，否则，出错
                    getParasD()
                End If

            End If



            Return True
        End Function
        '-------------------------------------------------------------------------------------
        Private Sub getParasD()
            ' Builds a detached <d> element holding one <t> per table and, under it, rows of <f>
            ' values for the fields named in the current field's tpara attribute, then hands it to
            ' the local database. When tpara is missing or blank, an empty <d> is still written.
            Dim arrRelFmls, arrInputParas
            Dim i As Integer
            Dim eD As XmlElement = moRcXml.CreateElement("d")
            Dim eF As XmlElement, ePF As XmlElement, eT As XmlElement

            ' Finds the current field in the template by id; the template root must be set before
            ' this runs.
            eF = DirectCast(moTpRoot.SelectSingleNode("ts/t/f[@i='" & msRtfId.ToString & "']"), XmlElement)
            Dim sRelFmls As String
            Dim sPi As String, sPk As String, eR As XmlElement, eC As XmlElement, sPv As String
            If eF.Attributes.GetNamedItem("tpara") IsNot Nothing Then
                sRelFmls = eF.GetAttribute("tpara")
                If sRelFmls.Trim() <> "" Then
                    ' The tpara ids and the parameter expressions are paired by position, so the
                    ' i-th expression gives the value for the i-th field id.
                    arrRelFmls = Split(sRelFmls, ",")
                    arrInputParas = Split(msParas, ",")

                    For i = 0 To UBound(arrRelFmls)
                        sPi = arrRelFmls(i)
                        eF = DirectCast(moTpRoot.SelectSingleNode("ts/t/f[@i='" & sPi & "']"), XmlElement)
                        ePF = DirectCast(eF.ParentNode, XmlElement)
                        sPk = ePF.GetAttribute("i") '表的id
                        ' Fields of the same table share one <t>; the first one creates it with a
                        ' single row at the current cell.
                        eT = DirectCast(eD.SelectSingleNode("t[@i='" & sPk & "']"), XmlElement)
                        If eT Is Nothing Then
                            eT = moRcXml.CreateElement("t")
                            eD.AppendChild(eT)
                            eT.SetAttribute("i", sPk)
                            eT.SetAttribute("rn", 1)    '仅一行
                            eT.SetAttribute("rn1", 1)   '带s的属性值目前都是1
                            eT.SetAttribute("rn2", 1)

                            eR = moRcXml.CreateElement("r")
                            eT.AppendChild(eR)
                            eR.SetAttribute("n", 1)     '仅一行
                            eR.SetAttribute("x", m_iR)  '行号
                            eR.SetAttribute("y", m_iC)
                            eR.SetAttribute("nu", 0)    '该行是用户填入的新行，0；原有的行，1-n
                        Else
                            eR = DirectCast(eT.ChildNodes(0), XmlElement)
                        End If

                        ' Each expression is evaluated against the case values and the current
                        ' cell, so InitForCase or InitFldWithId must have set them.
                        If IsArray(arrInputParas) Then
                            sPv = Rules.getTreeParams(arrInputParas(i), moArrV, m_iR, m_iC)
                        Else
                            sPv = ""
                        End If
                        ' A value joined with ##### spreads over several rows: for example a#####b
                        ' puts a in row 1 and b in row 2, and the table's rn becomes 2.
                        If sPv.IndexOf("#####") >= 0 Then
                            Dim arrV As String() = System.Text.RegularExpressions.Regex.Split(sPv, "#####")
                            Dim j As Long
                            For j = 0 To arrV.Length - 1
                                If j > 0 Then
                                    ' Rows are created only when the table has fewer than j + 1
                                    ' rows; otherwise the existing j-th row is reused, so fields
                                    ' of one table line up row by row.
                                    If j + 1 > eT.ChildNodes.Count Then
                                        eR = moRcXml.CreateElement("r")
                                        eT.AppendChild(eR)
                                        eR.SetAttribute("n", j + 1)
                                    Else
                                        eR = DirectCast(eT.ChildNodes(j), XmlElement)
                                    End If
                                End If

                                eC = moRcXml.CreateElement("f")
                                eR.AppendChild(eC)
                                With eC
                                    .SetAttribute("i", eF.GetAttribute("i"))
                                    ' An s of -1 is written as 0; any other value is copied
                                    ' unchanged, as bt is.
                                    .SetAttribute("s", IIf(eF.GetAttribute("s") = -1, 0, eF.GetAttribute("s")))
                                    .SetAttribute("bt", eF.GetAttribute("bt"))
                                    .SetAttribute("v", arrV(j))
                                End With
                            Next
                            eT.SetAttribute("rn", arrV.Length)
                        Else
                            eC = moRcXml.CreateElement("f")
                            eR.AppendChild(eC)
                            With eC
                                .SetAttribute("i", eF.GetAttribute("i"))
                                .SetAttribute("s", IIf(eF.GetAttribute("s") = -1, 0, eF.GetAttribute("s")))
                                .SetAttribute("bt", eF.GetAttribute("bt"))
                                .SetAttribute("v", sPv)
                            End With
                        End If
                    Next
                End If
            End If

            '主表中加入当前行的数据
            localDB.RcXml2LocalDB(eD, thisBook.RtId, thisBook.kk, DBHelper.CreateDba2Local(thisConn.localDBKey, ""), thisConn.localDBKey)
        End Sub


        ''' <summary>
        ''' 获取特殊属性（返回方式，部分填充，填充范围），供动态树使用；
        ''' </summary>
        ''' <param name="oTree"></param>
        ''' <param name="fillStyle"></param>
        ''' <param name="maxSelNum"></param>
        ''' <remarks></remarks>
        Private Sub getSpecAttForPopupTree(ByVal oTree As ESStdTree, ByRef fillStyle As CESEnum_TabStyle, ByRef maxSelNum As Long)
            ' Reads the fill direction and the maximum selection count for the current field from
            ' the template. Both results go back through ByRef arguments into m_iFillStyle and
            ' m_iMaxSelNum.
            Dim eF As XmlElement
            ''获得字段的节点，「「计划投资额（万元）（行）:tAdd_1,单条目，向右独立填充，最多填充行次	2」」
            eF = DirectCast(moTpRoot.SelectSingleNode("ts/t/f[@i='" & msRtfId.ToString & "']"), XmlElement)
            ' When the template has no node for this field, both outputs keep their previous
            ' values.
            If eF Is Nothing Then Exit Sub

            ' The style comes from the parent table node's s attribute.
            fillStyle = CInt(eF.ParentNode.Attributes.GetNamedItem("s").Value)
            '当行方式为方阵时，设置填充方式（忽略右下方的情况）
            If fillStyle = CESEnum_TabStyle.nv0sTypeMatrix Then
                ' For a matrix table the field's hm attribute decides: 0 gives the simple style, 1
                ' horizontal, and any other value vertical.
                If eF.GetAttribute("hm") = 0 Then
                    fillStyle = CESEnum_TabStyle.simple
                Else
                    fillStyle = IIf(eF.GetAttribute("hm") = 1, CESEnum_TabStyle.nv0sTypeHor, CESEnum_TabStyle.nv0sTypeVer)
                End If
            End If

            Select Case fillStyle
                Case CESEnum_TabStyle.nv0sTypeHor   '向右
                    ' Counts the cells from the current cell to the field's far bound; for example
                    ' r2 = 10 with m_iR = 8 gives 3, and c2 with m_iC is used the same way for the
                    ' vertical case.
                    maxSelNum = eF.GetAttribute("r2") - m_iR + 1
                Case CESEnum_TabStyle.nv0sTypeVer   '向下
                    maxSelNum = eF.GetAttribute("c2") - m_iC + 1
                Case Else
                    maxSelNum = 0
            End Select
            ' The stored fill style is one less than the table style value chosen above.
            fillStyle -= 1
        End Sub


    End Class

    Public Class chartCLs
        ''' <summary>
        ''' sheetInfo is this call's own, handed on to each chart; a call that passes none shifts no
        ''' chart.
        ''' </summary>
        Public Shared Sub setChartsObj(ByRef page As Web.UI.Page, ByRef ChartsNode As XmlElement, bkNode As XmlElement, Optional ByRef handle As System.EventHandler = Nothing, Optional sheetInfo As ArrayList = Nothing)
            '20170105解决图形盖住表单传值
            ' no counts charts across all sheets in one call, starting at 1. It keeps box, label
            ' and image ids distinct when one sheet has several charts.
            Dim no As Integer = 0 '应对多个图 在一个表上的情况
            ' A missing or empty charts node adds no controls.
            If ChartsNode Is Nothing Then Return
            If ChartsNode.ChildNodes.Count = 0 Then Return

            Dim oChart As XmlElement
            ' Numbers are given in document order, so the first chart gets 1.
            For Each oChart In ChartsNode
                no += 1
                Call chartCLs.setChartObj(page, oChart, bkNode, handle, no, sheetInfo)
            Next
        End Sub

        ''' <summary>
        ''' Adds one chart's box and image label to the main panel of the sheet named by the node's
        ''' sheet attribute. The chart number and a freshly named image path are written back onto
        ''' the node.
        ''' </summary>
        Private Shared Sub setChartObj(ByRef page As Web.UI.Page, ByRef ChartNode As XmlElement, bkNode As XmlElement, ByRef handle As System.EventHandler, no As Integer, sheetInfo As ArrayList)
            Dim i As Integer = CInt(ChartNode.Attributes("sheet").Value)
            If ChartNode Is Nothing Then Exit Sub
            ChartNode.SetAttribute("no", no) '记录图在表上原位置

            ' The image folder is resolved on the server relative to the current page; the browser
            ' gets the matching relative URL below.
            Dim sheetPath As String = page.Server.MapPath("../chart")
            Dim fileSrc As String = "../chart"
            ' Seeds Rnd from the system timer so that two charts named within the same moment
            ' still get different file names.
            Randomize()
            Dim fileName As String = Now.ToOADate.ToString() & Rnd() & ".gif"

            fileSrc = fileSrc + "/" + fileName
            ' The node keeps the full server path of the image file, while the img tag uses the
            ' relative path.
            ChartNode.SetAttribute("fileName", sheetPath + "\" + fileName)

            Dim chartBox As Web.UI.WebControls.Panel
            Dim chartLbl As Web.UI.WebControls.Label
            Dim PanelMain As Web.UI.WebControls.Panel

            ' Each sheet i must have PanelTotal > Panel<i> > PanelMain<i> on the page.
            PanelMain = CType(page.FindControl("PanelTotal").FindControl("Panel" & i.ToString()).FindControl("PanelMain" & i.ToString()), Web.UI.WebControls.Panel)
            Dim left, top As Single
            ' Used when the node has no left attribute; a node with left is expected to carry top
            ' as well.
            left = 100.0F
            top = 350.0F
            If Not ChartNode.Attributes("left") Is Nothing Then
                left = CSng(ChartNode.GetAttribute("left"))
                top = CSng(ChartNode.GetAttribute("top"))
                ' Only charts with explicit coordinates are shifted, by 22 px down and 38 px right
                ' converted to points, when that sheet's entry shows a header.
                If sheetInfo IsNot Nothing AndAlso sheetInfo(i).Item("DisplayHeader") Then
                    top += PubWeb.Px2Pt(22)
                    left += PubWeb.Px2Pt(38)
                End If
            End If

            ' Box ids combine sheet and chart number, so the box is reused when it already exists;
            ' a reused box keeps its earlier style and position.
            chartBox = CType(PanelMain.FindControl("chartBox" & i.ToString & "_" & no.ToString()), Web.UI.WebControls.Panel)
            If chartBox Is Nothing Then
                chartBox = New Web.UI.WebControls.Panel
                chartBox.ID = "chartBox" & i.ToString & "_" & no.ToString()
                chartBox.Attributes.Add("style", "left:" + CStr(left) + "pt;top:" + CStr(top) + "pt;position:absolute;z-index:4;cursor:move;")
                PanelMain.Controls.Add(chartBox)
            End If

            ' 名称标签
            chartLbl = CType(chartBox.FindControl("chartLbl" & i.ToString & "_" & no.ToString()), Web.UI.WebControls.Label)
            ' The label holds the image markup; it is created only once per box, so an existing
            ' label keeps the markup it already has.
            If chartLbl Is Nothing Then
                chartLbl = New Web.UI.WebControls.Label
                chartLbl.ID = "chartLbl" & i.ToString & "_" & no.ToString()
                chartLbl.Text = "<img id='chartImg" & i.ToString & "_" & no.ToString() & "'  src='" & fileSrc & "' class='chart'  onmousedown='javascript:ES.chart.moveChart(event, typeof(this.parentElement)==""undefined"" ? this.parentNode.parentNode : this.parentElement.parentElement);' onmouseover='javascript:if (window.createMenu) ES.chart.initChartMenu(event);' onmouseenter='javascript:if (this.onmouseover) {this.onmouseover="""";} if (window.createMenu) {ES.chart.initChartMenu(event);}'/><br/>"

                chartBox.Controls.Add(chartLbl)
            End If
            ' Runs after every chart, with the chart image folder as its directory.
            PubWeb.DeleteOldFileInDir(sheetPath)
        End Sub

    End Class

End Namespace
