' Contract for handling a text box key press and returning a Boolean result.
Imports System.Windows.Forms
Public Interface IChatCommandArgType

    Function TextBoxKeyDown(ByVal e As KeyEventArgs) As Boolean

End Interface
