Option Compare Text
 

Public Class TvNodeKey

	''' <summary>
	''' 生成节点key的代码
	''' </summary>
	''' <param name="tp"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Shared Function NodeKey(ByVal tp As Integer) As String
		Return NodeKey(tp, "")
	End Function

	''' <summary>
	''' 生成节点key的代码
	''' </summary>
	''' <param name="tp"></param>
	''' <param name="key"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Shared Function NodeKey(ByVal tp As Integer, ByVal key As String) As String
		' Keys take the form "x" + type, plus "_" + key when a key is given. For example, type 3
		' and key "A" give "x3_A".
		Dim _nk As String = "x" & tp

		If key <> "" Then _nk = _nk & "_" & key

		Return _nk
	End Function

	''' <summary>
	''' 生成节点key的代码
	''' </summary>
	''' <param name="tp"></param>
	''' <param name="key"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Shared Function NodeKey(ByVal tp As Integer, ByVal key As Integer) As String
		Return NodeKey(tp, key & "")
	End Function

	''' <summary>
	''' A node's key under an owner id: "x" + type + "_" + id + "_" + key; an id below 0 (none, as the dictionary
	''' dialog's menu path gives it) leaves the key alone, so that the node is the one NodeKey(tp, key) names.
	''' </summary>
	Friend Shared Function NodeKey(ByVal tp As Integer, ByVal id As Integer, ByVal key As String) As String
		Return NodeKey(tp, If(id < 0, key, id & "_" & key))
	End Function

	''' <summary>
	''' 从节点key中拆分出类型及原来的key.
	''' </summary>
	''' <param name="tvKey"></param>
	''' <param name="tp"></param>
	''' <param name="realKey"></param>
	''' <remarks></remarks>
	Friend Shared Sub SplitNodeKey(ByVal tvKey As String, ByRef tp As Integer, ByRef realKey As String)
		Dim sfk As Integer, pre As String
		' Only the first "_" splits the key, so "x3_A_B" gives type 3 and realKey "A_B".
		sfk = InStr(1, tvKey, "_")
		If sfk > 0 Then
			pre = Mid(tvKey, 1, sfk - 1)
			realKey = Mid(tvKey, sfk + 1)
		Else
			pre = tvKey
			realKey = ""
		End If

		' Drops the one-letter prefix. CInt throws if the rest is not numeric.
		tp = CInt(Mid(pre, 2))
	End Sub

	''' <summary>
	''' 向维度tree添加一个根维度树
	''' </summary>
	''' <param name="tv">维度树控件</param>
	''' <param name="classFullName">维度大全称</param>
	''' <param name="key">节点实体记录id</param>
	''' <remarks>
	''' </remarks>
	Friend Shared Sub AddClassToTree_(ByRef tv As Ocx11.MyTree _
								, ByVal classFullName As String _
								, Optional ByVal key As String = "" _
								, Optional ByVal tp As CESEnum_DataTvType = CESEnum_DataTvType.Folder)
		AddPathToTree_(tv, classFullName, tp, key:=key)
	End Sub

    ''' <summary>
    ''' 加载树（tv）
    ''' </summary>
    ''' <param name="tv">treeView控件</param>
    ''' <param name="path">节点源数据路径（数组，格式：集合类（标题－评语－key，集合类-标题－评语-key）,标题）</param>
    ''' <param name="tp">树节点类型（例如：CESEnum_DataTvType.DlgTreeAttrs）</param>
    ''' <param name="rootKey">指定父节点</param>
    ''' <param name="withParent">是否自动获取父节点key</param>
    ''' <param name="key">指定节点key值</param>
    ''' <remarks>path不支持标题－评语组成，因为此类型和标准标题类型相同</remarks>
    Friend Shared Sub AddPathToTree_(ByRef tv As Ocx11.MyTree _
                   , ByVal path As String _
                   , ByVal tp As CESEnum_DataTvType _
                   , Optional ByVal rootKey As String = "" _
                   , Optional ByVal withParent As Boolean = False _
                   , Optional ByVal key As String = "")
        Dim ps() As String

        ps = Split(path, "_ESSEP_")

        Dim i, k As Integer, nd As TreeNode
        Dim _nk As String = String.Empty
        Dim _pnk As String
        Dim _clsFn As String = String.Empty
        Dim _t As String = String.Empty
        Dim _ti As String = String.Empty

        _clsFn = String.Empty
        _t = DataKey.NodeIcon(tp)

        _nk = String.Empty
        _ti = String.Empty
        _pnk = rootKey
        For i = 0 To UBound(ps)
            k = InStr(1, ps(i), "_ESSEP_")
            Dim nodeText As String
            If k > 0 Then
                nodeText = Mid(ps(i), 1, k - 1)
            Else
                nodeText = ps(i)
            End If

            ' Each key holds the whole path up to this level. This way, the same title under
            ' different parents gets distinct nodes, e.g. "A_ESSEP_B".
            _ti = IIf(i = 0, "", _ti & "_ESSEP_") & ps(i)

            If withParent Then _ti = ps(i)

            _nk = NodeKey(tp, _ti)
            ' In this mode the key is this segment plus the parent's key instead of the full path.
            If withParent Then _nk = _nk & IIf(_pnk = "", "", "_" & _pnk)

            nd = tv.GetNode(_nk)
            ' Existing nodes are reused, so paths that share a prefix merge into one branch.
            If nd Is Nothing Then
                Dim c As Color
                tv.AddNode(_nk, nodeText, _pnk, _t, "", False, False, False, c)
            End If

            ' key must be a full node key, as built above, to match.
            If key = _nk Then
                tv.SelectedNode = tv.GetNode(_nk)
            End If
            ' Each node becomes the parent of the next segment.
            _pnk = _nk
        Next
    End Sub
End Class
