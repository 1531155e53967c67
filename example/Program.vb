' Exemple d'hôte : une fenêtre avec une grille.
Module Program

    ''' <summary>
    ''' Builds a form holding a 12 by 4 grid, with one fixed header row and one fixed column, then
    ''' runs the message loop until the form is closed.
    ''' </summary>
    Sub Main()
        Dim f As New Form
        f.Text = "LameGrid"
        f.Size = New Size(480, 320)
        Dim g As New Grid
        g.Dock = DockStyle.Fill
        f.Controls.Add(g)

        ' The counts are set first, so that the columns and cells used below exist; an index
        ' beyond RowsCount throws.
        g.ColsCount = 4
        g.RowsCount = 12
        g.FixedColsCount = 1
        g.FixedRowsCount = 1
        ' Column 2 holds numbers shown with two decimals and column 3 holds dates. The loop fills
        ' both through DirectValue, and the column format produces their text.
        g.Col(2).ValueType = ColValueType.Numeric
        g.Col(2).ValueFormat = "0.00"
        g.Col(3).ValueType = ColValueType.Date
        g.Col(3).ValueFormat = "yyyy-MM-dd"
        g.Col(1).Width = 120
        g.Col(3).Width = 90
        g(0, 1).Text = "Name"
        g(0, 2).Text = "Price"
        g(0, 3).Text = "Date"
        ' Row 0 is the header, so data rows run from 1 to 11. For r = 3, the price is 4.5 and the
        ' date is the third day of the month.
        For r As Integer = 1 To 11
            g(r, 0).Text = r.ToString
            g(r, 1).Text = "Item " & r
            g(r, 2).DirectValue = r * 1.5
            g(r, 3).DirectValue = New Date(2024, 1, r)
        Next
        g.GridLines = GridLinesType.Cell
        g.SelectionMode = SelectionModeType.Cell
        g.Editable = True
        g.ResizableCells = True

        Application.Run(f)
    End Sub

End Module
