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
End Class
