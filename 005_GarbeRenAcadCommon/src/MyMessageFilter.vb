Imports System


Imports System.Windows.Forms
Imports System.Windows.Input

''' <summary>
''' Once registered with Application.AddMessageFilter, this records an Escape press for a long
''' task to poll.
''' </summary>
Public Class MyMessageFilter
    Implements IMessageFilter

    'Required Constant for the PreFilterMessage Method.
    Public Const WM_KEYDOWN As Integer = &H100

    'Will return a True/False value if Cancel was pressed.
    Public bCanceled As Boolean = False

    Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage

        'Check for a keydown event.
        If m.Msg = WM_KEYDOWN Then
            'Get the Keys enumaration value of the key that was pressed.
            Dim KeyCode As Keys = CType(m.WParam.ToInt32 And Convert.ToInt32(Keys.KeyCode), Keys)

            'Check this is a Keydown message and that the key pressed is Escape.
            If m.Msg = WM_KEYDOWN AndAlso KeyCode = Keys.Escape Then
                ' The flag is never reset here, so the caller must clear it.
                bCanceled = True
            End If
            ' Every key-down is swallowed, not just Escape.
            Return True
        End If

        Return False
    End Function

End Class
