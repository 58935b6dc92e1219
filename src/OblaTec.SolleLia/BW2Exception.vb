Namespace Global.OblaTec.BW2Global
''' <summary>
''' The base exception of the framework: raised for errors of the portal, the transport and the
''' business objects, and the base class of their more specific exceptions.
''' </summary>
<Serializable()>
Public Class BW2Exception
    Inherits Exception

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' The object that translates the texts shown for these exceptions (the client sets its start
    ''' item here); Nothing while none is set.
    ''' </summary>
    Public Shared Property Translator As Object

    ''' <summary>
    ''' Set when the application runs in debug mode.
    ''' </summary>
    Public Shared Property Debug As Boolean

    Private m_TranslationItems As New Hashtable(StringComparer.InvariantCultureIgnoreCase)

    ''' <summary>
    ''' Values by name that the translated message text inserts in its placeholders; Nothing for a
    ''' name that was not set.
    ''' </summary>
    Public Property TranslationItem(ByVal Key As String) As Object
        Get
            Return m_TranslationItems(Key)
        End Get
        Set(ByVal value As Object)
            m_TranslationItems(Key) = value
        End Set
    End Property

    ''' <summary>
    ''' The title shown with the message; empty by default.
    ''' </summary>
    Public Overridable ReadOnly Property Title As String
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' True where the message is shown as an exclamation rather than an error.
    ''' </summary>
    Public Overridable ReadOnly Property IsExclamation As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Writes type, message and stack trace of the exception and of each inner exception.
    ''' </summary>
    Public Overloads Shared Sub ToString(ByVal ex As Exception, ByVal sb As System.Text.StringBuilder)
        Dim level As Integer = 0
        While ex IsNot Nothing
            If level > 0 Then sb.AppendLine("Inner Exception " & level & ":")
            sb.AppendLine(ex.GetType().FullName & ": " & ex.Message)
            If ex.StackTrace IsNot Nothing Then sb.AppendLine(ex.StackTrace)
            ex = ex.InnerException
            level += 1
        End While
    End Sub
End Class
End Namespace
