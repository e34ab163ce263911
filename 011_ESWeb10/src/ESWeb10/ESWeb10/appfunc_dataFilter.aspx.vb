' Lets a user build a record filter for one list, named by the tbName query value, as a table of
' condition rows, and keeps the filter in session as XML. On every load, Page_Load rebuilds the
' table. InitApp adds the header and replays each cond element of the saved Session("filter") XML
' as a row, then initTabCond adds a blank row for each list field that no saved row covers. When
' OK is clicked, MarkFilter reads the rows back by the colHeader positions, turns the filled ones
' into cond elements, stores the result in Session("filter") and calls the parent window's search
' script.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing.Color
Imports tApp = ESCore3.Utils.CurrentApp

Namespace ESWeb10.ESWeb10

Public Class Appfunc_dataFilter
    Inherits ESBasePage

    ''' <summary>
    ''' Runs on every request, postbacks included, so the condition table exists again before
    ''' btnOk_ServerClick reads it. tbName is put in ViewState here because initTabCond reads it
    ''' from there.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.DataBind()
        Me.ViewState("tbName") = Request.QueryString("tbName")
        InitApp(Session("filter"))
    End Sub

    ''' <summary>
    ''' The header row must be added first: MarkFilter starts reading at row 1, and initTabCond's
    ''' duplicate check scans every row. An empty DataFilter, which MarkFilter returns when no
    ''' condition was kept, skips XML parsing, so only blank field rows appear.
    ''' </summary>
    Private Sub InitApp(ByVal DataFilter As String)
        Dim myXmlDoc As New System.Xml.XmlDocument
        myXmlDoc.XmlResolver = Nothing
        setTabCondHead()
        If DataFilter = "" Then
        Else

            Dim myXmlNode As System.Xml.XmlElement
            Dim myXmlparentNode As System.Xml.XmlElement
            ' Each child of the root element is read as a cond element whose attributes fill one
            ' row. Rows from the saved filter are added before the blank rows that initTabCond
            ' adds.
            myXmlDoc.LoadXml(DataFilter)
            myXmlparentNode = myXmlDoc.DocumentElement
            For Each myXmlNode In myXmlparentNode.ChildNodes
                setTabCondContent(myXmlNode.GetAttribute("rtTName"), myXmlNode.GetAttribute("rtfName"), _
                myXmlNode.GetAttribute("op"), myXmlNode.GetAttribute("v1"), myXmlNode.GetAttribute("v2"), _
                myXmlNode.GetAttribute("rttId"), myXmlNode.GetAttribute("rtfId"), myXmlNode.GetAttribute("type"), _
                myXmlNode.GetAttribute("dataType"), myXmlNode.GetAttribute("itemData"))
            Next
        End If
        initTabCond()
        tabCond.Attributes.Add("style", "margin-top: 20px;border:1px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
    End Sub

    ''' <summary>
    ''' Loads the list definition for tbName and adds a blank condition row for each of its fields
    ''' not yet in the table. A field counts as present when some row's seventh cell
    ''' (colHeader.rtfId) holds its FldId. A field restored from the saved filter therefore keeps
    ''' its values and is not listed twice.
    ''' </summary>
    Private Sub initTabCond()
        Dim m_ListTable As New ESStdList
        Dim exist As Boolean
        Dim j, i As Integer
        Dim cRepo As New ESStdListRepo
        cRepo.Connect(thisConn.m_stateForEsCore3, "", "")
        m_ListTable = cRepo.GetOne(Me.ViewState("tbName").ToString)

        ' On a repository error the error is shown and no field rows are added, but rows restored
        ' from the saved filter stay.
        If cRepo.ErrNumber Then
            errWindow.errDebug(Me, CStr(cRepo.ErrNumber - vbObjectError), cRepo.ErrDescription, True)
            Exit Sub
        End If

        Dim colType As String
        Dim coldispName As String
        Dim dtName As String = m_ListTable.Ds.DtName
        For i = 0 To m_ListTable.CountListFld - 1
            With m_ListTable.ListFld(i)
                exist = False
                For j = 0 To tabCond.Rows.Count - 1
                    If tabCond.Rows(j).Cells(6).Text = .FldId.ToString Then
                        exist = True
                        Exit For
                    End If
                Next
                If exist = True Then Continue For

                coldispName = .DispName
                If .BaseType = 2 Or .BaseType = 8 _
                    Then colType = 8 Else colType = 1

                ' New rows get an empty operator and empty values, type 0, the field's BaseType as
                ' dataType and no itemData. The table name and id come from the list's data
                ' source.
                setTabCondContent(dtName, coldispName, "", "", "", m_ListTable.Ds.DtId, .FldId, 0, .BaseType, "")
            End With
        Next
    End Sub

    ''' <summary>
    ''' Cell positions of each condition row, in the order setTabCondHead and setTabCondContent add
    ''' them. MarkFilter reads cells by these positions, so all three must change together.
    ''' </summary>
    Private Enum colHeader
        rtTName
        rtfName
        Op
        Value1
        Value2
        rttId
        rtfId
        type
        dataType
        itemData
    End Enum

    ''' <summary>
    ''' Five visible captions from the resource manager cover the table name, field, operator and
    ''' two value columns. They are followed by five hidden empty cells, so the header has the same
    ''' ten columns as each data row.
    ''' </summary>
    Private Sub setTabCondHead()
        Dim cellHead As TableCell
        Dim rowHead As New TableRow
        cellHead = New TableCell
        cellHead.Text = mRm.GetString("S01048")
        rowHead.Cells.Add(cellHead)
        cellHead = New TableCell
        cellHead.Text = mRm.GetString("S01044")
        rowHead.Cells.Add(cellHead)
        cellHead = New TableCell
        cellHead.Text = mRm.GetString("S01045")
        rowHead.Cells.Add(cellHead)
        cellHead = New TableCell
        cellHead.Text = mRm.GetString("S01049")
        rowHead.Cells.Add(cellHead)
        cellHead = New TableCell
        cellHead.Text = mRm.GetString("S01050")
        rowHead.Cells.Add(cellHead)
        cellHead = New TableCell
        cellHead.Text = ""
        cellHead.Style.Add("display", "none")
        rowHead.Cells.Add(cellHead)
        cellHead = New TableCell
        cellHead.Text = ""
        cellHead.Style.Add("display", "none")
        rowHead.Cells.Add(cellHead)
        cellHead = New TableCell
        cellHead.Text = ""
        cellHead.Style.Add("display", "none")
        rowHead.Cells.Add(cellHead)
        cellHead = New TableCell
        cellHead.Text = ""
        cellHead.Style.Add("display", "none")
        rowHead.Cells.Add(cellHead)
        cellHead = New TableCell
        cellHead.Text = ""
        cellHead.Style.Add("display", "none")
        rowHead.Cells.Add(cellHead)
        rowHead.BackColor = FromName(Application("thBgColor"))
        tabCond.Rows.add(rowHead)
    End Sub

    ''' <summary>
    ''' Builds one condition row. Its visible cells hold the table name, the field name, an operator
    ''' drop-down and two value text boxes. Its hidden cells carry the ids, type, dataType and
    ''' itemData, which MarkFilter copies back into the filter XML.
    ''' </summary>
    Private Sub setTabCondContent(ByVal rtTName, ByVal rtfName, ByVal op, ByVal v1, ByVal v2, ByVal rttId, ByVal rtfId, ByVal type, ByVal datatype, ByVal itemdata)
        Dim dllop As DropDownList
        Dim defaultV, stritems As String
        Dim cellCont As TableCell
        Dim rowCont As New TableRow
        cellCont = New TableCell

        dllop = New DropDownList
        Dim txtV1 As New TextBox

        cellCont.Text = rtTName
        rowCont.Cells.Add(cellCont)
        cellCont = New TableCell
        cellCont.Text = rtfName
        rowCont.Cells.Add(cellCont)
        cellCont = New TableCell()
        dllop = New DropDownList()
        ' The id is made from the field id, so each row's operator list gets a distinct id.
        dllop.ID = "opDll" + rtfId.ToString
        dllop.Page = Me
        ' The ten operators appear in this order. Their 1-based positions are the op numbers
        ' MarkFilter writes, with 7 to 10 being between, like, is not null and is null.
        stritems = "=,<>,>,>=,<,<=,between:" & mRm.GetString("S00287") & ",like:" & mRm.GetString("S00073") & ",is not null:" & mRm.GetString("S00285") & ",is null:" & mRm.GetString("S00286")
        ' A dataType of 2 passes like as the default; any other dataType passes =.
        defaultV = IIf(datatype = 2, "like", "=")
        CreateDropListBydef(dllop, stritems, defaultV)
        ' A saved op is 1-based, so op 8 selects index 7, the like entry. A saved op overrides the
        ' default.
        If op <> "" Then
            dllop.SelectedIndex = CInt(op - 1)
        End If
        cellCont.Controls.Add(dllop)
        rowCont.Cells.Add(cellCont)

        cellCont = New TableCell()
        txtV1 = New TextBox()
        txtV1.Text = v1
        txtV1.Style.Add("width", "110px")
        cellCont.Style.Add("width", "110px")
        cellCont.Controls.Add(txtV1)
        rowCont.Cells.Add(cellCont)

        cellCont = New TableCell()
        txtV1 = New TextBox()
        txtV1.Text = v2
        txtV1.Style.Add("width", "110px")
        cellCont.Style.Add("width", "110px")
        cellCont.Controls.Add(txtV1)
        rowCont.Cells.Add(cellCont)

        cellCont = New TableCell()
        cellCont.Text = rttId
        cellCont.Style.Add("display", "none")
        rowCont.Cells.Add(cellCont)

        cellCont = New TableCell()
        cellCont.Text = rtfId
        cellCont.Style.Add("display", "none")
        rowCont.Cells.Add(cellCont)

        cellCont = New TableCell
        cellCont.Text = type
        cellCont.Style.Add("display", "none")
        rowCont.Cells.Add(cellCont)

        cellCont = New TableCell
        cellCont.Text = datatype
        cellCont.Style.Add("display", "none")
        rowCont.Cells.Add(cellCont)
        cellCont = New TableCell
        cellCont.Text = itemdata
        cellCont.Style.Add("display", "none")
        rowCont.Cells.Add(cellCont)
        tabCond.Rows.add(rowCont)

    End Sub

    ''' <summary>
    ''' Stores the rebuilt filter in session, even when it is empty, then runs the parent window's
    ''' search() so the parent can use the new filter.
    ''' </summary>
    Protected Sub btnOk_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.ServerClick
        Dim DataFilter As String
        DataFilter = MarkFilter()
        Session("filter") = DataFilter
        errWindow.innerScript(Me, "window.parent.search();", "JavaScript", "showMsgClientScript", True, 1)
    End Sub

    ''' <summary>
    ''' Turns the rows into cond elements under a filter root whose op is and. Returns the root's
    ''' XML, or an empty string when no row qualified, which makes InitApp skip parsing on the next
    ''' load.
    ''' </summary>
    Private Function MarkFilter() As String
        Dim myXmlDoc As New System.Xml.XmlDocument
        Dim rtfdtName, rtfName, rtfType, rtfdtOp, RtOp1, rtfdtId, rtfId, Value1, Value2, datatype, itemdata As String
        Dim myXmlNode, myXmlCond As System.Xml.XmlElement
        Dim ctrDropdl As New DropDownList
        Dim txtV1 As New TextBox
        Dim txtV2 As New TextBox
        Dim i As Long
        Dim opIndex As Integer
        myXmlNode = myXmlDoc.CreateElement("filter")
        myXmlNode.SetAttribute("op", "and")
        With tabCond
            ' Starts at 1 to skip the header row.
            For i = 1 To .Rows.Count - 1
                rtfdtName = .Rows(CInt(i)).Cells(colHeader.rtTName).Text
                rtfName = .Rows(CInt(i)).Cells(colHeader.rtfName).Text
                rtfdtId = .Rows(CInt(i)).Cells(colHeader.rttId).Text
                rtfId = .Rows(CInt(i)).Cells(colHeader.rtfId).Text
                rtfType = .Rows(CInt(i)).Cells(colHeader.type).Text
                datatype = .Rows(CInt(i)).Cells(colHeader.dataType).Text
                itemdata = .Rows(CInt(i)).Cells(colHeader.itemData).Text
                ctrDropdl = .Rows(CInt(i)).Cells(2).Controls(0)
                ' The position is stored 1-based. A drop-down with nothing selected has
                ' SelectedIndex -1, giving opIndex 0, and such rows are skipped below.
                opIndex = ctrDropdl.SelectedIndex + 1
                txtV1 = .Rows(CInt(i)).Cells(3).Controls(0)
                Value1 = Trim(txtV1.Text)
                txtV2 = .Rows(CInt(i)).Cells(4).Controls(0)
                Value2 = Trim(txtV2.Text)
                If opIndex = 0 Then Continue For
                ' Rows lacking needed values are dropped. Every operator except is not null (9)
                ' and is null (10) needs Value1, and between (7) also needs Value2. For example, >
                ' (opIndex 3) with an empty first box is skipped, while is null with both boxes
                ' empty is kept.
                If (Not ((opIndex = 10) Or (opIndex = 9))) And Value1 = "" Then Continue For
                If opIndex = 7 And Value2 = "" Then Continue For
                rtfdtOp = ctrDropdl.Text
                myXmlCond = myXmlDoc.CreateElement("cond")
                myXmlNode.AppendChild(myXmlCond)
                myXmlCond.SetAttribute("rtTName", rtfdtName)
                myXmlCond.SetAttribute("rtfName", rtfName)
                myXmlCond.SetAttribute("rttId", rtfdtId)
                myXmlCond.SetAttribute("rtfId", rtfId)
                myXmlCond.SetAttribute("type", rtfType)
                ' op1 holds the operator word. The first six entries use the selected item's text,
                ' and the rest use fixed keywords matching their place in the list.
                If opIndex <= 6 Then
                    RtOp1 = ctrDropdl.SelectedItem.Text
                ElseIf opIndex = 7 Then
                    RtOp1 = "between"
                ElseIf opIndex = 8 Then
                    RtOp1 = "like"
                ElseIf opIndex = 9 Then
                    RtOp1 = "is not null"
                ElseIf opIndex = 10 Then
                    RtOp1 = "is null"
                End If
                ' op keeps the 1-based index so setTabCondContent can reselect the same entry when
                ' the filter is replayed.
                myXmlCond.SetAttribute("op", CStr(opIndex))
                myXmlCond.SetAttribute("op1", RtOp1)
                myXmlCond.SetAttribute("v1", Value1)
                myXmlCond.SetAttribute("v2", Value2)
                myXmlCond.SetAttribute("dataType", datatype)
                myXmlCond.SetAttribute("itemData", itemdata)
            Next i
        End With
        If myXmlNode.HasChildNodes Then
            MarkFilter = myXmlNode.OuterXml
        Else
            MarkFilter = ""
        End If
    End Function

End Class

End Namespace
