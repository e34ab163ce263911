' A modal form that enrolls fingerprint templates from a reader through two COM components, whose
' ProgIDs are read from fpInterfaces.xml in the assembly's folder. Load binds the device and asks
' the app component for the image and template sizes, which set the size of every buffer. The Main
' and Snd buttons start worker threads. Each thread reads three presses, extracts one feature per
' press, merges the three features into a template and keeps it as a string. The Test button
' starts a thread that matches one new press against the kept templates. Workers reach the
' controls only through Invoke wrappers, which stop once DialogResult is Cancel. Closing and
' Cancel set that value before they cancel a pending read, and OK copies the working templates to
' the public fields.
Imports System.Threading
Imports CoESFpDriverLib
Imports CoESFpAppLib
Imports System.Text
Imports System.Reflection
Imports System.Xml
Imports System.IO
Imports System.Int32
 

Friend Class frmGatherFpTmpl

#Region "变量定义"
    ''' <summary>
    ''' Driver ProgID, taken from the class element under the IFpDriver interface entry; if it stays
    ''' empty, Load returns before binding and the capture buttons stay disabled.
    ''' </summary>
    Dim sProgId As String = ""
    ''' <summary>
    ''' App ProgID, taken from the IFpApp entry; this component saves images, extracts features,
    ''' builds templates and matches them.
    ''' </summary>
    Dim sProgId1 As String = ""

    ''' <summary>
    ''' If Title is non-empty, Load uses it as the form caption.
    ''' </summary>
    Public Title As String
    Public Message As String
    ''' <summary>
    ''' Public results, filled only by cmdOk_Click; the caller reads them after the form closes, and
    ''' only when m_OK is True.
    ''' </summary>
    Public m_sMainFpTemplate As String = ""
    Public m_sSndFpTemplate As String = ""
    Public m_OK As Boolean = False


    ''' <summary>
    ''' Working templates written by the worker threads; each stays empty until a full three-press
    ''' enrollment succeeds, and a later failed attempt does not clear it.
    ''' </summary>
    Dim m_sMainFpTemplate1 As String = ""
    Dim m_sSndFpTemplate1 As String = ""
    ''' <summary>
    ''' imageX, imageY and templateSize are filled by GetSize in Load; if Load exits early they stay
    ''' 0, and the buffers sized from them are then tiny.
    ''' </summary>
    Dim imageX As Integer
    Dim imageY As Integer
    Dim templateSize As Integer
    ''' <summary>
    ''' Full path of a bitmap in the assembly folder; each captured image is written there, then
    ''' loaded and deleted by showPicture.
    ''' </summary>
    Dim picturePath As String
    ''' <summary>
    ''' Fields that the end of each worker and the cancel paths set to Nothing.
    ''' </summary>
    Dim thread1, thread2, thread3 As Thread

    ''' <summary>
    ''' Delegate shapes passed to Me.Invoke so that worker threads can change controls on the UI
    ''' thread.
    ''' </summary>
    Delegate Sub rePictureBox()
    Delegate Sub setColor(ByVal color As Color)
    Delegate Sub setButton(ByVal enable As Boolean)
    Delegate Sub showMsg(ByVal sMsg As String)

#End Region

#Region "类方法定义"
    '取指纹仪程序ID
    Private Sub getProgId()
        ' If the file or an element is missing, SelectSingleNode returns Nothing and the next call
        ' throws; the catch shows the error and closes the form, leaving the ProgIDs empty.
        Try
            Dim xmlDoc As New XmlDocument
            Dim strPath As String
            strPath = Assembly.GetExecutingAssembly().Location
            Console.WriteLine(strPath)
            strPath = Path.GetDirectoryName(strPath)
            Console.WriteLine(strPath)
            xmlDoc.Load(strPath + "\\fpInterfaces.xml")
            
            Dim elementRoot As XmlElement
            elementRoot = xmlDoc.SelectSingleNode("interfaces")
            
            Dim elementDriver As XmlElement
            ' The XPath starts with "/", so it is evaluated from the document root and does not
            ' depend on elementRoot; GetAttribute returns an empty string when progId is absent.
            elementDriver = elementRoot.SelectSingleNode("/interfaces/interface[@name ='IFpDriver']/class")
            sProgId = elementDriver.GetAttribute("progId")
            
            Dim elementApp As XmlElement
            elementApp = elementRoot.SelectSingleNode("/interfaces/interface[@name ='IFpApp']/class")
            sProgId1 = elementApp.GetAttribute("progId")
        Catch ex As Exception
            MsgBox(ResourceControl.LoadResString("R45500", "错误:") & ex.Message & _
                    ResourceControl.LoadResString("R45501", " position:") & _
                    MethodBase.GetCurrentMethod.Name)
            Me.Close()
        End Try
    End Sub
    '修改标签的文字
    Friend Sub changeLabel1(ByVal sMsg As String)
        ' Invoke runs change1 on the UI thread and blocks the worker until it finishes; the Cancel
        ' guard drops updates once closing or Cancel has begun, so no call is marshalled to a form
        ' that is going away.
        If DialogResult = Windows.Forms.DialogResult.Cancel Then
            Return
        End If
        Me.Invoke(New showMsg(AddressOf change1), sMsg)
    End Sub

    Private Sub change1(ByVal sMsg As String)
        Me.Label1.Text = sMsg
    End Sub

    Friend Sub changeLabel2(ByVal sMsg As String)
        If DialogResult = Windows.Forms.DialogResult.Cancel Then
            Return
        End If
        Me.Invoke(New showMsg(AddressOf change2), sMsg)
    End Sub

    Private Sub change2(ByVal sMsg As String)
        Me.Label2.Text = sMsg
    End Sub
    '修改标签的颜色
    Friend Sub changeLabelColor1(ByVal color As Color)
        If DialogResult = Windows.Forms.DialogResult.Cancel Then
            Return
        End If
        Me.Invoke(New setColor(AddressOf changeColor1), color)
    End Sub

    Private Sub changeColor1(ByVal color As Color)
        Me.Label1.ForeColor = color
    End Sub

    Friend Sub changeLabelColor2(ByVal color As Color)
        If DialogResult = Windows.Forms.DialogResult.Cancel Then
            Return
        End If
        Me.Invoke(New setColor(AddressOf changeColor2), color)
    End Sub

    Private Sub changeColor2(ByVal color As Color)
        Me.Label2.ForeColor = color
    End Sub
    '设置按钮
    Friend Sub setCmdMain(ByVal enable As Boolean)
        If DialogResult = Windows.Forms.DialogResult.Cancel Then
            Return
        End If
        Me.Invoke(New setButton(AddressOf setButtonCmdMain), enable)
    End Sub
    Private Sub setButtonCmdMain(ByVal enable As Boolean)
        Me.cmdMain.Enabled = enable
    End Sub
    Friend Sub setCmdSnd(ByVal enable As Boolean)
        If DialogResult = Windows.Forms.DialogResult.Cancel Then
            Return
        End If
        Me.Invoke(New setButton(AddressOf setButtonCmdSnd), enable)
    End Sub
    Private Sub setButtonCmdSnd(ByVal enable As Boolean)
        Me.cmdSnd.Enabled = enable
    End Sub
    Friend Sub setCmdTest(ByVal enable As Boolean)
        If DialogResult = Windows.Forms.DialogResult.Cancel Then
            Return
        End If
        Me.Invoke(New setButton(AddressOf setButtonCmdTest), enable)
    End Sub
    Private Sub setButtonCmdTest(ByVal enable As Boolean)
        Me.cmdTest.Enabled = enable
    End Sub
    Friend Sub setCmdReGather(ByVal enable As Boolean)
        If DialogResult = Windows.Forms.DialogResult.Cancel Then
            Return
        End If
        Me.Invoke(New setButton(AddressOf setButtonCmdReGather), enable)
    End Sub
    Private Sub setButtonCmdReGather(ByVal enable As Boolean)
        Me.cmdReGather.Enabled = enable
    End Sub
    Friend Sub setCmdOk(ByVal enable As Boolean)
        If DialogResult = Windows.Forms.DialogResult.Cancel Then
            Return
        End If
        Me.Invoke(New setButton(AddressOf setButtonCmdOk), enable)
    End Sub
    Private Sub setButtonCmdOk(ByVal enable As Boolean)
        Me.cmdOk.Enabled = enable
    End Sub
    Friend Sub setCmdCancel(ByVal enable As Boolean)
        If DialogResult = Windows.Forms.DialogResult.Cancel Then
            Return
        End If
        Me.Invoke(New setButton(AddressOf setButtonCmdCancel), enable)
    End Sub
    Private Sub setButtonCmdCancel(ByVal enable As Boolean)
        Me.cmdCancel.Enabled = enable
    End Sub
    ''' <summary>
    ''' Forces a repaint after setPicture has swapped the image; it has its own Cancel check because
    ''' showPicture calls it without one.
    ''' </summary>
    Friend Sub refreshPictureBox()
        If DialogResult = Windows.Forms.DialogResult.Cancel Then
            Return
        End If
        Dim r As New rePictureBox(AddressOf refreshPicture)
        Me.Invoke(r)
    End Sub
    Private Sub refreshPicture()
        Me.PictureBox1.Refresh()
    End Sub
    ''' <summary>
    ''' Only builds the path fingerImage.bmp next to the executing assembly; it creates no file.
    ''' </summary>
    Private Function getPicturePath() As String
        Dim sPath As String
        Dim strPath As String
        strPath = Assembly.GetExecutingAssembly().Location
        Console.WriteLine(strPath)
        strPath = Path.GetDirectoryName(strPath)
        Console.WriteLine(strPath)
        strPath = Path.Combine(strPath, "fingerImage.bmp")
        sPath = strPath

        Return sPath
    End Function

#End Region


#Region "窗体事件"
    ''' <summary>
    ''' The order matters: first resources and caption, then every action button disabled, then the
    ''' ProgIDs and the picture path; the capture buttons are enabled only after binding and sizing
    ''' succeed, and cmdCancel is never disabled here.
    ''' </summary>
    Private Sub frmGatherFpTmpl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Call ResourceControl.LoadResStrings(Me, True)

            If Not Title = "" Then
                Me.Text = Title
            End If

            Me.cmdMain.Enabled = False
            Me.cmdSnd.Enabled = False
            Me.cmdTest.Enabled = False
            Me.cmdReGather.Enabled = False
            Me.cmdOk.Enabled = False
            

            getProgId()

            picturePath = getPicturePath()

            ' If getProgId failed, either ProgID is empty, so Load exits with the capture buttons
            ' still disabled.
            If sProgId = "" Or sProgId1 = "" Then
                Exit Sub
            End If
            Dim gDriver As CoESFpDriverLib.IESFpDriver
            gDriver = CreateObject(sProgId)
            ' A BindDevice result of 0 is treated as "no reader attached": a red message appears
            ' and Load exits without sizing, so Main and Snd stay disabled.
            If (gDriver.BindDevice() = 0) Then
                ' Load runs on the UI thread, so it sets the colour directly instead of going
                ' through changeLabelColor1.
                Me.Label1.ForeColor = Color.Red
                changeLabel1(ResourceControl.LoadResString("R45502", "未检测到指纹仪接入,请连接好指纹仪!"))
                changeLabel2("")
                Exit Sub
            Else
                changeLabel1(ResourceControl.LoadResString("R45503", "指纹仪连接成功，请点击[采集主用手指]按钮"))
                Me.Label2.ForeColor = Color.Blue
            End If

            Dim gApp As CoESFpAppLib.IESFpApp
            gApp = CreateObject(sProgId1)
            ' GetSize fills the three fields through its arguments; every later buffer is sized
            ' from them.
            gApp.GetSize(imageX, imageY, templateSize)
            Me.cmdMain.Enabled = True
            Me.cmdSnd.Enabled = True
        Catch ex As Exception
            MsgBox(ResourceControl.LoadResString("R45500", "错误:") & ex.Message & _
                    ResourceControl.LoadResString("R45501", " position:") & _
                    MethodBase.GetCurrentMethod.Name)
            Me.Close()

        End Try
    End Sub
    '窗体关闭，关闭线程
    Private Sub frmGatherFpTmpl_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' DialogResult is set to Cancel first so that the worker's wrappers stop invoking. Then,
        ' if a read is in progress (cmdReGather enabled), a fresh driver object from sProgId calls
        ' CancelReadFpImage.
        Try
            DialogResult = DialogResult.Cancel

            If Me.cmdReGather.Enabled Then
                Dim iCancel As Integer = 0
                Dim gDriver As CoESFpDriverLib.IESFpDriver
                gDriver = CreateObject(sProgId)
                gDriver.CancelReadFpImage()
            End If

            ' Setting these to Nothing only drops references; it does not stop a running thread.
            thread1 = Nothing
            thread2 = Nothing
            thread3 = Nothing

        Catch ex As Exception
            MsgBox(ResourceControl.LoadResString("R45500", "错误:") & ex.Message & _
                    ResourceControl.LoadResString("R45501", " position:") & _
                    MethodBase.GetCurrentMethod.Name)
            
        End Try

    End Sub
    '主用手指
    Private Sub cmdMain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMain.Click
        ' The capture and test buttons are disabled before the thread starts, so a second click
        ' cannot start an overlapping read. The worker's Invoke calls queue until this handler
        ' returns, so the texts below show first.
        Me.PictureBox1.Image = Nothing
        Me.cmdMain.Enabled = False
        Me.cmdSnd.Enabled = False
        Me.cmdTest.Enabled = False
        Dim thread1 As Thread
        thread1 = New Thread(AddressOf getMainFpTemplate)
        thread1.Start()
        Me.Label1.ForeColor = Color.Black
        Me.Label2.ForeColor = Color.Blue
        changeLabel1(ResourceControl.LoadResString("R45504", "正在采集主用手指..."))
        changeLabel2(ResourceControl.LoadResString("R45505", "请按第1次手指..."))
    End Sub
    ''' <summary>
    ''' Same start-up as cmdMain_Click, but the thread runs getSndFpTemplate and the first label
    ''' names the second finger.
    ''' </summary>
    Private Sub cmdSnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSnd.Click
        Me.PictureBox1.Image = Nothing
        Me.cmdMain.Enabled = False
        Me.cmdSnd.Enabled = False
        Me.cmdTest.Enabled = False
        Dim thread2 As Thread
        thread2 = New Thread(AddressOf getSndFpTemplate)
        thread2.Start()
        Me.Label1.ForeColor = Color.Black
        Me.Label2.ForeColor = Color.Blue
        changeLabel1(ResourceControl.LoadResString("R45508", "正在采集备用手指..."))
        changeLabel2(ResourceControl.LoadResString("R45505", "请按第1次手指..."))
    End Sub
#End Region

#Region "获取指纹模板"
    ''' <summary>
    ''' Runs on a worker thread. It takes three presses in strict order; each press must give a good
    ''' image and a feature result of 1 before the next press is asked for, and any failure ends the
    ''' attempt with a red message and no template change.
    ''' </summary>
    Private Sub getMainFpTemplate()
        Dim iRes As Integer
        Try
            setCmdMain(False)
            setCmdSnd(False)
            setCmdOk(False)
            setCmdTest(False)
            setCmdReGather(True)

            ' VB array bounds are inclusive, so img1 has imageX*imageY+1 bytes; getFpImage
            ' replaces this array anyway.
            Dim img1(imageX * imageY) As Byte
            ' Each feature buffer has templateSize+2 bytes. model4 has (templateSize+2)*3 bytes,
            ' exactly three features end to end. For templateSize=512, each feature is 514 bytes
            ' and model4 is 1542.
            Dim model1(templateSize + 1) As Byte
            Dim model2(templateSize + 1) As Byte
            Dim model3(templateSize + 1) As Byte
            Dim model4((templateSize + 2) * 3 - 1) As Byte
            Dim model(templateSize + 1) As Byte

            ' Any nonzero result ends the attempt; -1 swaps in the connection messages, and other
            ' nonzero values keep the generic failure text.
            iRes = getFpImage(img1)
            If iRes Then 'MATCH_FPIMAGE_FAIL, FPDRIVER_NOT_BINDED
                changeLabelColor2(Color.Red)
                changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))
                changeLabel1(ResourceControl.LoadResString("R45510", "请重新采集..."))
                If iRes = -1 Then 'FPDRIVER_NOT_BINDED device is not plugin
                    changeLabel2(ResourceControl.LoadResString("R45511", "连接指纹仪设备失败"))
                    changeLabel1(ResourceControl.LoadResString("R45512", "请检查指纹仪连接..."))
                 
                End If
            Else
                Dim gApp As CoESFpAppLib.IESFpApp
                gApp = CreateObject(sProgId1)
                ' The image goes through a file because showPicture loads it back from
                ' picturePath; the file is deleted after display.
                gApp.SaveFpImageToFile(img1, picturePath)
                showPicture()

                ' Only a result of 1 is accepted; every other value takes the failure branch at
                ' the bottom.
                iRes = gApp.GetFpFeatureFromImage(img1, model1)
                If iRes = 1 Then 'FEATURE_FPIMAGE_GOOD
                    changeLabel2(ResourceControl.LoadResString("R45506", "请按第2次手指..."))

                    iRes = getFpImage(img1)
                    If iRes Then 'MATCH_FPIMAGE_FAIL
                        changeLabelColor2(Color.Red)
                        changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))

                        changeLabel1(ResourceControl.LoadResString("R45510", "请重新采集..."))
                    Else
                        ' A new app object is created for each press; the features themselves
                        ' persist in the local model1 to model3 arrays, not in the component.
                        gApp = CreateObject(sProgId1)
                        gApp.SaveFpImageToFile(img1, picturePath)
                        showPicture()

                        iRes = gApp.GetFpFeatureFromImage(img1, model2)
                        If iRes = 1 Then 'FEATURE_FPIMAGE_GOOD
                            changeLabel2(ResourceControl.LoadResString("R45507", "请按第3次手指..."))

                            iRes = getFpImage(img1)
                            If iRes Then 'MATCH_FPIMAGE_FAIL
                                changeLabelColor2(Color.Red)
                                changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))
                                changeLabel1(ResourceControl.LoadResString("R45510", "请重新采集..."))
                            Else
                                gApp = CreateObject(sProgId1)
                                gApp.SaveFpImageToFile(img1, picturePath)
                                showPicture()

                                iRes = gApp.GetFpFeatureFromImage(img1, model3)

                                If iRes = 1 Then 'FEATURE_FPIMAGE_GOOD
                                    ' With templateSize=512, the copies land at offsets 0, 514 and
                                    ' 1028, filling model4 completely.
                                    Array.Copy(model1, 0, model4, 0, model1.Length)
                                    Array.Copy(model2, 0, model4, model1.Length, model2.Length)
                                    Array.Copy(model3, 0, model4, model1.Length + model2.Length, model3.Length)

                                    ' A positive result means the three features merged into
                                    ' model. The bytes are kept as a string through
                                    ' Encoding.Default, and testTemplates turns them back into
                                    ' bytes with the same encoding.
                                    iRes = gApp.GetFpTemplate(model4, model)
                                    If iRes > 0 Then
                                        changeLabel1(ResourceControl.LoadResString("R45513", "采集指纹成功"))
                                        changeLabel2(ResourceControl.LoadResString("R45513", "采集指纹成功"))
                                        m_sMainFpTemplate1 = System.Text.Encoding.Default.GetString(model)
                                    Else
                                        ' On failure m_sMainFpTemplate1 keeps any earlier value,
                                        ' so a previous successful enrollment still enables OK and
                                        ' Test below.
                                        changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))
                                        changeLabel1(ResourceControl.LoadResString("R45510", "请重新采集..."))
                                    End If
                                Else
                                    changeLabelColor2(Color.Red)
                                    changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))
                                    changeLabel1(ResourceControl.LoadResString("R45510", "请重新采集..."))
                                End If
                            End If
                        Else
                            changeLabelColor2(Color.Red)
                            changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))
                            changeLabel1(ResourceControl.LoadResString("R45510", "请重新采集..."))
                        End If
                    End If
                Else
                    changeLabelColor2(Color.Red)
                    changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))
                    changeLabel1(ResourceControl.LoadResString("R45510", "请重新采集..."))
                End If
            End If

            ' Restores the capture buttons and clears the in-progress flag; OK and Test are
            ' enabled only when a main template exists.
            setCmdMain(True)
            setCmdSnd(True)
            setCmdReGather(False)
            If m_sMainFpTemplate1 <> "" Then
                setCmdOk(True)
                setCmdTest(True)
            End If
            thread1 = Nothing

        Catch ex As Exception
            MsgBox(ResourceControl.LoadResString("R45500", "错误:") & ex.Message & _
                    ResourceControl.LoadResString("R45501", " position:") & _
                    MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Same three-press flow as getMainFpTemplate, but the result is kept in m_sSndFpTemplate1.
    ''' </summary>
    Private Sub getSndFpTemplate()
        Dim iRes As Integer
        Try
            setCmdMain(False)
            setCmdSnd(False)
            setCmdOk(False)
            setCmdTest(False)
            setCmdReGather(True)

            Dim img1(imageX * imageY) As Byte
            Dim model1(templateSize + 1) As Byte
            Dim model2(templateSize + 1) As Byte
            Dim model3(templateSize + 1) As Byte
            Dim model4((templateSize + 2) * 3 - 1) As Byte
            Dim model(templateSize + 1) As Byte

            iRes = getFpImage(img1)
            If iRes Then 'MATCH_FPIMAGE_FAIL, FPDRIVER_NOT_BINDED
                changeLabelColor2(Color.Red)
                changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))
                changeLabel1(ResourceControl.LoadResString("R45510", "请重新采集..."))
                If iRes = -1 Then 'FPDRIVER_NOT_BINDED device is not plugin
                    changeLabel2(ResourceControl.LoadResString("R45511", "连接指纹仪设备失败"))
                    changeLabel1(ResourceControl.LoadResString("R45512", "请检查指纹仪连接..."))
                End If
            Else
                Dim gApp As CoESFpAppLib.IESFpApp
                gApp = CreateObject(sProgId1)
                gApp.SaveFpImageToFile(img1, picturePath)
                showPicture()

                iRes = gApp.GetFpFeatureFromImage(img1, model1)
                If iRes = 1 Then 'FEATURE_FPIMAGE_GOOD
                    changeLabel2(ResourceControl.LoadResString("R45506", "请按第2次手指..."))

                    iRes = getFpImage(img1)
                    If iRes Then 'MATCH_FPIMAGE_FAIL
                        changeLabelColor2(Color.Red)
                        changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))
                        changeLabel1(ResourceControl.LoadResString("R45510", "请重新采集..."))
                    Else
                        gApp = CreateObject(sProgId1)
                        gApp.SaveFpImageToFile(img1, picturePath)
                        showPicture()

                        iRes = gApp.GetFpFeatureFromImage(img1, model2)
                        If iRes = 1 Then 'FEATURE_FPIMAGE_GOOD
                            changeLabel2(ResourceControl.LoadResString("R45507", "请按第3次手指..."))

                            iRes = getFpImage(img1)
                            If iRes Then 'MATCH_FPIMAGE_FAIL
                                changeLabelColor2(Color.Red)
                                changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))
                                changeLabel1(ResourceControl.LoadResString("R45510", "请重新采集..."))
                            Else
                                gApp = CreateObject(sProgId1)
                                gApp.SaveFpImageToFile(img1, picturePath)
                                showPicture()

                                iRes = gApp.GetFpFeatureFromImage(img1, model3)

                                If iRes = 1 Then 'FEATURE_FPIMAGE_GOOD
                                    Array.Copy(model1, 0, model4, 0, model1.Length)
                                    Array.Copy(model2, 0, model4, model1.Length, model2.Length)
                                    Array.Copy(model3, 0, model4, model1.Length + model2.Length, model3.Length)

                                    iRes = gApp.GetFpTemplate(model4, model)
                                    If iRes > 0 Then
                                        changeLabel1(ResourceControl.LoadResString("R45513", "采集指纹成功"))
                                        changeLabel2(ResourceControl.LoadResString("R45513", "采集指纹成功"))
                                        m_sSndFpTemplate1 = System.Text.Encoding.Default.GetString(model)
                                    Else
                                        changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))
                                        changeLabel1(ResourceControl.LoadResString("R45510", "请重新采集..."))
                                    End If
                                Else
                                    changeLabelColor2(Color.Red)
                                    changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))
                                    changeLabel1(ResourceControl.LoadResString("R45510", "请重新采集..."))
                                End If
                            End If
                        Else
                            changeLabelColor2(Color.Red)
                            changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))
                            changeLabel1(ResourceControl.LoadResString("R45510", "请重新采集..."))
                        End If
                    End If
                Else
                    changeLabelColor2(Color.Red)
                    changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))
                    changeLabel1(ResourceControl.LoadResString("R45510", "请重新采集..."))
                End If
            End If

            setCmdMain(True)
            setCmdSnd(True)
            setCmdReGather(False)

            ' This check uses the main template, so enrolling only the second finger does not
            ' enable Test or OK.
            If m_sMainFpTemplate1 <> "" Then
                setCmdOk(True)
                setCmdTest(True)
            End If

            thread2 = Nothing

        Catch ex As Exception
            MsgBox(ResourceControl.LoadResString("R45500", "错误:") & ex.Message & _
                    ResourceControl.LoadResString("R45501", " position:") & _
                    MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Allocates a fresh buffer of imageX*imageY+1 bytes and has ReadFpImage fill it. Through ByRef
    ''' it then replaces the caller's array, and returns the driver's code, which callers treat as 0
    ''' for success and nonzero for failure.
    ''' </summary>
    Private Function getFpImage(ByRef data As Byte()) As Integer

        Dim img1(imageX * imageY) As Byte
        Dim gDriver As CoESFpDriverLib.IESFpDriver
        gDriver = CreateObject(sProgId)
        ' The worker thread stays in this call while ReadFpImage runs; the cancel paths call
        ' CancelReadFpImage only while cmdReGather is enabled.
        getFpImage = gDriver.ReadFpImage(img1)
        data = img1

    End Function

    ''' <summary>
    ''' Image.FromFile keeps the file locked until disposed, so the image is copied into a new
    ''' Bitmap and the original disposed before File.Delete. Errors are shown here and do not stop
    ''' the calling worker.
    ''' </summary>
    Private Sub showPicture()
        Try
            Dim FrmTemp As System.Drawing.Image = System.Drawing.Image.FromFile(picturePath)
            Dim bmpTemp As New Bitmap(FrmTemp)
            FrmTemp.Dispose()
            ' The copy is handed to the UI thread only while the form is not being cancelled.
            If DialogResult <> Windows.Forms.DialogResult.Cancel Then
                Me.Invoke(New Action(Of System.Drawing.Image)(AddressOf setPicture), bmpTemp)
            End If
            refreshPictureBox()
            File.Delete(picturePath)
        Catch ex As Exception
            MsgBox(ResourceControl.LoadResString("R45500", "错误:") & ex.Message & _
                    ResourceControl.LoadResString("R45501", " position:") & _
                    MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
    Private Sub setPicture(ByVal img As System.Drawing.Image)
        Me.PictureBox1.Image = img
    End Sub
#End Region

#Region "测试采集后的指纹"
    ''' <summary>
    ''' Testing needs a main template; without one the click does nothing.
    ''' </summary>
    Private Sub cmdTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTest.Click
        If m_sMainFpTemplate1 = "" Then
            Exit Sub
        End If

        Me.PictureBox1.Image = Nothing
        Me.cmdMain.Enabled = False
        Me.cmdSnd.Enabled = False
        Me.cmdTest.Enabled = False
        Dim thread3 As Thread
        thread3 = New Thread(AddressOf testTemplates)
        thread3.Start()

        Me.Label1.ForeColor = Color.Black
        Me.Label2.ForeColor = Color.Blue
        changeLabel1(ResourceControl.LoadResString("R45514", "正在测试采集后的模板..."))
        changeLabel2(ResourceControl.LoadResString("R45515", "请按下手指然后松开"))
    End Sub

    ''' <summary>
    ''' Runs on a worker thread. It reads one press, extracts its feature into model1, and matches
    ''' it against the main template alone or against the main plus the second template.
    ''' </summary>
    Private Sub testTemplates()
        Dim iRes As Integer
        Dim model1, model2, model5, model As Byte()
        Try
            setCmdMain(False)
            setCmdSnd(False)
            setCmdTest(False)
            setCmdOk(False)
            setCmdReGather(True)

            ' model and model2 are replaced by the GetBytes results below; model1 (templateSize+1
            ' bytes) receives the probe feature.
            ReDim model(templateSize)
            ReDim model2(templateSize)
            Dim img1(imageX * imageY) As Byte
            ReDim model1(templateSize)

            model = System.Text.Encoding.Default.GetBytes(m_sMainFpTemplate1)
            model2 = System.Text.Encoding.Default.GetBytes(m_sSndFpTemplate1)
            iRes = getFpImage(img1)
            If iRes Then 'MATCH_FPIMAGE_FAIL,FPDRIVER_NOT_BINDED
                changeLabelColor2(Color.Red)
                changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))
                changeLabel1(ResourceControl.LoadResString("R45516", "请重新测试..."))
                If iRes = -1 Then 'FPDRIVER_NOT_BINDED device is not plugin
                    changeLabelColor2(Color.Red)
                    changeLabel2(ResourceControl.LoadResString("R45511", "连接指纹仪设备失败"))
                    changeLabel1(ResourceControl.LoadResString("R45512", "请检查指纹仪连接..."))
                End If
            Else
                Dim gApp As CoESFpAppLib.IESFpApp
                gApp = CreateObject(sProgId1)
                gApp.SaveFpImageToFile(img1, picturePath)
                showPicture()

                iRes = gApp.GetFpFeatureFromImage(img1, model1)
                If iRes = 1 Then 'FEATURE_FPIMAGE_GOOD
                    ' The ReDim bound makes model5 one byte longer than both templates together.
                    ' For two 514-byte templates, model5 has 1029 bytes, with the second template
                    ' at offset 514.
                    ReDim model5(model.Length + model2.Length)
                    Array.Copy(model, 0, model5, 0, model.Length)
                    Array.Copy(model2, 0, model5, model.Length, model2.Length)

                    ' An empty second template turns into zero bytes, so the count of 1 makes the
                    ' matcher use only the main template at the start of model5.
                    If m_sSndFpTemplate1 = "" Then
                        iRes = gApp.MatchFpFeatures(model5, 1, model1)
                    Else
                        iRes = gApp.MatchFpFeatures(model5, 2, model1)

                    End If
                    ' Zero or more counts as a match; any negative result is reported as a failed
                    ' comparison.
                    If iRes >= 0 Then
                        changeLabel2(ResourceControl.LoadResString("R45517", "比对成功"))
                        changeLabel1(ResourceControl.LoadResString("R45517", "比对成功"))
                    Else
                        changeLabelColor2(Color.Red)
                        changeLabel2(ResourceControl.LoadResString("R45518", "比对失败"))
                        changeLabel1(ResourceControl.LoadResString("R45518", "比对失败"))
                    End If
                Else
                    changeLabelColor2(Color.Red)
                    changeLabel2(ResourceControl.LoadResString("R45509", "采集指纹失败"))
                    changeLabel1(ResourceControl.LoadResString("R45516", "请重新测试..."))
                End If
            End If
            ' OK is enabled here without a check because this thread starts only when a main
            ' template exists.
            setCmdMain(True)
            setCmdSnd(True)
            setCmdTest(True)
            setCmdOk(True)
            setCmdReGather(False)
            thread3 = Nothing

        Catch ex As Exception
            MsgBox(ResourceControl.LoadResString("R45500", "错误:") & ex.Message & _
                    ResourceControl.LoadResString("R45501", " position:") & _
                    MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

#End Region

#Region "确定取消返回"
    ''' <summary>
    ''' Publishes the working templates and sets m_OK. FormClosing then sets DialogResult to Cancel
    ''' on every close, so callers must test m_OK rather than DialogResult.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        m_sMainFpTemplate = Me.m_sMainFpTemplate1
        m_sSndFpTemplate = Me.m_sSndFpTemplate1
        Me.m_OK = True
        Me.Close()
    End Sub
    ''' <summary>
    ''' Mirrors FormClosing, then closes. If a read is still flagged, FormClosing runs afterwards
    ''' and calls CancelReadFpImage a second time.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            DialogResult = DialogResult.Cancel
            If Me.cmdReGather.Enabled Then
                Dim iCancel As Integer = 0
                Dim gDriver As CoESFpDriverLib.IESFpDriver
                gDriver = CreateObject(sProgId)
                gDriver.CancelReadFpImage()
            End If

            thread1 = Nothing
            thread2 = Nothing
            thread3 = Nothing

            Me.Close()

        Catch ex As Exception
            MsgBox(ResourceControl.LoadResString("R45500", "错误:") & ex.Message & _
                    ResourceControl.LoadResString("R45501", " position:") & _
                    MethodBase.GetCurrentMethod.Name)
            Me.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Cancels the pending read but leaves DialogResult alone, so the worker keeps running, reports
    ''' whatever ReadFpImage returns, and restores the buttons itself.
    ''' </summary>
    Private Sub cmdReGather_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReGather.Click
        Me.PictureBox1.Image = Nothing
        Dim iCancel As Integer = 0
        Dim gDriver As CoESFpDriverLib.IESFpDriver
        gDriver = CreateObject(sProgId)
        gDriver.CancelReadFpImage()
        thread1 = Nothing
        thread2 = Nothing
        thread3 = Nothing
    End Sub
#End Region

End Class
