''' <summary>
''' Declares a single string setting, empty by default, under the ActivityLog key with IsBigValue
''' set.
''' </summary>
Class ActivityLogAttributes
    <Settings(Type:="ActivityLog", IsBigValue:=True)> Public Property ActivityLog As String = String.Empty
End Class
