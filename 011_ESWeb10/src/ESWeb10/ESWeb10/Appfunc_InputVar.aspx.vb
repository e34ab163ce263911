' Shows the input variables of the rules selected for one book in a grid. Page_Init1 loads the
' session's book table before Page_Load, which takes the book key from the query string, reads
' that book's InputVars XML and builds a comma-wrapped list of selected rule ids. bindGrid turns
' the matching XML into rows. When parsing fails or no rows match, doCancel sends client script
' that shows the message and calls the client-side doCancel.
Imports System.Drawing

Namespace ESWeb10.ESWeb10
Public Class Appfunc_InputVar
    Inherits ESBasePage
    Dim msInputVars As String
    Dim msSelInputs As String
    Dim thisBookData As BookData
    Dim mhBookDatas As Hashtable
    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        ' Init runs before Load, so the table is ready when Page_Load looks up the book by key.
        mhBookDatas = Session.Item("bookDatas")
    End Sub
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            If Session.Item("conn") Is Nothing Then
                errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If
            ' The inner IsPostBack test is always true at this point. Keeping the key in ViewState
            ' means later postbacks can still find the book.
            If Not IsPostBack Then ViewState.Item("thisBookKey") = Request.QueryString.Item("k")
            thisBookData = mhBookDatas(ViewState.Item("thisBookKey"))
            msInputVars = thisBookData.InputVars
            If Request.QueryString.Item("sSelRules") <> "" Then
                ' The commas on both ends make the match exact by id. For example, "3,12" becomes
                ' ",3,12,", and id 1 looks for ",1,", which is not found.
                msSelInputs = "," + Request.QueryString.Item("sSelRules") + ","
            Else
                ' With an empty list no id matches, so bindGrid finds no rows and cancels.
                msSelInputs = ""
            End If
            bindGrid()
            Dim js As String = ""
            js += "ES.ActiveBook.BrowserLang = """ & Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower & """;" + vbCrLf
            innerScript(Me, js, "JavaScript", "activebook", False, 0)

        End If
    End Sub
    Public Sub bindGrid()
        Dim doc As New System.Xml.XmlDocument
        Dim root As Xml.XmlElement
        Try
            doc.LoadXml(msInputVars)
            root = doc.DocumentElement
        Catch ex As Exception
            doCancel(ex.Message)
            Exit Sub
        End Try
        Dim table As New DataTable()
        Dim column As DataColumn
        column = New DataColumn("Id")
        table.Columns.Add(column)
        column = New DataColumn("RuleName")
        table.Columns.Add(column)
        column = New DataColumn("Name")
        table.Columns.Add(column)
        column = New DataColumn("dataType")
        table.Columns.Add(column)
        column = New DataColumn("val")
        table.Columns.Add(column)
        ' Each child of the root is cast to an XmlElement and read for its id and rulename
        ' attributes.
        For Each child As Xml.XmlElement In root.ChildNodes()
            Dim IDref As String
            IDref = child.GetAttribute("id")
            If Me.msSelInputs.IndexOf("," + IDref + ",") >= 0 Then
                Dim ruleName As String = child.GetAttribute("rulename")
                ' Every child element of a selected rule becomes one row, with its name attribute,
                ' its bt attribute as the data type and its inner text as the value.
                For Each aa As Xml.XmlElement In child.ChildNodes
                    Dim row As DataRow = table.NewRow()
                    With row
                        .Item("id") = IDref
                        .Item("ruleName") = ruleName
                        .Item("name") = aa.GetAttribute("name")
                        .Item("dataType") = aa.GetAttribute("bt")
                        .Item("val") = aa.InnerText
                    End With
                    table.Rows.Add(row)
                Next

            End If
        Next
        If table.Rows.Count = 0 Then
            doCancel(mRm.GetString("S00189"))
            Exit Sub
        End If
        Me.hidRecordCount.Value = table.Rows.Count
        With Grid
            .HeaderStyle.BackColor = Color.FromName(Application("thBgColor"))
            .DataSource = table
            Try
                .DataBind()
            Catch ex As System.Web.HttpException
                'The code is in order to solve HttpException error: The file '/ESWeb07/waitting.aspx' has not been pre-compiled, and cannot be requested.
                errDebug(Me, ex.ErrorCode, ex.Message, True)
                ' After logging the HttpException, the bind is tried a second time.
                .DataBind()
            End Try
        End With

    End Sub
    Public Sub doCancel(ByVal err As String)
        err = instead(err, 2)
        Dim js As String = ""
        ' The generated VBScript shows a message box only when err is not empty, and it always
        ' calls the client-side doCancel.
        js += "if """"<>""" & err & """ then msgbox """ & err & """" + vbCrLf
        js += "call doCancel " + vbCrLf
        innerScript(Me, js, "vbscript", "doCancel", False, 1)
    End Sub
 
End Class
End Namespace
