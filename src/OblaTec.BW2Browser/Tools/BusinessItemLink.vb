Imports System.Globalization
Imports System.Web
Imports Nortavex.ObjectModel

Namespace Tools

    Public Class BusinessItemLink

        Public Const PrimeUrlSchema As String = "primeref"
        Public Const PrimeUrlHost As String = "primeportal"

#Region "Private fields"
        Private m_id As Long
        Private m_boid As Long
        Private m_name As String
        Private m_action As LinkActions
#End Region

#Region "Public interface"
        Public Sub New(ByVal itemUniqueId As ItemUniqueId, ByVal name As String)
            Me.New(itemUniqueId.Id, itemUniqueId.Boid, name)
        End Sub

        Public Sub New(ByVal itemId As Long, ByVal itemBoid As Long, ByVal name As String)
            ' An item id of 0 is rejected here, so every instance, including those built by Parse,
            ' has a non-zero id; the boid may be 0.
            If itemId = 0 Then Throw New ArgumentException("Business item link requires a valid item id. Parameter itemId is 0")

            m_id = itemId
            m_boid = itemBoid
            m_name = name
            ' OpenItem is the only action, so every generated URI carries the segment "openitem".
            m_action = LinkActions.OpenItem
        End Sub

        Public ReadOnly Property Id() As Long
            Get
                Return m_id
            End Get
        End Property

        Public ReadOnly Property Boid() As Long
            Get
                Return m_boid
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Html() As String
            Get
                ' The name is HTML-encoded; a null or empty name yields an anchor with no text.
                Dim result As String = "<a href=""" & GetUri(PrimeUrlSchema) & """>"
                If Not String.IsNullOrEmpty(m_name) Then
                    result &= HttpUtility.HtmlEncode(m_name)
                End If
                result &= "</a>"
                Return result
            End Get
        End Property

        Public ReadOnly Property Url() As String
            Get
                Return GetUri(PrimeUrlSchema)
            End Get
        End Property

        Public ReadOnly Property Rtf() As String
            Get
                Dim result As String = "{\rtf{\field{\*\fldinst HYPERLINK {""" & GetUri(PrimeUrlSchema) & """}} {\fldrslt{\ul "
                If Not String.IsNullOrEmpty(m_name) Then
                    ' Backslashes are doubled before braces are escaped, because in the other
                    ' order the backslashes added for braces would be doubled too: "a{b" must
                    ' become "a\{b", not "a\\{b".
                    result &= m_name.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
                End If
                result &= "}} }}"
                Return result
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return m_name
            End Get
        End Property

        Private Function GetUri(ByVal schema As String) As String
            Return schema & "://" & PrimeUrlHost & "/" & Portal.CurrentInstance.GUID & "/" & m_action.ToString().ToLower(System.Globalization.CultureInfo.InvariantCulture) & "/" & m_boid & "/" & m_id
        End Function

        Enum LinkActions
            OpenItem = 0
        End Enum

        ' Creates a link object by parsing its URI string representation
        Public Shared Function Parse(s As String) As BusinessItemLink
            Return Parse(s, Nothing)
        End Function

        Public Shared Function Parse(ByVal s As String, ByVal name As String) As BusinessItemLink
            If String.IsNullOrEmpty(s) Then Throw New ArgumentException("Cannot parse the business item link: The string is null or empty")

            ' Quotes are only stripped when both ends carry one; Trim then removes every leading
            ' and trailing quote.
            If s.StartsWith(""""c) And s.EndsWith(""""c) Then s = s.Trim(""""c)

            ' Only the host part is searched for, so the schema before "://" is not checked and
            ' any schema is accepted.
            Dim index As Integer = s.IndexOf("://" & PrimeUrlHost & "/")
            If index < 0 Then Throw New ArgumentException("Cannot parse the business item link: uri is in invalid format. Expected: 'schema://" & PrimeUrlHost & "/.....', found: " & s)

            index += ("://" & PrimeUrlHost & "/").Length
            s = s.Substring(index)
            Dim tokens As String() = s.Split("/"c)
            ' The segments are portal GUID, action, boid and id in that order; any segments after
            ' the fourth are ignored.
            If tokens.Length < 4 Then Throw New ArgumentException("Cannot parse the business item link: uri is in invalid format. Expected: 'schema://" & PrimeUrlHost & "/portalguid/action/boid/id.....', found: " & s)

            If tokens(0) <> Portal.CurrentInstance.GUID Then Throw New ArgumentException("Business item link points to a different portal: Expected: " & Portal.CurrentInstance.GUID & ", found: " & tokens(0))

            ' An unknown action name makes Enum.Parse throw; matching ignores case, so "openitem"
            ' is accepted.
            Dim action As Integer = CType(System.Enum.Parse(GetType(LinkActions), tokens(1), True), Integer)

            Dim itemBoid As Long = 0
            Dim itemId As Long = 0
            ' A non-numeric boid falls back to 0, while a non-numeric id throws here and an id of
            ' 0 is rejected by the constructor.
            If Not Long.TryParse(tokens(2), itemBoid) Then itemBoid = 0
            If Not Long.TryParse(tokens(3), itemId) Then Throw New ArgumentException("Business item requires a valid item id. Found " & tokens(3))

            Return New BusinessItemLink(itemId, itemBoid, name)
        End Function

        Public Shared Function IsBusinessItemLinkUri(s As String) As Boolean
            ' Uses the same test Parse uses to locate the host, so True does not guarantee that
            ' Parse succeeds, for example when the GUID belongs to another portal.
            Return Not String.IsNullOrEmpty(s) AndAlso s.IndexOf("://" & PrimeUrlHost & "/") >= 0
        End Function

        Public Shared Function ChangeUrlSchemaInRtf(rtfString As String, oldSchema As String, newSchema As String) As String
            If rtfString.Contains("HYPERLINK {""" + oldSchema + "://" + PrimeUrlHost) Then
                rtfString = rtfString.Replace("HYPERLINK {""" + oldSchema + "://" + PrimeUrlHost, "HYPERLINK {""" + newSchema + "://" + PrimeUrlHost)
            End If
            Return rtfString
        End Function
#End Region
    End Class
End Namespace
