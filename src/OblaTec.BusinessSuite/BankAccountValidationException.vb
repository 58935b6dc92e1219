''' <summary>
''' Exception whose Title returns the title passed to the constructor, or the base class title when
''' that title was omitted or empty; the name goes to the base constructor.
''' </summary>
Public Class BankAccountValidationException
    Inherits OblaTec.BW2Global.BW2Exception

    Private m_Title As String

    Public Overrides ReadOnly Property Title As String
        Get
            If String.IsNullOrEmpty(m_Title) Then
                Return MyBase.Title
            Else
                Return m_Title
            End If
        End Get
    End Property

    Public Sub New(ByVal name As String, Optional ByVal title As String = "")
        MyBase.New(name)
        m_Title = title
    End Sub

End Class
