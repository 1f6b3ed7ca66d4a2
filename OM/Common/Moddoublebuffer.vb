Imports System.Reflection

Namespace Common

    ''' <summary>Turns on double buffering of controls (set through reflection, as DoubleBuffered is protected) to stop flicker.</summary>
    Public Module Moddoublebuffer

        Public Sub DoubleBuffered(ctrl As Control)
            Try
                If ctrl Is Nothing OrElse SystemInformation.TerminalServerSession Then Exit Sub
                GetType(Control).InvokeMember("DoubleBuffered", BindingFlags.SetProperty Or BindingFlags.Instance Or BindingFlags.NonPublic,
                                              Nothing, ctrl, New Object() {True})
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        ''' <summary>Double buffering for the control and every control inside it.</summary>
        Public Sub DoubleBufferedToAllControls(ctrl As Control)
            If ctrl Is Nothing Then Exit Sub
            DoubleBuffered(ctrl)
            For Each child As Control In ctrl.Controls
                DoubleBufferedToAllControls(child)
            Next
        End Sub

    End Module

End Namespace
