' Gathers the public static methods of a given name and argument types declared at each level of a
' type's inheritance chain, then calls them all in order or one level at a time. While
' ForceInvokeAll or CallRecursive runs, the instance sits on a shared per-thread stack, so static
' code called from those methods can reach it through InvokeBaseClass, InvokeRecursive,
' AbortInvoke, Item and ExecutingType. InvokeBaseClass and InvokeRecursive throw
' InvalidOperationException when the thread has no active instance. BW2CancelledException ends a
' ForceInvokeAll chain quietly unless it wraps another exception, which is rethrown.
Imports System.Reflection
Imports System.Threading

Namespace Tools
Public Class ReflectionInfo

    Private m_type As Type
    Private m_portal As Portal


    ''' <summary>
    ''' After the constructor, index 0 holds the method from the most basic type that declares one,
    ''' and the last index holds the one from t itself.
    ''' </summary>
    Private m_methods As New ArrayList
    Private m_args As Object()
    ''' <summary>
    ''' The constructor sets this to the last index, or to -1 when no method matched.
    ''' </summary>
    Private m_CurrentMethod As Integer = -1
    ''' <summary>
    ''' Shared by all instances and threads, keyed by thread; every access is under SyncLock on this
    ''' object.
    ''' </summary>
    Private Shared m_callStack As New MultiValueHashtable(True)
    Private m_abort As Boolean = False
    Sub New(ByVal t As Type, ByVal portal As Portal, ByVal methodname As String, ByVal args() As Object)
        m_type = t
        m_portal = portal
        m_args = args

        ' Methods are matched on the runtime types of args.
        Dim innerargs As Type() = Type.GetTypeArray(args)

        Do While Not t Is Nothing
            ' DeclaredOnly makes each level contribute only its own declaration; IgnoreCase lets
            ' the name match in any case.
            Dim m As MethodInfo = t.GetMethod(methodname, BindingFlags.Static Or BindingFlags.IgnoreCase Or BindingFlags.DeclaredOnly Or BindingFlags.Public, Nothing, innerargs, Nothing)
            If Not m Is Nothing Then
                m_methods.Add(m)
            End If
            t = t.BaseType
        Loop

        m_methods.Reverse()
        m_CurrentMethod = m_methods.Count - 1
    End Sub

    ''' <summary>
    ''' The default order runs from the derived type down to the base; InverseDirection runs base
    ''' first. Each method is invoked with no target and the same args array, and m_CurrentMethod
    ''' tracks which one is running so the shared helpers act on it. After a full default run it
    ''' ends at -1: with three methods the loop runs 2, 1, 0 and then steps past.
    ''' </summary>
    Sub ForceInvokeAll(Optional ByVal InverseDirection As Boolean = False)
        'Used by Business Object InitData etc... Raiseevent style, but reverse order call
        Try

            SyncLock m_callStack
                m_callStack.Add(Thread.CurrentThread, Me)
            End SyncLock

            ' Cleared first so an abort from an earlier run does not stop this one.
            m_abort = False

            If InverseDirection Then
                'first index to last index

                For i As Integer = 0 To m_methods.Count - 1
                    m_CurrentMethod = i
                    CType(m_methods(m_CurrentMethod), MethodInfo).Invoke(Nothing, m_args)
                    If m_abort Then Exit For
                Next
            Else
                'from last index downto first
                For m_CurrentMethod = m_methods.Count - 1 To 0 Step -1
                    CType(m_methods(m_CurrentMethod), MethodInfo).Invoke(Nothing, m_args)
                    If m_abort Then Exit For
                Next

            End If

        Catch ex As TargetInvocationException When TypeOf ex.InnerException Is BusinessObjects.BW2CancelledException
            ' A cancellation with no inner cause is swallowed, so the remaining methods are
            ' skipped without an error.
            If Not ex.InnerException.InnerException Is Nothing Then Throw ex.InnerException.InnerException
            'Do nothing to not let other userdefined events continue executing (ReflectioInfo.AbortInvokeChain)
        Catch ex As BusinessObjects.BW2CancelledException
            If Not ex.InnerException Is Nothing Then Throw ex.InnerException
            'Do nothing to not let other userdefined events continue executing (ReflectioInfo.AbortInvokeChain)
        Finally
            SyncLock m_callStack
                m_callStack.Remove(Thread.CurrentThread, Me)
            End SyncLock

        End Try

    End Sub

    ''' <summary>
    ''' Takes effect only after the running method returns; the loop checks the flag between calls.
    ''' </summary>
    Sub AbortInvokeChain()
        m_abort = True
    End Sub

    ''' <summary>
    ''' Calls the method at the current position again with the same arguments, pushing this
    ''' instance once more so nested shared calls still find it.
    ''' </summary>
    Sub CallRecursive()
        'Used in properties, 
        If m_CurrentMethod >= 0 Then
            Try
                SyncLock m_callStack
                    m_callStack.Add(Thread.CurrentThread, Me)
                End SyncLock

                CType(m_methods(m_CurrentMethod), MethodInfo).Invoke(Nothing, m_args)
            Catch ex As TargetInvocationException
                Throw ex.InnerException
            Finally
                SyncLock m_callStack
                    m_callStack.Remove(Thread.CurrentThread, Me)
                End SyncLock
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Steps one level toward the base and invokes it without restoring the position. Example: with
    ''' three methods at position 2, calls invoke 1 and then 0, and a third does nothing. It does
    ''' not push onto m_callStack, so it relies on the instance already being there.
    ''' </summary>
    Friend Sub CallBaseClass()
        'Used in Events to call the lowest call base class. Used for raising the Change() event to BO property.
        'Raiseevent style :)
        If m_CurrentMethod > 0 Then
            m_CurrentMethod -= 1
            Try
                CType(m_methods(m_CurrentMethod), MethodInfo).Invoke(Nothing, m_args)
            Catch ex As TargetInvocationException
                Throw ex.InnerException
            End Try

        End If
    End Sub

    Private Shared ReadOnly Property m_ReflectionInfo() As ReflectionInfo
        Get
            SyncLock m_callStack
                ' The most recently pushed instance for this thread is the active one.
                Return CType(m_callStack.LastItem(Thread.CurrentThread), ReflectionInfo)
            End SyncLock
        End Get
    End Property

    'Lowestlever = Current
    Shared Sub InvokeBaseClass()
        ' Only works while ForceInvokeAll or CallRecursive has this thread's instance on the
        ' stack.
        Dim c As ReflectionInfo = Nothing
        SyncLock m_callStack
            c = m_ReflectionInfo
        End SyncLock
        If Not (c Is Nothing) Then
            c.CallBaseClass()
        Else : Throw New InvalidOperationException("Invoking unprotected shared base class method")
        End If
    End Sub
    Shared Sub InvokeRecursive()

        Dim c As ReflectionInfo = Nothing
        SyncLock m_callStack
            c = m_ReflectionInfo
        End SyncLock
        If Not (c Is Nothing) Then
            c.CallRecursive()
        Else : Throw New InvalidOperationException("Invoking unprotected shared method")
        End If
    End Sub
    Shared Sub AbortInvoke()
        ' Reaches the active instance directly, with no Nothing check.
        m_ReflectionInfo.AbortInvokeChain()
    End Sub


    Shared ReadOnly Property Item() As Hashtable
        <System.Diagnostics.DebuggerHidden()> _
        Get
            'Deprecated property, remove from testing code
            SyncLock m_callStack
                ' Returns the active instance's own m_ht, so each ReflectionInfo carries a
                ' separate table.
                If m_callStack.ContainsKey(Thread.CurrentThread) Then
                    Return m_ReflectionInfo.m_ht
                End If
            End SyncLock
            Throw New InvalidOperationException("ReflectionInfo not defined")
        End Get
    End Property

    Shared ReadOnly Property ExecutingType() As Type
        Get
            Dim ri As ReflectionInfo = Nothing
            SyncLock m_callStack
                ri = m_ReflectionInfo
                ' Nothing outside an invocation or when no method is selected.
                If Not ri Is Nothing AndAlso ri.m_CurrentMethod >= 0 Then
                    Return CType(ri.m_methods(ri.m_CurrentMethod), MethodInfo).DeclaringType
                Else
                    Return Nothing
                End If
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Per-instance table exposed through Item.
    ''' </summary>
    Private m_ht As New Hashtable
End Class
End Namespace
