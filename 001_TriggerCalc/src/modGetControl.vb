Imports System.Text
Imports System.Runtime.InteropServices

Module modGetControl

    'Windows API declarations used in this module
    Private Declare Function FindWindow Lib "User32.dll" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Private Declare Function GetWindow Lib "user32" (ByVal hwnd As Integer, ByVal wCmd As Integer) As Integer
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    ''' <summary>
    ''' This overload passes a StringBuilder so the window can write its text into the buffer.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As StringBuilder) As Integer

    'functions used in this module
    Private Declare Function GetFocus Lib "user32" Alias "GetFocus" () As Integer
    Private Declare Function IsChild Lib "user32" (ByVal hwndParent As Integer, ByVal hwnd As Integer) As Integer
    Public Declare Function GetForegroundWindow Lib "user32" () As Integer
    Private Declare Function GetCurrentThreadId Lib "kernel32" () As Integer
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hwnd As Integer, ByVal lpdwProcessId As Integer) As Integer
    Private Declare Function AttachThreadInput Lib "user32" (ByVal idAttach As Integer, ByVal idAttachTo As Integer, ByVal fAttach As Integer) As Integer

    'Constants used in this module
    Private Const GW_CHILD = 5
    Private Const GW_HWNDFIRST = 0
    Private Const GW_HWNDNEXT = 2
    Private Const GW_HWNDLAST = 1
    Private Const WM_GETTEXT = &HD
    Private Const WM_GETTEXTLENGTH = &HE

#Region " Functions to get field handles"

    ''' <summary>
    ''' Returns 0 when the host window has no text, nothing has focus, or the focused window is not
    ''' inside the host window, because no other Return is reached.
    ''' </summary>
    Public Function GetHandleOfActiveField(ByVal AppHwnd As Integer) As Integer
        '===================================================================================================================
        ' Function  - GetHandleOfActiveField
        ' Returns   - Integer i.e. the handle of the active field
        ' Purpose   - Returns the handle of the active field in an ACT! window
        ' Date      - 2006-08-18
        '===================================================================================================================

        Dim hwndFocus As Integer
        Dim ProcID As Integer
        Dim CurrentTheadId As Integer
        Dim UnUsed As Integer

        If GetValue(AppHwnd) <> "" Then
            ProcID = GetWindowThreadProcessId(AppHwnd, 0)
            CurrentTheadId = GetCurrentThreadId()
            ' GetFocus only sees the focus of the calling thread's input queue, so this thread is
            ' attached to the input of the thread that created AppHwnd. GetWindowThreadProcessId
            ' returns that thread's id.
            UnUsed = AttachThreadInput(CurrentTheadId, ProcID, 1)
            hwndFocus = GetFocus
            ' Detach straight after reading the focus so the two threads do not keep sharing input
            ' state.
            UnUsed = AttachThreadInput(CurrentTheadId, ProcID, 0)
            ' Checks that the focused window is the host window's child or a deeper descendant.
            If CBool(hwndFocus) And CBool(IsChild(AppHwnd, hwndFocus)) Then
                Return hwndFocus
            Else
            End If
        Else
        End If

    End Function

    Public Function GetValue(ByVal hWnd As Integer) As String
        '===================================================================================================================
        ' Procedure - GetValue
        ' Purpose   - Returns the text of the window with the given handle
        ' Date      - 30/04/2006
        '===================================================================================================================

        Dim lngLen As Integer
        Dim lngRtn As Integer
        ' Get the length of the text in the control.
        lngLen = SendMessage(hWnd, WM_GETTEXTLENGTH, 0, 0)
        ' WM_GETTEXT copies at most wParam - 1 characters plus a null. For "Smith" the length is
        ' 5, so the buffer holds 6.
        Dim lngLenTerm As Integer = lngLen + 1 ' Allow for terminator

        ' Allocate a buffer big enough to hold the text.
        Dim strBuffer As New StringBuilder(lngLenTerm)

        ' Get the text into the buffer. 
        lngRtn = SendMessage(hWnd, WM_GETTEXT, lngLenTerm, strBuffer)

        Return strBuffer.ToString

    End Function

    Public Function HandleExists(ByVal hWnd As Integer) As Boolean

        '===================================================================================================================
        ' Function  - HandleExists
        ' Purpose   - Checks whether the given window handle is a child of the ACT! window
        ' Returns   - Boolean
        ' Date      - 2007-02-07
        '===================================================================================================================
        Return IsChild(Module1.ACThwnd, hWnd)
    End Function

#End Region

End Module
