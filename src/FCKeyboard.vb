Imports System.Windows.Controls
Imports Microsoft.SmallBasic
Imports Microsoft.SmallBasic.Library
Imports System.ComponentModel

''' <summary>
''' Keyboard Control
''' </summary>
<SmallBasicType()> _
Public Module FCKeyboard

  ''' <summary>
  ''' Is the Shift key currently pressed? (True or False).
  ''' </summary>
  Public ReadOnly Property IsShiftPressed As Primitive
    Get
      ' Read live at each call, not tracked by events; the Boolean becomes the Small Basic text
      ' "True" or "False".
      Return My.Computer.Keyboard.ShiftKeyDown
    End Get
  End Property

  ''' <summary>
  ''' Is the Ctrl key currently pressed? (True or False).
  ''' </summary>
  Public ReadOnly Property IsControlPressed As Primitive
    Get
      Return My.Computer.Keyboard.CtrlKeyDown
    End Get
  End Property

  ''' <summary>
  ''' Is Alt key currently pressed? (True or False).
  ''' </summary>
  Public ReadOnly Property IsAltPressed As Primitive
    Get
      Return My.Computer.Keyboard.AltKeyDown
    End Get
  End Property

  ''' <summary>
  ''' Last Key pressed
  ''' </summary>
  Public ReadOnly Property LastReceivedKey() As Primitive
    Get
      ' Only keys received by the Small Basic graphics window are reported.
      Return GraphicsWindow.LastKey
    End Get
  End Property

  ''' <summary>
  ''' Sends Key(s) to the active window application.
  ''' </summary>
  ''' <param name="KeysToSend">Specific key strokes. Special keys are written with "{ }" "+" "(" ")" "^" "~"</param>
  Private Sub SendKeys(ByVal KeysToSend As Primitive)

    ' Keystrokes go to whichever window has focus when this runs.
    My.Computer.Keyboard.SendKeys(KeysToSend)

  End Sub

End Module
