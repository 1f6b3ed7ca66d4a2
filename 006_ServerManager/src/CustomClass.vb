' Grid cells and columns that show an optional image beside their text, plus a plain holder for
' plugin details. A cell uses its own image when it has one and otherwise falls back to its owning
' column's image. Setting an image on either a cell or a column widens the left padding to the
' image width, so the text starts to the right of the image. Clone on both types copies the
' private image fields, because the grid creates rows and columns by cloning templates. The cell
' also carries per-row user data (gender, role, key, id).
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Public Class TextAndImageCell
    Inherits DataGridViewTextBoxCell

    Private _imageValue As Image
    Private _imageSize As Size


    Private _Gender As String
    Public Property Gender As String
        Get
            Return _Gender
        End Get
        Set(value As String)
            _Gender = value
        End Set
    End Property
    Private _Role As String
    Public Property Role As String
        Get
            Return _Role
        End Get
        Set(value As String)
            _Role = value
        End Set
    End Property
    Private _UserKey As String
    Public Property UserKey As String
        Get
            Return _UserKey
        End Get
        Set(value As String)
            _UserKey = value
        End Set
    End Property
    Private _UserId As Integer = 0
    Public Property UserId As Integer
        Get
            Return _UserId
        End Get
        Set(value As Integer)
            _UserId = value
        End Set
    End Property

    Public Overrides Function Clone() As Object

        ' MyBase.Clone builds a copy of the same runtime type and copies base cell state. The
        ' image fields are private to this class, so they are copied here by hand.
        Dim dataGridViewCell As TextAndImageCell = TryCast(MyBase.Clone(), TextAndImageCell)
        dataGridViewCell._imageValue = Me._imageValue
        dataGridViewCell._imageSize = Me._imageSize
        Return dataGridViewCell

    End Function


    Public Property Image() As Image
        Get
            ' With no owning column, or a column of another type, only the cell's own image is
            ' returned, which may be Nothing. Otherwise the cell's image takes priority over the
            ' column's.
            If Me.OwningColumn Is Nothing OrElse OwningTextAndImageColumn Is Nothing Then
                Return _imageValue
            Else

                If Not _imageValue Is Nothing Then
                    Return _imageValue
                Else
                    Return OwningTextAndImageColumn.Image
                End If
            End If

        End Get
        Set(ByVal value As Image)
            Me._imageValue = value
            ' The value's Size is read here, so the setter needs an image that is not Nothing.
            Me._imageSize = value.Size
            Dim inheritedPadding As Padding = Me.InheritedStyle.Padding

            ' Only the left padding is replaced, not added to. For example, a 16-pixel-wide image
            ' on an inherited padding of (2,2,2,2) gives (16,2,2,2).
            Me.Style.Padding = New Padding(Me._imageSize.Width, inheritedPadding.Top, inheritedPadding.Right, inheritedPadding.Bottom)
        End Set
    End Property

    Protected Overrides Sub Paint(ByVal graphics As System.Drawing.Graphics, ByVal clipBounds As System.Drawing.Rectangle, ByVal cellBounds As System.Drawing.Rectangle, ByVal rowIndex As Integer, ByVal cellState As System.Windows.Forms.DataGridViewElementStates, ByVal value As Object, ByVal formattedValue As Object, ByVal errorText As String, ByVal cellStyle As System.Windows.Forms.DataGridViewCellStyle, ByVal advancedBorderStyle As System.Windows.Forms.DataGridViewAdvancedBorderStyle, ByVal paintParts As System.Windows.Forms.DataGridViewPaintParts)
        Try
            ' The base class paints the background, border and text, using the padding set by the
            ' Image setters.
            MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)

            Dim oState As GraphicsContainer = graphics.BeginContainer()

            graphics.EndContainer(oState)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the owning column is not a TextAndImageColumn, which sends the Image
    ''' getter down its cell-only path.
    ''' </summary>
    Private ReadOnly Property OwningTextAndImageColumn() As TextAndImageColumn
        Get
            Return TryCast(Me.OwningColumn, TextAndImageColumn)
        End Get
    End Property
End Class
Public Class TextAndImageColumn
    Inherits DataGridViewTextBoxColumn

    Private _imageValue As Image
    Private _imageSize As Size


    Public Sub New()
        ' The grid clones this template for each new row, so every cell in the column is a
        ' TextAndImageCell.
        Me.CellTemplate = New TextAndImageCell()
    End Sub

    Public Overrides Function Clone() As Object

        Dim dataGridViewColumn As TextAndImageColumn = TryCast(MyBase.Clone(), TextAndImageColumn)

        dataGridViewColumn._imageValue = Me._imageValue
        dataGridViewColumn._imageSize = Me._imageSize
        Return dataGridViewColumn

    End Function

    Public Property Image() As Image
        Get
            Return _imageValue
        End Get
        Set(ByVal value As Image)
            Me._imageValue = value
            Me._imageSize = value.Size
            Dim inheritedPadding As Padding = Me.DefaultCellStyle.Padding
            ' Padding in DefaultCellStyle reaches each cell in the column unless the cell's own
            ' Style sets it, as the cell's Image setter does.
            Me.DefaultCellStyle.Padding = New Padding(Me.ImageSize.Width, inheritedPadding.Top, inheritedPadding.Right, inheritedPadding.Bottom)
        End Set
    End Property

    Private ReadOnly Property TextAndImageCellTemplate() As TextAndImageCell
        Get
            Return TryCast(Me.CellTemplate, TextAndImageCell)
        End Get
    End Property

    Friend ReadOnly Property ImageSize() As Size
        Get
            Return Me._imageSize
        End Get
    End Property

End Class
''' <summary>
''' Holds a plugin's name, version and path as plain settable properties, with no checks.
''' </summary>
Public Class UpdatePluginFolder
    Private _PluginName As String
    Public Property PluginName As String
        Get
            Return _PluginName
        End Get
        Set(value As String)
            _PluginName = value
        End Set
    End Property
    Private _Version As Decimal
    Public Property Version As Decimal
        Get
            Return _Version
        End Get
        Set(value As Decimal)
            _Version = value
        End Set
    End Property
    Private _PluginPath As String
    Public Property PluginPath As String
        Get
            Return _PluginPath
        End Get
        Set(value As String)
            _PluginPath = value
        End Set
    End Property
End Class
