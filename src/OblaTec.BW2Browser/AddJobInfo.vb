' Holds the arguments for creating one job engine entry and carries them to
' JobEngine.AddJobForItemToDBScript, which reads every property. The parameter XML comes from one
' of two constructors: a ready XML string, or a NameValueCollection turned into a <Params>
' document. The remaining properties are set afterwards, usually with an object initializer.
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects

Public Class AddJobInfo
    Private _Script As DBScript
    Private _Code As String
    Private _ExtKey As String
    Private _XmlParams As String
    Private _UserId As Long
    Private _CaptionKey As String
    Private _ItemId As Long
    Private _ScheduledDateTime As Nullable(Of Date)

    ''' <summary>
    ''' Stores the XML exactly as given, with no parsing or validation.
    ''' </summary>
    Public Sub New(ByVal xmlParams As String)
        Me._XmlParams = xmlParams
    End Sub
    ''' <summary>
    ''' Each pair becomes one "&lt;Param name="key"&gt;value&lt;/Param&gt;" line, and only the value
    ''' is passed through HtmlAttributeEncode. For example, {id="42"} gives "&lt;Params&gt;",
    ''' "&lt;Param name="id"&gt;42&lt;/Param&gt;", "&lt;/Params&gt;" on separate CRLF lines. If
    ''' params is Nothing, XmlParams stays Nothing; an empty collection gives an empty
    ''' &lt;Params&gt; element.
    ''' </summary>
    Public Sub New(ByVal params As Specialized.NameValueCollection)
        If params Is Nothing = False Then
            Dim sb As New System.Text.StringBuilder
            sb.Append("<Params>").Append(vbCrLf)
            For i As Integer = 0 To params.Count - 1 Step 1

                Dim key As String = params.GetKey(i)
                Dim value As String = params.Item(i)

                sb.Append("<Param name=""").Append(key).Append(""">")
                sb.Append(System.Web.HttpUtility.HtmlAttributeEncode(value))
                sb.Append("</Param>").Append(vbCrLf)

            Next
            sb.Append("</Params>")
            Me._XmlParams = sb.ToString
        End If
    End Sub

    Public Property Script() As OblaTec.BW2Browser.Database.DBScript
        Get
            Return _Script
        End Get
        Set(ByVal value As OblaTec.BW2Browser.Database.DBScript)
            _Script = value
        End Set
    End Property

    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
        End Set
    End Property

    Public Property ExtKey() As String
        Get
            Return _ExtKey
        End Get
        Set(ByVal value As String)
            _ExtKey = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only: only the constructors can set it.
    ''' </summary>
    Public ReadOnly Property XmlParams() As String
        Get
            Return _XmlParams
        End Get
    End Property

    Public Property UserId() As Long
        Get
            Return _UserId
        End Get
        Set(ByVal value As Long)
            _UserId = value
        End Set
    End Property

    Public Property CaptionKey() As String
        Get
            Return _CaptionKey
        End Get
        Set(ByVal value As String)
            _CaptionKey = value
        End Set
    End Property

    ''' <summary>
    ''' Zero means no item; JobEngine then leaves the entry's item link unset.
    ''' </summary>
    Public Property ItemId() As Long
        Get
            Return _ItemId
        End Get
        Set(ByVal value As Long)
            _ItemId = value
        End Set
    End Property

    ''' <summary>
    ''' When it has no value, JobEngine does not write a scheduled date.
    ''' </summary>
    Public Property ScheduledDateTime() As Nullable(Of DateTime)
        Get
            Return _ScheduledDateTime
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _ScheduledDateTime = value
        End Set
    End Property


End Class
