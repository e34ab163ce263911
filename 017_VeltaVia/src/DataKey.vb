' Turns tree-node keys into what the data views need. NodeIcon maps a node type to an icon key.
' GetParentNodeKey reads the last key segment into the state's real type and id, then builds a
' ParentFilter XML from the earlier segments; it uses GetTime to turn a year or year-month text
' into a date range. GetDataKey reads the type and id after the first separator, then loads stored
' filters from the repository by the number in the prefix. Option Compare Text makes the InStr
' calls without an explicit CompareMethod case-insensitive too.
Option Compare Text

Public Class DataKey
    ''' <summary>
    ''' Returns the image key for a node type. All five notice types share the Notice icon, View
    ''' gives lower-case "view", and any type not listed falls back to Record.
    ''' </summary>
    Friend Shared Function NodeIcon(ByVal tp As CESEnum_DataTvType) As String
        Select Case tp
            Case CESEnum_DataTvType.TodoRoot
                NodeIcon = "TodoRoot"
            Case CESEnum_DataTvType.Todo
                NodeIcon = "Todo"
            Case CESEnum_DataTvType.DoneRoot
                NodeIcon = "DoneRoot"
            Case CESEnum_DataTvType.Done
                NodeIcon = "Done"
            Case CESEnum_DataTvType.Hanging
                NodeIcon = "Hanging"
            Case CESEnum_DataTvType.Folder
                NodeIcon = "Folder"
            Case CESEnum_DataTvType.TmpRW
                NodeIcon = "TmpRW"
            Case CESEnum_DataTvType.TmpRWC
                NodeIcon = "TmpRWC"
            Case CESEnum_DataTvType.TmpRO
                NodeIcon = "TmpRO"
            Case CESEnum_DataTvType.TmpWO
                NodeIcon = "TmpWO"
            Case CESEnum_DataTvType.Qry
                NodeIcon = "Qry"
            Case CESEnum_DataTvType.View
                NodeIcon = "view"
            Case CESEnum_DataTvType.RecentUse
                NodeIcon = "RecentUse"
            Case CESEnum_DataTvType.Navagition
                NodeIcon = "Navagition"
            Case CESEnum_DataTvType.NoticeRoot, CESEnum_DataTvType.Notice, CESEnum_DataTvType.TmpNotice, CESEnum_DataTvType.ValidNotice, CESEnum_DataTvType.ExpiredNotice
                NodeIcon = "Notice"
            Case CESEnum_DataTvType.Tmp
                NodeIcon = "Tmp"
            Case CESEnum_DataTvType.TmpWord
                NodeIcon = "TmpWord"
            Case CESEnum_DataTvType.DashBoard
                NodeIcon = "DashBoard"
            Case Else
                NodeIcon = "Record"
        End Select
    End Function

    '获取父键的键值
    Friend Shared Sub GetParentNodeKey(ByVal key As String, ByVal tp As CESEnum_DataTvType, ByRef state As dataStateSet)
        ' S receives the id half of each SplitNodeKey call and is reused by every later split.
        Dim S As String = String.Empty

        ' nIndex is the position of the last separator, so rk is the final segment, the node
        ' itself. With no separator nIndex is 0 and rk is the whole key.
        Dim nIndex = InStrRev(key, NodeKey.spk,, CompareMethod.Text)
        Dim atp As CESEnum_DataTvType = tp
        Dim rk As String = Right(key, Len(key) - nIndex)
        Dim rtp As CESEnum_DataTvType

        TvNodeKey.SplitNodeKey(rk, rtp, S)
        state.RealType = rtp
        state.RtId = S

        Dim xmlDoc As New System.Xml.XmlDocument
        Dim xmlFilter As System.Xml.XmlElement = xmlDoc.CreateElement("ParentFilter")

        Dim nkParent As String = ""

        '一个folder的下面一定是一个data，查找子节点时，一定是以data为结束查找点
        Dim ps As String = Left(key, nIndex - 1)
        ' For a data folder, the segment before the last holds types joined by | and ids joined by
        ' , with @ between the two lists. The i-th type is paired with the i-th id, so types A|B
        ' with ids 1,2 give the conditions A=1 and B=2.
        If atp = CESEnum_DataTvType.DataFolder Then
            '将key转换为实体类型
            TvNodeKey.SplitNodeKey(ps, rtp, S)

            '获取父节点的typeId
            nIndex = InStr(1, S, "@", CompareMethod.Text)

            Dim ptp As String = Mid(S, 1, nIndex - 1)
            Dim pid As String = Mid(S, nIndex + 1)

            Dim tps() As String = Split(ptp, "|", , CompareMethod.Text)
            Dim pids() As String = Split(pid, ",", , CompareMethod.Text)

            ' The loop count comes from the type list, so the id list must have at least as many
            ' entries.
            Dim n As Integer = UBound(tps) + 1
            Dim i As Integer
            For i = 0 To n - 1
                pid = pids(i)
                ptp = tps(i)
                Dim xmlCondition As System.Xml.XmlElement = xmlDoc.CreateElement("condition")
                xmlFilter.AppendChild(xmlCondition)
                With xmlCondition
                    .SetAttribute("name", ptp) '需要建一个全局的字典
                    .SetAttribute("value-type", "String")
                    .SetAttribute("value", pid)
                End With
                xmlCondition = Nothing
            Next

        Else

            ' The key is split on => and walked from the segment before the last back to the
            ' first, so the node itself is skipped. The part before @ of each segment is joined
            ' with NodeKey.spk, nearest ancestor first, and handed to GetTime as a period.
            Dim nkps() As String = Split(key, "=>", , CompareMethod.Text)
            Dim ts1 As Date
            Dim ts2 As Date
            Dim n As Integer = UBound(nkps)
            Dim i As Integer

            For i = n - 1 To 0 Step -1
                Dim id As String

                TvNodeKey.SplitNodeKey(nkps(i), rtp, S)
                ' If S has no @, nIndex is 0 and the Mid below raises.
                nIndex = InStr(1, S, "@", CompareMethod.Text)

                '获取父节点的typeId
                id = Mid(S, 1, nIndex - 1)

                nkParent = nkParent & IIf(nkParent = "", "", NodeKey.spk) & id
            Next

            GetTime(nkParent, ts1, ts2)

            ' Done nodes filter on beginTime/endTime. Every other type filters on
            ' PlanEndBegin/PlanEnd, and both pairs are set to the period's first and last day.
            If tp = CESEnum_DataTvType.Done Then
                Dim xmlCondition1 As System.Xml.XmlElement = xmlDoc.CreateElement("condition")
                xmlFilter.AppendChild(xmlCondition1)

                With xmlCondition1
                    .SetAttribute("name", "beginTime")
                    .SetAttribute("value-type", "datetime")
                    .SetAttribute("value", ts1)
                End With
                xmlCondition1 = Nothing

                Dim xmlCondition2 As System.Xml.XmlElement = xmlDoc.CreateElement("condition")
                xmlFilter.AppendChild(xmlCondition2)
                With xmlCondition2
                    .SetAttribute("name", "endTime")
                    .SetAttribute("value-type", "datetime")
                    .SetAttribute("value", ts2)
                End With
                xmlCondition2 = Nothing
            Else
                Dim xmlCondition2 As System.Xml.XmlElement = xmlDoc.CreateElement("condition")
                xmlFilter.AppendChild(xmlCondition2)
                With xmlCondition2
                    .SetAttribute("name", "PlanEndBegin")
                    .SetAttribute("value-type", "datetime")
                    .SetAttribute("value", ts1)
                End With
                xmlCondition2 = Nothing

                Dim xmlCondition3 As System.Xml.XmlElement = xmlDoc.CreateElement("condition")
                xmlFilter.AppendChild(xmlCondition3)
                With xmlCondition3
                    .SetAttribute("name", "PlanEnd")
                    .SetAttribute("value-type", "datetime")
                    .SetAttribute("value", ts2)
                End With
                xmlCondition3 = Nothing
            End If
        End If

        ' The filter falls back to an empty string when no condition was appended.
        If xmlFilter.HasChildNodes Then
            state.Filter = xmlFilter.OuterXml
        Else
            state.Filter = "" '20130409 modi
        End If

    End Sub
    ''' <summary>
    ''' Text containing the NodeKey.sFwl marker is read as year-month. The number before the first -
    ''' is the year and the rest is the month.
    ''' </summary>
    Private Shared Sub GetTime(ByVal curTime As String, ByRef startTime As Date, ByRef endTime As Date)
        If InStr(curTime, NodeKey.sFwl, CompareMethod.Text) > 0 Then
            Dim y, m As Integer
            y = CInt(Mid(curTime, 1, InStr(curTime, "-", CompareMethod.Text) - 1))
            m = CInt(Mid(curTime, InStr(curTime, "-", CompareMethod.Text) + 1))
            startTime = DateSerial(y, m, 1)
            ' One month after the first day, minus a day, gives the month's last day. For example,
            ' 2013-2 gives 2013-02-01 to 2013-02-28.
            endTime = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, startTime))
        Else
            ' Without the marker the whole text must be a year, so 2013 gives Jan 1 to Dec 31.
            ' Non-numeric text makes CInt raise.
            startTime = DateSerial(CInt(curTime), 1, 1)
            endTime = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Year, 1, startTime)) '20130409 modi 
        End If
    End Sub
    'key格式举例 RQB@2004=>crp@103
    Friend Shared Sub GetDataKey(ByVal key As String, ByVal state As dataStateSet)
        '输入的key是类型+字符=>和用户id，用户id是用户顺序所在的位置
        Dim nIndex, n As Integer
        Dim tp As CESEnum_DataTvType
        Dim key1, key2, s As String

        ' Unlike GetParentNodeKey, this splits at the first separator. The text after it holds the
        ' node type and id, and the text before it ends with the filter number.
        nIndex = InStr(1, key, NodeKey.spk)
        key1 = Mid(key, nIndex + 1)
        key2 = Mid(key, 1, nIndex - 1)
        s = String.Empty
        TvNodeKey.SplitNodeKey(key1, tp, s)
        state.RtId = s
        state.RealType = tp
        nIndex = 0
        nIndex = InStr(1, key2, NodeKey.sFwl)
        ' n is the integer after the sFwl marker. This parsing runs before On Error is armed, so a
        ' missing separator or a non-numeric number raises straight to the caller.
        n = CType(Mid(key2, nIndex + 1), Integer)

        Dim objFilterReo As New cDataFilterRepo

        '20140409 过滤器写显示在过滤器中，保存在Storage
        On Error GoTo ErrHandler
        objFilterReo.Connect(g_newConnState, "", "")
        Dim filters As String = objFilterReo.GetFilters(n)
        ' The repository reports failure through ErrNumber rather than by raising, so it is
        ' re-raised here to reach the handler.
        If objFilterReo.ErrNumber <> 0 Then
            Err.Raise(objFilterReo.ErrNumber, , objFilterReo.ErrDescription)
        End If
        state.DataFilter = filters
GoOn:
        objFilterReo = Nothing
        Exit Sub
' On any failure while connecting or loading, DataFilter is cleared and the error is echoed.
' Resume GoOn still releases the repository reference.
ErrHandler:
        state.DataFilter = ""
        EchoError(Err.Number, Err.Description, "", True, 0)
        Resume GoOn

    End Sub
End Class
