' Builds paged SQL for the accessor. getPageData splits the final query into select list, FROM
' part and ORDER BY, then counts all rows with a wrapping count query. It then builds a query that
' returns only the requested page, using TOP alone for the first and last pages and a #Qry
' temporary table with an identity row number for other pages. The TOP, #temp table and identity
' syntax are SQL Server forms. rowCount receives the total row count rather than the page size.
Imports System.Windows.Forms
Imports CLDBCommon

Friend Class showPageData

    Friend Shared Function GetOrderBy(ByVal orderby As String, ByVal sortMode As SortOrder) As String
        Dim s As String
        ' Any mode other than Ascending, including None, gives Desc; for example "NAME" with
        ' Ascending becomes "NAME Asc".
        s = orderby
        If sortMode = SortOrder.Ascending Then
            s &= " Asc"
        Else
            s &= " Desc"
        End If
        Return s
    End Function

    Friend Shared Function getPageData(ByVal finalSql As String, ByVal params As CLDBCommon.cESParams, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef rowCount As Integer, ByRef oDba As IDBAccessor) As CLDBCommon.IESRecordset
        Dim hadHasDistinct As Boolean
        Dim sql As String = ""
        Dim sql1 As String
        Dim i As Integer
        Dim totalCount As Integer
        Dim params1 As CLDBCommon.cESParams
        Dim pos As Integer
        Dim fields As String
        Dim fieldsDesc As String
        Dim table As String
        Dim fromPart As String
        Dim nowRpp As Integer
        Dim pageCount As Integer
        Dim sqlRev As String = ""
        Dim arr1 As String()
        Dim arr2 As String()
        Dim toBottomTop As Boolean

        fieldsDesc = ""

        params1 = params
        '-----------  无分页 -----------
        If pageSize = 0 Then
            ' With pageSize 0 the query runs unchanged, and rowCount comes from the rows returned.
            sql = finalSql
        Else
            '-----------获取排序信息及基本sql-----------
            pos = UCase(finalSql).IndexOf(" ORDER BY ")
            ' The search runs on an upper-cased copy so any case of ORDER BY matches, and only the
            ' first occurrence splits the query.
            If pos > 0 Then
                table = finalSql.Substring(0, pos)
                fieldsDesc = finalSql.Substring(pos + Len(" ORDER BY "))
            Else
                table = finalSql
            End If

            '修改默认排序为 Asc
            '-----包含排序信息-----
            If fieldsDesc <> "" Then
                ' The sort list is rewritten with an <Asc> or <Desc> marker after each field, so
                ' directions can later be emitted as written or flipped.
                arr1 = Split(fieldsDesc, ",")
                fieldsDesc = ""
                For i = 0 To UBound(arr1)
                    arr2 = Split(Trim(arr1(i)), " ")
                    PubFunc.AppItemToList(arr2(0), fieldsDesc, ",", False)
                    ' Only a two-word item carries an explicit direction: a word containing DESC
                    ' gives <Desc>, and anything else, including a bare field, gives <Asc>.
                    If UBound(arr2) = 1 Then
                        If UCase(arr2(1)).IndexOf("DESC") > -1 Then
                            PubFunc.AppItemToList("<Desc>", fieldsDesc, " ", False)
                        Else
                            PubFunc.AppItemToList("<Asc>", fieldsDesc, " ", False)
                        End If
                    Else
                        '默认为 Asc
                        PubFunc.AppItemToList("<Asc>", fieldsDesc, " ", False)
                    End If
                Next i
            End If

            '-----获取基本sql-----
            pos = UCase(table).IndexOf(" FROM ")
            ' fields keeps everything before the first " FROM " and fromPart keeps the rest.
            fields = table.Substring(0, pos)
            fromPart = table.Substring(pos)

            pos = UCase(fields).IndexOf("DISTINCT")
            ' hadHasDistinct is set only when DISTINCT appears after the start of the select part.
            hadHasDistinct = (pos > 0)
            ' The count wraps the query without its ORDER BY as derived table __tt and uses the
            ' caller's parameters.
            sql1 = "SELECT count(1) from ( " & table & " ) as __tt"

            Dim rs As CLDBCommon.IESRecordset
            rs = oDba.CommitQuery(sql1, params1, Nothing, False, False, True, False)
            totalCount = rs.fieldsInt(0, 0)

            '总记录数
            If totalCount <= pageSize Then
                '包括记录集<=pageSize
                '-----第一页 0到pageSize-1，最后一页，未满一列-----
                pageIndex = 1
                ' When every row fits on one page, the original query runs with its normalised
                ' sort and pageIndex is forced to 1.
                sql = table
                If fieldsDesc <> "" Then
                    fieldsDesc = fieldsDesc.Replace("<Asc>", " Asc")     '默认为asc
                    fieldsDesc = fieldsDesc.Replace("<Desc>", " Desc")
                    sql = sql & " ORDER BY " & fieldsDesc
                End If
            Else
                Dim s1 As String
                s1 = ""
                If hadHasDistinct Then
                    ' The 8 characters of DISTINCT, or the 7 of "SELECT ", are cut off so a
                    ' <rowNum> placeholder can later take the TOP clause.
                    fields = fields.Substring(pos + 8)
                    fields = "SELECT DISTINCT <rowNum> " & fields
                Else
                    fields = fields.Substring(7)
                    s1 = fields
                    fields = "SELECT <rowNum> " & fields
                End If
                ' Drops the 6 characters of " FROM " and adds them back in a fixed case.
                fromPart = fromPart.Substring(6)
                fromPart = " FROM " & fromPart

                sql = fields & fromPart
                '-----1)-----
                If pageIndex = 1 Then
                    ' Page 1 simply takes the first pageSize rows in the requested order.
                    sql = sql.Replace("<rowNum>", "TOP " + CStr(pageSize))
                    If fieldsDesc <> "" Then
                        fieldsDesc = fieldsDesc.Replace("<Asc>", " Asc")     '默认为asc
                        fieldsDesc = fieldsDesc.Replace("<Desc>", " Desc")
                        sql = sql & " ORDER BY " & fieldsDesc
                    End If
                Else
                    ' Example: 45 rows with pageSize 10 give 5 pages, and any pageIndex above 5
                    ' becomes 5.
                    pageCount = CInt(Math.Ceiling(totalCount / pageSize))

                    '不能大于总页面数 
                    If pageIndex > pageCount Then
                        pageIndex = pageCount
                    End If

                    ' sqlRev is the same sort with every direction flipped, used to read rows from
                    ' the end.
                    If fieldsDesc <> "" Then
                        '---求倒序
                        sqlRev = fieldsDesc.Replace("<Asc>", " Desc")
                        sqlRev = sqlRev.Replace("<Desc>", " Asc")
                        fieldsDesc = fieldsDesc.Replace("<Asc>", " Asc")
                        fieldsDesc = fieldsDesc.Replace("<Desc>", " Desc")
                    End If

                    ' The last page of a sorted query takes its remaining rows in reverse order,
                    ' then re-sorts them forward in an outer select. Example: 45 rows, size 10,
                    ' page 5 gives nowRpp = 45 - 40 = 5, the final five rows.
                    If pageIndex = pageCount And fieldsDesc <> "" Then
                        '------从最低层不用倒序----
                        nowRpp = totalCount - (pageCount - 1) * pageSize
                        ' The TOP count replaces the <rowNum> placeholder set up above.
                        sql = sql.Replace("<rowNum>", "TOP " & nowRpp)
                        If Not (sqlRev = "") Then
                            sql = sql & " ORDER BY " & sqlRev
                        End If
                        sql = "select * from (" & sql & ") a"
                        If fieldsDesc <> "" Then
                            sql = sql & " ORDER BY " & fieldsDesc
                        End If
                    Else
                        '------从最底层倒序----
                        nowRpp = pageIndex * pageSize
                        ' nowRpp first counts the rows of pages 1 to pageIndex, capped at
                        ' totalCount.
                        If nowRpp > totalCount Then
                            nowRpp = totalCount
                        End If

                        ' Pages past the middle of a sorted query read from the end. Example: 45
                        ' rows, size 10, page 4: 4 > ceil(5/2) = 3, so nowRpp becomes 45 - 40 + 10
                        ' = 15, and TOP 15 in reverse order fetches rows 31 to 45.
                        If (pageIndex > Math.Ceiling(pageCount / 2)) And fieldsDesc <> "" Then
                            '从后边搜
                            nowRpp = totalCount - nowRpp + pageSize
                            toBottomTop = True
                        End If

                        sql = sql.Replace("<rowNum>", "TOP " & nowRpp & " ")
                        If fieldsDesc <> "" Then
                            sql = sql & " ORDER BY " & CStr(IIf(toBottomTop, sqlRev, fieldsDesc))
                        End If

                        Dim nError As Integer?
                        ' Drops any #Qry left in the session, because SELECT INTO fails when the
                        ' table already exists.
                        Call oDba.ExecSql("if object_id('tempdb..#Qry') is not null drop table #Qry", New cESParams(), Nothing, True, nError)
                        ' Copies the fetched rows into #Qry, numbering them in _rowNum.
                        sql = "select identity(int,1,1) as _rowNum,a.* into #Qry from (" + sql + ") a"
                        Call oDba.ExecSql(sql, params1, Nothing, True, nError)
                        ' The outer query has no placeholders, so it gets an empty parameter set.
                        params1 = New cESParams()

                        '-----------取出所需的数量      （外层sql）----
                        If Not toBottomTop And nowRpp = totalCount Then
                            ' When the forward count hit totalCount, the page starts at (pageCount
                            ' - 1) * pageSize + 1. Otherwise it starts pageSize - 1 rows before
                            ' nowRpp: page 3 of 45 rows gives 30 - 10 + 1 = 21, and the reversed
                            ' page 4 example gives 15 - 10 + 1 = 6.
                            nowRpp = (pageCount - 1) * pageSize + 1
                        Else
                            nowRpp = nowRpp - pageSize + 1
                        End If

                        sql = "select * from #Qry where _rowNum >= " & nowRpp
                        If toBottomTop Then
                            ' Reversed numbering is turned back to forward order: _rowNum 15 down
                            ' to 6 corresponds to rows 31 to 40.
                            sql &= " ORDER BY _rowNum Desc"
                        End If
                    End If
                End If
            End If

        End If

        Dim rs2 As IESRecordset
        ' params1 is still the caller's set unless the temporary-table path replaced it.
        rs2 = oDba.CommitQuery(sql, params1, Nothing, False, Nothing, False, False)
        ' totalCount stays 0 when no paging happened or the query matched nothing, so rowCount
        ' then falls back to the rows actually returned.
        If totalCount = 0 Then
            rowCount = rs2.rowCount
        Else
            rowCount = totalCount
        End If

        Return rs2
    End Function

End Class
