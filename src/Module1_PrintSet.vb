' Shows a message box centred over Form1 by installing a CBT hook on the current thread just
' before the box opens. ShowCenteredMsgBox sets the hook with WinProc2 as its callback and then
' calls MsgBox, which blocks until the box closes. While the box is being shown, WinProc2 gets the
' activation notice, moves the activated window to the middle of Form1 and removes the hook. hHook
' carries the handle from the installer to the callback.
Option Strict Off
Option Explicit On

Module Module1_PrintSet
    ''' <summary>
    ''' Matches the Win32 RECT layout field for field, so GetWindowRect can fill it by reference;
    ''' the order of the four fields must stay as it is.
    ''' </summary>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    '声明用到的函数
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" _
        (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer

    Public Declare Function UnhookWindowsHookEx Lib "user32" _
        (ByVal hHook As Integer) As Integer

    Public Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" _
        (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer

    Public Declare Function GetCurrentThreadId Lib "kernel32" () As Integer

    Public Declare Function SetWindowsHookEx Lib "user32" Alias "SetWindowsHookExA" _
        (ByVal idHook As Integer, ByVal lpfn As WinProc1, ByVal hmod As Integer, ByVal dwThreadId As Integer) As Integer

    Public Declare Function SetWindowPos Lib "user32" Alias "SetWindowPos" _
            (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer

    Public Declare Function GetWindowRect Lib "user32" Alias "GetWindowRect" _
            (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer

    '声明用到的常量（一些Win32应用常数，在API Viewer中有定义文件的。）
    Public Const GWL_HINSTANCE = (-6)
    Public Const SWP_NOSIZE = &H1
    Public Const SWP_NOZORDER = &H4
    Public Const SWP_NOACTIVATE = &H10
    Public Const HCBT_ACTIVATE As Integer = 5
    Public Const WH_CBT As Integer = 5

    '声明用到的自定义类型
    Public Delegate Function WinProc1(ByVal lMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    '声明用到的变量。
    Public hHook As Integer
    ' Keeps the callback's delegate alive while the hook is set, so the collector can't free it.
    Private HookProc As WinProc1

    Public Function WinProc2(ByVal lMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

        Dim MsgBoxhWnd As Integer
        Dim Form1Rect As RECT
        Dim MsgBoxRect As RECT
        Dim x As Integer
        Dim y As Integer


        MsgBoxhWnd = FindWindow(vbNullString, Form1.Text)

        If lMsg = HCBT_ACTIVATE Then '由wParam参数可获得是哪一个窗体改变了状态，我们这里获得的自然就是MsgBox窗体句柄

            '代码功能是把MsgBox的位置设置到窗体的中央
            GetWindowRect(Form1.Handle, Form1Rect)
            GetWindowRect(wParam, MsgBoxRect)
            ' Worked example: Form1 spanning 100 to 500 and a box 200 wide gives x = 100 + 200 -
            ' 100 = 200; the Double produced by / is rounded when it is stored in the Integer.
            x = Form1Rect.Left + (Form1Rect.Right - Form1Rect.Left) / 2 - (MsgBoxRect.Right - MsgBoxRect.Left) / 2
            y = Form1Rect.Top + (Form1Rect.Bottom - Form1Rect.Top) / 2 - (MsgBoxRect.Bottom - MsgBoxRect.Top) / 2

            ' SWP_NOSIZE makes the two zero sizes ignored and SWP_NOZORDER makes the zero
            ' insert-after handle ignored, so only the position changes.
            SetWindowPos(wParam, 0, x, y, 0, 0, SWP_NOSIZE Or SWP_NOACTIVATE Or SWP_NOZORDER)

            UnhookWindowsHookEx(hHook)  '一旦MsgBox被改变了位置或者大小后立刻取消Hook。

        End If

    End Function
    Public Function ShowCenteredMsgBox(A As String, B As Integer) As Integer
        Dim hInst As Integer
        Dim dwThreadId As Integer
        hInst = GetWindowLong(Form1.Handle, GWL_HINSTANCE)
        dwThreadId = GetCurrentThreadId()
        HookProc = AddressOf WinProc2
        ' The hook has to exist before MsgBox runs, because MsgBox does not return until the box
        ' is closed; passing the current thread id limits the hook to windows of this thread.
        hHook = SetWindowsHookEx(WH_CBT, HookProc, hInst, dwThreadId)
        ShowCenteredMsgBox = MsgBox(A, B)
    End Function
End Module
