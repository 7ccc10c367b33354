' Installs a keyboard hook on the calling thread only, whose callback KeyHandler passes every
' keystroke it sees on to the next hook in the chain. SetHook and ReleaseHook share HookHandle and
' isHooked, so SetHook must run before ReleaseHook, and a repeated SetHook is ignored until
' ReleaseHook clears the flag. StartShortcuts and StopShortcuts simply call these two. HandleKeys
' maps the Delete and Backspace key codes to Protection routines, and isKeyDown reads a key's live
' state.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports AddinExpress.MSO
Imports System.Windows.Forms
Imports FusionWordAddin.Ribbon.FusionWord

Module KeyboardHook

   ' Windows Hook Constants
   Private Const WH_KEYBOARD As Integer = 2
   ' Flags used by the KeyStroke Event ..
   Private Const FLAG_PREVIOUSSTATE As Integer = &H40000000
   ''' <summary>
   ''' As an Integer this literal is negative (the sign bit), so masking lParam with it isolates bit
   ''' 31, which is set when the key is being released.
   ''' </summary>
   Private Const FLAG_TRANSITIONSTATE As Integer = &H80000000
   Private Const FLAG_CONTEXT As Integer = &H20000000
   ''' <summary>
   ''' The low 16 bits of a keystroke's lParam hold its repeat count.
   ''' </summary>
   Private Const FLAG_REPEAT As Integer = &HFFFF
   ' Process Constants..
   Private Const HC_NOREMOVE As Integer = &H3
   Private hWndPPT As Integer
   Public Declare Function UnhookWindowsHookEx Lib "user32" (ByVal hHook As Integer) As Integer
   Public Declare Function SetWindowsHookEx Lib "user32" Alias "SetWindowsHookExA" (ByVal idHook As Integer, ByVal lpFn As KeyboardProcDelegate, ByVal hmod As Integer, ByVal dwThreadId As Integer) As Integer
   Public Declare Function CallNextHookEx Lib "user32" (ByVal hHook As Integer, ByVal nCode As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
   Public Declare Function GetModuleHandle Lib "kernel32" Alias "GetModuleHandleA" (ByVal lpModuleName As String) As Integer
   Public Declare Function GetCurrentThreadId Lib "kernel32" () As Integer
   Public Declare Function GetKeyState Lib "user32" (ByVal nVirtKey As Integer) As Integer
   ''' <summary>
   ''' Zero means SetWindowsHookEx failed; the same value is handed to CallNextHookEx and
   ''' UnhookWindowsHookEx.
   ''' </summary>
   Private HookHandle As Integer
   ''' <summary>
   ''' Keeping the delegate in a module field keeps it reachable while Windows holds its callback
   ''' pointer; if it were collected, the next keystroke would call into freed code.
   ''' </summary>
   Private KeyHookDelegate As KeyboardProcDelegate
   Private isHooked As Boolean

   '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
   ' Initializes and Sets the Hook, therefore firing the Event..
   Public Sub SetHook()
      'if already set then do not set again
      If isHooked Then
         ' Without this guard a second hook would be installed and the first handle overwritten,
         ' leaving it impossible to unhook.
         Exit Sub
      End If
      ' Create the Delegate..
      KeyHookDelegate = New KeyboardProcDelegate(AddressOf KeyHandler)
      ' Set the Hook        
      Dim AppThread As Integer = GetCurrentThreadId()
      Dim AppDomain As Integer = GetModuleHandle(vbNullString)
      ' A zero module handle with the current thread's id limits the hook to keystrokes delivered
      ' to this thread.
      HookHandle = SetWindowsHookEx(WH_KEYBOARD, KeyHookDelegate, 0, AppThread)
      ' On failure isHooked stays False, so a later SetHook tries again.
      If HookHandle <> 0 Then
         isHooked = True
      End If
   End Sub
   ' Releases the Hook, therefore Detaching the Event..
   Public Sub ReleaseHook()
      UnhookWindowsHookEx(HookHandle)
      ' Cleared whatever UnhookWindowsHookEx returns, so the next SetHook installs a new hook.
      isHooked = False
   End Sub
   '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
   '             Encapsulated Methods .. /.. Delegates ..
   Function KeyHandler(ByVal lCode As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
      Dim keyState As Integer = 0
      Try
         ' Negative codes must be forwarded untouched. HC_NOREMOVE (3) marks a message that was
         ' only peeked, so it will arrive again.
         If (lCode < 0) Or (lCode = HC_NOREMOVE) Then ' if we cannot process it..
            keyState = CallNextHookEx(HookHandle, lCode, wParam, lParam)
            Return keyState
         Else
            ' Check the Previous State of the Key.. & TransitionState
            If (lParam And FLAG_PREVIOUSSTATE) = 0 And (lParam And FLAG_TRANSITIONSTATE) = 0 Then
               ' Both flags clear means a fresh press, with the key up before and going down now.
               keyState = CallNextHookEx(HookHandle, lCode, wParam, lParam)
            Else
               ' Key releases and auto-repeats go on to the next hook too.
               keyState = CallNextHookEx(HookHandle, lCode, wParam, lParam)
            End If
         End If
      Catch ex As Exception
         ' After an exception keyState is still 0, and that 0 becomes the hook's return value.
         MsgBox("Error in keylogging: " + ex.Message)
      End Try
      Return keyState
   End Function
   ''' <summary>
   ''' Only virtual-key 46 (Delete) and 8 (Backspace) reach Protection. Any other key returns False,
   ''' so the initial True is always replaced.
   ''' </summary>
   Public Function HandleKeys(ByVal wParam As Integer) As Boolean
      Dim lResult As Boolean = True
      Select Case wParam
         Case 46 'PPT_VK_DELETE
            lResult = Protection.ProtectDelete()
         Case 8 'PPT_VK_BACKSPACE
            lResult = Protection.ProtectBackSpace()
         Case Else
            lResult = False
      End Select
      Return lResult
   End Function
   Public Function isKeyDown(ByRef KeyCode As Long) As Boolean
      ' GetKeyState sets the high-order bit while a key is down, which makes the result negative.
      If GetKeyState(CInt(KeyCode)) < 0 Then
         isKeyDown = True
      Else
         isKeyDown = False
      End If
   End Function
   ''' <summary>
   ''' Parameters follow the keyboard hook procedure: the hook code, the virtual-key code, and the
   ''' keystroke flags and repeat count.
   ''' </summary>
   Friend Delegate Function KeyboardProcDelegate(ByVal nCode As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
   Public Sub StartShortcuts()
      SetHook()
   End Sub
   Public Sub StopShortcuts()
      ReleaseHook()
   End Sub


   ''' <summary>
   ''' Fixed message texts kept in this module as public constants.
   ''' </summary>
   Public Const msgErrorRegShortcut As String = "One of the shortcuts used by Fusion could not be registered: "
   Public Const msgDoneRegShortcuts As String = "Fusion Powerpoint shortcuts started."
   Public Const msgDoneUnregShortcuts As String = "Fusion Powerpoint shortcuts stopped."
   Public Const msgCouldNotRegShortcuts As String = _
       "There was a problem registering the Fusion shortcuts for Powerpoint." & vbCrLf & vbCrLf & "The shortcuts are not activated."
   Public Const msgSCCannotFindMenu As String = "The shortcut could not find its target control." & vbCrLf & "Try restoring the Fusion menu and toolbar by unloading and re-loading the Fusion add-in."
   Public Const msgSCCannotFindButton As String = "The shortcut could not find its target control." & vbCrLf & "Try restoring the Fusion menu and toolbar by unloading and re-loading the Fusion add-in."

End Module
