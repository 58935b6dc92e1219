Namespace Global.OblaTec.BW2Global
''' <summary>
''' An error the portal server reported: the message with the mark of what failed (the script
''' command, a dependency, a text) and, for a database error, the database's error number.
''' </summary>
<Serializable()>
Public Class PelriVexException
    Inherits BW2Exception

    Private m_mark As Object
    Private m_sqlErrorCode As Integer

    Public Sub New(ByVal message As String, ByVal mark As Object)
        MyBase.New(message)
        m_mark = mark
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception, ByVal mark As Object)
        MyBase.New(message, innerException)
        m_mark = mark
    End Sub

    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Property Mark() As Object
        Get
            Return m_mark
        End Get
        Set(ByVal value As Object)
            m_mark = value
        End Set
    End Property

    Public Property SqlErrorCode() As Integer
        Get
            Return m_sqlErrorCode
        End Get
        Set(ByVal value As Integer)
            m_sqlErrorCode = value
        End Set
    End Property
End Class
End Namespace
