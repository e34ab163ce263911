' Builds navigation markup for a web page from caller data. ShowTree turns a two-dimensional array
' of menu rows into a collapsible two-level HTML tree and hands the whole markup to the page's
' startup-script block. showMenuTitle writes a small colored title table straight into the
' response. Both read display settings from the page's session or application state.
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Text
Imports System

Namespace ESWeb10.ESWeb10
Public Class Menu

    ''' <summary>
    ''' arrMenu is indexed as (column, row): column 0 holds the group title, 1 the link text and 2
    ''' the link URL. Consecutive rows with the same title share one group. startnum numbers the
    ''' first group, and that number is used in its Img, item, Aux and Content ids and in its turnit
    ''' calls.
    ''' </summary>
    Sub ShowTree(ByRef myPage As Page, ByVal arrMenu As Array, ByVal startnum As Short)

        Dim menuHtml As New StringBuilder()
        Dim strLeftGifExpand As String = "../images/plus.gif"
        Dim lastOne As String = ""
        Dim strLeftGifCollapse As String = ""

        Dim intNumOfItems, cnt As Integer
        Dim intCnt As Integer

        ' This starts one below startnum because the counter is increased before each group is
        ' written. With startnum 5 and titles A, A, B, group A gets 5 and B gets 6.
        intCnt = startnum - 1
        With menuHtml
            .Append("<table width=100% height=100% border=0 cellpadding=0 cellspacing=0 id='left' >")
            .Append("<tr>")
            .Append("<td valign=top>")
            .Append("<table width='170' border='0' cellspacing='0' cellpadding='0' style='margin-left:5px;margin-top:10px'>")
            ' This is the upper bound of the row dimension; for an array with no rows it is -1, so
            ' the loop is skipped.
            intNumOfItems = UBound(arrMenu, 2)
            For cnt = 0 To intNumOfItems
                lastOne = arrMenu(0, cnt)
                ' A title that differs from the previous row's opens a new group. Because the
                ' comparison starts from an empty string, a first row with an empty title is
                ' written without a group header.
                If lastOne <> strLeftGifCollapse Then
                    intCnt = intCnt + 1
                    strLeftGifCollapse = lastOne
                    ' Closes the previous group's inner table and row before a new group starts;
                    ' the first group has nothing to close.
                    If cnt > 0 Then
                        .Append("</table></td></tr>")
                    End If
                    .Append("<tr height=18>")
                    .Append("<td width='9' background='../images/plus_bg.gif' STYLE=cursor:'pointer'; onmouseup=turnit(" & intCnt & ");>")
                    .Append("<img src=" & strLeftGifExpand & " id= Img" & intCnt & ">")
                    .Append("</td>")
                    .Append("<td id=item" & intCnt & " onmouseup=turnit(" & intCnt & "); style=cursor:'pointer'; align='left' nowrap=nowrap>")
                    .Append("<img src='../images/i03.gif' width='18' height='18' border='0' align='left'>&nbsp;&nbsp;")
                    .Append(arrMenu(0, cnt))
                    .Append("</td>")
                    .Append("</tr>")
                    .Append("<tr>")
                    ' When a group starts on the final row, its Aux cell gets no background image.
                    If cnt = intNumOfItems Then
                        .Append("<td width='9' id=Aux" & intCnt & " style='display:none'></td>")
                    Else
                        .Append("<td width='9' background='../images/plus_bg.gif' id=Aux" & intCnt & " style='display:none'></td>")
                    End If
                    .Append("<td id=Content" & intCnt & " style='display:none'>")
                    .Append(vbTab & "<table width='100%' border=0 cellpadding=0 cellspacing=0>")
                End If
                .Append("<tr height=18>")
                ' The final row uses the i04c image and every other row uses i04b.
                If cnt = intNumOfItems Then
                    .Append("<td height=16 nowrap=nowrap><img src='../images/i04c.gif' border='0' align='left'><img src='../images/i05.gif' width='17' height='17' border='0' align='left'>")
                Else
                    .Append("<td height=16 nowrap=nowrap><img src='../images/i04b.gif' border='0' align='left'><img src='../images/i05.gif' width='17' height='17' border='0' align='left'>")
                End If
                ' The URL is trimmed, and the link targets the window or frame named by the
                ' session's target value. Title, text and URL go into the markup as given.
                .Append("<a href=" & Trim(arrMenu(2, cnt)) & " target=" & myPage.Session("target") & ">" & arrMenu(1, cnt) & "</a>")
                .Append("</td>")
                .Append("</tr>")
            Next '开始遍历当前站点的功能节点
            ' After the loop cnt is one past the last row, so this closes the open group whenever
            ' any row was written. With no rows cnt stays 0.
            If cnt > 0 Then
                .Append("</table></td></tr>")
            End If
            .Append("</table>")
            .Append("</td></tr></table>")

        End With

        ' The markup is registered under a fixed key without script tags, so it is emitted as raw
        ' HTML. A second call with the same key on the same page is ignored.
        myPage.ClientScript.RegisterStartupScript(Me.GetType(), "aaa", menuHtml.ToString())

    End Sub

    ''' <summary>
    ''' Writes to the response immediately, so the table comes ahead of anything the page renders
    ''' afterwards. The application's focusColor value colors both the title text and a bar row.
    ''' </summary>
    Public Sub showMenuTitle(ByRef myPage As Page, ByVal menuTitle As String)

        With myPage
            .Response.Write("<table border=0 width=100% cellspacing=0 >")
            .Response.Write("  <tr>")
            .Response.Write("    <td width=100% height=10>&nbsp;</td>")
            .Response.Write("  </tr>")
            .Response.Write("  <tr>")
            .Response.Write("    <td width=100% ><font color=" & .Application("focusColor") & ">&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & Trim(menuTitle) & "</font></td>")
            .Response.Write("  </tr>")
            .Response.Write("  <tr>")
            .Response.Write("    <td width=100% bgcolor=#FFFFFF></td>")
            .Response.Write("  </tr>")
            .Response.Write("  <tr>")
            .Response.Write("    <td width=100% bgcolor=" & .Application("focusColor") & "></td>")
            .Response.Write("  </tr>")
            .Response.Write("  <tr>")
            .Response.Write("    <td width=100% >&nbsp; </td>")
            .Response.Write("  </tr>")
            .Response.Write("</table>")
        End With

    End Sub

End Class
End Namespace
