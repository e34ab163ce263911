' Keeps a local table in localDm.db, beside the executable, recording for each document and user
' the downloaded revision, local path, CRC and checkout marker. The constructor connects and
' creates the table. Add replaces a user's row for a document, GetDocLocalInfo reads it back, and
' getFileDocId maps a local file path to its document id. Each of these resets m_err first and
' records failures there instead of throwing, returning False.
Imports CLDBCommon
Imports ESCore3.Envolop

Public Class DmDocLocal
    Inherits Bo

    ''' <summary>
    ''' Init's result is not checked, so a failed table create shows only through m_err.
    ''' </summary>
    Public Sub New()
        ConnectLocal("DM", My.Application.Info.DirectoryPath & "\localDm.db")
        Me.Init()
    End Sub

    ''' <summary>
    ''' Deletes any row for this document and user and inserts the new one in one transaction. If a
    ''' step fails, the rollback keeps the old row. Returns True only after commit.
    ''' </summary>
    Friend Function Add(ByVal docId As Integer, ByVal revision As Integer, ByVal userId As Integer, ByVal localPath As String, ByVal crc As String, ByVal checkOut_kk As String) As Boolean
        Dim ExitActionFlag As Boolean = False

        Try
            Me.m_err.Reset()
            m_oDba = NewDBAForRPC()

            If Not m_oDba.BeginTrans() Then

                Me.m_err.CheckExecIsOk(m_oDba)

                Add = False

                Exit Function

            End If
            ' From here on, Finally rolls back. Every failing exit and exception below leaves the
            ' flag True, and only a successful commit clears it.
            ExitActionFlag = True

            Dim fldNum As Integer

            Dim cESPs As cESParams

            Dim cESP As New cESParams

            cESP.SetInt(0, "DOC_ID", docId)
            cESP.SetInt(1, "USER_ID", userId)

            ' DOC_ID and USER_ID form the table's primary key, so the old row must go before the
            ' insert.
            If Not m_oDba.DeleteTable("ES_DMDOC_LOCAL", cESP) Then

                Me.m_err.CheckExecIsOk(m_oDba)

                Return False

            End If

            ExitActionFlag = True
            ' fldNum starts at -1 and is bumped before each field, giving parameter indexes 0 to
            ' 6.
            fldNum = -1
            cESPs = New cESParams
            fldNum = fldNum + 1
            cESPs.SetInt(fldNum, "DOC_ID", docId)
            fldNum = fldNum + 1
            cESPs.SetInt(fldNum, "REVISION", revision)
            fldNum = fldNum + 1
            cESPs.SetInt(fldNum, "USER_ID", userId)
            fldNum = fldNum + 1
            cESPs.SetText(fldNum, "LOCAL_PATH", localPath)
            fldNum = fldNum + 1
            ' The time comes from the database's own date-time function for its DBMS type.
            cESPs.SetText(fldNum, "DOWNLOAD_TIME", DBPub.SqlFuncDateTime(m_oDba.DBMSType), True)
            fldNum = fldNum + 1
            cESPs.SetText(fldNum, "CRC", crc)
            fldNum = fldNum + 1
            cESPs.SetText(fldNum, "CHECKOUT_KK", checkOut_kk)

            If Not m_oDba.InsertTable("ES_DMDOC_LOCAL", cESPs) Then

                Me.m_err.CheckExecIsOk(m_oDba)

                Add = False

                Exit Function

            End If

            If Not m_oDba.CommitTrans() Then

                Me.m_err.CheckExecIsOk(m_oDba)

                Add = False

                Exit Function

            End If

            ExitActionFlag = False

            Add = True

            Exit Function
        Catch ex As System.Runtime.InteropServices.COMException

            Me.m_err.SetError(ex)

        Catch ex As System.Exception

            Me.m_err.SetError(20001, ex.Message)

        Finally

            If ExitActionFlag Then

                m_oDba.RollbackTrans()
                ExitActionFlag = False

            End If

        End Try

        Add = False

    End Function

    ''' <summary>
    ''' A missing row is not an error: it returns True with localPath and crc emptied.
    ''' localCheckOut_kk and LocalRevision keep whatever the caller passed in.
    ''' </summary>
    Friend Function GetDocLocalInfo(ByVal docId As Integer, ByVal revision As Integer, ByVal userId As Integer, ByRef localPath As String, ByRef crc As String, ByRef localCheckOut_kk As String, ByRef LocalRevision As Integer) As Boolean

        Try
            Me.m_err.Reset()
            m_oDba = NewDBAForRPC()
            localPath = ""
            crc = ""
            Dim cESP As New cESParams

            cESP.SetInt(0, "DOC_ID", docId)
            ' A revision of zero or less drops the revision filter. cESP.count supplies the next
            ' parameter index either way.
            If revision > 0 Then
                cESP.SetInt(cESP.count, "REVISION", revision)
            End If
            cESP.SetInt(cESP.count, "USER_ID", userId)

            Dim oRs As IESRecordset = m_oDba.SelectTable("ES_DMDOC_LOCAL", Join(New String() {"LOCAL_PATH", "CRC", "CHECKOUT_KK", "REVISION"}, ","), cESP, "CHECKOUT_KK desc")

            If Not Me.m_err.CheckExecIsOk(m_oDba) Then

                Return False

            End If

            If oRs.eof Then

                Return True

            End If
            localPath = oRs.fieldsText(0)
            crc = oRs.fieldsText(1)
            localCheckOut_kk = oRs.fieldsText(2)
            ' LocalRevision echoes the requested revision only when the row matches it, otherwise
            ' 0. Asking for 5 and finding 5 gives 5, while asking with 0 always gives 0.
            LocalRevision = CInt(IIf(oRs.fieldsInt(3) = revision, revision, 0))
            Return True

        Catch ex As System.Runtime.InteropServices.COMException

            Me.m_err.SetError(ex)

        Catch ex As System.Exception

            Me.m_err.SetError(20001, ex.Message)

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns the highest DOC_ID whose stored path matches, or False when none does. It uses the
    ''' connection already held in m_oDba.
    ''' </summary>
    Friend Function getFileDocId(ByVal filePath As String, ByRef DocId As Integer) As Boolean

        Try
            Me.m_err.Reset()
            Dim cESP As New cESParams
            ' For a listed extension, any stored path starting with filePath matches, such as
            ' a.prt against a.prt.3. A path shorter than four characters makes Substring throw,
            ' which ends as error 20001.
            If ".prt|.asm|.drw|.frm|.lay|.sec|.dgm|.rep|.mrk|.igs|.des|.stl|.wrl|.set|.vda|.stp|.stl|.obj|.PRT|.ASM|.DRW|.FRM|.LAY|.SEC|.DGM|.REP|.MRK|.IGS|.DES|.STL|.WRL|.SET|.VDA|.STP|.STL|.OBJ".Contains(filePath.Substring(filePath.Length - 4, 4)) Then
                cESP.SetText(0, "LOCAL_PATH", filePath & "%", , , "like")
            ElseIf filePath.LastIndexOf(".") >= 0 AndAlso IsNumeric(filePath.Substring(filePath.LastIndexOf(".") + 1)) AndAlso (filePath.Substring(0, filePath.LastIndexOf(".")).EndsWith(".prt") Or filePath.Substring(0, filePath.LastIndexOf(".")).EndsWith(".PRT") Or filePath.Substring(0, filePath.LastIndexOf(".")).EndsWith(".asm") Or filePath.Substring(0, filePath.LastIndexOf(".")).EndsWith(".ASM") Or filePath.Substring(0, filePath.LastIndexOf(".")).EndsWith(".sec") Or filePath.Substring(0, filePath.LastIndexOf(".")).EndsWith(".SEC")) Then
                cESP.SetText(0, "LOCAL_PATH", filePath.Substring(0, filePath.LastIndexOf(".")) & "%", , , "like")
            Else
                cESP.SetText(0, "LOCAL_PATH", filePath)
            End If


            Dim oRs As IESRecordset = m_oDba.SelectTable("ES_DMDOC_LOCAL", "DOC_ID", cESP, "DOC_ID desc")

            If Not Me.m_err.CheckExecIsOk(m_oDba) Then

                Return False

            End If

            If oRs.eof Then

                Return False

            End If
            DocId = oRs.fieldsInt(0)

            Return True

        Catch ex As System.Runtime.InteropServices.COMException

            Me.m_err.SetError(ex)

        Catch ex As System.Exception

            Me.m_err.SetError(20001, ex.Message)

        End Try

        Return False

    End Function

#Region "本地表(每客户端)，处于安全以及多用户时文件版本保留"
    ''' <summary>
    ''' The Static flag is per instance, so each new object runs CreateTable once. "if not exists"
    ''' leaves an existing table untouched.
    ''' </summary>
    Private Function Init() As Boolean
        Static init_flag As Boolean = False

        If init_flag Then
            Return True
        End If

        If Not CreateTable() Then
            Return False
        End If

        init_flag = True

        Return True
    End Function

    Private Function CreateTable() As Boolean

        Dim sSql As String = "", cESP As cESParams
        sSql = "create table if not exists ES_DMDOC_LOCAL("
        sSql &= "  DOC_ID " & LocalFldType(ESDataTypes.ESInteger)
        sSql &= " ,REVISION " & LocalFldType(ESDataTypes.ESInteger)
        sSql &= " ,USER_ID " & LocalFldType(ESDataTypes.ESInteger)
        sSql &= " ,FILENAME " & LocalFldType(ESDataTypes.ESString)
        sSql &= " ,LOCAL_PATH " & LocalFldType(ESDataTypes.ESString)
        sSql &= " ,DOWNLOAD_TIME " & LocalFldType(ESDataTypes.ESString)
        sSql &= " ,CRC " & LocalFldType(ESDataTypes.ESString)
        sSql &= " ,VERSION " & LocalFldType(ESDataTypes.ESString)
        sSql &= " ,CHECKOUT_KK " & LocalFldType(ESDataTypes.ESString)
        sSql &= ", PRIMARY KEY (DOC_ID,USER_ID)"
        sSql &= ");"

        cESP = New cESParams

        If Not m_oDba.ExecSql(sSql, cESP) Then

            Me.m_err.CheckExecIsOk(m_oDba)

            Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' Integer and currency map to numeric, and every other type to text, so DOWNLOAD_TIME is
    ''' stored as text.
    ''' </summary>
    Private Function LocalFldType(ByVal DBType As ESDataTypes) As String

        Dim sFldType As String = ""

        If DBType = ESDataTypes.ESInteger OrElse DBType = ESDataTypes.ESCurrency Then
            sFldType = "numeric"
        Else
            sFldType = "text"
        End If

        Return sFldType

    End Function
#End Region

End Class
