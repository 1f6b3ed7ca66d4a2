' Frees the form's designer-created components only on explicit disposal, then always passes
' disposal on to the base form.
Option Strict On

Imports OM.OMDB.DTO

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Sits in Finally so base cleanup still runs if disposing the components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
