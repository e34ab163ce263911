Imports System.Data.SqlClient
Imports System.Text
Imports System.Math

Imports System.IO.Compression

Imports System.Collections

Imports ESCal10
Imports ESCal10.CalDef
Imports ESCal10.CalFactory
Imports ESCore10

Imports ESCore10CA
Imports ESCore10CA.BssbtApply
Imports ESDm10
Imports ESDm10.ETL
Imports System.Web
Imports ESWeb10.ESWeb10.inc

Namespace ESWeb10.ESWeb10
Public Partial Class afterPrint
    Inherits ESBasePage

    Private mbHasError As Boolean = False
    Private miErrNum As Integer = -1
    Private msErrMsg As String = "error"

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then

            Dim sData As String = "{isOk:false,errNum:-22,errMsg:'error'}"

            Dim ht As New Hashtable()
            If Session("conn") Is Nothing Then

                mbHasError = True
                miErrNum = 60 '连接已失效，请重新登录系统
                msErrMsg = mRm.GetString("S00272")


            Else
                Try

                    Dim rcId As String = Request.QueryString("rcId")

                    Dim ecr As New cRepCaseRepo()
                    ecr.Connect(thisConn.m_stateForEsCore3, "", "")

                    ecr.setPrintTime(rcId)

                Catch ex As Exception
                    mbHasError = True
                    miErrNum = -34
                    msErrMsg = ex.Message
                End Try

            End If

            ht.Add("isOk", Not (mbHasError))
            If mbHasError Then ht.Add("errNum", miErrNum)
            If mbHasError Then ht.Add("errMsg", msErrMsg)

            sData = JsonTools.toJson(ht, False)

            Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
            Response.Write(sData)
            Response.Flush()
            Response.End()
            Response.Close()
        End If
    End Sub


End Class
End Namespace
