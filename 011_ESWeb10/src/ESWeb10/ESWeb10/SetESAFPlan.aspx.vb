Namespace ESWeb10.ESWeb10
''' <summary>
''' Handles the scheduling-plan requests selected by the query op. checkUnique tests a name, getDesc
''' turns a posted schedule string into a description, and save creates or updates a plan and
''' announces the change. Errors are recorded in the three page fields, either directly or through
''' checkUnique. Every branch jumps to _Done, which writes one JSON reply from those fields.
''' </summary>
Public Class SetESAFPlan
    Inherits ESBasePage

    Private mbHasError As Boolean = False
    Private miErrNum As Integer = -1
    Private msErrMsg As String = "error"


    ''' <summary>
    ''' Parses eight "|"-separated fields: cycle, cycle count, weeks, month day, times per day,
    ''' start time as H:M, interval and unit. Cycle codes 0, 1 and 2 map to CYCLE4, CYCLE5 and
    ''' CYCLE6; any other number is cast directly. For example, "1|2|0|1|1|08:30|0|0" gives CYCLE5
    ''' and a StartTime of 08:30:00.
    ''' </summary>
    Private Sub SetSchedule(vOfSche As String, ByRef sche As ESSchedule)
        Dim arrSche = vOfSche.Split("|")
        With sche
            .Cycle = CType(arrSche(0), CESEnum_TimeUnit)
            If arrSche(0) = 0 Then
                .Cycle = CESEnum_TimeUnit.ESSCHE_CYCLE4
            ElseIf arrSche(0) = 1 Then
                .Cycle = CESEnum_TimeUnit.ESSCHE_CYCLE5
            ElseIf arrSche(0) = 2 Then
                .Cycle = CESEnum_TimeUnit.ESSCHE_CYCLE6
            End If
            .CycleNum = arrSche(1)
            .Wks = arrSche(2)
            .MonthDay = arrSche(3)
            .TimesOneDay = arrSche(4)
            .StartTime = TimeSerial(arrSche(5).Split(":")(0), arrSche(5).Split(":")(1), 0)
            .Interval = arrSche(6)
            .ValUnit = arrSche(7)
        End With
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' On a postback nothing is written.
        If IsPostBack Then
            Return
        End If

        Dim sJson As String = "{isOk:false,errNum:-9,errMsg:'error'}"
        Dim ohs As New Hashtable
        If Session("conn") Is Nothing Then
            mbHasError = True
            miErrNum = 60
            msErrMsg = mRm.GetString("S00272")
        Else
            Try
                Dim sOp As String = Request.QueryString("op")
                Dim oPlan As New ESAFPlan
                Dim ojPlan As New ESAFPlanRepo
                Dim oConnState As CESTypeConnState = Me.thisConn.m_stateForEsCore3
                ' The repository connects to the ESSystem database, with db set on the state taken
                ' from m_stateForEsCore3.
                oConnState.db = "ESSystem"
                ojPlan.Connect(oConnState, "", "")
                Select Case sOp
                    Case "checkUnique"
                        checkUnique(ojPlan, Request.Form("name"))
                        GoTo _Done
                End Select
                ' sch is read only after checkUnique has been handled, because only getDesc and
                ' save use it.
                Dim sSch = Request.Form("sch")
                Select Case sOp
                    Case "getDesc"
                        SetSchedule(sSch, oPlan.Schedule)
                        ohs.Add("desc", oPlan.Schedule.Description)
                        GoTo _Done
                End Select


                If sOp = "save" Then
                    Dim planId = Request.Form("id")
                    Dim name As String = Request.Form("name")

                    ' An id loads the stored plan to update it; with no id the new ESAFPlan is
                    ' saved as a new plan.
                    If Not String.IsNullOrEmpty(planId) Then
                        oPlan = ojPlan.GetOnePlan(planId)
                        If (ojPlan.ErrNumber <> 0) Then
                            mbHasError = True
                            miErrNum = ojPlan.ErrNumber
                            msErrMsg = ojPlan.ErrDescription
                            GoTo _Done
                        End If
                    End If

                    ' Uniqueness is checked only when the name differs from the plan's current
                    ' name, so an existing plan can be saved again under its own name.
                    If (oPlan.Name <> name AndAlso Not checkUnique(ojPlan, name)) Then
                        GoTo _Done
                    End If

                    SetSchedule(sSch, oPlan.Schedule)
                    oPlan.Name = name
                    oPlan.AppId = Me.thisConn.m_stateForEsCore3.loginInfo.appId
                    oPlan.UserId = Me.thisConn.m_stateForEsCore3.loginInfo.userId
                    oPlan.RtIds = Request.Form("rtIds")
                    If (ojPlan.Save(oPlan) = False) Then
                        mbHasError = True
                        miErrNum = ojPlan.ErrNumber
                        msErrMsg = ojPlan.ErrDescription
                        GoTo _Done
                    End If
                    ' Sent only after a successful save.
                    IMC.SendMsgOfSchChange(Me.thisConn)
                    GoTo _Done
                End If

                ' Any other op, or a missing op, is reported through the Catch block with errNum
                ' -34.
                Throw New Exception("不识别的 op = " & sOp)
            Catch ex As Exception
                mbHasError = True
                miErrNum = -34
                msErrMsg = ex.Message
            End Try
        End If
' Reached from every branch. Error codes are 60 for no session, -34 for an exception, the
' repository's number for a failed call, and 54709 for a taken name.
_Done:
        ohs.Add("isOk", Not mbHasError)
        If mbHasError = True Then
            ohs.Add("errNum", miErrNum)
            ohs.Add("errMsg", msErrMsg)
        End If

        sJson = JsonTools.toJson(ohs)
        Response.AppendHeader("xh-id", inc.getXHID(Request.Headers))

        Response.Write(sJson)
        Response.Flush()
        Response.End()
        Response.Close()

    End Sub
    ''' <summary>
    ''' Returns False when the name is not usable. A repository error number, if set, is kept;
    ''' otherwise the name counts as a duplicate and gets code 54709 with a message built from the
    ''' name.
    ''' </summary>
    Private Function checkUnique(x As ESAFPlanRepo, name As String) As Boolean
        If (x.CheckUnique(name) = False) Then
            mbHasError = True
            If (x.ErrNumber <> 0) Then
                miErrNum = x.ErrNumber
                msErrMsg = x.ErrDescription
            Else
                miErrNum = 54709
                msErrMsg = rmFunc(mRm.GetString("S54709"), name)
            End If
            Return False
        End If
        Return True
    End Function
End Class
End Namespace
