Namespace OMLS

    ''' <summary>
    ''' Validates licence keys. No key format or signing key is known here, so every key is
    ''' refused as invalid and never counts as expired; the trial remains the only way to run.
    ''' </summary>
    Public Class LSProKeyValidation
        Implements ILSKeyValidation

        Private _errorMessage As String = ""

        Public Property BuildDate As String Implements ILSKeyValidation.BuildDate

        Public ReadOnly Property IsExpired As Boolean Implements ILSKeyValidation.IsExpired
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property AlertMessage As String Implements ILSKeyValidation.AlertMessage
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property ErrorMessage As String Implements ILSKeyValidation.ErrorMessage
            Get
                Return _errorMessage
            End Get
        End Property

        Public Function IsRegistrationValid(companyName As String, key As String) As Boolean Implements ILSKeyValidation.IsRegistrationValid
            _errorMessage = "Invalid license key."
            Return False
        End Function

        Public Function GetRegistrationInfo(key As String) As String Implements ILSKeyValidation.GetRegistrationInfo
            Return ""
        End Function

        Public Function CheckExpired(key As String) As Boolean Implements ILSKeyValidation.CheckExpired
            Return False
        End Function

        Public Function GetExpireDate(key As String) As Date Implements ILSKeyValidation.GetExpireDate
            Return Date.MinValue
        End Function

    End Class

End Namespace
