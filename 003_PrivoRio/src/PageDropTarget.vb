' Intercepts OLE drag and drop on a web browser control: drags carrying files are handled by the
' owner, and every other drag is passed to the wrapped inner drop target, or refused when there is
' none. OleDragEnter decides once per drag whether it is a file drag and keeps that in _fileDrag,
' which OleDragOver, OleDragLeave and OleDrop then consult to choose their route. _accepted holds
' the owner's answer for the current file drag. File drags report at most the copy effect.
Imports System.Runtime.InteropServices
Imports OM.Common

<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
Public NotInheritable Class PageDropTarget
    Implements IOleDropTarget
    'OLE drop effects
    Private Const DROPEFFECT_NONE As Integer = 0
    Private Const DROPEFFECT_COPY As Integer = 1
    Private ReadOnly _owner As WebBrowserEx
    Private ReadOnly _inner As IOleDropTarget
    ''' <summary>
    ''' Set in OleDragEnter and cleared by OleDragLeave and OleDrop, so each new drag decides its
    ''' route afresh.
    ''' </summary>
    Private _fileDrag As Boolean
    ''' <summary>
    ''' Set to True just before RaiseFileDragEnter gets it; its value afterwards decides the effect
    ''' for the whole drag.
    ''' </summary>
    Private _accepted As Boolean

    Friend Sub New(owner As WebBrowserEx, inner As IOleDropTarget)
        _owner = owner
        _inner = inner
    End Sub

    Private Shared Function Wrap(pDataObj As IntPtr) As IDataObject
        If pDataObj = IntPtr.Zero Then
            Return Nothing
        End If
        Return New DataObject(Marshal.GetObjectForIUnknown(pDataObj))
    End Function

    Public Function OleDragEnter(pDataObj As IntPtr, grfKeyState As Integer, pt As Long, ByRef pdwEffect As Integer) As Integer Implements IOleDropTarget.OleDragEnter
        Try
            Dim data As IDataObject = Wrap(pDataObj)
            _fileDrag = WebBrowserEx.HasFiles(data)
            If _fileDrag Then
                _accepted = True
                _owner.RaiseFileDragEnter(data, _accepted)
                ' Masking keeps copy only if the source offered it, for example an offered effect
                ' of 3 becomes 1 and an offered 2 becomes 0.
                pdwEffect = If(_accepted, pdwEffect And DROPEFFECT_COPY, DROPEFFECT_NONE)
                Return 0
            End If
        Catch ex As Exception
            LogData("DROP-DIAG DragEnter", ex)
            ' After an error the drag is handled as a non-file drag and falls through to the inner
            ' target.
            _fileDrag = False
        End Try
        If _inner IsNot Nothing Then
            Return _inner.OleDragEnter(pDataObj, grfKeyState, pt, pdwEffect)
        End If
        pdwEffect = DROPEFFECT_NONE
        Return 0
    End Function

    Public Function OleDragOver(grfKeyState As Integer, pt As Long, ByRef pdwEffect As Integer) As Integer Implements IOleDropTarget.OleDragOver
        If _fileDrag Then
            pdwEffect = If(_accepted, pdwEffect And DROPEFFECT_COPY, DROPEFFECT_NONE)
            Return 0
        End If
        If _inner IsNot Nothing Then
            Return _inner.OleDragOver(grfKeyState, pt, pdwEffect)
        End If
        pdwEffect = DROPEFFECT_NONE
        Return 0
    End Function

    Public Function OleDragLeave() As Integer Implements IOleDropTarget.OleDragLeave
        If _fileDrag Then
            _fileDrag = False
            Return 0
        End If
        If _inner IsNot Nothing Then
            Return _inner.OleDragLeave()
        End If
        Return 0
    End Function

    Public Function OleDrop(pDataObj As IntPtr, grfKeyState As Integer, pt As Long, ByRef pdwEffect As Integer) As Integer Implements IOleDropTarget.OleDrop
        If _fileDrag Then
            _fileDrag = False
            Try
                ' A drag refused in OleDragEnter reports no effect and raises no drop on the
                ' owner.
                If Not _accepted Then
                    pdwEffect = 0
                    Return 0
                End If
                'Return the effect to the drag source (an explorer/desktop
                'drag moves the file by default on the same volume without it)
                pdwEffect = pdwEffect And DROPEFFECT_COPY
                _owner.RaiseFileDrop(Wrap(pDataObj))
            Catch ex As Exception
                LogData("DROP-DIAG Drop", ex)
                pdwEffect = 0
            End Try
            Return 0
        End If
        If _inner IsNot Nothing Then
            Return _inner.OleDrop(pDataObj, grfKeyState, pt, pdwEffect)
        End If
        pdwEffect = 0
        Return 0
    End Function
End Class
