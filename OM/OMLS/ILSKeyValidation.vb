Namespace OMLS

    ''' <summary>Checks a licence key registered for a company.</summary>
    Public Interface ILSKeyValidation
        Property BuildDate As String
        ReadOnly Property IsExpired As Boolean
        ReadOnly Property AlertMessage As String
        ReadOnly Property ErrorMessage As String
        Function IsRegistrationValid(companyName As String, key As String) As Boolean
        Function GetRegistrationInfo(key As String) As String
        Function CheckExpired(key As String) As Boolean
        Function GetExpireDate(key As String) As Date
    End Interface

End Namespace
