Namespace OMLS

    ''' <summary>Validates subscription ("OMP") keys; refused like every key (see LSProKeyValidation).</summary>
    Public Class LSPartialKeyValidation
        Inherits LSProKeyValidation
    End Class

End Namespace
