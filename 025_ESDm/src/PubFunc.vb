' Shared helpers for delimited string sets, file names and extensions, numeric version suffixes,
' file size text, quote escaping, XML attributes, COM release and shell commands. A set is a
' string of items joined by a split character. Most membership tests wrap both the list and the
' item in that separator, so only whole items match. AppItemToList, MergeSet and
' SetsHasIntersection build on ItemExists. FileIsImage uses GetFileExtend. RealFileName and
' CaxFileComp switch on the document type, and for ctdmProe they find or strip a numeric version
' suffix after the last dot.
Imports System.Runtime.InteropServices.Marshal

Imports Microsoft.VisualBasic.Strings
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.IO
''' <summary>
''' 本模块不再使用。不再适合新模式。
''' </summary>
''' <remarks></remarks>
Public Class PubFunc
    Public Const cstSplitChar As String = "##@+__+@##"
    ''' <summary>
    ''' Four-character extensions in lower and upper case; callers test a name's last four
    ''' characters against this with a plain substring search, so "x.prt" counts as unversioned
    ''' while "x.prt.3" does not.
    ''' </summary>
    Public Const cstProFileTypeExts As String = ".prt|.asm|.drw|.frm|.lay|.sec|" _
    & ".dgm|.rep|.mrk|.igs|.des|.stl|.wrl|.set|.vda|.stp|.stl|.obj|" _
    & ".PRT|.ASM|.DRW|.FRM|.LAY|.SEC|" _
    & ".DGM|.REP|.MRK|.IGS|.DES|.STL|.WRL|.SET|.VDA|.STP|.STL|.OBJ"

    ''' <summary>
    ''' validate the file as Image, validated by extend name base
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstImageFileTypeExts As String = ".png|.jpg|.jpeg|.bmp|.gif|.tiff|.tga|.exif|.fpx"

    ''' <summary>
    ''' Returns 0 for null, empty, unparsable or overflowing text, since TryParse leaves i at 0 on
    ''' failure; "12" gives 12, while "1.5" gives 0.
    ''' </summary>
    Public Shared Function Str2Int(ByVal v As String) As Integer
        If String.IsNullOrEmpty(v) Then Return 0
        Dim i As Integer = 0
        Integer.TryParse(v, i)
        Return i
    End Function

    ''' <summary>
    ''' Starts cmd.exe with redirected streams, feeds the command and then exit through standard
    ''' input, and returns without waiting; Dispose releases the local handle and does not stop the
    ''' shell.
    ''' </summary>
    Public Shared Sub RunCommand(command As String)
        Dim process As System.Diagnostics.Process =
                    New System.Diagnostics.Process()
        process.StartInfo.FileName = "cmd.exe"
        process.StartInfo.UseShellExecute = False
        process.StartInfo.RedirectStandardInput = True
        process.StartInfo.RedirectStandardOutput = True
        process.StartInfo.RedirectStandardError = True
        process.StartInfo.CreateNoWindow = True

        process.Start()
        ' Reading both redirected streams asynchronously keeps the child from blocking on a full
        ' output buffer.
        process.BeginOutputReadLine()
        process.BeginErrorReadLine()
        process.StandardInput.WriteLine(command)
        ' Sending exit makes the shell end after the command, and closing standard input signals
        ' that no more input follows.
        process.StandardInput.WriteLine("exit")
        process.StandardInput.Close()
        process.Dispose()

    End Sub

    Public Shared Function HasSpecialChar(s As String) As Boolean
        '特殊字符定义：,、！、[]、@、#、$、%、^、&、*、|
        Dim c() As Char = {",", "!", "@", "#", "$", "%", "^", "&", "*", "|", "?"}
        ' Checks the eleven characters in the array, including ?; s must not be Nothing.
        HasSpecialChar = s.IndexOfAny(c) >= 0
    End Function


    ''' <summary></summary>
    ''' <param name="char">相连接的字符，可以为词组，如 zzzz</param>
    ''' <param name="spliter"></param>
    ''' <remarks></remarks>
    Public Shared Function CharList(ByVal [char] As String, ByVal n As Integer,
            Optional ByVal spliter As String = ",") As String
        ' Repeats [char] n times joined by spliter, e.g. ("?", 3) gives "?,?,?"; n of 0 or less
        ' gives "".
        Dim s As String = ""
        For i = 1 To n
            If i = 1 Then
                s = [char]
            Else
                s = s & spliter & [char]
            End If
        Next
        Return s
    End Function

    ''' <summary>
    ''' Updates itemList in place and also returns it. An empty itemName changes nothing, and an
    ''' empty list becomes just the item. Duplicates, found case-insensitively by ItemExists, are
    ''' skipped unless ignoreChkRepeat is True; e.g. adding "B" to "a,b" keeps "a,b".
    ''' </summary>
    Public Shared Function AppItemToList(ByVal itemName As String,
            ByRef itemList As String,
    Optional ByVal splitChar As String = ",",
    Optional ByVal ignoreChkRepeat As Boolean = False) As String
        If String.IsNullOrEmpty(itemName) Then Return itemList
        If String.IsNullOrEmpty(itemList) Then
            itemList = itemName
        Else
            Dim bAdd As Boolean = True
            If Not ignoreChkRepeat Then bAdd = Not ItemExists(itemName, itemList, splitChar)
            If bAdd Then itemList = itemList & splitChar & itemName
        End If
        Return itemList
    End Function

    Public Shared Function ItemExists(ByVal itemName As String, ByVal itemList As String,
                               Optional ByVal splitChar As String = ",") As Boolean
        If String.IsNullOrEmpty(itemList) Then Return False
        ' Wrapping both sides in splitChar matches whole items only: item "b" searches ",b," in
        ' ",ab,c," and fails, while "AB" succeeds because the comparison ignores case.
        Return ((splitChar & itemList & splitChar).IndexOf(splitChar & itemName & splitChar, StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    Public Shared Function SetMinus(ByVal set1 As String, ByVal set2 As String, Optional ByVal splitChar As String = ",") As String
        '用集合set2对集合set1取"减"，并保留set1原有的顺序和重复度
        '注意：空元素是集合元素
        On Error GoTo L0
        Dim a() As String, tmp As String, itemTmp As String
        SetMinus = ""
        tmp = splitChar & set2 & splitChar
        a = Split(set1, splitChar)
        Dim i As Integer, n As Integer
        n = UBound(a)
        For i = 0 To n
            itemTmp = splitChar & a(i) & splitChar
            ' InStr against the wrapped set2 matches whole items only; e.g. set1 "a,b,a,c" minus
            ' set2 "a" gives "b,c".
            If InStr(1, tmp, itemTmp) = 0 Then
                If SetMinus = "" Then
                    SetMinus = a(i)
                Else
                    SetMinus = SetMinus & splitChar & a(i)
                End If
            End If
        Next
        Exit Function
L0:
        ' Any runtime error inside the loop lands here and gives an empty result, the same as when
        ' every item was removed.
        SetMinus = ""
    End Function

    ''' <summary>
    ''' Updates itemList in place and returns it; unlike ItemExists the search is case-sensitive,
    ''' and the wrapped item is replaced by one separator, so "a,b,c" without "b" becomes ",a,c,"
    ''' before trimming.
    ''' </summary>
    Public Shared Function RemoveItemFromList(ByVal itemName As String, ByRef itemList As String,
                     Optional ByVal splitChar As String = ",") As String
        If String.IsNullOrEmpty(itemList) Then Return itemList

        Dim lkIndex As Integer
        Dim list, k As String
        list = splitChar & itemList & splitChar
        k = splitChar & itemName & splitChar

        lkIndex = list.IndexOf(k)
        If lkIndex >= 0 Then
            list = list.Replace(k, splitChar)
            ' Removing the only item collapses the list to a single separator, which maps to an
            ' empty list; otherwise one separator is cut from each end, so ",a,c," becomes "a,c".
            If list = splitChar Then
                itemList = ""
            Else
                itemList = list.Substring(splitChar.Length, list.Length - 2 * splitChar.Length)
            End If
        End If

        Return itemList
    End Function


    ''' <summary>
    ''' True as soon as any item of set2 is found in set1 by ItemExists, so case is ignored; an
    ''' empty set on either side gives False.
    ''' </summary>
    Public Shared Function SetsHasIntersection(ByVal set1 As String, ByVal set2 As String,
                Optional ByVal splitChar As String = ",") As Boolean
        If String.IsNullOrEmpty(set1) OrElse String.IsNullOrEmpty(set2) Then Return False

        Dim sList() As String = Split(set2, splitChar)
        For i = 0 To sList.Length - 1
            If ItemExists(sList(i), set1, splitChar) Then Return True
        Next
        Return False
    End Function


    ''' <summary>
    ''' Trims spaces and removes every LF and CR, so "a" &amp; vbCrLf &amp; "b" becomes "ab".
    ''' </summary>
    Public Shared Function ClearSpecChar(ByVal s As String) As String

        ClearSpecChar = Trim(s)
        ClearSpecChar = Replace(ClearSpecChar, vbLf, "")
        ClearSpecChar = Replace(ClearSpecChar, vbCr, "")
        ClearSpecChar = Replace(ClearSpecChar, vbCrLf, "")
    End Function

    ''' <summary>
    ''' Adds splitChar only when the last character differs, so "C:\dir" becomes "C:\dir\" and
    ''' "C:\dir\" stays as it is; s must be non-empty.
    ''' </summary>
    Public Shared Sub AppendPathSplitChar(ByRef s As String, Optional ByVal splitChar As String = "\")
        If s(s.Length - 1) <> splitChar Then s = s & splitChar
    End Sub

    ''' <summary>
    ''' commonly used in product db base_prod.file_size_spec.
    ''' </summary>
    ''' <param name="g">gega bytes</param>
    ''' <returns>like "50G 25M 250KB"</returns>
    Public Shared Function GetFileSizeSpec(ByVal g As Integer, ByVal m As Integer, ByVal b As Integer) As String
        ' Carries KB overflow into M, then M into G, before formatting. Example: g 0, m 1030 and b
        ' 2100 become m 1032 and b 52, then g 1 and m 8, giving "1G 8M 52KB". All zeros give "0
        ' KB", and a trailing space remains when KB is zero.
        FileSizeMod1024(m, b)
        FileSizeMod1024(g, m)

        Dim rVal As String
        rVal = ""
        If g > 0 Then rVal = rVal & g.ToString & "G "
        If m > 0 Then rVal = rVal & m.ToString & "M "
        If b > 0 Then rVal = rVal & b.ToString & "KB"
        If String.IsNullOrEmpty(rVal) Then rVal = "0 KB"
        Return rVal
    End Function

    ''' <summary>
    ''' Moves whole multiples of 1024 from small into large; both arguments are updated through
    ''' ByRef.
    ''' </summary>
    Private Shared Sub FileSizeMod1024(ByRef large As Integer, ByRef small As Integer)
        large = large + small \ 1024
        small = small Mod 1024
    End Sub

    ''' <summary>
    ''' 例如：abc.jpg 返回 jpg；
    ''' abc.tar.gz 返回 gz；
    ''' abc 返回 ""
    ''' </summary>
    ''' <param name="fileName">可以包括路径</param>
    Public Shared Function GetFileExtend(ByVal fileName As String) As String

        ' Takes the text after the last dot only when that dot is past position 0 and after the
        ' last backslash. So "dir.v\readme" and ".hidden" give "", and "abc." gives "" because
        ' Substring starts at the end.
        GetFileExtend = ""

        Dim l As Integer
        l = fileName.LastIndexOf(".")
        '如果文件以"."结尾，则返回""
        If l > 0 AndAlso l <= fileName.Length - 1 AndAlso l > fileName.LastIndexOf("\") Then
            GetFileExtend = fileName.Substring(l + 1)
        End If
    End Function

    ''' <summary>
    ''' validate the file as Image, validated by extend name base.
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <returns></returns>
    Public Shared Function FileIsImage(ByVal fileName As String) As Boolean
        ' Example: "photo.JPG" yields "JPG", lowered to "jpg", and "|.jpg|" is found in the
        ' wrapped list, so the result is True.
        Dim extName As String = GetFileExtend(fileName)
        If extName = "" Then Return False
        Return ("|" & cstImageFileTypeExts & "|").Contains("|." & extName.ToLower & "|")
    End Function

    ''' <summary>取文件名，返回值不区分大小写</summary>
    Public Shared Function GetFileName(ByVal filePath As String) As String
        ' With no backslash LastIndexOf is -1, so the whole path is returned; a path ending in a
        ' backslash gives "".
        GetFileName = ""

        Dim l As Integer
        l = filePath.LastIndexOf("\")
        If l < filePath.Length - 1 Then
            GetFileName = filePath.Substring(l + 1)
        End If
    End Function

    ''' <summary>返回实际文件名，以处理版本问题</summary>
    Public Shared Function RealFileName(ByVal caxDocType As Integer, ByVal path As String, ByVal fileName As String) As String
        ' Only ctdmProe looks on disk for a versioned file; every other type returns fileName
        ' unchanged.
        Select Case caxDocType
            Case CaxDocTypeDm.ctdmProe
                RealFileName = ProeFileName(path, fileName)
            Case Else
                RealFileName = fileName
        End Select
    End Function

    ''' <summary>不区分大小写</summary>
    Private Shared Function ProeFileName(ByVal path As String, ByVal fileName As String) As String
        ' Scans path for files that begin with the unversioned name and returns that name plus
        ' ".n" for the highest numeric suffix n found, or the bare name when n stays 0.
        Dim vm As Integer
        vm = 0

        Dim rName As String
        Dim noVerFile, noVerPath As String

        rName = ""
        noVerFile = ""
        noVerPath = ""

        ' A name ending in a listed extension is already unversioned; otherwise the part after the
        ' last dot is dropped as the version, and a name with no dot leaves noVerFile empty.
        If fileName.Length >= 4 AndAlso cstProFileTypeExts.Contains(fileName.Substring(fileName.Length - 4, 4)) Then
            noVerFile = fileName
        ElseIf fileName.Contains(".") Then
            noVerFile = fileName.Substring(0, fileName.LastIndexOf("."))
        End If

        ' The prefix is path plus a backslash, matched against lowered GetFiles results, so path
        ' is expected without a trailing backslash.
        noVerPath = path.ToLower & "\" & noVerFile.ToLower

        Dim s As String
        Try
            For Each f As String In Directory.GetFiles(path)
                s = f

                If s.Length < noVerPath.Length Then Continue For
                If s.ToLower.Substring(0, noVerPath.Length) <> noVerPath Then Continue For

                If (s.ToLower = noVerPath) Then
                    '以编码形式表达版本 0
                    vm = 0
                Else
                    ' The text after the prefix and its dot is taken as the version. With
                    ' part.prt.2 and part.prt.11 present, 11 wins and the result is "part.prt.11".
                    ' Non-numeric tails are ignored.
                    rName = s.ToLower.Substring(noVerPath.Length + 1)
                    If IsNumeric(rName) Then
                        vm = IIf(vm < CInt(rName), CInt(rName), vm)
                    End If
                End If
            Next

            If vm = 0 Then
                ProeFileName = noVerFile
            Else
                ProeFileName = noVerFile & "." & vm
            End If

            Return ProeFileName
        Catch ex As Exception
            ' Any failure, such as a missing directory, returns the given fileName unchanged.
            Return fileName
        End Try
    End Function


    ''' <summary>不区分大小写。关键是要处理文件版本。</summary>
    Public Shared Function CaxFileComp(ByVal caxDocType As Integer, ByVal file1 As String, ByVal file2 As String) As Boolean
        ' Both names are upper-cased first. For ctdmProe each side also loses a numeric suffix, so
        ' "A.PRT.3" equals "a.prt.7", while other types need the full names to match.
        Select Case caxDocType
            Case CaxDocTypeDm.ctdmProe
                CaxFileComp = ProeFileComp(file1.ToUpper, file2.ToUpper)
            Case Else
                CaxFileComp = (String.Compare(file1.ToUpper, file2.ToUpper) = 0)
        End Select
    End Function

    ''' <summary>不区分大小写。关键是要处理文件版本。</summary>
    Private Shared Function ProeFileComp(ByVal file1 As String, ByVal file2 As String) As Boolean
        Return (ProFileNameNoVer(file1) = ProFileNameNoVer(file2))
    End Function
    ''' <summary>
    ''' "part.prt.12" gives "part.prt"; "part.prt" and "notes.txt" are returned unchanged because
    ''' the first ends in a listed extension and "txt" is not numeric.
    ''' </summary>
    Public Shared Function ProFileNameNoVer(ByVal fileName As String) As String
        If Not fileName.Contains(".") Then Return fileName

        If fileName.Length >= 4 AndAlso cstProFileTypeExts.Contains(fileName.Substring(fileName.Length - 4, 4)) Then
            ProFileNameNoVer = fileName
        ElseIf IsNumeric(fileName.Substring(fileName.LastIndexOf(".") + 1)) Then
            ProFileNameNoVer = fileName.Substring(0, fileName.LastIndexOf("."))
        Else
            ProFileNameNoVer = fileName
        End If
    End Function

    ''' <summary>获取文件占用空间。</summary>
    Public Shared Function GetFileSpace(ByVal filePath As String,
                                        ByRef sizeG As Long,
                                        ByRef sizeM As Long,
                                        ByRef sizeKB As Long) As Boolean
        ' Splits the length into whole gigabytes, leftover megabytes and kilobytes rounded up
        ' modulo 1024; any exception zeroes all three and returns False.
        Dim rVal As Boolean = False
        Try
            Dim fi As New System.IO.FileInfo(filePath)

            sizeG = fi.Length \ (1024 * 1024 * 1024)
            ' Example: 1,049,600 bytes gives G 0, M 1 and KB 1, since 1,049,600 / 1024 is exactly
            ' 1025 and 1025 Mod 1024 is 1.
            sizeM = fi.Length \ (1024 * 1024) Mod 1024
            sizeKB = Math.Ceiling(fi.Length / 1024) Mod 1024
            rVal = True

        Catch ex As Exception
            sizeG = 0
            sizeM = 0
            sizeKB = 0
            rVal = False
        End Try

        Return rVal
    End Function

    ''' <summary>
    ''' Appends the millisecond count without padding, so 7 ms and 70 ms add "7" and "70"; two calls
    ''' in the same millisecond return the same text.
    ''' </summary>
    Public Shared Function GetRandDocCheckOut() As String
        Dim dt As DateTime
        dt = System.DateTime.Now
        Return Strings.Format(dt, "yyyyMMddHHmmss") & dt.Millisecond
    End Function

    ''' <summary>释放 Com 对象实例，并将obj置为 nothing</summary>
    Public Shared Sub ReleaseComObject(ByRef obj As Object)
        ' FinalReleaseComObject drops the wrapper's reference count to zero, and ByRef clears the
        ' caller's variable so it cannot be used again.
        If obj Is Nothing Then Exit Sub
        FinalReleaseComObject(obj)
        obj = Nothing
    End Sub

    ''' <summary>合并 set2 到 set1</summary>
    Public Shared Sub MergeSet(ByRef set1 As String, ByVal set2 As String,
                    Optional ByVal splitChar As String = ",")
        ' "*" on either side makes set1 "*"; an empty set2 leaves set1 unchanged, and an empty
        ' set1 takes set2 as it is, duplicates included. Otherwise each trimmed set2 item is
        ' appended unless ItemExists finds it, so "a,b" merged with "B, c" gives "a,b,c".
        If set2 = "" Then Exit Sub

        If set1 = "*" OrElse set2 = "*" Then
            set1 = "*"
            Exit Sub
        End If

        If set1 = "" Then
            set1 = set2
            Exit Sub
        End If

        Dim sList() As String = Split(set2, splitChar)
        For i = 0 To UBound(sList)
            AppItemToList(Trim(sList(i)), set1, splitChar)
        Next
    End Sub

    ''' <summary>处理特殊字符。 k = 1, 处理单引号；k = 2 ，处理双引号；k = 其它，处理所有字符；</summary>
    Public Shared Function Instead(ByVal str As String, ByVal k As Integer) As String

        ' k 1 doubles single quotes, k 2 doubles double quotes and any other k doubles both, so
        ' O'Brien becomes O''Brien; Nothing or "" returns "".
        Instead = ""

        Dim tempStr As String

        If (str Is Nothing Or str = "") Then
            Exit Function
        Else
            tempStr = str
        End If

        If k = 1 Then
            tempStr = Replace(tempStr, "'", "''")
        Else
            If k = 2 Then
                tempStr = Replace(tempStr, """", """""")
            Else
                tempStr = Replace(tempStr, "'", "''")
                tempStr = Replace(tempStr, """", """""")
            End If
        End If
        Instead = tempStr
    End Function

    ''' <summary>
    ''' Adds one when Math.Round landed below the value: 2.3 rounds to 2 and becomes 3, 2.7 stays 3,
    ''' and -2.3 stays -2; non-numeric input gives 0.
    ''' </summary>
    Public Shared Function Ceiling(ByVal n As Object) As Integer
        If IsNumeric(n) Then
            Dim tmp As Double = CDbl(n)
            Ceiling = IIf(Math.Round(tmp) >= tmp, Math.Round(tmp), Math.Round(tmp) + 1)
        Else
            Ceiling = 0
        End If
    End Function


    ''' <summary>下标从0开始算</summary>
    Public Shared Function ItemExistsIndex(ByVal itemName As String, ByVal itemList As String,
                                    Optional ByVal splitChar As Char = ",") As Integer
        ' Returns the zero-based position of the first element exactly equal to itemName,
        ' case-sensitive and untrimmed, or -1; e.g. "b" in "a,b,b" gives 1.
        ItemExistsIndex = -1
        If String.IsNullOrEmpty(itemList) Then Exit Function

        Dim arry() As String = itemList.Split(splitChar)
        For i = 0 To arry.Length - 1
            If itemName.Equals(arry(i)) Then
                ItemExistsIndex = i
                Exit For
            End If
        Next
    End Function


    ''' <summary>取 XmlElement 节点属性</summary>
    Public Shared Function getNodeAttr(ByVal node As XmlElement, ByVal attrName As String, ByVal dftValue As String) As String
        ' GetAttribute returns "" for a missing attribute, so the GetNamedItem check lets dftValue
        ' cover absent attributes while a present empty attribute still gives "".
        getNodeAttr = dftValue
        If Not node.Attributes.GetNamedItem(attrName) Is Nothing Then
            getNodeAttr = node.GetAttribute(attrName)
        End If
    End Function

End Class
