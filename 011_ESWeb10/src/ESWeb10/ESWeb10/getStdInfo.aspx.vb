' Finds which standard applies to one cell during dynamic data entry and returns its name, display
' style and mia value as JSON. The cell's book is rebuilt from the session book data keyed by the
' k query value, and the posted column values are merged in. Rules fills in report variables for
' that single cell, and a cRuleAgent then evaluates the field's condition spec. The first value of
' the result is taken as the standard id, and the field is given that standard's info before the
' reply is built.
Imports System.Text
Imports ES_DocHelperC
Imports ESCal
Imports ESCore
Imports ESCore3
Imports EsBarcode
Imports ESBasemgr
Imports CLDBCommon
Imports ESBasePrint
Imports System.Web.UI

Namespace ESWeb10.ESWeb10
''' <summary>
''' 动态数据录入时单元格获取规范信息
''' </summary>
Public Class getStdInfo
    Inherits ESBasePage


    Dim thisBookKey As String
    Dim fid As String
    Dim moBaseBook As BaseBook

    ''' <summary>
    ''' Filled in Page_Init from the bookDatas session entry, so it is ready before Page_Load looks
    ''' up the book by key.
    ''' </summary>
    Private mhBookDatas As Hashtable
    Private Const ExceptionErrNo As Integer = -2

    Private Sub Page_Init1(sender As Object, e As EventArgs) Handles Me.Init
        mhBookDatas = Session("bookDatas")
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim bHasErr As Boolean = False
        Dim errNum As Integer = -1
        Dim iStdTp As Integer = -1
        Dim errDesc As String = "error"
        Dim hshRtn As New Hashtable
        Dim retVal As String = "{isOk:false,errNum:" & ExceptionErrNo.ToString & ",errMsg:'error'}"

        If Session("conn") Is Nothing Then
            hshRtn.Add("isOk", False)
            hshRtn.Add("errNum", ExceptionErrNo)
            hshRtn.Add("errMsg", mRm.GetString("S00272"))
            retVal = JsonTools.toJson(hshRtn)
            Response.AppendHeader("xh-id", inc.mainfunc.getXHID(Me.Request.Headers))
            Response.Write(retVal)
            Response.Flush()
            Response.End()
            Response.Close()
        End If
        Try
            thisBookKey = Request.QueryString("k")
            fid = Request.Form("fid")

            '_1=650_2=120&nLastFldId=345&data=_1=130
            Dim sClnV As String = Request.Form("data")

            Dim iTable As Integer = CInt(Request.Form("t"))
            Dim iRow As Integer = CInt(Request.Form("r"))
            Dim iColumn As Integer = CInt(Request.Form("c"))

            ' The book state comes from the session by the k key. joinClnArrvToSession merges the
            ' posted data string into it, so the rules see the values just entered.
            moBaseBook = New BaseBook(thisConn, mhBookDatas(thisBookKey))
            moBaseBook.moArrV = inc.mainfunc.joinClnArrvToSession(sClnV, Page, Me.thisBookKey)

            Dim fld As xlField = moBaseBook.Tables.GetFld(fid)
            Dim tabl As xlTable = fld.Parent
            Dim oRuleAgent As New cRuleAgent
            oRuleAgent.Connect(thisConn.m_stateForEsCore3, , thisConn.localDBKey)
            oRuleAgent.InitForApp(moBaseBook.BookProp.RtId, thisConn.m_stateForEsCore3.loginInfo.userId, moBaseBook.BookProp.RcId, moBaseBook.BookProp.kk, moBaseBook.BookProp.wftName)

            Dim sCond As String = fld.opCondSpec
            Dim rules As New Rules(moBaseBook)
            Dim sTpCodeSQL As String = oRuleAgent.getRepVar(sCond)
            ' The lookup is treated as the current row unless the table's style is esTbSvInRow.
            Dim bIsThisRow As Boolean = tabl.Style <> CESEnum_TabStyle.esTbSvInRow
            Dim rng As New xlRng
            ' A one-cell range, so report variables are resolved for exactly the requested table,
            ' row and column.
            rng.setRng(iRow, iColumn, iRow, iColumn, iTable)
            rules.Rule_GetRepVar(sTpCodeSQL, tabl.tabId, bIsThisRow, rng, True)
            Dim rs = oRuleAgent.ApplySimple(sCond)
            If oRuleAgent.ErrNumber <> 0 Then
                bHasErr = True
                errNum = oRuleAgent.ErrNumber
                errDesc = oRuleAgent.ErrDescription
            Else
                Dim stdId As Integer
                ' An empty result means no standard applies, which leads to the blank name, style
                ' and mia below.
                If (rs.rowCount = 0) Then
                    stdId = 0
                Else
                    stdId = rs.fields(0, 0)
                End If
                Dim stdName As String = ""
                Dim stdType As Integer = 0
                Dim stdMIA As Integer = 0
                If Not stdId = 0 Then
                    EsWebCore.SetFldStdInfoOnDynamic(fld, stdId.ToString, CESEnum_StdType.Std)
                    ' Name, mia and style are reported only when setting the standard gave the
                    ' field a name; otherwise the empty and zero defaults stay.
                    If Not fld.stdName = "" Then
                        stdMIA = fld.StdMia
                        stdName = fld.stdName
                        stdType = ExcelView.stdType2TdStyle(fld.StdType)
                    End If
                End If
                ' The field id travels with the name, so field F12 with no standard yields sn
                ' ",F12" and s and mia of 0.
                hshRtn.Add("sn", stdName & "," & fid)
                hshRtn.Add("s", stdType)
                hshRtn.Add("mia", stdMIA)
            End If
            hshRtn.Add("isOk", Not bHasErr)
            If bHasErr Then
                hshRtn.Add("errNum", errNum)
                ' Rule agent errors do not throw. They set bHasErr, so the reply carries isOk
                ' false with the agent's own number and text.
                hshRtn.Add("errMsg", "获取动态数据规范出错：<br/>" & errDesc)
            End If
            retVal = JsonTools.toJson(hshRtn)
        Catch ex As Exception
            retVal = "{isOk:false,errNum:" & ExceptionErrNo.ToString & ",errMsg:""" & "获取动态数据规范出错：<br/>" & JsonTools.toJSON_execTranslate(ex.Message) & """}"
        Finally
            Response.AppendHeader("xh-id", inc.mainfunc.getXHID(Me.Request.Headers))
            Response.Write(retVal)
            Response.Flush()
            Response.End()
            Response.Close()
        End Try

    End Sub


End Class
End Namespace
