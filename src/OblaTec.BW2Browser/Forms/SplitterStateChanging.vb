' Carries a splitter position and state change as a control event, named VerticalSplitter or
' HorizontalSplitter by orientation.
Namespace Forms
Public Class SplitterStateChanging

    Inherits OblaTec.BW2Browser.Forms.ControlEventArg

#Region "Constructor"
    Public Sub New(ByVal isVerticalSplitter As Boolean, ByVal position As Integer, ByVal state As SplitterState)
        MyBase.New(IIf(isVerticalSplitter, "VerticalSplitter", "HorizontalSplitter").ToString, Nothing)
        Me.Argument("Position") = position
        Me.Argument("State") = state
    End Sub
#End Region


    ''' <summary>
    ''' Position and State read and write the same Argument entries that the constructor fills, so
    ''' the argument map stays the single store.
    ''' </summary>
    Public Property Position() As Integer
        Get
            Return Me.Argument("Position")
        End Get
        Set(ByVal Value As Integer)
            Me.Argument("Position") = Value
        End Set
    End Property

    Public Property State() As SplitterState
        Get
            Return Me.Argument("State")
        End Get
        Set(ByVal Value As SplitterState)
            Me.Argument("State") = Value
        End Set
    End Property
End Class
End Namespace
