Namespace Common
    ''' <summary>
    ''' Which cells a TextAndImageColumn makes and how they show their image.
    ''' </summary>
    Public Enum TextAndImageType
        ''' <summary>Plain cells, text only.</summary>
        TextOnly
        ''' <summary>Plain cells, image left of the text.</summary>
        ImageAndText
        ''' <summary>Plain cells whose image the grid paints itself.</summary>
        Image
        ''' <summary>Group-member cells.</summary>
        Groups
    End Enum
End Namespace
