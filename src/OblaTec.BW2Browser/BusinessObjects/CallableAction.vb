Namespace BusinessObjects
    ''' <summary>
    ''' An attribute for functions exported to users as callable actions
    ''' </summary>
    <Serializable(), AttributeUsage(AttributeTargets.Method)>
    Public Class CallableAction
        Inherits Attribute

        ''' <summary>
        ''' Stays None when the attribute is applied without a mode. There is no setter, so the
        ''' value is fixed once the attribute is built.
        ''' </summary>
        Private m_mode As CallableActionMode = CallableActionMode.None

        ''' <summary>
        ''' Builds a CallableAction attribute for a function
        ''' </summary>
        ''' <param name="ActionMode">The modes for which this function appears in the callable actions list</param>
        Public Sub New(Optional ActionMode As CallableActionMode = CallableActionMode.None)
            ' AttributeUsage leaves AllowMultiple off, so a method carries at most one
            ' CallableAction and a single mode value.
            m_mode = ActionMode
        End Sub

        ''' <summary>
        ''' Builds a CallableAction attribute that also names the action by a key of its own (e.g.
        ''' "FORWARD_ATTACHMENT"); the action lists read only its modes.
        ''' </summary>
        Public Sub New(ActionMode As CallableActionMode, ActionKey As String)
            Me.New(ActionMode)
        End Sub

        ''' <summary>
        ''' Returns the modes for which this function appears in the callable actions list
        ''' </summary>
        Public ReadOnly Property ActionMode As CallableActionMode
            Get
                Return m_mode
            End Get
        End Property

    End Class

    ''' <summary>
    ''' An attribute for functions exported to on CallableAction. 
    ''' Allows to redirect the action with callableActionKey to 
    ''' the function referenced by this attribute.
    ''' This can be usefull for redirection in cross-branch usage
    ''' </summary>
    <Serializable(), AttributeUsage(AttributeTargets.Method)>
    Public MustInherit Class CallableActionRedirection
        Inherits Attribute

        ''' <summary>
        ''' Redirects the callable action to the function referenced by this attribute
        ''' </summary>
        Public MustOverride Sub Redirect(ByVal actionKey As String, ByVal ids As Long(), ByVal boids As Long(), ByVal caption As String, ByVal actionmode As CallableActionMode)


    End Class
End Namespace
