' Loads the list of portals from portals.xml in the application's startup folder and answers
' lookups by portal GUID, matched without regard to case. ReadPortalInfo runs from the Application
' constructor and builds one PortalInfo per entry. It also stores each portal's connection URLs in
' the application's SharedHashTable under Settings.<guid>.URLs, with a separate copy under
' .URLs.Original. An entry that fails to parse is skipped on its own, while a missing file or an
' unreadable document ends the process with exit code 1.
Imports System.Xml

Friend Class Portals
    Friend Structure PortalInfo
        ''' <summary>
        ''' m_ConnectString holds the URL after NormalizeURL has run on it.
        ''' </summary>
        Friend m_Guid, m_Name, m_ConnectString As String
        Friend m_BaseColor As Color
        Friend m_UseProxy As Boolean
    End Structure

    Friend m_Sessions As New Hashtable

    ''' <summary>
    ''' Maps a lower-cased GUID to its PortalInfo; m_portals keeps the same entries in file order
    ''' and is what Count reports.
    ''' </summary>
    Private m_portalGuidLookup As New Hashtable
    Private m_App As Application
    Private m_portals As New ArrayList

    ''' <summary>
    ''' Leaves m_App unset and reads no configuration, so the collection stays empty.
    ''' </summary>
    Public Sub New()

    End Sub

    Friend Sub New(ByVal App As Application)
        Me.m_App = App
        Me.ReadPortalInfo()
    End Sub

    Private Sub ReadPortalInfo()
        Dim sFileName As String = m_App.StartupPath + "\portals.xml"
        Me.m_portals.Clear()
        Try
            Dim doc As New XmlDocument
            doc.Load(sFileName)
            ' A root element other than Configuration leaves the list empty without any error.
            If doc.DocumentElement.Name <> "Configuration" Then Exit Try
            Dim portalNodeList As XmlNodeList = doc.DocumentElement.SelectSingleNode("Portals").ChildNodes
            For Each portalNode As XmlNode In portalNodeList
                If TypeOf portalNode Is XmlComment Then Continue For
                ' Any failure inside one entry, such as a missing Guid or DisplayName element,
                ' skips only that portal.
                Try
                    Dim portalInfo As New PortalInfo
                    portalInfo.m_Guid = portalNode.SelectSingleNode("Guid").InnerText
                    If Me.m_portalGuidLookup.ContainsKey(portalInfo.m_Guid.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then Continue For
                    portalInfo.m_Name = portalNode.SelectSingleNode("DisplayName").InnerText
                    portalInfo.m_ConnectString = NormalizeURL(GetXmlValue(portalNode, "ConnectionURL", ""))
                    Dim sBaseColor As String = GetXmlValue(portalNode, "BaseColor", "")
                    If sBaseColor <> "" Then
                        Try
                            ' Accepts HTML forms such as #FF8000; if that throws, Color.FromName
                            ' is tried instead.
                            portalInfo.m_BaseColor = ColorTranslator.FromHtml(sBaseColor)
                        Catch
                            Try
                                portalInfo.m_BaseColor = Color.FromName(sBaseColor)
                            Catch
                            End Try
                        End Try
                    End If
                    Try
                        ' A missing ProxyEnabled element reads as true; if the conversion throws,
                        ' the field keeps False.
                        portalInfo.m_UseProxy = TextConverter.ToBoolean(GetXmlValue(portalNode, "ProxyEnabled", "true"), True)
                    Catch
                    End Try

                    Dim alternateURLsNode As XmlNode = portalNode.SelectSingleNode("AlternateURLs")
                    If Not alternateURLsNode Is Nothing Then
                        Dim urls As New ArrayList
                        ' make sure the main connectionstring is also part of the alternate URLs
                        urls.Add(portalInfo.m_ConnectString)
                        Dim alternateNodeList As XmlNodeList = alternateURLsNode.ChildNodes()
                        For Each altNode As XmlNode In alternateNodeList
                            If altNode.Name = "URL" Then
                                sBaseColor = GetXmlValue(altNode, "")
                                If sBaseColor <> "" Then
                                    urls.Add(NormalizeURL(sBaseColor))
                                End If
                            End If
                        Next altNode
                        ' ToArray is called twice, so the working list and the Original copy are
                        ' separate arrays, and changing one leaves the other as it was.
                        m_App.SharedHashTable("Settings." + portalInfo.m_Guid + ".URLs") = CType(urls.ToArray(GetType(String)), String())
                        m_App.SharedHashTable("Settings." + portalInfo.m_Guid + ".URLs.Original") = CType(urls.ToArray(GetType(String)), String())
                    Else
                        ' Without AlternateURLs the main URL is the only entry, again stored in
                        ' two separate arrays.
                        m_App.SharedHashTable("Settings." + portalInfo.m_Guid + ".URLs") = New String() {portalInfo.m_ConnectString}
                        m_App.SharedHashTable("Settings." + portalInfo.m_Guid + ".URLs.Original") = New String() {portalInfo.m_ConnectString}
                    End If
                    Me.m_portals.Add(portalInfo)
                    ' Lower-cased keys make lookups case-insensitive. A second portal with the
                    ' same GUID is skipped above, before its URLs are stored.
                    Me.m_portalGuidLookup.Add(portalInfo.m_Guid.ToLower(System.Globalization.CultureInfo.InvariantCulture), portalInfo)
                Catch
                End Try
            Next
        Catch e As IO.FileNotFoundException
            MsgBox("The configuration file Portals.xml could not be found in " & m_App.StartupPath)
            ' Ends the whole process with code 1 once the message box is closed.
            Environment.Exit(1)
        Catch
            MsgBox("Internal error occurred while reading configuration.")
            Environment.Exit(1)
        End Try
    End Sub

    Default Friend Overloads ReadOnly Property Item(ByVal PortalGUID As String) As PortalInfo
        Get
            ' An empty or unknown GUID yields Nothing, which for this structure is a PortalInfo
            ' with all fields at their defaults.
            If PortalGUID = "" Then Return Nothing
            If Not Me.m_portalGuidLookup.ContainsKey(PortalGUID.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then Return Nothing
            Return CType(Me.m_portalGuidLookup(PortalGUID.ToLower(System.Globalization.CultureInfo.InvariantCulture)), PortalInfo)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return Me.m_portals.Count
        End Get
    End Property

    Friend ReadOnly Property Exists(ByVal GUID As String) As Boolean
        Get
            ' Same check as ContainsItem; a Nothing GUID throws at ToLower.
            Return Me.m_portalGuidLookup.ContainsKey(GUID.ToLower(System.Globalization.CultureInfo.InvariantCulture))

        End Get
    End Property

    Public Function ContainsItem(ByVal PortalGuid As String) As Boolean
        Return Me.m_portalGuidLookup.ContainsKey(PortalGuid.ToLower(System.Globalization.CultureInfo.InvariantCulture))
    End Function

    Friend Shared Function NormalizeURL(ByVal url As String) As String
        If url = "" Then Return url
        url = url.Replace("\", "/")
        url = System.Text.RegularExpressions.Regex.Replace(url, "/bin/\S*\.aspx", "/")
        If Not url.EndsWith("/") Then url = url & "/"
        Return url
    End Function

    ''' <summary>
    ''' Returns the inner text of the named child, or defaultval when the node or the child is
    ''' missing.
    ''' </summary>
    Private Function GetXmlValue(ByVal node As XmlNode, ByVal name As String, ByVal defaultval As String) As String
        If node Is Nothing Then Return defaultval
        node = node.SelectSingleNode(name)
        If node Is Nothing Then Return defaultval
        Return node.InnerText
    End Function

    ''' <summary>
    ''' Returns the node's own inner text; the reader uses it for each URL element.
    ''' </summary>
    Private Function GetXmlValue(ByVal node As XmlNode, ByVal defaultval As String) As String
        If node Is Nothing Then Return defaultval
        Return node.InnerText
    End Function
End Class
