' Paints the visible part of a grid's contents area for one paint event. PaintGridContents turns
' the clip rectangle into grid coordinates by adding the scroll position and finds the first row
' it reaches. It then runs three passes in order: row backgrounds with horizontal lines, vertical
' column lines, and cell contents, so cells are drawn over lines and fills. The passes share their
' position and the current column, row and cell in private fields rather than parameters, so the
' cell helpers only work when called from PaintRowCells inside PaintAllCells. Every draw call
' converts grid coordinates back to control coordinates by subtracting the scroll offsets.
Namespace trig.windows
    ''' <summary>
    ''' Holds per-paint state in fields; PaintGridContents must set the common fields before any
    ''' other method runs.
    ''' </summary>
    Friend Class TGridPainter
        Private m_grid As TGrid
        Private m_ctl As TGridPaintControl
        ''' <summary>
        ''' Replaced on every paint; all drawing goes through its Graphics.
        ''' </summary>
        Private m_pea As PaintEventArgs

        'common
        Private m_gridLeft As Integer
        Private m_gridTop As Integer
        Private m_gridWidth As Integer
        Private m_gridHeight As Integer
        ''' <summary>
        ''' Clip rectangle in grid coordinates, limited to the grid size plus one pixel.
        ''' </summary>
        Private m_drawRect As Rectangle
        Private m_rowCount As Integer
        Private m_firstRowTop As Integer
        ''' <summary>
        ''' Index and grid-coordinate top of the first row reaching the clip top; both row loops
        ''' start here.
        ''' </summary>
        Private m_firstRowIndex As Integer
        Private m_LinePen As Pen
        ''' <summary>
        ''' Reused across rows for non-default row colors; the previous brush is disposed before a
        ''' new one is made.
        ''' </summary>
        Private m_RowBrush As Brush


        'columns/rows
        Private m_col As TGridColumn
        ''' <summary>
        ''' Counts every column in AllColumns, hidden ones included, so it matches the grid's column
        ''' indices.
        ''' </summary>
        Private m_colIndex As Integer
        Private m_colLeft As Integer
        Private m_rowIndex As Integer
        Private m_rowTop As Integer
        Private m_rowHeight As Integer
        Private m_rowIsAlternate As Boolean


        'cells
        Private m_cellWidth As Integer
        ''' <summary>
        ''' Row indentation for the column at index 0 of AllColumns, zero for all others.
        ''' </summary>
        Private m_cellIndent As Integer

        ''' <summary>
        ''' Only stores the grid and control; nothing is painted until PaintGridContents runs.
        ''' </summary>
        Friend Sub New(ByVal _grid As TGrid, ByVal _ctl As TGridPaintControl)
            m_grid = _grid
            m_ctl = _ctl
        End Sub

        ''' <summary>
        ''' Entry point, called by the Contents region on each paint: sets the common fields for the
        ''' clip rectangle (in grid coordinates, limited to the grid size), then paints the rows and
        ''' horizontal lines, the vertical lines and the cells.
        ''' </summary>
        Friend Sub PaintGridContents(ByVal e As PaintEventArgs)
            m_pea = e
            If m_grid.Rows Is Nothing Then Return

            m_gridLeft = m_grid.ScrollHorizontalPosition
            m_gridTop = m_grid.ScrollVerticalPosition
            m_gridWidth = m_grid.ComputeGridWidth()
            m_gridHeight = m_grid.ComputeGridHeight()

            ' Example: clip (10,20,100,50) with scroll (30,40) becomes (40,60,100,50) in grid
            ' coordinates; the extra pixel on width and height keeps the last right and bottom
            ' lines inside the area.
            m_drawRect = e.ClipRectangle
            m_drawRect.Offset(m_gridLeft, m_gridTop)
            m_drawRect.Intersect(New Rectangle(0, 0, m_gridWidth + 1, m_gridHeight + 1))
            If m_drawRect.IsEmpty Then Return

            m_rowCount = m_grid.Rows.RowCount
            ' One extra row is painted for the new-row slot when rows can be created and the grid
            ' is editable.
            If m_grid.Rows.AllowCreations And Not m_grid.ReadOnly Then m_rowCount += 1
            If Not m_grid.Rows.GetRowIndexAtPosition(m_drawRect.Top, m_firstRowIndex, m_firstRowTop) Then
                ' Setting the index to the row count makes both row loops paint nothing.
                m_firstRowIndex = m_rowCount
            End If

            ' Shared by both line passes and disposed in Finally even if a pass throws.
            m_LinePen = New Pen(m_grid.GridLinesColor)
            Try
                PaintHorizontalLines()
                PaintVerticalLines()
                PaintAllCells()
            Finally
                m_LinePen.Dispose()
                m_LinePen = Nothing
            End Try
        End Sub

        Private Sub PaintHorizontalLines()
            Dim rowBrush As Brush = Nothing
            Dim isAlternate As Boolean
            Dim bUseSpecial As Boolean
            Dim col As Color
            Dim rowHeight As Integer

            Dim cellTop As Integer = m_firstRowTop
            Dim rowIndex As Integer = m_firstRowIndex
            ' Parity comes from the row index, so row 3 starts as an alternate row whatever the
            ' clip position.
            isAlternate = (rowIndex Mod 2 = 1)

            While rowIndex < m_rowCount
                ' Stops once a row starts below the clip, so only visible rows are visited.
                If cellTop > m_drawRect.Bottom Then
                    Exit While
                End If
                rowHeight = m_grid.Rows.GetRowHeight(rowIndex)
                ' Zero-height rows take no space and draw nothing, but still advance the index and
                ' parity.
                If rowHeight > 0 Then
                    bUseSpecial = False

                    ' Same selection test as PaintRowCells, so the row fill and its text color
                    ' agree: in checkbox mode with full-row select only the focus row is
                    ' highlighted, otherwise selected rows are.
                    If (m_grid.FullRowSelect AndAlso m_grid.RowSelection = TGridRowSelectionMode.Checkboxes AndAlso rowIndex = m_grid.FocusRow) _
                       OrElse (m_grid.RowSelection <> TGridRowSelectionMode.Checkboxes AndAlso m_grid.Rows.IsRowSelected(rowIndex)) Then
                        bUseSpecial = True
                        If m_grid.ContainsFocus Then
                            rowBrush = SystemBrushes.ActiveCaption
                        Else
                            rowBrush = SystemBrushes.InactiveCaption
                        End If
                    Else
                        col = m_grid.Rows.GetRowBackColor(rowIndex, isAlternate)
                        ' A color equal to the control background needs no fill, since the
                        ' background already shows it.
                        If col <> m_ctl.BackColor Then
                            If m_RowBrush IsNot Nothing Then
                                m_RowBrush.Dispose()
                            End If
                            m_RowBrush = New SolidBrush(col)
                            rowBrush = m_RowBrush
                            bUseSpecial = True
                        End If
                    End If

                    If bUseSpecial Then
                        ' The fill starts at the left clip edge and spans the row height plus
                        ' padding.
                        m_pea.Graphics.FillRectangle(rowBrush, m_drawRect.Left - m_gridLeft, cellTop - m_gridTop, m_drawRect.Right - m_gridLeft, rowHeight + m_grid.RowPadding)
                    End If

                    'horizontal line
                    If cellTop > 0 AndAlso (m_grid.GridLinesDisplayMode And TGrid.GridLinesDisplayModes.Horizontal) Then
                        ' Skipped when the row top is 0, so no line is drawn along the grid's top
                        ' edge.
                        m_pea.Graphics.DrawLine(m_LinePen, m_drawRect.Left - m_gridLeft, cellTop - m_gridTop, m_drawRect.Right - m_gridLeft, cellTop - m_gridTop)
                    End If

                    ' Rows advance by height plus padding; PaintRowCells advances by the same step
                    ' so cells line up with these lines.
                    cellTop += rowHeight + m_grid.RowPadding
                End If
                rowIndex += 1
                ' Toggled for every row, hidden ones too, keeping parity tied to the index.
                isAlternate = Not isAlternate
            End While
        End Sub

        Private Sub PaintVerticalLines()
            Dim x As Integer = 0
            ' Hidden columns add no width, so x tracks only visible columns.
            For Each m_col In m_grid.AllColumns
                If m_col.Visible Then
                    'vertical line before the column (on left column border)
                    If x > 0 AndAlso x >= m_drawRect.Left Then
                        ' A left border set to Show forces the line; Hide suppresses it even when
                        ' vertical grid lines are on.
                        If ((m_grid.GridLinesDisplayMode And TGrid.GridLinesDisplayModes.Vertical) AndAlso m_col.ShowLeftBorder <> TGridColumn.ColumnBorderVisibility.Hide) _
                           OrElse (m_col.ShowLeftBorder = TGridColumn.ColumnBorderVisibility.Show) Then
                            m_pea.Graphics.DrawLine(m_LinePen, x - m_gridLeft, m_drawRect.Top - m_gridTop, x - m_gridLeft, m_drawRect.Bottom - m_gridTop)
                        End If
                    End If

                    ' x is now the column's right edge, e.g. 0 + width 80 + padding 1 = 81.
                    x += m_col.Width + m_grid.ColPadding

                    'vertical line to the right of the column (right column border)
                    If m_col.Visible AndAlso m_col.ShowRightBorder = TGridColumn.ColumnBorderVisibility.Show Then
                        m_pea.Graphics.DrawLine(m_LinePen, x - m_gridLeft, m_drawRect.Top - m_gridTop, x - m_gridLeft, m_drawRect.Bottom - m_gridTop)
                    End If

                    ' Once a column's right edge passes the clip, later columns are not visible.
                    If x > m_drawRect.Right Then
                        Exit For
                    End If
                End If
            Next
        End Sub

        Private Sub PaintCellCheckbox()
            Dim defaultbutstate As ButtonState
            ' Hidden means the cell shows no checkbox at all.
            Dim chkstate As TGridRowSource.CheckBoxState = m_grid.GetCellCheckboxState(m_col, m_rowIndex)

            If chkstate = TGridRowSource.CheckBoxState.Hidden Then
                Exit Sub
            End If

            'get checkbox rectangle
            Dim cr As Rectangle = m_grid.GetCellCheckboxRectangle(m_col, m_colLeft, m_rowTop, m_rowHeight)
            ' Converts the grid-coordinate rectangle to control coordinates.
            cr.X -= m_gridLeft
            cr.Y -= m_gridTop

            ' Indentation moves the box right and narrows it; a deep indent can leave no width,
            ' which skips drawing.
            cr.X += m_cellIndent
            cr.Width -= m_cellIndent

            If cr.Width <= 0 Or cr.Height <= 0 Then Exit Sub

            ' Inactive states add the Inactive flag; the checked ones also keep Checked.
            If chkstate = TGridRowSource.CheckBoxState.InactiveChecked Then
                defaultbutstate = ButtonState.Checked Or ButtonState.Inactive
            ElseIf chkstate = TGridRowSource.CheckBoxState.InactiveUnchecked Then
                defaultbutstate = ButtonState.Inactive
            ElseIf chkstate = TGridRowSource.CheckBoxState.Checked Then
                defaultbutstate = ButtonState.Checked
            Else
                defaultbutstate = ButtonState.Normal
            End If
            ' Every checkbox is drawn flat, whatever its state.
            defaultbutstate = defaultbutstate Or ButtonState.Flat

            ControlPaint.DrawCheckBox(m_pea.Graphics, cr, defaultbutstate)
        End Sub

        Private Sub PaintCellButton()
            Dim bState As ButtonState

            'get button rectangle
            Dim br As Rectangle = m_grid.GetCellButtonRectangle(m_col, m_colLeft, m_rowTop, m_rowHeight)
            br.X -= m_gridLeft
            br.Y -= m_gridTop

            ' Pushed only when the grid's pushed-button column and row both match this cell.
            bState = ButtonState.Normal
            'render button pushed when the button of this cell is pushed
            If m_colIndex = m_grid.m_PushedButtonCol AndAlso m_rowIndex = m_grid.m_PushedButtonRow Then
                bState = bState Or ButtonState.Pushed
            End If

            TDrawing.DrawButton(m_pea.Graphics, br, m_col.ButtonStyle, bState)
        End Sub

        Private Sub PaintCellText(ByVal highlightRow As Boolean)
            Dim tBrush As Brush
            Dim cellAreaRect As Rectangle

            ' Example: colLeft 101, indent 16, ColMargin 2, no scroll gives X = 119 and width =
            ' cellWidth - 20.
            cellAreaRect.X = m_colLeft + m_cellIndent + m_grid.ColMargin - m_gridLeft
            cellAreaRect.Y = m_rowTop + m_grid.RowMargin - m_gridTop
            cellAreaRect.Width = m_cellWidth - (2 * m_grid.ColMargin + m_cellIndent)
            cellAreaRect.Height = m_rowHeight - 2 * m_grid.RowMargin

            'custom painting
            If m_col.EditControl IsNot Nothing Then
                ' Custom drawing runs first; the icon and text below are still drawn over it.
                m_col.EditControl.DrawCell(m_pea.Graphics, cellAreaRect, m_col, m_rowIndex)
            End If

            Dim icon As Icon = m_grid.GetCellIcon(m_col, m_rowIndex)
            If icon IsNot Nothing Then
                Dim irect As Rectangle = cellAreaRect
                irect.Width = icon.Width

                ' Example: area height 20 and icon 16 gives Y += 2 and height 16, centering the
                ' icon.
                If irect.Height > icon.Height Then
                    irect.Y += (irect.Height - icon.Height) \ 2
                    irect.Height = icon.Height
                ElseIf irect.Height < icon.Height Then
                    ' Example: area height 12 and icon 16x16 gives height 10 and width 16 * 10 /
                    ' 16 = 10, keeping proportions.
                    irect.Y += 1
                    irect.Height -= 2
                    irect.Width = CInt(icon.Width * irect.Height / icon.Height)
                End If

                m_pea.Graphics.DrawIcon(icon, irect)
                ' Text starts 3 pixels right of the icon.
                Dim dx As Integer = irect.Width + 3
                cellAreaRect.X += dx
                cellAreaRect.Width -= dx
            End If

            Dim tRectF As RectangleF = CType(cellAreaRect, RectangleF)

            Dim s As String = m_grid.GetCellText(m_col, m_rowIndex)
            Dim newBrush As Brush = Nothing
            ' Highlighted rows use the caption text brush, matching the caption fill from
            ' PaintHorizontalLines.
            If highlightRow Then
                tBrush = SystemBrushes.ActiveCaptionText
            Else
                Dim cellColor As Color = m_grid.Rows.GetCellTextColor(m_rowIndex, m_rowIsAlternate, m_col)
                ' An empty cell color falls back to the grid's fore color; the control text color
                ' uses the system brush so no brush needs disposing.
                If cellColor.IsEmpty Then
                    cellColor = m_grid.ForeColor
                End If
                If cellColor = SystemColors.ControlText Then
                    tBrush = SystemBrushes.ControlText
                Else
                    newBrush = New SolidBrush(cellColor)
                    tBrush = newBrush
                End If
            End If

            ' Font falls back from the row source to the column, then to the control.
            Dim cellfont As Font = m_grid.Rows.GetCellFont(m_rowIndex, m_rowIsAlternate, m_col)
            If cellfont Is Nothing Then cellfont = m_col.Font
            If cellfont Is Nothing Then cellfont = m_ctl.Font

            m_pea.Graphics.DrawString(s, cellfont, tBrush, tRectF, m_col.StringFormat)

            ' Only the brush created here is disposed; system brushes are left alone.
            If newBrush IsNot Nothing Then
                newBrush.Dispose()
                newBrush = Nothing
            End If
        End Sub

        Private Sub DrawCellFocusRect()
            ' Drawn only on the focus cell, while the control has focus and the grid shows focus
            ' rectangles.
            If m_grid.ShowFocusRectangle AndAlso m_ctl.ContainsFocus AndAlso m_colIndex = m_grid.FocusColumn AndAlso m_rowIndex = m_grid.FocusRow Then
                If m_col.EditControl IsNot Nothing Then
                    ' With an edit control, read-only grids or columns always get the rectangle;
                    ' otherwise the edit control's ShowFocusRect decides.
                    If m_grid.ReadOnly Then GoTo drawFocusRect
                    If m_col.ReadOnly Then GoTo drawFocusRect
                    If Not m_col.EditControl.ShowFocusRect Then Exit Sub
                End If

drawFocusRect:
                Dim cellRect As Rectangle = New Rectangle(m_colLeft - m_gridLeft, m_rowTop - m_gridTop, m_cellWidth, m_rowHeight)
                ControlPaint.DrawFocusRectangle(m_pea.Graphics, cellRect)
            End If
        End Sub

        Private Sub PaintRowCells()
            m_rowHeight = m_grid.Rows.GetRowHeight(m_rowIndex)

            If m_rowHeight > 0 Then
                Dim isSelected As Integer
                ' Same test as PaintHorizontalLines, so the text brush matches the row fill.
                If (m_grid.FullRowSelect AndAlso m_grid.RowSelection = TGridRowSelectionMode.Checkboxes AndAlso m_rowIndex = m_grid.FocusRow) OrElse (m_grid.RowSelection <> TGridRowSelectionMode.Checkboxes AndAlso m_grid.Rows.IsRowSelected(m_rowIndex)) Then
                    isSelected = 1
                Else
                    isSelected = 0
                End If

                Dim showAsSelected As Boolean = (isSelected <> 0)
                Dim newBrush As Brush
                Dim cellBackColor As Color

                ' Moves the cell one pixel below the horizontal line; the step at the end
                ' subtracts it again, so the net advance is height plus padding.
                m_rowTop += 1

                'indentation
                If m_colIndex = 0 Then
                    ' Only the column at index 0 of AllColumns is indented; if that column is
                    ' hidden, no cell gets indentation.
                    m_cellIndent = m_grid.Rows.GetRowIndentation(m_rowIndex)
                Else
                    m_cellIndent = 0
                End If

                'change cell back color
                If Not showAsSelected Then
                    ' Skipped for selected rows so the selection fill stays visible; an empty
                    ' color means no fill.
                    cellBackColor = m_grid.Rows.GetCellBackColor(m_rowIndex, m_rowIsAlternate, m_col)
                    If Not cellBackColor.IsEmpty Then
                        newBrush = New SolidBrush(cellBackColor)
                        m_pea.Graphics.FillRectangle(newBrush, m_colLeft - m_gridLeft, m_rowTop - m_gridTop, m_cellWidth, m_rowHeight)
                        newBrush.Dispose()
                    End If
                End If

                'paint content
                If m_col.Type = TGridColumn.ColumnType.Checkbox Then
                    ' Checkbox columns show only the box, never text.
                    PaintCellCheckbox()
                Else
                    PaintCellText(showAsSelected)
                End If

                ' Buttons and the focus rectangle are drawn after the content so they lie on top.
                If m_grid.IsButtonVisible(m_col, m_rowIndex) Then
                    PaintCellButton()
                End If

                DrawCellFocusRect()

                'next row
                m_rowTop += m_rowHeight + m_grid.RowPadding - 1
            End If
            ' Toggled even for zero-height rows, matching PaintHorizontalLines.
            m_rowIsAlternate = Not m_rowIsAlternate
        End Sub

        Private Sub PaintAllCells()
            ' Column positions restart at 0 in grid coordinates on each paint.
            m_colLeft = 0
            m_colIndex = 0

            'loop through the columns
            For Each m_col In m_grid.AllColumns
                ' Columns starting right of the clip cannot be visible, so the loop ends.
                If m_colLeft > m_drawRect.Right Then
                    Exit For
                End If

                If m_col.Visible Then
                    ' Moves the cell one pixel right of the column's left line; the step after the
                    ' rows subtracts it again.
                    m_colLeft += 1

                    'paint the cells
                    m_cellWidth = m_col.Width
                    m_rowTop = m_firstRowTop
                    m_rowIndex = m_firstRowIndex
                    ' Each column restarts the row walk from the first visible row with parity
                    ' taken from its index.
                    m_rowIsAlternate = (m_rowIndex Mod 2 = 1)

                    'loop through the rows
                    While m_rowIndex < m_rowCount And m_rowTop <= m_drawRect.Bottom
                        m_cellWidth = m_col.Width
                        ' Painted when the column's left or right edge is at or right of the
                        ' clip's left edge.
                        If m_colLeft >= m_drawRect.Left OrElse m_colLeft + m_cellWidth >= m_drawRect.Left Then
                            PaintRowCells()
                        End If

                        m_rowIndex += 1
                    End While

                    ' Net advance per visible column is width plus padding, the same as in
                    ' PaintVerticalLines.
                    m_colLeft += m_col.Width + m_grid.ColPadding - 1
                End If
                ' Incremented for hidden columns too, so it stays equal to the position in
                ' AllColumns.
                m_colIndex += 1
            Next
        End Sub
    End Class
End Namespace
