' Represents one stored item of the Es_MbListItem table: a bound field, content strings, position
' and size, colours, grid styling and an optional image. Records from the database come in through
' SetPropFromRs, which fills every field via Init and marks items with a nonzero id as already
' stored. New items are written by Save, which calls Add to insert the row and the image blob and
' then commits. ToXml exports an item with its field id replaced by a "Table.Field" name and nests
' the grid XML from EsMbListItemGrids. FromXml reverses this: it resolves the name back to ids,
' rewrites custom content tokens to id form, saves, and then imports the grids under the new id.
' Image bytes reach the database through temporary files in the login work directory and travel in
' XML as Base64.
Imports System.Xml
Imports ESCore

''' <summary>
''' Uses base-class members m_oDba, m_err, m_oConnState, m_bExistsDb and DBPub. Save chooses between
''' insert and skip from m_bExistsDb, which Init sets.
''' </summary>
Public Class EsMbListItem
    Inherits ESDm.Bo

    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb)
    End Sub

    ''' <summary>
    ''' Zero means no id yet. Init treats zero as not stored in the database, and Add takes a system
    ''' id when it is still zero.
    ''' </summary>
    Private m_iListItemId As Integer = 0
    Private m_iListId As Integer = 0
    Private m_iFldIndex As Integer = 0
    Private m_iMode As Integer = 0
    Private m_iTabId As Integer = 0
    Private m_iFldId As Integer = 0
    Private m_sSysVar As String = ""
    Private m_sConstContent As String = ""
    Private m_sPreviewContent As String = ""
    Private m_sCustomContent As String = ""
    ''' <summary>
    ''' Copy of m_sCustomContent in which {Table.Field} name tokens are replaced by
    ''' {TableId.FieldId} id tokens. FromXml derives it during import, and ToXml exports it as
    ''' stored.
    ''' </summary>
    Private m_sCustomContentInnerSpec As String = ""
    Private m_iX As Integer = 0
    Private m_iY As Integer = 0
    Private m_iW As Integer = 0
    Private m_iH As Integer = 0
    Private m_sColor As String = ""
    Private m_iFontSize As Integer = 0
    Private m_iItemType As Integer = 0
    Private m_iShowTitle As Integer = 0
    Private m_sTitle As String = ""
    ''' <summary>
    ''' Raw image bytes. Nothing or an empty array means no image: Add then writes no blob, and
    ''' ToXml writes an empty Img attribute.
    ''' </summary>
    Private m_Img As Byte() = Nothing
    Private m_iGridTitleBold As Integer = 0
    Private m_sGridTitleColor As String = ""
    Private m_sGridTitleBgColor As String = ""
    Private m_sGridContentColor As String = ""
    Private m_sGridContentBgColor As String = ""
    Private m_iAutoHeight As Integer = 0
    Private m_sGridColsW As String = ""

    ''' <summary>
    ''' Sets every field in one call, so any argument left out resets that field to its default
    ''' instead of keeping the old value. The stored flag comes from the id alone: ListItemId 15
    ''' marks the object as stored, so a later Save skips the insert, while 0 marks it as new.
    ''' </summary>
    Public Overloads Sub Init(Optional ByVal ListItemId As Integer = 0, Optional ByVal ListId As Integer = 0, Optional ByVal FldIndex As Integer = 0, Optional ByVal Mode As Integer = 0, Optional ByVal TabId As Integer = 0, Optional ByVal FldId As Integer = 0, Optional ByVal SysVar As String = "", Optional ByVal ConstContent As String = "", Optional ByVal PreviewContent As String = "", Optional ByVal CustomContent As String = "", Optional ByVal CustomContentInnerSpec As String = "", Optional ByVal X As Integer = 0, Optional ByVal Y As Integer = 0, Optional ByVal W As Integer = 0, Optional ByVal H As Integer = 0, Optional ByVal Color As String = "", Optional ByVal FontSize As Integer = 0, Optional ByVal ItemType As Integer = 0, Optional ByVal ShowTitle As Integer = 0, Optional ByVal Title As String = "", Optional ByVal Img As Byte() = Nothing, Optional ByVal GridTitleBold As Integer = 0, Optional ByVal GridTitleColor As String = "", Optional ByVal GridTitleBgColor As String = "", Optional ByVal GridContentColor As String = "", Optional ByVal GridContentBgColor As String = "", Optional ByVal AutoHeight As Integer = 0, Optional ByVal GridColsW As String = "")

        m_iListItemId = ListItemId
        m_iListId = ListId
        m_iFldIndex = FldIndex
        m_iMode = Mode
        m_iTabId = TabId
        m_iFldId = FldId
        m_sSysVar = SysVar
        m_sConstContent = ConstContent
        m_sPreviewContent = PreviewContent
        m_sCustomContent = CustomContent
        m_sCustomContentInnerSpec = CustomContentInnerSpec
        m_iX = X
        m_iY = Y
        m_iW = W
        m_iH = H
        m_sColor = Color
        m_iFontSize = FontSize
        m_iItemType = ItemType
        m_iShowTitle = ShowTitle
        m_sTitle = Title
        m_Img = Img
        m_iGridTitleBold = GridTitleBold
        m_sGridTitleColor = GridTitleColor
        m_sGridTitleBgColor = GridTitleBgColor
        m_sGridContentColor = GridContentColor
        m_sGridContentBgColor = GridContentBgColor
        m_iAutoHeight = AutoHeight
        m_sGridColsW = GridColsW

        m_bExistsDb = Not (m_iListItemId = 0)

    End Sub

    ''' <summary>
    ''' Setting the id here does not change the stored flag; only Init derives that flag from the
    ''' id.
    ''' </summary>
    Public Property ListItemId() As Integer
        Get
            Return m_iListItemId
        End Get
        Set(ByVal value As Integer)
            m_iListItemId = value
        End Set
    End Property

    Public Property ListId() As Integer
        Get
            Return m_iListId
        End Get
        Set(ByVal value As Integer)
            m_iListId = value
        End Set
    End Property

    Public Property FldIndex() As Integer
        Get
            Return m_iFldIndex
        End Get
        Set(ByVal value As Integer)
            m_iFldIndex = value
        End Set
    End Property

    Public Property Mode() As Integer
        Get
            Return m_iMode
        End Get
        Set(ByVal value As Integer)
            m_iMode = value
        End Set
    End Property

    Public Property TabId() As Integer
        Get
            Return m_iTabId
        End Get
        Set(ByVal value As Integer)
            m_iTabId = value
        End Set
    End Property

    Public Property FldId() As Integer
        Get
            Return m_iFldId
        End Get
        Set(ByVal value As Integer)
            m_iFldId = value
        End Set
    End Property

    Public Property SysVar() As String
        Get
            Return m_sSysVar
        End Get
        Set(ByVal value As String)
            m_sSysVar = value
        End Set
    End Property

    Public Property ConstContent() As String
        Get
            Return m_sConstContent
        End Get
        Set(ByVal value As String)
            m_sConstContent = value
        End Set
    End Property

    Public Property PreviewContent() As String
        Get
            Return m_sPreviewContent
        End Get
        Set(ByVal value As String)
            m_sPreviewContent = value
        End Set
    End Property

    Public Property CustomContent() As String
        Get
            Return m_sCustomContent
        End Get
        Set(ByVal value As String)
            m_sCustomContent = value
        End Set
    End Property

    Public Property CustomContentInnerSpec() As String
        Get
            Return m_sCustomContentInnerSpec
        End Get
        Set(ByVal value As String)
            m_sCustomContentInnerSpec = value
        End Set
    End Property

    Public Property X() As Integer
        Get
            Return m_iX
        End Get
        Set(ByVal value As Integer)
            m_iX = value
        End Set
    End Property

    Public Property Y() As Integer
        Get
            Return m_iY
        End Get
        Set(ByVal value As Integer)
            m_iY = value
        End Set
    End Property

    Public Property W() As Integer
        Get
            Return m_iW
        End Get
        Set(ByVal value As Integer)
            m_iW = value
        End Set
    End Property

    Public Property H() As Integer
        Get
            Return m_iH
        End Get
        Set(ByVal value As Integer)
            m_iH = value
        End Set
    End Property

    Public Property Color() As String
        Get
            Return m_sColor
        End Get
        Set(ByVal value As String)
            m_sColor = value
        End Set
    End Property

    Public Property FontSize() As Integer
        Get
            Return m_iFontSize
        End Get
        Set(ByVal value As Integer)
            m_iFontSize = value
        End Set
    End Property

    Public Property ItemType() As Integer
        Get
            Return m_iItemType
        End Get
        Set(ByVal value As Integer)
            m_iItemType = value
        End Set
    End Property

    Public Property ShowTitle() As Integer
        Get
            Return m_iShowTitle
        End Get
        Set(ByVal value As Integer)
            m_iShowTitle = value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return m_sTitle
        End Get
        Set(ByVal value As String)
            m_sTitle = value
        End Set
    End Property

    Public Property Img() As Byte()
        Get
            Return m_Img
        End Get
        Set(ByVal value As Byte())
            m_Img = value
        End Set
    End Property

    Public Property GridTitleBold() As Integer
        Get
            Return m_iGridTitleBold
        End Get
        Set(ByVal value As Integer)
            m_iGridTitleBold = value
        End Set
    End Property

    Public Property GridTitleColor() As String
        Get
            Return m_sGridTitleColor
        End Get
        Set(ByVal value As String)
            m_sGridTitleColor = value
        End Set
    End Property

    Public Property GridTitleBgColor() As String
        Get
            Return m_sGridTitleBgColor
        End Get
        Set(ByVal value As String)
            m_sGridTitleBgColor = value
        End Set
    End Property

    Public Property GridContentColor() As String
        Get
            Return m_sGridContentColor
        End Get
        Set(ByVal value As String)
            m_sGridContentColor = value
        End Set
    End Property

    Public Property GridContentBgColor() As String
        Get
            Return m_sGridContentBgColor
        End Get
        Set(ByVal value As String)
            m_sGridContentBgColor = value
        End Set
    End Property

    Public Property AutoHeight() As Integer
        Get
            Return m_iAutoHeight
        End Get
        Set(ByVal value As Integer)
            m_iAutoHeight = value
        End Set
    End Property

    Public Property GridColsW() As String
        Get
            Return m_sGridColsW
        End Get
        Set(ByVal value As String)
            m_sGridColsW = value
        End Set
    End Property

    '数据库操作函数
    Private Function Add(ByVal dba As CLDBCommon.IDBAccessor) As Boolean

        ' A preset nonzero id is kept. Otherwise one id is taken from the system id sequence for
        ' list items, and a failure there returns before any insert.
        If m_iListItemId = 0 Then
            m_iListItemId = DBPub.GetSysId(m_oDba, CESENUM_SYSID.SysIdMbListItemId, 1)
            If Not m_err.CheckExecIsOk(DBPub) Then Return False
        End If
        ' The position starts at -1 and is incremented before each use, giving 27 consecutive
        ' positions, 0 to 26, in column order. A new column only needs one more line here, because
        ' the positions follow on by themselves.
        Dim iFldId As Integer = -1

        Dim params As New CLDBCommon.cESParams
        iFldId += 1 : params.SetInt(iFldId, "ListItemId", m_iListItemId)
        iFldId += 1 : params.SetInt(iFldId, "ListId", m_iListId)
        iFldId += 1 : params.SetInt(iFldId, "FldIndex", m_iFldIndex)
        iFldId += 1 : params.SetInt(iFldId, "Mode", m_iMode)
        iFldId += 1 : params.SetInt(iFldId, "TabId", m_iTabId)
        iFldId += 1 : params.SetInt(iFldId, "FldId", m_iFldId)
        iFldId += 1 : params.SetText(iFldId, "SysVar", m_sSysVar)
        iFldId += 1 : params.SetText(iFldId, "ConstContent", m_sConstContent)
        iFldId += 1 : params.SetText(iFldId, "PreviewContent", m_sPreviewContent)
        iFldId += 1 : params.SetText(iFldId, "CustomContent", m_sCustomContent)
        iFldId += 1 : params.SetText(iFldId, "CustomContentInnerSpec", m_sCustomContentInnerSpec)
        iFldId += 1 : params.SetInt(iFldId, "X", m_iX)
        iFldId += 1 : params.SetInt(iFldId, "Y", m_iY)
        iFldId += 1 : params.SetInt(iFldId, "W", m_iW)
        iFldId += 1 : params.SetInt(iFldId, "H", m_iH)
        iFldId += 1 : params.SetText(iFldId, "Color", m_sColor)
        iFldId += 1 : params.SetInt(iFldId, "FontSize", m_iFontSize)
        iFldId += 1 : params.SetInt(iFldId, "ItemType", m_iItemType)
        iFldId += 1 : params.SetInt(iFldId, "ShowTitle", m_iShowTitle)
        iFldId += 1 : params.SetText(iFldId, "Title", m_sTitle)
        iFldId += 1 : params.SetInt(iFldId, "GridTitleBold", m_iGridTitleBold)
        iFldId += 1 : params.SetText(iFldId, "GridTitleColor", m_sGridTitleColor)
        iFldId += 1 : params.SetText(iFldId, "GridTitleBgColor", m_sGridTitleBgColor)
        iFldId += 1 : params.SetText(iFldId, "GridContentColor", m_sGridContentColor)
        iFldId += 1 : params.SetText(iFldId, "GridContentBgColor", m_sGridContentBgColor)
        iFldId += 1 : params.SetInt(iFldId, "AutoHeight", m_iAutoHeight)
        iFldId += 1 : params.SetText(iFldId, "GridColsW", m_sGridColsW)
        ' The image column is not part of this insert; it is written afterwards with a separate
        ' blob call.
        If Not dba.InsertTable("Es_MbListItem", params) Then
            m_err.CheckExecIsOk(dba, Me.ToString)
            Return False
        End If

        ' The blob call takes a file path rather than bytes, so the image is first written to a
        ' fixed temporary file.
        Dim blobParams As New CLDBCommon.cESParams, sBlobTmpParams As New CLDBCommon.cESParams
        Const sBlobTmpParamFldName As String = "Img"
        Dim sTmpDir As String
        Dim sTmpFullFile As String
        If Not Img Is Nothing AndAlso Img.Length > 0 Then
            ' The temporary path is {workDir}\extmp\ListItemSaveImg.jpg, and the extmp folder is
            ' created on first use.
            sTmpDir = String.Format("{0}\extmp", m_oConnState.loginInfo.workDir)
            sTmpFullFile = String.Format("{0}\extmp\ListItemSaveImg.jpg", m_oConnState.loginInfo.workDir)
            If Not FileIO.FileSystem.DirectoryExists(sTmpDir) Then
                FileIO.FileSystem.CreateDirectory(sTmpDir)
            End If
            ' An older copy must be deleted first, because FileMode.CreateNew throws when the file
            ' already exists.
            If FileIO.FileSystem.FileExists(sTmpFullFile) Then
                FileIO.FileSystem.DeleteFile(sTmpFullFile)
            End If

            Dim sw As New IO.FileStream(sTmpFullFile, IO.FileMode.CreateNew)
            Using sw
                sw.Write(Me.Img, 0, Me.Img.Length)
            End Using
            ' blobParams names the Img column at position 0 together with the temporary file path.
            ' The params from the insert are passed as the second set.
            blobParams.SetBlob(0, sBlobTmpParamFldName, sTmpFullFile) : dba.SetBlob("Es_MbListItem", blobParams, params)
            ' When this returns False, the row insert has already run, but Save returns before its
            ' commit.
            If Not m_err.CheckExecIsOk(dba, Me.ToString) Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the object from the current recordset row. The image blob is first dumped to
    ''' {workDir}\item_{id}.jpg (for example item_42.jpg for ListItemId 42), then loaded into bytes
    ''' and the file deleted. If no file exists after the read, the image stays Nothing. Ending with
    ''' Init marks a row with a nonzero id as stored.
    ''' </summary>
    Public Sub SetPropFromRs(ByVal rs As CLDBCommon.IESRecordset)
        Dim iListItemId As Integer = rs.fieldsInt("ListItemId")

        Dim tmpObj As Object

        Dim sDir As String = String.Format("{0}", m_oConnState.loginInfo.workDir)
        Dim sSvrFullName As String = String.Format("{0}\item_{1}.jpg", m_oConnState.loginInfo.workDir, iListItemId)

        ' The work directory is created if missing, so the blob read has a target folder.
        If Not FileIO.FileSystem.DirectoryExists(sDir) Then
            FileIO.FileSystem.CreateDirectory(sDir)
        End If
        ' A leftover file is removed first, so any file found after ReadBlobToFile comes from this
        ' row and not from an earlier read.
        If FileIO.FileSystem.FileExists(sSvrFullName) Then
            FileIO.FileSystem.DeleteFile(sSvrFullName)
        End If

        Dim tmpImg As Byte() = Nothing
        Dim bRet As Boolean = True
        rs.ReadBlobToFile("Img", sSvrFullName, bRet)

        If FileIO.FileSystem.FileExists(sSvrFullName) Then
            Dim sr As New IO.FileStream(sSvrFullName, IO.FileMode.Open)
            ' The file length is converted with CInt, so a file longer than Integer.MaxValue bytes
            ' throws an overflow here.
            Dim bytHere As Byte() = New Byte(CInt(sr.Length) - 1) {}
            Using sr
                sr.Read(bytHere, 0, CInt(sr.Length))
            End Using
            tmpImg = bytHere
            FileIO.FileSystem.DeleteFile(sSvrFullName)
        End If
        tmpObj = rs.fields("Img")
        Me.Init(rs.fieldsInt("ListItemId"), rs.fieldsInt("ListId"), rs.fieldsInt("FldIndex"), rs.fieldsInt("Mode"), rs.fieldsInt("TabId"), rs.fieldsInt("FldId"), rs.fieldsText("SysVar"), rs.fieldsText("ConstContent"), rs.fieldsText("PreviewContent"), rs.fieldsText("CustomContent"), rs.fieldsText("CustomContentInnerSpec"), rs.fieldsInt("X"), rs.fieldsInt("Y"), rs.fieldsInt("W"), rs.fieldsInt("H"), rs.fieldsText("Color"), rs.fieldsInt("FontSize"), rs.fieldsInt("ItemType"), rs.fieldsInt("ShowTitle"), rs.fieldsText("Title"), tmpImg, rs.fieldsInt("GridTitleBold"), rs.fieldsText("GridTitleColor"), rs.fieldsText("GridTitleBgColor"), rs.fieldsText("GridContentColor"), rs.fieldsText("GridContentBgColor"), rs.fieldsInt("AutoHeight"), rs.fieldsText("GridColsW"))
    End Sub

    ''' <summary>
    ''' Looks up a field id in the ES_v_RTFS view and returns its qualified name as DtName.FldName,
    ''' plus StdName; for example DtName Orders and FldName Qty give "Orders.Qty". An id with no row
    ''' still returns True and leaves both outputs unchanged, so callers must preset them. Failures
    ''' return False with the error in m_err: COM errors as thrown, other errors under code 20908.
    ''' </summary>
    Public Function GeRtfsFullName(ByVal RtfId As Integer, ByRef sFullName As String, Optional ByRef StdName As String = Nothing) As Boolean
        Try
            m_err.Reset()

            Dim p As New CLDBCommon.cESParams
            p.SetInt(0, "RtfId", RtfId)
            Dim rs As CLDBCommon.IESRecordset = m_oDba.SelectTable("ES_v_RTFS", "DtName,FldName,StdName", p)
            If Not m_err.CheckExecIsOk(Me.m_oDba, Me.ToString) Then Return False
            If rs.eof Then Return True
            sFullName = rs.fieldsText("DtName") & "." & rs.fieldsText("FldName")
            StdName = rs.fieldsText("StdName")
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20908, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reverse of GeRtfsFullName: it splits the name at dots, queries ES_v_RTFS by the first two
    ''' parts, and returns the field id and its table id. Nothing or empty input, or no matching
    ''' row, returns True with the outputs untouched. A name without a dot makes fNames(1) throw,
    ''' which the catch turns into error 20908 and False. Parts after a second dot are ignored.
    ''' </summary>
    Public Function getRtfIdByFullName(ByVal sFullName As String, ByRef iRtfId As Integer, ByRef iRttId As Integer) As Boolean
        Try
            m_err.Reset()
            If sFullName Is Nothing Or sFullName = "" Then Return True
            Dim fNames() As String = sFullName.Split(New Char() {"."c})

            Dim p As New CLDBCommon.cESParams
            p.SetText(0, "DtName", fNames(0))
            p.SetText(1, "FldName", fNames(1))

            Dim rs As CLDBCommon.IESRecordset = m_oDba.SelectTable("ES_v_RTFS", "RttId,RtfId", p)
            If Not m_err.CheckExecIsOk(Me.m_oDba, Me.ToString) Then Return False
            If rs.eof Then Return True
            iRtfId = rs.fieldsInt("RtfId")
            iRttId = rs.fieldsInt("RttId")
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20908, ex.Message)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Only inserts. A new object goes through Add and then the transaction is committed. An object
    ''' already marked as stored returns True at once without writing anything. An Add failure
    ''' returns before the commit.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            m_err.Reset()
            If Not m_bExistsDb Then
                If Not Add(m_oDba) Then Return False
            Else
                Return True
            End If
            If Not m_oDba.CommitTrans Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString)
                Return False
            End If
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20900, ex.Message)
        End Try
        Return False
    End Function

    '以下为xml操作函数

    Public Function ToXml(ByRef xml As String) As Boolean
        ' Serialises the item to one MbListItem element string. The database ids ListItemId,
        ' ListId, TabId and FldId are not written. FldId is exported as its FullName, so FromXml
        ' can resolve it back to ids by name; an id with no row gives an empty FullName. Integer
        ' properties reach SetAttribute through implicit string conversion.
        Try
            Dim xmlDoc As New XmlDocument

            Dim sFullName As String = ""
            If Not GeRtfsFullName(Me.FldId, sFullName) Then
                m_err.SetError(Me.ErrNumber, Me.ErrDescription) : Return False
            End If

            Dim sImgDateText As String = ""
            ' No image gives an empty attribute, which FromXml reads back as Nothing.
            If Me.Img IsNot Nothing AndAlso Me.Img.Length > 0 Then
                sImgDateText = System.Convert.ToBase64String(Img)
            End If

            Dim node As XmlElement = xmlDoc.CreateElement("MbListItem")
            With node
                .SetAttribute("FldIndex", FldIndex)
                .SetAttribute("Mode", Mode)
                .SetAttribute("FullName", sFullName)
                .SetAttribute("SysVar", SysVar)
                .SetAttribute("ConstContent", ConstContent)
                .SetAttribute("PreviewContent", PreviewContent)
                .SetAttribute("CustomContent", CustomContent)
                .SetAttribute("CustomContentInnerSpec", CustomContentInnerSpec)
                .SetAttribute("X", X)
                .SetAttribute("Y", Y)
                .SetAttribute("W", W)
                .SetAttribute("H", H)
                .SetAttribute("Color", Color)
                .SetAttribute("FontSize", FontSize)
                .SetAttribute("ItemType", ItemType)
                .SetAttribute("ShowTitle", ShowTitle)
                .SetAttribute("Title", Title)
                .SetAttribute("Img", sImgDateText)
                .SetAttribute("GridTitleBold", GridTitleBold)
                .SetAttribute("GridTitleColor", GridTitleColor)
                .SetAttribute("GridTitleBgColor", GridTitleBgColor)
                .SetAttribute("GridContentColor", GridContentColor)
                .SetAttribute("GridContentBgColor", GridContentBgColor)
                .SetAttribute("AutoHeight", AutoHeight)
                .SetAttribute("GridColsW", GridColsW)
            End With

            Dim cbsGrids As New EsMbListItemGrids(Me.m_oConnState)
            Dim xmlGrid As String = ""
            ' Grid rows are nested only when GetByListItemId returns True, and their XML becomes
            ' the element's inner XML. FromXml looks for a MbListItemGrids child there.
            If cbsGrids.GetByListItemId(Me.ListItemId) Then
                If Not cbsGrids.ToXml(xmlGrid) Then m_err.SetError(cbsGrids.ErrNumber, cbsGrids.ErrDescription) : Return False
                node.InnerXml = xmlGrid
            End If

            xml = node.OuterXml

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Imports an element written by ToXml as a new row under list iListId, then imports its grids.
    ''' Save must run before the grids import, because Add assigns the new ListItemId that the grids
    ''' are attached to. A Nothing node returns True without saving anything.
    ''' </summary>
    Public Function FromXml(ByRef node As XmlElement, ByVal iListId As Integer, ByVal tabs As ESRtTables, Optional ByVal stdList As ESStdList = Nothing) As Boolean

        Try
            If node Is Nothing Then Return True

            Dim sFullName As String = ""
            Dim iRtfId As Integer = 0, iRttId As Integer = 0
            sFullName = node.GetAttribute("FullName")
            ' The result is not checked. An unknown or empty FullName leaves both ids at 0, and a
            ' lookup failure does not stop the import.
            getRtfIdByFullName(sFullName, iRtfId, iRttId)

            ' Clearing the id makes Add take a fresh one. The insert itself happens only while
            ' m_bExistsDb is false, and this method does not set that flag.
            Me.m_iListItemId = 0
            Me.m_iListId = iListId
            ' Integer attributes are converted implicitly. A missing or non-numeric attribute
            ' reads as text that cannot convert, so it throws, and the catch returns False with
            ' error -1.
            Me.m_iFldIndex = node.GetAttribute("FldIndex")
            Me.m_iMode = node.GetAttribute("Mode")
            Me.m_iTabId = iRttId
            Me.m_iFldId = iRtfId
            Me.m_sSysVar = node.GetAttribute("SysVar")
            Me.m_sConstContent = node.GetAttribute("ConstContent")
            Me.m_sPreviewContent = node.GetAttribute("PreviewContent")
            Me.m_sCustomContent = node.GetAttribute("CustomContent")
            ' Table definitions take precedence over the standard list for rewriting name tokens
            ' to id tokens. If both are Nothing, the stdList overload throws on the missing list
            ' and the import fails through the catch.
            If Not tabs Is Nothing Then
                Me.m_sCustomContentInnerSpec = GetCustomContentInnerSpec(Me.m_sCustomContent, tabs)
            Else
                Me.m_sCustomContentInnerSpec = GetCustomContentInnerSpec(Me.m_sCustomContent, stdList)
            End If
            Me.m_iX = node.GetAttribute("X")
            Me.m_iY = node.GetAttribute("Y")
            Me.m_iW = node.GetAttribute("W")
            Me.m_iH = node.GetAttribute("H")
            Me.m_sColor = node.GetAttribute("Color")
            Me.m_iFontSize = node.GetAttribute("FontSize")
            Me.m_iItemType = node.GetAttribute("ItemType")
            Me.m_iShowTitle = node.GetAttribute("ShowTitle")
            Me.m_sTitle = node.GetAttribute("Title")

            ' These grid style attributes are optional, so XML without them still imports. When
            ' one is absent the current field value is kept, which on a fresh object is the
            ' field's initial default.
            If node.HasAttribute("GridTitleBold") Then
                Me.m_iGridTitleBold = node.GetAttribute("GridTitleBold")
            End If
            If node.HasAttribute("GridTitleColor") Then
                Me.m_sGridTitleColor = node.GetAttribute("GridTitleColor")
            End If
            If node.HasAttribute("GridTitleBgColor") Then
                Me.m_sGridTitleBgColor = node.GetAttribute("GridTitleBgColor")
            End If
            If node.HasAttribute("GridContentColor") Then
                Me.m_sGridContentColor = node.GetAttribute("GridContentColor")
            End If
            If node.HasAttribute("GridContentBgColor") Then
                Me.m_sGridContentBgColor = node.GetAttribute("GridContentBgColor")
            End If
            If node.HasAttribute("AutoHeight") Then
                Me.m_iAutoHeight = node.GetAttribute("AutoHeight")
            End If
            If node.HasAttribute("GridColsW") Then
                Me.m_sGridColsW = node.GetAttribute("GridColsW")
            End If

            Dim sImgDateText As String = ""
            sImgDateText = node.GetAttribute("Img")

            ' Invalid Base64 makes FromBase64String throw a FormatException, which fails the
            ' import through the catch.
            If Not sImgDateText Is Nothing AndAlso sImgDateText.Length > 0 Then
                Me.Img = System.Convert.FromBase64String(sImgDateText)
            Else
                Me.Img = Nothing
            End If

            If Not Save() Then Return False

            Dim cbsdt As New EsMbListItemGrids(Me.m_oConnState)
            ' SelectSingleNode returns Nothing when there is no MbListItemGrids child, and that
            ' Nothing is passed to the grids import as it is.
            Dim cbsNode As XmlElement = CType(node.SelectSingleNode("MbListItemGrids"), XmlElement)
            If Not cbsdt.FromXml(cbsNode, Me.m_iListItemId) Then m_err.SetError(cbsdt.ErrNumber, cbsdt.ErrDescription) : Return False

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Rewrites tokens of the form {ListName.FieldName} to {ListId.FieldId} for each field in the
    ''' standard list. For example, with list name Orders and id 3, and field Qty with id 7,
    ''' "{Orders.Qty}" becomes "{3.7}". Unlike the tables overload it has no empty-content check, so
    ''' Nothing content throws when the list has fields.
    ''' </summary>
    Private Function GetCustomContentInnerSpec(ByVal content As String, ByVal stdList As ESStdList) As String
        Dim l As Integer = 0
        For l = 0 To stdList.CountListFld - 1
            content = content.Replace("{" & stdList.Name & "." & stdList.ListFld(l).FldName & "}", "{" & stdList.Id & "." & stdList.ListFld(l).FldId & "}")
        Next
        Return content
    End Function

    ''' <summary>
    ''' Rewrites {RealName.FieldName} tokens to {TableId.FieldId} for every field of every table,
    ''' then renames three system variable labels to their sysVar names. Empty or Nothing content
    ''' returns an empty string.
    ''' </summary>
    Private Function GetCustomContentInnerSpec(ByVal content As String, ByVal tabs As ESRtTables) As String
        If String.IsNullOrEmpty(content) Then Return ""

        Dim iTabNum As Integer = tabs.Count

        ' The two arrays are paired by index, so their entries must stay in the same order.
        ' Replacement works on bare text, so "{系统变量.填报日期}" becomes "{sysVar.SysFillDay}" with its
        ' braces kept.
        Dim aryOldSysFld() As String = "系统变量.表单摘要;系统变量.填报日期;系统变量.填报时间".Split(";")
        Dim aryNewSysFld() As String = "sysVar.SysRcDesc;sysVar.SysFillDay;sysVar.SysFillTime".Split(";")

        Dim l As Integer
        Dim m As Integer
        Dim n As Integer
        Dim oldFld As String
        Dim newFld As String
        Dim oField As ESRtField
        Dim iFieldNum As Integer
        Dim otab As ESRtTable
        Dim iTableId As Integer
        Dim strTableName As String

        ' Each table adds one pattern per field. For example, a table with RealName Orders and Id
        ' 5 and a field Qty with Id 12 turns "{Orders.Qty}" into "{5.12}".
        For m = 0 To iTabNum - 1
            otab = tabs.Item(m)
            strTableName = otab.RealName
            iTableId = otab.Id
            iFieldNum = otab.Fields.Count

            For l = 0 To iFieldNum - 1
                oField = otab.Fields.Item(l)
                oldFld = "{" & strTableName & "." & oField.Name & "}"
                newFld = "{" & iTableId & "." & oField.Id & "}"
                content = content.Replace(oldFld, newFld)
            Next
        Next

        ' The system labels are replaced only after all table-field tokens have been rewritten.
        For n = 0 To aryNewSysFld.Length - 1
            content = content.Replace(aryOldSysFld(n), aryNewSysFld(n))
        Next

        Return content
    End Function

End Class
