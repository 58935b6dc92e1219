' Extends TextBox so that each window message is counted and, once disposal has begun, no longer
' reaches the base control. A running text log stores entries stamped with the time and the
' message count.
Imports System.Windows.Forms

Namespace Controls
Public Class BW2TextBoxControl
    Inherits System.Windows.Forms.TextBox
    Private msgcnt As Long = 0
    Private m_hist As String = ""
    Private m_disp As Boolean = False

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        msgcnt += 1
        ' The count rises even for messages that are then dropped, so history stamps reflect every
        ' message seen.
        If m_disp OrElse Me.IsDisposed Then Exit Sub
        Try
            MyBase.WndProc(m)
        Catch ex As Exception
            Throw
        End Try
    End Sub
    Public Overrides Function PreProcessMessage(ByRef msg As System.Windows.Forms.Message) As Boolean
        If m_disp OrElse Me.IsDisposed Then Return False
        Try
            Return MyBase.PreProcessMessage(msg)
        Catch ex As Exception
            ' Exceptions from key preprocessing are swallowed and the key is reported as not
            ' handled.
            Return False
        End Try
    End Function


    Public Sub AddHistory(ByVal text As String)
        ' An entry reads like 14:05:09.123.0042 text, with msgcnt padded to four digits after the
        ' millisecond time.
        m_hist &= Date.Now.ToString("HH:mm:ss.fff") & "." & msgcnt.ToString("0000") & " " & text & vbCrLf
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Set before base disposal so messages arriving during teardown are dropped by WndProc.
        m_disp = True
        AddHistory("Dispose(" & disposing & ")")
        MyBase.Dispose(disposing)
    End Sub

    Private m_SendAllKeys As Boolean = False
    Public Property SendAllKeyEvents() As Boolean
        Get
            Return m_SendAllKeys
        End Get
        Set(value As Boolean)
            m_SendAllKeys = value
        End Set
    End Property

    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        ' When set, every key, including Tab and arrows, goes to this box instead of being used
        ' for focus navigation.
        If m_SendAllKeys Then Return True
        Return MyBase.IsInputKey(keyData)
    End Function
End Class
End Namespace
