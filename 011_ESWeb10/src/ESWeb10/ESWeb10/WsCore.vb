' Serves query results for web services as XmlDataDocument objects: to-do items, paged reports,
' one report's tables, and the templates a user may create cases from. SetConn must be called
' first, because each query creates a fresh repository and connects it with the stored connection
' state. Public methods call private workers that turn recordsets into a DataTable or DataSet and
' collect the names of date-time columns. Ds2XmlDataDocument then rewrites those columns in a
' fixed format. Repository errors become exceptions, and no rows usually gives Nothing.
Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols

Imports ESBasic
Imports ESBasic.Helpers
Imports ESCore
Imports ESDm
Imports CLDBCommon
Imports System.Xml
Imports System.Data
Imports System.Resources

Namespace ESWeb10.ESWeb10
    Friend Class WsCore
        Private oThisConn As CESTypeConnState
        Private m_oRm As ResourceManager = Global.ESWeb10.Resources.res.ResourceManager

        Public Sub SetConn(ByVal v As CESTypeConnState)
            oThisConn = v
        End Sub

        Public Function GetTodolistByLoginName(loginName As String, outerFields As String, orderBy As String) As XmlDataDocument
            If String.IsNullOrEmpty(loginName) Then
                Throw New Exception(m_oRm.GetString("S02104"))
            End If


            ' Escape makes the name fit inside the single-quoted attribute: "O'Brien" becomes
            ' "O&apos;Brien".
            Dim queryParams As String = "<Params><Param name='UserLoginName' value='" & System.Security.SecurityElement.Escape(loginName) & "'/></Params>"

            Return GetTodolist(queryParams, outerFields, orderBy)
        End Function

        Public Function GetTodolist(queryParams As String, outerFields As String, orderBy As String) As XmlDataDocument
            Dim dateFields As String = ""
            ' The worker fills dateFields through ByRef, so the XML step knows which elements hold
            ' dates.
            Dim dt As DataTable = GetTodolist(dateFields, queryParams, outerFields, orderBy)

            Return Dt2XmlDataDocument(dt, dateFields)
        End Function

        Private Function GetTodolist(ByRef dateFields As String, queryParams As String, outerFields As String, orderBy As String) As DataTable
            Dim notifyRepo As New cESDbQueryRepo()
            notifyRepo.Connect(oThisConn)

            Dim rs As IESRecordset = notifyRepo.GetToDoList(queryParams, outerFields, orderBy)

            ' The repository reports failure through ErrNumber rather than by throwing; it becomes
            ' an exception such as "(5)description".
            If notifyRepo.ErrNumber <> 0 Then
                Throw New Exception("(" & notifyRepo.ErrNumber & ")" & notifyRepo.ErrDescription)
            End If

            If rs Is Nothing Then
                Return Nothing
            End If

            ' Date fields are read from the schema before the empty check. An empty result still
            ' returns Nothing, which skips the conversion.
            dateFields = GetDateFieldsInRs(rs)

            If rs.eof Then '没有数据
                Return Nothing
            End If

            Return TransData.TransRs(rs)
        End Function

        Public Function GetReports(queryParams As String, outerFields As String, orderBy As String, perPage As Integer, page As Integer) As XmlDataDocument
            Dim dateFields As String = ""
            Dim dt As DataTable = GetReports(dateFields, queryParams, outerFields, orderBy, perPage, page)

            Return Dt2XmlDataDocument(dt, dateFields)
        End Function

        Private Function GetReports(ByRef dateFields As String, queryParams As String, outerFields As String, orderBy As String, perPage As Integer, page As Integer) As DataTable
            Dim notifyRepo As New cESDbQueryRepo()
            notifyRepo.Connect(oThisConn)

            ' perPage and page are passed through unchanged, so the repository does the paging.
            Dim rs As IESRecordset = notifyRepo.GetReports(queryParams, outerFields, orderBy, perPage, page)

            If notifyRepo.ErrNumber <> 0 Then
                Throw New Exception("(" & notifyRepo.ErrNumber & ")" & notifyRepo.ErrDescription)
            End If

            If rs Is Nothing Then
                Return Nothing
            End If

            dateFields = GetDateFieldsInRs(rs)

            If rs.eof Then '没有数据
                Return Nothing
            End If

            Return TransData.TransRs(rs)
        End Function

        Public Function GetReportData(rcId As String) As XmlDataDocument
            Dim dateFields As String = ""
            Dim ds As DataSet = GetReportData(dateFields, rcId)

            Return Ds2XmlDataDocument(ds, dateFields)
        End Function

        Private Function GetReportData(ByRef dateFields As String, rcId As String) As DataSet
            Dim notifyRepo As New cESDbQueryRepo()
            notifyRepo.Connect(oThisConn)

            Dim tableNamesForChildren As String = ""
            ' Returns the number of result tables and fills tableNamesForChildren with their
            ' comma-separated names, in the same order.
            Dim tableCount As Integer = notifyRepo.GetReportData(rcId, tableNamesForChildren)
            If notifyRepo.ErrNumber <> 0 Then
                Throw New Exception("(" & notifyRepo.ErrNumber & ")" & notifyRepo.ErrDescription)
            End If

            If tableCount = 0 Then '0表示没有正确获取到数据,负数表示设置了并发访问.
                Return Nothing
            End If

            dateFields = ""
            Dim ds As New DataSet("DataSet")

            Dim arrTableNamesForChildren As String() = tableNamesForChildren.Split(","c)
            Dim rs As IESRecordset
            Dim dateFieldsOfOneTable As String
            Dim dt As DataTable

            ' A negative count makes this loop run zero times. The empty DataSet then reaches
            ' Ds2XmlDataDocument, which gives Nothing for it.
            For i As Integer = 0 To tableCount - 1

                rs = notifyRepo.GetReportDataOfOneTable(i)

                dateFieldsOfOneTable = GetDateFieldsInRs(rs)

                If Not String.IsNullOrEmpty(dateFieldsOfOneTable) Then
                    ' Each table's comma list is appended with "|" as separator;
                    ' Ds2XmlDataDocument later treats "," and "|" alike.
                    pubfunc.f_appItemToList(dateFieldsOfOneTable, dateFields, "|", False)
                End If


                ' An empty table adds no DataTable, but its date fields are already collected; no
                ' elements will match them.
                If rs.eof Then '没有数据
                    Continue For
                End If

                dt = TransData.TransRs(rs)
                ' Table i takes the i-th name, which becomes the element name of its rows in the
                ' XML.
                dt.TableName = arrTableNamesForChildren(i)
                ds.Tables.Add(dt)
            Next

            Return ds
        End Function

        'xmlDoc中的日期字段保存的格式是本地格式，所以要转换为yyyy-MM-dd HH:mm:ss格式，
        'EJS解析时才能正确解析
        Private Function Ds2XmlDataDocument(ds As DataSet, dateFields As String) As XmlDataDocument
            Dim xmlDoc As XmlDataDocument = Nothing
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                xmlDoc = New XmlDataDocument(ds)

                If Not String.IsNullOrEmpty(dateFields) Then '处理日期型字段，保存到XmlDataDocument中，以yyyy-MM-dd HH:mm:ss格式保存
                    ' Builds an XPath union over all descendants: "A,B|C" becomes
                    ' ".//A|.//B|.//C".
                    Dim xpath As String = dateFields.Replace(",", "|")
                    xpath = xpath.Replace("|", "|.//")
                    xpath = ".//" + xpath

                    Dim root As XmlNode = xmlDoc.DocumentElement
                    Dim nodes As XmlNodeList = root.SelectNodes(xpath)
                    ds.EnforceConstraints = False '设置之后才可以修改xmlDoc中的值到DateTime，否则因为约束出错，比如：DateTime ""
                    For Each node As XmlNode In nodes
                        ' Convert.ToDateTime parses with the current thread culture; the value is
                        ' written back in a culture-independent 24-hour form.
                        node.InnerText = Convert.ToDateTime(node.InnerText.ToString()).ToString("yyyy-MM-dd HH:mm:ss")
                    Next
                End If
            End If
            Return xmlDoc
        End Function

        Private Function Dt2XmlDataDocument(dt As DataTable, Optional dateFields As String = "") As XmlDataDocument
            If dt Is Nothing Then
                Return Nothing
            End If

            ' Wrapping the table in a DataSet named "DataSet" makes <DataSet> the XML root
            ' element.
            Dim ds As New DataSet("DataSet")
            ds.Tables.Add(dt)

            Return Ds2XmlDataDocument(ds, dateFields)
        End Function

        Private Function GetDateFieldsInRs(rs As IESRecordset) As String
            Dim dateFields As String = ""
            For i As Integer = 0 To rs.fieldCount - 1
                ' Names are joined with commas; a recordset with no date-time columns gives an
                ' empty string.
                If rs.fieldType(i) = ESDataTypes.ESDatetime Then
                    pubfunc.f_appItemToList(rs.fieldName(i), dateFields, ",", True)
                End If
            Next

            Return dateFields
        End Function

        Public Function GetCanNewCaseTmplist(loginName As String) As XmlDataDocument
            ' No date fields are passed, so no date rewriting happens for template lists.
            Dim dt As DataTable = GetTmplist_(loginName, "C")

            Return Dt2XmlDataDocument(dt)
        End Function

        Private Function GetTmplist_(loginName As String, authType As String) As DataTable
            ' authType is upper-cased before validation, so "c" passes the check against R, C, U
            ' and D.
            authType = authType.ToUpper()

            If String.IsNullOrEmpty(loginName) Then
                Throw New Exception(m_oRm.GetString("S02104"))
            End If

            If String.IsNullOrEmpty(authType) Then
                Throw New Exception(m_oRm.GetString("S5810"))
            End If

            If Not Pubfunc.f_itemExists(authType, "R,C,U,D", ",") Then
                Throw New Exception(m_oRm.GetString("S5811"))
            End If

            Dim userRepo As New ESUserRepo()
            userRepo.Connect(oThisConn)

            Dim theUser As ESUser = userRepo.GetOne(loginName, CESEnum_KeyName.loginName, Nothing)
            If userRepo.ErrNumber <> 0 Then
                Throw New Exception("(" & userRepo.ErrNumber & ")" & userRepo.ErrDescription)
            End If

            Dim userId As Integer = theUser.Id

            Dim tmpRepo As New cTmpRepo()
            tmpRepo.Connect(oThisConn)
            ' Exactly one of the four flags is True; for "C" the call receives False, True, False,
            ' False.
            Dim allTmps As cTmps = tmpRepo.GetAllByUserAuth(userId, authType = "R", authType = "C", authType = "U", authType = "D")
            If tmpRepo.ErrNumber <> 0 Then
                Throw New Exception("(" & tmpRepo.ErrNumber & ")" & tmpRepo.ErrDescription)
            End If

            ' A user with no matching templates gives Nothing rather than an empty table.
            If allTmps Is Nothing OrElse allTmps.Count = 0 Then
                Return Nothing
            End If

            ' The columns have no type set, so they default to String; their order matches the
            ' indexes 0 to 2 used below.
            Dim dt As New DataTable()

            Dim column As DataColumn
            column = New DataColumn()
            column.ColumnName = "RtName"
            dt.Columns.Add(column)

            column = New DataColumn()
            column.ColumnName = "ClassName"
            dt.Columns.Add(column)

            column = New DataColumn()
            column.ColumnName = "ClassFullName"
            dt.Columns.Add(column)

            Dim newRow As DataRow
            Dim tmp As cTmp
            For i As Integer = 0 To allTmps.Count - 1
                tmp = allTmps.Item(i)
                newRow = dt.NewRow()
                newRow(0) = tmp.Name
                newRow(1) = tmp.ClassName
                newRow(2) = tmp.ClassFullName

                dt.Rows.Add(newRow)
            Next

            Return dt

        End Function
    End Class
End Namespace
