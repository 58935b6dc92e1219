' Carries a control event's name together with a bag of named arguments, and offers typed readers
' for boolean and string values. Handled marks the event once and records that in the name.
' ToString gives a sorted, readable dump for tracing.
Option Explicit On
Option Strict On

Namespace Forms
    <DebuggerStepThrough()> _
    Public Class ControlEventArg
        Friend m_EventName As String
        Friend m_Args As Hashtable

        ''' <summary>
        ''' Names of control events, for callers that compare Name with a member's text.
        ''' </summary>
        Public Enum ControlEventNameCode
            Click
        End Enum

        ''' <summary>
        ''' Passed-in arguments are copied into a plain Hashtable, so lookups on them are
        ''' case-sensitive, and later changes to the caller's table do not reach the copy. Without
        ''' arguments, no table exists until the first set, which creates a case-insensitive one.
        ''' </summary>
        Public Sub New(ByVal EventName As String, Optional ByVal Args As Hashtable = Nothing)
            m_EventName = EventName
            If Args Is Nothing Then Return
            m_Args = New Hashtable()
            For Each de As DictionaryEntry In Args
                If TypeOf de.Key Is String Then
                    m_Args(CType(de.Key, String)) = de.Value
                Else
                    m_Args(de.Key) = de.Value
                End If
            Next
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_EventName
            End Get
        End Property

        Default Public Property Argument(ByVal Name As String) As Object
            Get
                ' An event built without arguments reads every name as Nothing.
                If m_Args Is Nothing Then Return Nothing
                Return m_Args(Name)
            End Get
            Set(ByVal Value As Object)
                If m_Args Is Nothing Then m_Args = System.Collections.Specialized.CollectionsUtil.CreateCaseInsensitiveHashtable()
                m_Args(Name) = Value
            End Set
        End Property

        Public ReadOnly Property IsSet(ByVal name As String) As Boolean
            Get
                ' Only a stored Boolean True gives True; a missing or non-Boolean value falls
                ' through to the default False.
                If TypeOf Argument(name) Is [Boolean] Then Return CType(Argument(name), Boolean)
            End Get
        End Property

        Public ReadOnly Property StringArgument(ByVal name As String) As String
            Get
                If TypeOf Argument(name) Is [String] Then Return CType(Argument(name), String)
                Return ""
            End Get
        End Property

        Private m_Handled As Boolean
        Public Property Handled() As Boolean
            Get
                Return m_Handled
            End Get
            Set(ByVal Value As Boolean)
                ' The "Handled." prefix is added only on the first switch to True, so "Click"
                ' becomes "Handled.Click" just once. After that the flag never returns to False.
                If Not m_Handled Then
                    If Value Then
                        m_EventName = "Handled." & m_EventName
                    End If
                End If
                m_Handled = If(m_Handled, True, Value)
            End Set
        End Property

        Public Function GetArguments() As String
            Dim s As String = ""
            If Not (m_Args Is Nothing) Then
                Dim ar As IEnumerator = m_Args.Keys.GetEnumerator
                While ar.MoveNext
                    Dim v As Object = m_Args.Item(ar.Current)
                    ' Writes one line per key, giving the runtime type name of its value, or
                    ' "Nothing".
                    s = s & CType(ar.Current, String) & " - " & If(v Is Nothing, "Nothing", v.GetType.FullName) & ControlChars.NewLine
                End While
            End If
            Return s
        End Function

        Public Overrides Function ToString() As String
            Dim s As String = ""
            If Not (m_Args Is Nothing) Then
                Dim Keys As Object() = New Object(m_Args.Count - 1) {}
                m_Args.Keys.CopyTo(Keys, 0)
                Dim Names As String() = New String(m_Args.Count - 1) {}
                For i As Integer = 0 To Keys.GetUpperBound(0)
                    Names(i) = Convert.ToString(Keys(i))
                Next
                ' Sorting Names with Keys as items keeps each key next to its string form, so
                ' arguments appear alphabetically, e.g. "Click {ControlEventArg} (A=..., B=...)".
                Array.Sort(Names, Keys)
                For i As Integer = 0 To Names.GetUpperBound(0)
                    If i > 0 Then s &= ", "
                    s &= Names(i) & "=" & TextConverter.ObjectToString(m_Args.Item(Keys(i)))
                Next
            End If
            Return Name & " {" & Me.GetType.Name & "} (" & s & ")"
        End Function
    End Class
End Namespace
