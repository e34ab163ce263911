' Provides database helpers on the module's connection. It queries per-user menu rows from a view,
' and its private lookups find a table and field in an ESRtTables set either by a dotted id or by
' field id. It also builds bracketed SQL column references. Errors are kept in m_err, and the
' query returns Nothing on failure.
Imports ESSaveToStr
Imports ESGroupPara
Imports CESEXCUTETYPE = CLDBCommon.CESEXCUTETYPE
Imports ESOPObjectMap

Public Class EsMbCore
    Inherits Bo

    Sub New(connState As CESTypeConnState, Optional otherDb As String = "")
        MyBase.New(connState, otherDb)
    End Sub

    ''' <summary>
    ''' Returns the RtId, Title and num columns of ES_v_MbMenuTmpsWiTodo for one user, or Nothing
    ''' after setting m_err, so callers must test for Nothing before reading. Other exceptions use
    ''' code 20700.
    ''' </summary>
    Public Function GetMenuMbTmpsWiTodo(userId As Integer) As CLDBCommon.IESRecordset
        Try
            m_err.Reset()
            Dim args As New CLDBCommon.cESParams
            With args
                .SetInt(0, "userId", userId, False, Nothing)
            End With
            Dim rs As CLDBCommon.IESRecordset = m_oDba.SelectTable("ES_v_MbMenuTmpsWiTodo",
                                        Join({"RtId",
                                             "Title",
                                              "num"}, ","),
                                        args, "Title", Nothing, Nothing)
            If Not m_err.CheckExecIsOk(m_oDba, Me.ToString()) Then Return Nothing
            Return rs
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20700, ex.Message, "")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' fldFullId must be "tableId.fieldId" with integer parts. For example, "12.34" selects table
    ''' 12 by ItemById and then field 34 through Fields.Item. Input without a dot, or with
    ''' non-numeric parts, throws. t and f are cleared first, so an unknown table leaves both
    ''' Nothing.
    ''' </summary>
    Private Sub FindFldByFullId(tabs As ESRtTables, fldFullId As String, ByRef t As ESRtTable, ByRef f As ESRtField)
        t = Nothing : f = Nothing
        Dim rtId As String = fldFullId.Split("."c)(0), rtfId As String = fldFullId.Split("."c)(1)
        t = tabs.ItemById(CInt(rtId))
        If t Is Nothing Then Exit Sub
        f = t.Fields.Item(CInt(rtfId))
    End Sub
    ''' <summary>
    ''' Scans the tables in order and stops at the first one whose Fields has the id, so when two
    ''' tables share a field id the earlier one wins. Both stay Nothing when nothing matches.
    ''' </summary>
    Private Sub FindFldByRtfId(tabs As ESRtTables, rtfId As Integer, ByRef t As ESRtTable, ByRef f As ESRtField)
        t = Nothing : f = Nothing
        For Each tt As ESRtTable In tabs
            f = tt.Fields.ItemById(rtfId)
            If f IsNot Nothing Then
                t = tt : Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds brackets to names that do not already start with "[". For example, ("T1","Name","n")
    ''' gives "[T1].[Name] as n", and an empty table name with "[X]" gives "[X]". Only the leading
    ''' bracket is checked, and the alias is appended without brackets.
    ''' </summary>
    Private Function GetFldPartInSql(tName As String, fName As String, Optional fldAlias As String = "") As String
        Dim s As String = ""
        If Not String.IsNullOrEmpty(tName) Then
            s = tName
            If Not s.StartsWith("[") Then s = "[" + s + "]"
            s += "."
        End If
        If Not fName.StartsWith("[") Then
            s += "[" + fName + "]"
        Else
            s += fName
        End If
        If Not String.IsNullOrEmpty(fldAlias) Then s += " as " + fldAlias
        Return s
    End Function
End Class
