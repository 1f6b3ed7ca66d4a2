Imports System.Runtime.CompilerServices

Namespace Extensions

''' <summary>
''' Extension forms of the date and flag conversions the message code writes inline,
''' e.g. <c>createdTime.UTCFormatDate</c> and <c>args(1).CBoolean()</c>. Kept in their own
''' namespace, imported only by the files that call them, so that unqualified calls elsewhere
''' still reach StringHelper.UTCFormatDate and Func.CBoolean.
''' </summary>
Friend Module ConvertExtensions

    ''' <summary>The ISO 8601 UTC text the protocol's dt attribute carries.</summary>
    <Extension()>
    Public Function UTCFormatDate(dt As Date) As String
        Return StringHelper.UTCFormatDate(dt)
    End Function

    ''' <summary>"1"/"true" (any case) is True; anything else, Nothing included, is False.</summary>
    <Extension()>
    Public Function CBoolean(value As String) As Boolean
        Return OM.Common.Func.CBoolean(value)
    End Function

End Module

End Namespace
