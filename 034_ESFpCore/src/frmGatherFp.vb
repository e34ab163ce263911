' Shows a modal dialog that reads a fingerprint from a scanner and matches it against templates
' supplied by the caller. showAndReturn stores the title, message, template strings and owner
' handle, then opens the form. The Load handler resolves two COM ProgIDs from fpInterfaces.xml,
' binds the device and starts a worker thread running MatchFp. The worker loops: it reads an
' image, saves and shows it, extracts a feature and matches it. It updates the UI only through
' Invoke-based helpers that skip their work once DialogResult is Cancel. A match sets matchedIndex
' and DialogResult OK, which ends the dialog; cancelling or closing sets Cancel and asks the
' driver to abort the pending read.
Imports System.Xml
Imports CoESFpAppLib
Imports CoESFpDriverLib
Friend Class frmGatherFp
    ''' <summary>
    ''' ProgID for the driver interface (image reading, binding, cancel); stays empty if getProgId
    ''' fails, which makes Load stop early.
    ''' </summary>
    Private sProgId As String = ""
    ''' <summary>
    ''' ProgID for the app interface (size query, feature extraction, matching, image saving).
    ''' </summary>
    Private sProgId1 As String = ""
    Private Title As String
    Private Message As String
    Private arrTemplate As String()
    ''' <summary>
    ''' Index reported back through showAndReturn; keeps -1 unless MatchFp finds a match or
    ''' cmdOk_Click overwrites it.
    ''' </summary>
    Private matchedIndex As Integer = -1
    ''' <summary>
    ''' Owner window handle passed to showAndReturn; 0 means no owner and disables the UpdateWindow
    ''' calls.
    ''' </summary>
    Private m_lhwnd As Integer
    Private matchedIndex1 As Integer
    ''' <summary>
    ''' imageX, imageY and templateSize are filled by GetSize in Load and then size the image
    ''' buffers and the packed template block in MatchFp.
    ''' </summary>
    Private imageX As Integer
    Private imageY As Integer
    Private templateSize As Integer
    Private picturePath As String
    Private thread1 As System.Threading.Thread

    ''' <summary>
    ''' The delegates let the worker thread marshal label, button and picture changes onto the UI
    ''' thread through Me.Invoke.
    ''' </summary>
    Public Delegate Sub setButton(ByVal enable As Boolean)
    Public Delegate Sub showMsg(ByVal sMsg As String)
    Public Delegate Sub setColor(ByVal color As Color)
    Public Delegate Sub rePictureBox()
    Private Delegate Sub setImage(ByVal img As Image)

    Private Declare Function UpdateWindow Lib "user32" (ByVal hwnd As Integer) As Integer

    Private Sub getProgId()
        Try
            Dim doc As New System.Xml.XmlDocument
            Dim eleClass, eleClass1 As XmlElement

            Dim elem As XmlElement
            Dim sFile As String = Reflection.Assembly.GetExecutingAssembly.Location
            Console.WriteLine(sFile)
            sFile = IO.Path.GetDirectoryName(sFile)
            Console.WriteLine(sFile)
            ' The file must sit in the same folder as the running assembly.
            doc.Load(sFile & "\\fpInterfaces.xml")
            elem = doc.SelectSingleNode("interfaces")

            ' Picks the class element of the interface element named IFpDriver; if it is absent,
            ' eleClass is Nothing and the next line throws into the Catch.
            eleClass = elem.SelectSingleNode("/interfaces/interface[@name ='IFpDriver']/class")
            sProgId = eleClass.GetAttribute("progId")

            eleClass1 = elem.SelectSingleNode("/interfaces/interface[@name ='IFpApp']/class")
            sProgId1 = eleClass1.GetAttribute("progId")
        Catch ex As Exception
            MsgBox(ResourceControl.LoadResString("R45400", "错误:") + ex.Message + ResourceControl.LoadResString("R45401", " position:") & System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Me.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Runs the label change on the UI thread and waits for it; the Cancel check keeps a closing
    ''' form from being invoked by the worker.
    ''' </summary>
    Friend Sub changeLabel1(ByVal sMsg As String)
        'change label1 
        If Me.DialogResult = System.Windows.Forms.DialogResult.Cancel Then
            Exit Sub
        End If
        Dim myDelegatetext As showMsg = New showMsg(AddressOf change1)
        Me.Invoke(myDelegatetext, New Object() {sMsg})
    End Sub
    Private Sub change1(ByVal sMsg As String)
        Label1.Text = sMsg
    End Sub
    Friend Sub changeLabelColor1(ByVal color As Color)
        'change label1 ForeColor
        If Me.DialogResult = System.Windows.Forms.DialogResult.Cancel Then
            Exit Sub
        End If
        Dim myDelegateColor As setColor = New setColor(AddressOf changeColor1)
        Me.Invoke(myDelegateColor, New Object() {color})
    End Sub
    Private Sub changeColor1(ByVal color As Color)
        Label1.ForeColor = color
    End Sub
    Friend Sub setCmdOk(ByVal enable As Boolean)
        'set cmdOk.Enabled
        If Me.DialogResult = System.Windows.Forms.DialogResult.Cancel Then
            Exit Sub
        End If
        Dim myDelegate As setButton = New setButton(AddressOf setButtonCmdOk)
        Me.Invoke(myDelegate, New Object() {enable})
    End Sub
    Private Sub setButtonCmdOk(ByVal enable As Boolean)
        cmdOk.Enabled = enable
    End Sub
    Friend Sub setCmdCancel(ByVal enable As Boolean)
        If Me.DialogResult = System.Windows.Forms.DialogResult.Cancel Then
            Exit Sub
        End If
        'set cmdCancel.Enabled
        Dim myDelegate As setButton = New setButton(AddressOf setButtonCmdCancel)
        Me.Invoke(myDelegate, New Object() {enable})
    End Sub
    Private Sub setButtonCmdCancel(ByVal enable As Boolean)
        cmdCancel.Enabled = enable
    End Sub
    Friend Sub refreshPictureBox()
        'refresh PictureBox1
        If Me.DialogResult = System.Windows.Forms.DialogResult.Cancel Then
            Exit Sub
        End If
        Dim myDelegatePicture As rePictureBox = New rePictureBox(AddressOf refreshPicture)
        Me.Invoke(myDelegatePicture)
    End Sub

    Private Sub refreshPicture()
        PictureBox1.Refresh()
    End Sub

    ''' <summary>
    ''' Swaps the image first, then disposes the previous bitmap so the PictureBox never keeps a
    ''' disposed image.
    ''' </summary>
    Private Sub changePicture(ByVal img As Image)
        Dim oldImg As Image = PictureBox1.Image
        PictureBox1.Image = img
        If oldImg IsNot Nothing Then oldImg.Dispose()
    End Sub
    ''' <summary>
    ''' Repaints the owner window on every message this form receives, then lets the base class
    ''' handle the message as usual.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        UpdateWindow1()
        MyBase.WndProc(m)
    End Sub
    Private Sub frmGatherFp_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        UpdateWindow1()
    End Sub
    Private Sub UpdateWindow1()
        If m_lhwnd > 0 Then
            UpdateWindow(m_lhwnd)
        End If
    End Sub
    ''' <summary>
    ''' Blocks until the dialog closes; returns True only when DialogResult is OK, and hands back
    ''' matchedIndex through iMatchedIndex.
    ''' </summary>
    Public Function showAndReturn(ByVal sTitle As String, ByVal sMessage As String, ByVal arrTmps As String(), ByVal hwnd As Integer, ByRef iMatchedIndex As Integer) As Boolean
        Title = sTitle
        Message = sMessage
        arrTemplate = arrTmps
        m_lhwnd = hwnd
        If hwnd = 0 Then
            ShowDialog()
        Else
            ' A nonzero hwnd is wrapped so the dialog is modal to that native owner window.
            ShowDialog(New WindowWrapper(New IntPtr(hwnd)))
        End If
        Dim iReturn As Boolean = (Me.DialogResult = System.Windows.Forms.DialogResult.OK)
        iMatchedIndex = matchedIndex
        Return iReturn
    End Function
    Private Sub frmGatherFp_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' Any close other than a match is turned into Cancel, so the worker loop and the
            ' Invoke helpers see Cancel and stop.
            If Me.DialogResult <> System.Windows.Forms.DialogResult.OK Then
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            End If
            Dim RetCode As Integer
            Dim oFpInterf As CoESFpDriverLib.IESFpDriver = CreateObject(sProgId)
            ' Asks the driver to abort a ReadFpImage that the worker may be blocked in, letting
            ' the worker reach its Cancel checks.
            oFpInterf.CancelReadFpImage()
            thread1 = Nothing
        Catch ex As Exception
            MsgBox(ResourceControl.LoadResString("R45400", "错误:") + ex.Message + ResourceControl.LoadResString("R45401", " position:") & System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Function getPicturePath() As String
        Dim str As String
        str = Reflection.Assembly.GetExecutingAssembly.Location
        Console.WriteLine(str)
        str = IO.Path.GetDirectoryName(str)
        Console.WriteLine(str)
        ' The image is written by SaveFpImageToFile to this path, read back by showPicture and
        ' then deleted.
        str = IO.Path.Combine(str, "fingerImage.bmp")
        getPicturePath = str
    End Function

    Private Sub frmGatherFp_Load(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Try
            ' Order matters: resources first, then the caller's title and message override the
            ' localized defaults.
            ResourceControl.LoadResStrings(Me, True) ' 语言资源设定
            If Title <> "" Then
                Me.Text = Title
            End If
            If Message <> "" Then
                Me.LabelMsg.Text = Message
            End If
            'get progid of the interface of Fp
            getProgId()
            ' Without both ProgIDs no COM object can be created, so the form stays open showing
            ' nothing but the text set above.
            If sProgId = "" Or sProgId1 = "" Then Exit Sub
            picturePath = getPicturePath()
            '连接指纹仪设备，并初始化
            Dim oFpInterf As CoESFpDriverLib.IESFpDriver = CreateObject(sProgId)
            ' BindDevice returning 0 means no scanner was detected; the worker is then never
            ' started and only Cancel remains.
            If oFpInterf.BindDevice() = 0 Then '没有连接上指纹仪
                changeLabelColor1(System.Drawing.Color.Red)
                changeLabel1(ResourceControl.LoadResString("R45402", "未检测到指纹仪接入!"))
                Exit Sub
            End If
            changeLabelColor1(System.Drawing.Color.Blue)
            changeLabel1(ResourceControl.LoadResString("R45403", "请按压手指"))
            Dim oFpInterf1 As CoESFpAppLib.IESFpApp = CreateObject(sProgId1)
            ' Receives the image width, height and template size that MatchFp uses for its
            ' buffers.
            oFpInterf1.GetSize(imageX, imageY, templateSize)
            cmdCancel.Enabled = True
            '创建线程thread1，调用MatchFp用于指纹采集和比对
            thread1 = New System.Threading.Thread(AddressOf MatchFp)
            ' STA apartment for the worker, which creates its own COM objects on every pass.
            thread1.SetApartmentState(System.Threading.ApartmentState.STA)
            thread1.Start()
        Catch ex As Exception
            MsgBox(ResourceControl.LoadResString("R45400", "错误:") + ex.Message + ResourceControl.LoadResString("R45401", " position:") & System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs on thread1 and loops until a match is found, the dialog is cancelled or an exception
    ''' occurs.
    ''' </summary>
    Private Sub MatchFp()
        Dim bTemplate() As Byte
        Dim bImage() As Byte
        Dim index As Integer
        Dim oFpInterf1 As CoESFpAppLib.IESFpApp

        Try
            ReDim bImage(imageX * imageY)
            ReDim bTemplate(templateSize)
            ' Number of caller templates, each packed into a templateSize slot of one byte block.
            Dim num As Integer = arrTemplate.Length
            While (True)
                Dim RetCode As Integer = getFpImage(bImage)
                ' A nonzero code from ReadFpImage means no image was read, also after
                ' CancelReadFpImage; the loop then asks the user to press again.
                If RetCode <> 0 Then '没有获取成功，重新获取
                    If Me.DialogResult = System.Windows.Forms.DialogResult.Cancel Then
                        Exit Sub
                    End If
                    changeLabelColor1(System.Drawing.Color.Red)
                    changeLabel1(ResourceControl.LoadResString("R45404", "请重新比对..."))
                Else '已经读取到指纹图片，开始提取指纹特征
                    oFpInterf1 = CreateObject(sProgId1)
                    oFpInterf1.SaveFpImageToFile(bImage, picturePath) '将图片存入文件
                    showPicture() '在PictureBox1中显示图片
                    ' A return of 1 means a feature was extracted into bTemplate; any other value
                    ' is reported as a failed match.
                    RetCode = oFpInterf1.GetFpFeatureFromImage(bImage, bTemplate)
                    If RetCode = 1 Then
                        Dim bTemplates() As Byte
                        ' One contiguous block holding every template; ReDim with upper bound
                        ' templateSize*num gives templateSize*num+1 bytes.
                        ReDim bTemplates(templateSize * num)
                        For index = 0 To num - 1
                            ' Template index i starts at offset i*templateSize, e.g. templateSize
                            ' 512 and index 2 give offset 1024; bytes longer than the remaining
                            ' space make CopyTo throw into the Catch.
                            System.Text.Encoding.Default.GetBytes(arrTemplate(index)).CopyTo(bTemplates, 0 + index * templateSize)
                        Next
                        ' Batch match over all num templates; a result of 0 or more is taken as
                        ' the position of the matching template.
                        RetCode = oFpInterf1.MatchFpFeatures(bTemplates, num, bTemplate)
                        If RetCode >= 0 Then
                            changeLabelColor1(System.Drawing.Color.Blue)
                            changeLabel1(ResourceControl.LoadResString("R45405", "比对成功"))
                            matchedIndex = RetCode 'retcode匹配的模板位置
                            ' Setting DialogResult to OK ends the modal ShowDialog, so
                            ' showAndReturn returns True with this index.
                            Me.DialogResult = System.Windows.Forms.DialogResult.OK
                            thread1 = Nothing
                            Exit Sub
                        End If
                        ' If the batch call finds nothing, each template is tried on its own and
                        ' the loop index becomes the match position.
                        For index = 0 To num - 1
                            RetCode = oFpInterf1.MatchFpFeatures(System.Text.Encoding.Default.GetBytes(arrTemplate(index)), 1, bTemplate)
                            If RetCode >= 0 Then
                                changeLabelColor1(System.Drawing.Color.Blue)
                                changeLabel1(ResourceControl.LoadResString("R45405", "比对成功"))
                                matchedIndex = index '匹配的模板位置
                                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                                thread1 = Nothing
                                Exit Sub
                            End If
                        Next
                        ' Skip the failure message once the user has cancelled, since the form is
                        ' already closing.
                        If Me.DialogResult = System.Windows.Forms.DialogResult.Cancel Then
                            Exit Sub
                        End If
                        changeLabelColor1(System.Drawing.Color.Red)
                        changeLabel1(ResourceControl.LoadResString("R45406", "比对失败,请重新比对..."))
                    Else
                        If Me.DialogResult = System.Windows.Forms.DialogResult.Cancel Then
                            Exit Sub
                        End If
                        changeLabelColor1(System.Drawing.Color.Red)
                        changeLabel1(ResourceControl.LoadResString("R45406", "比对失败,请重新比对..."))

                    End If
                End If
            End While

        Catch ex As Exception
            MsgBox(ResourceControl.LoadResString("R45400", "错误:") + ex.Message + ResourceControl.LoadResString("R45401", " position:") & System.Reflection.MethodInfo.GetCurrentMethod.Name)
            ' Closes the form on the UI thread, but only if its window still exists.
            If Me.IsHandleCreated Then Me.Invoke(New MethodInvoker(AddressOf Me.Close))
        End Try
    End Sub

    ''' <summary>
    ''' Allocates a fresh buffer per call and replaces the caller's array with it; returns the
    ''' driver code, where 0 means success.
    ''' </summary>
    Private Function getFpImage(ByRef data As Byte()) As Integer
        Dim imageData(imageX * imageY) As Byte
        '  指纹读取模块的引用
        Dim oFpInterf As CoESFpDriverLib.IESFpDriver = CreateObject(sProgId)
        Dim RetCode As Integer = oFpInterf.ReadFpImage(imageData)
        data = imageData
        getFpImage = RetCode

    End Function

    Private Sub showPicture()
        Try
            ' The image is copied into a new Bitmap and the file image disposed, which releases
            ' the file so it can be deleted below.
            Dim img As Image = Image.FromFile(picturePath)
            Dim memimg As Bitmap = New Bitmap(img)
            img.Dispose()
            Me.Invoke(New setImage(AddressOf changePicture), New Object() {memimg})
            refreshPictureBox()
            IO.File.Delete(picturePath)
        Catch ex As Exception
            MsgBox(ResourceControl.LoadResString("R45400", "错误:") + ex.Message + ResourceControl.LoadResString("R45401", " position:") & System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts with matchedIndex1 as the reported index, regardless of what the worker has done.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        matchedIndex = matchedIndex1
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Try

            ' Setting Cancel before aborting the read lets the worker exit at its next Cancel
            ' check instead of updating the UI.
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Dim RetCode As Integer
            Dim oFpInterf As CoESFpDriverLib.IESFpDriver = CreateObject(sProgId)
            oFpInterf.CancelReadFpImage()
            thread1 = Nothing
            Me.Close()

        Catch ex As Exception
            MsgBox(ResourceControl.LoadResString("R45400", "错误:") + ex.Message + ResourceControl.LoadResString("R45401", " position:") & System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Me.Close()
        End Try
    End Sub
End Class
