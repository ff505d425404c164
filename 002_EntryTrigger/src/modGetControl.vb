Module modGetControl
    Private Declare Function FindWindow _
Lib "User32.dll" Alias "FindWindowA" _
(ByVal lpClassName As String, _
ByVal lpWindowName As String) As Integer
    Private Declare Function GetWindow Lib "user32" (ByVal hwnd As Integer, ByVal wCmd As Integer) As Integer

    ' Constants that we need in the code.
    Private Const GW_CHILD As Integer = 5
    Private Const GW_HWNDFIRST As Integer = 0
    Private Const GW_HWNDNEXT As Integer = 2
    Private Const GW_HWNDLAST As Integer = 1
    ''' <summary>
    ''' There are two SendMessageA overloads: an Integer lParam for plain messages, and a
    ''' StringBuilder lParam so that WM_GETTEXT can fill a buffer.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32" _
        Alias "SendMessageA" (ByVal hwnd As Integer, _
        ByVal wMsg As Integer, _
        ByVal wParam As Integer, _
        ByVal lParam As Integer) As Integer
    Private Declare Function SendMessage Lib "user32" _
            Alias "SendMessageA" (ByVal hwnd As Integer, _
            ByVal wMsg As Integer, ByVal wParam As Integer, _
           ByVal lParam As System.Text.StringBuilder) As Integer
    Private Const WM_GETTEXT As Integer = &HD
    Private Const WM_GETTEXTLENGTH As Integer = &HE
    Private Declare Function GetFocus Lib "user32" () As Integer
    Private Declare Function IsChild Lib "user32" (ByVal hwndParent As Integer, ByVal hwnd As Integer) As Integer
    Public Declare Function GetForegroundWindow Lib "user32" () As Integer
    Private Declare Function GetCurrentThreadId Lib "kernel32" () As Integer
    ''' <summary>
    ''' Passing 0 for lpdwProcessId skips the process id, and the return value is the window's
    ''' thread id.
    ''' </summary>
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hwnd As Integer, ByVal lpdwProcessId As Integer) As Integer
    Private Declare Function AttachThreadInput Lib "user32" (ByVal idAttach As Integer, ByVal idAttachTo As Integer, ByVal fAttach As Integer) As Integer
    ''' <summary>
    ''' Returns 0 when the window has no title text, nothing has focus, or the focused control lies
    ''' outside AppHwnd.
    ''' </summary>
    Public Function GetHandleOfActiveField(ByVal AppHwnd As Integer) As Integer
        If GetValue(AppHwnd) <> "" Then
            Dim hFocus As Integer
            Dim attch As Integer
            Dim id As Integer
            Dim ret As Integer

            ' the active window will always contain the active control...the trick is getting a handle to the form
            ' the active form should be the parent of the active control...if you use strict parent child relation
            ' you can reliably get the active window from the control you get.

            id = GetWindowThreadProcessId(AppHwnd, 0)
            attch = GetCurrentThreadId
            ' GetFocus only sees the calling thread's input state, so input is attached to the
            ' target thread before asking and detached right after.
            ret = AttachThreadInput(attch, id, 1)
            hFocus = GetFocus                     ' get the focused control
            ret = AttachThreadInput(attch, id, 0)
            ' And evaluates both sides. IsChild keeps only controls that lie inside AppHwnd.
            If hFocus <> 0 And IsChild(AppHwnd, hFocus) <> 0 Then
                Return hFocus
            End If

        Else
        End If
    End Function


    ''' <summary>
    ''' Returns an empty string when the window has no text.
    ''' </summary>
    Public Function GetValue(ByVal hWnd As Integer) As String
        Dim Length As Integer
        Dim Text As System.Text.StringBuilder
        ' Get the length of the text in the control.
        Length = SendMessage(hWnd, WM_GETTEXTLENGTH, 0, 0)

        ' Add 1 because we got the length ignoring the Null terminator
        Length = Length + 1

        ' Get the string.
        Text = New System.Text.StringBuilder(Length)
        ' The capacity is the text length plus one, so 4 characters give 5. After this call Length
        ' holds the number of characters copied.
        Length = SendMessage(hWnd, WM_GETTEXT, Length, Text)

        ' Return the text.
        Return Text.ToString
    End Function

End Module
