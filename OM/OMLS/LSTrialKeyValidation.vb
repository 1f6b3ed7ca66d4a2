Namespace OMLS

    ''' <summary>Validates "TRIAL" keys; refused like every key (see LSProKeyValidation).</summary>
    Public Class LSTrialKeyValidation
        Inherits LSProKeyValidation
    End Class

End Namespace
