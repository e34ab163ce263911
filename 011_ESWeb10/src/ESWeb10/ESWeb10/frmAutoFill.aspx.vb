' Loads the auto-fill plan named by the id query string and copies its fields into hidden inputs
' for the page. Page_Load checks for a usable session connection and, on first load only, connects
' a plan repository to ESSystem. MakeSchdule flattens the plan's schedule into one pipe-delimited
' string.
Imports ESCore3.ESCore3

Namespace ESWeb10.ESWeb10
Public Class frmAutoFill
    Inherits ESBasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' DataBind runs first, so binding still happens when the session check below exits early.
        DataBind()
        If Session("conn") Is Nothing OrElse thisConn.workByReplacer Then
            errWindow.errDebug(Me, DebugID.UserDefine, mRm.GetString("S00272"))
            Exit Sub
        End If
        If Not IsPostBack Then
            Dim id As String = Request.QueryString("id")
            If String.IsNullOrEmpty(id) Then
                Return
            End If
            Dim repo As New ESAFPlanRepo
            Dim state As CESTypeConnState = CType(thisConn.m_stateForEsCore3, CESTypeConnState)
            state.db = "ESSystem"
            repo.Connect(state, "", "")
            Dim plan As ESAFPlan
            If Not String.IsNullOrEmpty(id) Then
                ' CInt throws on a non-numeric id, while repository failures come back through
                ' ErrNumber instead of an exception.
                plan = repo.GetOnePlan(CInt(id))
                If repo.ErrNumber <> 0 Then
                    errWindow.errDebug(Me, repo.ErrNumber, repo.ErrDescription)
                    Exit Sub
                End If
                Me.hidId.Value = id
                Me.hidTmpIds.Value = plan.RtIds
                Me.hidTmpNames.Value = plan.RtNames
                Me.hidName.Value = plan.Name

                Me.hidSchedule.Value = MakeSchdule(plan.Schedule)
                Me.hidScheduleDesc.Value = plan.Schedule.Description
            End If
        End If
    End Sub

    Private Function MakeSchdule(ByVal sche As ESSchedule) As String

        ' This array has nine slots, 0 to 8. Index 8 is never filled, so the joined string ends
        ' with a trailing separator.
        Dim arrRes(8) As String
        With sche
            arrRes(0) = 0
            ' Day maps to 0, month to 1 and week to 2, and any other unit keeps 0. A weekly
            ' schedule starting at 08:30 gives a string beginning "2|", with "08:30" as the sixth
            ' field.
            If .Cycle = CESEnum_TimeUnit.tuDay Then
                arrRes(0) = 0
            ElseIf .Cycle = CESEnum_TimeUnit.tuMonth Then
                arrRes(0) = 1
            ElseIf .Cycle = CESEnum_TimeUnit.tuWeek Then
                arrRes(0) = 2
            End If
            arrRes(1) = .CycleNum
            arrRes(2) = .Wks
            arrRes(3) = .MonthDay
            arrRes(4) = .TimesOneDay
            arrRes(5) = Format(.StartTime, "HH:mm")
            arrRes(6) = .Interval
            arrRes(7) = .ValUnit
        End With
        Return Join(arrRes, "|")
    End Function

End Class
End Namespace
