' Builds the report header from the session's repref and flag values. It decides whether the Add
' button is shown, starts a client menu, and looks up the report template, trying the local
' database before the remote one. The template name goes into msRptName for data binding. The
' web-fillable property is stored in Session("webFillable") as "repref,1" or "repref,0".
Namespace ESWeb10.ESWeb10
Partial Public Class Appfunc_rcHead
    Inherits ESBasePage

    Public msRptName As String = ""

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then

            ' With no session connection, the page shows a timeout error, binds, hides Add and
            ' stops before any session value is read.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                DataBind()
                'P100219-005 解决dataquery.aspx在登录超时后报空指针异常问题
                btnAdd.Visible = False
                Exit Sub
            Else
                btnAdd.Visible = False
            End If

            Dim sFlag As String = Session("flag")
            ' Add is offered only for flags TRWC, TW and Q, and is hidden again later when the
            ' template is not web-fillable.
            If sFlag = "TRWC" Or sFlag = "TW" Or sFlag = "Q" Then
                btnAdd.Visible = True
            End If
            hidRepRef.Value = Session("repref")
            hidFlag.Value = Session("flag")

            Dim sScript As String = ""
            ' Flag Q starts the client with clkMenu(2); every other flag uses clkMenu(4).
            If Session("flag") = "Q" Then
                sScript = "clkMenu(2)"
                errWindow.innerScript(Me, sScript, "JavaScript", "showMsgClientScript", True, 0)
            Else
                sScript = "clkMenu(4)"
                errWindow.innerScript(Me, sScript, "JavaScript", "showMsgClientScript", True, 0)
            End If


            ' Flag W skips the template lookup, so msRptName stays empty.
            If Session("flag") = "W" Then

            Else
                Dim oTmp As New cTmp
                Dim oTmpR As New cTmpRepo

                oTmpR.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)

                Dim sRepRef As String = Session("repref")
                If sRepRef IsNot Nothing AndAlso sRepRef.Length > 0 Then
                    '优先检测本地
                    Dim bLocal As Boolean = True '默认是本地的，检测后可能不是本地的

                    '先根据rtId + dbState=10取
                    oTmp = oTmpR.GetOne_Local(sRepRef, thisConn.localDBKey)
                    If Not (oTmp Is Nothing) Then
                        '如果取到了，再根据版本获取属性信息
                        oTmp.RtId = sRepRef
                        ' bLocal turns False only when the local record is found and its
                        ' properties load. Otherwise the remote lookup runs.
                        If oTmpR.GetProp_Local(thisConn.localDBKey, oTmp) Then
                            bLocal = False
                        End If
                    End If

                    '本地局查询到没有，执行远程库
                    If bLocal Then
                        ' Clears any local error and reconnects without the local database key, so
                        ' the next read goes to the remote store.
                        oTmpR.ErrInfo.Reset()
                        oTmpR.Connect(thisConn.m_stateForEsCore3, "", "")
                        oTmp = oTmpR.GetOne(sRepRef, CESEnum_KeyName.KeyId, False)
                        If oTmpR.ErrNumber <> 0 Then
                            errWindow.errDebug(Me, oTmpR.ErrNumber, oTmpR.ErrDescription, True)
                            ' On a remote error, the page jumps to Finish, which skips the name
                            ' and webFillable steps.
                            GoTo Finish
                        End If
                    End If

                    msRptName = oTmp.RtName
                    ' P160614-001 加入webFillable
                    Session("webFillable") = sRepRef & "," & IIf(oTmp.Prop.WebFillable, 1, 0)

                    '不管是不是普通表，webFillable为假时候都要关闭按钮
                    If oTmp.Prop.WebFillable = False Then
                        btnAdd.Visible = False
                    End If
                End If
                oTmp = Nothing
            End If

Finish:
            ' Ensures binding never sees Nothing, whichever path led here.
            If IsNothing(msRptName) Then
                msRptName = ""
            End If

            DataBind()
        End If
    End Sub


End Class
End Namespace
