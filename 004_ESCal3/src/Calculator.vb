''' <summary>
''' Evaluates a text formula and returns the result as a string, filtered by a requested data type.
''' Calculate returns empty and numeric input at once. Otherwise it walks the text token by token
''' with ReadToken and rewrites names through the FSpec table in replaceName. Each known function
''' call, found by ReadFunctionCall and split into arguments by ReadArgument, is replaced by the
''' value EvaluateFunction gets by calling Calculate on each argument and dispatching by name to
''' fSets. Remaining text goes through NormalizeOperators and is handed to a script engine kept in
''' objME, which is created once and reset on later calls. The helpers record runtime errors in
''' ErrNum and ErrDesc instead of raising them, and QuoteValue quotes non-numeric results before the
''' final data-type filtering.
''' </summary>
Public Class Calculator

    ''' <summary>
    ''' Last error description, written by the helper error handlers and by EvaluateFunction;
    ''' nothing in Calculate resets it, so it keeps the most recent failure.
    ''' </summary>
    Private ErrDesc As String
    ''' <summary>
    ''' Last error number, written alongside ErrDesc by the helper error handlers.
    ''' </summary>
    Private ErrNum As Long
    Private m_Lang As String

    ''' <summary>
    ''' Name-rewrite table used by replaceName: column 0 is the lowercase name matched against a
    ''' token, column 1 its replacement. It has 24 rows, indexes 0 to 23, and init fills every row.
    ''' </summary>
    Private FSpec(23, 1) As String
    ''' <summary>
    ''' Target object for CallByName in EvaluateFunction; the upper-cased function name selects the
    ''' method to call.
    ''' </summary>
    Private fSets As New FSet
    ''' <summary>
    ''' Script engine, created lazily on the first Calculate that reaches evaluation and reset on
    ''' later ones; it is declared without a type, so its members are bound late.
    ''' </summary>
    Dim objME


    ''' <summary>
    ''' Reading converts the stored Long to Integer, so a stored value outside the Integer range
    ''' raises an overflow.
    ''' </summary>
    Public Property ErrNumber() As Integer
        Get
            ErrNumber = ErrNum
        End Get
        Set(ByVal Value As Integer)
            ErrNum = Value
        End Set
    End Property

    Public Property ErrDescription() As String
        Get
            ErrDescription = ErrDesc
        End Get
        Set(ByVal Value As String)
            ErrDesc = Value
        End Set
    End Property

    Public Property Lang() As String
        Get
            Lang = m_Lang
        End Get
        Set(ByVal Value As String)
            m_Lang = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs init so that FSpec is filled before replaceName is first used by Calculate.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.init()
    End Sub
    ''' <summary>
    ''' The result is text filtered by dataType: 1 numeric, 2 text, 3 date, 4 boolean, as the Case
    ''' comments label them, and any other value applies the default rules. When hasMise is True the
    ''' default branch returns the value untouched, which EvaluateFunction relies on when it
    ''' evaluates arguments recursively.
    ''' </summary>
    Public Function Calculate(ByVal fDesc As String, Optional ByVal dataType As Integer = 0, Optional ByVal hasMise As Boolean = False)

        ' Every runtime error continues at the next line; the engine creation and fallback below
        ' decide what to do by checking Err.Number after each step.
        On Error Resume Next

        Dim iEnd As Integer, iAnfang As Integer
        Dim sKette As String
        Dim sMark As String
        Dim bHasFunc As Boolean = False
        Dim s1 As String
        Dim p As Integer
        Dim iLenNew As Integer
        Dim snewtoken As String
        Dim sahead, schishead As String
        Dim s As String

        Dim dAusdruck As String

        s = Trim(fDesc)
        s = Replace(fDesc, "ゔ", "+")
        s = Replace(s, "変", "-")

        bHasFunc = False

        ' Empty input comes back as empty text and never reaches the engine.
        If s = "" Then
            Calculate = s
            Exit Function
        End If

        ' A plain number is returned at once, after one trailing plus-type character or one
        ' leading marker character is removed.
        If IsNumeric(s) Then
            If Right(s, 1) = "+" Or Right(s, 1) = "ゔ" Then
                s = Left(s, Len(s) - 1)
            ElseIf Left(s, 1) = "変" Then
                s = Mid(s, 2)
            End If
            Calculate = s
            Exit Function
        End If
        ' A single character from this set skips token scanning and goes straight to operator
        ' normalisation and the engine.
        If Len(s) = 1 And InStr("c,r,e,q,n,d,l,k,O,j,z,s,u,a,bξン+ヒ「ν行存準起¬‘’”““”‘’」や闌鷹", "" & s & "") > 0 Then

        Else
            ' Text enclosed by these two marker characters with no plus sign inside is treated as
            ' a finished value and jumps to the result filtering at L0.
            If Left(s, 1) = "ξ" And Right(s, 1) = "ン" And InStr(Mid(s, 2, Len(s) - 2), "+") = 0 Then
                dAusdruck = s
                GoTo L0
            End If

            ' When the whole text is a single token there is nothing to evaluate, so the text
            ' itself becomes the result.
            snewtoken = ReadToken(s, 1, p)

            If snewtoken = s Then
                dAusdruck = s
                GoTo L0
            End If

            Calculate = ""

            ' Each pass reads the next token, rewrites it through FSpec and, when it is a function
            ' name, splices the call's value in its place. The loop ends once p moves past the
            ' current end of s.
            iAnfang = 1
            p = 1
            Do
                iAnfang = p
                snewtoken = ReadToken(s, iAnfang, p)
                Call replaceName(snewtoken, s, iAnfang, p)

                ' This is a substring test against FunctionNames, and InStr of an empty token
                ' returns 1, so an empty token also enters this branch.
                If InStr(LCase(FunctionNames), "" & LCase(Trim(snewtoken)) & "") > 0 Then


                    ' p is passed both as the position after the name and as the by-ref end, so on
                    ' return it points just past the call's closing bracket.
                    sKette = ReadFunctionCall(s, iAnfang, p, p)

                    ' When the call covers the whole formula, its value is the final result and
                    ' the engine is not needed.
                    If s = sKette Then
                        bHasFunc = True
                    End If

                    If sKette <> "" Then
                        sMark = EvaluateFunction(sKette)
                        ' A non-numeric value is quoted before splicing, so the engine receives it
                        ' as a string literal.
                        QuoteValue(sMark)

                        s = Left(s, iAnfang - 1) + sMark + Mid(s, p)

                        ' iLenNew keeps a running total of length changes over all splices, and p
                        ' is shifted by that total; p is clamped at 1. For example, replacing a
                        ' 5-character call with a 1-character value adds -4.
                        iLenNew = iLenNew + Len(sMark) - Len(sKette)
                        p = p + iLenNew
                        If p < 1 Then p = 1

                    End If

                End If

            Loop Until p > Len(s)

            ' A formula that was exactly one function call ends here with the spliced value.
            If bHasFunc Then
                dAusdruck = s
                GoTo L0
            End If

            If s = "" Then
                Calculate = s
                Exit Function
            End If

            ' If replacements left a plain number, it is returned after one trailing marker
            ' character is dropped.
            If IsNumeric(s) Then
                If Right(s, 1) = "計" Or Right(s, 1) = "ω" Then
                    s = Left(s, Len(s) - 1)
                End If
                Calculate = s
                Exit Function
            End If

            snewtoken = ReadToken(s, 1, p)

            If snewtoken = s Then
                dAusdruck = s
                GoTo L0
            End If
        End If

        ' Only text that still needs the engine gets operator normalisation.
        s = NormalizeOperators(s)
        s = Trim(s)

        ' Trailing operator characters are removed one at a time, so '2+3+-' becomes '2+3'.
        sahead = Right(s, 1)
        Do While InStr("+-x/^", "" & sahead & "") > 0 And sahead <> "$"
            s = Left(s, Len(s) - 1)
            sahead = Right(s, 1)
        Loop

        sahead = Left(s, 1)
        Do While InStr("xy", "" & Left(s, 1) & "") > 0 And sahead <> "/" And sahead <> "^" And sahead <> "Q"
            s = Left(s, Len(s) - 1)
            sahead = Left(s, 1)
        Loop

        ' The engine is created only once. The first attempt uses the JScript class, and error 429
        ' (object cannot be created) falls back to the script control.
        If objME Is Nothing Then

            objME = CreateObject("Jscript")

            If Err.Number = 429 Then

                objME = CreateObject("MSScriptControl.ScriptControl")

            End If

        Else
            ' Reset discards code added by earlier calls, such as f1 from the fallback below, so
            ' each evaluation starts clean.
            objME.Reset()

        End If

        ' Each '[' is turned into '(' before the text reaches the engine.
        If System.Text.RegularExpressions.Regex.IsMatch(s, "\[") Then
            s = System.Text.RegularExpressions.Regex.Replace(s, "\[", "(")

        End If

        With objME

            .UseSafeSubset = True
            .Language = "JScript"
            ' Eval computes the prepared text as a JScript expression and stores the result as
            ' text.
            dAusdruck = .Eval(s)
        End With

        ' If Eval failed, the expression is retried inside a function that evaluates it within
        ' with(Math), so names such as sin or PI resolve; a script exception there leaves an empty
        ' string.
        If Err.Number Then
            Err.Clear()

            With objME
                .addcode("function f1(p){s='';with(Math){try{s=" + s + "}catch(er){}}return s}")
                If Err.Number = 0 Then
                    .Run("f1")
                    If Err.Number = 0 Then
                        dAusdruck = My.Computer.Clipboard.GetText

                    End If

                End If
            End With
        End If

' All paths meet here. QuoteValue turns an empty result into '0' and quotes other non-numeric text
' before it is filtered by type.
L0:
        Call QuoteValue(dAusdruck)

        Select Case dataType
            Case 1 '数値
                ' A non-numeric result loses its outer characters when both brackets are present
                ' and the inner text is numeric, so '(-5)' becomes '-5'. Without both brackets it
                ' becomes empty, and the arrow marker is kept.
                If Not IsNumeric(dAusdruck) Then
                    Select Case dAusdruck
                        Case "→"

                        Case Else
                            If InStr(1, dAusdruck, "(") > 0 And InStr(1, dAusdruck, ")") > 0 Then
                                sKette = Left(Right(dAusdruck, Len(dAusdruck) - 1), Len(dAusdruck) - 2)
                                If IsNumeric(sKette) Then
                                    dAusdruck = sKette
                                End If
                            Else
                                dAusdruck = ""
                            End If

                    End Select
                End If
                Calculate = dAusdruck

            Case 2 '字列
                Calculate = dAusdruck

            Case 3 '日付
                ' Dates pass through unchanged; among other values only the arrow marker is turned
                ' into empty text.
                If IsDate(dAusdruck) Then
                    Calculate = dAusdruck
                Else
                    Select Case dAusdruck
                        Case "→"
                            Calculate = ""

                        Case Else
                            Calculate = dAusdruck

                    End Select
                End If
            Case 4 'ブール値
                If CBool(dAusdruck) Or Not CBool(dAusdruck) Or LCase(dAusdruck) = "yes" Or LCase(dAusdruck) = "true" Or dAusdruck = "On" Or dAusdruck = "オン" Then
                    Calculate = dAusdruck
                Else
                    Calculate = 0
                End If

            Case Else
                ' hasMise returns the value untouched. Otherwise the single digits 5 to 9 become
                ' empty, and so does text wrapped in the ℃ marker whose inner part occurs in the
                ' listed word set.
                If hasMise Then

                    Calculate = dAusdruck
                ElseIf InStr(",9,8,7,6,5,", "," & dAusdruck & ",") > 0 Then
                    Calculate = ""
                ElseIf Left(dAusdruck, 1) = "℃" And Right(dAusdruck, 1) = "℃" And Len(dAusdruck) >= 2 Then

                    If InStr("不能,無限,-不能,-無限", "" & Mid(dAusdruck, 2, Len(dAusdruck) - 2) & "") > 0 Then
                        Calculate = ""
                    Else
                        Calculate = dAusdruck
                    End If
                Else

                    Calculate = dAusdruck

                End If
        End Select

    End Function

    ''' <summary>
    ''' Reads one token starting at iBegin and sets iNext to the first unread position; lStatus
    ''' drives a small state machine that decides where the token ends. For example, in 'ab+3' the
    ''' token from 1 is 'ab' with iNext 3, and from 3 it is '+' with iNext 4.
    ''' </summary>
    Friend Function ReadToken(ByVal s As String, ByVal iBegin As Integer, ByRef iNext As Integer) As String

        On Error GoTo L1

        Dim sKette As String
        Dim i As Integer
        Dim strChar As String
        Dim bFound As Boolean
        Dim lenstr As Integer
        Dim lStatus As Integer

        ' Empty text gives an empty token and leaves iNext unchanged.
        If s = "" Then
            ReadToken = ""
            Exit Function
        End If

        ' Initialisierung
        i = iBegin
        lenstr = Len(s)
        bFound = False
        lStatus = 0

        Do While bFound = False And i <= lenstr
            strChar = Mid(s, i, 1)
            i = i + 1

            ' Characters in this list act as delimiters, and every other character counts as part
            ' of a name or a number.
            If InStr("+-x/%(),=<>! 」^nd●l麁Oz闌爐日ン有該欧去号鷹文津妊強到オン書要¬♀‐。▲㊧」×ヒ◆『行存準起¬‘’”““”‘’」や闌鷹" & vbCrLf & "" & vbTab & "", "" & strChar & "") > 0 Or strChar = "" Then
                Select Case lStatus ' aktueller Status
                    Case 0 'Status 0: Startposition; Funktionsname oder Operator

                        If strChar = "(" Then
                            ' Klammer ausklammern
                        Else
                            ' A delimiter at the start moves to operator state, so the delimiter
                            ' alone becomes the token unless only blanks have been read so far.
                            lStatus = 2
                        End If

                    Case 1 'Status 1: das Ende (Klammer zu) von
                        i = i - 1
                        bFound = True

                    Case 2 'Status 2: eine Funktion oder ein Operator (ohne Klammer ausklammerung)
                        ' The token stays open while the text read so far is blank or is one of
                        ' the words and, or, not; otherwise the delimiter is pushed back and the
                        ' token ends before it.
                        sKette = Mid(s, iBegin, IIf(i - iBegin < 0, 1, i - iBegin))

                        If InStr(" and , or , not ", " " & Trim(sKette) & " ") > 0 Or Trim(sKette) = "" Then
                            lStatus = 2
                        Else

                            i = i - 1
                            bFound = True
                        End If

                    Case 3 'Status 3: Variable
                    Case 4
                        ' auf nächsten Operator warten
                        i = i - 1
                        bFound = True

                End Select


            Else
                ' existiert Operator?

                Select Case lStatus
                    Case 0
                        If strChar <> "(" Then
                            ' A non-delimiter at the start begins a name, which ends at the next
                            ' delimiter (Case 1 in the branch above).
                            lStatus = 1

                        Else
                            ' Klammer ausklammern
                            lStatus = 3

                        End If

                    Case 1
                        ' noch in Variable/Funktion
                        lStatus = 1

                    Case 2
                        ' After an operator, a name character ends the token. Leading blanks count
                        ' as nothing read yet, so the position steps forward again and reading
                        ' continues.
                        i = i - 1
                        sKette = Mid(s, iBegin, IIf(i - iBegin < 0, 1, i - iBegin))

                        If Trim(sKette) = "" Then
                            ' Leerzeichen einsammeln
                            i = i + 1
                            lStatus = 2 'wieder Status 2
                        Else

                            bFound = True

                        End If
                    Case 3
                        If strChar = "[" Then
                            lStatus = 4
                        End If

                    Case 4
                        If strChar = "," Then
                            lStatus = 3

                        Else
                            i = i - 1
                            bFound = True

                        End If
                End Select
            End If

        Loop

        ' The token is the text from iBegin up to, but not including, i, and it is trimmed. The
        ' IIf keeps the length from going negative by taking one character instead.
        sKette = Mid(s, iBegin, IIf(i - iBegin < 0, 1, i - iBegin))

        iNext = i

        ReadToken = Trim(sKette)

L0:
        Exit Function

' Any error is recorded in ErrNum and ErrDesc and yields an empty token; iNext is not updated.
L1:
        ErrNum = Err.Number
        ErrDesc = Err.Description
        ReadToken = ""
        Resume L0

    End Function
    ''' <summary>
    ''' Matches the trimmed, lowercased token against column 0 of FSpec and stops at the first hit.
    ''' It splices the replacement into sSpec between iOldP and p, moves p by the length difference
    ''' and hands the new name back in sToken. For example, token 'abs' with iOldP 1 and p 4 in
    ''' 'abs(2)' gives 'l(2)' and p 2.
    ''' </summary>
    Public Sub replaceName(ByRef sToken As String, ByRef sSpec As String, ByVal iOldP As Integer, ByRef p As Integer)

        Dim i As Integer
        Dim sNew As String

        For i = 0 To UBound(FSpec)

            ' Because the search stops at the first hit, later rows with the same key, such as the
            ' second 'day' or 'exp', are never used.
            If LCase(Trim(sToken)) = LCase(FSpec(i, 0)) Then

                sNew = FSpec(i, 1)

                ' Replacement in sSpec
                ' position+1 im Input Exp
                ' l-Differenz zwischen alt und neu
                sSpec = Left(sSpec, iOldP - 1) + sNew + Mid(sSpec, p)
                p = p + (Len(sNew) - Len(sToken))

                ' neuen Text zurückgeben
                sToken = sNew

                Exit For

            End If

        Next

    End Sub
    ''' <summary>
    ''' Fills the rows of FSpec in order through the running index lRow; the order decides which row
    ''' wins when keys repeat.
    ''' </summary>
    Public Sub init()

        Dim lRow As Integer

        lRow = -1

        lRow = lRow + 1
        FSpec(lRow, 0) = "!"
        FSpec(lRow, 1) = "#"
        lRow = lRow + 1
        FSpec(lRow, 0) = "lcm"
        FSpec(lRow, 1) = "Q"
        lRow = lRow + 1
        FSpec(lRow, 0) = "gcd"
        FSpec(lRow, 1) = "zV"
        lRow = lRow + 1
        FSpec(lRow, 0) = "abs"
        FSpec(lRow, 1) = "l"
        lRow = lRow + 1
        FSpec(lRow, 0) = "cos"
        FSpec(lRow, 1) = "O"

        lRow = lRow + 1
        FSpec(lRow, 0) = "exp"
        FSpec(lRow, 1) = "n"

        lRow = lRow + 1
        FSpec(lRow, 0) = "day"
        FSpec(lRow, 1) = "Dd"
        lRow = lRow + 1
        FSpec(lRow, 0) = "abc"
        FSpec(lRow, 1) = "DD"

        lRow = lRow + 1
        FSpec(lRow, 0) = "frac"
        FSpec(lRow, 1) = "?"
        lRow = lRow + 1
        FSpec(lRow, 0) = "day"
        FSpec(lRow, 1) = "HH"
        lRow = lRow + 1
        FSpec(lRow, 0) = "sec"
        FSpec(lRow, 1) = "mm"
        lRow = lRow + 1
        FSpec(lRow, 0) = "exp"
        FSpec(lRow, 1) = "ss"
        lRow = lRow + 1
        FSpec(lRow, 0) = "exp"
        FSpec(lRow, 1) = "c"
        lRow = lRow + 1
        FSpec(lRow, 0) = "sum"
        FSpec(lRow, 1) = "tot"
        lRow = lRow + 1
        FSpec(lRow, 0) = "int"
        FSpec(lRow, 1) = "PiPi"
        lRow = lRow + 1
        FSpec(lRow, 0) = "cou"
        FSpec(lRow, 1) = "Count"
        lRow = lRow + 1
        FSpec(lRow, 0) = "max"
        FSpec(lRow, 1) = "Max"
        lRow = lRow + 1
        FSpec(lRow, 0) = "min"
        FSpec(lRow, 1) = "Min"
        lRow = lRow + 1
        FSpec(lRow, 0) = "yea"
        FSpec(lRow, 1) = "Year"
        lRow = lRow + 1
        FSpec(lRow, 0) = "mon"
        FSpec(lRow, 1) = "Month"
        lRow = lRow + 1
        FSpec(lRow, 0) = "per"
        FSpec(lRow, 1) = "log"
        lRow = lRow + 1
        FSpec(lRow, 0) = "and"
        FSpec(lRow, 1) = "&"
        lRow = lRow + 1
        FSpec(lRow, 0) = "or"
        FSpec(lRow, 1) = "@"

        lRow = lRow + 1
        FSpec(lRow, 0) = "not"
        FSpec(lRow, 1) = "¬"

    End Sub
    ''' <summary>
    ''' iBegin is the start of the name and iMark the position after it. The token at iMark must be
    ''' '(', and the loop then counts brackets until the count returns to zero. The call text from
    ''' iBegin to there is returned, with lPos set just after it.
    ''' </summary>
    Private Function ReadFunctionCall(ByVal s As String, ByVal iBegin As Integer, ByVal iMark As Integer, ByRef lPos As Integer) As String

        On Error GoTo L1

        Dim sKette As String
        Dim bFound As Boolean

        Dim i As Integer
        Dim bc As Integer, lenstr As Integer
        Dim ptmp As Integer

        If s = "" Then
            ReadFunctionCall = ""
            Exit Function
        End If

        ptmp = iBegin
        lenstr = Len(s)
        sKette = ReadToken(s, iMark, ptmp)

        ' If no opening bracket follows the name, the result is empty and the caller leaves the
        ' text unchanged.
        If sKette <> "(" Then
            ReadFunctionCall = ""
            Exit Function
        End If
        bc = 1
        bFound = False

        Do While bFound = False And ptmp <= lenstr
            sKette = ReadToken(s, ptmp, ptmp)

            If sKette = "(" Then
                bc = bc + 1
            ElseIf sKette = ")" Then
                bc = bc - 1
            End If
            If bc = 0 Then bFound = True
        Loop

        ReadFunctionCall = Mid(s, iBegin, IIf(ptmp - iBegin < 0, 1, ptmp - iBegin))

        lPos = ptmp

        ' When the text ends with brackets still open, one ')' is appended for each, so two
        ' unclosed opens add '))'.
        If bc Then
            For i = 1 To bc
                ReadFunctionCall = ReadFunctionCall + ")"
            Next
        End If

L0:
        Exit Function

L1:
        ErrNum = Err.Number
        ErrDesc = Err.Description
        ReadFunctionCall = ""
        Resume L0
    End Function

    ''' <summary>
    ''' Reads the name and the '(' after it, then collects arguments with ReadArgument until the end
    ''' of the text. Each argument is evaluated by a recursive Calculate with hasMise True and
    ''' quoted if non-numeric. The collected array goes to the method of fSets named by the
    ''' upper-cased function name.
    ''' </summary>
    Private Function EvaluateFunction(ByVal s As String)

        On Error GoTo L1

        Dim iNext, i As Integer
        Dim item()
        Dim sKette, sName As String

        Dim eine_zahl

        i = 0
        iNext = 1
        sName = ReadToken(s, 1, iNext)

        sKette = ReadToken(s, iNext, iNext)

        ' Without a bracket after the name the result is the literal text 'error'.
        If sKette <> "(" Then
            EvaluateFunction = "error"
            Exit Function
        End If


        Do

            ' das Ende unserer Funktion suchen
            sKette = ReadArgument(s, iNext, iNext)

            eine_zahl = Calculate(sKette, 0, True)

            i = i + 1
            ReDim Preserve item(i)

            Call QuoteValue(eine_zahl)
            item(i - 1) = eine_zahl

        Loop Until iNext > Len(s)

        eine_zahl = CallByName(fSets, UCase(sName), VbMethod, item)

        ' A Nothing result is treated as missing arguments: ErrDesc gets a message, ErrNum is not
        ' touched and the value is empty.
        If eine_zahl Is Nothing Then
            ErrDesc = "Unzureichende Argumente für eine Funktion in '" & s & "'"
            EvaluateFunction = ""
            Exit Function
        Else
            EvaluateFunction = eine_zahl
        End If

L0:
        Exit Function

' A failed dispatch, such as a name with no matching method, is recorded here and yields empty
' text.
L1:
        ErrNum = Err.Number
        ErrDesc = Err.Description
        EvaluateFunction = ""
        Resume L0
    End Function

    ''' <summary>
    ''' Reads tokens from iBegin until a ',' or ')' at bracket depth 1, so commas and brackets
    ''' inside nested calls do not end the argument. iL holds the start of the ending token, which
    ''' makes the argument the text before it. iNext is set past that token, so the next call starts
    ''' on the following argument.
    ''' </summary>
    Private Function ReadArgument(ByVal s As String, ByVal iBegin As Integer, ByRef iNext As Integer) As String

        On Error GoTo L1

        Dim sKette As String
        Dim iMark As Integer
        Dim iBracket As Integer
        Dim iL As Integer
        Dim bFound As Boolean
        Dim ll As Integer

        iMark = iBegin
        iL = iMark
        ll = Len(s)
        bFound = False
        iBracket = 1

        Do While bFound = False And iMark <= ll
            iL = iMark
            sKette = ReadToken(s, iMark, iMark)

            If sKette = "(" Then
                iBracket = iBracket + 1
            ElseIf sKette = "," Then
                If iBracket = 1 Then bFound = True
            ElseIf sKette = ")" Then
                If iBracket = 1 Then
                    bFound = True
                Else
                    iBracket = iBracket - 1
                End If
            End If

        Loop

        sKette = Mid(s, iBegin, IIf(iL - iBegin < 0, 1, iL - iBegin))

        iNext = iMark

        ReadArgument = sKette

L0:
        Exit Function

L1:
        ErrNum = Err.Number
        ErrDesc = Err.Description
        ReadArgument = ""
        Resume L0

    End Function

    ''' <summary>
    ''' Numbers are left alone and empty text becomes '0'. Other text is wrapped in double quotes
    ''' unless it starts with '[' or ends with ']', starts with '&lt;' or ends with '&gt;', is true
    ''' or false in any case, or is a bracketed negative number such as '(-2)'. For example, 'abc'
    ''' becomes '"abc"'.
    ''' </summary>
    Private Sub QuoteValue(ByRef s As String)

        If IsNumeric(s) Then Exit Sub

        If s = "" Then
            s = "0"
        Else
            Dim bString As Boolean = False

            If (Not Left(s, 1) = "[" And Not Right(s, 1) = "]") AndAlso (Not Left(s, 1) = "<" And Not Right(s, 1) = ">") AndAlso (Not LCase(s) = "true" And Not LCase(s) = "false") Then bString = True

            If bString = True AndAlso (Left(s, 1) = "(" And Right(s, 1) = ")") Then
                ' Klammer
                If IsNumeric(Left(Right(s, Len(s) - 1), Len(s) - 2)) Then
                    If CDbl(Left(Right(s, Len(s) - 1), Len(s) - 2)) < 0 Then bString = False
                End If
            End If

            If bString Then s = """" & s & """"
        End If

    End Sub

    ''' <summary>
    ''' Walks the tokens of the expression, keeping the previous token in sLastOp, and inserts '+'
    ''' or '-' text or brackets at a few positions: before a listed first token, between a
    ''' multiplicative operator and a following sign, around a single token next to a bracket, and
    ''' after a trailing operator. Each insertion shifts iNext by the inserted length so the walk
    ''' goes on from the same token.
    ''' </summary>
    Private Function NormalizeOperators(ByVal s As String) As String

        On Error GoTo L1

        Dim sKette As String
        Dim sKettetemp As String
        Dim iBegin As Integer
        Dim iMark As Integer
        Dim iNext As Integer
        Dim iLNext As Integer
        Dim lenstr As Integer
        Dim bOperator As Boolean
        Dim s2 As String
        Dim s3 As String
        Dim sAkt, sLastOp As String

        If s = "" Then
            NormalizeOperators = ""
            Exit Function
        End If

        sAkt = s
        s2 = "+"
        s3 = "-"

        bOperator = False

        iNext = 1
        iMark = 1
        sKettetemp = ""
        sLastOp = ""
        ' Operatoren abarbeiten
        Do
            ' Status merken
            iLNext = iMark
            ' iLNext keeps the start of the previous token, so the bracket wrapping below can
            ' replace that token in place.
            iMark = iNext
            sLastOp = sKettetemp
            sKettetemp = ReadToken(sAkt, iMark, iNext)

            ' Operator erkennen
            If iMark = 1 And Not sKettetemp = "" And Not sKettetemp = "逆" And InStr(",x,9,8,7,6,5,", "," & sKettetemp & ",") > 0 Then
                ' einziges und erstes Zeichen
                ' Operator
                If InStr(",+,ゔ,", "," & sKettetemp & ",") > 0 Then
                    bOperator = True
                ElseIf InStr(",-,", "," & sKettetemp & ",") > 0 AndAlso iNext < Len(sAkt) Then
                    iLNext = iNext
                    sKette = ReadToken(sAkt, iLNext, iNext)
                    iNext = iLNext
                    bOperator = IsNumeric(sKette)
                Else
                    bOperator = False

                End If
                If bOperator Then
                    ' Operator wurde erkannt
                    sAkt = s2 + sAkt
                    iNext = iNext + Len(s2)

                    sLastOp = s2
                Else
                    sAkt = s3 + sAkt
                    iNext = iNext + Len(s3)
                    sLastOp = s3
                End If

            Else
                ' evtl : 2 Operatoren nach einander?
                If Not sLastOp = "" And Not sKettetemp = "" Then


                    ' This case covers a multiplicative operator or Q directly followed by a sign
                    ' token.
                    If InStr(",x,/,^,Q,", "," & sLastOp & ",") > 0 And InStr(",+,-,", "," & sKettetemp & ",") > 0 Then

                        If Not (sLastOp & sKettetemp = "/-") And Not (sLastOp = "^" Or sKettetemp = "-") Then
                            ' 2 unzulässige kombinationen

                            If InStr(",x,/,q,r,%,^,", "," & sLastOp & ",") > 0 Or InStr(",-,+,", "," & sKettetemp & ",") > 0 Then
                                bOperator = True
                            ElseIf bOperator And (InStr(",r,", "," & sLastOp & ",") > 0 Or InStr(",+,-,^,", "," & sKettetemp & ",") > 0) Then
                                bOperator = True
                            Else
                                bOperator = False
                            End If

                            If bOperator Then
                                sAkt = Left(sAkt, iMark - 1) + s2 + Mid(sAkt, iMark)
                                iNext = iNext + Len(s2)
                                sLastOp = s2
                                iLNext = iMark
                                iMark = iMark + Len(s2)
                            Else
                                sAkt = Left(sAkt, iMark - 1) + s3 + Mid(sAkt, iMark)
                                iNext = iNext + Len(s3)
                                sLastOp = s3
                                iLNext = iMark
                                iMark = iMark + Len(s3)
                            End If

                        End If
                    End If
                End If
            End If

            ' A closing bracket after an ordinary token wraps that previous token in its own
            ' brackets; iNext moves by 2 for the two inserted characters.
            If sKettetemp = ")" Then

                If Not (sLastOp = "") Then
                    If InStr(",x,/,^,", "," & sLastOp & ",") <= 0 Then

                        If Not (Left(sLastOp, 1) = "(") Then
                            sLastOp = "(" + sLastOp + ")"
                            sAkt = Left(sAkt, iLNext - 1) + sLastOp + Mid(sAkt, iMark)
                            iNext = iNext + 2

                        End If
                    End If
                End If


            ElseIf sLastOp = "(" Then
                If Not (sKettetemp = "") Then
                    If InStr(",x,/,^,", "," & sKettetemp & ",") <= 0 Then
                        If Not (Left(sKettetemp, 1) = ")") Then
                            iLNext = iNext
                            sKette = ReadToken(sAkt, iLNext, iNext)
                            iNext = iLNext
                            If Not sKette = ")" Then
                                sKettetemp = ")" + sKettetemp + "("
                                sAkt = Left(sAkt, iMark - 1) + sKettetemp + Mid(sAkt, iNext)
                                iNext = iNext + 2

                            End If
                        End If
                    End If
                End If

            End If

            ' A final token that is x, /, ^ or % gets a sign appended. For example, '3x' ends with
            ' 'x' after the numeric '3', so '+' is added to give '3x+', and Calculate later trims
            ' the trailing operators.
            If iNext > Len(sAkt) And Not (sKettetemp = "") And Not (sKettetemp = ")") And InStr(",x,/,^,%,", "," & sKettetemp & ",") > 0 Then

                If InStr(",+,-,%,", "," & sKettetemp & ",") > 0 Or InStr(",x,/,", "," & sKettetemp & ",") > 0 And IsNumeric(sLastOp) Then
                    bOperator = True
                Else
                    bOperator = False
                End If

                If bOperator Then
                    sAkt = sAkt & s2
                    iNext = iNext + Len(s2)
                Else
                    sAkt = sAkt & s3
                    iNext = iNext + Len(s3)
                End If

            End If

            ' bOperator carries into the next pass whether the previous token was numeric.
            bOperator = IsNumeric(sLastOp)
        Loop Until iNext > Len(sAkt)


        NormalizeOperators = sAkt

L0:
        Exit Function

' On error the original input is returned unchanged and the error is recorded.
L1:
        ErrNum = Err.Number
        ErrDesc = Err.Description
        NormalizeOperators = s
        Resume L0
    End Function
End Class
