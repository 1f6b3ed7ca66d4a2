' Stands in for LINQtoCSV.CsvColumnAttribute: marks a property as a CSV column at FieldIndex.
Namespace LINQtoCSV
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public Class CsvColumnAttribute
        Inherits Attribute

        Public Property FieldIndex As Integer = Integer.MaxValue
        Public Property CanBeNull As Boolean = True
    End Class
End Namespace
