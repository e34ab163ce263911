' Reads, rewrites and removes one user's document-list column settings, kept as rows of
' ES_DMCOL_SETTING keyed by USER_ID. GetAll loads the rows in ORDER_NO order and falls back to the
' twelve built-in column keys when the stored set is empty or does not match in size. Save calls
' Delete on the shared accessor without committing, then inserts and commits once. Failures are
' recorded in m_err and the methods return False.
Imports CLDBCommon
Imports ESCore

Namespace ESDm
    Public Class DmColSettings
        Inherits Bos(Of DmColSetting)

        '列定义
        Private m_defColKeys As List(Of String)
        ''' <summary>
        ''' GetAll compares the collection size against this number, which equals the number of
        ''' default keys. Any other size after loading is replaced by the defaults.
        ''' </summary>
        Const BEGIN_COL_POS = 12

        Public Sub New()
            MyBase.New(True, False)
            ' The position of each key here becomes its OrderNo when defaults are built: DOC_NAME
            ' gets 0 and OPERATE_TIME gets 11.
            m_defColKeys = New List(Of String)
            m_defColKeys.Add("DOC_NAME")
            m_defColKeys.Add("PATH_NAME")
            m_defColKeys.Add("FILENAME_USER")
            m_defColKeys.Add("CAXDOCTYPE")
            m_defColKeys.Add("STATE")
            m_defColKeys.Add("VERSION")
            m_defColKeys.Add("LOCAL_PATH")
            m_defColKeys.Add("CHECKOUT_BY_NAME")
            m_defColKeys.Add("CREATOR_NAME")
            m_defColKeys.Add("CREATE_TIME")
            m_defColKeys.Add("OPERATOR_NAME")
            m_defColKeys.Add("OPERATE_TIME")
        End Sub

        Public Sub New(ByVal connState As CESTypeConnState)
            ' An empty language id is passed on to the main constructor.
            Me.New(connState, "")
        End Sub

        Public Sub New(ByVal connState As CESTypeConnState, ByVal langId As String)
            MyBase.New(connState, langId, True, False)
            m_defColKeys = New List(Of String)
            m_defColKeys.Add("DOC_NAME")
            m_defColKeys.Add("PATH_NAME")
            m_defColKeys.Add("FILENAME_USER")
            m_defColKeys.Add("CAXDOCTYPE")
            m_defColKeys.Add("STATE")
            m_defColKeys.Add("VERSION")
            m_defColKeys.Add("LOCAL_PATH")
            m_defColKeys.Add("CHECKOUT_BY_NAME")
            m_defColKeys.Add("CREATOR_NAME")
            m_defColKeys.Add("CREATE_TIME")
            m_defColKeys.Add("OPERATOR_NAME")
            m_defColKeys.Add("OPERATE_TIME")
        End Sub

        ''' <summary>
        ''' Clears the collection before querying, so on a failed query it stays empty and the
        ''' method returns False.
        ''' </summary>
        Public Function GetAll(ByVal userId As Integer) As Boolean
            m_err.Reset()

            Try
                Me.Clear()
                Dim pms As New cESParams
                Call pms.SetInt(0, "USER_ID", userId)
                Dim rs = m_oDba.SelectTable("ES_DMCOL_SETTING", "*", pms, "ORDER_NO")
                If Not m_err.CheckExecIsOk(m_oDba, Me.ToString()) Then
                    Return False
                End If
                ' With no stored rows, every default key is added with OrderNo equal to its index
                ' and a last argument of 1.
                If rs.eof Then
                    Dim idx = 0
                    For idx = 0 To m_defColKeys.Count - 1
                        Call Me.Add(New DmColSetting(m_defColKeys.Item(idx), userId, idx, 1))
                    Next
                Else
                    Dim col As DmColSetting = Nothing
                    '存在相应的列设置
                    Do While Not rs.eof
                        col = New DmColSetting
                        Call col.SetPropFromRs(rs)
                        Call Me.Add(col)
                        Call rs.MoveNext()
                    Loop
                    ' Default keys absent from the stored rows are appended with OrderNo equal to
                    ' the current count and a last argument of 0. For example, 10 stored rows
                    ' missing CREATE_TIME and OPERATE_TIME give those keys OrderNo 10 and 11.
                    If Me.Count < m_defColKeys.Count Then
                        For idx As Integer = 0 To m_defColKeys.Count - 1
                            Dim isExist As Boolean = False
                            For Each colSet In List
                                If colSet.ColKey = m_defColKeys.Item(idx) Then
                                    isExist = True
                                    Exit For
                                End If
                            Next
                            If Not isExist Then
                                Me.Add(New DmColSetting(m_defColKeys.Item(idx), userId, Me.Count, 0))
                            End If
                        Next
                    End If
                    ' A count other than twelve after the fill-in, for example 13 rows from an
                    ' extra or duplicated key, discards everything loaded and rebuilds the
                    ' defaults with the last argument set to 1.
                    If Me.Count <> BEGIN_COL_POS Then
                        Me.Clear()
                        Dim idx = 0
                        For idx = 0 To m_defColKeys.Count - 1
                            Call Me.Add(New DmColSetting(m_defColKeys.Item(idx), userId, idx, 1))
                        Next
                    End If
                End If
                Return True
            Catch ex As System.Runtime.InteropServices.COMException
                Call m_err.SetError(ex)
            Catch ex As Exception
                Call m_err.SetError(kCesErrDmColSettingsFnGetAll, ex.Message)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' The existing rows are removed first, so the table reflects only what this collection
        ''' holds.
        ''' </summary>
        Public Function Save(ByVal userId As Integer) As Boolean
            m_err.Reset()

            Try
                ' Passing m_oDba explicitly makes Delete skip its own commit, so the delete and
                ' the insert are committed together further down. The return value of Delete is
                ' not checked here.
                Call Me.Delete(userId, m_oDba)

                Dim pms = New cESParams
                Dim n As Integer
                For i = 0 To Me.Count - 1
                    Dim col As DmColSetting = Me.Item(i)
                    ' n restarts at -1 for each item, so that item's five fields occupy parameter
                    ' indices 0 to 4.
                    n = -1
                    With pms
                        n = n + 1
                        .SetText(n, "COL_KEY", col.ColKey)
                        n = n + 1
                        .SetInt(n, "USER_ID", col.UserId)
                        n = n + 1
                        .SetInt(n, "ORDER_NO", col.OrderNo)
                        n = n + 1
                        .SetInt(n, "SHOW_COL", col.ShowCol)
                        n = n + 1
                        .SetInt(n, "Sorting", col.Sorting)
                    End With
                Next

                ' When the insert fails, the method returns before CommitTrans is reached.
                If Not m_oDba.InsertTable("ES_DMCOL_SETTING", pms) Then
                    Call m_err.CheckExecIsOk(m_oDba, Me.ToString())
                    Return False
                End If
                If Not m_oDba.CommitTrans() Then
                    Call m_err.CheckExecIsOk(m_oDba, Me.ToString())
                    Return False
                End If

                Return True
            Catch ex As System.Runtime.InteropServices.COMException
                Call m_err.SetError(ex)
            Catch ex As Exception
                Call m_err.SetError(kCesErrDmColSettingsFnSave, ex.Message)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' When an accessor is passed in, the caller is responsible for committing and this method
        ''' returns right after the delete. When none is given, it uses m_oDba and commits on its
        ''' own.
        ''' </summary>
        Public Function Delete(ByVal userId As Integer, Optional ByRef dba As IDBAccessor = Nothing) As Boolean
            m_err.Reset()

            Try
                Dim isNewConn As Boolean = False
                Dim oDba As IDBAccessor
                If dba IsNot Nothing Then
                    oDba = dba
                Else
                    oDba = m_oDba
                    isNewConn = True
                End If

                Dim pms = New cESParams
                Call pms.SetInt(0, "USER_ID", userId)
                ' The result of DeleteTable is not checked, so a failed delete still reaches the
                ' commit or the early return.
                Call oDba.DeleteTable("ES_DMCOL_SETTING", pms)

                If Not isNewConn Then
                    Return True
                End If

                If Not oDba.CommitTrans() Then
                    Call m_err.CheckExecIsOk(oDba, "")
                    Return False
                End If

                Return True
            Catch ex As System.Runtime.InteropServices.COMException
                Call m_err.SetError(ex)
            Catch ex As Exception
                Call m_err.SetError(kCesErrDmColSettingsFnDelete, ex.Message)
            End Try
            Return False
        End Function

    End Class
End Namespace
