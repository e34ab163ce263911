' Keeps a local SQLite-style table, ES_DMDOC_LOCAL, that maps each document and user pair to the
' path, CRC, revision and checkout key of a local copy. The constructor connects to localDm.db in
' the application directory and makes sure the table exists. SaveLocalFileInfo replaces the row
' for a document and user. GetLocalFileInfo reads that row back. GetLocalFileDocId goes the other
' way, from a local path to a document ID. All methods report failure through m_err and return
' False rather than throwing.
Namespace ESDm
Public Class DmDocLocal
    Inherits Bo

    ''' <summary>
    ''' The table check is run after connecting, as it executes its SQL through m_oDba.
    ''' </summary>
    Public Sub New()
        ConnectLocal("DM", My.Application.Info.DirectoryPath + "\localDm.db")
        zInitLocalDBFile()
    End Sub

    ''--保存本地文件记录
    '''<summary>
    ''' 保存本地文件记录
    '''</summary>
    '''<param name="lDocId"></param> 
    '''<param name="nRevision"></param> 
    '''<param name="lOwnerId"></param> 
    '''<param name="sLocalPath"></param> 
    '''<param name="sCrc"></param> 
    '''<param name="sCheckOutKk"></param> 
    Friend Function SaveLocalFileInfo(ByVal lDocId As Integer, _
                            ByVal nRevision As Integer, _
                            ByVal lOwnerId As Integer, _
                            ByVal sLocalPath As String, _
                            ByVal sCrc As String, _
                            ByVal sCheckOutKk As String) As Boolean
        ' bNest is True while a transaction is open and not yet committed, so Finally rolls it
        ' back on any early Return False or exception.
        Dim bNest As Boolean = False
        Dim oParams As CLDBCommon.cESParams
        Dim nCurParamIdx As Integer
        Dim nRecAffected As System.Nullable(Of Integer)

        Try
            Call m_err.Reset()

            m_oDba = Me.NewDBAForRPC()

            If Not m_oDba.BeginTrans() Then
                Call m_err.CheckExecIsOk(m_oDba, "")
                Return False
            End If
            bNest = True

            ' DOC_ID and USER_ID form the table's primary key, so the old row for this pair is
            ' deleted before the insert; without this the insert would collide with an existing
            ' row.
            oParams = New CLDBCommon.cESParams
            Call oParams.SetInt(0, "DOC_ID", lDocId, False, Nothing)
            Call oParams.SetInt(1, "USER_ID", lOwnerId, False, Nothing)
            If Not m_oDba.DeleteTable("ES_DMDOC_LOCAL", oParams, Nothing, Nothing, nRecAffected) Then
                Call m_err.CheckExecIsOk(m_oDba, "")
                Return False
            End If
            bNest = True

            ' The index starts at -1 and is bumped before each SetInt/SetText, so the seven
            ' columns get positions 0 to 6.
            nCurParamIdx = -1
            oParams = New CLDBCommon.cESParams()
            nCurParamIdx = nCurParamIdx + 1 : Call oParams.SetInt(nCurParamIdx, "DOC_ID", lDocId, False, Nothing)
            nCurParamIdx = nCurParamIdx + 1 : Call oParams.SetInt(nCurParamIdx, "REVISION", nRevision, False, Nothing)
            nCurParamIdx = nCurParamIdx + 1 : Call oParams.SetInt(nCurParamIdx, "USER_ID", lOwnerId, False, Nothing)
            nCurParamIdx = nCurParamIdx + 1 : Call oParams.SetText(nCurParamIdx, "LOCAL_PATH", sLocalPath, False, False, Nothing)
            ' DOWNLOAD_TIME takes a date-time SQL function text built by DBPub.SqlFuncDateTime for
            ' the connection's DBMS type, with the flag set to True unlike the other columns.
            nCurParamIdx = nCurParamIdx + 1 : Call oParams.SetText(nCurParamIdx, "DOWNLOAD_TIME", DBPub.SqlFuncDateTime(m_oDba.DBMSType), True, False, Nothing)
            nCurParamIdx = nCurParamIdx + 1 : Call oParams.SetText(nCurParamIdx, "CRC", sCrc, False, False, Nothing)
            nCurParamIdx = nCurParamIdx + 1 : Call oParams.SetText(nCurParamIdx, "CHECKOUT_KK", sCheckOutKk, False, False, Nothing)
            If Not m_oDba.InsertTable("ES_DMDOC_LOCAL", oParams, Nothing, Nothing, nRecAffected) Then
                Call m_err.CheckExecIsOk(m_oDba, "")
                Return False
            End If

            If Not m_oDba.CommitTrans() Then
                Call m_err.CheckExecIsOk(m_oDba, "")
                Return False
            End If
            ' Cleared only after a successful commit, so the Finally block does not roll back
            ' committed work.
            bNest = False

            Return True
        Catch COMExcept As System.Runtime.InteropServices.COMException
            Call m_err.SetError(COMExcept)
        Catch ex As System.Exception
            Call m_err.SetError(20001, ex.Message, "")
        Finally
            If bNest Then m_oDba.RollbackTrans() : bNest = False
        End Try
        Return False
    End Function

    ''--获取本地文件记录
    '''<summary>
    ''' 获取本地文件记录
    '''</summary>
    '''<param name="lDocId"></param> 
    '''<param name="sLocalPath"></param> 
    '''<param name="sCrc"></param> 
    '''<param name="sCheckOutKk"></param> 
    '''<param name="nLocalRevision"></param> 
    Friend Function GetLocalFileInfo(ByVal lDocId As Integer, _
                            ByVal nRevision As Integer, _
                            ByVal lOwnerId As Integer, _
                            ByRef sLocalPath As String, _
                            ByRef sCrc As String, ByRef sCheckOutKk As String, _
                            ByRef nLocalRevision As Integer) As Boolean
        Dim oRs As CLDBCommon.IESRecordset
        Dim oParams As CLDBCommon.cESParams

        Try
            Call m_err.Reset()

            m_oDba = Me.NewDBAForRPC()

            ' Only the path and CRC are reset; sCheckOutKk and nLocalRevision keep the caller's
            ' values when no row is found.
            sLocalPath = ""
            sCrc = ""

            oParams = New CLDBCommon.cESParams
            Call oParams.SetInt(0, "DOC_ID", lDocId, False, Nothing)
            Call oParams.SetInt(1, "USER_ID", lOwnerId, False, Nothing)

            ' A revision of 0 or less means any revision; only a positive value adds REVISION to
            ' the filter.
            If nRevision > 0 Then
                Call oParams.SetInt(2, "REVISION", nRevision, False, Nothing)
            End If

            ' Rows are sorted by CHECKOUT_KK descending and only the first is read, so the highest
            ' checkout key wins if several rows match.
            oRs = m_oDba.SelectTable("ES_DMDOC_LOCAL", Join(New String() {"LOCAL_PATH", "CRC", "CHECKOUT_KK", "REVISION"}, ","), _
                        oParams, "CHECKOUT_KK desc", Nothing, Nothing, Nothing)
            If Not m_err.CheckExecIsOk(m_oDba, "") Then Return False
            ' No matching row still returns True, with sLocalPath left empty; callers tell "not
            ' found" from success by the empty path.
            If oRs.eof Then Return True

            sLocalPath = oRs.fieldsText(0, "")
            sCrc = oRs.fieldsText(1, "")
            sCheckOutKk = oRs.fieldsText(2, "")
            ' Reports the requested revision only when the stored one equals it, else 0. For
            ' example, asking for 3 with 3 stored gives 3; asking for 0 with 5 stored gives 0.
            nLocalRevision = IIf(oRs.fieldsInt(3, 0) = nRevision, nRevision, 0)

            Return True
        Catch COMExcept As System.Runtime.InteropServices.COMException
            Call m_err.SetError(COMExcept)
        Catch ex As System.Exception
            Call m_err.SetError(20001, ex.Message, "")
        End Try
        Return False
    End Function

    ''--根据本地路径获取文档ID
    '''<summary>
    ''' 根据本地路径获取文档ID
    '''</summary>
    '''<param name="sLocalPath"></param> 
    '''<param name="lDocId"></param> 
    Friend Function GetLocalFileDocId(ByVal sLocalPath As String, ByRef lDocId As Integer) As Boolean
        Dim oRs As CLDBCommon.IESRecordset

        Try
            Call m_err.Reset()

            ' Picks one of three LIKE or exact filters on LOCAL_PATH, depending on the path's
            ' ending. This method uses the current m_oDba and does not create a new one.
            Dim oParams = New CLDBCommon.cESParams
            ' Compares the last four characters against the listed extensions in both cases. A
            ' path shorter than four characters makes Substring throw, which is caught below and
            ' returns False with error 20001.
            If (".prt|.asm|.drw|.frm|.lay|.sec|.dgm|.rep|.mrk|.igs|.des|.stl|.wrl|.set|.vda|.stp|.stl|.obj" _
& "|.PRT|.ASM|.DRW|.FRM|.LAY|.SEC|.DGM|.REP|.MRK|.IGS|.DES|.STL|.WRL|.SET|.VDA|.STP|.STL|.OBJ").Contains(sLocalPath.Substring(sLocalPath.Length - 4, 4)) Then
                ' A trailing % lets "a.prt" also match stored paths such as "a.prt.3".
                Call oParams.SetText(0, "LOCAL_PATH", sLocalPath + "%", False, False, "like")
            ElseIf sLocalPath.LastIndexOf(".") >= 0 AndAlso IsNumeric(sLocalPath.Substring(sLocalPath.LastIndexOf(".") + 1)) AndAlso _
                (sLocalPath.Substring(0, sLocalPath.LastIndexOf(".")).EndsWith(".prt") Or sLocalPath.Substring(0, sLocalPath.LastIndexOf(".")).EndsWith(".PRT") Or _
                sLocalPath.Substring(0, sLocalPath.LastIndexOf(".")).EndsWith(".asm") Or sLocalPath.Substring(0, sLocalPath.LastIndexOf(".")).EndsWith(".ASM") Or _
                sLocalPath.Substring(0, sLocalPath.LastIndexOf(".")).EndsWith(".sec") Or sLocalPath.Substring(0, sLocalPath.LastIndexOf(".")).EndsWith(".SEC")) Then
                ' A numeric suffix after a .prt, .asm or .sec name is dropped before matching. For
                ' example, "part.asm.12" is searched as "part.asm%". A path with no dot skips this
                ' branch and is matched exactly below.
                Call oParams.SetText(0, "LOCAL_PATH", sLocalPath.Substring(0, sLocalPath.LastIndexOf(".")) + "%", False, False, "like")
            Else
                ' Paths with any other ending must match the stored LOCAL_PATH exactly.
                Call oParams.SetText(0, "LOCAL_PATH", sLocalPath, False, False, Nothing)
            End If


            ' DOC_ID descending means the largest ID is returned when a LIKE pattern matches
            ' several rows.
            oRs = m_oDba.SelectTable("ES_DMDOC_LOCAL", "DOC_ID", oParams, "DOC_ID desc", Nothing, Nothing, Nothing)
            If Not m_err.CheckExecIsOk(m_oDba, "") Then Return False
            ' Unlike GetLocalFileInfo, no match is reported as False, and lDocId is left
            ' unchanged.
            If oRs.eof Then Return False

            lDocId = oRs.fieldsInt(0, 0)

            Return True
        Catch COMExcept As System.Runtime.InteropServices.COMException
            Call m_err.SetError(COMExcept)
        Catch ex As System.Exception
            Call m_err.SetError(20001, ex.Message, "")
        End Try
        Return False
    End Function

    'DESC:检查和初始化表结构
    Private Function zInitLocalDBFile() As Boolean
        ' A Static local in an instance method is kept per instance, so each new DmDocLocal runs
        ' the check again. The CREATE uses "if not exists", so repeating it is harmless.
        Static m_bInitedLocalDB As Boolean = False
        If m_bInitedLocalDB Then Return True
        ' The flag is set only on success, so a failed creation is retried on the next call.
        If Not zInitLocalDBFile_0() Then
            Return False
        End If
        m_bInitedLocalDB = True
        Return True
    End Function

    'DESC:检查和初始化表结构
    Private Function zInitLocalDBFile_0() As Boolean

        Dim sSql As String = ""

        '文档本地路径记录表
        sSql = "create table if not exists ES_DMDOC_LOCAL("
        ' Column types come from GetSqliteFieldType, so integers are declared numeric and strings
        ' text.
        sSql = sSql & "  DOC_ID " & GetSqliteFieldType(CLDBCommon.ESDataTypes.ES_INTEGER)
        sSql = sSql & " ,REVISION " & GetSqliteFieldType(CLDBCommon.ESDataTypes.ES_INTEGER)
        sSql = sSql & " ,USER_ID " & GetSqliteFieldType(CLDBCommon.ESDataTypes.ES_INTEGER)
        sSql = sSql & " ,FILENAME " & GetSqliteFieldType(CLDBCommon.ESDataTypes.ES_NVARCHAR)
        sSql = sSql & " ,LOCAL_PATH " & GetSqliteFieldType(CLDBCommon.ESDataTypes.ES_NVARCHAR)
        sSql = sSql & " ,DOWNLOAD_TIME " & GetSqliteFieldType(CLDBCommon.ESDataTypes.ES_NVARCHAR)
        sSql = sSql & " ,CRC " & GetSqliteFieldType(CLDBCommon.ESDataTypes.ES_NVARCHAR)
        sSql = sSql & " ,VERSION " & GetSqliteFieldType(CLDBCommon.ESDataTypes.ES_NVARCHAR)
        sSql = sSql & " ,CHECKOUT_KK " & GetSqliteFieldType(CLDBCommon.ESDataTypes.ES_NVARCHAR)
        ' The composite key allows one row per document per user, which SaveLocalFileInfo relies
        ' on when it deletes before inserting.
        sSql = sSql & ", PRIMARY KEY (DOC_ID,USER_ID)"
        sSql = sSql & ");"
        Dim oParams As CLDBCommon.cESParams = New CLDBCommon.cESParams
        ' The statement takes no parameters; an empty cESParams is passed only to satisfy ExecSql.
        If Not m_oDba.ExecSql(sSql, oParams, Nothing, False, Nothing) Then
            Call m_err.CheckExecIsOk(m_oDba, "")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Maps ES_INTEGER and ES_FLOAT to "numeric" and every other data type to "text".
    ''' </summary>
    Private Function GetSqliteFieldType(ByVal vFieldType As CLDBCommon.ESDataTypes) As String
        Dim sType As String = ""
        If vFieldType = CLDBCommon.ESDataTypes.ES_INTEGER OrElse _
            vFieldType = CLDBCommon.ESDataTypes.ES_FLOAT Then
            sType = "numeric"
        Else
            sType = "text"
        End If

        Return sType
    End Function

End Class

End Namespace
