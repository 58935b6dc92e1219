' Keeps a form open until an operation reports completion through InstanceCompletedHandler or
' until 15 seconds have passed since Load. Closing cancels every close request until m_CloseForm
' is set. CloseTimer's tick checks the elapsed time and the flag, then closes the form. The memory
' barriers make a flag set from another thread visible to the tick.
Imports System.ComponentModel
Imports System.Threading

Namespace Forms
    Public Class ModalForm
        Private m_CloseForm As Boolean = False
        Private m_VisibleSince As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Upper limit on how long the form stays open when no completion arrives.
        ''' </summary>
        Private Shared ReadOnly MaxVisibleTime As TimeSpan = TimeSpan.FromSeconds(15.0)

        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

        End Sub

        Private Sub CloseTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
            Thread.MemoryBarrier()
            If DateTime.Now.Subtract(m_VisibleSince) > MaxVisibleTime Then
                m_CloseForm = True
            End If
            If m_CloseForm Then
                Me.Close()
            End If
        End Sub
        Private Sub ModalForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            m_VisibleSince = DateTime.Now
            CloseTimer.Enabled = True
        End Sub
        Private Sub ModalForm_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
            ' This also stops the user from closing the form early.
            If Not m_CloseForm Then
                e.Cancel = True
            End If
        End Sub
        Public Sub InstanceCompletedHandler(ByVal sender As Object, ByVal args As OperationIsCompletedEventArgs)
            Thread.MemoryBarrier()
            ' Only sets the flag; the form closes on the next timer tick.
            m_CloseForm = True
        End Sub
    End Class
End Namespace

Namespace Forms
    Public Class OperationIsCompletedEventArgs
        Inherits EventArgs

        Public ReadOnly Property Exception() As Exception
            Get
                Return _Exception
            End Get
        End Property
        Private _Exception As Exception
        ''' <summary>
        ''' Passes Nothing, so Exception returns Nothing.
        ''' </summary>
        Public Sub New()
            Me.New(Nothing)
        End Sub
        Public Sub New(ByVal exception As Exception)
            _Exception = exception
        End Sub
    End Class
End Namespace
