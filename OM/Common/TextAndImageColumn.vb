Namespace Common
    ''' <summary>
    ''' A text column whose cells also carry an image. Without a type its cells are user-list
    ''' cells (TextAndImageCell); with one they are plain or group-member cells. Image is the
    ''' column's default image, shown by cells that have none of their own.
    ''' </summary>
    Public Class TextAndImageColumn
        Inherits DataGridViewTextBoxColumn

        Private _imageValue As Image
        Private _cellType As TextAndImageType = TextAndImageType.ImageAndText

        Public Sub New()
            CellTemplate = New TextAndImageCell()
        End Sub

        Public Sub New(cellType As TextAndImageType)
            _cellType = cellType
            If cellType = TextAndImageType.Groups Then
                CellTemplate = New GroupsTextAndImageCell()
            Else
                CellTemplate = New PlainTextAndImageCell()
            End If
        End Sub

        Friend ReadOnly Property CellType As TextAndImageType
            Get
                Return _cellType
            End Get
        End Property

        Public Overrides Function Clone() As Object
            Dim column As TextAndImageColumn = TryCast(MyBase.Clone(), TextAndImageColumn)
            column._imageValue = _imageValue
            column._cellType = _cellType
            Return column
        End Function

        ''' <summary>
        ''' The default image; the cells' left padding becomes its width so text starts after it.
        ''' </summary>
        Public Property Image As Image
            Get
                Return _imageValue
            End Get
            Set(value As Image)
                _imageValue = value
                Dim p As Padding = DefaultCellStyle.Padding
                DefaultCellStyle.Padding = New Padding(If(value Is Nothing, 0, value.Width), p.Top, p.Right, p.Bottom)
            End Set
        End Property

        ''' <summary>
        ''' Draws a cell's image at the left of the cell, centred vertically, clipped to the cell.
        ''' </summary>
        Friend Shared Sub PaintCellImage(graphics As Graphics, cellBounds As Rectangle, img As Image)
            If img Is Nothing Then Return
            Dim container As Drawing2D.GraphicsContainer = graphics.BeginContainer()
            graphics.SetClip(cellBounds)
            graphics.DrawImage(img, cellBounds.X + 2, cellBounds.Y + Math.Max(0, (cellBounds.Height - img.Height) \ 2), img.Width, img.Height)
            graphics.EndContainer(container)
        End Sub
    End Class
End Namespace
