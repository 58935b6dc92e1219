' Groups a folder business item with the data classes used for information and question prompts,
' and with a helper that runs actions on an IInteractive. FolderElement fills its translation code
' and solution GUID from its own identity when it is created. The prompt classes carry a title,
' message, replacement table and flag; the ask variants add button captions and a typed default
' answer. AskForManyResult pairs an answer with an apply-to-many flag. IInteractiveHelper runs an
' action, either directly or awaited, and hands any exception to the same IInteractive's
' OnException, writing to a trace source if that handler itself throws.
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Diagnostics.Extensions

Public Class FolderElement
    Inherits BusinessItem

    ''' <summary>
    ''' The two Translation properties are written with Properties.Item rather than added, so they
    ''' must already exist when this runs. The code becomes the item's own GUID.
    ''' </summary>
    Protected Overrides Sub OnCreate()

        Properties.Item("Translation_Code").Value = Me.GUID
        Properties.Item("Translation_BusinessSolution_Guid").Value = Me.BusinessSolution.GUID
    End Sub

End Class

Public Class ShowInformationInfo

    ''' <summary>
    ''' Every prompt starts with the title "Prime" unless the caller sets another.
    ''' </summary>
    Public Sub New()
        Title = "Prime"
    End Sub
    Public Property Title As String
    Public Property Message As String
    Public Property ReplaceTable As IDictionary
    Public Property IsExclamation As Boolean

End Class

Public Class AskInformationInfo(Of TResult As Structure)
    Inherits ShowInformationInfo
    Public Property ButtonCaptions As IEnumerable(Of String)
    Public Property [Default] As TResult
End Class

Public Class AskForManyInformationInfo(Of TResult As Structure)
    Inherits ShowInformationInfo
    Public Property ButtonCaptions As IEnumerable(Of String)
    Public Property [Default] As AskForManyResult(Of TResult)
End Class

Public Class AskForManyResult(Of TResult As Structure)
    Implements IEquatable(Of AskForManyResult(Of TResult))

    Public Sub New(ByVal isForMany As Boolean, ByVal result As TResult)
        Me._IsForMany = isForMany
        Me._Result = result
    End Sub

    Public ReadOnly Property IsForMany As Boolean

    Public ReadOnly Property Result As TResult

    ''' <summary>
    ''' Equal only when other is not Nothing, has exactly the same runtime type, and has the same
    ''' flag and result under the value type's Equals. For example, (True, 2) equals (True, 2), but
    ''' (False, 2) does not.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As AskForManyResult(Of TResult)) As Boolean Implements IEquatable(Of AskForManyResult(Of TResult)).Equals
        If other Is Nothing Then
            Return False
        End If

        If Me.GetType() <> other.GetType() Then
            Return False
        End If

        Return Me.IsForMany.Equals(other.IsForMany) AndAlso Me.Result.Equals(other.Result)
    End Function
End Class

Public Class IInteractiveHelper

    Private Const InteractiveErrorMessage As String = "Exception with Interactive"
    ''' <summary>
    ''' A single shared source serves both helpers, and it is used only when OnException itself
    ''' throws.
    ''' </summary>
    Private Shared ReadOnly interactiveTraceSource As New Diagnostics.TraceSource("LegacyTraceSource")

    ''' <summary>
    ''' Every exception from action is passed to interactive.OnException together with component.
    ''' All five catch blocks do the same thing, so the narrower exception types are handled exactly
    ''' like the final Exception clause. If OnException throws, the original exception ex, not the
    ''' handler's, is written to the trace, and nothing is rethrown to the caller.
    ''' </summary>
    Public Shared Sub ExecuteAsInteractive(Of TInteractive As IInteractive)(ByVal interactive As TInteractive,
                                                                            ByVal action As Action(Of TInteractive),
                                                                            ByVal component As Object)
        Try
            action(interactive)
        Catch ex As Nortavex.LocalizableException
            Try
                interactive.OnException(ex, component)
            Catch exLog As Exception
                interactiveTraceSource.Error1(ex, InteractiveErrorMessage)
            End Try
        Catch ex As BusinessObjects.BW2DataException
            Try
                interactive.OnException(ex, component)
            Catch exLog As Exception
                interactiveTraceSource.Error1(ex, InteractiveErrorMessage)
            End Try
        Catch ex As BW2Global.SessionException
            Try
                interactive.OnException(ex, component)
            Catch exLog As Exception
                interactiveTraceSource.Error1(ex, InteractiveErrorMessage)
            End Try
        Catch ex As BW2Global.BW2Exception
            Try
                interactive.OnException(ex, component)
            Catch exLog As Exception
                interactiveTraceSource.Error1(ex, InteractiveErrorMessage)
            End Try
        Catch ex As Exception
            Try
                interactive.OnException(ex, component)
            Catch exLog As Exception
                interactiveTraceSource.Error1(ex, InteractiveErrorMessage)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Routes exceptions the same way as ExecuteAsInteractive, but for an awaited action.
    ''' Exceptions raised after the action's first await also surface at the Await and are handled
    ''' here, so the returned task completes without a fault once OnException or the trace has dealt
    ''' with them.
    ''' </summary>
    Public Shared Async Function ExecuteAsInteractiveAsync(Of TInteractive As IInteractive)(ByVal interactive As TInteractive,
                                                                            ByVal [action] As Func(Of TInteractive, Task),
                                                                            ByVal component As Object) As Task
        Try
            Await [action](interactive)
        Catch ex As Nortavex.LocalizableException
            Try
                interactive.OnException(ex, component)
            Catch exLog As Exception
                interactiveTraceSource.Error1(ex, InteractiveErrorMessage)
            End Try
        Catch ex As BusinessObjects.BW2DataException
            Try
                interactive.OnException(ex, component)
            Catch exLog As Exception
                interactiveTraceSource.Error1(ex, InteractiveErrorMessage)
            End Try
        Catch ex As BW2Global.SessionException
            Try
                interactive.OnException(ex, component)
            Catch exLog As Exception
                interactiveTraceSource.Error1(ex, InteractiveErrorMessage)
            End Try
        Catch ex As BW2Global.BW2Exception
            Try
                interactive.OnException(ex, component)
            Catch exLog As Exception
                interactiveTraceSource.Error1(ex, InteractiveErrorMessage)
            End Try
        Catch ex As Exception
            Try
                interactive.OnException(ex, component)
            Catch exLog As Exception
                interactiveTraceSource.Error1(ex, InteractiveErrorMessage)
            End Try
        End Try
    End Function

End Class
