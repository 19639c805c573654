Imports System.Runtime.InteropServices

''' <summary>
''' Raises events for windows being created, activated or destroyed on the hooked thread.
''' </summary>
Public Class WindowsHook

  Public Structure Point
    Public x As Integer
    Public y As Integer
  End Structure
  Public Structure MouseHookStruct
    Public pt As Point
    Public hwnd As Integer
    Public wHitTestCode As Integer
    Public dwExtraInfo As Integer
  End Structure

  ' Enum for Hook Type
  Public Enum HookTypes As Integer
    WH_JOURNALRECORD = 0
    WH_JOURNALPLAYBACK = 1
    WH_KEYBOARD = 2
    WH_GETMESSAGE = 3
    WH_CALLWNDPROC = 4
    WH_CBT = 5
    WH_SYSMSGFILTER = 6
    WH_MOUSE = 7
    WH_HARDWARE = 8
    WH_DEBUG = 9
    WH_SHELL = 10
    WH_FOREGROUNDIDLE = 11
    WH_CALLWNDPROCRET = 12
    WH_KEYBOARD_LL = 13
    WH_MOUSE_LL = 14
  End Enum

  Public Enum HookCodes As Integer
    HCBT_MOVESIZE = 0
    HCBT_MINMAX = 1
    HCBT_QS = 2
    HCBT_CREATEWND = 3
    HCBT_DESTROYWND = 4
    HCBT_ACTIVATE = 5
    HCBT_CLICKSKIPPED = 6
    HCBT_KEYSKIPPED = 7
    HCBT_SYSCOMMAND = 8
    HCBT_SETFOCUS = 9
  End Enum

  ' Structure Required for CBTHook
  Public Structure CBTActivateStruct
    Public fMouse As Boolean
    Public hWndActivate As IntPtr
  End Structure
  ' Public declarations
  Public Declare Auto Function SetWindowsHookEx Lib "User32.dll" (ByVal idHook As Integer, ByVal HookProc As CallBack, ByVal hInstance As IntPtr, ByVal wParam As Integer) As Integer
  Public Declare Auto Function CallNextHookEx Lib "User32.dll" (ByVal idHook As Integer, ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
  Public Declare Auto Function UnhookWindowsHookEx Lib "User32.dll" (ByVal idHook As Integer) As Boolean

  Public Delegate Function CallBack(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer

#Region "Events"
  Public Class WindowsHooksEventArgs
    Public nCode As HookCodes
    Public wParam As IntPtr
    Public lParam As IntPtr
    Public Sub New(ByVal nCode As HookCodes, ByVal wParam As IntPtr, ByVal lParam As IntPtr)
      Me.nCode = nCode
      Me.wParam = wParam
      Me.lParam = lParam
    End Sub

    Public ReadOnly Property Control() As Windows.Forms.Control
      Get
        ' Returns Nothing when the handle does not belong to a Windows Forms control, such as a
        ' system dialog.
        Return Windows.Forms.Control.FromHandle(Me.wParam)
      End Get
    End Property

  End Class

  Public Class WindowsHooksActivatedEventArgs
    Inherits WindowsHooksEventArgs

    Public CBTActivateStruct As CBTActivateStruct
    Public Sub New(ByVal nCode As HookCodes, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByVal CBTActivateStruct As CBTActivateStruct)
      MyBase.New(nCode, wParam, lParam)
      Me.CBTActivateStruct = CBTActivateStruct
    End Sub

  End Class


  ' Declare the event
  Public Event WindowCreated(ByVal sender As Object, ByVal e As WindowsHooksEventArgs)
  Public Event WindowDestroyed(ByVal sender As Object, ByVal e As WindowsHooksEventArgs)
  Public Event WindowActivated(ByVal sender As Object, ByVal e As WindowsHooksActivatedEventArgs)
#End Region


  ' Declare variables
  Private hHook As Integer = 0
  ''' <summary>
  ''' Keeping the delegate in a field stops the garbage collector from reclaiming it while the
  ''' native hook still calls it; a collected delegate would crash the callback.
  ''' </summary>
  Private CallBackMethod As New CallBack(AddressOf Me.HookEventCallBack)


  Public ReadOnly Property IsHooked() As Boolean
    Get
      If hHook = 0 Then Return False Else Return True
    End Get
  End Property

  Public Function Hook() As Boolean
    If hHook.Equals(0) Then
      ' With no module handle and the current thread id, this is a thread hook: only windows of
      ' the thread that calls Hook are reported, so call it from the UI thread. If already
      ' hooked, Hook returns True without installing a second hook.
      hHook = SetWindowsHookEx(HookTypes.WH_CBT, CallBackMethod, IntPtr.Zero, AppDomain.GetCurrentThreadId)
      If hHook.Equals(0) Then
        Throw New HookException("Failed to Hook")
      End If
    End If
    Return True
  End Function

  Public Function UnHook() As Boolean
    If Me.UnhookWindowsHookEx(Me.hHook).Equals(False) Then
      Throw New HookException("Failed to UnHook")
    End If
    ' The handle is cleared only after a successful unhook, so IsHooked stays True when UnHook
    ' throws.
    Me.hHook = 0
    Return True
  End Function

  <DebuggerStepThrough()> _
  Private Function HookEventCallBack(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
    Try
      ' Negative codes must be passed on untouched, without processing.
      If nCode < 0 Then
        Return CallNextHookEx(hHook, nCode, wParam, lParam)
      End If

      ' Check the code passed in to see if it is a value that
      ' they are looking for.
      If nCode = 5 Then
        ' HCBT_ACTIVATE is the only thing that we are looking for.
        ' It notifies us that a window is about to be activated
        ' wParam contains the window about to be activated
        Dim CBTActivateStruct As CBTActivateStruct
        ' For HCBT_ACTIVATE, lParam points to a native activate structure, so CBTActivateStruct
        ' must keep this field order and layout.
        CBTActivateStruct = Marshal.PtrToStructure(lParam, CBTActivateStruct.GetType())
        RaiseEvent WindowActivated(Me, New WindowsHooksActivatedEventArgs(HookCodes.HCBT_ACTIVATE, wParam, lParam, CBTActivateStruct))
      ElseIf nCode = 3 Then
        ' Another important CBT Message Code is
        ' HCBT_CREATEWND.  That is sent before a window is created
        RaiseEvent WindowCreated(Me, New WindowsHooksEventArgs(HookCodes.HCBT_CREATEWND, wParam, lParam))

      ElseIf nCode = 4 Then
        ' The HCBT_DESTROYWND notifies you that a window is about to
        ' be destroyed.
        RaiseEvent WindowDestroyed(Me, New WindowsHooksEventArgs(HookCodes.HCBT_DESTROYWND, wParam, lParam))
      End If

      'Return the default value to ensure that other applications can use it
      Return CallNextHookEx(hHook, nCode, wParam, lParam)
    Catch ex As Exception
      ' Exceptions, including those thrown by event handlers, stop here because they cannot
      ' cross back into native code; returning 0 lets the window operation go ahead.
      Return 0
    End Try
  End Function

  ' Exception Class
  Public Class HookException
    Inherits System.Exception
    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(ByVal Message As String)
      MyBase.New(Message)
    End Sub
    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
      MyBase.New(Message, InnerException)
    End Sub

  End Class

End Class
