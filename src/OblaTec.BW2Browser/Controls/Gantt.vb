' A Gantt data control that meets the IFilterable contract by owning a filter toolbar made through
' the application's control factory. The constructor builds and sets up that toolbar,
' FilterToolbar hands it out, and OnDispose releases it with the control. The other filter members
' return fixed values.
Imports OblaTec.BW2Browser.Controls.Filtering.UI


Imports OblaTec.BW2Browser.Classes

Namespace Controls
    <System.ComponentModel.DesignerCategory("DataControls")>
    Public Class Gantt
        Inherits OblaTec.BW2Browser.Forms.Control

        Implements IFilterable

        Private WithEvents m_TB As BW2Browser.Controls.ToolBar
        Private WithEvents m_TB_FilterBar As BW2Browser.Controls.FilterToolbar

        Public Sub New(ByVal Container As BW2Browser.Forms.ControlContainer)
            MyBase.New(Container)
            ' The toolbar is made by its registered name, with this control passed along, and
            ' starts hidden.
            Me.m_TB_FilterBar = Container.App.Controls.CreateInstance("FilterToolbar", Me)
            Me.m_TB_FilterBar.Visible = False
            Me.m_TB_FilterBar.IgnoreRefresh = True
            Me.m_TB_FilterBar.BorderStyle = OblaTec.BW2Browser.Controls.ToolBarBorderStyle.Frame
            ' Width starts at 0; only the height is set, from the current style's bar height.
            Me.m_TB_FilterBar.Size = New System.Drawing.Size(0, Container.App.CurrentStyle.Metrics.BarHeight)
        End Sub

        Protected Overrides Sub OnDispose()
            Me.Dispose()
            ' The filter toolbar was made in the constructor, so it is disposed here too.
            Me.m_TB_FilterBar.Dispose()
        End Sub


        Public ReadOnly Property FilterToolbar As FilterToolbar Implements IFilterable.FilterToolbar
            Get
                Return Me.m_TB_FilterBar
            End Get
        End Property

        Public Function IDColumn() As String Implements IFilterable.IDColumn
            Return ""
        End Function

        Public Function FilterKeys() As String Implements IFilterable.FilterKeys
            Return ""
        End Function

        Public Function FilterWizardConfigurationKey() As String Implements IFilterable.FilterWizardConfigurationKey
            Return ""
        End Function

        Public Function IsMatching(Key As String) As Boolean Implements IFilterable.IsMatching
            Return False
        End Function

    End Class
End Namespace
