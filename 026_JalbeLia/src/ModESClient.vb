' Shared client helpers: JoinHash flattens a string dictionary into one delimited string,
' PopulateRTPrintProp stores print properties in an XML tree of RT, Sheet and Prop elements, and
' SortAppendObjs groups object names under execution times in a SortedList. Max and Min pick
' between two integers, and the user32 declarations let callers run a callBack on a timer.
Imports ESCore
Imports CLDBCommon
Module ModESClient
    Public g_sTmpPwd As String
    Public Declare Function SetTimer Lib "user32" (ByVal hWnd As Integer, ByVal nIDEvent As Integer, ByVal uElapse As Integer, ByVal lpTimerFunc As callBack) As Integer
    ''' <summary>
    ''' Native code keeps only a pointer to this delegate, so the instance passed to SetTimer must
    ''' stay referenced until KillTimer, or the garbage collector may free it while the timer still
    ''' fires.
    ''' </summary>
    Public Delegate Sub callBack(ByVal hwnd As Integer, ByVal uMsg As Integer, ByVal idEvent As Integer, ByVal dwTime As Integer)
    Public Declare Function KillTimer Lib "user32" (ByVal hWnd As Integer, ByVal nIDEvent As Integer) As Integer

    Private Const cstInValidChar As String = "~!@#$%^&*()+|\=-`:'<>?;[]/.,{}：！，。（）？""《》"" 　"
    ''' <summary>
    ''' A key and its value are joined only if the value and keyValSpe are both non-empty and the
    ''' value differs from the key. Otherwise the bare key is used. Each piece goes to AppItemToList
    ''' with itemSpe. Example: {"a":"1"} with keyValSpe "=" gives "1=a", or "a=1" when keyIsFirst is
    ''' True.
    ''' </summary>
    Public Function JoinHash(ByRef objHash As Dictionary(Of String, String), Optional ByVal itemSpe As String = "", Optional ByVal keyValSpe As String = "", Optional ByVal keyIsFirst As Boolean = False) As String
        Dim sList As String = ""
        Dim arrHash As Dictionary(Of String, String).KeyCollection
        Dim strV As String
        Dim k As String, v As String
        arrHash = objHash.Keys
        For Each k In arrHash
            v = objHash(k)
            If Len(v) > 0 And Len(keyValSpe) > 0 And k <> v Then
                If keyIsFirst = False Then
                    strV = v & keyValSpe & k
                Else
                    strV = k & keyValSpe & v
                End If
            Else
                strV = k
            End If

            PubFunc.AppItemToList(strV, sList, itemSpe, True)
        Next
        Return sList
    End Function
    Public Function Max(ByVal l1 As Integer, ByVal l2 As Integer)
        Return IIf(l1 >= l2, l1, l2)
    End Function
    Public Function Min(ByVal l1 As Integer, ByVal l2 As Integer)
        Return IIf(l1 <= l2, l1, l2)
    End Function

    ''' <summary>
    ''' Uses the first RT child of root, whatever its RtId, since RtId is written only when RT is
    ''' created. It then finds or creates the Sheet whose sh matches and the Prop whose PropName
    ''' matches.
    ''' </summary>
    Public Sub PopulateRTPrintProp(ByRef root As Xml.XmlElement, ByRef oProp As ESSheetProp)
        On Error GoTo L1
        Dim doc As Xml.XmlDocument
        Dim elRT As Xml.XmlElement
        Dim elSheet As Xml.XmlElement
        Dim elProp As Xml.XmlElement

        doc = root.OwnerDocument
        elRT = root.SelectSingleNode("RT")
        If elRT Is Nothing Then
            elRT = doc.CreateElement("RT")
            elRT.SetAttribute("RtId", oProp.RtId)
            root.AppendChild(elRT)
        End If

        elSheet = elRT.SelectSingleNode("Sheet[@sh='" & oProp.Sh & "']")
        If elSheet Is Nothing Then
            elSheet = doc.CreateElement("Sheet")
            elSheet.SetAttribute("sh", oProp.Sh)
            elRT.AppendChild(elSheet)
        End If

        elProp = elSheet.SelectSingleNode("Prop[@PropName='" & oProp.PropName & "']")
        ' An empty PropValue1 deletes the Prop. The Sheet and RT found or created above stay in
        ' the tree even if left empty.
        If Len(oProp.PropValue1) = 0 Then
            '为空值，则删除之
            If elProp IsNot Nothing Then
                elProp.ParentNode.RemoveChild(elProp)
            End If
        Else
            If elProp Is Nothing Then
                elProp = doc.CreateElement("Prop")
                elSheet.AppendChild(elProp)
            End If
            elProp.SetAttribute("PropType", oProp.PropType)
            elProp.SetAttribute("PropName", oProp.PropName)
            elProp.SetAttribute("PropValue1", oProp.PropValue1)
            elProp.SetAttribute("PropValue2", oProp.PropValue2)
            elProp.SetAttribute("DisplayValue", oProp.DisplayValue)
        End If

L0:
        doc = Nothing
        Exit Sub
L1:
        ' Any XML error is reported through EchoError, and Resume L0 then leaves the sub, so the
        ' caller gets no exception.
        ErrorControl.EchoError(Err.Number, Err.Description, "Print prop", True, 0)
        Resume L0
    End Sub

    ''' <summary>
    ''' Keeps one entry per execTime. A later object for the same time is appended to the existing
    ''' comma-separated string rather than added as a second key, which SortedList.Add would reject.
    ''' </summary>
    Public Sub SortAppendObjs(ByVal execTime As Date, ByVal execObj As String, ByRef sortObj As SortedList)
        If sortObj.ContainsKey(execTime) Then
            Dim os As String
            os = sortObj(execTime)
            PubFunc.AppItemToList(execObj, os, ",", False)
            sortObj(execTime) = os
        Else
            sortObj.Add(execTime, execObj)
        End If
    End Sub
End Module
