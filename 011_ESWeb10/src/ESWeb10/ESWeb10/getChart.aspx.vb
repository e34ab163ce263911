' Regenerates one chart image of a session-held workbook with a newly chosen chart type. Page_Load
' merges the posted cell data into mArrv and maps the requested chart file into the server's chart
' folder. It then calls updateChart, which decrypts the book's template XML, finds the matching
' chart element, rewrites its type and its series' types, and exports the image from mArrv. Both
' methods write to the shared error fields, and the reply is built once at label FN.
Imports System.Runtime
Imports System.Xml
Imports ESWeb10.ESWeb10.inc

Namespace ESWeb10.ESWeb10
    Public Class getChart
        Inherits ESBasePage

        Private mArrv As ArrayList

        Private mbHasError As Boolean = False
        Private miErrNum As Integer = 0
        Private msErrMsg As String = ""


        '用于局部更新 
        Private thisBookData As BookData
        ''' <summary>
        ''' 键值
        ''' </summary>
        ''' <remarks></remarks>
        Private thisBookKey As String
        ''' <summary>
        ''' 账簿数据
        ''' </summary>
        ''' <remarks></remarks>
        Private mhBookDatas As Hashtable

        ''' <summary>
        ''' No fallback is used here: if the session has no book table, the lookup in Page_Load
        ''' throws and is reported as -84.
        ''' </summary>
        Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
            mhBookDatas = CType(Session("bookDatas"), Hashtable)
        End Sub

        Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


            Dim sRtn As String = "{isOk:false,errNum:-51,errMsg:'error'}"
            Dim oJsRtn As New Hashtable()

            ' The session error reply is written and Response.End stops the request here, so the
            ' Try below is not reached.
            If Session("conn") Is Nothing Then
                oJsRtn.Add("isOk", False)
                oJsRtn.Add("errNum", -2)
                oJsRtn.Add("errMsg", mRm.GetString("S00272"))
                sRtn = JsonTools.toJson(oJsRtn, False)

                Response.AppendHeader("xh-id", getXHID(Request.Headers))
                Response.Write(sRtn)
                Response.Flush()
                Response.End()
                Response.Close()
            End If

            Try

                thisBookKey = Request.QueryString("k")

                thisBookData = CType(mhBookDatas(thisBookKey), BookData)

                '获取path和chartType 
                Dim sPath As String, sChartType As String
                sPath = Request.Form("p")
                sChartType = Request.Form("t")

                Dim sParams As String = Request.Form("data")
                ' mArrv is the book's value array with the posted data merged in; updateChart
                ' reads it when exporting the image.
                mArrv = inc.mainfunc.joinClnArrvToSession(sParams, Me.Page, thisBookKey, False)

                Dim datStr As String

                ' A missing form field reads as Nothing, which VB treats as equal to "", so an
                ' absent p or t also jumps to FN with -69.
                If sPath = "" Or sChartType = "" Then
                    Me.mbHasError = True
                    Me.miErrNum = -69
                    Me.msErrMsg = "未指定图表类型或路径。"
                    GoTo fn
                End If


                ' Only the part of p after its last slash is kept and placed in the chart folder,
                ' e.g. "x/chart/a.png?1" becomes <chart folder>\a.png?1, and the next step then
                ' cuts the trailing "?1".
                sPath = Server.MapPath("../chart/") & sPath.Substring(sPath.LastIndexOf("/") + 1)

                If Right(sPath, 2) = "?1" Then
                    sPath = Left(sPath, sPath.Length - 2)
                End If

                ' Integer.Parse throws on a non-numeric t, which is reported as -84; if
                ' updateChart returns False without setting an error (no charts element or no
                ' matching chart), the reply carries errNum 0 and an empty message.
                If Not updateChart(sPath, Integer.Parse(sChartType), datStr) Then
                    Me.mbHasError = True
                Else
                    Me.mbHasError = False
                End If

            Catch ex As Exception

                Me.mbHasError = True
                Me.miErrNum = -84
                Me.msErrMsg = ex.Message

            End Try

' Every path in Page_Load ends here and builds a single JSON reply from the shared error fields.
FN:

            oJsRtn.Add("isOk", Not mbHasError)
            If mbHasError Then
                oJsRtn.Add("errNum", miErrNum)
                oJsRtn.Add("errMsg", msErrMsg)
            End If

            sRtn = JsonTools.toJson(oJsRtn, False)

            Response.AppendHeader("xh-id", getXHID(Request.Headers))
            Response.Write(sRtn)
            Response.Flush()
            Response.End()
            Response.Close()


        End Sub

        ''' <summary>
        ''' Returns False without touching the error fields when the template has no charts element,
        ''' has an empty one, or has no chart whose fileName equals filePath; it returns True only
        ''' after the export succeeds.
        ''' </summary>
        Private Function updateChart(ByVal filePath As String, ByVal chartType As Integer, ByVal s As String) As Boolean

            Dim oTpXDoc As New XmlDocument

            ' The template is stored encrypted in the book data and has to be decrypted before
            ' LoadXml can parse it.
            oTpXDoc.LoadXml(PubWeb.Decrypt(thisBookData.TpXml, PubWeb.esSec_op.Tpxml))

            Dim oTpXRoot As XmlElement = oTpXDoc.DocumentElement

            ' Item(0) is Nothing when the template has no charts element, and the next line checks
            ' for that.
            Dim oChartsNode As XmlElement = CType(oTpXRoot.GetElementsByTagName("charts").Item(0), XmlElement)
            If (oChartsNode Is Nothing) Then Exit Function
            If (oChartsNode.ChildNodes.Count = 0) Then Exit Function

            ' The match is on the full mapped path, so fileName has to hold the same physical path
            ' that Page_Load built.
            Dim oChartNode As XmlElement = CType(oChartsNode.SelectSingleNode("chart[@fileName='" & filePath & "']"), XmlElement)

            If oChartNode Is Nothing Then
                Exit Function
            End If

            '没有使用26以内的图表类型，因此以下不用转换
            Dim iXLCType As Integer = EsMsChart.owCType2xlType(chartType)
            ' The chart element and every series element receive the converted type, so no series
            ' keeps its old type.
            oChartNode.SetAttribute("ChartType", iXLCType)

            For Each oSerieNode As XmlElement In oChartNode.GetElementsByTagName("series") '所有的series节点
                oSerieNode.SetAttribute("ChartType", iXLCType)
            Next


            Try

                ' Cell formats come from WebContent/sts; a template missing either node throws
                ' here and is reported as -89.
                Dim oEsFmt As ESFormat = New ESFormat(CType(oTpXRoot.SelectSingleNode("WebContent").SelectSingleNode("sts"), XmlElement))

                ' The image is rendered from the merged value array mArrv together with the
                ' formats and the modified chart node.
                EsMsChart.ExprotOneChartImage(oChartNode, mArrv, oEsFmt, oTpXRoot)

                updateChart = True

            Catch ex As Exception
                mbHasError = True
                miErrNum = -89
                msErrMsg = ex.Message
                updateChart = False   '异常退出 
            End Try


        End Function

    End Class

End Namespace
