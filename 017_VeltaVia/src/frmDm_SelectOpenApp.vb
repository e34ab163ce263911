' Lets the user pick a program to open a file with, from an XML list of candidate programs, and
' hands back the chosen entry's document type and command. ShowAndReturn calls Init, which labels
' the file and has ShowAppInfo parse the XML into m_oRoot. ShowAppInfo then fills the tree with
' one or two group nodes plus one node per child element, each tagged with its child index.
' AddAppIcon loads each entry's icon, either from a resource library through AddIconFromLibrary or
' by direct extraction, and AddIconIntoImgList picks the image that best fits the image list.
' After OK, from the button or a double-click through ClickOk, the selected node's tag is used to
' find the element in m_oRoot again.
Option Compare Text

Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports VeltaVia.vbAccelerator.Components.Win32
Imports System.Xml
Imports Ocx11

Public Class frmDm_SelectOpenApp
    Inherits BaseDialogForm
#Region " Windows 窗体设计器生成的代码 "

    Public Sub New()
        MyBase.New()

        'Windows 窗体设计器生成的代码
        InitializeComponent()

        '在 InitializeComponent() 调用之后添加任何初始化

    End Sub

#End Region

    ''' <summary>
    ''' Root of the XML loaded by ShowAppInfo. It is kept so ShowAndReturn can map the selected
    ''' node's Tag back to its element after the dialog closes.
    ''' </summary>
    Private m_oRoot As XmlElement
    ''' <summary>
    ''' Returns True only when the dialog closes with OK on an application node. Group nodes carry
    ''' no Tag, so choosing one returns False and leaves both ByRef arguments untouched. Any
    ''' exception, such as malformed XML reaching Init, is reported through ErrorControl and also
    ''' yields False.
    ''' </summary>
    Friend Function ShowAndReturn(ByVal fileName As String, ByVal appInfo As String, ByRef docType As CESEnum_CaxDocType, ByRef command As String) As Boolean
        Dim bRuled As Boolean = False
        Try
            Init(fileName, appInfo)
            If Me.ShowDialog() = Windows.Forms.DialogResult.OK Then
                If tvw.SelectedNode.Tag Is Nothing Then
                    Return bRuled
                End If
                ' The Tag is the element's position among m_oRoot's child nodes, assigned in the
                ' same loop order by ShowAppInfo, so both must walk ChildNodes identically.
                Dim i As Integer = CInt(tvw.SelectedNode.Tag)
                Dim oNode As XmlElement = CType(m_oRoot.ChildNodes.Item(i), XmlElement)
                docType = CType(CInt(oNode.GetAttribute(Sy_App.TYPE)), CESEnum_CaxDocType)
                command = oNode.GetAttribute(Sy_App.BODY)

                bRuled = True
            End If
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
        Return bRuled
    End Function

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        ClickOk()
    End Sub

    ''' <summary>
    ''' Only an empty selection is rejected. A group node passes here, and ShowAndReturn then sees
    ''' its missing Tag.
    ''' </summary>
    Private Function CheckValid() As Boolean
        If tvw.SelectedNode Is Nothing Then
            ErrorControl.EchoError(-1, ResourceControl.LoadResString("37395", "请选择一个应用程序。"), "", True, 0)
            Return False
        End If
        Return True
    End Function

    Private Sub Init(ByVal fileName As String, ByVal appInfo As String)
        lblFile.Text = ResourceControl.LoadResString("38477", "文件：") & fileName
        ShowAppInfo(appInfo)
    End Sub

    Private Sub ShowAppInfo(ByVal appInfo As String)

        Dim doc As New XmlDocument
        doc.LoadXml(appInfo)
        m_oRoot = doc.DocumentElement


        Dim nodeKey As String
        Dim iconKey2 As String
        Dim o_Color As System.Drawing.Color
        Call tvw.AddNode(Sy_App.SimpleTypeNode, ResourceControl.LoadResString("38470", "推荐的程序"), "", Sy_App.SetECase, "", False, False, False, o_Color).Expand()
        ' Items whose ruled attribute is 0 form the second group, which is added only when some,
        ' but not all, children have it. Example: three items with one at 0 gives 1 < 3, so both
        ' groups appear; with none at 0, only the recommended group exists.
        Dim o_ruledAppNodeList As XmlNodeList = m_oRoot.SelectNodes("Item[@" & Sy_App.RULED & "='" & CStr(0) & "']")
        Dim bHasRuledNode As Boolean = (o_ruledAppNodeList.Count > 0)
        If bHasRuledNode AndAlso o_ruledAppNodeList.Count < m_oRoot.ChildNodes.Count Then
            Call tvw.AddNode(Sy_App.SimpleTypeNode1, ResourceControl.LoadResString("38471", "其他程序"), "", Sy_App.UnRuledApp, "", False, False, False, o_Color).Expand()

        End If
        Dim n As Integer = 0
        Dim elem As XmlElement
        Dim iconStr As String
        nodeKey = ""
        iconKey2 = ""
        iconStr = ""
        For Each elem In m_oRoot.ChildNodes
            ' Each entry starts with the shared default icon key. One with an icon attribute gets
            ' its own key, iconindex plus n, which AddAppIcon may clear to an empty string if no
            ' icon could be stored.
            iconKey2 = Sy_App.iconindex
            iconStr = elem.GetAttribute(Sy_App.ICON)
            If Not String.IsNullOrEmpty(iconStr) Then
                iconKey2 = Sy_App.iconindex & n.ToString

                AddAppIcon(iconStr, iconKey2)
            End If

            ' With no zero-ruled items, every entry goes under the recommended group. Otherwise
            ' zero-ruled entries go under the other group, matched by the key passed when that
            ' group node was added.
            If bHasRuledNode AndAlso CDbl(elem.GetAttribute(Sy_App.RULED)) = 0 Then
                nodeKey = Sy_App.UnRuledApp

            Else
                nodeKey = Sy_App.SetECase
            End If
            Dim oNode As TreeNode = tvw.AddNode(Sy_App.SimpleTypeNode1 & n.ToString, elem.GetAttribute(Sy_App.Title), nodeKey, iconKey2, "", False, False, False, o_Color)
            oNode.Tag = n
            n += 1
        Next
    End Sub

    Private Sub AddAppIcon(ByVal iconInfo As String, ByRef iconKey As String)
        Dim explan As String = ""
        Dim strIcon As String = iconInfo
        ' Splitting only happens when the location marker occurs after the first character. The
        ' text after the first comma becomes the icon id, made non-negative; for example
        ' "app.dll,-101" gives path "app.dll" and id "101", matched later as "#101".
        If iconInfo.IndexOf(Sy_App.iconlocation) > 0 Then
            strIcon = iconInfo.Split(","c)(0)
            explan = iconInfo.Split(","c)(1)
            If IsNumeric(explan) Then
                explan = CStr(Math.Abs(CInt(explan)))
            End If

        End If

        '去掉所有的环境变量
        strIcon = Environment.ExpandEnvironmentVariables(strIcon)


        '处理不同类型的文件的图标
        Dim iconFile As String = System.IO.Path.GetExtension(strIcon).ToUpper
        Dim bSuccess As Boolean
        '把图标存放到图标库里面
        Dim msg As String
        Select Case iconFile
            '处理所有库类型的文件
            Case Else
                msg = ""
                ' Paths whose extension contains .EXE skip the library reader and go straight to
                ' IconEx extraction below.
                If iconFile.IndexOf(".EXE") < 0 Then
                    Try
                        Dim I_GroupIconResources As New GroupIconResources(strIcon)
                        If I_GroupIconResources.Count > 0 Then

                            Call AddIconFromLibrary(I_GroupIconResources, strIcon, explan, iconKey)
                            ' Success is judged by whether an image now exists under the key,
                            ' since matching groups may still fail to load.
                            bSuccess = Me.img.Images.ContainsKey(iconKey)
                        End If
                    Catch ex As Exception
                        msg = ex.Message
                    End Try
                End If

                ' This fallback runs when the library reader threw or loaded no icon group.
                If Not bSuccess Then
                    Try
                        '               図ファイルではない場合、
                        Dim fileToExtractFrom As New IconEx(strIcon)

                        If fileToExtractFrom.Items.Count > 0 Then

                            Call AddIconIntoImgList(Me.img, fileToExtractFrom, iconKey)
                            ' Clearing msg discards any earlier library error, so a fallback
                            ' success keeps the icon key.
                            msg = ""
                            Exit Select
                        Else
                            msg = String.Format("无法从文件 {0} 中提取图标。", strIcon)
                        End If
                    Catch ex As Exception
                        msg &= ex.Message
                    End Try
                End If

        End Select

        ' A non-empty message means neither path stored an image. The ByRef key is therefore
        ' emptied so the caller's tree node does not point at a missing image.
        If Not String.IsNullOrEmpty(msg) Then
            iconKey = ""
        End If

    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click

    End Sub

    Private Sub frmDrm_SelectOpenApp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub tvw_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvw.DoubleClick
        ClickOk()
    End Sub
    ''' <summary>
    ''' Shared by the OK button and tree double-click. The dialog closes only when CheckValid
    ''' passes, and ShowDialog in ShowAndReturn then returns OK.
    ''' </summary>
    Private Sub ClickOk()
        If Not CheckValid() Then Return
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub
    ''' <summary>
    ''' 将一个库文件中的图标加入ImageList
    ''' </summary>
    Private Sub AddIconFromLibrary(ByVal gIR As GroupIconResources, ByVal resourceFile As String, ByVal iconId As String, ByVal iconKey As String)

        ' Numeric groups load only when no id was requested or their id matches, while named
        ' groups always load. Every loaded icon is added under the same key, so several images may
        ' share it; a group that throws is skipped.
        For Each grpIR As GroupIconResource In gIR
            Dim nowIconId As String = ""
            Dim I_Icon As New IconEx

            If grpIR.IdIsNumeric Then
                nowIconId = String.Format("#{0}", grpIR.Id)
                If (String.IsNullOrEmpty(iconId) OrElse nowIconId = "#" & iconId) Then
                    Try
                        I_Icon.FromLibrary(resourceFile, grpIR.Id)
                    Catch
                        I_Icon = Nothing
                    End Try
                Else
                    I_Icon = Nothing
                End If
            Else
                nowIconId = grpIR.Name
                Try
                    I_Icon.FromLibrary(resourceFile, grpIR.Name)
                Catch
                    I_Icon = Nothing
                End Try
            End If
            If Not I_Icon Is Nothing Then
                AddIconIntoImgList(Me.img, I_Icon, iconKey)
            End If
        Next
    End Sub

    Private Shared Sub AddIconIntoImgList(ByVal ils As ImageList, ByVal iex As IconEx, ByVal iconKey As String)


        ' Chooses one image: an exact match of the list's ImageSize wins, with the deepest colour
        ' among exact matches; otherwise the smallest width-plus-height difference wins. Example:
        ' for a 16x16 list holding 32x32, 16x16 4-bit and 16x16 32-bit items, the 32-bit 16x16 one
        ' is chosen.
        Dim dist As Integer = 65535
        Dim dep As ColorDepth = ColorDepth.Depth4Bit
        Dim bestIndex As Integer = -1
        Dim i As Integer = 0

        While i < iex.Items.Count

            ' サイズに基づいた近似
            If iex.Items(i).IconSize = ils.ImageSize Then
                ' With dist at 0, no later size mismatch can replace an exact match.
                dist = 0

                ' 色数で判定
                If iex.Items(i).ColorDepth > dep OrElse bestIndex = -1 OrElse iex.Items(bestIndex).IconSize <> ils.ImageSize Then
                    dep = iex.Items(i).ColorDepth
                    bestIndex = i
                End If
            Else
                Dim newDist As Integer = Math.Abs(iex.Items(i).IconSize.Width - ils.ImageSize.Width) + Math.Abs(iex.Items(i).IconSize.Height - ils.ImageSize.Height)

                If newDist < dist Then
                    bestIndex = i
                    dist = newDist
                End If
            End If
            ' Only the increment of i takes effect; the Math.Max result is not used.
            Math.Max(System.Threading.Interlocked.Increment(i), i - 1)

        End While

        ' 近似するアイコンがない？
        If bestIndex = -1 Then bestIndex = 0

        ' bestIndex is still -1 only if every item differs by at least 65535 in combined size, and
        ' then the first item is used.
        ils.Images.Add(iconKey, iex.Items(bestIndex).Icon)
    End Sub
End Class
