' A WinForms user control that draws a scrollable grid of typed cells. It keeps a column list and
' a list of rows, and each row's cell objects paint themselves and hold a String, Double or Date
' value. Structure setters rebuild every row through InitGrid and NewRow. Cell, column and row
' setters ask for a repaint through pRedraw or RedimRedraw, and the Shunt flag or AutoRedraw can
' silence those requests. Painting records the last visible row and column in mPosMax, which
' ActiveCellScroll reads to bring the current cell into view. DetectClick and DetectResize turn
' mouse positions into cell indexes, and a hidden text box, placed over the current cell during
' paint, handles editing and commits through AffecteSaisie.
Imports System.ComponentModel

''' <summary>Grille de saisie et d'affichage de données</summary>
''' <remarks>
'''   L'utilisation attendue de la grille est donc de remplir la première ligne (ligne d'entête)
'''   puis de remplir votre grille en initialisant la propriété "Row".
'''   Enfin, pour l'affichage, il faut mettre les propriétés ColCount (nombre de colonnes)
'''   et RowCount (nombre de lignes) afin que la grille soit automatiquement remplie avec 
'''   les informations par défaut (bordures...).
''' </remarks>
<ToolboxBitmapAttribute(GetType(Grid))> _
Public Class Grid
    Inherits System.Windows.Forms.UserControl

#Region "Données et variables"
    ''' <summary>
    ''' Outer margin in pixels. Every cell is drawn shifted by it, and DetectClick and DetectResize
    ''' subtract it from mouse positions, so all three must use the same value.
    ''' </summary>
    Private Const Border As Integer = 4                            'Marge exterieure
    Private mColsList As ColListType                               'Liste des colonnes
    Private mRowsList As ArrayList                                 'Liste des lignes
    ''' <summary>
    ''' mColsCount and mRowsCount hold the last index, not a count: -1 means empty, and the public
    ''' ColsCount and RowsCount add 1. The fixed counts follow the same rule, so a fixed row exists
    ''' only when mFixedRowsCount is 0 or more.
    ''' </summary>
    Private mColsCount As Integer                                  'Nombre de colonnes
    Private mRowsCount As Integer                                  'Nombre de lignes
    Private mFixedColsCount As Integer                             'Nombre de colonnes fixes
    Private mFixedRowsCount As Integer                             'Nombre de lignes fixes
    Private mDefaultStyle As CellStyle                             'Defini la couleur par défaut de la grille
    ''' <summary>
    ''' Shared by every non-fixed cell of the rows that NewFakeRow builds for the designer.
    ''' </summary>
    Private mDefaultCell As CellString                             'Cellule Par defaut
    Private mAutoRedraw As Boolean                                 'Vrai si mise a jour de l'affichage dinamique
    ''' <summary>
    ''' Set while painting, rebuilding, sorting or changing a column type, so that pRedraw and
    ''' RedimRedraw, reached through property setters on the way, do not queue more repaints.
    ''' </summary>
    Private Shunt As Boolean                                       'Shunte la mise a jour en cours d'initialisation
    ''' <summary>
    ''' X is the current column index and Y the current row index.
    ''' </summary>
    Private mCurrentPos As Point                                   'Pointeur de la cellule courante
    Private mSelectionMode As SelectionModeType                    'Mode de Selection
    Private mGridLines As GridLinesType                            'Affichage des lignes de grille
    Friend mGridLinesColor As Color                                'Couleur des lignes de grille
    Private mShowScrollBar As ScrollBarType                        'Affichage des ascenceurs
    Private mEditable As Boolean                                   'Saisie autorisée dans les cellules
    Friend mSelectedColorMode As SelectedColorModeEnum             'Mode d'affichage des cellules selectionnées
    Friend mSelectedForeColor As Color                             'Couleur du texte des cellules selectionnées
    Friend mSelectedBackColor As Color                             'Couleur du fond des cellules selectionnées
    Friend mFixedForeColor As Color                                'Couleur du texte des cellules fixes
    Friend mFixedBackColor As Color                                'Couleur du fond des cellules fixes
    Private mResizableCells As Boolean                             'Redimenssionable par Drag&Drop
    ''' <summary>
    ''' Filled when a resize drag starts. Index is the column or row, and Pos is the mouse screen
    ''' coordinate minus its size at that moment, so during the drag the new size is the mouse
    ''' coordinate minus Pos.
    ''' </summary>
    Private mRef As New ResizeInfo                                 'Variable contenant la position du curseur
    Private Class ResizeInfo                                       'Lors du redimensionement
        Public Index, Pos As Integer
    End Class
#End Region

#Region "Variables Pseudo-Statiques"
    ''' <summary>
    ''' Written by the paint handler with the last column and row it drew, and read by
    ''' ActiveCellScroll to tell whether the current cell lies past the visible area.
    ''' </summary>
    Private mPosMax As New Point                                   'Pointeur de la derniere colonne.ligne Affichée
#End Region

#Region "Types"

    ''' <summary>
    ''' Wraps an ArrayList of ColType and stamps each column with its position.
    ''' </summary>
    Private Class ColListType

        Private mColsList As New ArrayList()

        Friend Sub Clear()
            mColsList.Clear()
        End Sub

        Friend Sub Add(ByVal c As ColType)
            ' Order is set to the index the column is about to take, so ColType.ValueType can pass
            ' it to ChangeColType; after Clear, numbering restarts at 0.
            c.Order = mColsList.Count
            mColsList.Add(c)
        End Sub

        Default Friend ReadOnly Property Col(ByVal ColIndex As Integer) As ColType
            Get
                Return CType(mColsList(ColIndex), ColType)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Column settings: a Width change re-dimensions the scroll bars, a ValueType change rebuilds
    ''' the column's cells, and a ValueFormat change only repaints.
    ''' </summary>
    Public Class ColType
        Private mWidth As Integer
        Private mValueType As ColValueType = ColValueType.String
        ''' <summary>
        ''' One SharedString per column, handed by reference to every data cell of the column by
        ''' NewRow and ChangeColType, so setting ValueFormat reformats the whole column at once.
        ''' </summary>
        Friend mValueFormat As New SharedString
        Friend Order As Integer
        Private myGrid As Grid

        Friend Sub New(ByVal ColWidth As Integer, ByVal Parent As Grid)
            mWidth = ColWidth
            myGrid = Parent
        End Sub

        Public Property Width() As Integer
            Get
                Return mWidth
            End Get
            Set(ByVal Value As Integer)
                mWidth = Value
                ' Widths feed both scroll-bar sizing and hit testing, so the bars are recomputed
                ' along with the repaint.
                myGrid.RedimRedraw()
            End Set
        End Property

        Public Property ValueType() As ColValueType
            Get
                Return mValueType
            End Get
            Set(ByVal Value As ColValueType)
                mValueType = Value
                ' Replaces every cell of this column below the fixed rows with a new cell of the
                ' new type, so the values already stored in that column are lost.
                myGrid.ChangeColType(Order)
            End Set
        End Property

        Public Property ValueFormat() As String
            Get
                Return mValueFormat.Format
            End Get
            Set(ByVal Value As String)
                mValueFormat.Format = Value
                ' The SharedString is changed in place, so every cell that points at it formats
                ' differently at once and only a repaint is needed.
                myGrid.pRedraw()
            End Set
        End Property

    End Class

    ''' <summary>
    ''' A row owns one cell per column plus its height. Its nested comparers order rows for SortCol
    ''' by the cell at a single column index.
    ''' </summary>
    Public Class RowType
        Private mHeight As Integer
        Private mCells() As CellType
        Private myGrid As Grid

        Friend Class RowCompareAsc
            Implements IComparer

            Private mCol As Integer = 0

            Public Sub New(ByVal Col As Integer)
                mCol = Col
            End Sub

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                ' String.Compare is culture-sensitive and orders Nothing before any string.
                Return [String].Compare(CType(x, RowType)(mCol).Text, CType(y, RowType)(mCol).Text)
            End Function

        End Class
        Friend Class RowCompareDesc
            Implements IComparer

            Private mCol As Integer = 0

            Public Sub New(ByVal Col As Integer)
                mCol = Col
            End Sub

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                ' The arguments are swapped against RowCompareAsc to give descending order.
                Return [String].Compare(CType(y, RowType)(mCol).Text, CType(x, RowType)(mCol).Text)
            End Function

        End Class

        Friend Class RowCompareStrNumAsc
            Implements IComparer

            Private mCol As Integer = 0

            Public Sub New(ByVal Col As Integer)
                mCol = Col
            End Sub

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Return Convertion(CType(x, RowType)(mCol).Text).CompareTo(Convertion(CType(y, RowType)(mCol).Text))
            End Function

            Private Function Convertion(ByVal v As String) As Double
                Try
                    If v Is Nothing Then Return -2.8339517666313933E+78
                    Return Convert.ToDouble(v)
                Catch ex As Exception
                    Return -2.83395176662169E+78
                End Try
            End Function
        End Class

        Friend Class RowCompareStrNumDesc
            Implements IComparer

            Private mCol As Integer = 0

            Public Sub New(ByVal Col As Integer)
                mCol = Col
            End Sub

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Return Convertion(CType(y, RowType)(mCol).Text).CompareTo(Convertion(CType(x, RowType)(mCol).Text))
            End Function

            ''' <summary>
            ''' Mirror of the ascending version with large positive values; combined with the
            ''' swapped comparison in Compare, Nothing and unparsable text again come first.
            ''' </summary>
            Private Function Convertion(ByVal v As String) As Double
                Try
                    If v Is Nothing Then Return 2.8339517666313933E+78
                    Return Convert.ToDouble(v)
                Catch ex As Exception
                    Return 2.83395176662169E+78
                End Try
            End Function

        End Class
        Friend Class RowCompareNumericAsc
            Implements IComparer

            Private mCol As Integer = 0

            Public Sub New(ByVal Col As Integer)
                mCol = Col
            End Sub

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                ' DirectValue of a CellNum is a boxed Double, so the cast unboxes it; these
                ' comparers only suit columns holding that cell type.
                Return CType(CType(x, RowType)(mCol).DirectValue, Double).CompareTo(CType(CType(y, RowType)(mCol).DirectValue, Double))
            End Function

        End Class
        Friend Class RowCompareNumericDesc
            Implements IComparer

            Private mCol As Integer = 0

            Public Sub New(ByVal Col As Integer)
                mCol = Col
            End Sub

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Return CType(CType(y, RowType)(mCol).DirectValue, Double).CompareTo(CType(CType(x, RowType)(mCol).DirectValue, Double))
            End Function

        End Class

        Friend Class RowCompareDateAsc
            Implements IComparer

            Private mCol As Integer = 0

            Public Sub New(ByVal Col As Integer)
                mCol = Col
            End Sub

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                ' Relies on DirectValue being a boxed Date, as CellDate returns.
                Return Date.Compare(CType(CType(x, RowType)(mCol).DirectValue, Date), CType(CType(y, RowType)(mCol).DirectValue, Date))
            End Function

        End Class
        Friend Class RowCompareDateDesc
            Implements IComparer

            Private mCol As Integer = 0

            Public Sub New(ByVal Col As Integer)
                mCol = Col
            End Sub

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Return Date.Compare(CType(CType(y, RowType)(mCol).DirectValue, Date), CType(CType(x, RowType)(mCol).DirectValue, Date))
            End Function

        End Class

        ''' <summary>
        ''' nbCols is the last column index, so the array holds nbCols + 1 cells; for example,
        ''' mColsCount 4 gives 5 cells, one per column.
        ''' </summary>
        Friend Sub New(ByVal SetHeight As Integer, ByVal nbCols As Integer, ByVal Parent As Grid)
            mHeight = SetHeight
            ReDim mCells(0 To nbCols)
            myGrid = Parent
        End Sub

        Public Property Height() As Integer
            Get
                Return mHeight
            End Get
            Set(ByVal Value As Integer)
                mHeight = Value
                ' A height change resizes the vertical scroll bar through RedimRedraw.
                myGrid.RedimRedraw()
            End Set
        End Property

        Default Friend ReadOnly Property Cell(ByVal Col As Integer) As CellType
            Get
                ' An index outside the array falls through, and the property returns Nothing.
                If Col >= 0 And Col < mCells.Length Then
                    Return mCells(Col)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Stores the cell and points its format at VFormat, which may be a column's shared format
        ''' object.
        ''' </summary>
        Friend Function NewCell(ByVal Col As Integer, ByVal Cel As CellType, ByVal VFormat As SharedString) As Boolean
            mCells(Col) = Cel
            mCells(Col).ValueFormat = VFormat
        End Function

    End Class

    ''' <summary>
    ''' Base of all cells. It holds a style that may be shared with other cells, and subclasses
    ''' supply the stored value, its text and the text that is painted.
    ''' </summary>
    Public MustInherit Class CellType

        Friend mSharedStyle As CellStyle
        Friend ValueFormat As SharedString
        Friend myGrid As Grid

        Public MustOverride Property Text() As String
        Public MustOverride Property DirectValue() As Object

        ''' <summary>
        ''' Shares S by reference, so later edits to S made through other code also show in this
        ''' cell.
        ''' </summary>
        Public Sub SetStyle(ByRef S As CellStyle)
            mSharedStyle = S
            myGrid.pRedraw()
        End Sub

        Friend Sub New(ByVal Style As CellStyle, ByVal Parent As Grid)
            mSharedStyle = Style
            ' StringFormat resolves through the property getter to the style's own object, so the
            ' centring is written into Style itself and reaches every cell sharing it.
            StringFormat.Alignment = StringAlignment.Center
            StringFormat.LineAlignment = StringAlignment.Center
            myGrid = Parent
        End Sub

        Public Property Font() As Font
            Get
                Return mSharedStyle.Font
            End Get
            Set(ByVal Value As Font)
                ' Copy-on-write: the shared style is cloned before the change so other cells using
                ' it keep their look; ForeColor, BackColor and StringFormat below work the same
                ' way.
                mSharedStyle = mSharedStyle.Clone()
                mSharedStyle.Font = Value
                myGrid.pRedraw()
            End Set
        End Property

        Public Property ForeColor() As Color
            Get
                Return mSharedStyle.ForeColor
            End Get
            Set(ByVal Value As Color)
                mSharedStyle = mSharedStyle.Clone()
                mSharedStyle.ForeColor = Value
                myGrid.pRedraw()
            End Set
        End Property

        Public Overridable Property BackColor() As Color
            Get
                Return mSharedStyle.BackColor
            End Get
            Set(ByVal Value As Color)
                mSharedStyle = mSharedStyle.Clone()
                mSharedStyle.BackColor = Value
                myGrid.pRedraw()
            End Set
        End Property

        Public Overridable Property FixedColor() As Color
            Get
            End Get
            Set(ByVal Value As Color)
            End Set
        End Property

        Public Property StringFormat() As StringFormat
            Get
                Return mSharedStyle.StringFormat
            End Get
            Set(ByVal Value As StringFormat)
                mSharedStyle = mSharedStyle.Clone()
                mSharedStyle.StringFormat = Value
                myGrid.pRedraw()
            End Set
        End Property

        ''' <summary>
        ''' Text painted by the base Paint. The base returns an empty string, and each data cell
        ''' overrides it.
        ''' </summary>
        Friend Overridable ReadOnly Property mText() As String
            Get
                Return ""
            End Get
        End Property


        ''' <summary>
        ''' Params 1 paints the cell as selected; any other value paints it normally.
        ''' </summary>
        Friend Overridable Sub Paint(ByVal g As Graphics, ByVal Pos As Point, ByVal Delta As Point, Optional ByVal Params As Integer = 0)
            Dim f As New SolidBrush(mSharedStyle.ForeColor)
            Dim b As New SolidBrush(mSharedStyle.BackColor)

            If Params = 1 Then
                If myGrid.mSelectedColorMode = SelectedColorModeEnum.Automatic Then
                    ' Automatic mode inverts each colour's RGB bits and forces full alpha: white
                    ' FFFFFFFF becomes 00000000, and Or FF000000 then gives opaque black.
                    f.Color = Color.FromArgb(Not f.Color.ToArgb Or &HFF000000)
                    b.Color = Color.FromArgb(Not b.Color.ToArgb Or &HFF000000)
                Else
                    f.Color = myGrid.mSelectedForeColor
                    b.Color = myGrid.mSelectedBackColor
                End If
            End If

            ' This shifts past the outer margin, which DetectClick and DetectResize subtract from
            ' mouse positions.
            Pos.Offset(Border, Border)
            '' Dessine La couleur // de fond
            Dim p As Pen
            Dim r As New Rectangle(Pos.X, Pos.Y, Delta.X, Delta.Y)
            g.FillRectangle(b, r)
            '' Affiche le Texte
            If Delta.X > 4 And Delta.Y > 4 Then
                ' Text and image are drawn only when both sides exceed 4 pixels, the smallest size
                ' a resize drag allows.
                g.DrawString(mText, mSharedStyle.Font, f, r, mSharedStyle.StringFormat)
                '' Affiche l'image
                If Not mSharedStyle.Image Is Nothing Then DrawImage(Pos, Delta, g)
            End If
            ' Grid lines cover only the top and left edges; the neighbouring cell's lines or the
            ' black right and bottom edges close the box.
            p = New Pen(myGrid.mGridLinesColor)
            '' Lignes De grille
            If (myGrid.GridLines And GridLinesType.Row) > 0 Then g.DrawLine(p, Pos.X, Pos.Y, Pos.X + Delta.X, Pos.Y)
            If (myGrid.GridLines And GridLinesType.Col) > 0 Then g.DrawLine(p, Pos.X, Pos.Y, Pos.X, Pos.Y + Delta.Y)

            p.Color = Color.Black
            '' Bordure Noires pour rien
            g.DrawLine(p, Pos.X + Delta.X, Pos.Y, Pos.X + Delta.X, Pos.Y + Delta.Y)
            g.DrawLine(p, Pos.X + Delta.X, Pos.Y + Delta.Y, Pos.X, Pos.Y + Delta.Y)

            p.Dispose()

            f.Dispose()
            b.Dispose()
        End Sub

        ''' <summary>
        ''' Left wins over Right, and Top over Bottom, when both flags are set; with neither flag
        ''' the image is centred. With a 50-pixel cell and a 16-pixel image, X = Pos.X + (50 − 16) \
        ''' 2 = Pos.X + 17.
        ''' </summary>
        Friend Overridable Sub DrawImage(ByVal Pos As Point, ByVal Delta As Point, ByVal G As Graphics)
            Dim imagePos As New Point
            With Me.mSharedStyle
                Dim AI As Integer = .ImageAlignment
                If (AI And ImageAlignmentType.Left) > 0 Then
                    imagePos.X = Pos.X
                ElseIf (AI And ImageAlignmentType.Right) > 0 Then
                    imagePos.X = Pos.X + Delta.X - .Image.Width
                Else
                    imagePos.X = Pos.X + (Delta.X - .Image.Width) \ 2
                End If
                If (AI And ImageAlignmentType.Top) > 0 Then
                    imagePos.Y = Pos.Y
                ElseIf (AI And ImageAlignmentType.Bottom) > 0 Then
                    imagePos.Y = Pos.Y + Delta.Y - .Image.Height
                Else
                    imagePos.Y = Pos.Y + (Delta.Y - .Image.Height) \ 2
                End If
                G.DrawImage(.Image, imagePos)
            End With
        End Sub
    End Class

    ''' <summary>
    ''' Header cell that holds text only and draws a raised frame.
    ''' </summary>
    Friend Class CellFixed
        Inherits CellType

        Private fText As String

        Friend Sub New(ByVal Style As CellStyle, ByVal Parent As Grid)
            MyBase.New(Style, Parent)
            '' Palete de couleur des cellules fixes
            mSharedStyle = mSharedStyle.Clone()
            ' The style was cloned first so the grid's default style keeps its colours. The fixed
            ' colours are copied now, so later changes to FixedForeColor or FixedBackColor only
            ' reach cells created afterwards.
            mSharedStyle.ForeColor = myGrid.mFixedForeColor
            mSharedStyle.BackColor = myGrid.mFixedBackColor
        End Sub

        Public Overrides Property DirectValue() As Object
            Get
                Return fText
            End Get
            Set(ByVal Value As Object)
                fText = CType(Value, String)
            End Set
        End Property

        Public Overrides Property BackColor() As Color
            Get
            End Get
            Set(ByVal Value As Color)
            End Set
        End Property

        ''' <summary>
        ''' On a fixed cell this property sets the background, cloning the style first as the base
        ''' setters do.
        ''' </summary>
        Public Overrides Property FixedColor() As Color
            Get
                Return mSharedStyle.BackColor
            End Get
            Set(ByVal Value As Color)
                mSharedStyle = mSharedStyle.Clone()
                mSharedStyle.BackColor = Value
                myGrid.pRedraw()
            End Set
        End Property

        Public Overrides Property Text() As String
            Get
                Return fText
            End Get
            Set(ByVal Value As String)
                ' Setting the text requests no repaint by itself.
                fText = Value
            End Set
        End Property

        ''' <summary>
        ''' Draws fText directly, because CellFixed keeps the base mText, which is empty.
        ''' </summary>
        Friend Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal Pos As System.Drawing.Point, ByVal Delta As System.Drawing.Point, Optional ByVal Params As Integer = 0)
            Dim f As New SolidBrush(mSharedStyle.ForeColor)
            Dim b As New SolidBrush(mSharedStyle.BackColor)
            Dim p As New Pen(Color.White)

            Pos.Offset(Border, Border)
            '' Dessine La couleur // de fond
            Dim r As New Rectangle(Pos.X, Pos.Y, Delta.X, Delta.Y)
            g.FillRectangle(b, r)
            '' Affiche le Texte // de fond
            If Delta.X > 4 And Delta.Y > 4 Then
                g.DrawString(fText, mSharedStyle.Font, f, r, mSharedStyle.StringFormat)
                '' Affiche l'image // de fond
                If Not mSharedStyle.Image Is Nothing Then DrawImage(Pos, Delta, g)
            End If
            ' The frame is inset one pixel on each side: white top and left lines, and dark gray
            ' right and bottom lines, give the raised header look.
            Pos.Offset(1, 1)
            Delta.Offset(-2, -2)
            '' De la couleur en Haut a gauche
            g.DrawLine(p, Pos.X, Pos.Y, Pos.X + Delta.X, Pos.Y)
            g.DrawLine(p, Pos.X, Pos.Y, Pos.X, Pos.Y + Delta.Y)
            '' De la couleur en Gris en bas a droite
            p.Color = Color.DarkGray
            g.DrawLine(p, Pos.X + Delta.X, Pos.Y, Pos.X + Delta.X, Pos.Y + Delta.Y)
            g.DrawLine(p, Pos.X + Delta.X, Pos.Y + Delta.Y, Pos.X, Pos.Y + Delta.Y)

            p.Dispose()
            f.Dispose()
            b.Dispose()
        End Sub

    End Class
    ''' <summary>
    ''' Cell holding a plain string; Text, DirectValue and the painted text all return the same
    ''' field.
    ''' </summary>
    Friend Class CellString
        Inherits CellType

        Private sText As String

        Friend Sub New(ByVal Style As CellStyle, ByVal Parent As Grid)
            MyBase.New(Style, Parent)
        End Sub

        Public Overrides Property DirectValue() As Object
            Get
                Return sText
            End Get
            Set(ByVal Value As Object)
                sText = CType(Value, String)
            End Set
        End Property

        Public Overrides Property Text() As String
            Get
                Return sText
            End Get
            Set(ByVal Value As String)
                sText = Value
            End Set
        End Property

        Friend Overrides ReadOnly Property mText() As String
            Get
                Return sText
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Cell holding a Double, displayed through its column's shared format.
    ''' </summary>
    Friend Class CellNum
        Inherits CellType

        Private mValue As Double

        Friend Sub New(ByVal Style As CellStyle, ByVal Parent As Grid)
            MyBase.New(Style, Parent)
        End Sub

        Public Overrides Property DirectValue() As Object
            Get
                Return mValue
            End Get
            Set(ByVal Value As Object)
                mValue = CType(Value, Double)
            End Set
        End Property

        Public Overrides Property Text() As String
            Get
                ' Formatted with ValueFormat, "G" by default. AffecteSaisie compares this
                ' formatted text with the editor's text.
                Return mValue.ToString(Me.ValueFormat.Format)
            End Get
            Set(ByVal Value As String)
                Try
                    mValue = Convert.ToDouble(Value)
                Catch ex As Exception
                    mValue = 0
                End Try
            End Set
        End Property

        Friend Overrides ReadOnly Property mText() As String
            Get
                Return mValue.ToString(Me.ValueFormat.Format)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Cell holding a Date, displayed through its column's shared format.
    ''' </summary>
    Friend Class CellDate
        Inherits CellType

        Private mDate As Date

        Friend Sub New(ByVal Style As CellStyle, ByVal Parent As Grid)
            MyBase.New(Style, Parent)
        End Sub

        Public Overrides Property DirectValue() As Object
            Get
                Return mDate
            End Get
            Set(ByVal Value As Object)
                mDate = CType(Value, Date)
            End Set
        End Property

        Public Overrides Property Text() As String
            Get
                Return mDate.ToString(Me.ValueFormat.Format)
            End Get
            Set(ByVal Value As String)
                ' Text that Convert.ToDateTime rejects leaves the previous date unchanged.
                Try
                    mDate = Convert.ToDateTime(Value)
                Catch ex As Exception
                End Try
            End Set
        End Property
        Friend Overrides ReadOnly Property mText() As String
            Get
                Return mDate.ToString(Me.ValueFormat.Format)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Appearance shared by reference between cells; the CellType setters clone it before changing
    ''' it.
    ''' </summary>
    Public Class CellStyle
        Public Image As Image
        Public ImageAlignment As ImageAlignmentType
        Public Font As New Font("Microsoft Sans Serif", 8, FontStyle.Regular)
        Public ForeColor As Color = Color.Black
        Public BackColor As Color = Color.White
        Public StringFormat As New StringFormat

        ''' <summary>
        ''' Deep copy: font, string format and image are cloned, so the copy can change without
        ''' touching the source.
        ''' </summary>
        Public Function Clone() As CellStyle
            Dim res As New CellStyle
            res.BackColor = Me.BackColor
            res.ForeColor = Me.ForeColor
            res.ImageAlignment = Me.ImageAlignment
            res.Font = CType(Me.Font.Clone, Font)
            res.StringFormat = CType(Me.StringFormat.Clone, StringFormat)
            If Not Me.Image Is Nothing Then res.Image = CType(Me.Image.Clone, Image)
            Return res
        End Function

    End Class
#End Region

#Region "Windows Form Designer generated code"

    ''' <summary>
    ''' The grid starts with no rows or columns, so the scroll bars stay hidden until counts are
    ''' set.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' Sous Mono, un conteneur rend le focus à son controle actif, meme caché (TEdit).
        SetStyle(ControlStyles.ContainerControl, False)
        mColsList = New ColListType
        mRowsList = New ArrayList
        mDefaultStyle = New CellStyle
        ' A single cell object, reused for every non-fixed cell of designer-preview rows.
        mDefaultCell = New CellString(mDefaultStyle, Me)
        mAutoRedraw = True
        mFixedForeColor = SystemColors.ControlText
        mFixedBackColor = SystemColors.Control
        mSelectedForeColor = SystemColors.HighlightText
        mSelectedBackColor = SystemColors.Highlight
        mGridLinesColor = Color.Gray
        mShowScrollBar = ScrollBarType.Both
        ' Aucune ligne ni colonne : les listes sont vides.
        mColsCount = -1
        mRowsCount = -1
        mFixedColsCount = -1
        mFixedRowsCount = -1
    End Sub

    ''' <summary>
    ''' Row and Col are grid indexes. Header tells whether the point lies in fixed rows, fixed
    ''' columns or both.
    ''' </summary>
    Public Event CellDoubleClick(ByVal Row As Integer, ByVal Col As Integer, ByVal Header As HeaderInfo)
    Public Event CellChanged(ByVal Row As Integer, ByVal Col As Integer)
    ''' <summary>
    ''' Carries the position that was current before the change, not the new one.
    ''' </summary>
    Public Event CellRowColChange(ByVal LastRow As Integer, ByVal LastCol As Integer)
    Public Event CellClick(ByVal Row As Integer, ByVal Col As Integer, ByVal Header As HeaderInfo)

    Friend Enum RowColAction As Integer
        Redraw = 0
        TypeChange = 1
    End Enum

    ''' <summary>
    ''' Result of a hit test: Pos.X is the column, Pos.Y is the row, and InGrid is False when the
    ''' point hits no cell.
    ''' </summary>
    Private Class CellInfoType
        Public Pos As New Point
        Public Header As HeaderInfo
        Public InGrid As Boolean
        Public Sub New(ByVal PosX As Integer, ByVal PosY As Integer, ByVal SetHeader As HeaderInfo, ByVal SetInGrid As Boolean)
            Pos = New Point(PosX, PosY)
            Header = SetHeader
            InGrid = SetInGrid
        End Sub
    End Class

#End Region

#Region "Evenements"

    ''' <summary>
    ''' Draws a sunken frame, clips to its inside, then paints four layers in order: the scrolled
    ''' body, the fixed rows scrolled only sideways, the fixed columns scrolled only vertically, and
    ''' the fixed corner. Each later layer is drawn over the earlier ones from the same origin,
    ''' which hides the body cells lying beneath the headers.
    ''' </summary>
    Private Sub ZensavexGrid_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim x As Integer
        Dim y As Integer
        Dim cellSize As New Point
        Dim cellPos As Point
        Dim myPn As New Pen(Color.DarkGray)
        ' Any pRedraw triggered while painting is ignored until this is cleared at the end.
        Shunt = True

        e.Graphics.DrawRectangle(myPn, New Rectangle(0, 0, Me.Width - 1, Me.Height - 1))
        myPn.Color = Color.FromArgb(64, 64, 64)
        e.Graphics.DrawLine(myPn, 1, 1, Me.Width - 2, 1)
        e.Graphics.DrawLine(myPn, 1, 1, 1, Me.Height - 2)
        e.Graphics.DrawLine(myPn, 2, 2, Me.Width - 2, 2)
        e.Graphics.DrawLine(myPn, 2, 2, 2, Me.Height - 2)

        myPn.Color = Color.FromArgb(240, 240, 240)
        e.Graphics.DrawLine(myPn, Me.Width - 2, 2, Me.Width - 2, Me.Height - 2)
        e.Graphics.DrawLine(myPn, Me.Width - 2, Me.Height - 2, 2, Me.Height - 2)
        e.Graphics.DrawLine(myPn, Me.Width - 3, 3, Me.Width - 3, Me.Height - 3)
        e.Graphics.DrawLine(myPn, Me.Width - 3, Me.Height - 3, 3, Me.Height - 3)


        ' The clip keeps cells from drawing over the frame lines.
        e.Graphics.SetClip(New Rectangle(3, 3, Me.Width - 6, Me.Height - 6))

        myPn.Dispose()
        '' Affiche le Contenu de la grille

        For y = VScrollBar.Value To mRowsCount
            cellSize.Y = CType(mRowsList(y), RowType).Height
            ' Rows start at the vertical scroll value. A row is still painted when it starts
            ' inside the control, even if it runs past the edge.
            If cellPos.Y > Me.Height Then Exit For
            cellPos.X = 0
            For x = HScrollBar.Value To mColsCount
                cellSize.X = mColsList(x).Width
                If cellPos.X > Me.Width Then Exit For
                ' The editor's bounds are updated here, only for the current cell and only while
                ' it is on screen.
                If mCurrentPos.X = x And mCurrentPos.Y = y Then
                    ' The editor is placed over the current cell: the margin plus 1 px inside the
                    ' grid line, and 2 px smaller than the cell.
                    TEdit.Top = cellPos.Y + Border + 1
                    TEdit.Left = cellPos.X + Border + 1
                    TEdit.Width = cellSize.X - 2
                    TEdit.Height = cellSize.Y - 2
                End If
                ' Selection mode decides which cells get the selected colours: the whole current
                ' row, the whole current column, or the current cell; any other mode highlights
                ' nothing.
                If (mSelectionMode = SelectionModeType.Row AndAlso mCurrentPos.Y = y) Or _
                    (mSelectionMode = SelectionModeType.Col AndAlso mCurrentPos.X = x) Or _
                    (mSelectionMode = SelectionModeType.Cell AndAlso mCurrentPos.X = x AndAlso mCurrentPos.Y = y) Then
                    CType(mRowsList(y), RowType).Cell(x).Paint(e.Graphics, cellPos, cellSize, 1)
                Else
                    CType(mRowsList(y), RowType).Cell(x).Paint(e.Graphics, cellPos, cellSize)
                End If
                ' Only cells actually drawn update mPosMax, so after the loops it holds the last
                ' column and row reached, including a partly visible one.
                mPosMax.X = x
                cellPos.X += cellSize.X
            Next
            mPosMax.Y = y
            cellPos.Y += cellSize.Y
        Next

        '' Affiche les lignes figés
        Dim minY As Integer
        Dim minX As Integer
        ' minY is the last fixed row index, limited to the last row. With no fixed rows it is -1,
        ' and the loops below run zero times.
        If mFixedRowsCount > mRowsCount Then
            minY = mRowsCount
        Else
            minY = mFixedRowsCount
        End If
        cellPos.Y = 0
        ' Fixed rows always start at row 0 at the top, whatever the vertical scroll.
        For y = 0 To minY
            cellSize.Y = CType(mRowsList(y), RowType).Height
            If cellPos.Y > Me.Height Then Exit For
            cellPos.X = 0
            For x = HScrollBar.Value To mColsCount
                cellSize.X = mColsList(x).Width
                If cellPos.X > Me.Width Then Exit For
                CType(mRowsList(y), RowType).Cell(x).Paint(e.Graphics, cellPos, cellSize)
                cellPos.X += cellSize.X
            Next
            cellPos.Y += cellSize.Y
        Next

        '' Affiche les colonnes figés
        If mFixedColsCount > mColsCount Then
            minX = mColsCount
        Else
            minX = mFixedColsCount
        End If
        cellPos.Y = 0
        ' Fixed columns are drawn at the left edge for the same scrolled rows as the body.
        For y = VScrollBar.Value To mRowsCount
            cellSize.Y = CType(mRowsList(y), RowType).Height
            If cellPos.Y > Me.Height Then Exit For
            cellPos.X = 0
            For x = 0 To minX
                cellSize.X = mColsList(x).Width
                If cellPos.X > Me.Width Then Exit For
                CType(mRowsList(y), RowType).Cell(x).Paint(e.Graphics, cellPos, cellSize)
                cellPos.X += cellSize.X
            Next
            cellPos.Y += cellSize.Y
        Next

        '' Affiche les cellules figés
        cellPos.Y = 0
        ' The corner where fixed rows and fixed columns meet is painted last, so it stays above
        ' both header bands.
        For y = 0 To minY
            cellSize.Y = CType(mRowsList(y), RowType).Height
            If cellPos.Y > Me.Height Then Exit For
            cellPos.X = 0
            For x = 0 To minX
                cellSize.X = mColsList(x).Width
                If cellPos.X > Me.Width Then Exit For
                CType(mRowsList(y), RowType).Cell(x).Paint(e.Graphics, cellPos, cellSize)
                cellPos.X += cellSize.X
            Next
            cellPos.Y += cellSize.Y
        Next
        ' When rows were removed and the current row no longer exists, the editor is hidden and
        ' focus returns to the grid.
        If Editable AndAlso mCurrentPos.Y >= RowsCount Then
            TEdit.Visible = False
            Me.Focus()
        End If
        Shunt = False
    End Sub
#End Region

#Region "Procedures Privées"

    ''' <summary>
    ''' Rebuilds the rows, and the columns when InitCol is True, from the counts, discarding every
    ''' cell value and style; rebuilt columns get width 50 and the String type. Shunt keeps setters
    ''' reached on the way from repainting, and the scroll bars and repaint come last, once the
    ''' lists match the counts.
    ''' </summary>
    Private Sub InitGrid(Optional ByVal InitCol As Boolean = True)
        Shunt = True
        Dim x As Integer
        Dim y As Integer
        If InitCol Then
            mColsList.Clear()
            ' Genère toutes les colonnes
            For x = 0 To mColsCount
                mColsList.Add(New ColType(50, Me))
            Next
        End If
        ' Genère toutes les lignes
        mRowsList.Clear()
        ' In the designer, rows of shared placeholder cells are built instead of real typed cells.
        If Me.DesignMode Then
            For y = 0 To mRowsCount
                mRowsList.Add(Me.NewFakeRow(y))
            Next
        Else
            For y = 0 To mRowsCount
                mRowsList.Add(Me.NewRow(y))
            Next
        End If
        ' Verification de la position de la cellule active
        If mCurrentPos.X > mColsCount Then mCurrentPos.X = mColsCount
        If mCurrentPos.Y > mRowsCount Then mCurrentPos.Y = mRowsCount
        ' The current cell is first pulled back to the last column and row, then pushed past the
        ' fixed ones. This rule runs last, so with mFixedRowsCount 0 the current row becomes at
        ' least 1, even when that row does not exist.
        If mCurrentPos.X <= mFixedColsCount Then mCurrentPos.X = mFixedColsCount + 1
        If mCurrentPos.Y <= mFixedRowsCount Then mCurrentPos.Y = mFixedRowsCount + 1
        Shunt = False
        DimAscenceurs()
        pRedraw()
    End Sub

    ''' <summary>
    ''' Every fixed cell of the row is one shared CellFixed object, and every other cell is the
    ''' grid's single mDefaultCell, so these rows serve only for display.
    ''' </summary>
    Private Function NewFakeRow(ByVal RowIndex As Integer) As RowType
        Dim r As New RowType(20, mColsCount, Me)
        Dim x As Integer
        Dim XFixCells As CellType       '' Cellule Fixe Vpar par defaut
        Dim XValFormat As New SharedString
        XFixCells = New CellFixed(mDefaultStyle, Me)
        If RowIndex <= mFixedRowsCount Then   ' Fixed Cells
            For x = 0 To mColsCount
                r.NewCell(x, XFixCells, XValFormat)
            Next
        Else
            For x = 0 To mColsCount
                If x <= mFixedColsCount Then  ' Fixed Cells
                    r.NewCell(x, XFixCells, XValFormat)
                Else
                    r.NewCell(x, mDefaultCell, XValFormat)
                End If
            Next
        End If
        Return r
    End Function

    ''' <summary>
    ''' RowIndex only decides whether the row is fixed. Each cell is a new object built from the
    ''' default style: data cells get their column's type and its shared format, while fixed cells
    ''' share one format object per row.
    ''' </summary>
    Private Function NewRow(ByVal RowIndex As Integer) As RowType
        Dim r As New RowType(20, mColsCount, Me)
        Dim x As Integer
        Dim XValFormat As New SharedString
        If RowIndex <= mFixedRowsCount Then   ' Fixed Cells
            For x = 0 To mColsCount
                r.NewCell(x, New CellFixed(mDefaultStyle, Me), XValFormat)
            Next
        Else
            For x = 0 To mColsCount
                If x <= mFixedColsCount Then  ' Fixed Cells
                    r.NewCell(x, New CellFixed(mDefaultStyle, Me), XValFormat)
                Else
                    Select Case mColsList(x).ValueType
                        Case ColValueType.String
                            r.NewCell(x, New CellString(mDefaultStyle, Me), mColsList(x).mValueFormat)
                        Case ColValueType.Numeric
                            r.NewCell(x, New CellNum(mDefaultStyle, Me), mColsList(x).mValueFormat)
                        Case ColValueType.Date
                            r.NewCell(x, New CellDate(mDefaultStyle, Me), mColsList(x).mValueFormat)
                        ' An unknown value type leaves that cell as Nothing.
                        Case Else
                    End Select
                End If
            Next
        End If
        Return r
    End Function

    ' Met les ascenceurs à jours
    Private Sub DimAscenceurs()
        ' Scroll bars are hidden and zeroed when the grid is empty or scrolling is turned off.
        If mColsCount < 0 Or mRowsCount < 0 Or mShowScrollBar = ScrollBarType.None Then
            Me.HScrollBar.Visible = False
            Me.VScrollBar.Visible = False
            Me.HScrollBar.Maximum = 0
            Me.VScrollBar.Maximum = 0
            Exit sub
        End If
        'Scroll Width            
        Dim nWidth As Integer
        ' Walks the columns from the last backwards, summing widths, until the sum exceeds the
        ' width minus 28 pixels; Maximum is the index after the overflowing column, the first from
        ' which the tail fits. With a 228-pixel control and six 50-pixel columns, the sum passes
        ' 200 at column 1, so Maximum = 2.
        If mShowScrollBar = ScrollBarType.Both Or mShowScrollBar = ScrollBarType.HScrollbar Then
            For x As Integer = mColsCount To 0 Step -1
                nWidth += mColsList(x).Width
                If nWidth > Me.Width - 28 Then
                    HScrollBar.Maximum = x + 1
                    Exit For
                End If
            Next
            ' When all columns fit, the bar is hidden and its Maximum reset to 0.
            If nWidth > Me.Width - 28 Then
                Me.HScrollBar.Visible = True
            Else
                Me.HScrollBar.Visible = False
                Me.HScrollBar.Maximum = 0
            End If
        Else
            Me.HScrollBar.Visible = False
            Me.HScrollBar.Maximum = 0
        End If
        'Scroll Height            
        If mShowScrollBar = ScrollBarType.Both Or mShowScrollBar = ScrollBarType.VScrollbar Then
            ' Same walk for rows, reusing nWidth as the height sum.
            nWidth = 0
            For y As Integer = mRowsCount To 0 Step -1
                nWidth += CType(mRowsList(y), RowType).Height
                If nWidth > Me.Height - 28 Then
                    VScrollBar.Maximum = y + 1
                    Exit For
                End If
            Next
            If nWidth > Me.Height - 28 Then
                Me.VScrollBar.Visible = True
            Else
                Me.VScrollBar.Visible = False
                Me.VScrollBar.Maximum = 0
            End If
        Else
            Me.VScrollBar.Visible = False
            Me.VScrollBar.Maximum = 0
        End If
    End Sub

    Private Sub ActiveCellScroll() '' Verifie que la Cellule active ne dépassent pas le cadre
        Dim y As Integer
        Dim x As Integer
        Dim nWidth As New Point
        ' If the current column is hidden under or left of the fixed columns, the scroll is set so
        ' it follows them: one fixed column, scroll 3 and current column 2 give 2 <= 3 + 0, so the
        ' value becomes 2 − 1 = 1. The method then exits, and the column case is checked before
        ' the row case.
        If Me.mCurrentPos.X <= Me.HScrollBar.Value + Me.mFixedColsCount _
            AndAlso Me.mCurrentPos.X >= 0 Then

            Me.HScrollBar.Value = Me.mCurrentPos.X - Me.FixedColsCount
            Exit Sub
        ElseIf Me.mCurrentPos.Y <= Me.VScrollBar.Value + Me.mFixedRowsCount _
            AndAlso Me.mCurrentPos.Y >= 0 Then

            Me.VScrollBar.Value = Me.mCurrentPos.Y - Me.FixedRowsCount
            Exit Sub
        End If
        'Scroll Width            
        x = Me.HScrollBar.Value
        ' Advances the scroll one column at a time, recomputing the last column that would fit,
        ' until that column passes the current one or the scroll reaches its Maximum.
        While mPosMax.X <= mCurrentPos.X
            If x = Me.HScrollBar.Maximum Then Exit While
            If x < Me.HScrollBar.Maximum Then x += 1
            nWidth.X = 0
            For c As Integer = x To mColsCount
                If nWidth.X > Me.Width Then Exit For
                nWidth.X += mColsList(c).Width
                mPosMax.X = c
            Next
        End While
        Me.HScrollBar.Value = x
        'Scroll Height 
        y = Me.VScrollBar.Value
        ' The -1 keeps scrolling until at least one more row follows the current one, so a cut-off
        ' last row does not count as showing it.
        While mPosMax.Y - 1 <= mCurrentPos.Y
            If y = Me.VScrollBar.Maximum Then Exit While
            If y < Me.VScrollBar.Maximum Then y += 1
            nWidth.Y = 0
            For c As Integer = y To mRowsCount
                If nWidth.Y > Me.Height Then Exit For
                nWidth.Y += CType(mRowsList(c), RowType).Height
                mPosMax.Y = c
            Next
        End While

        Me.VScrollBar.Value = y
    End Sub

    ''' <summary>
    ''' Replaces the cell of column Col in every row after the fixed ones, so values in that column
    ''' are lost; FixedRowsCount, which adds 1 to the last fixed index, is the first non-fixed row.
    ''' The wait cursor is set on ParentForm, so the grid must sit on a form.
    ''' </summary>
    Friend Sub ChangeColType(ByVal Col As Integer)
        Shunt = True
        Me.ParentForm.Cursor = Cursors.WaitCursor
        Dim r As RowType
        For y As Integer = FixedRowsCount To mRowsCount
            r = CType(mRowsList(y), RowType)
            Select Case Me.mColsList(Col).ValueType
                Case ColValueType.String
                    r.NewCell(Col, New CellString(mDefaultStyle, Me), mColsList(Col).mValueFormat)
                Case ColValueType.Numeric
                    r.NewCell(Col, New CellNum(mDefaultStyle, Me), mColsList(Col).mValueFormat)
                Case ColValueType.Date
                    r.NewCell(Col, New CellDate(mDefaultStyle, Me), mColsList(Col).mValueFormat)
                Case Else
            End Select
        Next
        Shunt = False
        pRedraw()
        Me.ParentForm.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Copies the editor text into the current cell and raises CellChanged only when it differs
    ''' from the cell's Text, so a second call after the same edit does nothing. Numeric and date
    ''' cells compare their formatted text.
    ''' </summary>
    Private Sub AffecteSaisie()
        If Me(CurrentRow, CurrentCol).Text <> Me.TEdit.Text Then
            Me(CurrentRow, CurrentCol).Text = Me.TEdit.Text
            RaiseEvent CellChanged(CurrentRow, CurrentCol)
        End If
    End Sub

#End Region

#Region "Proprietes et Methodes Publiques"
    ''' <summary>
    ''' Row index comes first, then column; any index outside the grid throws.
    ''' </summary>
    <System.ComponentModel.BrowsableAttribute(False)> _
    Default Public ReadOnly Property Cell(ByVal RowIndex As Integer, ByVal ColIndex As Integer) As CellType
        Get
            If ColIndex >= 0 AndAlso ColIndex <= mColsCount AndAlso _
               RowIndex >= 0 AndAlso RowIndex <= mRowsCount Then
                Return CType(mRowsList(RowIndex), RowType).Cell(ColIndex)
            Else
                Throw New System.Exception("Cell Property : Index out of Range")
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns a new StringFormat on each call, ready to assign to a cell's StringFormat.
    ''' </summary>
    Public ReadOnly Property CellFormatType(ByVal HAlignment As StringAlignment, ByVal VAlignment As StringAlignment) As StringFormat
        Get
            Dim SV As New StringFormat
            SV.Alignment = HAlignment
            SV.LineAlignment = VAlignment
            Return SV
        End Get
    End Property

    ''' <summary>
    ''' Col and Row return live objects, so setting Width or Height on them resizes the grid at
    ''' once.
    ''' </summary>
    Public ReadOnly Property Col(ByVal ColIndex As Integer) As ColType
        Get
            If ColIndex >= 0 And ColIndex <= Me.mColsCount Then
                Return mColsList(ColIndex)
            Else
                Throw New System.Exception("Col Property : Index out of Range")
            End If
        End Get
    End Property

    Public ReadOnly Property Row(ByVal RowIndex As Integer) As RowType
        Get
            If RowIndex >= 0 And RowIndex <= Me.mRowsCount Then
                Return CType(mRowsList(RowIndex), RowType)
            Else
                Throw New System.Exception("Row Property : Index out of Range")
            End If
        End Get
    End Property

#Region "Grid Design"

    ''' <summary>
    ''' Setting a count rebuilds the whole grid, so counts must be set before any cell is filled. A
    ''' value of 0 empties the grid, negative values are ignored, and setting 5 stores 4 as the last
    ''' index.
    ''' </summary>
    <Category("GridDesign")> _
    Public Property ColsCount() As Integer
        Get
            Return mColsCount + 1
        End Get
        Set(ByVal Value As Integer)
            If Value >= 0 Then
                mColsCount = Value - 1
                InitGrid(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changing the row count keeps the columns but rebuilds every row, so existing values are
    ''' lost.
    ''' </summary>
    <Category("GridDesign")> _
    Public Property RowsCount() As Integer
        Get
            Return mRowsCount + 1
        End Get
        Set(ByVal Value As Integer)
            If Value >= 0 Then
                mRowsCount = Value - 1
                InitGrid(False)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the columns too, so widths and value types set earlier go back to 50 and String.
    ''' </summary>
    <Category("GridDesign")> _
    Public Property FixedColsCount() As Integer
        Get
            Return mFixedColsCount + 1
        End Get
        Set(ByVal Value As Integer)
            If Value >= 0 Then
                mFixedColsCount = Value - 1
                InitGrid(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like FixedColsCount, this rebuilds the columns as well as the rows.
    ''' </summary>
    <Category("GridDesign")> _
    Public Property FixedRowsCount() As Integer
        Get
            Return mFixedRowsCount + 1
        End Get
        Set(ByVal Value As Integer)
            If Value >= 0 Then
                mFixedRowsCount = Value - 1
                InitGrid(True)
            End If
        End Set
    End Property


#End Region

#Region "Grid Selection"
    ''' <summary>
    ''' The value is clamped to the non-fixed rows: with one fixed row and 10 rows, 0 becomes 1 and
    ''' 12 becomes 9. The change is reported before the grid scrolls and repaints.
    ''' </summary>
    <System.ComponentModel.BrowsableAttribute(False)> _
    Public Property CurrentRow() As Integer
        Get
            Return mCurrentPos.Y
        End Get
        Set(ByVal Value As Integer)
            If Value <= FixedRowsCount Then
                mCurrentPos.Y = FixedRowsCount
            Else
                If Value >= RowsCount Then
                    mCurrentPos.Y = RowsCount - 1
                Else
                    mCurrentPos.Y = Value
                End If
            End If
            RaiseRowColChange()
            ActiveCellScroll()
            pRedraw()
        End Set
    End Property

    <System.ComponentModel.BrowsableAttribute(False)> _
    Public Property CurrentCol() As Integer
        Get
            Return mCurrentPos.X
        End Get
        Set(ByVal Value As Integer)
            ' Same clamping as CurrentRow, applied to columns.
            If Value <= FixedColsCount Then mCurrentPos.X = FixedColsCount _
            Else If Value >= Me.ColsCount Then mCurrentPos.X = Me.ColsCount - 1 Else mCurrentPos.X = Value
            RaiseRowColChange()
            ActiveCellScroll()
            pRedraw()
        End Set
    End Property

#End Region

#Region "Grid Options"

    ''' <summary>
    ''' While False, pRedraw and RedimRedraw do nothing. Turning it back on repaints once, but the
    ''' scroll bars are not recomputed.
    ''' </summary>
    <Category("GridOptions")> _
    Public Property AutoRedraw() As Boolean
        Get
            Return mAutoRedraw
        End Get
        Set(ByVal Value As Boolean)
            mAutoRedraw = Value
            If Value Then Me.pRedraw()
        End Set
    End Property


    ''' <summary>
    ''' Read as flags: CellType.Paint tests the Row bit and the Col bit separately.
    ''' </summary>
    <Category("GridAppearance")> _
    Public Property GridLines() As GridLinesType
        Get
            Return mGridLines
        End Get
        Set(ByVal Value As GridLinesType)
            mGridLines = Value
            pRedraw()
        End Set
    End Property

    <Category("GridOptions")> _
    Public Property SelectionMode() As SelectionModeType
        Get
            Return mSelectionMode
        End Get
        Set(ByVal Value As SelectionModeType)
            mSelectionMode = Value
            pRedraw()
        End Set
    End Property

    ''' <summary>
    ''' Uses Redraw, so the bars are recomputed even with AutoRedraw off.
    ''' </summary>
    <Category("GridOptions")> _
    Public Property ShowScrollBar() As ScrollBarType
        Get
            Return mShowScrollBar
        End Get
        Set(ByVal Value As ScrollBarType)
            mShowScrollBar = Value
            Redraw()
        End Set
    End Property

    ''' <summary>
    ''' Checked when an edit starts or is committed; turning it off does not close an editor that is
    ''' already open.
    ''' </summary>
    <Category("GridOptions")> _
    Public Property Editable() As Boolean
        Get
            Return mEditable
        End Get
        Set(ByVal Value As Boolean)
            mEditable = Value
        End Set
    End Property

    <Category("GridOptions")> _
    Public Property ResizableCells() As Boolean
        Get
            Return mResizableCells
        End Get
        Set(ByVal Value As Boolean)
            mResizableCells = Value
        End Set
    End Property

    ''' <summary>
    ''' Row under the mouse, found by DetectClick, or -1 when the mouse is over no cell.
    ''' </summary>
    <System.ComponentModel.BrowsableAttribute(False)> _
    Public ReadOnly Property GetMouseRow() As Integer
        Get
            Dim p As CellInfoType = DetectClick(Me.PointToClient(MousePosition))
            If p.InGrid Then
                Return p.Pos.Y
            Else
                Return -1
            End If
        End Get
    End Property

    <System.ComponentModel.BrowsableAttribute(False)> _
    Public ReadOnly Property GetMouseCol() As Integer
        Get
            Dim p As CellInfoType = DetectClick(Me.PointToClient(MousePosition))
            If p.InGrid Then
                Return p.Pos.X
            Else
                Return -1
            End If
        End Get
    End Property

#End Region


#Region "Proprietés Modifiées"

    ''' <summary>
    ''' Automatic inverts each cell's own colours; any other value uses SelectedForeColor and
    ''' SelectedBackColor.
    ''' </summary>
    <Category("GridAppearance")> _
    Public Property SelectedColorMode() As SelectedColorModeEnum
        Get
            Return mSelectedColorMode
        End Get
        Set(ByVal Value As SelectedColorModeEnum)
            mSelectedColorMode = Value
            pRedraw()
        End Set
    End Property

    <Category("GridAppearance")> _
    Public Property SelectedForeColor() As Color
        Get
            Return mSelectedForeColor
        End Get
        Set(ByVal Value As Color)
            mSelectedForeColor = Value
            pRedraw()
        End Set
    End Property

    <Category("GridAppearance")> _
    Public Property SelectedBackColor() As Color
        Get
            Return mSelectedBackColor
        End Get
        Set(ByVal Value As Color)
            mSelectedBackColor = Value
            pRedraw()
        End Set
    End Property

    <Category("GridAppearance")> _
    Public Property GridLinesColor() As Color
        Get
            Return mGridLinesColor
        End Get
        Set(ByVal Value As Color)
            mGridLinesColor = Value
            pRedraw()
        End Set
    End Property

    <Category("GridAppearance")> _
    Public Property FixedForeColor() As Color
        Get
            Return mFixedForeColor
        End Get
        Set(ByVal Value As Color)
            mFixedForeColor = Value
            pRedraw()
        End Set
    End Property

    <Category("GridAppearance")> _
    Public Property FixedBackColor() As Color
        Get
            Return mFixedBackColor
        End Get
        Set(ByVal Value As Color)
            mFixedBackColor = Value
            pRedraw()
        End Set
    End Property

    ''' <summary>
    ''' Edits the default style in place, so every cell still sharing it changes; cells whose style
    ''' was cloned, fixed cells included, keep their colour.
    ''' </summary>
    <Category("GridAppearance")> _
    Public Property CellColor() As Color
        Get
            Return mDefaultStyle.BackColor
        End Get
        Set(ByVal Value As Color)
            mDefaultStyle.BackColor = Value
            pRedraw()
        End Set
    End Property

    ''' <summary>
    ''' Also written into the default style, with the same reach as CellColor.
    ''' </summary>
    <Category("GridAppearance")> _
    Public Overrides Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal Value As Color)
            MyBase.ForeColor = Value
            mDefaultStyle.ForeColor = Value
            pRedraw()
        End Set
    End Property

    ''' <summary>
    ''' Changes only the control's own background, not any cell.
    ''' </summary>
    <Category("GridAppearance")> _
    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As Color)
            MyBase.BackColor = Value
        End Set
    End Property

    ''' <summary>
    ''' The font object is stored in the default style by reference.
    ''' </summary>
    <Category("GridAppearance")> _
    Public Overrides Property Font() As Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal Value As Font)
            MyBase.Font = Value
            mDefaultStyle.Font = Value
            pRedraw()
        End Set
    End Property


#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Moves right; at the last column it wraps to the first non-fixed column of the next row, and
    ''' at the last cell it stays put. Each step goes through the CurrentCol and CurrentRow setters,
    ''' so events fire for each step.
    ''' </summary>
    Public Sub NextCell()
        If CurrentCol < mColsCount Then
            CurrentCol += 1
        Else
            If CurrentRow < mRowsCount Then
                CurrentCol = mFixedColsCount + 1
                CurrentRow += 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sorts only the rows after the fixed ones: with 10 rows and one fixed row, the range starts
    ''' at index 1 and holds 9 rows. The comparer follows the column's type, and Numeric matters
    ''' only for string columns. ArrayList.Sort is not stable, so rows with equal keys may change
    ''' order.
    ''' </summary>
    Public Sub SortCol(ByVal ColIndex As Integer, Optional ByVal Desc As Boolean = False, Optional ByVal Numeric As Boolean = False)
        If Not (ColIndex >= 0 And ColIndex < Me.ColsCount) Then Exit Sub
        Shunt = True
        Me.ParentForm.Cursor = Cursors.WaitCursor
        Select Case mColsList(ColIndex).ValueType
            Case ColValueType.String
                If Numeric Then
                    If Desc Then
                        mRowsList.Sort(Me.FixedRowsCount, Me.RowsCount - Me.FixedRowsCount, New RowType.RowCompareStrNumDesc(ColIndex))
                    Else
                        mRowsList.Sort(Me.FixedRowsCount, Me.RowsCount - Me.FixedRowsCount, New RowType.RowCompareStrNumAsc(ColIndex))
                    End If
                Else
                    If Desc Then
                        mRowsList.Sort(Me.FixedRowsCount, Me.RowsCount - Me.FixedRowsCount, New RowType.RowCompareDesc(ColIndex))
                    Else
                        mRowsList.Sort(Me.FixedRowsCount, Me.RowsCount - Me.FixedRowsCount, New RowType.RowCompareAsc(ColIndex))
                    End If
                End If
            Case ColValueType.Numeric
                If Desc Then
                    mRowsList.Sort(Me.FixedRowsCount, Me.RowsCount - Me.FixedRowsCount, New RowType.RowCompareNumericDesc(ColIndex))
                Else
                    mRowsList.Sort(Me.FixedRowsCount, Me.RowsCount - Me.FixedRowsCount, New RowType.RowCompareNumericAsc(ColIndex))
                End If

            Case ColValueType.Date
                If Desc Then
                    mRowsList.Sort(Me.FixedRowsCount, Me.RowsCount - Me.FixedRowsCount, New RowType.RowCompareDateDesc(ColIndex))
                Else
                    mRowsList.Sort(Me.FixedRowsCount, Me.RowsCount - Me.FixedRowsCount, New RowType.RowCompareDateAsc(ColIndex))
                End If

        End Select

        Shunt = False
        pRedraw()
        Me.ParentForm.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Appends a row built as index mRowsCount + 1, so it is fixed only when the fixed-row count
    ''' reaches past all existing rows.
    ''' </summary>
    Public Sub AddRow()
        mRowsList.Add(Me.NewRow(mRowsCount + 1))
        Me.mRowsCount += 1
        DimAscenceurs()
        pRedraw()
    End Sub

    ''' <summary>
    ''' Inserts before RowIndex, which must be an existing row. NewRow gets that index, so inserting
    ''' inside the fixed rows yields a fixed row; appending needs the overload without an index.
    ''' </summary>
    Public Sub AddRow(ByVal RowIndex As Integer)
        If RowIndex >= 0 And RowIndex <= Me.mRowsCount Then
            mRowsList.Insert(RowIndex, Me.NewRow(RowIndex))
            Me.mRowsCount += 1
            DimAscenceurs()
            pRedraw()
        End If
    End Sub

    ''' <summary>
    ''' Removes the last row without moving the current position; the paint handler hides the editor
    ''' if the current row no longer exists.
    ''' </summary>
    Public Sub RemoveRow()
        If Me.mRowsCount >= 0 Then
            mRowsList.RemoveAt(mRowsList.Count - 1)
            Me.mRowsCount -= 1
            DimAscenceurs()
            pRedraw()
        End If
    End Sub

    Public Sub RemoveRow(ByVal RowIndex As Integer)
        If RowIndex >= 0 And RowIndex <= Me.mRowsCount Then
            mRowsList.RemoveAt(RowIndex)
            Me.mRowsCount -= 1
            DimAscenceurs()
            pRedraw()
        End If
    End Sub

    ''' <summary>
    ''' With ClearTextOnly, every cell's Text, fixed cells included, is set to an empty string, so
    ''' numeric cells become 0 and date cells keep their date. Otherwise the row is rebuilt, which
    ''' also drops its styles.
    ''' </summary>
    Public Sub ClearRow(ByVal RowIndex As Integer, Optional ByVal ClearTextOnly As Boolean = False)
        If RowIndex >= 0 And RowIndex <= Me.mRowsCount Then
            If ClearTextOnly Then
                For x As Integer = 0 To mColsCount
                    CType(mRowsList(RowIndex), RowType).Cell(x).Text = ""
                Next
            Else
                mRowsList(RowIndex) = Me.NewRow(RowIndex)
            End If
            pRedraw()
        End If
    End Sub

#End Region

#Region "Méthodes Cachées"

    ''' <summary>
    ''' Public repaint that ignores Shunt and AutoRedraw and recomputes the scroll bars first.
    ''' </summary>
    Public Sub Redraw()
        DimAscenceurs()
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Repaint request used by setters; skipped while Shunt is set or AutoRedraw is off.
    ''' </summary>
    Friend Sub pRedraw()
        If Shunt OrElse mAutoRedraw = False Then Exit Sub
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Like pRedraw, but also resizes the scroll bars, for width and height changes.
    ''' </summary>
    Private Sub RedimRedraw()
        If Shunt OrElse mAutoRedraw = False Then Exit Sub
        DimAscenceurs()
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Clicks that land on the editor still raise CellClick, but they do not move the current cell.
    ''' </summary>
    Private Sub Edit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TEdit.Click
        Dim p As CellInfoType = DetectClick(Me.PointToClient(MousePosition))
        If p.InGrid Then
            RaiseEvent CellClick(p.Pos.Y, p.Pos.X, p.Header)
        End If
    End Sub

    ''' <summary>
    ''' The current cell moves, committing any open edit, before CellClick is raised, so handlers
    ''' see the new position.
    ''' </summary>
    Private Sub Grid_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        Dim p As CellInfoType = DetectClick(Me.PointToClient(MousePosition))
        GestionEdit(p)
        If p.InGrid Then
            RaiseEvent CellClick(p.Pos.Y, p.Pos.X, p.Header)
        End If
    End Sub

    ''' <summary>
    ''' Double clicks on the grid or on the editor raise CellDoubleClick for the cell under the
    ''' mouse, header cells included.
    ''' </summary>
    Private Sub ZensavexGrid_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TEdit.DoubleClick, MyBase.DoubleClick
        Dim p As CellInfoType = DetectClick(Me.PointToClient(MousePosition))
        If p.InGrid Then
            RaiseEvent CellDoubleClick(p.Pos.Y, p.Pos.X, p.Header)
        End If
    End Sub

    ''' <summary>
    ''' With the button up, this only sets the cursor near a column or row edge. Pressing the left
    ''' button starts a drag by swapping this handler for Grid_ResizeCol or Grid_ResizeRow until
    ''' release. For a 50-pixel column grabbed at screen X 300, mRef.Pos is 250, and dragging to 320
    ''' gives width 70.
    ''' </summary>
    Private Sub Grid_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        ' DetectResize reads row 0, so an empty grid is skipped.
        If mRowsList.Count = 0 Then Exit Sub
        Dim edge As Point = DetectResize(Me.PointToClient(MousePosition))
        If edge.X >= 0 And mResizableCells Then
            Me.Cursor = Cursors.SizeWE
            If e.Button.Equals(MouseButtons.Left) Then
                mRef.Index = edge.X
                mRef.Pos = MousePosition.X - mColsList(edge.X).Width
                RemoveHandler MouseMove, AddressOf Grid_MouseMove
                AddHandler MouseMove, AddressOf Grid_ResizeCol
                TEdit.Visible = False
            End If
        ElseIf edge.Y >= 0 And mResizableCells Then
            Me.Cursor = Cursors.SizeNS
            If e.Button.Equals(MouseButtons.Left) Then
                mRef.Index = edge.Y
                mRef.Pos = MousePosition.Y - CType(mRowsList(edge.Y), RowType).Height
                RemoveHandler MouseMove, AddressOf Grid_MouseMove
                AddHandler MouseMove, AddressOf Grid_ResizeRow
                TEdit.Visible = False
            End If
        Else
            Me.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' The width follows the mouse with a floor of 4 pixels; the first move with the left button up
    ''' restores the normal handler.
    ''' </summary>
    Private Sub Grid_ResizeCol(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If MousePosition.X - mRef.Pos > 4 Then
            Col(mRef.Index).Width = MousePosition.X - mRef.Pos
        Else
            Col(mRef.Index).Width = 4
        End If
        If Not e.Button.Equals(MouseButtons.Left) Then
            RemoveHandler MouseMove, AddressOf Grid_ResizeCol
            AddHandler MouseMove, AddressOf Grid_MouseMove
        End If
    End Sub

    ''' <summary>
    ''' Same as Grid_ResizeCol, applied to row heights.
    ''' </summary>
    Private Sub Grid_ResizeRow(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If MousePosition.Y - mRef.Pos > 4 Then
            Row(mRef.Index).Height = MousePosition.Y - mRef.Pos
        Else
            Row(mRef.Index).Height = 4
        End If
        If Not e.Button.Equals(MouseButtons.Left) Then
            RemoveHandler MouseMove, AddressOf Grid_ResizeRow
            AddHandler MouseMove, AddressOf Grid_MouseMove
        End If
    End Sub

    ''' <summary>
    ''' Returns False at once, leaving the key to normal handling, when selection is off or the
    ''' editor is open. Navigation keys go through the clamping setters, so Home and End reach the
    ''' first and last non-fixed column, and PageUp and PageDown the first and last non-fixed row.
    ''' </summary>
    Protected Overloads Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If Me.SelectionMode = SelectionModeType.None OrElse Me.TEdit.Visible Then Exit Function
        Select Case keyData
            Case Keys.Home
                CurrentCol = 0
            Case Keys.End
                CurrentCol = ColsCount
            Case Keys.PageUp
                CurrentRow = 0
            Case Keys.PageDown
                CurrentRow = RowsCount
            Case Keys.Left
                CurrentCol -= 1
            Case Keys.Right
                CurrentCol += 1
            Case Keys.Up
                CurrentRow -= 1
            Case Keys.Down
                CurrentRow += 1
            Case Keys.Tab
                NextCell()
                Return True
            Case Keys.Enter
                CurrentRow += 1
                Return True
            Case Keys.F2
                ' F2 and Backspace open the editor on the cell's current text.
                If Editable Then InitEdit()
                Return True
            Case Keys.Delete
                If Editable Then
                    InitEdit()
                    ' The editor opens empty; the cell itself changes only when the edit is
                    ' committed by Enter, Tab or loss of focus.
                    TEdit.Text = ""
                End If
                Return True
            Case Keys.Back
                If Editable Then InitEdit()
                Return True
            Case Keys.Escape
                Return True
            Case Keys.Control Or Keys.C
                Clipboard.SetDataObject(Cell(CurrentRow, CurrentCol).Text)
                Return True
            Case Keys.Control Or Keys.V
                ' The pasted text goes into the editor only; the cell changes when the edit is
                ' committed.
                If Editable AndAlso Clipboard.GetDataObject.GetDataPresent(DataFormats.Text) Then
                    InitEdit()
                    TEdit.Text = CType(Clipboard.GetDataObject.GetData(DataFormats.Text), String)
                End If
                Return True
            Case Keys.Control Or Keys.X
                If Editable Then
                    InitEdit()
                    ' Cut copies the cell's current text, then empties the editor.
                    Clipboard.SetDataObject(Cell(CurrentRow, CurrentCol).Text)
                    TEdit.Text = ""
                End If
                Return True
            ' Control pressed on its own is swallowed.
            Case Keys.Control
                Return True
        End Select
        pRedraw()
    End Function

    ''' <summary>
    ''' A key typed on the grid opens the editor and replaces the cell's text with that character.
    ''' </summary>
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If Editable AndAlso Not TEdit.Visible Then
            InitEdit()
            TEdit.Text = e.KeyChar.ToString
            TEdit.SelectionStart = 2
        End If
    End Sub

    Private Sub TEdit_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TEdit.KeyPress
        Select Case Convert.ToInt32(e.KeyChar)
            Case 13 ' Entrée
                If Editable Then
                    ' Moving focus to the grid can fire TEdit_LostFocus, which commits too;
                    ' because AffecteSaisie acts only on a difference, CellChanged is raised once.
                    Me.TEdit.Visible = False
                    Me.Focus()
                    AffecteSaisie()
                    CurrentRow += 1
                End If
                e.Handled = True
            Case 27 ' Escape
                If TEdit.Visible Then
                    ' The editor text is reset to the cell's before it is hidden, so the commit in
                    ' TEdit_LostFocus finds nothing changed.
                    TEdit.Text = Cell(CurrentRow, CurrentCol).Text
                    Me.TEdit.Visible = False
                    Me.Focus()
                End If
                e.Handled = True

            Case 9 ' Tab
                If Editable Then
                    Me.TEdit.Visible = False
                    Me.Focus()
                    AffecteSaisie()
                    NextCell()
                End If
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Any loss of focus commits the edit, including a click elsewhere on the grid.
    ''' </summary>
    Private Sub TEdit_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TEdit.LostFocus
        Me.TEdit.Visible = False
        AffecteSaisie()
    End Sub

    ''' <summary>
    ''' Returns (column, -1) within 4 pixels of a column's right edge in the top band, which exists
    ''' only with a fixed row and has row 0's height. Returns (-1, row) near a row's bottom edge in
    ''' the left band of column 0's width, and (-1, -1) otherwise. With 50-pixel columns and no
    ''' scroll, X 52 after the margin gives column 0.
    ''' </summary>
    Private Function DetectResize(ByVal Souris As Point) As Point
        Souris.X -= Border
        Souris.Y -= Border
        Dim pos As New Point
        If mFixedRowsCount >= 0 AndAlso Souris.Y <= CType(mRowsList(0), RowType).Height Then
            For x As Integer = HScrollBar.Value To Me.mColsCount
                pos.X += mColsList(x).Width
                If pos.X - 4 < Souris.X And Souris.X < pos.X + 4 Then Return New Point(x, -1)
            Next
        End If
        If mFixedColsCount >= 0 AndAlso Souris.X <= mColsList(0).Width Then
            For y As Integer = VScrollBar.Value To mRowsCount
                pos.Y += CType(mRowsList(y), RowType).Height
                If pos.Y - 4 < Souris.Y And Souris.Y < pos.Y + 4 Then Return New Point(-1, y)
            Next
        End If
        Return New Point(-1, -1)
    End Function

    ''' <summary>
    ''' Scrolling hides the editor and returns focus to the grid, so navigation keys reach
    ''' ProcessDialogKey again.
    ''' </summary>
    Private Sub ScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles VScrollBar.Scroll, HScrollBar.Scroll
        Me.TEdit.Visible = False
        pRedraw()
        Me.Focus()
    End Sub

#Region "Gestion des events Redraw"

    ''' <summary>
    ''' A new size changes how many columns and rows fit, so the scroll ranges are recomputed.
    ''' </summary>
    Private Sub ZensavexGrid_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        DimAscenceurs()
        pRedraw()
    End Sub

    ''' <summary>
    ''' Last position reported through CellRowColChange, sent as the previous position on the next
    ''' change.
    ''' </summary>
    Private TmpPos As New Point                                     'Pointeur de la derniere Cellule active 

    ''' <summary>
    ''' Raises nothing when the position is unchanged or the grid is empty; negative coordinates are
    ''' reported as 0.
    ''' </summary>
    Private Sub RaiseRowColChange()
        If mCurrentPos.Equals(TmpPos) Then Exit Sub
        If mRowsCount < 0 OrElse mColsCount < 0 Then Exit Sub
        If TmpPos.Y < 0 Then TmpPos.Y = 0
        If TmpPos.X < 0 Then TmpPos.X = 0
        RaiseEvent CellRowColChange(TmpPos.Y, TmpPos.X)
        TmpPos = mCurrentPos
    End Sub

#End Region

    ''' <summary>
    ''' Clicks on header cells are ignored here. With an open editor, the edit is committed, the
    ''' current cell moves only if the current row still exists, and the editor closes; otherwise
    ''' the clicked cell simply becomes current.
    ''' </summary>
    Private Sub GestionEdit(ByVal Cell As CellInfoType)
        If Not Cell.InGrid Then Exit Sub
        If Cell.Header = HeaderInfo.NotHeader Then
            If Editable AndAlso TEdit.Visible Then
                If CurrentRow < RowsCount Then
                    Me.Focus()
                    AffecteSaisie()
                    mCurrentPos = Cell.Pos
                    pRedraw()
                End If

                TEdit.Visible = False
                Me.Focus()
            Else
                mCurrentPos = Cell.Pos
                pRedraw()
            End If
            RaiseRowColChange()
        End If
    End Sub


#End Region

#End Region

#Region "Procedures Privées 2"

    ''' <summary>
    ''' DetectClick hands over indexes counted from the scroll position; in a fixed band the scroll
    ''' is subtracted to get the real fixed index, and h gets 1 for a fixed row and 2 for a fixed
    ''' column. With vertical scroll 5 and one fixed row, the top row arrives as y 5, and 5 − 5 = 0
    ''' is below 1, so y becomes 0 with h 1.
    ''' </summary>
    Private Function IntercepteFixed(ByVal x As Integer, ByVal y As Integer) As CellInfoType
        Dim h As Integer
        If y - VScrollBar.Value < FixedRowsCount Then y -= VScrollBar.Value : h += 1
        If x - HScrollBar.Value < FixedColsCount Then x -= HScrollBar.Value : h += 2
        Return New CellInfoType(x, y, CType(h, HeaderInfo), True)
    End Function


    ''' <summary>
    ''' A row matches when top &lt;= Y &lt; bottom, and a column when left &lt; X &lt;= right, so a
    ''' click on a column's left edge pixel belongs to the previous column. A miss returns InGrid
    ''' False with position 0, 0.
    ''' </summary>
    Private Function DetectClick(ByVal Souris As Point) As CellInfoType
        Dim cellSize As Point
        Dim cellPos As Point
        ' The margin is removed, then the visible rows and columns are walked from the scroll
        ' positions.
        Souris.X -= Border
        Souris.Y -= Border
        For y As Integer = VScrollBar.Value To mRowsCount
            cellSize.Y = CType(mRowsList(y), RowType).Height
            If cellPos.Y <= Souris.Y And Souris.Y < cellPos.Y + cellSize.Y Then  'y ligne trouvée
                cellPos.X = 0
                For x As Integer = HScrollBar.Value To mColsCount
                    cellSize.X = mColsList(x).Width
                    If cellPos.X < Souris.X And Souris.X <= cellPos.X + cellSize.X Then
                        Return IntercepteFixed(x, y)
                    End If
                    cellPos.X += cellSize.X
                Next
            End If
            cellPos.Y += cellSize.Y
        Next
        Return New CellInfoType(Nothing, Nothing, HeaderInfo.NotHeader, False)
    End Function

    ''' <summary>
    ''' The editor's bounds come from the next paint of the current cell, which pRedraw requests
    ''' after scrolling it into view. The editor then takes the cell's colours, font and text, with
    ''' the caret at the end.
    ''' </summary>
    Private Sub InitEdit()
        Dim p As CellType = Me(mCurrentPos.Y, mCurrentPos.X)
        ActiveCellScroll()
        pRedraw()
        TEdit.BackColor = p.BackColor
        TEdit.ForeColor = p.ForeColor
        TEdit.Font = p.Font
        TEdit.Text = p.Text
        TEdit.SelectionStart = TEdit.TextLength
        TEdit.Visible = True
        TEdit.Focus()
    End Sub
#End Region

    ''' <summary>
    ''' Each wheel event moves one row, or one column when there is no vertical bar, within the
    ''' bar's range, then redraws with the scroll bars recomputed.
    ''' </summary>
    Private Sub Grid_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseWheel
        Dim bar As ScrollBar
        If VScrollBar.Visible Then
            bar = VScrollBar
        Else
            bar = HScrollBar
        End If
        If e.Delta > 0 And bar.Value > bar.Minimum Then bar.Value -= 1
        If e.Delta < 0 And bar.Value < bar.Maximum Then bar.Value += 1
        Me.Redraw()
    End Sub

End Class
