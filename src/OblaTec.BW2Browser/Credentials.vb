Imports System.Globalization
Imports System.Net
Imports System.IO
Imports System.Collections

Imports OblaTec.BW2Global

''' -----------------------------------------------------------------------------
''' <summary>
''' Object that handles credential persistence.
''' </summary>
''' -----------------------------------------------------------------------------
Public Class Credentials

    ''' <summary>
    ''' Replaced by a new, empty cache at the start of every Load. CredentialCache and
    ''' GetCredentials both return this same object.
    ''' </summary>
    Private m_CredentialCache As New CredentialCache
    Private m_filepath As String
    ''' <summary>
    ''' Raw field arrays read from the file. The key is the lower-case scheme, a space and the URI,
    ''' and a later entry with the same key replaces the earlier one.
    ''' </summary>
    Private m_Credentials As New Hashtable


    Public Sub New(ByVal filepath As String)
        m_filepath = filepath
        FileTools.AssertPathExists(filepath, True)
    End Sub


    Private ReadOnly Property SecretKey() As String
        Get
            ' Joins the lower-case machine name and file path with a semicolon. For example,
            ' machine HOST and path C:\Data\Cred.bin give "host;c:\data\cred.bin". The key
            ' therefore changes when the file is read on another machine or from another path.
            Return Environment.MachineName.ToLower(CultureInfo.InvariantCulture) & ";" & m_filepath.ToLower(CultureInfo.InvariantCulture)
        End Get
    End Property


    Public Sub Load()

        ' Entries loaded earlier are dropped here. A missing file, or any read or decrypt error,
        ' returns quietly and keeps whatever was added before the failure.
        m_CredentialCache = New CredentialCache
        Dim fs As FileStream = Nothing

        Try
            If Not File.Exists(m_filepath) Then Exit Sub

            Dim pv As New Security.CryptoProvider

            fs = New FileStream(m_filepath, FileMode.Open, FileAccess.Read)
            Dim br As New BinaryReader(fs)
            ' The file holds an Int32 byte count followed by that many encrypted bytes.
            Dim L As Integer = br.ReadInt32
            Dim Data(L - 1) As Byte
            br.Read(Data, 0, L)
            Data = pv.Decrypt(Data, SecretKey)

            br.Close()
            Dim datastream As New MemoryStream(Data, False)
            br = New BinaryReader(datastream)

            ' The decrypted data holds an Int32 entry count. Each entry has an Int32 field count
            ' followed by that many strings.
            Dim entries As Integer = br.ReadInt32()
            For r As Integer = 0 To entries - 1
                Dim nFields As Integer = br.ReadInt32()
                Dim line(nFields - 1) As String
                For i As Integer = 0 To nFields - 1
                    line(i) = br.ReadString()
                Next
                If line(0) <> "" Then

                    Select Case line(0).ToLower(CultureInfo.InvariantCulture)
                        ' The fields are scheme, URI, user name, password and domain. If Add
                        ' throws on a bad URI or a duplicate URI and scheme, the cache skips the
                        ' entry, but m_Credentials still stores it.
                        Case "basic", "digest"
                            Dim ncred As New NetworkCredential(line(2), line(3), line(4))
                            Try
                                m_CredentialCache.Add(New Uri(line(1)), line(0), ncred)
                            Catch
                            End Try
                    End Select

                    m_Credentials(line(0).ToLower(CultureInfo.InvariantCulture) & " " & line(1)) = line

                End If
            Next

            datastream.Close()
            br.Close()
            fs.Close()

        Catch
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try

    End Sub

    Public ReadOnly Property CredentialCache() As System.Net.CredentialCache
        Get
            Return m_CredentialCache
        End Get
    End Property

    Public Function GetCredentials() As ICredentials
        Return m_CredentialCache
    End Function

End Class
