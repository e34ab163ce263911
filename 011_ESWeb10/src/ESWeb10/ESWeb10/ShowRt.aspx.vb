' Shows a tree of the report templates available to the logged-in user and selects the one whose
' id is passed in the query string. On first load, sTid and sTname are copied into txtTid and
' txtTname, and TvDBind fetches the templates. For each template, addMenu adds a branch to an
' in-memory XML menu following its comma-separated class path. MyshowTree then turns that XML into
' tree nodes recursively, choosing icons and expanding the path to the matching node. oXml and
' oMenuRoot are shared fields, so addMenu relies on TvDBind having created oMenuRoot first.
Option Explicit On

Imports System.Xml
Imports System.Web.UI.WebControls


Namespace ESWeb10.ESWeb10
Public Class ShowRt
    Inherits ESBasePage
#Region " Web Form Designer 生成的代码 "
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents txtTname As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTid As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents tvTreeView As System.Web.UI.WebControls.TreeView

    ''' <summary>
    ''' Stored as the numeric text of the "img" attribute and converted back in MyshowTree; the
    ''' elements built here only ever get folder (0) or report (1).
    ''' </summary>
    Enum imgType
        folder = 0 '目录
        report = 1  '可读写的web报表
        rptReadonly = 2 '只读的web报表
        rptQueryonly = 3 '查询的web报表
        view = 4   '视图
        wiTodo = 5 '待处理的工作流
        wiHavedone = 6  '已处理的工作流
    End Enum
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Page.DataBind()
            Exit Sub
        End If
        If Not Me.IsPostBack Then
            ' Request.Item searches the query string first, so it returns the value just tested.
            If Request.QueryString("sTid") <> "" Then
                txtTid.Value = Request.Item("sTid").ToString()
            End If
            If Request.QueryString("sTname") <> "" Then
                txtTname.Text = Request.Item("sTname").ToString().Trim()
            End If
            TvDBind(tvTreeView)
            Page.DataBind()
        End If

    End Sub
    ''' <summary>
    ''' Owns every menu element; the root created from it is never appended to the document and is
    ''' searched with XPath relative to itself.
    ''' </summary>
    Dim oXml As New XmlDocument
    Dim oMenuRoot As XmlElement

    Dim thisBookData As BookData
    Dim mhBookDatas As Hashtable
    Sub TvDBind(ByRef Ctrv As TreeView)
        With Ctrv
            .Target = "main"
            .BorderColor = System.Drawing.Color.Blue
            .Nodes.Clear()
        End With
        Ctrv.Nodes.Clear()

        Dim lsMenu As cTmps
        Dim smenu As cTmp
        Dim iMenu As cTmpRepo
        Dim sName As String, sClassName As String, sRptID As String
        Dim i As Integer
        Dim sFullDirectory As New System.Text.StringBuilder


        iMenu = New cTmpRepo
        iMenu.Connect(thisConn.m_stateForEsCore3, "", "")
        lsMenu = iMenu.GetAll(thisConn.m_stateForEsCore3.loginInfo.userId, 0, True, True)
        ' An empty template list leaves the tree empty and oMenuRoot unset.
        If lsMenu.Count > 0 Then
            oMenuRoot = oXml.CreateElement("menus")
            For i = 0 To lsMenu.Count - 1
                smenu = lsMenu.Item(i)
                sClassName = smenu.ClassName
                sName = smenu.ClassFullName
                sRptID = smenu.RtId

                ' The class's full name is passed as the comma-separated folder path, and every
                ' template is added with the report icon.
                addMenu(sClassName, sName, imgType.report, smenu.RtName, smenu.RtId)
            Next
            MyshowTree(tvTreeView.Nodes, oMenuRoot, txtTid.Value.Trim)
        End If
        lsMenu = Nothing
        smenu = Nothing
    End Sub
    ''' <summary>
    ''' Walks the comma-separated path, reusing or creating one folder element per segment by
    ''' matching its text, then always appends a new leaf. For example, path "A,B" with report "R"
    ''' and id "7" gives menus/A/B/R (Mid=7, img=1); a later path "A,C" reuses A. Leaves are never
    ''' merged, so a repeated report is listed twice.
    ''' </summary>
    Sub addMenu(ByVal sMenu As String, ByVal sFullDirectory As String, ByVal img As imgType, ByVal menuName As String, ByVal menuID As String)
        Dim iMenuElement As XmlElement
        ' Only the class name is tested; when it is empty, the whole path is replaced by that
        ' single resource-text folder.
        If sMenu = "" Then
            sMenu = mRm.GetString("S00003")
            sFullDirectory = sMenu
        End If
        Dim sDirtorys As Object
        Dim s As String
        Dim iMenubc As Integer, iMenueb As Integer
        Dim oParentElement As XmlElement
        sDirtorys = sFullDirectory.Split(",")
        iMenueb = UBound(sDirtorys)
        oParentElement = Nothing
        For iMenubc = 0 To iMenueb
            s = sDirtorys(iMenubc)
            If iMenubc = 0 Then
                ' Only direct children are searched, so folders with the same name at different
                ' depths stay separate.
                iMenuElement = oMenuRoot.SelectSingleNode("menu[@text=" & RequestUrl_applyRules.XPathLiteral(s) & "]")
                If iMenuElement Is Nothing Then
                    iMenuElement = oXml.CreateElement("menu")
                    oMenuRoot.AppendChild(iMenuElement)
                    iMenuElement.SetAttribute("text", s)
                    iMenuElement.SetAttribute("img", 0)
                End If
                oParentElement = iMenuElement
            Else
                iMenuElement = oParentElement.SelectSingleNode("menu[@text=" & RequestUrl_applyRules.XPathLiteral(s) & "]")
                If iMenuElement Is Nothing Then
                    iMenuElement = oXml.CreateElement("menu")
                    oParentElement.AppendChild(iMenuElement)
                    iMenuElement.SetAttribute("text", s)
                    iMenuElement.SetAttribute("img", 0)
                End If
                oParentElement = iMenuElement
            End If
        Next
        iMenuElement = oXml.CreateElement("menu")
        oParentElement.AppendChild(iMenuElement)
        iMenuElement.SetAttribute("text", menuName)
        iMenuElement.SetAttribute("Mid", menuID)
        iMenuElement.SetAttribute("img", img)
    End Sub


    ''' <summary>
    ''' Adds one tree node per child element in document order and recurses depth-first into
    ''' elements that have children.
    ''' </summary>
    Sub MyshowTree(ByVal nodes As TreeNodeCollection, ByVal oMenuRoot As XmlElement, ByVal sTid As String)
        Dim tnode As TreeNodeEx
        Dim oMenuElement As XmlElement
        Dim sImgUrl As String = ""
        Dim sType As imgType = imgType.folder
        If oMenuRoot.ChildNodes.Count = 0 Then Exit Sub

        For Each oMenuElement In oMenuRoot.ChildNodes
            tnode = New TreeNodeEx
            tnode.Expanded = False
            tnode.Text = oMenuElement.GetAttribute("text")
            If Not oMenuElement.Attributes.GetNamedItem("img") Is Nothing Then
                sType = CType(oMenuElement.GetAttribute("img"), imgType)
            Else
                ' -1 marks an element with no img attribute, which leaves the image to the tree
                ' control's default.
                sType = -1
            End If
            Select Case sType
                Case -1
                    sImgUrl = "" '文件由树形控件自动选择图片，不用赋值
                Case imgType.folder
                    sImgUrl = "../images/i03.gif"
                Case imgType.report
                    sImgUrl = "../images/template.ico"
                Case imgType.rptReadonly
                    sImgUrl = "../images/readonly_template.ico"
                Case imgType.rptQueryonly
                    sImgUrl = "../images/query_template.ico"
                Case imgType.view
                    sImgUrl = "../images/workbench_query.ico"
                Case imgType.wiTodo
                    sImgUrl = "../images/to-do.ico"
                Case imgType.wiHavedone
                    sImgUrl = "../images/done.ico"
            End Select
            If sImgUrl <> "" Then tnode.ImageUrl = sImgUrl

            nodes.Add(tnode)
            ' Only leaves carry Mid; they get it as their value and stay selectable, while folders
            ' just expand when clicked.
            If Not oMenuElement.Attributes.GetNamedItem("Mid") Is Nothing Then
                tnode.Value = CType(oMenuElement.GetAttribute("Mid"), String)

                ' The node is added before this check and before recursion, so its whole parent
                ' chain is already linked when ExpandNodeParantAll runs; the match also overwrites
                ' txtTname with the leaf's text.
                If oMenuElement.GetAttribute("Mid").Equals(sTid.Trim()) Then
                    txtTname.Text = oMenuElement.GetAttribute("text").Trim()

                    tnode.Selected = True
                    publicCls.ExpandNodeParantAll(tnode)
                End If
            Else
                tnode.SelectAction = TreeNodeSelectAction.Expand
            End If

            If oMenuElement.ChildNodes.Count > 0 Then
                MyshowTree(tnode.ChildNodes, oMenuElement, sTid)
            End If
        Next
    End Sub

    Public Sub doCancel()
        errWindow.innerScript(Me, "doCancel();", "JavaScript", "doCancel", False, 1)
    End Sub

#End Region

End Class
End Namespace
