Imports System.ComponentModel

' Stands in for NHunspellExtender.NHunspellTextBoxExtender, the spell-check extender for text
' boxes. No dictionary is at hand here, so it keeps its settings and checks nothing.
Namespace NHunspellExtender
    Public Class NHunspellTextBoxExtender
        Inherits Component
        Implements ISupportInitialize

        Public Property MaintainUserChoice As Boolean
        Public Property ShortcutKey As Shortcut = Shortcut.F7
        Public Property SpellAsYouType As Boolean

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
