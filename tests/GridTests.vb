' Chaque test pose une vraie grille sur une vraie fenêtre (Mono, sous Xvfb).
Public Class GridTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates one instance per test, so each test gets its own form. Dispose then releases
    ''' the form together with the grids placed on it.
    ''' </summary>
    Private ReadOnly f As New Form

    Public Sub Dispose() Implements IDisposable.Dispose
        f.Dispose()
    End Sub

    ' Grille de 4 colonnes (1 fixe) et 6 lignes (1 fixe), cellules de 50 x 20 px.
    Private Function Grille(Optional ByVal Cols As Integer = 4, Optional ByVal Rows As Integer = 6,
                            Optional ByVal FixedCols As Integer = 1, Optional ByVal FixedRows As Integer = 1) As Grid
        ' The form is shown before the grid is shaped. DoEvents then handles pending layout and
        ' paint messages, so tests start from a laid-out grid. Pixel checks below assume the first
        ' cell begins 4 px in from the control edge, with 50 px columns and 20 px rows.
        Dim g As New Grid
        f.ClientSize = New Size(320, 240)
        g.Size = New Size(300, 200)
        f.Controls.Add(g)
        f.Show()
        g.ColsCount = Cols
        g.RowsCount = Rows
        g.FixedColsCount = FixedCols
        g.FixedRowsCount = FixedRows
        Application.DoEvents()
        Return g
    End Function

    ' Appelle ce que Windows Forms appelle : ProcessDialogKey, OnKeyPress, OnMouseDown...
    Private Shared Function Appel(ByVal c As Control, ByVal Nom As String, ByVal Arg As Object) As Object
        ' The method is looked up on Control by name and invoked by reflection, which dispatches
        ' to the grid's or text box's override. If the name is wrong, GetMethod returns Nothing
        ' and Invoke fails.
        Return GetType(Control).GetMethod(Nom, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {Arg})
    End Function

    Private Shared Function Touche(ByVal g As Grid, ByVal k As Keys) As Boolean
        ' ProcessDialogKey returns True when the control consumed the key. The tests assert on
        ' this result for some keys.
        Return CBool(Appel(g, "ProcessDialogKey", k))
    End Function

    Private Shared Function Editeur(ByVal g As Grid) As TextBox
        ' Single fails unless the grid hosts exactly one TextBox, which is its cell editor.
        Return g.Controls.OfType(Of TextBox)().Single()
    End Function

    Private Shared Sub Saisie(ByVal c As Control, ByVal k As Char)
        ' Characters are fed as control codes: 13 is Enter, 27 is Escape and 9 is Tab.
        Appel(c, "OnKeyPress", New KeyPressEventArgs(k))
    End Sub

    ' Place la souris au point (x, y) de la grille.
    Private Shared Sub Souris(ByVal g As Grid, ByVal x As Integer, ByVal y As Integer)
        ' This moves the real system cursor. The tests then read GetMouseRow and GetMouseCol,
        ' which take no arguments, so the position has to be the actual cursor position. DoEvents
        ' lets the move be handled.
        Cursor.Position = g.PointToScreen(New Point(x, y))
        Application.DoEvents()
    End Sub

    Private Shared Function Rendu(ByVal g As Grid) As Bitmap
        ' Captures what the grid paints at its full size so pixel colours can be checked. Callers
        ' dispose the bitmap through Using.
        Dim b As New Bitmap(g.Width, g.Height)
        g.DrawToBitmap(b, New Rectangle(0, 0, g.Width, g.Height))
        Return b
    End Function

    Private Shared Function Barre(Of T As ScrollBar)(ByVal g As Grid) As T
        ' Single requires exactly one scroll bar of the requested kind among the grid's child
        ' controls.
        Return g.Controls.OfType(Of T)().Single()
    End Function

    <Fact>
    Public Sub ShapeBuildsFixedAndBodyCellsAndPaintsThem()
        ' x = 4 + 100 + 6 is 6 px into column 2. y = 4 + 6 falls in header row 0, which is painted
        ' SystemColors.Control. y = 4 + 40 + 3 falls in body row 2, which is white. For the bevel,
        ' y = 4 + 1 is just under the top edge and y = 4 + 19 is the last pixel row of the 20 px
        ' header.
        Dim g = Grille()
        Assert.Equal({4, 6, 1, 1}, {g.ColsCount, g.RowsCount, g.FixedColsCount, g.FixedRowsCount})
        Assert.Equal(SystemColors.Control, g(0, 2).FixedColor)
        Assert.Equal(SystemColors.Control, g(3, 0).FixedColor)
        Assert.Equal(Color.White, g(3, 2).BackColor)
        ' La cellule courante d'une grille neuve est la premiere du corps.
        Assert.Equal(New Point(1, 1), New Point(g.CurrentCol, g.CurrentRow))
        Using b = Rendu(g)
            Assert.Equal(SystemColors.Control.ToArgb, b.GetPixel(4 + 100 + 6, 4 + 6).ToArgb)
            Assert.Equal(Color.White.ToArgb, b.GetPixel(4 + 100 + 6, 4 + 40 + 3).ToArgb)
            ' Biseau : blanc en haut a gauche, gris en bas a droite.
            Assert.Equal(Color.White.ToArgb, b.GetPixel(4 + 100 + 6, 4 + 1).ToArgb)
            Assert.Equal(Color.DarkGray.ToArgb, b.GetPixel(4 + 100 + 6, 4 + 19).ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub CellsAreTypedByColumn()
        ' The texts are set before the type change. The header keeps "Prix", while the body cell
        ' "abc" is rebuilt as a number and reads back 0.0.
        Dim g = Grille()
        g(0, 2).Text = "Prix"
        g(1, 2).Text = "abc"
        g.Col(2).ValueType = ColValueType.Numeric
        g.Col(2).ValueFormat = "0.00"
        g.Col(3).ValueType = ColValueType.Date
        g.Col(3).ValueFormat = "yyyy-MM-dd"
        ' Le changement de type reconstruit le corps de la colonne, pas son entete.
        Assert.Equal("Prix", g(0, 2).Text)
        Assert.Equal(0.0, g(1, 2).DirectValue)
        g(1, 2).DirectValue = 3.5
        ' Text is produced with the column format in the current culture, so it is compared with
        ' 3.5.ToString("0.00") rather than a literal.
        Assert.Equal(3.5.ToString("0.00"), g(1, 2).Text)
        g(2, 2).Text = "7"
        Assert.Equal(7.0, g(2, 2).DirectValue)
        ' In a numeric column, text that does not parse leaves the value at 0.0. In the date
        ' column below, unparsable text is refused and the earlier text stays.
        g(3, 2).Text = "x"
        Assert.Equal(0.0, g(3, 2).DirectValue)
        g(1, 3).Text = "2024-01-31"
        Assert.Equal(New Date(2024, 1, 31), g(1, 3).DirectValue)
        Assert.Equal("2024-01-31", g(1, 3).Text)
        g(1, 3).Text = "pas une date"
        Assert.Equal("2024-01-31", g(1, 3).Text)
        ' Column 1 keeps the default type, where DirectValue returns the text itself.
        g(1, 1).Text = "texte"
        Assert.Equal("texte", g(1, 1).DirectValue)
        ' Row 6 is one past the last of six rows, so the indexer throws. Assert.Throws(Of
        ' Exception) requires exactly Exception, not a derived type.
        Assert.Throws(Of Exception)(Function() g(6, 1))
    End Sub

    <Fact>
    Public Sub ColumnWidthAndRowHeightResizeTheLayout()
        ' Four 50 px columns fit in 300 px. Widening column 2 to 200 gives 350 px, which overflows
        ' and shows the horizontal bar. Six 20 px rows fit until row 3 grows to 100.
        Dim g = Grille()
        Assert.False(Barre(Of HScrollBar)(g).Visible)
        g.Col(2).Width = 200
        Assert.True(Barre(Of HScrollBar)(g).Visible)
        Assert.False(Barre(Of VScrollBar)(g).Visible)
        g.Row(3).Height = 100
        Assert.True(Barre(Of VScrollBar)(g).Visible)
        ' La ligne 4 commence maintenant 80 px plus bas.
        Souris(g, 4 + 60, 4 + 20 * 3 + 100 + 5)
        Assert.Equal(4, g.GetMouseRow)
    End Sub

    <Fact>
    Public Sub CellStyleIsClonedUnlessShared()
        ' The red BackColor stays on (1, 1) only, so the neighbouring cell does not share its
        ' default style.
        Dim g = Grille()
        g(1, 1).BackColor = Color.Red
        Assert.Equal(Color.Red, g(1, 1).BackColor)
        Assert.Equal(Color.White, g(1, 2).BackColor)
        ' Une cellule fixe ignore BackColor ; FixedColor change son fond.
        g(0, 1).BackColor = Color.Red
        g(0, 1).FixedColor = Color.Yellow
        Assert.Equal(Color.Yellow, g(0, 1).FixedColor)
        ' A style object given to two cells stays shared: changing s after SetStyle still shows on
        ' (2, 2).
        Dim s As New Grid.CellStyle
        s.BackColor = Color.Blue
        s.Image = New Bitmap(8, 8)
        Using gr = Graphics.FromImage(s.Image)
            gr.Clear(Color.Lime)
        End Using
        s.ImageAlignment = ImageAlignmentType.Right Or ImageAlignmentType.Bottom
        g(2, 1).SetStyle(s)
        g(2, 2).SetStyle(s)
        s.BackColor = Color.Navy
        Assert.Equal(Color.Navy, g(2, 2).BackColor)
        ' Assigning a StringFormat to one cell leaves s unchanged, so s still reports Near.
        g(2, 2).StringFormat = g.CellFormatType(StringAlignment.Near, StringAlignment.Far)
        Assert.Equal(StringAlignment.Far, g(2, 2).StringFormat.LineAlignment)
        Assert.Equal(StringAlignment.Near, s.StringFormat.LineAlignment)
        Using b = Rendu(g)
            ' (1, 1) paints red. The fixed cell (0, 1) paints its yellow FixedColor, not the red
            ' BackColor set on it.
            Assert.Equal(Color.Red.ToArgb, b.GetPixel(4 + 50 + 3, 4 + 20 + 3).ToArgb)
            Assert.Equal(Color.Yellow.ToArgb, b.GetPixel(4 + 50 + 6, 4 + 6).ToArgb)
            ' Image en bas a droite de la cellule (2, 1), fond bleu marine ailleurs.
            Assert.Equal(Color.Lime.ToArgb, b.GetPixel(4 + 100 - 2, 4 + 60 - 2).ToArgb)
            Assert.Equal(Color.Navy.ToArgb, b.GetPixel(4 + 50 + 3, 4 + 40 + 3).ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub GridStyleReachesDefaultCellsAndLines()
        ' This grid is never shown and is not built through Grille. Fixed colours set before the
        ' counts reach the fixed cells created afterwards. Font, ForeColor and CellColor set after
        ' the counts reach the existing body cells.
        Dim g As New Grid
        g.FixedBackColor = Color.Orange
        g.FixedForeColor = Color.Brown
        f.Controls.Add(g)
        g.ColsCount = 3
        g.RowsCount = 3
        g.FixedColsCount = 1
        g.FixedRowsCount = 1
        g.CellColor = Color.Beige
        g.ForeColor = Color.Green
        g.Font = New Font(FontFamily.GenericSansSerif, 12)
        g.GridLines = GridLinesType.Row
        g.GridLinesColor = Color.Red
        Assert.Equal(Color.Green, g(1, 1).ForeColor)
        Assert.Equal(12, g(2, 2).Font.Size)
        Assert.Equal(Color.Brown, g(0, 1).ForeColor)
        Using b = Rendu(g)
            Assert.Equal(Color.Orange.ToArgb, b.GetPixel(4 + 6, 4 + 20 + 6).ToArgb)
            Assert.Equal(Color.Beige.ToArgb, b.GetPixel(4 + 50 + 3, 4 + 40 + 3).ToArgb)
            ' Lignes horizontales seulement, dans leur couleur.
            Assert.Equal(Color.Red.ToArgb, b.GetPixel(4 + 50 + 10, 4 + 40).ToArgb)
            Assert.Equal(Color.Beige.ToArgb, b.GetPixel(4 + 50, 4 + 40 + 10).ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub CurrentCellIsClampedAndSelectionIsPainted()
        Dim g = Grille()
        Dim Changes As New List(Of Point)
        ' The handler receives (row, col). Points are stored as (col, row) to match CurrentCol and
        ' CurrentRow.
        AddHandler g.CellRowColChange, Sub(r, c) Changes.Add(New Point(c, r))
        g.CurrentRow = 3
        g.CurrentCol = 2
        ' Each assignment raises one event. The second event comes with column 1 and row 3, before
        ' the column moves.
        Assert.Equal(2, Changes.Count)
        Assert.Equal(New Point(1, 3), Changes(1))
        ' Row 0 is fixed and column 99 is past the end, so both are clamped: the row to 1, the
        ' first body row, and the column to 3, the last.
        g.CurrentRow = 0
        g.CurrentCol = 99
        Assert.Equal(New Point(3, 1), New Point(g.CurrentCol, g.CurrentRow))
        g.CurrentRow = 99
        ' 99 is clamped to 5, the last of six rows.
        Assert.Equal(5, g.CurrentRow)
        g.SelectionMode = SelectionModeType.Row
        ' The current row is 5. y = 4 + 100 + 3 lies in row 5, and y = 4 + 80 + 3 lies in row 4
        ' just above it.
        Using b = Rendu(g)
            ' Automatique : le blanc inverse devient noir sur toute la ligne.
            Assert.Equal(Color.Black.ToArgb, b.GetPixel(4 + 50 + 3, 4 + 100 + 3).ToArgb)
            Assert.Equal(Color.White.ToArgb, b.GetPixel(4 + 50 + 3, 4 + 80 + 3).ToArgb)
        End Using
        g.SelectionMode = SelectionModeType.Cell
        g.SelectedColorMode = SelectedColorModeEnum.Manual
        g.SelectedBackColor = Color.Green
        Using b = Rendu(g)
            ' x = 4 + 150 + 3 is column 3, the current cell, painted green. Column 1 of the same
            ' row stays white because only the cell is selected.
            Assert.Equal(Color.Green.ToArgb, b.GetPixel(4 + 150 + 3, 4 + 100 + 3).ToArgb)
            Assert.Equal(Color.White.ToArgb, b.GetPixel(4 + 50 + 3, 4 + 100 + 3).ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub ShrinkingTheGridKeepsTheCurrentCellInside()
        ' The test runs with 0, 1 and 2 fixed rows and columns, so clamping is also checked when
        ' there is no fixed band.
        For Fixes = 0 To 2
            Dim g = Grille(6, 8, Fixes, Fixes)
            g.SelectionMode = SelectionModeType.Cell
            g.Editable = True
            g.CurrentCol = 5
            g.CurrentRow = 7
            ' Shrinking to 4 columns pulls column 5 back to 3, the new last column, without
            ' touching the row. Then 5 rows pull row 7 back to 4.
            g.ColsCount = 4
            Assert.Equal(New Point(3, 7), New Point(g.CurrentCol, g.CurrentRow))
            g.RowsCount = 5
            Assert.Equal(New Point(3, 4), New Point(g.CurrentCol, g.CurrentRow))
            ' F2 opens the editor on the clamped cell, and Escape closes it before the next step.
            Touche(g, Keys.F2)
            Assert.True(Editeur(g).Visible)
            Saisie(Editeur(g), ChrW(27))
            ' Une cellule encore dans la grille ne bouge pas.
            g.CurrentCol = 2
            g.CurrentRow = 3
            g.ColsCount = 3
            g.RowsCount = 4
            Assert.Equal(New Point(2, 3), New Point(g.CurrentCol, g.CurrentRow))
        Next
    End Sub

    <Fact>
    Public Sub KeysMoveTheCurrentCell()
        ' With 40 rows, PageDown and End have to scroll.
        Dim g = Grille(Rows:=40)
        g.SelectionMode = SelectionModeType.Cell
        ' Premiere touche d'une grille neuve : la cellule courante est dans le corps.
        Assert.False(Touche(g, Keys.Down))
        Assert.Equal(2, g.CurrentRow)
        Touche(g, Keys.Up)
        Touche(g, Keys.Right)
        Assert.Equal(New Point(2, 1), New Point(g.CurrentCol, g.CurrentRow))
        ' End goes to column 3, the last. PageDown ends on row 39, the last, moving the vertical
        ' bar off 0.
        Touche(g, Keys.End)
        Touche(g, Keys.PageDown)
        Assert.Equal(New Point(3, 39), New Point(g.CurrentCol, g.CurrentRow))
        Assert.True(Barre(Of VScrollBar)(g).Value > 0)
        ' Home, PageUp and Left stop at (1, 1) because row 0 and column 0 are fixed. The bar
        ' returns to 0.
        Touche(g, Keys.Home)
        Touche(g, Keys.PageUp)
        Touche(g, Keys.Left)
        Assert.Equal(New Point(1, 1), New Point(g.CurrentCol, g.CurrentRow))
        Assert.Equal(0, Barre(Of VScrollBar)(g).Value)
        ' Tab passe a la cellule suivante, puis a la ligne suivante.
        g.CurrentCol = 3
        ' From column 3, the last, Tab wraps to column 1 of the next row.
        Assert.True(Touche(g, Keys.Tab))
        Assert.Equal(New Point(1, 2), New Point(g.CurrentCol, g.CurrentRow))
        ' Enter moves down one row, from 2 to 3.
        Touche(g, Keys.Enter)
        Assert.Equal(3, g.CurrentRow)
        ' Sans mode de selection, le clavier ne deplace rien.
        g.SelectionMode = SelectionModeType.None
        Touche(g, Keys.Down)
        Assert.Equal(3, g.CurrentRow)
    End Sub

    <Fact>
    Public Sub EditorCommitsCancelsAndGivesTheKeysBack()
        Dim g = Grille()
        g.SelectionMode = SelectionModeType.Cell
        Dim Modifs As New List(Of Point)
        AddHandler g.CellChanged, Sub(r, c) Modifs.Add(New Point(c, r))
        ' The editor exists before any editing, so the same TextBox instance is checked
        ' throughout.
        Dim e = Editeur(g)
        ' Non editable : F2 n'ouvre rien.
        Touche(g, Keys.F2)
        Assert.False(e.Visible)
        g.Editable = True
        g(1, 1).Text = "avant"
        Touche(g, Keys.F2)
        Assert.True(e.Visible)
        Assert.Equal("avant", e.Text)
        e.Text = "apres"
        ' Enter commits: the editor hides, the cell takes the text, one CellChanged is raised, and
        ' the current row moves from 1 to 2.
        Saisie(e, ChrW(13))
        Assert.False(e.Visible)
        Assert.Equal("apres", g(1, 1).Text)
        Assert.Equal({New Point(1, 1)}, Modifs)
        Assert.Equal(2, g.CurrentRow)
        ' Le focus revient a la grille, pas a l'editeur caché.
        Assert.False(e.Focused)
        ' Un caractere tapé ouvre l'editeur avec lui ; Echap annule.
        g(2, 1).Text = "garde"
        ' The current cell is now row 2, column 1, so the typed character starts editing that
        ' cell.
        Saisie(g, "z"c)
        Assert.Equal("z", e.Text)
        ' Sous .NET, cacher l'editeur qui a le focus lui fait perdre le focus aussitot.
        Dim Cache As EventHandler = Sub() If Not e.Visible Then Appel(e, "OnLostFocus", EventArgs.Empty)
        AddHandler e.VisibleChanged, Cache
        Saisie(e, ChrW(27))
        RemoveHandler e.VisibleChanged, Cache
        Assert.Equal("garde", g(2, 1).Text)
        ' Tab valide et passe a la cellule suivante.
        Touche(g, Keys.Back)
        e.Text = "t"
        Saisie(e, ChrW(9))
        Assert.Equal("t", g(2, 1).Text)
        Assert.Equal(2, g.CurrentCol)
        ' Suppr ouvre l'editeur vide ; la perte du focus valide.
        g(2, 2).Text = "plein"
        ' The current cell is now row 2, column 2. Delete opens an empty editor, and the simulated
        ' focus loss commits it. That is the third CellChanged, since the Escape cancel raised
        ' none.
        Touche(g, Keys.Delete)
        Assert.Equal("", e.Text)
        Appel(e, "OnLostFocus", EventArgs.Empty)
        Assert.Equal("", g(2, 2).Text)
        Assert.Equal(3, Modifs.Count)
    End Sub

    <Fact>
    Public Sub ClipboardCopiesCutsAndPastes()
        ' This test uses the real system clipboard.
        Dim g = Grille()
        g.SelectionMode = SelectionModeType.Cell
        g(1, 1).Text = "copie"
        ' Ctrl+C copies the text of the current cell, row 1, column 1.
        Touche(g, Keys.Control Or Keys.C)
        Assert.Equal("copie", Clipboard.GetText())
        g.CurrentRow = 2
        ' Non editable : Ctrl+V ne colle rien.
        Touche(g, Keys.Control Or Keys.V)
        Assert.False(Editeur(g).Visible)
        g.Editable = True
        ' Once the grid is editable, Ctrl+V opens the editor and Enter commits the clipboard text
        ' into row 2, column 1.
        Touche(g, Keys.Control Or Keys.V)
        Saisie(Editeur(g), ChrW(13))
        Assert.Equal("copie", g(2, 1).Text)
        g.CurrentRow = 1
        g(1, 1).Text = "coupe"
        ' Ctrl+X puts the text on the clipboard, and committing the editor leaves the cell empty.
        Touche(g, Keys.Control Or Keys.X)
        Saisie(Editeur(g), ChrW(13))
        Assert.Equal("", g(1, 1).Text)
        Assert.Equal("coupe", Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub MouseClicksAndDoubleClicksReportTheCell()
        Dim g = Grille()
        Dim Clics As New List(Of String)
        AddHandler g.CellClick, Sub(r, c, h) Clics.Add("clic " & r & " " & c & " " & h.ToString)
        AddHandler g.CellDoubleClick, Sub(r, c, h) Clics.Add("double " & r & " " & c & " " & h.ToString)
        ' x = 4 + 125 falls in column 2 (104 to 154) and y = 4 + 70 falls in row 3 (64 to 84).
        Souris(g, 4 + 125, 4 + 70)
        Assert.Equal(3, g.GetMouseRow)
        Assert.Equal(2, g.GetMouseCol)
        ' The event arguments carry (0, 0), so the reported cell comes from the position set by
        ' Souris, not from those arguments.
        Appel(g, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Appel(g, "OnDoubleClick", EventArgs.Empty)
        Assert.Equal(New Point(2, 3), New Point(g.CurrentCol, g.CurrentRow))
        ' Un clic sur une entete ne deplace pas la cellule courante.
        Souris(g, 4 + 25, 4 + 10)
        Appel(g, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Appel(g, "OnDoubleClick", EventArgs.Empty)
        Assert.Equal(New Point(2, 3), New Point(g.CurrentCol, g.CurrentRow))
        ' (290, 190) lies past the four 50 px columns and six 20 px rows, so no row is found and
        ' the result is -1.
        Souris(g, 290, 190)
        Assert.Equal(-1, g.GetMouseRow)
        Assert.Equal({"clic 3 2 NotHeader", "double 3 2 NotHeader", "clic 0 0 BothHeader", "double 0 0 BothHeader"}, Clics)
    End Sub

    <Fact>
    Public Sub DraggingABorderResizes()
        Dim g = Grille()
        ' Moves the real cursor, then sends a move event with the given button state. Each call is
        ' one step of a drag.
        Dim Bouge = Sub(x As Integer, y As Integer, b As MouseButtons)
                        Souris(g, x, y)
                        Appel(g, "OnMouseMove", New MouseEventArgs(b, 0, x, y, 0))
                    End Sub
        ' Sans ResizableCells, rien ne bouge.
        Bouge(4 + 100, 4 + 10, MouseButtons.Left)
        Bouge(4 + 130, 4 + 10, MouseButtons.Left)
        Assert.Equal(50, g.Col(1).Width)
        g.ResizableCells = True
        ' x = 4 + 100 is the border between columns 1 and 2. Hovering there with no button shows
        ' the resize cursor.
        Bouge(4 + 100, 4 + 10, MouseButtons.None)
        Assert.Equal(Cursors.SizeWE, g.Cursor)
        ' The press is at the border, the drag goes 30 px right, and the release comes at 20 px.
        ' The width ends at 50 + 20 = 70, so the final position counts, not the farthest one.
        Bouge(4 + 100, 4 + 10, MouseButtons.Left)
        Bouge(4 + 130, 4 + 10, MouseButtons.Left)
        Bouge(4 + 120, 4 + 10, MouseButtons.None)
        Assert.Equal(70, g.Col(1).Width)
        ' The drag starts at y = 4 + 40, the bottom of row 1, and goes 30 px up. 20 - 30 would be
        ' negative, and the height ends at 4.
        Bouge(4 + 25, 4 + 40, MouseButtons.Left)
        Bouge(4 + 25, 4 + 10, MouseButtons.None)
        Assert.Equal(4, g.Row(1).Height)
    End Sub

    <Fact>
    Public Sub ScrollBarsFollowSettingsContentAndWheel()
        ' Thirty 20 px rows exceed the 200 px height, so only the vertical bar shows.
        Dim g = Grille(Rows:=30)
        Dim v = Barre(Of VScrollBar)(g)
        Assert.True(v.Visible)
        Assert.False(Barre(Of HScrollBar)(g).Visible)
        ' A delta of -120, one wheel notch down, moves the bar by 1. +120 moves it back.
        Appel(g, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 0, 0, -120))
        Assert.Equal(1, v.Value)
        Appel(g, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 0, 0, 120))
        Assert.Equal(0, v.Value)
        ' La cellule courante reste visible.
        g.CurrentRow = 25
        Assert.True(v.Value > 0)
        g.CurrentRow = 2
        Assert.Equal(1, v.Value)
        ' With only HScrollbar allowed, the vertical bar hides even though the rows still
        ' overflow.
        g.ShowScrollBar = ScrollBarType.HScrollbar
        Assert.False(v.Visible)
        g.ShowScrollBar = ScrollBarType.Both
        ' With Both allowed again, widening column 3 to 300 brings back the horizontal bar.
        g.Col(3).Width = 300
        Assert.True(Barre(Of HScrollBar)(g).Visible)
    End Sub

    <Fact>
    Public Sub SortOrdersEveryBodyRowAndKeepsFixedRows()
        ' Every key below is built from the same number per row, so each sort on columns 1 to 3
        ' gives this order or its reverse.
        Dim Croissant = {"v1", "v2", "v3", "v5", "v7", "v9"}
        For Fixes As Integer = 0 To 2
            ' The row count grows with the fixed rows, so there are always six body rows starting
            ' at index Fixes.
            Dim g = Grille(Cols:=5, Rows:=6 + Fixes, FixedRows:=Fixes)
            g.Col(2).ValueType = ColValueType.Numeric
            g.Col(3).ValueType = ColValueType.Date
            If Fixes > 0 Then g(0, 1).Text = "entete"
            Dim Valeurs = {5, 3, 9, 1, 7, 2}
            For i As Integer = 0 To 5
                g(Fixes + i, 1).Text = "v" & Valeurs(i)
                g(Fixes + i, 2).DirectValue = CDbl(Valeurs(i))
                g(Fixes + i, 3).DirectValue = New Date(2020, Valeurs(i), 1)
                g(Fixes + i, 4).Text = (Valeurs(i) * 10).ToString
            Next
            Dim Premiere = Fixes
            ' Reads column c of the six body rows, skipping the fixed rows.
            Dim Colonne = Function(c As Integer) Enumerable.Range(Premiere, 6).Select(Function(r) g(r, c).Text).ToArray
            g.SortCol(2)
            Assert.Equal(Croissant, Colonne(1))
            g.SortCol(3, Desc:=True)
            Assert.Equal(Croissant.Reverse, Colonne(1))
            ' Column 1 holds single-digit "v" texts, so text order matches the numbers.
            g.SortCol(1)
            Assert.Equal(Croissant, Colonne(1))
            ' Sorting on column 2 descending and then on column 3 ascending gives the ascending
            ' order, so only the last sort decides.
            g.SortCol(2, Desc:=True)
            g.SortCol(3)
            Assert.Equal(Croissant, Colonne(1))
            g.SortCol(1, Desc:=True)
            Assert.Equal(Croissant.Reverse, Colonne(1))
            ' En texte, "90" < "10" ne tient pas ; en nombres, 20 < 90.
            g.SortCol(4, Numeric:=True)
            Assert.Equal({"10", "20", "30", "50", "70", "90"}, Colonne(4))
            g.SortCol(4, Desc:=True, Numeric:=True)
            Assert.Equal({"90", "70", "50", "30", "20", "10"}, Colonne(4))
            ' The header text in a fixed row never moves with the body.
            If Fixes > 0 Then Assert.Equal("entete", g(0, 1).Text)
            ' Removes this pass's grid so the next pass works with a form holding only its own
            ' grid.
            f.Controls.Clear()
        Next
    End Sub

    <Fact>
    Public Sub RowsAreAddedInsertedRemovedAndCleared()
        Dim g = Grille()
        g.Col(2).ValueType = ColValueType.Numeric
        g(1, 1).Text = "un"
        g(2, 1).Text = "deux"
        ' AddRow with no argument raises the count from 6 to 7, and the new row 6 takes "fin".
        g.AddRow()
        Assert.Equal(7, g.RowsCount)
        g(6, 1).Text = "fin"
        ' AddRow(2) inserts at row 2: "deux" moves to 3, the new cell's text is Nothing rather
        ' than "", and "fin" moves from 6 to 7.
        g.AddRow(2)
        Assert.Equal({"un", Nothing, "deux"}, {g(1, 1).Text, g(2, 1).Text, g(3, 1).Text})
        Assert.Equal("fin", g(7, 1).Text)
        ' The two removals bring the count back to 6, with "deux" back at row 2.
        g.RemoveRow(2)
        g.RemoveRow()
        Assert.Equal(6, g.RowsCount)
        Assert.Equal("deux", g(2, 1).Text)
        g(1, 2).DirectValue = 4.0
        g(1, 1).BackColor = Color.Red
        ' ClearTextOnly empties the text, so the numeric cell shows "0", but keeps the red style.
        ' A full ClearRow also restores white.
        g.ClearRow(1, ClearTextOnly:=True)
        Assert.Equal({"", "0"}, {g(1, 1).Text, g(1, 2).Text})
        Assert.Equal(Color.Red, g(1, 1).BackColor)
        g.ClearRow(1)
        Assert.Equal(Color.White, g(1, 1).BackColor)
    End Sub

    <Fact>
    Public Sub AutoRedrawHoldsPaintingUntilRedraw()
        Dim g = Grille()
        Dim Peint As Integer
        AddHandler g.Paint, Sub(s, e) Peint += 1
        ' Handles paints queued by Grille before counting starts.
        Application.DoEvents()
        Peint = 0
        ' With AutoRedraw off, changes to the grid and its cells paint nothing. Redraw paints
        ' once, and turning AutoRedraw back on paints once more.
        g.AutoRedraw = False
        g.GridLines = GridLinesType.Cell
        g(1, 1).ForeColor = Color.Red
        Application.DoEvents()
        Assert.Equal(0, Peint)
        g.Redraw()
        Application.DoEvents()
        Assert.Equal(1, Peint)
        g.AutoRedraw = True
        Application.DoEvents()
        Assert.Equal(2, Peint)
    End Sub

    ' Site de concepteur : seul DesignMode compte pour la grille.
    Private Class Concepteur
        Implements ISite
        Public ReadOnly Property Component As IComponent Implements ISite.Component
        Public ReadOnly Property Container As IContainer Implements ISite.Container
        ''' <summary>
        ''' Component.DesignMode reads this value from the site, and it is fixed at True.
        ''' </summary>
        Public ReadOnly Property DesignMode As Boolean = True Implements ISite.DesignMode
        Public Property Name As String Implements ISite.Name
        ''' <summary>
        ''' No services are offered to the grid.
        ''' </summary>
        Public Function GetService(ByVal t As Type) As Object Implements IServiceProvider.GetService
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub DesignModeShowsPlaceholderRowsAndToolboxBitmap()
        ' This grid is never placed on a form.
        Dim g As New Grid
        ' The site is assigned before shaping, so the counts are applied in design mode.
        g.Site = New Concepteur
        g.ColsCount = 3
        g.RowsCount = 4
        g.FixedRowsCount = 1
        ' In design mode, cells (1, 1) and (3, 2) are the same object, while fixed cells keep
        ' SystemColors.Control.
        Assert.Same(g(1, 1), g(3, 2))
        Assert.Equal(SystemColors.Control, g(0, 1).FixedColor)
        ' The attribute built from the Grid type has to yield an image for that type.
        Assert.NotNull(New ToolboxBitmapAttribute(GetType(Grid)).GetImage(GetType(Grid)))
    End Sub

End Class
