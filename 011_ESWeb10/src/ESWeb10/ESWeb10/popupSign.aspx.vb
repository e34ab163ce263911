' Shows a popup that lists the logged-in user's stored signatures and hands them to the page as an
' escaped JSON string in msValue. Page_Init1 loads the session's book table, and Page_Load picks
' the book named by the "k" query value and wraps it in a BaseBook. It then reads the cell
' coordinates, the sign-pad setting of the field given by "id", and the user's signatures.
' Failures are reported through errWindow.errDebug.
Imports ESBasic
Imports ESBasic.Helpers
Imports System.Web.Script.Serialization
Imports ESCal.Define
Imports ES.Data.Models
Imports GardaLia.GardaLia.inc

Namespace ESWeb10.ESWeb10
Public Class popupSign
    Inherits ESBasePage

    Private thisBookData As BookData
    Private mhBookDatas As System.Collections.Hashtable
    Private moArrv As System.Collections.ArrayList

#Region " Web 窗体设计器生成的代码 "

    Protected msRtfId As String = ""
    Protected msValue As String = ""
    Protected mbUseSignPad As Boolean = False
    Protected msKK As String = ""
    Protected msCell As String = ""

    ''' <summary>
    ''' Runs before Page_Load, so the book table is in place when Page_Load indexes it by the "k"
    ''' key.
    ''' </summary>
    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        mhBookDatas = DirectCast(Session("bookDatas"), System.Collections.Hashtable)
    End Sub

#End Region
    Dim m_iRetKeyOrVal As Integer = 0
    Dim m_bIncludeDescendant As Boolean
    Dim m_sSplitChar As String
    Dim m_oBaseBook As BaseBook
    Dim t As Long, r As Long, c As Long
    Private isAddReport As Boolean = True

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load, Me.Load
        If Not mRm Is Nothing Then
            Page.DataBind()
        End If
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Exit Sub
        End If
        Try
            ViewState("thisBookKey") = Request.QueryString("k")
            msKK = ViewState("thisBookKey")
            Me.thisBookData = mhBookDatas.Item(msKK)
            m_oBaseBook = New BaseBook(thisConn, thisBookData, False, Nothing, False)
            If isAddReport Then
                Try
                    moArrv = joinClnArrvToSession(Request.QueryString("data"), Page, ViewState("thisBookKey"), True)
                Catch ex As Exception

                End Try
            End If

            Dim sUserId As String
            sUserId = thisConn.m_stateForEsCore3.loginInfo.userId
            Me.msRtfId = Request.QueryString("id")

            t = CLng(Request.QueryString("t"))
            r = CLng(Request.QueryString("r"))
            c = CLng(Request.QueryString("c"))
            ' msCell joins table, row and column with "|", so t=1, r=2, c=3 gives "1|2|3".
            Me.msCell = t & "|" & r & "|" & c

            Dim nTid As Integer

            m_oBaseBook.GetRttId(msRtfId, nTid)

            ' nTid, passed to GetRttId, addresses the table as "T" & nTid and the field as "F" &
            ' msRtfId; only the first standard-list entry's sign setting is read.
            mbUseSignPad = m_oBaseBook.EsTables.Item("T" & nTid).Fields.Item("F" & msRtfId).FldStdList(0).FldSign.UseSignPad

            Dim repo As New ESSignatureRepo()
            Dim signs As New ESSignatures()
            repo.Connect(thisConn.m_stateForEsCore3, "", "")
            signs = repo.GetUserSign(CInt(sUserId))

            Dim s As sign
            Dim list As New System.Collections.ArrayList()
            For Each sign As ESSignature In signs
                s = New sign
                s.SignId = sign.SignId
                s.SignDesc = sign.SignDesc
                s.SignName = sign.SignatureName
                s.SignPath = sign.SignatureFilePath
                ' The URL is built from the signature name under ../chart/, while
                ' SignatureFilePath is kept separately in SignPath.
                s.SignUrl = "../chart/" & sign.SignatureName
                list.Add(s)
            Next

            Dim jss As New JavaScriptSerializer()

            ' Each double quote gets a backslash in front, then runs of four backslashes collapse
            ' to two and every remaining pair of backslashes is doubled.
            msValue = jss.Serialize(list).Replace("""", "\""").Replace("\\\\", "\\").Replace("\\", "\\\\")
        Catch ex As System.Runtime.InteropServices.COMException
            errWindow.errDebug(Me, ex.ErrorCode, ex.TargetSite.DeclaringType.FullName & "." & ex.TargetSite.Name & ": " & ex.Message, True)
        Catch ex As Exception
            errWindow.errDebug(Me, -172, ex.Message, True)
        End Try

    End Sub

End Class
''' <summary>
''' JavaScriptSerializer in Page_Load writes these public fields as the JSON property names.
''' </summary>
Public Class sign
    Public SignId As Integer
    Public SignDesc As String
    Public SignName As String
    Public SignUrl As String
    Public SignPath As String
End Class
End Namespace
