' Holds the permission entries of a document folder as a list of DmAuth items and moves them
' between that list and the database. The load methods read one folder's rows from a view and
' build a DmAuth from each row. When an entry has a nonzero department scope and a department id
' list, GetDeptNames turns those ids into a comma-separated name list before the entry is added.
' Save replaces a folder's rows: it deletes them, sets the folder's INHERIT_SUPER value, gives new
' entries ids through SaveNewAuthId, then inserts. Repository manager users are stored and read
' separately as comma-separated id and name strings. Each Friend method resets m_err first and
' reports failure by returning False with m_err set.
Option Strict Off
Option Explicit On

Imports CLDBCommon
Imports System.Runtime.InteropServices
Imports ESCOMWRAPPERLib

Namespace ESDm
    ''' <summary>
    ''' A list of DmAuth entries built on Bos(Of DmAuth), so Add, Clear, Count and Item come from
    ''' the base list.
    ''' </summary>
    Public Class DmAuthList
        Inherits Bos(Of DmAuth)

        ''' <summary>
        ''' Backing field for isInheritance; no method in this class reads or sets it.
        ''' </summary>
        Private m_bIsInheritance As Boolean = False
        Public Property isInheritance() As Boolean
            Get
                Return m_bIsInheritance
            End Get
            Set(ByVal value As Boolean)
                m_bIsInheritance = value
            End Set
        End Property
        ''' <summary>
        ''' Both constructors pass the two False flags to Bos unchanged and then turn on
        ''' m_bCanFindByKey.
        ''' </summary>
        Public Sub New()
            MyBase.New(False, False)
            m_bCanFindByKey = True
        End Sub
        ''' <summary>
        ''' Takes a connection state and an optional database type, both handed straight to the Bos
        ''' constructor.
        ''' </summary>
        Public Sub New(ByVal oConn As CESTypeConnState, Optional ByVal strDbType As String = "")
            MyBase.New(oConn, strDbType, False, False)
            m_bCanFindByKey = True
        End Sub

        ''' <summary>
        ''' Reads ES_V_DMAUTH, or ES_V_DMAUTH_ALL when bIncludeInheritance is True, filtered by
        ''' FOLDER_ID. Clear is not called here, so the rows are appended to any items the list
        ''' already holds.
        ''' </summary>
        Friend Function Load(ByVal lFolderId As Integer _
                            , Optional ByVal bIncludeInheritance As Boolean = False _
                            ) As Boolean
            Try
                m_err.Reset()

                Dim i, j As Integer
                Dim oNew As DmAuth
                Dim oRs As IESRecordset

                Dim oParams As New cESParams
                i = -1

                Dim strSubSql As String
                Dim strMergeCol As String = ""
                oRs = Nothing

                i = i + 1
                oParams.SetInt(i, "FOLDER_ID", lFolderId)

                strSubSql = ""
                j = 0

                Dim kName As String = ""
                If bIncludeInheritance Then
                    kName = "ES_V_DMAUTH_ALL"
                Else
                    kName = "ES_V_DMAUTH"
                End If

                oRs = m_oDba.SelectTable(kName, , oParams, Nothing, Nothing)

                If Not m_err.CheckExecIsOk(m_oDba) Then
                    Load = False
                    Exit Function
                End If

                ' An empty result counts as success and leaves the list as it was.
                If oRs.RowCount = 0 Then
                    Load = True
                    Exit Function
                End If

                While Not oRs.EOF
                    If j = 0 Then
                        j = oRs.fieldsInt("FOLDER_ID", 0)
                    End If
                    oNew = New DmAuth
                    oNew.SetPropFromRs(oRs)

                    ' Department names are looked up only when the scope is nonzero and ids are
                    ' present. A failed lookup ends the whole load with False, and the items added
                    ' before it stay in the list.
                    If oNew.deptScope <> 0 And Not (String.IsNullOrEmpty(oNew.deptIds)) Then
                        If GetDeptNames(oNew.deptIds, oNew.deptNames) = False Then
                            Load = False
                            Exit Function
                        End If
                    End If

                    Me.Add(oNew)

                    oRs.MoveNext()
                End While


                Load = True
                Exit Function
            Catch oe As COMException
                m_err.SetError(oe)
            Catch ex As Exception
                m_err.SetError(20300, ex.Message)
            End Try
            ' Reached only after one of the Catch blocks has recorded the exception in m_err.
            Load = False

        End Function

        ''获取文件夹的用户权限表
        ''只取直属的用户权限
        Friend Function LoadUserAuthList(ByVal lFolderId As Integer) As Boolean
            Dim i, iCnt As Integer
            Dim oRs As CLDBCommon.IESRecordset
            Dim oNew As DmAuth
            Try
                m_err.Reset()

                ' Unlike Load, this empties the list first, so it ends up holding only this
                ' folder's rows.
                Call Clear()

                Dim oParams As New CLDBCommon.cESParams

                i = -1

                Dim strTempObjPath As String = ""

                Dim strOldPath As String

                oRs = Nothing

                i = i + 1
                oParams.SetInt(i, "FOLDER_ID", lFolderId)


                strOldPath = ""
                iCnt = 0
                ' "distinct *" drops duplicate rows, so each distinct row becomes one DmAuth.
                oRs = m_oDba.SelectTable("ES_V_DMMANAGE_FOLDER_RW", "distinct *", oParams)
                If Not m_err.CheckExecIsOk(m_oDba) Then
                    LoadUserAuthList = False
                    Exit Function
                End If
                If oRs.RowCount = 0 Then
                    LoadUserAuthList = True
                    Exit Function
                End If
                oNew = Nothing
                strOldPath = ""
                iCnt = 0
                While Not oRs.EOF
                    If iCnt = 0 Then
                        iCnt = oRs.fieldsInt("FOLDER_ID", 0)
                    End If
                    oNew = New DmAuth
                    oNew.SetPropFromRs(oRs)

                    ' Applies the same department-name rule as Load: a lookup failure returns
                    ' False and keeps the items already added.
                    If oNew.deptScope <> 0 And Not (String.IsNullOrEmpty(oNew.deptIds)) Then
                        If GetDeptNames(oNew.deptIds, oNew.deptNames) = False Then
                            LoadUserAuthList = False
                            Exit Function
                        End If
                    End If

                    Call Me.Add(oNew)

                    oRs.MoveNext()

                End While


                LoadUserAuthList = True
                Exit Function
            Catch oe As COMException
                m_err.SetError(oe)
            Catch ex As Exception
                m_err.SetError(20300, ex.Message)
            End Try
            LoadUserAuthList = False

        End Function

        ''' <summary>
        ''' Fills oAuth rather than the list. The list is cleared and oAuth.Init runs first, so when
        ''' no row matches, oAuth keeps its initial state and the result is still True.
        ''' </summary>
        Friend Function LoadUserOrRoleAuthList(ByRef oAuth As DmFolderUseAuth _
                                              , ByVal iUserId As Integer _
                                              , ByVal iFolderId As Integer) As Boolean
            Try
                m_err.Reset()
                Clear()
                oAuth.Init()

                Dim oParams As New CLDBCommon.cESParams

                Dim i As Integer

                i = -1

                Dim strFullPath As String = ""

                Dim oRs As CLDBCommon.IESRecordset = Nothing

                i = i + 1
                oParams.SetInt(i, "USER_ID", iUserId)

                i = i + 1
                oParams.SetInt(i, "FOLDER_ID", iFolderId)

                ' The Join yields the column list "R,C,U,D,M", filtered by both USER_ID and
                ' FOLDER_ID. oAuth is filled from the recordset where the select left it, and no
                ' MoveNext loop follows.
                oRs = m_oDba.SelectTable("ES_V_DMFOLDER_WITHAUTH", Join(New String() {"R", "C", "U", "D", "M"}, ","), oParams)

                If Not m_err.CheckExecIsOk(m_oDba) Then
                    LoadUserOrRoleAuthList = False
                    Exit Function
                End If
                If oRs.RowCount = 0 Then
                    LoadUserOrRoleAuthList = True
                    Exit Function
                End If
                oAuth.SetPropFromRs(oRs)

                LoadUserOrRoleAuthList = True
                Exit Function
            Catch oe As COMException
                m_err.SetError(oe)
            Catch ex As Exception
                m_err.SetError(20301, ex.Message)
            End Try

            LoadUserOrRoleAuthList = False

        End Function

        ''将权限写入数据库
        Friend Function Save(ByVal lFolderId As Integer _
                            , Optional ByVal oDb As CLDBCommon.IDBAccessor = Nothing _
                            , Optional ByVal lParentFolderId As Integer = 0 _
                            ) As Boolean
            Dim i, j As Integer
            ' Records whether the caller supplied the accessor. In that case the commit at the end
            ' is skipped and left to the caller.
            Dim bDbOuter As Boolean = oDb IsNot Nothing

            Try
                m_err.Reset()

                If oDb Is Nothing Then
                    oDb = m_oDba
                End If

                Dim lID As CLDBCommon.cESParams

                lID = New CLDBCommon.cESParams
                lID.SetInt(0, "FOLDER_ID", lFolderId)

                ' All existing rows of the folder are deleted first, so the list fully replaces
                ' what was stored.
                If Not oDb.DeleteTable("ES_DMAUTH", lID) Then
                    m_err.CheckExecIsOk(oDb)
                    Save = False
                    Exit Function
                End If


                ' An empty list means the folder inherits. For example, Save(12, , 5) with no
                ' items deletes folder 12's ES_DMAUTH rows and sets INHERIT_SUPER to 5 for folder
                ' 12; with the default parent id it becomes 0.
                If Count = 0 Then
                    Dim oUp As CLDBCommon.cESParams
                    Dim oWh As CLDBCommon.cESParams

                    oUp = New CLDBCommon.cESParams
                    oWh = New CLDBCommon.cESParams

                    oUp.SetInt(0, "INHERIT_SUPER", lParentFolderId)
                    oWh.SetInt(0, "FOLDER_ID", lFolderId)

                    If Not oDb.UpdateTable("ES_DMFOLDER", oUp, oWh) Then
                        m_err.CheckExecIsOk(oDb)
                        Save = False
                        Exit Function
                    End If

                Else
                    Dim oUp As CLDBCommon.cESParams
                    Dim oWh As CLDBCommon.cESParams
                    Dim oParams As CLDBCommon.cESParams


                    oUp = New CLDBCommon.cESParams
                    oWh = New CLDBCommon.cESParams

                    ' When the folder has its own entries, INHERIT_SUPER is set to 0.
                    oUp.SetInt(0, "INHERIT_SUPER", 0)
                    oWh.SetInt(0, "FOLDER_ID", lFolderId)

                    If Not oDb.UpdateTable("ES_DMFOLDER", oUp, oWh) Then
                        m_err.CheckExecIsOk(oDb)
                        Save = False
                        Exit Function
                    End If

                    ' Ids must be assigned before the loop, because each item's AuthId is written
                    ' into the insert parameters.
                    If Not SaveNewAuthId() Then
                        Save = False
                        Exit Function
                    End If

                    i = -1
                    j = 0
                    oParams = New CLDBCommon.cESParams

                    For j = 0 To Count - 1

                        With Me.Item(j)
                            ' Each item's FolderId is overwritten with the target folder, so
                            ' entries that were loaded from another folder are saved under
                            ' lFolderId.
                            .FolderId = lFolderId

                            i = -1

                            i = i + 1
                            oParams.SetInt(i, "AUTH_ID", .AuthId)

                            i = i + 1
                            oParams.SetInt(i, "FOLDER_ID", .FolderId)

                            i = i + 1
                            oParams.SetInt(i, "USER_OR_ROLE", .userOrRole)

                            i = i + 1
                            oParams.SetInt(i, "USER_ID", .userId)

                            i = i + 1
                            oParams.SetInt(i, "ROLE_ID", .roleId)

                            i = i + 1
                            oParams.SetInt(i, "DEPT_SCOPE", .deptScope)

                            i = i + 1
                            oParams.SetText(i, "DEPT_IDS", .deptIds)

                            i = i + 1
                            ' The R, C, U and D booleans are stored as 1 or 0. The M column read
                            ' in LoadUserOrRoleAuthList is not written here.
                            oParams.SetInt(i, "R", IIf(.r, 1, 0))

                            i = i + 1
                            oParams.SetInt(i, "C", IIf(.c, 1, 0))

                            i = i + 1
                            oParams.SetInt(i, "U", IIf(.u, 1, 0))

                            i = i + 1
                            oParams.SetInt(i, "D", IIf(.d, 1, 0))

                        End With
                    Next j
                    ' One InsertTable call is made after the loop, using the parameters built for
                    ' the items.
                    If Not oDb.InsertTable("ES_DMAUTH", oParams) Then
                        m_err.CheckExecIsOk(oDb)
                        Save = False
                        Exit Function
                    End If
                End If

                ' Commits only when the method used its own m_oDba accessor.
                If Not bDbOuter Then
                    If Not oDb.CommitTrans Then
                        m_err.CheckExecIsOk(oDb)
                        Save = False
                        Exit Function
                    End If
                End If

                Save = True
                Exit Function
            Catch oe As COMException
                m_err.SetError(oe)
            Catch ex As Exception
                m_err.SetError(kCesErrDmAuthListFnSave, ex.Message)
            End Try
            Save = False

        End Function

        ''更新管理用户
        Friend Function SaveManageUser(ByVal lRepositoryId As Integer, ByVal lUserid As String, Optional ByVal oDb As CLDBCommon.IDBAccessor = Nothing) As Boolean
            ' lUserid is a comma-separated id string such as "3,7". A caller-supplied oDb leaves
            ' the commit to that caller.
            Dim bDbOuter As Boolean = oDb IsNot Nothing
            Try
                Dim iUser() As String
                Dim i, iUserId As Integer


                m_err.Reset()

                If oDb Is Nothing Then
                    oDb = m_oDba
                End If


                ' An empty id string is rejected with the R1000 resource message before anything
                ' is deleted, so the current managers stay in place.
                If lUserid = "" Then
                    m_err.SetError(-1, ResourceExternal.LoadResString("R1000"), Me.ToString)
                    SaveManageUser = False
                    Exit Function
                End If

                Dim lID As CLDBCommon.cESParams

                lID = New CLDBCommon.cESParams
                lID.SetInt(0, "REPOSITORY_ID", lRepositoryId)

                ' Removes every manager row of the repository; the insert below then writes the
                ' new set.
                If Not oDb.DeleteTable("ES_DMMANAGE", lID) Then
                    m_err.CheckExecIsOk(oDb)
                    SaveManageUser = False
                    Exit Function
                End If

                Dim oUp As CLDBCommon.cESParams

                i = -1
                iUserId = 0

                oUp = New CLDBCommon.cESParams

                ' Splitting "3,7" gives "3" and "7", and each is set as a REPOSITORY_ID and
                ' USER_ID pair.
                iUser = Split(lUserid, ",")

                For iUserId = 0 To iUser.Length - 1

                    i = -1

                    i = i + 1
                    oUp.SetInt(i, "REPOSITORY_ID", lRepositoryId)

                    i = i + 1
                    oUp.SetInt(i, "USER_ID", iUser(iUserId))

                Next iUserId

                If Not oDb.InsertTable("ES_DMMANAGE", oUp) Then
                    m_err.CheckExecIsOk(oDb)
                    SaveManageUser = False
                    Exit Function
                End If

                If Not bDbOuter Then
                    If Not oDb.CommitTrans Then
                        m_err.CheckExecIsOk(oDb)
                        SaveManageUser = False
                        Exit Function
                    End If
                End If
                SaveManageUser = True
                Exit Function
            Catch oe As COMException
                m_err.SetError(oe)
            Catch ex As Exception
                m_err.SetError(20303, ex.Message)
            End Try
            SaveManageUser = False

        End Function

        ''' <summary>
        ''' Returns the repository's managers as two comma-joined strings built in row order, so the
        ''' n-th id and the n-th name come from the same row. Both strings are emptied first, so
        ''' zero rows gives two empty strings and True.
        ''' </summary>
        Friend Function LoadManageUser(ByVal lRepositoryId As Integer, ByRef vUserId As String, ByRef vUsername As String) As Boolean
            Try
                m_err.Reset()

                ' The list is cleared even though this method only fills the two output strings.
                Call Clear()

                vUserId = ""
                vUsername = ""
                Dim i As Integer
                Dim oRs As CLDBCommon.IESRecordset
                Dim oParams As New CLDBCommon.cESParams
                i = -1
                i = i + 1
                oParams.SetInt(i, "REPOSITORY_ID", lRepositoryId)

                Dim strSql As String = ""

                oRs = Nothing

                oRs = m_oDba.SelectTable("ES_V_DMMANAGE", , oParams)

                If Not m_err.CheckExecIsOk(m_oDba) Then
                    LoadManageUser = False
                    Exit Function
                End If
                If oRs.RowCount = 0 Then
                    LoadManageUser = True
                    Exit Function
                End If
                While Not oRs.EOF
                    Call PubFunc.AppItemToList(CStr(oRs.fieldsInt("USER_ID", 0)), vUserId, ",", False)
                    Call PubFunc.AppItemToList(oRs.fieldsText("USER_NAME", ""), vUsername, ",", False)

                    oRs.MoveNext()
                End While



                LoadManageUser = True
                Exit Function
            Catch oe As COMException
                m_err.SetError(oe)
            Catch ex As Exception
                m_err.SetError(20304, ex.Message)
            End Try
            LoadManageUser = False

        End Function

        ''' <summary>
        ''' Turns a comma-separated id string into the matching department names. It neither resets
        ''' m_err nor catches exceptions, so errors reach the caller's Catch blocks.
        ''' </summary>
        Private Function GetDeptNames(ByVal strDeptIds As String, ByRef strNames As String) As Boolean
            Dim oParams As cESParams
            Dim oRs As IESRecordset
            Dim strSql As String
            Dim strTemp As String
            Dim strIds As String

            strNames = ""
            oParams = New cESParams

            strIds = ""
            ' Only parts that parse as integers are kept, trimmed and rewritten. For example, " 4,
            ' x ,9" becomes "4,9", so only digits and commas reach the SQL text.
            For Each strId As String In Split(strDeptIds, ",")
                Dim iId As Integer
                If Integer.TryParse(Trim(strId), iId) Then
                    If strIds <> "" Then
                        strIds = strIds & ","
                    End If
                    strIds = strIds & CStr(iId)
                End If
            Next

            strSql = "select deptName from ES_Dept where deptId in (" & strIds & ")"
            oRs = m_oDba.ExecQuery(strSql, oParams)
            If Not m_err.CheckExecIsOk(m_oDba) Then
                Return False
            End If


            strTemp = ""

            ' Names are joined in the order the query returns them, which need not match the order
            ' of the ids.
            Do Until oRs.eof
                Call PubFunc.AppItemToList(oRs.fieldsText(0, ""), strTemp, ",", False)
                oRs.movenext()
            Loop

            strNames = strTemp
            Return True

        End Function

        ''' <summary>
        ''' Gives every item whose authId is 0 a new id from one block of consecutive system ids,
        ''' assigned in list order.
        ''' </summary>
        Private Function SaveNewAuthId() As Boolean

            Dim i As Integer
            Dim iCnt As Integer
            Dim lStartId As Integer
            Dim iNewCnt As Integer

            iCnt = 0

            i = 0
            ' The first pass only counts the new items, so a single GetSysId call can reserve all
            ' their ids at once.
            Do Until i = Me.Count
                If Me.Item(i).authId = 0 Then
                    iCnt = iCnt + 1
                End If
                i = i + 1
            Loop

            ' When no item is new, no id is requested and the method succeeds.
            If iCnt = 0 Then
                SaveNewAuthId = True
                Exit Function
            End If

            ' The id request goes through m_oDba, even when Save was given a different accessor.
            lStartId = DBPub.GetSysId(m_oDba, CESENUM_SYSID.kSysIdAuthId, iCnt)
            If Not m_err.CheckExecIsOk(DBPub) Then
                SaveNewAuthId = False
                Exit Function
            End If

            iNewCnt = 0

            i = 0

            ' Items get the ids in list order. For example, authIds 0, 15, 0 with a start of 100
            ' become 100, 15, 101.
            Do Until i = Me.Count
                If Me.Item(i).authId = 0 Then
                    Me.Item(i).authId = lStartId + iNewCnt
                    iNewCnt = iNewCnt + 1

                End If
                i = i + 1
            Loop

            SaveNewAuthId = True

        End Function

    End Class
End Namespace
