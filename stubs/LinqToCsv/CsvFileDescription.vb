' Stands in for LINQtoCSV.CsvFileDescription: how a CSV file is laid out.
Namespace LINQtoCSV
    Public Class CsvFileDescription
        Public Property SeparatorChar As Char = ","c
        Public Property QuoteAllFields As Boolean
        Public Property FirstLineHasColumnNames As Boolean = True
        Public Property EnforceCsvColumnAttribute As Boolean
    End Class
End Namespace
