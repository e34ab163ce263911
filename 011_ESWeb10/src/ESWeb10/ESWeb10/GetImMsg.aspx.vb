' Long-polls the session for pending messages and returns them as JSON. Once the session is
' confirmed alive, it sleeps in one-second steps and checks Session("DicMsg") until a message
' dictionary appears or the client's wait limit runs out. A found dictionary is serialized and
' cleared from the session under a shared lock.
Namespace ESWeb10.ESWeb10
Public Class GetImMsg
    Inherits ESBasePage

    
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim h As New Hashtable
        Dim jsonString As String
        jsonString = "{isOk:false,errNum:-2,errMsg:'error'}"
        ' An expired session ends the response here with error -2, so the polling below never
        ' runs.
        If Session("conn") Is Nothing Then '会话已失效

            h.Add("isOk", False)
            h.Add("errNum", -2)
            h.Add("errMsg", mRm.GetString("S00272"))

            jsonString = JsonTools.toJson(h, False)

          
            Response.Write(jsonString)
            Response.Flush()
            Response.End()
            Response.Close()
        End If
        '------------------------------
        Try
            Dim Dictmsg As Dictionary(Of String, String) = Nothing
            Dim times As Integer = 0
            Dim sleeptime As Integer = Request.Form("maxWaitTime")
            While True
                System.Threading.Thread.Sleep(1000)
                times = times + 1

                ' The limit is checked after each sleep. With maxWaitTime 5, the session is read
                ' at counts 1 to 4 and the loop exits after about five seconds. A value of 1 or
                ' less sleeps once and never reads the session.
                If (sleeptime > times) Then   '不断检测，除非超时            
                    Dictmsg = Session("DicMsg")
                    If Dictmsg IsNot Nothing Then
                        Exit While
                    End If
                Else
                    Exit While
                End If
            End While
            If Dictmsg IsNot Nothing Then
                Dim jss As New System.Web.Script.Serialization.JavaScriptSerializer()
                ' Serializing and clearing happen inside one lock on m_oDicMsgLock, so other code
                ' that locks the same object cannot change the entry between them; "data" holds
                ' the dictionary as a JSON string.
                SyncLock Appfunc_currentMsg.m_oDicMsgLock
                    h.Add("data", jss.Serialize(Dictmsg))
                    Session("DicMsg") = Nothing
                End SyncLock
            End If
        Catch ex As Exception
            h.Add("isOk", False)
            h.Add("errNum", -2)
            h.Add("errMsg", ex.Message)

            jsonString = JsonTools.toJson(h, False)

            Response.Write(jsonString)
            Response.Flush()
            Response.End()
            Response.Close()
        End Try

        '------------------------------
        h.Add("isOk", True)

        ' A timeout also reaches here, giving isOk true with no data key.
        jsonString = JsonTools.toJson(h, False)

        Response.Write(jsonString)
        Response.Flush()
        Response.End()
        Response.Close()

    End Sub

End Class
End Namespace
