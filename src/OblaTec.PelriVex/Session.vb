Imports System.Globalization
Imports System.IO
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Security

''' <summary>
''' Represents a session object
''' </summary>
''' <remarks>The session object can be used to store data specific to a CYRIVO session or an ASP.net session</remarks>
Public Class Session
    Inherits OblaTec.BW2Global.Session
    Friend App As Application
    Friend m_Portal As String
    Friend m_SessionVariables As New SessionVariables(Me)
    Friend m_Guid As Guid
    Friend m_ID As Long = 0
    Friend m_EncryptionKey() As Byte
    Friend m_EncryptionMethod As EncryptionMethod = EncryptionMethod.Portal
    Friend m_BrowserGuid As String = ""
    Friend m_BrowserServerAddresses As String = ""
    Friend m_BrowserVersion As Integer = 0
    Friend m_ComputerName As String = ""
    Friend m_UserName As String = ""
    Friend m_UserID As Long = 0
    Friend m_UserSecurityLevel As Byte
    Friend m_UserLanguages() As Integer
    Friend m_BOVersion As Long
    Friend m_CacheVersion As Long
    Private m_AwaitingEvents As Boolean
    Friend m_CurrentServerEventHandler As IOHandler
    Friend m_Accessed As Boolean

    ''' <summary>
    ''' Creates a reference to the session
    ''' </summary>
    ''' <param name="appl">application</param>
    Friend Sub New(ByVal appl As Application)
        App = appl
    End Sub

    Friend Function ResetAccessed() As Boolean
        SyncLock Me
            ResetAccessed = m_Accessed
            m_Accessed = False
        End SyncLock
    End Function

    Public ReadOnly Property Portal() As String
        Get
            Return m_Portal
        End Get
    End Property


    ''' <summary>
    ''' Returns the application
    ''' </summary>
    Public ReadOnly Property Application() As Application
        Get
            Return App
        End Get
    End Property


    ''' <summary>
    ''' Returns the Numeric UserID for the logged in user or 0 if not logged in
    ''' </summary>
    Public ReadOnly Property UserID() As Long
        Get
            Return m_UserID
        End Get
    End Property

    Public ReadOnly Property ID() As Long
        Get
            Return m_ID
        End Get
    End Property

    Public ReadOnly Property GUID() As String
        Get
            Return m_Guid.ToString
        End Get
    End Property

    Friend Property AwaitingEvents() As Boolean
        Get
            SyncLock Me
                Return m_AwaitingEvents
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock Me
                m_AwaitingEvents = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' removes all references to the session
    ''' </summary>
    Friend Sub Unregister()
        With App.GetSystemStorageGroup(Me, True)
            Try
                .Execute("UPDATE tbw2Sessions SET Session_End = GetDate() WHERE Session_Guid = '" & m_Guid.ToString & "'")
                .Commit()
            Finally
                .Close()
            End Try
        End With
        App.RemoveSession(m_ID)
    End Sub

    ''' <summary>
    ''' writes the state of the session manager to the database
    ''' </summary>
    Friend Sub WriteState()
        Dim MS As New MemoryStream
        Dim BW As New BinaryWriter(MS)
        Dim SessionData() As Byte
        Try
            ' write version number
            BW.Write(0)

            ' write collection of spare variables
            m_SessionVariables.WriteToBinaryWriter(BW)

            SessionData = MS.ToArray
        Finally
            BW.Close()
        End Try
        With App.GetSystemStorageGroup(Me, True)
            Dim lParams As List(Of KeyValuePair(Of String, Object)) = New List(Of KeyValuePair(Of String, Object))

            lParams.Add(New KeyValuePair(Of String, Object)("Image", SessionData))
            lParams.Add(New KeyValuePair(Of String, Object)("Guid", m_Guid))

            Try
                .Execute("CYRIVO_Images_Session_State", lParams, StorageRestriction.Upsert)
                .Commit()
            Finally
                .Close()
            End Try
        End With
    End Sub

    ''' <summary>
    ''' reads the state of the session manager from the database
    ''' </summary>
    Friend Sub ReadState()
        Dim DR As IDataReader
        With App.GetSystemStorageGroup(Me, False)
            Try
                Dim S As String = "SELECT Session_State FROM tbw2Sessions WHERE Session_Guid = '" & m_Guid.ToString() & "'"
                DR = .GetDataReader(S)
                If Not DR.Read() Then Throw New BW2Exception("unable to read state")
                If Not TypeOf (DR("Session_State")) Is DBNull Then
                    Dim SessionData As Byte() = DR("Session_State")
                    Dim MS As New MemoryStream(SessionData)
                    Dim BR As New BinaryReader(MS)
                    Try
                        ' reads version number
                        Call BR.ReadInt32()

                        ' reads collection of spare variables
                        m_SessionVariables.ReadFromBinaryReader(BR)
                    Finally
                        BR.Close()
                    End Try
                End If
            Finally
                .Close()
            End Try
        End With
    End Sub


End Class

''' <summary>
''' Holds a list of variables in a Session Object
''' </summary>
''' <remarks>This object provides functions for storing data in a CYRIVO session which can be saved to, or loaded back from, the system database</remarks>
Public Class SessionVariables
    Friend m_HT As New Collections.Hashtable()
    Private m_Session As Session

    Friend Sub New(ByVal Session As Session)
        m_Session = Session
    End Sub

    ''' <summary>
    ''' Returns a previously stored Session variable.
    ''' </summary>
    ''' <param name="Key">The name of the variable to return</param>
    ''' <returns>The value of the variable</returns>
    ''' <remarks>Throws an ArgumentException if the variable does not exist</remarks>
    Public Function GetValue(ByVal Key As String) As String
        Key = Key.ToLower(CultureInfo.InvariantCulture).Trim()
        If Not m_HT.ContainsKey(Key) Then
            Throw New ArgumentException("Key doesn't exist !")
        End If
        Return CStr(m_HT(Key))
    End Function

    ''' <summary>
    ''' Tests to see whether or not a session variable exists
    ''' </summary>
    ''' <param name="Key">The name of the variable to check for</param>
    ''' <returns>True if the key exists, false otherwise</returns>
    Default Public ReadOnly Property Exists(ByVal Key As String) As Boolean
        Get
            Return m_HT.ContainsKey(Key.ToLower(CultureInfo.InvariantCulture).Trim())
        End Get
    End Property

    Friend Sub WriteToBinaryWriter(bw As BinaryWriter)
        bw.Write(m_HT.Count)
        For Each Kvp As DictionaryEntry In m_HT
            Dim Key As String = CType(Kvp.Key, String)
            Dim Value As String = CType(Kvp.Value, String)
            bw.Write(Key)
            If Value Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Value)
            End If
        Next
    End Sub

    Friend Sub ReadFromBinaryReader(br As BinaryReader)
        Dim i As Integer, Len As Integer, Key As String, Value As String
        Len = br.ReadInt32()
        For i = 1 To Len
            Key = br.ReadString()
            Value = br.ReadString()
            If m_HT.ContainsKey(Key) Then
                m_HT(Key) = Value
            Else
                m_HT.Add(Key, Value)
            End If
        Next
    End Sub


End Class
