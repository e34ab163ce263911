' Edits a text expression in which variables appear as bracketed tokens, showing each variable by
' a localized name and handing back a second form that uses internal names and field ids. The
' caller passes a routine id and the current localized expression to ShowAndReturn. Toolbar
' buttons built from the shared name maps insert tokens at the caret, and clicking inside a token
' selects all of it. On close, the trimmed text is converted by Native2Ascii, resolving field
' tokens through two mirrored field dictionaries that are loaded from the table repository on
' first need. Option Compare Text makes the = and InStr comparisons here case-insensitive, but
' Dictionary lookups stay case-sensitive.
Option Compare Text

Imports ESCore

Friend Class frmDgn_PrintExp
    Inherits BaseDialogForm

    ''' <summary>
    ''' Indexes into each map entry array: slot 0 holds the localized display name, slot 1 the
    ''' internal name.
    ''' </summary>
    Private Const cstLocalVarName As Int32 = 0
    Private Const cstVarName As Int32 = 1
    ''' <summary>
    ''' Delimiters that open and close a variable token in the expression text.
    ''' </summary>
    Private Const cstBoundL As String = "["
    Private Const cstBoundR As String = "]"

    ''' <summary>
    ''' Keyed by internal name; m_hMapRev is keyed by localized name and points to the same array
    ''' objects.
    ''' </summary>
    Private m_hMap As New Dictionary(Of String, String())
    Private m_hMapRev As New Dictionary(Of String, String())

    ''' <summary>
    ''' m_sExp is the localized expression and m_sExpS its internal form, which is set only when the
    ''' form closes.
    ''' </summary>
    Private m_sExp As String
    Private m_sExpS As String
    Private m_sRtId As String

    ''' <summary>
    ''' Field lookup in both directions, a "table.field" name to a field id and back, filled only
    ''' through AppendFlds.
    ''' </summary>
    Private m_hFlds_keyIsName As New Dictionary(Of String, String)
    Private m_hFlds_keyIsId As New Dictionary(Of String, String)
    ''' <summary>
    ''' Tables loaded by GetFldOnTmp; once set, no further load is made.
    ''' </summary>
    Private m_oTabs As ESRtTables
    Private m_oRttRepo As New ESRtTableRepo

    Public Sub New()
        InitializeComponent()
        Form_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Blocks until the dialog closes; localExp supplies the starting text and is overwritten with
    ''' the edited text, and exp receives the form computed in FormClosing.
    ''' </summary>
    Public Function ShowAndReturn(ByVal rtId As String,
                                  ByRef localExp As String,
                                  ByRef exp As String) As DialogResult
        m_sRtId = rtId
        m_sExp = localExp
        ShowAndReturn = ShowDialog()
        localExp = m_sExp
        exp = m_sExpS
    End Function

    Public WriteOnly Property RtId() As String
        Set(ByVal Value As String)
            m_sRtId = Value
        End Set
    End Property

    ''' <summary>
    ''' Scans the text once, collecting characters until a bracket; the run before a "[" is plain
    ''' text and is copied, and the run before a "]" is a token name and is translated.
    ''' </summary>
    Private Function Native2Ascii(ByVal aExp As String) As String
        Dim i As Int32
        Dim j As Int32
        Dim aVarNameL As New Collection
        Dim aVarNameN As String
        Dim aChar As String
        Dim aPos As Int32
        Dim aSub As String

        Native2Ascii = ""
        aExp = "(" & aExp & ")"
        For i = 1 To Len(aExp)
            aChar = Mid(aExp, i, 1)
            If aChar = cstBoundL Or aChar = cstBoundR Then
                aVarNameN = ""
                For j = 1 To aVarNameL.Count()
                    aVarNameN = aVarNameN & CStr(aVarNameL(j))
                Next
                If aChar = "[" Then
                    Native2Ascii = Native2Ascii & aVarNameN
                ElseIf m_hMapRev.ContainsKey(aVarNameN) Then
                    Native2Ascii = Native2Ascii & m_hMapRev(aVarNameN)(cstVarName)
                Else
                    ' A token such as "F.T.Price." is a field reference when F maps to Mdr_Field;
                    ' the rest minus its last character, "T.Price", gives the field id, producing
                    ' "Mdr_Field.<id>.". If a lookup fails, nothing is written and "[]" remains.
                    aPos = InStr(aVarNameN, ".")
                    If aPos > 1 Then
                        aSub = Strings.Left(aVarNameN, aPos - 1)
                        If m_hMapRev.ContainsKey(aSub) AndAlso
                            m_hMapRev(aSub)(cstVarName) = "Mdr_Field" Then
                            'key is id
                            Dim aVarName = m_hMapRev(aSub)(cstVarName)
                            aSub = Mid(aVarNameN, aPos + 1, Len(aVarNameN) - aPos - 1)
                            ' The field dictionaries are loaded on first use only.
                            If m_hFlds_keyIsName.Count = 0 Then
                                GetFldOnTmp()
                            End If
                            If m_hFlds_keyIsName.ContainsKey(aSub) Then
                                aVarName = aVarName & "." & m_hFlds_keyIsName(aSub) & "."
                                Native2Ascii = Native2Ascii & aVarName
                            End If
                        End If
                    End If
                End If
                ' The bracket itself is always kept, and the run restarts empty.
                Native2Ascii = Native2Ascii & aChar
                aVarNameL = New Collection
            Else
                aVarNameL.Add(aChar)
            End If
        Next
        ' The text after the last bound, with the closing parenthesis, is kept as it is.
        For j = 1 To aVarNameL.Count()
            Native2Ascii = Native2Ascii & CStr(aVarNameL(j))
        Next
        ' Removes the added parentheses; an empty input becomes "()" and then "" again.
        If Len(Native2Ascii) > 1 Then
            Native2Ascii = Mid(Native2Ascii, 2, Len(Native2Ascii) - 2)
        End If
    End Function

    ''' <summary>
    ''' Reverse of Native2Ascii with the same scan: whole tokens that are internal names become
    ''' localized names, and "Mdr_Field.&lt;id&gt;." becomes the Mdr_Field localized name followed
    ''' by the "table.field" name for that id.
    ''' </summary>
    Public Function Ascii2Native(ByVal aExp As String) As String
        Dim i As Int32
        Dim j As Int32
        Dim aVarNameL As New Collection
        Dim aVarNameA As String
        Dim aChar As String
        Dim aPos As Int32
        Dim aSub As String

        Ascii2Native = ""
        aExp = "(" & aExp & ")"
        For i = 1 To Len(aExp)
            aChar = Mid(aExp, i, 1)
            If aChar = cstBoundL Or aChar = cstBoundR Then
                aVarNameA = ""
                For j = 1 To aVarNameL.Count()
                    aVarNameA = aVarNameA & CStr(aVarNameL(j))
                Next
                If aChar = "[" Then
                    Ascii2Native = Ascii2Native & aVarNameA
                ElseIf m_hMap.ContainsKey(aVarNameA) Then
                    Ascii2Native = Ascii2Native & m_hMap(aVarNameA)(cstLocalVarName)
                Else
                    aPos = InStr(aVarNameA, ".")
                    If aPos > 1 Then
                        aSub = Strings.Left(aVarNameA, aPos - 1)
                        If aSub = "Mdr_Field" Then
                            'key is id
                            Dim aVarName = m_hMap(aSub)(cstLocalVarName)
                            ' Drops the prefix, its dot and the trailing dot: "Mdr_Field.42."
                            ' gives "42".
                            aSub = Mid(aVarNameA, aPos + 1, Len(aVarNameA) - aPos - 1)
                            If m_hFlds_keyIsId.Count = 0 Then
                                GetFldOnTmp()
                            End If
                            If m_hFlds_keyIsId.ContainsKey(aSub) Then
                                aVarName = aVarName & "." & m_hFlds_keyIsId(aSub) & "."
                                Ascii2Native = Ascii2Native & aVarName
                            End If
                        End If
                    End If
                End If
                Ascii2Native = Ascii2Native & aChar
                aVarNameL = New Collection
            Else
                aVarNameL.Add(aChar)
            End If
        Next
        ' The text after the last bound, with the closing parenthesis, is kept as it is.
        For j = 1 To aVarNameL.Count()
            Ascii2Native = Ascii2Native & CStr(aVarNameL(j))
        Next
        If Len(Ascii2Native) > 1 Then
            Ascii2Native = Mid(Ascii2Native, 2, Len(Ascii2Native) - 2)
        End If
    End Function

    Private Sub btnCancel_Click(ByVal sender As System.Object,
                                ByVal e As System.EventArgs) _
                                Handles btnCancel.Click

        ' Errors are reported through ErrorControl with the form caption, the same pattern as the
        ' other handlers.
        On Error GoTo ErrorHandler

        Me.Close()

        Exit Sub
ErrorHandler:
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    ''' <summary>
    ''' Registers the fixed variables; each call also creates a toolbar button, so this order is the
    ''' button order.
    ''' </summary>
    Private Sub Form_Initialize_Renamed()

        On Error GoTo ErrorHandler
        AddEntry(m_hMap, "Act_BeginDate", ResourceControl.LoadResString("2045"))
        AddEntry(m_hMap, "Act_EndDate", ResourceControl.LoadResString("2046"))
        AddEntry(m_hMap, "Lgn_ChsName", ResourceControl.LoadResString("2047"))
        AddEntry(m_hMap, "Lgn_EngName", ResourceControl.LoadResString("2048"))

        Exit Sub
ErrorHandler:
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)

    End Sub

    ''' <summary>
    ''' Runs on every close, whether through OK, Cancel or otherwise, so ShowAndReturn gets both
    ''' forms of the current text.
    ''' </summary>
    Private Sub FrmDgn_PrintExp_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        m_sExp = Trim(TextExp.Text)
        m_sExpS = Native2Ascii(m_sExp)
    End Sub

    Private Sub FrmDgn_PrintExp_Load(ByVal eventSender As System.Object,
                                     ByVal eventArgs As System.EventArgs) _
                                     Handles MyBase.Load

        On Error GoTo ErrorHandler

        ' A new expression starts with a field token built from the localized name of the
        ' Act_BeginDate entry.
        If String.IsNullOrEmpty(m_sExp) Then
            m_sExp = "[Mdr_Field." &
                m_hMap("Act_BeginDate")(cstLocalVarName) & ".]"
        End If

        TextExp.Text = m_sExp
        TextExp.SelectionLength = 0
        ' With nothing selected, the colour applies at the caret, to text typed there next.
        TextExp.SelectionColor = SystemColors.Highlight

        Exit Sub
ErrorHandler:
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    ''' <summary>
    ''' Stores one array under both keys. A name already present is skipped, but a new name whose
    ''' localized name is already in m_hMapRev makes Add raise. The button is named with the
    ''' internal name, which Toolbar1_ItemClicked uses to find the entry, and takes its image from
    ''' ImageList1 under that key.
    ''' </summary>
    Private Sub AddEntry(ByRef map As Dictionary(Of String, String()), ByVal name As String, ByVal localName As String)
        Dim entry(2) As String

        Dim aToolItem As ToolStripItem

        entry(0) = localName
        entry(1) = name
        If Not map.ContainsKey(entry(1)) Then
            map.Add(entry(1), entry)
            m_hMapRev.Add(entry(0), entry)

            aToolItem = Toolbar1.Items.Add(localName, ImageList1.Images.Item(name))
            With aToolItem
                .Name = name
                .DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
            End With
        End If
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object,
                            ByVal e As System.EventArgs) _
                            Handles btnOk.Click

        On Error GoTo ErrorHandler

        Me.Close()

        Exit Sub
ErrorHandler:
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub TextExp_Click(ByVal eventSender As System.Object,
                              ByVal eventArgs As System.EventArgs) _
                              Handles TextExp.Click

        On Error GoTo ErrorHandler

        ' InStr in GetBoundPos needs a start of at least 1, so a caret at the very beginning is
        ' ignored.
        If (TextExp.SelectionStart = 0) Then Exit Sub

        Dim aPosL As Int32
        Dim aPosR As Int32

        aPosL = GetBoundPos(cstBoundL)
        aPosR = GetBoundPos(cstBoundR)

        ' Both results are 1-based bracket positions, and the selection start is 0-based. For
        ' example, in "ab[Xy]c" with the caret at 4 the brackets are at 3 and 6, so "[Xy]" is
        ' selected.
        If aPosL > -1 And aPosR > -1 And aPosR > aPosL Then
            TextExp.SelectionStart = aPosL - 1
            TextExp.SelectionLength = aPosR - aPosL + 1
        End If

        Exit Sub
ErrorHandler:
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    ''' <summary>
    ''' For "[" this finds the nearest bracket at or before the caret, and for "]" the nearest from
    ''' the caret on. It returns -1 when the nearer bracket of the other kind shows the caret lies
    ''' outside a token, and otherwise the found position, which is 0 if none is found.
    ''' </summary>
    Private Function GetBoundPos(ByVal bound As String) As Int32
        Dim aExp As String
        Dim bPos As Int32
        Dim ePos As Int32
        Dim cPos As Int32

        aExp = TextExp.Text
        cPos = TextExp.SelectionStart

        If bound = cstBoundL Then
            bPos = InStrRev(aExp, cstBoundL, cPos)
            ePos = InStrRev(aExp, cstBoundR, cPos)
            If bPos > -1 And ePos > -1 And bPos < ePos And bPos < cPos And ePos <= cPos Then
                GetBoundPos = -1
            Else
                GetBoundPos = bPos
            End If
        ElseIf bound = cstBoundR Then
            bPos = InStr(cPos, aExp, cstBoundR, CompareMethod.Text)
            ePos = InStr(cPos, aExp, cstBoundL, CompareMethod.Text)
            If bPos > -1 And ePos > -1 And bPos > ePos And bPos > cPos And ePos > cPos Then
                GetBoundPos = -1
            Else
                GetBoundPos = bPos
            End If
        Else
            GetBoundPos = -1
        End If
    End Function

    Private Sub GetFldOnTmp()
        Dim i As Int32
        Dim j As Int32
        Dim aCnt As Int32

        If m_oTabs IsNot Nothing Then Exit Sub

        ' m_sRtId must already be set by ShowAndReturn or RtId, since it selects which tables are
        ' loaded.
        m_oRttRepo.Connect(g_newConnState, "", "")

        m_oTabs = m_oRttRepo.GetAll(m_sRtId, True, False, False)

        If m_oTabs Is Nothing Then
            ' A failed load raises the repository's own error number and text.
            Err.Raise(m_oRttRepo.ErrNumber, , m_oRttRepo.ErrDescription)
        End If

        aCnt = m_oTabs.Count
        For i = 0 To aCnt - 1
            Dim aTab = m_oTabs.Item(i)
            Dim aName As String = aTab.Name
            Dim aFCnt As Int32 = aTab.Fields.Count
            For j = 0 To aFCnt - 1
                With aTab.Fields.Item(j)
                    ' Each field is registered under "table.field" with its id as text.
                    AppendFlds(aName, .Name, CStr(.Id))
                End With
            Next
        Next

    End Sub

    ''' <summary>
    ''' Adds a field to both lookups. A name containing a dot keeps only its part before the first
    ''' dot, and the id is cut the same way, so "Addr.City" with id "12.3" becomes "Addr" and "12".
    ''' An id already present is skipped, but a new id whose name key already exists makes Add
    ''' raise.
    ''' </summary>
    Private Sub AppendFlds(ByVal tName As String,
                           ByVal fldName As String,
                           ByVal rtfId As String)

        If InStr(fldName, ".") > 0 Then
            fldName = Split(fldName, ".")(0)
            rtfId = Split(rtfId, ".")(0)
        End If
        If m_hFlds_keyIsId.ContainsKey(rtfId) Then
            Exit Sub
        End If

        Dim aKey As String
        ' An empty table name, as passed for the picker's choice, keys the field by its bare name.
        If tName <> "" Then
            aKey = tName & "." & fldName
        Else
            aKey = fldName
        End If

        m_hFlds_keyIsName.Add(aKey, rtfId)
        m_hFlds_keyIsId.Add(rtfId, aKey)
    End Sub

    Private Sub Toolbar1_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles Toolbar1.ItemClicked
        Dim aToolItem As System.Windows.Forms.ToolStripItem
        Dim aStartPos As Int32
        Dim aTxt As String
        Dim aReplace As String
        Dim aState As String
        Dim aNewState As String

        aToolItem = e.ClickedItem
        On Error GoTo ErrorHandler

        ' Only buttons created by AddEntry are handled; their Name is the internal map key.
        If Not m_hMap.ContainsKey(aToolItem.Name) Then
            Exit Sub
        End If

        aReplace = m_hMap(aToolItem.Name)(cstLocalVarName)
        ' For Mdr_Field the picker is opened. When it returns True, the chosen name is added
        ' between dots and registered with its id through AppendFlds, so Native2Ascii can resolve
        ' it.
        If aToolItem.Name = "Mdr_Field" Then
            aState = ""
            aNewState = ""

            If CesControl.ShowSelFlds(m_sRtId, "", aState, aNewState, True, False) Then
                aReplace = aReplace & "." & aNewState & "."
                AppendFlds("", aNewState, aState)
            End If
        End If

        aStartPos = TextExp.SelectionStart

        aTxt = TextExp.Text

        ' The token is inserted at the caret and any selected text stays: "a+b" with the caret at
        ' 2 and local name L becomes "a+[L]b".
        aTxt = Mid(aTxt, 1, aStartPos) &
        cstBoundL & aReplace & "]" &
        Mid(aTxt, aStartPos + 1)

        TextExp.Text = aTxt

        Exit Sub
ErrorHandler:
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub
End Class
