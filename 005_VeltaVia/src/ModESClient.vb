' Provides helpers for a larger client: joining a dictionary into a delimited list, comparing
' integers, writing one print property into a template's XML, and grouping object lists by time in
' a SortedList. PopulateRTPrintProp walks or builds the RPT_DEF/RPT_NORMAL/SHEET/PROPERTY path,
' then updates or removes the PROPERTY that matches the property name. SortAppendObjs fills a
' SortedList whose values are object lists, and SortExistsObj searches those lists. ExecTimeQry
' and ExecTimingSave match the callBack delegate, so they can be handed to SetTimer, and each
' forwards a tick to CesControl.
Option Compare Text
Imports System.Xml
Partial Module ModESClient
''' <summary>
''' Same parameter shape as a Win32 timer procedure, which lets ExecTimeQry and ExecTimingSave be
''' passed as SetTimer's lpTimerFunc.
''' </summary>
Public Delegate Sub callBack(ByVal hwnd As Integer, ByVal uMsg As Integer, ByVal idEvent As Integer, ByVal dwTime As Integer)
Const cstInValidChar As String = "~!@#$%^&*()+|\=-`:'<>?;[]/.,{}" & _
                                 "：！，。（）？" & """《》"" " & ChrW(12288)
Public g_sTmpPwd As String
'作用: 设置一个Timer
Public Declare Function SetTimer Lib "user32" (ByVal hWnd As Integer, ByVal nIDEvent As Integer, ByVal uElapse As Integer, ByVal lpTimerFunc As callBack) As Integer
'作用: 删除一个Timer
Public Declare Function KillTimer Lib "user32" (ByVal hWnd As Integer, ByVal nIDEvent As Integer) As Integer

'拼接字典的键值为列表
Public Function JoinHash(ByRef objHash As Dictionary(Of String, String), _
                         Optional ByVal itemSpe As String = "", _
                         Optional ByVal keyValSpe As String = "", _
                         Optional ByVal keyIsFirst As Boolean = False) As String
' An item becomes a key/value pair only when the value is non-empty, keyValSpe is non-empty and
' the value differs from the key; otherwise only the key is written. For example, {"A":"1"} with
' keyValSpe "=" gives "1=A", or "A=1" when keyIsFirst is True.
Dim sList As String = ""
Dim sItem As String
Dim sKey As String
Dim sVal As String
    For Each sKey In objHash.Keys
        sVal = objHash.Item(sKey)
        If Len(sVal) > 0 And Len(keyValSpe) > 0 And Not (sKey = sVal) Then
            If Not keyIsFirst Then
                sItem = sVal & keyValSpe & sKey
            Else
                sItem = sKey & keyValSpe & sVal
            End If
        Else
            sItem = sKey
        End If
        ' AppItemToList adds each item to sList, using itemSpe as the item separator.
        Call AppItemToList(sItem, sList, itemSpe, True)
    Next
    JoinHash = sList
End Function

Public Function Max(ByVal l1 As Integer, ByVal l2 As Integer) As Object
    ' The result comes back boxed as Object through IIf, and a tie returns l1.
    Max = IIf(l1 >= l2, l1, l2)
End Function

Public Function Min(ByVal l1 As Integer, ByVal l2 As Integer) As Object
    Min = IIf(l1 <= l2, l1, l2)
End Function

Public Sub PopulateRTPrintProp(ByRef root As XmlElement, ByRef oProp As ESSheetProp)
    On Error GoTo EchoErr
    Dim xmlDoc As XmlDocument
    xmlDoc = root.OwnerDocument
    Dim propNode As XmlElement
    Dim sheetNode As XmlElement
    Dim RtNode As XmlElement
    Dim defNode As XmlElement
    ' A newly created RPT_NORMAL takes its RTID from oProp, but an existing one keeps its
    ' attribute unchanged.
    RtNode = root.SelectSingleNode("RPT_DEF/RPT_NORMAL")
    If RtNode Is Nothing Then
        RtNode = xmlDoc.CreateElement("RPT_NORMAL")
        RtNode.SetAttribute("RTID", oProp.RtId)
        defNode = root.SelectSingleNode("RPT_DEF")
        If defNode Is Nothing Then
            defNode = xmlDoc.CreateElement("RPT_DEF")
            root.AppendChild(defNode)
        End If
        defNode.AppendChild(RtNode)
    End If
    
    sheetNode = RtNode.SelectSingleNode("SHEET[@ID='" & oProp.Sh & "']")
    If sheetNode Is Nothing Then
        sheetNode = xmlDoc.CreateElement("SHEET")
        sheetNode.SetAttribute("ID", oProp.Sh)
        RtNode.AppendChild(sheetNode)
    End If
    
    propNode = sheetNode.SelectSingleNode("PROPERTY[@PN='" & oProp.PropName & "']")
    ' An empty first value deletes the property instead of storing empty attributes, so a missing
    ' PROPERTY means the property is unset.
    If Len(oProp.PropValue1) = 0 Then
        If Not propNode Is Nothing Then
            propNode.ParentNode.RemoveChild(propNode)
        End If
    Else
        If propNode Is Nothing Then
            propNode = xmlDoc.CreateElement("PROPERTY")
            sheetNode.AppendChild(propNode)
        End If
        
        propNode.SetAttribute("PT", oProp.PropType)
        propNode.SetAttribute("PN", oProp.PropName)
        propNode.SetAttribute("PV", oProp.PropValue1)
        propNode.SetAttribute("PV2", oProp.PropValue2)
        propNode.SetAttribute("DV", oProp.DisplayValue)
    End If
    
Over:
    xmlDoc = Nothing
    Exit Sub
EchoErr:
    
    ' Errors are reported through ErrorControl, and Resume Over then clears the error and leaves
    ' through the shared exit.
    Call ErrorControl.EchoError(Err.Number, Err.Description, "PopulateRTPrintProp", True, 0)
    
    Resume Over
    
End Sub

'SortedList排序
Public Sub SortAppendObjs(ByVal execTime As Date, ByVal execObj As String, ByRef sortObj As SortedList)
Dim sValues As String
    ' Objects that share an execution time are merged into one list value, and the SortedList
    ' keeps the times in ascending order.
    If sortObj.ContainsKey(execTime) Then
        sValues = sortObj.Item(execTime)
        Call AppItemToList(execObj, sValues, , False)
        sortObj.Item(execTime) = sValues
    Else
        sortObj.Add(execTime, execObj)
    End If
End Sub


Public Sub ExecTimeQry(ByVal hwnd As Integer, ByVal nMsg As Integer, ByVal idEvent As Integer, ByVal dwTime As Integer)
    ' The timer arguments are ignored; each tick only raises the CesControl event.
    Call CesControl.RaiseExecTimeQry()
End Sub

'定时保存canvas数据
Public Sub ExecTimingSave(ByVal hwnd As Integer, ByVal nMsg As Integer, ByVal idEvent As Integer, ByVal dwTime As Integer)
    Call CesControl.RaiseExecTimingSave()
End Sub
    Public Function SortExistsObj(ByVal execObj As String, ByRef sortObj As SortedList) As Boolean
        ' A missing or empty list gives False, and otherwise each value is treated as a comma list
        ' and searched for execObj until the first hit.
        If sortObj Is Nothing Then Return False
        If sortObj.Count = 0 Then Return False
        For Each v As String In sortObj.Values
            If PubFunc.ItemExists(execObj, v, ",") Then Return True
        Next

        Return False
    End Function
End Module
