' Builds and parses the string keys that name tree nodes, and fills a tree from dotted paths. A
' key is "Tp" plus the type number, optionally followed by "_ky" and a further key; SplitNodeKey
' reverses NodeKey. AddPathToTree_ adds any missing node for each path segment under the previous
' segment's key, so shared prefixes reuse existing nodes.
Option Compare Text

Imports System.Windows.Forms

Public Class TvNodeKey
    Friend Shared Function NodeKey(tp As Integer) As String
        Return NodeKey(tp, "")
    End Function

	''' <summary>
	''' For example, tp 3 and key "A.B" give "Tp3_kyA.B", while an empty key gives just "Tp3".
	''' </summary>
	Friend Shared Function NodeKey(tp As Integer, key As String) As String
		Dim rs As String = "Tp" & tp
        If key <> "" Then
            rs &= "_ky" & key
        End If
		Return rs
	End Function
	Friend Shared Function NodeKey(tp As Integer, key As Integer) As String
		Return NodeKey(tp, CStr(key))
	End Function
    Friend Shared Sub SplitNodeKey(tvKey As String, ByRef tp As Integer, ByRef realKey As String)

        ' Splits at the first "_ky", so any later "_ky" stays in realKey; Mid(s, 3) drops the "Tp"
        ' prefix before CInt.
        Dim p As Integer = InStr(1, tvKey, "_ky", CompareMethod.Text)
        Dim s As String
        If p > 0 Then
            s = Mid(tvKey, 1, p - 1)
            realKey = Mid(tvKey, p + 3)
        Else
            s = tvKey
            realKey = ""
        End If
        tp = CInt(Mid(s, 3))
    End Sub

    Friend Shared Sub AddClassToTree_(ByRef tv As Ocx11.MyTree, classFullName As String, Optional key As String = "", Optional tp As CESEnum_DataTvType = CESEnum_DataTvType.Folder)
        AddPathToTree_(tv, classFullName, tp, "", False, key)
    End Sub
    Friend Shared Sub AddPathToTree_(ByRef tv As Ocx11.MyTree, path As String, tp As CESEnum_DataTvType, Optional rootKey As String = "", Optional withParent As Boolean = False, Optional key As String = "")
        Dim ary() As String = Split(path, ".", , CompareMethod.Text)
        Dim root As Integer = UBound(ary)
        Dim node As TreeNode
		Dim tvKey As String = String.Empty

		Dim cname As String = String.Empty
		Dim cIcon As String = String.Empty
		cIcon = DataKey.NodeIcon(tp)
		Dim pKey As String = String.Empty
		Dim name As String = String.Empty
		pKey = rootKey
		Dim p As Integer
		Dim i As Integer
		For i = 0 To root
			p = InStr(1, ary(i), ",", CompareMethod.Text)
			If p > 0 Then
				name = Mid(ary(i), 1, p - 1)
			Else
				name = ary(i)
			End If
			' Without withParent the key holds the full dotted prefix, such as "A.B" for the
			' second segment; with withParent it holds only the segment, and the parent's key is
			' appended to keep it unique.
			cname = IIf(i = 0, "", cname & ".") & ary(i)
			If withParent Then
				cname = ary(i)
			End If

			tvKey = NodeKey(tp, cname)
			If withParent Then
				tvKey = tvKey & IIf(pKey = "", "", "_ky" & pKey)
			End If
			node = tv.GetNode(tvKey)
			If node Is Nothing Then
				tv.AddNode(tvKey, name, pKey, cIcon, "", False, False, False, Nothing)
			End If
			' Under Option Compare Text this match ignores case.
			If tvKey = key Then
				tv.SelectedNode = tv.GetNode(tvKey)
			End If
			pKey = tvKey
		Next
	End Sub

End Class
