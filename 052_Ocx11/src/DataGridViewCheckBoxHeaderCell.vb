''' <summary>
''' Draws a check box inside a column header and toggles it when the user clicks the glyph. Paint
''' draws the normal header first, then places the glyph and stores the cell origin, glyph origin
''' and glyph size in fields. OnMouseClick uses those stored values to convert a cell-relative click
''' into the same coordinates, so hit-testing works only after the header has been painted. A hit
''' flips the state, raises OnCheckBoxHeaderClicked with the new state and column index, and
''' repaints the header.
''' </summary>
Public Class DataGridViewCheckBoxHeaderCell
    Inherits DataGridViewColumnHeaderCell


    ''' <summary>
    ''' Glyph origin in grid coordinates, taken from the last paint.
    ''' </summary>
    Private m_oCheckBoxLocation As Point

    Private m_oCheckBoxSize As Size

    Private m_bChecked As Boolean = False

    ''' <summary>
    ''' Header's top-left corner from the last paint; it is added to cell-relative click positions.
    ''' </summary>
    Private m_oCellLocation As Point = New Point

    Private m_oCbState As System.Windows.Forms.VisualStyles.CheckBoxState = Windows.Forms.VisualStyles.CheckBoxState.UncheckedNormal

    Public Event OnCheckBoxHeaderClicked As DataGridViewCheckBoxHeaderEventHander



    ''' <summary>
    ''' Lets the owner set the state without a click. The new state is drawn on the next paint, and
    ''' no event is raised.
    ''' </summary>
    Public WriteOnly Property Checked() As Boolean

        Set(ByVal value As Boolean)
            m_bChecked = value
        End Set
    End Property


  
    Protected Overrides Sub Paint(ByVal graphics As System.Drawing.Graphics, ByVal clipBounds As System.Drawing.Rectangle, ByVal cellBounds As System.Drawing.Rectangle, ByVal rowIndex As Integer, ByVal dataGridViewElementState As System.Windows.Forms.DataGridViewElementStates, ByVal value As Object, ByVal formattedValue As Object, ByVal errorText As String, ByVal cellStyle As System.Windows.Forms.DataGridViewCellStyle, ByVal advancedBorderStyle As System.Windows.Forms.DataGridViewAdvancedBorderStyle, ByVal paintParts As System.Windows.Forms.DataGridViewPaintParts)

        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, dataGridViewElementState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)


        Dim pt As Point = New Point(0, 0)

        

        ' The unchecked glyph's size is used for layout whatever the current state.
        Dim cbxSize As Size = CheckBoxRenderer.GetGlyphSize(graphics, System.Windows.Forms.VisualStyles.CheckBoxState.UncheckedNormal)

        

        Dim offset As Integer
        ' With no header text the glyph is centred. For example, with X=100, Width=80 and a
        ' 13-pixel glyph: 100+40-6.5-1 = 132.5, which CInt rounds to 132. With text, the glyph
        ' starts 3 pixels right of where the centred text begins.
        If String.IsNullOrEmpty(CStr(formattedValue)) Then
            offset = CInt(cellBounds.Location.X + cellBounds.Width / 2 - cbxSize.Width / 2 - 1)
        Else
            TextRenderer.MeasureText(CStr(formattedValue), cellStyle.Font)
            offset = CInt(cellBounds.Location.X + cellBounds.Width / 2 - TextRenderer.MeasureText(CStr(formattedValue), cellStyle.Font).Width / 2 + 3)
        End If

       
        pt.X = offset
        pt.Y = CInt(cellBounds.Location.Y + cellBounds.Height / 2 - cbxSize.Height / 2)

        m_oCellLocation = cellBounds.Location

        m_oCheckBoxLocation = pt

        m_oCheckBoxSize = cbxSize

        If m_bChecked Then
            m_oCbState = Windows.Forms.VisualStyles.CheckBoxState.CheckedNormal

        Else
            m_oCbState = Windows.Forms.VisualStyles.CheckBoxState.UncheckedNormal
        End If


        CheckBoxRenderer.DrawCheckBox(graphics, m_oCheckBoxLocation, m_oCbState)


    End Sub



    ''' <summary>
    ''' The hit test includes both edges of the glyph rectangle; clicks elsewhere on the header only
    ''' reach the base handler.
    ''' </summary>
    Protected Overrides Sub OnMouseClick(ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs)

        ' Get the location of where the user clicked
        Dim pointClicked As Point = New Point(e.X + m_oCellLocation.X, e.Y + m_oCellLocation.Y)


        ' Check to see if the location clicked was on the CheckBox portion of the column header
        If pointClicked.X >= m_oCheckBoxLocation.X AndAlso _
            pointClicked.X <= m_oCheckBoxLocation.X + m_oCheckBoxSize.Width AndAlso _
            pointClicked.Y >= m_oCheckBoxLocation.Y AndAlso _
            pointClicked.Y <= m_oCheckBoxLocation.Y + m_oCheckBoxSize.Height Then


            ' If it was, switch the checked state
            m_bChecked = Not m_bChecked

            ' Create new EventArgs and pass up the correct information
            Dim headerEventArgs As DataGridViewCheckBoxHeaderEventArgs = New DataGridViewCheckBoxHeaderEventArgs()

            headerEventArgs.CheckState = m_bChecked

            headerEventArgs.ColumnIndex = e.ColumnIndex


          
            ' A new Object is passed as sender, so handlers cannot identify the header cell from
            ' it and must rely on ColumnIndex.
            Dim sender As Object = New Object()


            RaiseEvent OnCheckBoxHeaderClicked(sender, headerEventArgs)


            ' Checked changed, repaint the header
            Me.DataGridView.InvalidateCell(Me)


        End If

        ' The base class still receives every click, whether or not it landed on the glyph.
        MyBase.OnMouseClick(e)

    End Sub


End Class
