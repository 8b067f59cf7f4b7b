Imports System.Windows.Forms

Public Enum WID_MESSAGE
  WID_END_OF_TRAIN_MSG = 1
  WID_WHEEL_MSG = 2
  WID_START_OF_TRAIN_MSG = 3
End Enum

Public Class WMReader

  Declare Auto Function RegisterWindowMessage Lib "user32.dll" Alias "RegisterWindowMessage" _
      (ByVal lpString As String) As Int32
  ''' <summary>
  ''' Message ID shared by all readers, assigned once by the shared constructor before any instance
  ''' handles messages.
  ''' </summary>
  Shared messageUID As Int32

  ''' <summary>
  ''' Messages whose ID differs from the registered one are ignored, so callers can pass every
  ''' message from their window procedure.
  ''' </summary>
  Public Sub ProcessWM(ByVal m As Message)
    If m.Msg = messageUID Then
      ProcessParams(m.WParam.ToInt32(), m.LParam.ToInt32())
    End If
  End Sub

  Private Sub ProcessParams(wParam As Int32, lParam As Int32)
    ' Bits 12–15 of wParam select the event, e.g. &H3000 gives 3, start of train; values other
    ' than 1–3 raise nothing.
    Dim messageType As WID_MESSAGE = wParam >> 12 And &HF
    Select Case messageType
      Case WID_MESSAGE.WID_START_OF_TRAIN_MSG
        RaiseEvent OnStartTrain(lParam)
      Case WID_MESSAGE.WID_WHEEL_MSG
        RaiseEvent OnWheel(lParam)
      Case WID_MESSAGE.WID_END_OF_TRAIN_MSG
        RaiseEvent OnEndTrain(lParam)
    End Select
  End Sub

  Shared Sub New()
    ' Every process registering this same string receives the same message ID.
    messageUID = RegisterWindowMessage("6F17025F-CDD2-4eac-8C45-C7B1564BD120")
  End Sub
  ''' <summary>
  ''' Generates an event when wheel detected
  ''' </summary>
  Public Event OnWheel(ByVal lParam As Integer)
  Public Event OnStartTrain(ByVal lParam As Integer)
  Public Event OnEndTrain(ByVal lParam As Integer)
End Class
