Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

' The workflow diagram as the workflow designer draws it: tasks (CShape) joined by connectors (CLine) on Uo_BaseGraphic,
' kept as the diagram XML.
Public Class DiagramTests

    <Fact>
    Public Sub DiagramIsSavedAsXmlAndLoadedBack()
        Dim g As New VeltaVia.ObtaTor.Uo_BaseGraphic()
        Dim a As String = g.AddShape(40, 40, 7, "Start", "")
        Dim b As String = g.AddShape(300, 200, 7, "Approve", "")
        Dim ln As String = g.AddLine(a, b, 1, Color.Green)
        Dim xml As String = g.GraphicToXml()

        Dim loaded As New VeltaVia.ObtaTor.Uo_BaseGraphic()
        loaded.XmlToGraphic(xml)
        Assert.Equal(2, loaded.Shapes.Count)
        Assert.Equal("Approve", loaded(b).Text)
        Assert.Equal(g(b).X, loaded(b).X)
        Assert.Equal(g(b).Y, loaded(b).Y)
        Assert.Equal(a, loaded.Lines(ln).StartKey)
        Assert.Equal(b, loaded.Lines(ln).EndKey)
        Assert.Equal(ln, loaded(a).Lines)
        ' Saving the loaded diagram gives the same XML again.
        Assert.Equal(xml, loaded.GraphicToXml())
    End Sub

    <Fact>
    Public Sub RemovingATaskRemovesItsConnectors()
        Dim g As New VeltaVia.ObtaTor.Uo_BaseGraphic()
        Dim a As String = g.AddShape(40, 40, 7, "Start", "")
        Dim b As String = g.AddShape(300, 40, 7, "Approve", "")
        Dim c As String = g.AddShape(300, 300, 7, "End", "")
        g.AddLine(a, b, 1, Color.Green)
        Dim bc As String = g.AddLine(b, c, 1, Color.Green)
        g.RemoveShape(a)
        Assert.Equal(2, g.Shapes.Count)
        Assert.Equal(1, g.Lines.Count)
        Assert.Equal(bc, g(b).Lines)
    End Sub

    ''' <summary>A connector from a task's lower anchor to the left anchor of a task below and to its right goes down,
    ''' then across into that task: its route is laid anew when an anchor is set, as a loaded diagram sets them.</summary>
    <Fact>
    Public Sub AConnectorFromTheLowerToTheLeftAnchorGoesDownThenAcross()
        Dim g As New VeltaVia.ObtaTor.Uo_BaseGraphic()
        Dim a As String = g.AddShape(40, 40, 7, "Start", "")
        Dim b As String = g.AddShape(98, 118, 7, "Approve", "")
        Dim ln As String = g.AddLine(a, b, 1, Color.Green)
        Assert.Equal(5, g.Lines(ln).StartPId)
        g.Lines(ln).EndPId = 7
        Dim line As New Xml.XmlDocument()
        line.LoadXml(g.Lines(ln).ToXml())
        ' The first handle stands on the way down from the first task, the others on the way across to the second.
        Assert.Equal("72,132,80,150,88,150", line.DocumentElement.GetAttribute("movePoint"))
    End Sub

    Private Shared Sub Mouse(pb As PictureBox, handler As String, button As MouseButtons, x As Integer, y As Integer)
        GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(pb, {New MouseEventArgs(button, 1, x, y, 0)})
    End Sub

    <Fact>
    Public Sub DraggingATaskMovesItAndItsConnector()
        Dim g As New VeltaVia.ObtaTor.Uo_BaseGraphic()
        Dim a As String = g.AddShape(40, 40, 7, "Start", "")
        Dim b As String = g.AddShape(40, 300, 7, "Approve", "")
        Dim ln As String = g.AddLine(a, b, 1, Color.Green)
        Dim x As Single = g(a).X, y As Single = g(a).Y
        Dim before As String = g.Lines(ln).ToXml()
        Dim pb As PictureBox = g.Graphic()
        Mouse(pb, "OnMouseDown", MouseButtons.Left, 70, 70)
        Mouse(pb, "OnMouseMove", MouseButtons.Left, 120, 80)
        Mouse(pb, "OnMouseMove", MouseButtons.Left, 170, 90)
        Mouse(pb, "OnMouseUp", MouseButtons.Left, 170, 90)
        Assert.Equal(x + 100, g(a).X)
        Assert.Equal(y + 20, g(a).Y)
        Assert.False(g(a).Checked)
        Assert.NotEqual(before, g.Lines(ln).ToXml())
    End Sub

    ''' <summary>A plain click (no drag) on one of several selected tasks leaves it the current one, alone selected; a plain click
    ''' on an unselected task makes it the task that the ones Ctrl-clicked after it align to.</summary>
    <Fact>
    Public Sub APlainClickKeepsTheTaskCurrentAndMakesItTheAlignmentReference()
        Dim g As New VeltaVia.ObtaTor.Uo_BaseGraphic()
        Dim a As String = g.AddShape(40, 40, 7, "Start", "")
        Dim b As String = g.AddShape(200, 200, 7, "Approve", "")
        Dim c As String = g.AddShape(400, 400, 7, "End", "")
        Dim pb As PictureBox = g.Graphic()
        ' New tasks stay selected.
        Mouse(pb, "OnMouseDown", MouseButtons.Left, 70, 70)
        Mouse(pb, "OnMouseUp", MouseButtons.Left, 70, 70)
        Assert.Equal(a, g.CurrentS)
        Assert.Equal(1, g.SelCount())
        ' A plain click on the second task, then a Ctrl-click on the third: the third aligns to the second.
        Mouse(pb, "OnMouseDown", MouseButtons.Left, 230, 230)
        Mouse(pb, "OnMouseUp", MouseButtons.Left, 230, 230)
        Dim panel As Control = g.Controls.Find("Panel1", True)(0)
        GetType(Control).GetMethod("OnPreviewKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(panel, {New PreviewKeyDownEventArgs(Keys.ControlKey)})
        Mouse(pb, "OnMouseDown", MouseButtons.Left, 430, 430)
        Mouse(pb, "OnMouseUp", MouseButtons.Left, 430, 430)
        Dim x As Single = g(b).X
        g.Align(VeltaVia.CShape.CESEnum_MoveDir.Left)
        Assert.Equal(x, g(b).X)
        Assert.Equal(x, g(c).X)
    End Sub
End Class
