' Exposes a COM-visible object that connects to a server and then creates and saves a new case in
' one call. conn must run first, because it fills thisConn, which NewCase reads and changes.
' NewCase builds a book from a template id, optionally seeded from XML by MakeTransPara_ and
' checked for empty required fields. It writes a record file into a temporary folder, saves
' through cESM and returns a message for the server. Failures are reported as a False result, with
' details left in the error fields that errNumber and errDesc return.
Imports ESBasic
Imports ESBasic.Helpers

Imports ESCalCln10
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography
Imports ESCal3

Imports System.Runtime.InteropServices
Imports CLDBCommon
Imports CLDBCommon.ESInterface
Imports ESWebBook12.EsApi.EsApiHelper

#If DUPLICATE_COPY Then ' 011's ESWebTypes.vb holds the built copy
''' <summary>
''' Negative members are the hidden or read-only styles; zero and up are the editable or special
''' input kinds.
''' </summary>
Public Enum editStyle
    DisplayNone = -5
    VisibitiHidden = -4
    hiddenV = -3
    cantEdit = -1
    textbox = 0
    dropdown = 1
    tree = 2
    list = 3
    dynamic = 4
    k2dBarcodeUseTypeEncode = 5
    k2dBarcodeUseTypeDecode = 6
    sign = 7
    infoCollection = 8
End Enum
#End If


''' <summary>
''' The three constants below supply the class, interface and events GUIDs that COM registration
''' uses.
''' </summary>
<ComClass(ESWebBook.ClassId, ESWebBook.InterfaceId, ESWebBook.EventsId)> _
Public Class ESWebBook

    Public Const ClassId As String = "A84271BA-84F7-471C-BF60-2DA7B0AAEC18"
    Public Const InterfaceId As String = "E32E9BA4-D99C-49BD-8939-9535E8CBE729"
    Public Const EventsId As String = "DC2CD103-8307-4BC7-960A-0EDD464FFE4D"

    ''' <summary>
    ''' Set by pushErr_ on each failure and read back by COM callers after a method returns False.
    ''' </summary>
    Private _errNumber As Integer
    Private _errDesc As String

    Private thisConn As connInfo

    Public Sub New()
        MyBase.New()
    End Sub
#Region "error"
    Public Function errNumber() As Integer
        Return _errNumber
    End Function
    Public Function errDesc() As String
        Return _errDesc
    End Function
    Private Sub ResetErr_()
        _errNumber = 0
        _errDesc = ""
    End Sub
    Private Sub pushErr_(ByVal num As Integer, ByVal desc As String)
        _errNumber = num
        _errDesc = desc
    End Sub

#End Region


    Public Function conn(server As String, port As Integer) As Boolean
        Try
            ' Replaces any earlier connection state, so calling conn again starts over with a new
            ' state.
            thisConn.m_stateForEsCore3 = DBHelper.GetConnBeforeLogin(server, port, "", "")
            thisConn.m_stateForEsCore3.loginInfo.appNo = 3
            thisConn.m_stateForEsCore3.loginInfo.workDir = AppDomain.CurrentDomain.BaseDirectory + "Temp"
            Return True
        Catch ex As COMException
            ' A COM failure keeps its own error code and records the declaring type and method
            ' that raised it.
            pushErr_(ex.ErrorCode, ex.TargetSite.DeclaringType.FullName + "." + ex.TargetSite.Name + ": " + ex.Message)
            Return False
        Catch ex As Exception
            pushErr_(-64, ex.Message)
            Return False
        Finally
        End Try
    End Function

    Private m_oBook As WebBook

    Public Function NewCase(db As String, rtId As String, userId As Integer, ByRef wiMsgToServer As String, Optional ByVal initData As String = "", Optional ByVal appId As Integer = 0, Optional ByVal validNotNull As Boolean = False) As Boolean
        Dim m_oESM As New cESM
        Dim rcDir As String = ""
        Try
            ' The local database is rebuilt only when the database name changes, so a new appId
            ' passed with the same db is not applied.
            If (Me.thisConn.m_stateForEsCore3.db <> db) Then
                Me.thisConn.m_stateForEsCore3.db = db
                Me.thisConn.m_stateForEsCore3.loginInfo.appId = appId
                Global.ESWeb10.ESWeb10.localDB.NewDB(thisConn, "", True)
            End If
            Me.thisConn.m_stateForEsCore3.loginInfo.userId = userId
            wiMsgToServer = ""
            ' A new WebBook replaces m_oBook on every call.
            Me.m_oBook = New WebBook(Me.thisConn, Me.thisConn.localDba)
            Dim bInfo As New BookProp(False, rtId, "", "", False)
            Dim transPara As Hashtable = Nothing
            ' With empty initData, transPara stays Nothing and hasTransData stays False.
            If initData.Length > 0 Then
                transPara = New Hashtable
                MakeTransPara_(transPara, initData)

                bInfo.hasTransData = transPara.Count > 0
            End If
            Dim oBook As BaseBook = Me.m_oBook.NewBook(bInfo, userId, "", "", transPara, False, False)
            ' NewBook signals failure through its error fields rather than by throwing, so they
            ' are checked here.
            If (Me.m_oBook.errNumber <> 0) Then
                pushErr_(Me.m_oBook.errNumber, Me.m_oBook.errDesc)
                Return (False)
            End If
            If (Not oBook.xl_2_localDb("", False, Nothing)) Then
                ' Thrown errors end up in the generic catch and are reported with code -124.
                Throw New Exception(oBook.ErrDescription)
            End If
            If (validNotNull) Then
                Dim reports As New ArrayList
                Dim bR As Boolean
                Dim sheetNo As Integer
                ' The call's result only says whether the check ran; bR holds whether the required
                ' fields passed.
                If Not oBook.ValidNotNull_(bR, sheetNo, reports) Then
                    Throw New Exception(oBook.ErrDescription)
                End If
                If Not bR Then
                    Throw New Exception("valid not null fail")
                End If
            End If


            ' The folder name joins seconds since midnight with a random fraction, for example
            ' Temp/45296.75 followed by 0.7055475, so repeated calls rarely collide.
            rcDir = Me.thisConn.m_stateForEsCore3.loginInfo.workDir & "/" & Timer & Rnd()
            If Not Directory.Exists(rcDir) Then
                Directory.CreateDirectory(rcDir)
            End If

            Dim sRcBody As String = ""
            Dim rcBody As String = oBook.CreateRcFile(rcDir, True, sRcBody, "")
            ' A non-empty sRcBody carries error text from CreateRcFile, so the partly written
            ' files are removed first.
            If Not String.IsNullOrEmpty(sRcBody) Then
                oBook.DeleteRcFile(rcDir)
                Throw New Exception(sRcBody)
            End If
            m_oESM.Connect(Me.thisConn.m_stateForEsCore3, "", Me.thisConn.localDBKey)
            Dim sMsg As String = ""
            Dim newRcV As String = ""
            Dim rcWiId As String = ""
            ' On a failed save, the barcode images and record files are removed before the error
            ' is recorded.
            If Not m_oESM.CaseSave(oBook.BookProp.kk, oBook.BookProp.RtId, oBook.BookProp.RcId, sMsg, "", "", rcWiId, oBook.BookProp.IsNew, oBook.BookProp.WiId, oBook.BookProp.wftId, oBook.BookProp.wftName, False, userId, newRcV, oBook.BookProp.bWiIsReadOnly, rcBody, "", False) Then
                Me.DeleteBarcodeImg(oBook.BookProp.RtId, oBook.BookProp.RcId)
                oBook.DeleteRcFile(rcDir)
                pushErr_(m_oESM.ErrNumber, m_oESM.ErrDescription)
                Return (False)
            End If
            Me.DeleteBarcodeImg(oBook.BookProp.RtId, oBook.BookProp.RcId)
            oBook.DeleteRcFile(rcDir)

            ' The book's own work item id is added to the rcWiId list, using a comma as the
            ' separator.
            If Not String.IsNullOrEmpty(oBook.BookProp.WiId) Then
                pubfunc.f_appItemToList(oBook.BookProp.WiId, rcWiId, ",", True)
            End If
            ' With no work item ids, wiMsgToServer keeps the empty value set earlier.
            If (Not String.IsNullOrEmpty(rcWiId)) Then
                Dim imm As New ImMsg
                wiMsgToServer = imm.GetWiMsg2ESServer(Me.thisConn, rcWiId)
            End If
            Return True

        Catch ex As COMException
            pushErr_(ex.ErrorCode, ex.TargetSite.DeclaringType.FullName + "." + ex.TargetSite.Name + ": " + ex.Message)
            Return False
        Catch ex As Exception
            pushErr_(-124, ex.Message)
            Return False
        Finally
            m_oESM = Nothing
            ' This cleanup also runs after the Return statements above, and any failure to delete
            ' the folder is ignored.
            If rcDir.Length > 0 Then
                Try
                    If Directory.Exists(rcDir) Then
                        Directory.Delete(rcDir, True)
                    End If
                Catch ex As Exception
                End Try
            End If
        End Try

    End Function


#Region "trans"


    ''' <summary>
    ''' The expected shape is root, then sheets, then records, then fields, each field holding
    ''' attributes i and v. Values are grouped by key in document order, so two records with field
    ''' i="a" and values 1 and 2 give "a" → {"1","2"}. A missing attribute gives an empty string.
    ''' </summary>
    Private Sub MakeTransPara_(ByRef TransPara As Hashtable, ByVal data As String)
        If (data Is Nothing) Then
            Exit Sub
        End If
        If (data.Length = 0) Then
            Exit Sub
        End If
        Dim xmlDoc As New System.Xml.XmlDocument
        ' Turning off the resolver keeps external entities and DTDs from being fetched while the
        ' XML loads.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(data)
        Dim xRoot As System.Xml.XmlElement = xmlDoc.DocumentElement
        Dim k As String
        Dim v As String
        For Each oSheetEle As XmlElement In xRoot
            For Each oRecordEle As XmlElement In oSheetEle.ChildNodes
                For Each ofieldEle As XmlElement In oRecordEle.ChildNodes
                    k = ofieldEle.GetAttribute("i")
                    v = ofieldEle.GetAttribute("v")
                    Dim arrV As ArrayList
                    If TransPara.ContainsKey(k) Then
                        arrV = CType(TransPara.Item(k), ArrayList)
                    Else
                        arrV = New ArrayList
                        TransPara.Add(k, arrV)
                    End If
                    arrV.Add(v)
                Next
            Next

        Next
    End Sub
#End Region


    Private Sub DeleteBarcodeImg(ByVal rtId As String, ByVal rcId As String)
        Try
            ' Only the top level of the C: drive is searched.
            Dim files() As String = Directory.GetFiles("c:\")
            For i As Integer = 0 To files.Length - 1
                Dim filePath As String = files(i)
                ' Removing the first three characters ("c:\") leaves just the file name. With rtId
                ' "12" and rcId "AB", names starting with "12_ab" are deleted. Only rcId is
                ' lowercased, and the comparison is case-sensitive.
                Dim p As String = filePath.Substring(3)
                If (p.StartsWith(rtId + "_" + rcId.ToLower)) Then
                    File.Delete(filePath)
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

End Class
