Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace User
    ''' <summary>
    ''' The display text of a status (or any enum value), in English, ready for
    ''' ChangeLanguageForText.
    ''' </summary>
    Public Module UserStatusText

        ''' <summary>
        ''' The value's Description attribute if it has one, else its name in words:
        ''' DoNotDisturb gives "Do Not Disturb", Online_Mobile gives "Online Mobile".
        ''' </summary>
        <Extension>
        Public Function ToFullString(value As [Enum]) As String
            If value Is Nothing Then Return String.Empty
            Dim name As String = value.ToString()
            Dim field = value.GetType().GetField(name)
            If field IsNot Nothing Then
                Dim desc = CType(Attribute.GetCustomAttribute(field, GetType(DescriptionAttribute)), DescriptionAttribute)
                If desc IsNot Nothing Then Return desc.Description
            End If
            Dim sb As New Text.StringBuilder()
            For i As Integer = 0 To name.Length - 1
                Dim c As Char = name(i)
                If c = "_"c Then
                    sb.Append(" "c)
                    Continue For
                End If
                If i > 0 AndAlso Char.IsUpper(c) AndAlso Char.IsLower(name(i - 1)) Then sb.Append(" "c)
                sb.Append(c)
            Next
            Return sb.ToString()
        End Function
    End Module
End Namespace
