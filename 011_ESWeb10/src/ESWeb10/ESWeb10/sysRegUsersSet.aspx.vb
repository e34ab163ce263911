' Shows a fixed three-node tree for filtering registered users (values "1", "2", "3", with
' localised captions). On first load it selects the first node and points the frame at
' sysShowGrd.aspx for that node, which loads the matching list.
Namespace ESWeb10.ESWeb10
Public Class sysRegUsersSet
    Inherits ESBasePage

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        If Not IsPostBack Then
            If (Not (mRm Is Nothing)) Then
                '主动多语言翻译
                Page.DataBind()
            End If
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If

            ' BuildTree must come first, because InitData only acts when the tree has nodes.
            BuildTree()
            InitData()
        End If
    End Sub

    Private Sub InitData()
        If tvTreeView.Nodes.Count > 0 Then
            tvTreeView.Nodes.Item(0).Selected = True
            Dim txtObj As String = tvTreeView.Nodes.Item(0).Value
            Dim txtLine As String = tvTreeView.Nodes.Item(0).Text
            '将值传递到右边的ＤａｔａＧｒｉｄ中
            frmGrd.Attributes.Add("src", "../sys/sysShowGrd.aspx?t=reguser&s=" & txtObj)
        End If
    End Sub

    '建立注册用户审核树
    Private Sub BuildTree()
        With tvTreeView.Nodes
            Dim tnClass As TreeNodeEx = New TreeNodeEx()
            tnClass.Text = mRm.GetString("S01103") '全部用户
            ' The node values "1", "2" and "3" are passed on as the s parameter of the grid page.
            tnClass.Value = "1"
            tnClass.ImageUrl = "../images/i03.gif"
            .Add(tnClass)
            tnClass = New TreeNodeEx()
            tnClass.Text = mRm.GetString("S01104") '已审核用户
            tnClass.Value = "2"
            tnClass.ImageUrl = "../images/i03.gif"
            .Add(tnClass)
            tnClass = New TreeNodeEx()
            tnClass.Text = mRm.GetString("S01105") '未审核用户
            tnClass.Value = "3"
            tnClass.ImageUrl = "../images/i03.gif"
            .Add(tnClass)
        End With
    End Sub

End Class
End Namespace
