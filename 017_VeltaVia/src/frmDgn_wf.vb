' Implements a workflow diagram editor: it loads the workflow stored for a route id, draws its
' tasks as shapes and its routes as lines on picGraphic, and keeps the model m_oProc in step with
' the canvas collections m_oS and m_oL. Canvas clicks act as a small state machine: m_iShape arms
' a shape style for placement, m_bLine turns the next two shape clicks into a route's start and
' end, and m_sCurrentS and m_sCurrentL hold the current selection. Each edit goes through an
' editor dialog, then updates the model, then redraws the canvas. Saving turns every shape and
' line into one graphic XML string on m_oProc, stores it through the repository and raises the
' template version. Closing unsaved work prompts to save, and Option Compare Text makes string =
' and <> tests in this file, such as key matches, ignore case.
Option Compare Text
Imports System.Drawing.Printing


Public Class frmDgn_wf
    Inherits BaseDialogForm

    '发起设置工作流时使用
    Private m_sRtId As String
    ''' <summary>
    ''' Workflow name, shown in the caption and given to a workflow that has no stored PId yet.
    ''' </summary>
    Private m_sName As String
    ''' <summary>
    ''' Copied to PDesc of a new workflow in Load.
    ''' </summary>
    Private m_sDesc As String

    ''' <summary>
    ''' The model being edited; Load replaces this instance with the repository's. Its tasks and
    ''' routes are looked up by shape key or task name, so they must stay paired with the shapes and
    ''' lines on picGraphic.
    ''' </summary>
    Private m_oProc As New cWorkflow      '工作流
    ''' <summary>
    ''' Connected in Load and reused by the check and save calls; importing another template
    ''' replaces it with a fresh connection.
    ''' </summary>
    Private m_oRepo As New cWorkflowRepo
    ''' <summary>
    ''' Scratch document: Load parses the stored graphic into it, and the save code creates the
    ''' wrapper elements with it and parses each shape or line fragment into it.
    ''' </summary>
    Private m_oXml As New Xml.XmlDocument

    ''' <summary>
    ''' Style of the shape the next canvas click will place; 0 means none. It is cleared after one
    ''' placement and whenever a mouse-down error resets the state.
    ''' </summary>
    Dim m_iShape As Integer
    ''' <summary>
    ''' Reset to 0 by IniteAll and set to the collection index of the first shape selected after
    ''' that reset.
    ''' </summary>
    Private m_iFirstS As Integer '第一个任务，发起人的任务是第一个
    ''' <summary>
    ''' Route-drawing mode: the first shape clicked becomes the start and the second the end. It is
    ''' cleared once a route is finished or cancelled, on any mouse-down error and on delete.
    ''' </summary>
    Private m_bLine As Boolean
    ''' <summary>
    ''' True from a Ctrl KeyDown until the next KeyUp. While it is True a mouse-down does not clear
    ''' earlier selections, so several shapes can be selected for the align buttons.
    ''' </summary>
    Private m_bCtrl As Boolean
    ''' <summary>
    ''' Set from PId after Load and after each save. Importing another template asks for
    ''' confirmation and removes the current tasks and routes first only when this is True.
    ''' </summary>
    Private m_bHaveWorkFlow As Boolean  '是否有设计完成的工作流

    ''' <summary>
    ''' Shape and line collections taken from picGraphic, read by 1-based index or by key ("S_n" for
    ''' shapes, "L_n" for lines). They are taken again after an import rebuilds the canvas.
    ''' </summary>
    Public m_oS, m_oL As Collection

    Private m_sCurrentL As String     '当前鼠标所在的线条的ID
    ''' <summary>
    ''' Both keys are empty when nothing is selected; IniteAll clears them.
    ''' </summary>
    Private m_sCurrentS As String     '当前鼠标所在的任务的ID

    ''' <summary>
    ''' Counters for new keys: a new task gets "S_" &amp; (m_iTasks + 1) and a new route gets "L_"
    ''' &amp; (m_iRoutes + 1). Load seeds them from the canvas counts, so with 4 loaded nodes the
    ''' next shape is S_5.
    ''' </summary>
    Private m_iRoutes As Integer
    Private m_iTasks As Integer
    ''' <summary>
    ''' True only after a save with no edit since. ShowAll with isEdit clears it, and closing while
    ''' it is False asks whether to save.
    ''' </summary>
    Private m_bOK As Boolean

    ''' <summary>
    ''' Size for shapes of style 1, 2 or 5. The width is also the X and Y offset of a shape made by
    ''' mCopy.
    ''' </summary>
    Private Const cstShapeWidth = 50
    Private Const cstShapeHeight = 31

    ''' <summary>
    ''' Size for shapes of every other style.
    ''' </summary>
    Private Const cstShapeWidth2 = 20
    Private Const cstShapeHeight2 = 20

    ''' <summary>
    ''' One scale used to rebuild the canvas from XML and to write each shape and line back; it is
    ''' also stored as the zf attribute of the saved graphic.
    ''' </summary>
    Private Const cstZoomFactor As Single = 10.0#


    ''' <summary>
    ''' 显示该窗口，并返回对话框结果
    ''' </summary>
    Public Shadows Function ShowAndReturn(ByVal rtId As String, ByVal rtName As String) As DialogResult
        ' The route id and name must be set before the base form is shown, because the Load
        ' handler reads them.
        m_sRtId = rtId
        m_sName = rtName

        MyBase.ShowAndReturn()
        ' The caller sees the DialogResult left by the session. FormClosing sets OK only when a
        ' save made on closing succeeds.
        Return Me.DialogResult
    End Function


    ''' <summary>
    ''' 关闭窗体时，保存工作流，不丢失节点与路径的xml结构。
    ''' </summary>
    Private Sub frmDgn_wf_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only unsaved work prompts, and the prompt defaults to No. No closes without saving; Yes
        ' saves, and if that save fails the close is cancelled so the diagram is kept.
        If Not m_bOK Then
            If MsgBox(ResourceControl.LoadResString(ConstRes.Question_Save_Workflow), MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, ResourceControl.LoadResString(ConstRes.Caption_Save_Workflow)) = MsgBoxResult.Yes Then
                m_bOK = SaveAll()
                If m_bOK Then
                    DialogResult = Windows.Forms.DialogResult.OK
                Else
                    e.Cancel = True
                End If
            End If
        End If

    End Sub

    Private Sub frmDgn_wf_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '从记录库中读取工作流的信息,获取工作流的所有任务信息，显示。

        Me.Text = "工作流设计: [" & m_sName & "]" & ResourceControl.LoadResString(ConstRes.Caption_Rt_ProcessPhase)

        ' Later code adds, finds and deletes shapes and lines through these two collections rather
        ' than through picGraphic.
        m_oS = picGraphic.Shapes
        m_oL = picGraphic.Lines

        If m_sRtId = "" Then
            Err.Raise(Err.Number, , Err.Description)
        End If

        System.Windows.Forms.Application.DoEvents()

        m_oRepo.Connect(g_newConnState, "", "")
        m_oProc = m_oRepo.GetOne(m_sRtId, True, False, True)

        ' GetOne's Nothing result is turned into an error that carries the repository's own number
        ' and description.
        If m_oProc Is Nothing Then
            Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
        End If

        ' PId 0 means no workflow is stored for this route yet. The blank model then only receives
        ' a name, description and route id, and the canvas stays empty.
        If m_oProc.PId = 0 Then
            '新工作流
            m_oProc.PName = m_sName
            m_oProc.PDesc = m_sDesc
            m_oProc.RtId = m_sRtId
            m_bHaveWorkFlow = False
        Else
            '已有工作流
            m_oXml.LoadXml(m_oProc.Graphic)
            ' The canvas is rebuilt from the stored graphic XML. The counters and current keys are
            ' then copied from it, so new keys continue after the loaded ones.
            picGraphic.XmlToGraphic(m_oProc.Graphic, cstZoomFactor)
            m_iTasks = picGraphic.NodesNum
            m_iRoutes = picGraphic.LinesNum
            m_sCurrentS = picGraphic.CurrentS
            m_sCurrentL = picGraphic.CurrentL
            m_bHaveWorkFlow = True

            System.Windows.Forms.Application.DoEvents()
            ' The workflow is fetched a second time, with all flags False, after the canvas
            ' exists. This second object is the one edited and saved.
            m_oProc = m_oRepo.GetOne(m_sRtId, False, False, False)
        End If

        ' Enables the align toolbar only when at least two loaded shapes are selected.
        SetAlignMenu()
    End Sub

    Private Sub mTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mTask.Click

        ' Same steps as BeginTask with style 1: clear the selection, leave line mode and arm the
        ' next canvas click to place a style-1 shape.
        IniteAll()

        m_bLine = False
        m_iShape = 1

        ShowAll()
    End Sub


    Private Sub btnTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTask.Click
        ' Toolbar twin of mTask_Click.
        IniteAll()

        m_bLine = False
        m_iShape = 1

        ShowAll()
    End Sub


    '初始化所有工作流属性窗口
    Private Sub IniteAll()
        Dim i As Integer
        Dim n As Integer

        On Error GoTo errProc
        ' Every line and shape gets IfSelected and Visible set to False, the same pair the
        ' mouse-down code sets to True when selecting. Afterwards nothing is selected.
        m_iFirstS = 0

        n = m_oL.Count
        If n > 0 Then
            For i = 1 To n
                m_oL(i).IfSelected = False
                m_oL(i).Visible = False
            Next i
        End If

        n = m_oS.Count
        If n > 0 Then
            For i = 1 To n
                m_oS(i).IfSelected = False
                m_oS(i).Visible = False
            Next i
        End If
        ' With both keys empty, double-click and delete have nothing to act on until something new
        ' is selected.
        m_sCurrentL = ""
        m_sCurrentS = ""
exitProc:
        Exit Sub
errProc:
        ' Errors are shown, not rethrown, so callers carry on after a failed reset.
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume exitProc
    End Sub

    Private Sub ShowAll(Optional ByVal isEdit As Boolean = True)
        On Error GoTo errHand
        ' isEdit defaults to True, so any redraw through this method marks the diagram as unsaved
        ' unless False is passed.
        picGraphic.DrawAll()
        If isEdit Then
            m_bOK = False
        End If

exitProc:
        Exit Sub
errHand:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume exitProc
    End Sub

    Private Sub picGraphic_EventMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picGraphic.EventMouseUp
        '判断释放时候是有鼠标 在一个结束任务(结束事件)上按住的，那么就改变其ToTaskName。
        If m_sCurrentL <> "" Then
            ' After a drag, the current route is re-registered using the names of the tasks behind
            ' its start and end shapes, passed in that order.
            m_oProc.RedirectRoute(m_sCurrentL, m_oProc.FindTask(m_oL.Item(m_sCurrentL).StartKey).TName, m_oProc.FindTask(m_oL.Item(m_sCurrentL).EndKey).TName)
        End If


        ' A right click shows the add commands only on empty space, meaning no current line or
        ' shape. Delete and Properties show only when something is current, and Copy also needs a
        ' current shape.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If m_sCurrentL = "" And m_sCurrentS = "" Then
                mTask.Visible = True
                mRoute.Visible = True
                mTranTask.Visible = True
                mJointTask.Visible = True
                mInTask.Visible = True

                mDelete.Visible = False
                mProperty.Visible = False
            Else
                mTask.Visible = False
                mRoute.Visible = False
                mTranTask.Visible = False
                mJointTask.Visible = False
                mInTask.Visible = False

                mDelete.Visible = True
                mProperty.Visible = True
            End If

            Me.mCopy.Visible = Not String.IsNullOrEmpty(m_sCurrentS)
        End If


        ' Re-evaluated on each mouse-up, because clicks and drags change which shapes are
        ' selected.
        SetAlignMenu()

    End Sub

    ''' <summary>
    ''' Decides what a click means, in this order: remember the current shape or line if the point
    ''' is on it, then clear the selection unless Ctrl is held. Next, when not drawing and no shape
    ''' was hit, it selects a line; otherwise it places an armed shape; otherwise it selects a shape
    ''' or, in line mode, finishes a route. Validation errors raised on the way end in errHand,
    ''' which resets every mode.
    ''' </summary>
    Private Sub PicGraphic_eventMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs) Handles picGraphic.EventMouseDown
        Dim x As Integer = e.X, y As Integer = e.Y
        Dim oS As CShape

        Dim sNameL As String, sNameS As String
        Dim bAdded As Boolean
        Dim sStartTName As String, sEndTName As String

        Dim n, i As Integer

        Dim bTid As Boolean

        sNameL = "" : sNameS = ""
        On Error GoTo errHand
        picGraphic.Cursor = Cursors.Default
        ' The current shape and line are kept only if the click falls on them; a click elsewhere
        ' leaves sNameS or sNameL empty.
        If m_sCurrentS <> "" Then
            If m_oS.Item(m_sCurrentS).IsPointExist(x, y) Then
                sNameS = m_sCurrentS
            End If
        End If
        If m_sCurrentL <> "" Then
            If m_oL.Item(m_sCurrentL).IsPointExist(x, y) Then
                sNameL = m_sCurrentL
            End If
        End If

        ' In line mode the start shape chosen by the previous click survives wherever this click
        ' lands. It is restored below after IniteAll clears it.
        If m_bLine Then
            '正在画线
            sNameS = m_sCurrentS
        End If
        If Not m_bCtrl Then
            IniteAll()
        End If

        If m_bLine Then
            '正在画线
            m_sCurrentS = sNameS
        ElseIf sNameS = "" Then
            '第 7 步，如果先前不是在画线，且不选择已有的任务，在鼠标不在任务上按下时，用户试图是选择已有的线
            If sNameL = "" Then
                '如果不在线上
                n = m_oL.Count
                If n > 0 Then
                    ' Lines are tested from the highest index down and the first hit is selected,
                    ' so where lines overlap the later one in the collection wins. Selecting a
                    ' line ends the handler, so an armed shape is not placed on that click.
                    For i = n To 1 Step -1
                        If m_oL(i).IsPointExist(x, y) Then
                            m_oL.Item(i).IfSelected = True
                            m_oL.Item(i).Visible = True
                            m_sCurrentL = m_oL(i).Key
                            ShowAll()
                            Exit Sub
                        End If
                    Next i
                End If
            Else
                ' Clicking the line that was already current selects it again.
                m_oL(sNameL).IfSelected = True
                m_oL(sNameL).Visible = True
                m_sCurrentL = sNameL
                ShowAll()
                Exit Sub
            End If
        End If


        '第 3 步，如果m_iShape > 0 ，也就是说，已点了某个按钮（一开始只有用户选择了某一个形状的任务，然后在工作区中安放该任务这时，m_iShape >0）
        If m_iShape > 0 Then
            ' The counter is raised before the key is built: with m_iTasks at 3 the shape becomes
            ' S_4 and its default name ends in 4.
            m_iTasks = m_iTasks + 1

            oS = New CShape()
            ' Styles 1, 2 and 5 get the 50 by 31 size; every other style gets 20 by 20.
            If m_iShape = 1 Or m_iShape = 2 Or m_iShape = 5 Then
                oS.Add(x, y, picGraphic, New System.Windows.Forms.PictureBox().CreateGraphics(), cstShapeWidth, cstShapeHeight)

            Else
                oS.Add(x, y, picGraphic, New System.Windows.Forms.PictureBox().CreateGraphics(), cstShapeWidth2, cstShapeHeight2)
            End If

            oS.Selected = True
            oS.Key = "S_" & CStr(m_iTasks)
            oS.Style = m_iShape
            ' The shape is added to the canvas and drawn before the task dialog opens.
            m_oS.Add(oS, oS.Key)
            m_sCurrentS = oS.Key
            ShowAll()

            '增加任务
            bAdded = AddTask(m_sCurrentS, ResourceControl.LoadResString(ConstRes.Caption_TaskName_default) & CStr(m_iTasks))
            oS = Nothing
            ' If the task dialog is cancelled or fails, the shape is deleted and the counter
            ' rolled back, so the next shape reuses the same number.
            If Not bAdded Then
                m_oS(m_sCurrentS).Delete()
                m_sCurrentS = ""
                m_iTasks = m_iTasks - 1
            End If

            '失效
            m_iShape = 0

            '如果不符合安放条件，转到 4 否则结束

        Else
            '第 4 步，如果m_iShape =0,且鼠标首次按下不在任一图形上，
            '那么用户试图画一条路由;0
            '否则，用户试图在按下的图形选择状态，0
            n = m_oS.Count
            ' Shapes are scanned from the highest index down, and only the first shape under the
            ' point is handled.
            If n > 0 Then
                For i = n To 1 Step -1
                    If m_oS(i).IsPointExist(x, y) Then
                        sStartTName = ""
                        sEndTName = ""
                        ' A current shape reaches this point only in line mode, where it is the
                        ' route's start, or when Ctrl kept an earlier selection. In the second
                        ' case the click changes nothing.
                        If m_sCurrentS <> "" Then

                            If m_bLine Then
                                '连接路径
                                If m_oS(m_sCurrentS).Style = CShape.iMergeTask _
                                    And m_oS(i).Style <> CShape.iJointTask Then
                                    ErrorControl.RaiseError(34627, "")
                                End If
                                If m_oS(i).Style = CShape.iMergeTask Then
                                    ErrorControl.RaiseError(34602, "")
                                End If
                                If m_oS(m_sCurrentS).Style = CShape.iJointTask _
                                        And m_oS(i).Style = CShape.iEndTask Then
                                    ErrorControl.RaiseError(34636, "")
                                End If

                                sStartTName = m_sCurrentS
                                sEndTName = m_oS(i).Key

                                ' When the same start and end already exist, ExistRoute shows its
                                ' own message and resets the modes, so this just leaves.
                                If ExistRoute(sStartTName, sEndTName) Then Exit Sub

                                ' For targets that are not end tasks, the start must pass
                                ' CheckExistJoint. A joint target also refuses a start shape that
                                ' already has any line ending on it. Both cases raise 34632.
                                If m_oS(i).Style <> CShape.iEndTask Then
                                    '检查到结合点的出数据转化是否有
                                    If m_oProc.CheckExistJoint(sStartTName) Then
                                        ErrorControl.RaiseError(34632, "")
                                    End If

                                    If m_oS(i).Style = CShape.iJointTask Then
                                        '所到的节点是结合点，检查到结合点，所有按线是有不重复，
                                        '数据转移，不存在无线从同一个任务到本结合点
                                        For n = 1 To m_oL.Count
                                            If m_oL(n).EndKey = sStartTName Then
                                                ErrorControl.RaiseError(34632, "")
                                            End If
                                        Next n
                                    End If
                                End If

                                '要求从任务可以连到多个结合点。

                                bTid = m_oRepo.CheckTaskBy(m_oProc, sStartTName, True, CESEnum_wftaskCoManner.wfCo_Copy, -1)
                                '复制任务，转发任务的默认ID均是0
                                If bTid Then
                                    bTid = m_oRepo.CheckTaskBy(m_oProc, sEndTName, False, -1, cWfTask.JointTaskMode)
                                    If bTid Then
                                        ErrorControl.RaiseError(34603, "", m_oS.Item(i).Text)
                                    End If
                                End If

                                ' CheckCycle returning False stops the route with error 34604.
                                If Not m_oProc.CheckCycle(sStartTName, sEndTName) Then
                                    ErrorControl.RaiseError(34604, "")
                                End If

                                ' The route counter advances only when AddRoute succeeds. With 2
                                ' routes the new key is L_3, and after a cancelled edit the next
                                ' attempt is L_3 again.
                                If AddRoute("L_" & CStr(m_iRoutes + 1), m_sCurrentS, m_oS.Item(i).Key) Then
                                    m_iRoutes = m_iRoutes + 1
                                End If
                                ' Whether the route was added or cancelled, line mode ends and
                                ' both ends are deselected, so a new route needs the route command
                                ' again.
                                m_bLine = False

                                m_oS(m_sCurrentS).IfSelected = False

                                m_oS(m_sCurrentS).Visible = False

                                picGraphic(m_oS(i).Key).Checked = False
                                picGraphic(m_oS(i).Key).Selected = False
                                picGraphic(m_oS(i).Key).Moved = False

                                picGraphic.CurrentS = ""
                                m_sCurrentS = ""
                                Exit For
                            Else
                                Exit For
                            End If
                        Else
                            ' No current shape in line mode means this click chooses the start.
                            ' Transfer tasks and end tasks cannot start a route.
                            If m_bLine Then
                                If m_oS.Item(i).Style = CShape.iTransferTask Then
                                    ErrorControl.RaiseError(34605, "", m_oS.Item(i).Text)
                                End If
                                If m_oS.Item(i).Style = CShape.iEndTask Then
                                    ErrorControl.RaiseError(34635, "")
                                End If
                            End If
                            m_oS(i).IfSelected = True
                            m_oS(i).Visible = True
                            m_sCurrentS = m_oS(i).Key
                            ' Only the first shape selected since the last IniteAll is recorded.
                            If m_iFirstS = 0 Then
                                m_iFirstS = i
                            End If
                            Exit For
                        End If

                    End If
                Next i
            End If
        End If

        ' This also clears m_bOK, so even a plain selection click marks the diagram unsaved.
        ShowAll()

exitProc:
        Exit Sub
errHand:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        ' Because selection and both modes are reset, a failed route must be started again from
        ' the route command.
        IniteAll()
        m_iShape = 0
        m_bLine = False
        Resume exitProc
    End Sub

    ''' <summary>
    ''' Builds the task for a newly placed shape and opens the task editor. Only on OK is the task
    ''' added to m_oProc and its name written onto the shape. Returns False on cancel or error,
    ''' which makes the caller delete the shape.
    ''' </summary>
    Private Function AddTask(ByVal shapeName As String, ByVal newTaskName As String) As Boolean
        Dim oTask As cWfTask
        Dim sList As String

        On Error GoTo errHand

        oTask = New cWfTask
        With oTask
            .ShapeName = shapeName
            .TName = newTaskName
            .RtId = Me.m_sRtId
            .PId = m_oProc.PId

            '避免用create创建的组件的伞形菜单中的任务节点类型出错
            .TType = CType(m_iShape, CESEnum_wfTaskType)
            If m_iShape = 1 Then
                If m_oProc.TaskCount = 0 Then
                    .TType = cWfTask.LaunchTaskMode
                Else
                    .TType = cWfTask.CopyTaskMode
                End If
            End If

            If m_iShape = 5 Then
                .TType = cWfTask.TransferTaskMode
            End If
            ' Styles 4 and 6 are named by number instead of the default caption, one past GetInNo:
            ' when GetInNo returns 2 the name is "3".
            If m_iShape = 4 Or m_iShape = 6 Then
                Dim inNo As Integer
                inNo = m_oProc.GetInNo()

                .TName = CStr(inNo + 1)

            End If

        End With
        sList = m_oProc.GetTNames(shapeName)
        ' EditTask gets True for a new task, the GetTNames string for this shape, and False. Only
        ' its True result adds the task.
        If EditTask(oTask, True, sList, False) Then
            m_oProc.AddTask(oTask)
            m_oS(shapeName).Text = oTask.TName

            AddTask = True
        End If

exitProc:
        On Error Resume Next
        oTask = Nothing
        Exit Function
errHand:
        EchoError(Err.Number, Err.Description, Me.Text & "-AddTask" & ResourceControl.LoadResString("", ""), True, 0)
        AddTask = False
        Resume exitProc
    End Function


    ''' <summary>
    ''' Reports a duplicate route by raising 34630 and catching it in its own handler. It returns
    ''' True after showing the message and resetting selection and modes, or False when no line has
    ''' this start and end. Direction counts, so S_1 to S_2 does not match S_2 to S_1.
    ''' </summary>
    Private Function ExistRoute(ByVal startTask As String, ByVal endTask As String) As Boolean
        Dim n, i As Integer
        Dim oL As CLine

        On Error GoTo errHand
        ExistRoute = False
        n = m_oL.Count


        For i = 1 To n
            oL = m_oL.Item(i)
            If oL.StartKey = startTask And oL.EndKey = endTask Then
                Err.Raise(34630, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(34630), m_oProc.FindTask(startTask).TName, m_oProc.FindTask(endTask).TName))
            End If
        Next i


exitProc:
        Exit Function
errHand:
        ExistRoute = True
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        IniteAll()
        m_iShape = 0
        m_bLine = False
        Resume exitProc
    End Function


    ''' <summary>
    ''' Adds a route between two shapes: finds both tasks by shape key, works out the data-copy
    ''' arguments, lets the user edit the link, then records it in m_oProc and draws a CLine keyed
    ''' by shapeName. Returns False, with nothing added, when either task is missing or the editor
    ''' is not confirmed.
    ''' </summary>
    Private Function AddRoute(ByVal shapeName As String, ByVal fromShape As String, ByVal toShape As String) As Boolean
        Dim oLink As cWfLink
        Dim bDataCopy As Boolean
        Dim nJointType As Integer
        Dim sFromTask As String, sToTask As String

        Dim oFTask As cWfTask, oTTask As cWfTask
        Dim oL As CLine
        Dim l_vbColor As System.Drawing.Color

        On Error GoTo errHand

        oFTask = m_oProc.FindTask(fromShape)

        If oFTask Is Nothing Then
            GoTo exitProc
        End If
        sFromTask = oFTask.TName

        ' nJointType is 1 when the start task's Flag is CollIMode, 2 when its TType is
        ' JointTaskMode, and 0 otherwise; bDataCopy is True exactly when nJointType is not 0. Flag
        ' is tested first, so a joint task whose Flag is CollIMode gives 1.
        nJointType = 0
        bDataCopy = (oFTask.Flag = cWfTask.CollIMode)
        If bDataCopy Then
            nJointType = 1
        Else
            bDataCopy = (oFTask.TType = cWfTask.JointTaskMode)
            If bDataCopy Then nJointType = 2
        End If

        oTTask = m_oProc.FindTask(toShape)
        If oTTask Is Nothing Then
            GoTo exitProc
        End If
        sToTask = oTTask.TName

        oLink = New cWfLink
        With oLink
            .ShapeName = shapeName
            .FromTaskName = sFromTask
            .ToTaskName = sToTask
        End With

        '1. 绘制线条，得到线的所有信息，连接线上的属性信息
        l_vbColor = Color.Green

        ' The link is edited before anything is stored. The line is drawn with l_vbColor, which
        ' starts as green.
        If Not EditRoute(oLink, Me.m_sRtId, bDataCopy, nJointType, l_vbColor) Then
            GoTo exitProc
        End If

        '2. 记录库中的存储线条信息
        m_oProc.AddRoute(oLink)

        '3. 绘制线条
        oL = New CLine
        With oL
            .Key = shapeName
            .LineColor = l_vbColor
            ' Route lines are drawn 2 wide in style 1.
            .LineWidth = 2
            .Style = 1
            .Desc = oLink.LinkDesc

            .Add(fromShape, toShape, picGraphic)
        End With
        m_oL.Add(oL, shapeName)
        ' The route is registered on the shapes at its ends (once where both ends are one shape),
        ' as the diagram's AddLine registers a connector.
        If fromShape = toShape Then
            m_oS(toShape).AddLine(shapeName)
        Else
            m_oS(fromShape).AddLine(shapeName)
            m_oS(toShape).AddLine(shapeName)
        End If

        '重新绘制自身
        ShowAll(isEdit:=True)
        AddRoute = True
exitProc:
        On Error Resume Next
        oFTask = Nothing
        oTTask = Nothing
        oLink = Nothing
        Exit Function
errHand:
        AddRoute = False
        EchoError(Err.Number, Err.Description, Me.Text & "-EditRoute", True, 0)
        Resume exitProc

    End Function

    ''' <summary>
    ''' After a successful save, m_bHaveWorkFlow follows PId, so importing another template asks
    ''' before replacing a saved workflow.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        If SaveAll() Then
            m_bOK = True

            If m_oProc.PId = 0 Then
                m_bHaveWorkFlow = False
            Else
                m_bHaveWorkFlow = True
            End If
            EchoMsg(ResourceControl.LoadResString(ConstRes.Info_Save_Workflow))
        End If
    End Sub

    Private Function SaveAll() As Boolean
        Dim oDoc As New Xml.XmlDocument
        Dim sGraphic As String

        Dim n, i As Integer
        Dim oNode, oChild, oData As Xml.XmlElement
        Dim oS As CShape
        Dim oL As CLine
        Dim width, height As Single
        Dim fisSel As Short
        Dim oTmpSetMgr As cTmpRepo

        ' The canvas's FisSelect goes into the selected attribute of the graphic element.
        fisSel = picGraphic.FisSelect

        On Error GoTo errHand
        SaveAll = False

        ' CheckWF validates the model first. A failure raises the model's own error number and
        ' description, and nothing is written.
        If Not m_oProc.CheckWF Then
            Err.Raise(m_oProc.ErrNumber, , m_oProc.ErrDescription)
        End If
        GetScreen(width, height)

        '工作流所有信息
        oNode = m_oXml.CreateElement("graphic")
        ' Resulting XML: a graphic element with w, h, zf and selected attributes, holding a shapes
        ' element with one child per shape and a lines element with one child per line, in
        ' collection order.
        With oNode
            .SetAttribute("w", CStr(width))
            .SetAttribute("h", CStr(height))
            .SetAttribute("zf", CStr(cstZoomFactor))
            .SetAttribute("selected", CStr(fisSel))
        End With

        '节点所有信息
        oChild = m_oXml.CreateElement("shapes")
        oNode.AppendChild(oChild)
        n = m_oS.Count
        If n > 0 Then
            For i = 1 To n
                oS = m_oS.Item(i)
                sGraphic = oS.Graphic(cstZoomFactor)
                ' Each fragment is parsed into the same m_oXml that created oNode. AppendChild
                ' rejects a node that belongs to another XmlDocument, so sharing one document is
                ' what lets the parsed element be attached. The next LoadXml replaces the
                ' document's content, but elements already moved under oChild stay in the tree.
                m_oXml.LoadXml(sGraphic)
                oData = m_oXml.DocumentElement
                oChild.AppendChild(oData)

            Next i
        End If
        '路径所有信息
        oChild = m_oXml.CreateElement("lines")
        oNode.AppendChild(oChild)
        n = m_oL.Count
        If n > 0 Then
            For i = 1 To n
                oL = m_oL.Item(i)
                sGraphic = oL.ToXml(cstZoomFactor)
                m_oXml.LoadXml(sGraphic)
                oData = m_oXml.DocumentElement
                oChild.AppendChild(oData)
            Next i
        End If
        ' The whole drawing travels in m_oProc.Graphic, which Load passes to XmlToGraphic next
        ' time.
        m_oProc.Graphic = oNode.OuterXml

        If Not m_oRepo.Save(m_oProc) Then
            Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
        End If
        '增加版本号
        oTmpSetMgr = New cTmpRepo()
        oTmpSetMgr.Connect(g_newConnState, "", "")

        If Not oTmpSetMgr.IncrementVer(m_sRtId) Then
            Err.Raise(oTmpSetMgr.ErrNumber, , oTmpSetMgr.ErrDescription)
        End If

        SaveAll = True
exitProc:
        oDoc = Nothing
        oData = Nothing
        oNode = Nothing
        oChild = Nothing
        oS = Nothing
        oL = Nothing

        oTmpSetMgr = Nothing
        Exit Function
errHand:
        SaveAll = False
        EchoError(Err.Number, Err.Description, "", True, 0)
        Resume exitProc
    End Function


    ''' <summary>
    ''' Returns the canvas width and height through the ByRef arguments; on error they keep the
    ''' values passed in.
    ''' </summary>
    Private Sub GetScreen(Optional ByRef width As Single = 0, Optional ByRef height As Single = 0)
        Dim w, h As Single

        On Error GoTo errHand
        w = picGraphic.Width
        h = picGraphic.Height
        width = w
        height = h
exitProc:
        Exit Sub
errHand:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume exitProc
    End Sub

    Private Sub mRoute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mRoute.Click
        ' Menu and toolbar both start route drawing through BeginNewLine.
        BeginNewLine()
    End Sub

    Private Sub btnFlow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFlow.Click
        BeginNewLine()
    End Sub


    Private Sub BeginNewLine()
        ' Route drawing clears any selection and disarms shape placement, so the next shape click
        ' selects the start.
        IniteAll()

        m_iShape = 0  '失效
        m_bLine = True

        ShowAll()

    End Sub


    Private Sub mTranTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mTranTask.Click

        BeginTask(CShape.iTransferTask)

    End Sub

    Private Sub btnTranTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTranTask.Click
        BeginTask(CShape.iTransferTask)
    End Sub

    ''' <summary>
    ''' Arms iShape for the next canvas click after clearing the selection and leaving line mode;
    ''' the mouse-move handler then shows a cross cursor.
    ''' </summary>
    Private Sub BeginTask(ByVal iShape As Integer)
        IniteAll()

        m_bLine = False
        m_iShape = iShape

        ShowAll()
    End Sub

    Private Sub mJointTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mJointTask.Click
        BeginTask(CShape.iJointTask)

    End Sub

    Private Sub btnJoin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnJoin.Click
        BeginTask(CShape.iJointTask)
    End Sub

    Private Sub mInTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mInTask.Click
        ' mInTask and btnInsert both place iMergeTask shapes.
        BeginTask(CShape.iMergeTask)

    End Sub

    Private Sub btnInsert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInsert.Click
        BeginTask(CShape.iMergeTask)
    End Sub


    Private Sub btnEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEnd.Click
        BeginTask(CShape.iEndTask)
    End Sub

    Private Sub mProperty_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mProperty.Click
        ' The menu, the toolbar and a canvas double-click all open the same property editor.
        PicGraphic_DblClick()
    End Sub


    Private Sub btnProp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnProp.Click
        PicGraphic_DblClick()
    End Sub

    Private Sub PicGraphic_eventDoubleClick(ByVal skey As String) Handles picGraphic.EventDoubleClick
        PicGraphic_DblClick()
    End Sub

    ''' <summary>
    ''' Opens the editor for the current line, or else for the current shape. A line wins when both
    ''' keys are set, and nothing opens while a route is being drawn.
    ''' </summary>
    Private Sub PicGraphic_DblClick()
        '在设计画线的时候不允许修改内容
        On Error GoTo errHand
        If m_bLine Then
            Exit Sub
        End If
        If m_sCurrentL <> "" Then
            UpdateRoute(m_sCurrentL)
        ElseIf m_sCurrentS <> "" Then
            '编辑节点
            UpdateTask(m_sCurrentS)
        End If
exitProc:
        Exit Sub
errHand:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume exitProc

    End Sub


    '路径属性
    Private Function UpdateRoute(ByVal shapeName As String) As Boolean
        Dim oLink As cWfLink
        Dim bDataCopy As Boolean
        Dim nJointType As Integer

        Dim oTask As cWfTask
        Dim l_vbColor As System.Drawing.Color

        On Error GoTo errHand
        ' The link is found by its shape key, and its start task by name through Tasks.Item. A
        ' missing link or task ends quietly.
        oLink = m_oProc.FindRoute(shapeName)
        If oLink Is Nothing Then
            GoTo exitProc
        End If

        oTask = m_oProc.Tasks.Item(oLink.FromTaskName)
        If oTask Is Nothing Then
            GoTo exitProc
        End If

        ' Same data-copy derivation as AddRoute, from the start task's Flag and TType.
        nJointType = 0
        bDataCopy = (oTask.Flag = cWfTask.CollIMode)
        If bDataCopy Then
            nJointType = 1
        Else
            bDataCopy = (oTask.TType = cWfTask.JointTaskMode)
            If bDataCopy Then nJointType = 2
        End If


        '1. 绘制线条
        l_vbColor = m_oL(shapeName).LineColor
        ' The editor starts from the line's current colour. Only on confirmation are the link
        ' replaced and the line's description and colour updated.
        If Not EditRoute(oLink, Me.m_sRtId, bDataCopy, nJointType, l_vbColor) Then

            GoTo exitProc
        End If
        '改变路径的属性

        '2. 记录库中的存储线条信息
        m_oProc.ReplaceRoute(shapeName, oLink)

        '改变线的属性
        m_oL(shapeName).Desc = oLink.LinkDesc


        '改变线的颜色
        m_oL(shapeName).LineColor = l_vbColor

        '重新绘制自身
        ShowAll(isEdit:=True)
exitProc:
        On Error Resume Next
        oLink = Nothing
        oTask = Nothing

        Exit Function
errHand:
        EchoError(Err.Number, Err.Description, Me.Text & "-UpdateRoute", True, 0)

        Resume exitProc
    End Function


    Private Sub UpdateTask(ByVal shapeName As String)
        Dim oTask As cWfTask
        Dim sTaskName As String
        Dim bJoin As Boolean

        On Error GoTo errHand

        oTask = m_oProc.FindTask(shapeName)

        If oTask Is Nothing Then
            GoTo exitProc
        End If
        ' The old name is kept before editing, because ReplaceTask looks the task up by it and
        ' EditTask may rename it.
        Dim strOldName As String = oTask.TName
        sTaskName = m_oProc.GetTNames(shapeName)
        ' bJoin is computed only for joint tasks; other tasks pass False.
        If oTask.TType = cWfTask.JointTaskMode Then bJoin = m_oProc.CheckJoint(oTask.TName)

        If EditTask(oTask, False, sTaskName, bJoin) Then
            m_oProc.ReplaceTask(strOldName, oTask)

            ' The new name is written both to the shape and to the canvas.
            m_oS.Item(shapeName).Text = oTask.TName

            picGraphic.UpdateShape(shapeName, oTask.TName, "", 1)
            ShowAll(True)
        End If

exitProc:
        On Error Resume Next
        oTask = Nothing
        Exit Sub
errHand:
        EchoError(Err.Number, Err.Description, ResourceControl.LoadResString(ConstRes.Title_TN_Modify, ""), True, 0)
    End Sub

    Private Sub mDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mDelete.Click

        ClickDelete()

    End Sub

    Private Sub btnDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDel.Click
        ClickDelete()
    End Sub


    Private Sub ClickDelete()
        '删除的时候产生错误
        On Error GoTo errHand


        ' The current line is handled first, then the current shape, each behind a Yes/No prompt
        ' that defaults to No. Answering No to either leaves at once and skips the reset at the
        ' end.
        If m_sCurrentL <> "" Then
            If MsgBox(ResourceControl.LoadResString(ConstRes.Question_DeleteRouteShape), MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, ResourceControl.LoadResString(ConstRes.Question_DeleteRouteShape_Title)) = MsgBoxResult.No Then
                Exit Sub
            Else
                If DeleteRoute(m_sCurrentL) Then
                    m_sCurrentL = ""
                    picGraphic.CurrentL = ""
                End If
            End If
        End If
        If m_sCurrentS <> "" Then
            If MsgBox(ResourceControl.LoadResString(ConstRes.Question_DeleteTaskShape), MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, ResourceControl.LoadResString(ConstRes.Question_DeleteRouteShape_Title)) = MsgBoxResult.No Then
                Exit Sub
            Else
                If DeleteTask(m_sCurrentS) Then
                    m_sCurrentS = ""
                    picGraphic.CurrentS = ""
                End If
            End If
        End If

        ' Deleting ends line mode, disarms any armed shape and clears the selection.
        m_bLine = False
        m_iShape = 0
        IniteAll()
        ShowAll()

exitProc:
        Exit Sub
errHand:
        EchoError(Err.Number, Err.Description, Me.Text & ResourceControl.LoadResString(ConstRes.Title_T_Delete), True, 0)
        Resume exitProc

    End Sub


    Private Function DeleteTask(ByVal shapeName As String) As Boolean
        Dim oTask As cWfTask
        Dim i As Integer
        Dim sL As String, sName As String, sTId As String
        Dim sList() As String
        On Error GoTo errHand
        ' A task with a nonzero TId is refused with 34628 when m_oRepo.CheckDoExist returns True;
        ' the message ends with the sTId text that call filled. A TId of 0 skips this check.
        oTask = m_oProc.FindTask(shapeName)
        If Not oTask Is Nothing Then
            If oTask.TId Then
                sTId = ""
                If m_oRepo.CheckDoExist(oTask.TId, sTId) Then
                    Err.Raise(34628, , ErrorControl.GetErrMsg(ResourceControl.LoadResString("34628"), oTask.TName) & Environment.NewLine & ResourceControl.LoadResString(ConstRes.Error_NodeRunningOrDone) & sTId)
                End If
            End If
            sName = oTask.TName
            ' DeleteTask starts out holding the model's result for the removal by task name.
            DeleteTask = m_oProc.DeleteTask(sName)

            ' A task with a nonzero TId is added back flagged IfDel, so m_oProc keeps it marked as
            ' deleted. CopyTasks and the import code skip such tasks.
            If oTask.TId Then
                oTask.IfDel = True
                m_oProc.AddTask(oTask)
            End If
        End If

        ' The shape's Lines (the keys of the routes that end on it) is split on commas, and each
        ' piece is deleted as a route key. For example, "L_1,L_3" deletes L_1 and then L_3. When
        ' there are pieces, DeleteTask ends up holding the result of the last DeleteRoute.
        sL = m_oS.Item(shapeName).Lines
        If sL <> "" Then
            sList = Split(sL, DataTypeCS.VBComma, -1, CompareMethod.Text)
            For i = 0 To UBound(sList)
                m_sCurrentL = sList(i)
                DeleteTask = DeleteRoute(m_sCurrentL)
            Next
            m_sCurrentL = ""
        End If

        ' The shape is removed from the canvas even when no task was found for it.
        m_oS.Item(shapeName).Delete()
exitProc:
        On Error Resume Next
        oTask = Nothing

        Exit Function
errHand:
        DeleteTask = False
        EchoError(Err.Number, Err.Description, ResourceControl.LoadResString(ConstRes.Title_TN_Delete, ConstRes.Error_Previous_Delete_Linerelated), True, 0)

        Resume exitProc

    End Function


    ''' <summary>
    ''' Removes the route from m_oProc by key, then its line from the canvas. Returns the model's
    ''' result, or False after showing any error.
    ''' </summary>
    Private Function DeleteRoute(ByVal shapeName As String) As Boolean

        On Error GoTo errHand

        DeleteRoute = m_oProc.DeleteRoute(shapeName)
        m_oL.Item(shapeName).Delete()

exitProc:
        On Error Resume Next

        Exit Function
errHand:
        DeleteRoute = False
        EchoError(Err.Number, Err.Description, ResourceControl.LoadResString(ConstRes.Title_LN_Delete, ConstRes.Error_Previous_Delete_Linerelated), True, 0)

        Resume exitProc

    End Function

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        Try
            PrintGrp()
        Catch ex As Exception
            EchoError(-1, ex.Message, Me.Text, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a print preview of a document whose single page is the canvas image. Printing is
    ''' started from the preview, and the dialog's result is not used.
    ''' </summary>
    Private Sub PrintGrp()
        Dim oPrintDoc As PrintDocument
        oPrintDoc = New PrintDocument()

        AddHandler oPrintDoc.PrintPage, AddressOf PrintDocument_PrintPage
        Dim ppd As New PrintPreviewDialog
        ppd.Document = oPrintDoc
        If ppd.ShowDialog = DialogResult.OK Then
        End If
    End Sub

    Private Sub PrintDocument_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        ' The image is drawn at its own size from the top-left corner, and HasMorePages False
        ' keeps the output to one page.
        e.Graphics.DrawImage(Me.picGraphic.Graphic.Image, 0, 0)

        e.HasMorePages = False

    End Sub

    ''' <summary>
    ''' Up-arrow cursor while drawing a route and a cross while a shape is armed; otherwise the
    ''' cursor is left alone. Mouse-down sets it back to the default.
    ''' </summary>
    Private Sub PicGraphic_eventMouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picGraphic.EventMouseMove
        If m_bLine Then
            picGraphic.Cursor = Cursors.UpArrow
        ElseIf m_iShape > 0 Then
            picGraphic.Cursor = Cursors.Cross
        End If
    End Sub

    ''' <summary>
    ''' Edits the show-self flag and access list through frmDgn_WfProp. On OK only ShowSelf is
    ''' written back to m_oProc, and m_bOK is not cleared.
    ''' </summary>
    Private Sub btnWfProp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWfProp.Click
        Dim iDlg As New frmDgn_WfProp
        Dim bShowSelf As Boolean
        Dim oAcl As cWfSelfAcl


        bShowSelf = m_oProc.ShowSelf
        oAcl = m_oProc.SelfAcl

        If iDlg.ShowAndReturn(bShowSelf, oAcl).Equals(Windows.Forms.DialogResult.OK) Then
            m_oProc.ShowSelf = bShowSelf
            '保存显示设置

        End If

        iDlg = Nothing
    End Sub

    Private Sub tbLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbLeft.Click

        ' Align acts on the canvas's selected shapes. The toolbar holding these buttons is enabled
        ' only when two or more shapes are selected.
        picGraphic.Align(CShape.CESEnum_MoveDir.Left)

    End Sub

    Private Sub frmDgn_wf_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' Any key release clears the Ctrl flag.
        m_bCtrl = False
    End Sub

    Private Sub frmDgn_wf_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.ControlKey Then
            m_bCtrl = True
        End If
    End Sub

    Private Sub tbUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbUp.Click
        picGraphic.Align(CShape.CESEnum_MoveDir.Up)
    End Sub

    Private Sub tbRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbRight.Click
        picGraphic.Align(CShape.CESEnum_MoveDir.Right)
    End Sub

    Private Sub tbDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbDown.Click
        picGraphic.Align(CShape.CESEnum_MoveDir.Down)
    End Sub

    Private Sub tbCenter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbCenter.Click
        picGraphic.Align(CShape.CESEnum_MoveDir.Center)
    End Sub

    Private Sub tbMiddle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbMiddle.Click
        picGraphic.Align(CShape.CESEnum_MoveDir.Middle)
    End Sub

    ''' <summary>
    ''' Counts the shapes whose IfSelected is True and enables the align toolbar for two or more.
    ''' With 5 shapes of which 2 are selected it is enabled; with 1 selected, or with no shapes, it
    ''' is disabled.
    ''' </summary>
    Private Sub SetAlignMenu()
        Try

            Dim Ik As Integer
            Dim SelCount As Integer


            Dim sCount = m_oS.Count()


            If sCount <= 0 Then
                tbalign.Enabled = False
                Exit Sub
            End If


            For Ik = 1 To sCount
                If m_oS.Item(Ik).IfSelected Then
                    SelCount = SelCount + 1
                End If
            Next

            If SelCount >= 2 Then
                tbalign.Enabled = True
            Else
                tbalign.Enabled = False
            End If

        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub


    Private Sub btnCopyFrom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopyFrom.Click
        Try
            ' Confirmation is asked only when a saved workflow is loaded; cancelling leaves
            ' everything unchanged.
            If m_bHaveWorkFlow Then
                If MessageBox.Show(ResourceControl.LoadResString(ConstRes.Info_deleteCurrentWorkFlow, ""), ResourceControl.LoadResString(ConstRes.Info_deleteCurrentWorkFlowTitle, ""), MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If
            End If

            Dim oTmpSet As cTmps
            oTmpSet = New cTmps()
            ' Authorised administrators get the full template list; other users get the list
            ' queried for their id. An empty list shows a message and stops.
            If goUser.IsAuthAdmin Then
                oTmpSet = SimpleQry.GetTmps(True, 0)
            Else
                oTmpSet = SimpleQry.GetTmps(goUser.Id, True, False, False, False, False, True)
            End If

            If oTmpSet.Count = 0 Then
                EchoMsg(ResourceControl.LoadResString(52966))
                Exit Sub
            End If


            Dim strRtId As String, strName As String
            strRtId = "" : strName = ""
            ' The selection form fills strRtId and strName; nothing is removed unless a template
            ' was chosen.
            If Not CMControl.ShowForm_SelectTmpToFill(oTmpSet, "", strRtId, strName, False) Then
                Exit Sub
            End If

            If m_bHaveWorkFlow Then '如果有工作流，则删除

                Dim sTasks As String = ""
                Dim sRoutes As String = ""

                ' Shape keys of tasks not flagged IfDel are gathered into a comma list first and
                ' deleted afterwards, so m_oProc.Tasks is not changed while For Each walks it.
                For Each node As cWfTask In m_oProc.Tasks
                    If Not node.IfDel Then
                        AppItemToList(node.ShapeName, sTasks)
                    End If
                Next

                If sTasks <> "" Then
                    Dim strTasks() As String = sTasks.Split(","c)
                    For i As Integer = 0 To strTasks.Length - 1
                        ' A failed task delete stops before any route is removed and before
                        ' anything is imported.
                        If Not DeleteTask(strTasks(i)) Then Exit Sub
                    Next
                End If

                ' Route keys are collected the same way and then deleted; the first failure stops
                ' the import.
                For Each line As cWfLink In m_oProc.Links
                    AppItemToList(line.ShapeName, sRoutes)
                Next

                If sRoutes <> "" Then
                    Dim strRoutes() As String = sRoutes.Split(","c)
                    For i As Integer = 0 To strRoutes.Length - 1
                        If Not DeleteRoute(strRoutes(i)) Then Exit Sub
                    Next
                End If
            End If

            '复制新工作流
            CopyWorkflowFromOtherTemplate(strRtId)

        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub


    Private Sub CopyWorkflowFromOtherTemplate(ByVal rtId As String)
        ' A new repository connection reads the chosen template. The canvas and both collections
        ' are then rebuilt from its graphic, and the counters and current keys are reseeded from
        ' the canvas.
        m_oRepo = New cWorkflowRepo()
        m_oRepo.Connect(g_newConnState, "", "")
        Dim proc As cWorkflow = m_oRepo.GetOne(rtId, False, False, False)
        ' RtId on the loaded object is set to the id it was fetched by.
        proc.RtId = rtId
        m_oXml.LoadXml(proc.Graphic)
        picGraphic.XmlToGraphic(proc.Graphic, cstZoomFactor)
        m_iTasks = picGraphic.NodesNum
        m_iRoutes = picGraphic.LinesNum
        m_sCurrentS = picGraphic.CurrentS
        m_sCurrentL = picGraphic.CurrentL
        m_oS = picGraphic.Shapes
        m_oL = picGraphic.Lines

        SetAlignMenu()

        ' Tasks are copied into the model being edited, m_oProc. Because ShapeName is copied
        ' unchanged, their shape keys match the imported canvas.
        CopyTasks(proc, m_oProc) '复制任务

    End Sub

    ''' <summary>
    ''' 复制任务
    ''' </summary>
    Private Function CopyTasks(ByVal procf As cWorkflow, ByRef proct As cWorkflow) As Boolean

        ' Copies each task of procf not flagged IfDel into proct, then labels the matching shape,
        ' copies all links and takes over the self ACL. Returns False after showing any error.
        Try
            Dim tf, tt As cWfTask
            Dim n, i As Integer
            n = procf.Tasks.Count
            ' Tasks are read by 0-based index here.
            For i = 0 To n - 1
                tf = procf.Tasks.Item(i)

                If tf.IfDel Then
                    Continue For
                End If

                tt = New cWfTask
                ' CopyFlds must run before CopyAuth, CopyDeadLine and CopyNotice, because those
                ' keep only settings whose field ids appear in taskt.Flds.
                CopyGeneral(tf, tt, proct.RtId)
                CopyFlds(tf, tt)
                CopyAuth(tf, tt) '安全设置
                CopyDeadLine(tf, tt)
                CopyDataTrans(tf, tt)  '数据转移
                CopyNotice(tf, tt)   '通知
                proct.AddTask(tt)

                ' The shape with the task's ShapeName takes the source task's name.
                m_oS(tt.ShapeName).Text = tf.TName
            Next

            ' Links are copied after all the tasks, with names and shape keys unchanged.
            CopyLinks(procf.Links, proct.Links)

            '显示权限
            proct.SelfAcl = procf.SelfAcl

            Return True
        Catch ex As Exception
            EchoError(Err.Number, Err.Description, Me.Text & ResourceControl.LoadResString(ConstRes.Error_CopyTasksFrom, ""), True, 0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 复制一般信息,包括ShapeName,TType,任务状态等
    ''' </summary>
    ''' <param name="taskf"></param>
    ''' <param name="taskt"></param>
    Private Sub CopyGeneral(ByRef taskf As cWfTask, ByRef taskt As cWfTask, ByVal rtId As String)
        ' Copies the plain task settings. RtId becomes the target workflow's and PId is reset to
        ' 0; the rest is taken as is.
        With taskt
            .TName = taskf.TName
            .ShapeName = taskf.ShapeName
            .TType = taskf.TType

            .TDesc = taskf.TDesc
            .Flag = taskf.Flag
            .PIdNew = taskf.PIdNew
            .IfReadOnly = taskf.IfReadOnly
            .RtIdNew = taskf.RtIdNew
            .ReturnType = taskf.ReturnType
            .TIdNew = taskf.TIdNew
            .IfJointData = taskf.IfJointData
            .IfDel = taskf.IfDel

            .SaveCaption = taskf.SaveCaption
            .SavePrompt = taskf.SavePrompt
            .QuickOpen = taskf.QuickOpen

            .CommitByData = taskf.CommitByData
            .LogoutAfterCommit = taskf.LogoutAfterCommit
            .SaveRetData = taskf.SaveRetData

            '2007-04-04 增加回退时是否清空控件中数据的属性。
            .BackData = taskf.BackData

            .NoTempSave = taskf.NoTempSave

            .PrtEnabled = taskf.PrtEnabled
            .CanBatchDealWi = taskf.CanBatchDealWi
            .PrtReadEnabled = taskf.PrtReadEnabled

            .RtId = rtId
            .PId = 0

            .TType = taskf.TType
        End With
    End Sub

    ''' <summary>
    ''' 复制控件
    ''' </summary>
    ''' <param name="taskf"></param>
    ''' <param name="taskt"></param>
    Private Sub CopyFlds(ByRef taskf As cWfTask, ByRef taskt As cWfTask)
        ' taskf is not read. taskt's field list is filled by m_oRepo.InitWftFlds, and the later
        ' copy steps compare against that list.
        m_oRepo.InitWftFlds(taskt) 'cTask.Flds没有在create中new,导至在.Flds.Add时出错
    End Sub

    ''' <summary>
    ''' 复制安全控制
    ''' </summary>
    ''' <param name="taskf"></param>
    ''' <param name="taskt"></param>
    Private Sub CopyAuth(ByRef taskf As cWfTask, ByRef taskt As cWfTask) '安全设置
        Dim authf As cWftAuth   '将要被复制来源的安全片段
        Dim autht As cWftAuth   '复制后的安全片段
        Dim scopef As CESType_wftAuthScope = Nothing    '此安全片段的某一个具体的范围
        Dim scopet As CESType_wftAuthScope = Nothing
        Dim sRtfIds As String
        Dim arrRtfIds() As String
        Dim sScopeRtfids As String

        ' Auth type and ExceptCom are copied as is; scopes are copied only when the type is not
        ' wfAuthAll.
        autht = taskt.Auth
        authf = taskf.Auth

        autht.AuthType = authf.AuthType
        autht.ExceptCom = authf.ExceptCom '区别同……

        If authf.AuthType <> CESEnum_wfAuthType.wfAuthAll Then '是否全部职员
            Dim n As Integer = authf.Scopes.Count

            For x As Integer = 0 To n - 1 '逐个范围复制

                Dim appened As Boolean = True '是否添加此具体范围
                scopef = authf.Scopes(x) '复制源控件
                scopet = New CESType_wftAuthScope '被复制到的控件
                With scopet
                    .ScopeType = scopef.ScopeType
                    ' Role scopes keep RoleDisp; role-type scopes keep ActorType with RoleDisp
                    ' cleared; field scopes keep only ids that the target task also has.
                    Select Case .ScopeType
                        Case CESEnum_wfScopeType.wfScopeType_Role
                            .RoleDisp = scopef.RoleDisp
                        Case CESEnum_wfScopeType.wfScopeType_RoleType
                            .ActorType = scopef.ActorType
                            .RoleDisp = ""  '区别
                        Case CESEnum_wfScopeType.wfScopeType_Rtf
                            sRtfIds = scopef.RtfIds

                            arrRtfIds = sRtfIds.Split(","c)
                            Dim RtfNum As Integer = taskt.Flds.Count  '目标节点的控件个数

                            '扫描目标节点的全部控件是否有出处节点
                            '的安全范围设置的某一控件
                            sScopeRtfids = ""
                            ' Example: source RtfIds "3,7,9" with target fields 7 and 9 gives
                            ' ",7,9", stored as "7,9" once the leading comma is dropped. Ids
                            ' follow the order of taskt.Flds, and with no match the scope is
                            ' dropped.
                            For y As Integer = 0 To RtfNum - 1
                                If Array.IndexOf(arrRtfIds, taskt.Flds(y).RtfId.ToString) > -1 Then
                                    sScopeRtfids = sScopeRtfids & "," & taskt.Flds(y).RtfId.ToString
                                End If
                            Next

                            '如果出处节点的安全范围指定的任一控件在目标节点都没有相同的,
                            '则此安全范围的设置不复制
                            If String.IsNullOrEmpty(sScopeRtfids) Then
                                appened = False
                            Else '重建范围定义
                                ' A rebuilt field scope gets the person actor type and an empty
                                ' RoleDisp.
                                .RtfIds = sScopeRtfids.Substring(1)
                                .RtfMeaning = scopef.RtfMeaning
                                .RoleDisp = ""
                                .ActorType = CESEnum_wftActorType.wftActor_Person
                            End If

                    End Select

                    ' Relation is copied for every scope type.
                    .Relation = scopef.Relation

                End With '具体范围前置操作的With结束
                If appened Then
                    autht.Scopes.Add(scopet) '添加具体范围
                End If

                autht.Roles = authf.Roles

            Next
        End If
    End Sub

    ''' <summary>
    ''' 复制期限
    ''' </summary>
    ''' <param name="taskf"></param>
    ''' <param name="taskt"></param>
    Private Sub CopyDeadLine(ByRef taskf As cWfTask, ByRef taskt As cWfTask)
        Dim dlf As CESType_wftDeadLine
        Dim dlt As CESType_wftDeadLine
        Dim appDl As Boolean
        Dim Dln As Integer
        Dim x As Integer

        ' The deadline kind is copied with only the values that kind uses: unit and number for
        ' days, the time for a fixed time, all five for day-and-time. For by-field, the field id
        ' is kept only if the target has that field; otherwise the deadline becomes wfDL_None.
        dlf = taskf.DLType
        dlt = taskt.DLType

        appDl = False '(有期限的控件已被复制?)

        With dlt
            .IfDeadLine = dlf.IfDeadLine
            Select Case .IfDeadLine
                Case CESEnum_wfdlType.wfDL_Days
                    .TdUnit = dlf.TdUnit
                    .TdNum = dlf.TdNum

                Case CESEnum_wfdlType.wfDL_Time
                    .DlTime = dlf.DlTime

                Case CESEnum_wfdlType.wfDL_DayTime
                    .TdUnit = dlf.TdUnit
                    .TdNum = dlf.TdNum
                    .DlTime = dlf.DlTime
                    .DlDay = dlf.DlDay
                    .DlWk = dlf.DlWk

                Case CESEnum_wfdlType.wfDL_byField
                    Dln = taskt.Flds.Count  '目标节点的控件个数

                    For x = 0 To Dln - 1
                        If dlf.DlRtfId = taskt.Flds(x).RtfId Then
                            .DlRtfId = dlf.DlRtfId
                            appDl = True

                        End If

                    Next x

                    If Not appDl Then '没有控件时指定的控件在目标节点没有
                        .IfDeadLine = CESEnum_wfdlType.wfDL_None
                    End If

            End Select

            ' Reminders are switched off in the copy, while ReUnit, RmdNum and AutoCommit are
            ' still copied.
            .IfRemind = CESEnum_wfrmdManner.wfRmd_None
            .ReUnit = dlf.ReUnit
            .RmdNum = dlf.RmdNum
            .AutoCommit = dlf.AutoCommit
        End With '复制完期限
    End Sub

    ''' <summary>
    ''' 复制数据转化
    ''' </summary>
    ''' <param name="taskf"></param>
    ''' <param name="taskt"></param>
    Private Sub CopyDataTrans(ByRef taskf As cWfTask, ByRef taskt As cWfTask)
        Dim x As Integer

        Dim dtf As CESType_wftDataTran = Nothing
        Dim dtt As CESType_wftDataTran = New CESType_wftDataTran()


        ' Each transfer is copied with six properties: the names and ids of both ends, DtName and
        ' IfIndex.
        Dim dn As Integer = taskf.DataTrans.Count

        For x = 0 To dn - 1

            dtf = taskf.DataTrans.Item(x)

            dtt = New CESType_wftDataTran

            With dtt
                .RtfNameFrom = dtf.RtfNameFrom
                .RtfIdFrom = dtf.RtfIdFrom
                .DtName = dtf.DtName
                .RtfNameTo = dtf.RtfNameTo
                .RtfIdTo = dtf.RtfIdTo
                .IfIndex = dtf.IfIndex
            End With
            taskt.DataTrans.Add(dtt)
        Next x
    End Sub

    ''' <summary>
    ''' 复制通知
    ''' </summary>
    ''' <param name="taskf"></param>
    ''' <param name="taskt"></param>
    Private Sub CopyNotice(ByRef taskf As cWfTask, ByRef taskt As cWfTask)
        Dim bfExisted As Boolean
        Dim x As Integer, y As Integer, b As Integer
        Dim oldRtfId As String

        ' For each notice, every source field that the target lacks has its placeholder prefix
        ' removed from the notice's text and title.
        Dim n As Integer = taskf.Notices.Count '出处节点的通知片段的个数
        Dim fldn As Integer = taskf.Flds.Count '出处节点的控件个数

        Dim x1 As Integer   '目标节点全部控件数
        x1 = taskt.Flds.Count

        For x = 0 To n - 1 '逐个通知片段复制

            Dim ftntc As CESType_wftNotice = taskf.Notices.Item(x)
            Dim ttntc As New CESType_wftNotice

            ttntc.NoticeType = ftntc.NoticeType
            ttntc.NoticeTitle = ftntc.NoticeTitle

            '如果通知片段的内容包含有在目标节点
            '不存在的字段，清除之-------------------
            For y = 0 To fldn - 1 '逐个出处节点的控件检查

                bfExisted = False
                Dim ffld As CESType_wftFld = taskf.Flds.Item(y) 'y个出处控件

                For b = 0 To x1 - 1 '逐个目标节点的控件检查
                    Dim tfld As CESType_wftFld = taskt.Flds.Item(b)
                    If ffld.RtfId = tfld.RtfId Then
                        bfExisted = True
                    End If
                Next b

                If Not bfExisted Then '出处节点的这个控件目标节点没有(修改)
                    ' Example: a missing field with RttId 12 and RtfId 5 gives "{@12|5", which is
                    ' removed wherever it occurs, ignoring case.
                    oldRtfId = "{@" & ffld.RttId.ToString & "|" & ffld.RtfId.ToString

                    ' The replacements are written to ftntc, the source notice, and the target
                    ' notice takes the results.
                    ftntc.NoticeSpec = Replace(ftntc.NoticeSpec, oldRtfId, "", 1, -1, CompareMethod.Text)
                    ftntc.NoticeTitle = Replace(ftntc.NoticeTitle, oldRtfId, "", 1, -1, CompareMethod.Text)
                End If


            Next y
            '----------------------------------------

            ttntc.NoticeTitle = ftntc.NoticeTitle
            ttntc.NoticeSpec = ftntc.NoticeSpec
            taskt.Notices.Add(ttntc)
        Next x
    End Sub

    ''' <summary>
    ''' 复制路径
    ''' </summary>
    ''' <param name="linksf"></param>
    ''' <param name="linkst"></param>
    Private Sub CopyLinks(ByRef linksf As cWfLinks, ByRef linkst As cWfLinks)
        Dim x As Integer
        Dim n As Integer = linksf.Count
        Dim linkf As cWfLink
        Dim linkt As cWfLink

        ' Each link is copied field by field into linkst, keeping ShapeName, so links still match
        ' the imported line keys.
        For x = 0 To n - 1
            linkt = New cWfLink
            linkf = linksf.Item(x)

            linkt.JointNum = linkf.JointNum
            linkt.JointNumType = linkf.JointNumType
            linkt.JointType = linkf.JointType
            linkt.LinkDesc = linkf.LinkDesc

            linkt.ShapeName = linkf.ShapeName
            linkt.ToTaskName = linkf.ToTaskName
            linkt.FromTaskName = linkf.FromTaskName
            linkt.ExpDesc = linkf.ExpDesc
            linkt.ExpSpec = linkf.ExpSpec
            linkt.HasExp = linkf.HasExp

            linkst.Add(linkt)

        Next x
    End Sub

    ''' <summary>
    ''' Builds the same graphic XML as SaveAll from the current canvas, without validating or
    ''' saving, and returns it.
    ''' </summary>
    Private Function GetCurrentGraphic() As String
        Dim n, i As Integer
        Dim width, height As Single
        Dim sGraphic As String
        Dim fisSel As Short

        Dim oDoc As New Xml.XmlDocument
        Dim oNode, oChild, oData As Xml.XmlElement
        Dim oS As CShape
        Dim oL As CLine

        fisSel = picGraphic.FisSelect

        GetScreen(width, height)

        '工作流所有信息
        oNode = m_oXml.CreateElement("graphic")
        With oNode
            .SetAttribute("w", CStr(width))
            .SetAttribute("h", CStr(height))
            .SetAttribute("zf", CStr(cstZoomFactor))
            .SetAttribute("selected", CStr(fisSel))
        End With

        '节点所有信息
        oChild = m_oXml.CreateElement("shapes")
        oNode.AppendChild(oChild)
        n = m_oS.Count
        If n > 0 Then
            For i = 1 To n
                oS = m_oS.Item(i)
                sGraphic = oS.Graphic(cstZoomFactor)
                m_oXml.LoadXml(sGraphic)
                oData = m_oXml.DocumentElement
                oChild.AppendChild(oData)

            Next i
        End If
        '路径所有信息
        oChild = m_oXml.CreateElement("lines")
        oNode.AppendChild(oChild)
        n = m_oL.Count
        If n > 0 Then
            For i = 1 To n
                oL = m_oL.Item(i)
                sGraphic = oL.ToXml(cstZoomFactor)
                m_oXml.LoadXml(sGraphic)
                oData = m_oXml.DocumentElement
                oChild.AppendChild(oData)
            Next i
        End If
        Return oNode.OuterXml
    End Function

    ''' <summary>
    ''' 节点查询
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnTaskNodeSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTaskNodeSearch.Click
        ' Selects the shapes whose text contains the trimmed search text, ignoring case. An empty
        ' search box matches every shape, since Contains of an empty string is True.
        For i As Integer = 1 To m_oS.Count
            Dim task As CShape = m_oS(i)
            task.Selected = False
            If task.Text.ToLower.Contains(txtTaskNode.Text.Trim.ToLower) Then
                task.Selected = True
            End If
        Next
        ShowAll()
    End Sub

    ''' <summary>
    ''' Duplicates the current shape and its task as a new shape and task, with no editor and no
    ''' routes. Does nothing when no shape is current.
    ''' </summary>
    Private Sub mCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mCopy.Click
        If String.IsNullOrEmpty(m_sCurrentS) Then
            Return
        End If

        Dim srcTaskgp As cWfTask = m_oProc.FindTask(m_sCurrentS)
        Dim srcShape As CShape = m_oS(m_sCurrentS)
        Dim newShape As New CShape
        '位置
        If srcShape.Style = 1 OrElse srcShape.Style = 2 OrElse srcShape.Style = 5 Then
            ' The copy sits one cstShapeWidth (50) right of and below the source. Large styles
            ' take half the source's width and height, so 50 by 31 gives 25 by 15.5; other styles
            ' get the small size.
            newShape.Add(srcShape.X + cstShapeWidth, srcShape.Y + cstShapeWidth, picGraphic, New System.Windows.Forms.PictureBox().CreateGraphics(), srcShape.Width / 2, srcShape.Height / 2)
        Else
            newShape.Add(srcShape.X + cstShapeWidth, srcShape.Y + cstShapeWidth, picGraphic, New System.Windows.Forms.PictureBox().CreateGraphics(), cstShapeWidth2, cstShapeHeight2)
        End If
        'Shape
        m_iTasks = m_iTasks + 1
        ' The key and default name follow the same counter as a placed shape.
        newShape.Key = "S_" & m_iTasks
        newShape.Style = srcShape.Style
        ' Styles 4 and 6 are named one past GetInNo, as in AddTask.
        If srcShape.Style = 4 OrElse srcShape.Style = 6 Then
            Dim inNo = m_oProc.GetInNo()
            newShape.Text = CStr(inNo + 1)
        Else
            newShape.Text = ResourceControl.LoadResString(ConstRes.Caption_TaskName_default) & CStr(m_iTasks)
        End If
        m_oS.Add(newShape, newShape.Key)
        '任务基本信息
        Dim newTask As New cWfTask()
        If srcShape.Style = 4 OrElse srcShape.Style = 6 Then
            Dim inNo = m_oProc.GetInNo()
            newTask.TName = CStr(inNo + 1)
        Else
            newTask.TName = ResourceControl.LoadResString(ConstRes.Caption_TaskName_default) & CStr(m_iTasks)
        End If
        newTask.ShapeName = newShape.Key
        newTask.RtId = m_sRtId
        newTask.PId = srcTaskgp.PId
        ' A copied launch task becomes a copy task; any other type is kept.
        newTask.TType = IIf(srcTaskgp.TType = cWfTask.LaunchTaskMode, cWfTask.CopyTaskMode, srcTaskgp.TType)

        newTask.TDesc = srcTaskgp.TDesc
        newTask.Flag = srcTaskgp.Flag
        newTask.PIdNew = srcTaskgp.PIdNew

        newTask.IfReadOnly = srcTaskgp.IfReadOnly
        newTask.RtIdNew = srcTaskgp.RtIdNew
        newTask.ReturnType = srcTaskgp.ReturnType
        newTask.TIdNew = srcTaskgp.TIdNew
        newTask.IfJointData = srcTaskgp.IfJointData
        newTask.IfDel = srcTaskgp.IfDel

        newTask.SaveCaption = srcTaskgp.SaveCaption
        newTask.SavePrompt = srcTaskgp.SavePrompt
        newTask.QuickOpen = srcTaskgp.QuickOpen

        newTask.CommitByData = srcTaskgp.CommitByData
        newTask.LogoutAfterCommit = srcTaskgp.LogoutAfterCommit
        newTask.SaveRetData = srcTaskgp.SaveRetData
        '2007-04-04 增加回退时是否清空控件中数据的属性。
        newTask.BackData = srcTaskgp.BackData
        newTask.NoTempSave = srcTaskgp.NoTempSave

        newTask.PrtEnabled = srcTaskgp.PrtEnabled
        newTask.CanBatchDealWi = srcTaskgp.CanBatchDealWi
        newTask.PrtReadEnabled = srcTaskgp.PrtReadEnabled


        '复制控件
        Dim newFld As CESType_wftFld
        ' Fields, auth scopes, deadline, data transfers and notices are copied in full, without
        ' the filtering done when importing a template.
        For i As Integer = 0 To srcTaskgp.Flds.Count - 1
            newFld = New CESType_wftFld
            newFld.RtfId = srcTaskgp.Flds(i).RtfId
            newFld.Editable = srcTaskgp.Flds(i).Editable
            newFld.Hidden = srcTaskgp.Flds(i).Hidden
            newFld.AutoCommitData = srcTaskgp.Flds(i).AutoCommitData
            newFld.DelData = srcTaskgp.Flds(i).DelData
            newFld.ClearAtBack = srcTaskgp.Flds(i).ClearAtBack
            newFld.RtfName = srcTaskgp.Flds(i).RtfName
            newFld.DtName = srcTaskgp.Flds(i).DtName
            newFld.Style = srcTaskgp.Flds(i).Style
            newFld.BaseType = srcTaskgp.Flds(i).BaseType
            newFld.RttId = srcTaskgp.Flds(i).RttId
            newTask.Flds.Add(newFld)
        Next

        '安全设置
        newTask.Auth.AuthType = srcTaskgp.Auth.AuthType
        newTask.Auth.ExceptCom = srcTaskgp.Auth.ExceptCom
        Dim scope As CESType_wftAuthScope
        For i As Integer = 0 To srcTaskgp.Auth.Scopes.Count - 1
            scope = New CESType_wftAuthScope
            scope.ScopeType = srcTaskgp.Auth.Scopes(i).ScopeType
            scope.RoleDisp = srcTaskgp.Auth.Scopes(i).RoleDisp
            scope.ActorType = srcTaskgp.Auth.Scopes(i).ActorType
            scope.Relation = srcTaskgp.Auth.Scopes(i).Relation
            scope.RtfMeaning = srcTaskgp.Auth.Scopes(i).RtfMeaning
            scope.RtfIds = srcTaskgp.Auth.Scopes(i).RtfIds
            newTask.Auth.Scopes.Add(scope)
        Next

        '期限
        newTask.DLType.IfDeadLine = srcTaskgp.DLType.IfDeadLine
        newTask.DLType.TdNum = srcTaskgp.DLType.TdNum
        newTask.DLType.TdUnit = srcTaskgp.DLType.TdUnit
        newTask.DLType.DlDay = srcTaskgp.DLType.DlDay
        newTask.DLType.DlWk = srcTaskgp.DLType.DlWk
        newTask.DLType.DlTime = srcTaskgp.DLType.DlTime
        newTask.DLType.IfRemind = srcTaskgp.DLType.IfRemind
        newTask.DLType.RmdNum = srcTaskgp.DLType.RmdNum
        newTask.DLType.RmdUnit = srcTaskgp.DLType.RmdUnit
        newTask.DLType.ReNum = srcTaskgp.DLType.ReNum
        newTask.DLType.RemindWithMail = srcTaskgp.DLType.RemindWithMail
        newTask.DLType.AutoCommit = srcTaskgp.DLType.AutoCommit
        newTask.DLType.DlRtfId = srcTaskgp.DLType.DlRtfId

        '数据转移
        Dim newDataTran As CESType_wftDataTran
        For i As Integer = 0 To srcTaskgp.DataTrans.Count - 1
            newDataTran = New CESType_wftDataTran
            newDataTran.DtName = srcTaskgp.DataTrans(i).DtName
            newDataTran.DtNameFrom = srcTaskgp.DataTrans(i).DtNameFrom
            newDataTran.RtfIdTo = srcTaskgp.DataTrans(i).RtfIdTo
            newDataTran.RtfIdFrom = srcTaskgp.DataTrans(i).RtfIdFrom
            newDataTran.RtfNameTo = srcTaskgp.DataTrans(i).RtfNameTo
            newDataTran.RtfNameFrom = srcTaskgp.DataTrans(i).RtfNameFrom
            newDataTran.IfIndex = srcTaskgp.DataTrans(i).IfIndex
            newDataTran.RttIdTo = srcTaskgp.DataTrans(i).RttIdTo
            newDataTran.RttIdFrom = srcTaskgp.DataTrans(i).RttIdFrom
            newDataTran.FldRealName_From = srcTaskgp.DataTrans(i).FldRealName_From
            newDataTran.FldRealName_To = srcTaskgp.DataTrans(i).FldRealName_To

            newDataTran.RefName_From = srcTaskgp.DataTrans(i).RefName_From
            newDataTran.RefName_To = srcTaskgp.DataTrans(i).RefName_To
            newDataTran.Style_From = srcTaskgp.DataTrans(i).Style_From
            newDataTran.Style_To = srcTaskgp.DataTrans(i).Style_To

            newTask.DataTrans.Add(newDataTran)
        Next

        '通知
        Dim newNotice As CESType_wftNotice
        For i As Integer = 0 To srcTaskgp.Notices.Count - 1
            newNotice = New CESType_wftNotice
            newNotice.NoticeType = srcTaskgp.Notices(i).NoticeType
            newNotice.NoticeTitle = srcTaskgp.Notices(i).NoticeTitle
            newNotice.NoticeSpec = srcTaskgp.Notices(i).NoticeSpec
            newTask.Notices.Add(newNotice)
        Next

        ' The task is added without opening the editor, and the copy gets no routes. ShowAll marks
        ' the diagram unsaved.
        m_oProc.AddTask(newTask)
        ShowAll()
    End Sub
End Class
