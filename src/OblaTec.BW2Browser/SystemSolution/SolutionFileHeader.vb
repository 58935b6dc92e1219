' Holds the header of a solution file, built either by reading a file or from a solution business
' item and the portal's current user. The file constructor picks the stream format from the last
' three bytes: a trailer of three bytes equal to 1 means the whole file is decrypted in memory,
' and otherwise the file is read through a DeflateStream. Write emits the fields in the same order
' the file constructor reads them. Every field must stay in step across both, because the binary
' layout has no field names.
Imports System.IO
Imports System.IO.Compression
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Security

Namespace SystemSolution
    Public Class SolutionFileHeader

#Region "Fields"
        Private _FilePath As String
        Private _FileVersion As Integer
        Private _PortalGuid As String
        Private _PortalName As String
        Private _SolutionGuid As String
        Private _SolutionVersion As String
        Private _SolutionName As String
        Private _SolutionDescription As String
        Private _TimeStamp As Date
        Private _UserGuid As String
        Private _UserName As String
        Private _UserLocation As String
        Private _UserDomainName As String
        Private _LicenseType As Integer
        Private ReadOnly LicenseKey As String
        Private ReadOnly PrivacyType As Integer
        Private ReadOnly SolutionProperties As Hashtable
#End Region 'Fields

#Region "Constructors"
        ''' <summary>
        ''' The file is opened read-only with shared read access. Anything shorter than the
        ''' three-byte trailer is rejected before any reading.
        ''' </summary>
        Public Sub New(ByVal Filename As String)
            MyBase.New()
            SolutionProperties = New Hashtable
            _FilePath = Filename
            Using fs As New FileStream(Filename, FileMode.Open, FileAccess.Read, FileShare.Read)
                If (fs.Length < 3) Then Throw New BW2Exception("Invalid solution file")
                Dim br As BinaryReader = Nothing
                Try
                    Dim bb As Byte() = New Byte(2) {}
                    ' The trailer bytes are read and the position is rewound. On decryption, the
                    ' full file, trailer included, is passed to CryptoProvider.
                    fs.Seek(-3, SeekOrigin.End)
                    fs.Read(bb, 0, 3)
                    fs.Seek(0, SeekOrigin.Begin)
                    If (bb(0) = 1 AndAlso bb(1) = 1 AndAlso bb(2) = 1) Then
                        Dim b As Byte() = New Byte(CInt(fs.Length) - 1) {}
                        fs.Read(b, 0, b.Length)
                        fs.Close()
                        b = New CryptoProvider().Decrypt(b, "<solution-file-key>")
                        Dim ms As MemoryStream = New MemoryStream(b, False)
                        br = New BinaryReader(ms)
                    Else
                        Dim def As DeflateStream = New DeflateStream(fs, CompressionMode.Decompress)
                        br = New BinaryReader(def)
                    End If
                Catch ex As Exception
                    ' Once the stream has been closed for decryption, the original error is rethrown.
                    If Not fs.CanRead Then Throw
                    ' If the trailer check throws, the stream is read as
                    ' deflate-compressed instead.
                    Dim def As DeflateStream = New DeflateStream(fs, CompressionMode.Decompress)
                    br = New BinaryReader(def)
                End Try

                ' A new-format header starts with an empty length-prefixed string followed by an
                ' Int32 version. If the first string is not empty, _FileVersion stays 0, and the
                ' check below rejects the file.
                If br.ReadString() = "" Then 'Old files will put FileVersion (int32 length) into their first 4 characters
                    _FileVersion = br.ReadInt32()
                End If

                ' Only versions 11 and up are read. Write produces version 15.
                If (FileVersion < 11) Then Throw New BW2SecurityException("Solution File Version no longer supported.")

                _PortalGuid = br.ReadString()
                _PortalName = br.ReadString()
                _SolutionGuid = br.ReadString()
                _SolutionVersion = br.ReadString()
                _SolutionName = br.ReadString()
                _SolutionDescription = br.ReadString()
                ' Only ticks are stored, so the DateTimeKind of the original value is not
                ' preserved and comes back unspecified.
                _TimeStamp = New Date(br.ReadInt64())
                _UserGuid = br.ReadString()
                _UserName = br.ReadString()
                _UserLocation = br.ReadString()
                _UserDomainName = br.ReadString()
                _LicenseType = br.ReadInt32()
                ' LicenseKey and PrivacyType are assigned only here. In the item-based constructor
                ' they keep their defaults of Nothing and 0.
                LicenseKey = br.ReadString()
                PrivacyType = br.ReadInt32
                ' The count is read once as the loop bound. A repeated key overwrites the earlier
                ' value.
                For i As Integer = 0 To br.ReadInt32 - 1
                    Dim key As String = br.ReadString()
                    Dim value As String = br.ReadString()
                    SolutionProperties(key) = value
                Next
                br.Close()
            End Using
        End Sub

        ''' <summary>
        ''' _FilePath and _FileVersion are not set here, so they stay Nothing and 0.
        ''' </summary>
        Public Sub New(biSolution As BusinessObjects.BusinessItem)
            MyBase.New()
            SolutionProperties = New Hashtable
            With biSolution.Portal
                _PortalGuid = .GUID
                _PortalName = .Name
                _SolutionGuid = biSolution.GUID
                _SolutionVersion = biSolution.Properties("UploadVersion").ValueAsString
                _SolutionName = biSolution.Properties("Name").ValueAsString
                _SolutionDescription = biSolution.Properties("Description").ValueAsString
                _TimeStamp = Now
                _UserGuid = .User.GUID

                ' The cached medium text of the user is preferred. If it is missing or empty, the
                ' user object's Name is used instead.
                If .Cache.CacheExists(.User.ID) Then
                    _UserName = .Cache.GetItemTextMedium(.User.ID)
                End If
                If String.IsNullOrEmpty(UserName) Then
                    _UserName = .User.Name
                End If

                ' If either environment lookup fails, its field stays Nothing.
                Try
                    _UserLocation = Environment.MachineName & " (" & Environment.OSVersion.ToString & ")"
                Catch ex As Exception
                End Try
                Try
                    _UserDomainName = Environment.UserDomainName
                Catch ex As Exception
                End Try
            End With
        End Sub

#End Region 'Constructors

#Region "Properties"
        Public ReadOnly Property FilePath() As String
            Get
                Return _FilePath
            End Get
        End Property

        Public ReadOnly Property FileVersion() As Integer
            Get
                Return _FileVersion
            End Get
        End Property

        Public ReadOnly Property PortalGuid() As String
            Get
                Return _PortalGuid
            End Get
        End Property

        Public ReadOnly Property PortalName() As String
            Get
                Return _PortalName
            End Get
        End Property

        Public ReadOnly Property SolutionGuid() As String
            Get
                Return _SolutionGuid
            End Get
        End Property

        Public ReadOnly Property SolutionVersion() As String
            Get
                Return _SolutionVersion
            End Get
        End Property

        Public ReadOnly Property SolutionName() As String
            Get
                Return _SolutionName
            End Get
        End Property

        Public ReadOnly Property SolutionDescription() As String
            Get
                Return _SolutionDescription
            End Get
        End Property

        Public ReadOnly Property TimeStamp() As Date
            Get
                Return _TimeStamp
            End Get
        End Property

        Public ReadOnly Property UserGuid() As String
            Get
                Return _UserGuid
            End Get
        End Property

        Public ReadOnly Property UserName() As String
            Get
                Return _UserName
            End Get
        End Property

        Public ReadOnly Property UserLocation() As String
            Get
                Return _UserLocation
            End Get
        End Property

        Public ReadOnly Property UserDomainName() As String
            Get
                Return _UserDomainName
            End Get
        End Property

        Private ReadOnly Property LicenseType() As Integer
            Get
                Return _LicenseType
            End Get
        End Property

#End Region 'Properties

#Region "Methods"
        ''' <summary>
        ''' Strings are written by BinaryWriter with a length prefix, matching ReadString in the
        ''' file constructor. BinaryWriter throws on a Nothing string, so every string field must be
        ''' set before calling this. Only the raw header bytes are written; any compression or
        ''' encryption depends on the stream that bw wraps.
        ''' </summary>
        Sub Write(bw As BinaryWriter)
            ' An empty string is a single zero-length prefix, which the reader's first ReadString
            ' sees as the new-format marker.
            bw.Write(String.Empty)
            bw.Write(15) ' Overall file version
            bw.Write(PortalGuid)
            bw.Write(PortalName)
            bw.Write(SolutionGuid)
            bw.Write(SolutionVersion)
            bw.Write(SolutionName)
            bw.Write(SolutionDescription)
            bw.Write(TimeStamp.Ticks)
            bw.Write(UserGuid)
            bw.Write(UserName)
            bw.Write(UserLocation)
            bw.Write(UserDomainName)
            ' License type, license key and privacy type are written as 0, empty and 0, whatever
            ' values were read.
            bw.Write(0)
            bw.Write(String.Empty)
            bw.Write(0)
            Dim d As New Specialized.StringDictionary
            Dim de As DictionaryEntry
            ' The dictionary is freshly created, so the property count written is always 0 and no
            ' pairs follow.
            bw.Write(d.Count)
            For Each de In d
                bw.Write(CStr(de.Key))
                bw.Write(CStr(de.Value))
            Next
        End Sub

#End Region 'Methods
    End Class
End Namespace
