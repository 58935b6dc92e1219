Imports System.DirectoryServices
Imports System.Text

''' <summary>
''' Looks up computer and user accounts in the directory named by the setting LdapPath.
''' </summary>
Friend Module LDAP

    ''' <summary>
    ''' The objectGUID of the computer account of this name, or "" when there is none.
    ''' </summary>
    Friend Function GetComputerGuid(ByVal computerName As String) As String
        Using root As New DirectoryEntry(My.MySettings.Default.LdapPath)
            Using searcher As New DirectorySearcher(root, "(&(objectCategory=computer)(cn=" & EscapeFilterValue(computerName) & "))", New String() {"objectGUID"})
                Dim result As SearchResult = searcher.FindOne()
                If result Is Nothing OrElse result.Properties("objectGUID").Count = 0 Then Return ""
                Return New Guid(CType(result.Properties("objectGUID")(0), Byte())).ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' True when no enabled user account has this objectGUID: the caller then refuses the
    ''' Windows login.
    ''' </summary>
    Friend Function CheckUserGuid(ByVal userGuid As String) As Boolean
        Dim filterGuid As New StringBuilder()
        For Each b As Byte In New Guid(userGuid).ToByteArray()
            filterGuid.Append("\"c).Append(b.ToString("x2"))
        Next
        ' bit 2 of userAccountControl marks a disabled account
        Using root As New DirectoryEntry(My.MySettings.Default.LdapPath)
            Using searcher As New DirectorySearcher(root, "(&(objectCategory=person)(objectGUID=" & filterGuid.ToString() & ")(!(userAccountControl:1.2.840.113556.1.4.803:=2)))", New String() {"objectGUID"})
                Return searcher.FindOne() Is Nothing
            End Using
        End Using
    End Function

    Private Function EscapeFilterValue(ByVal s As String) As String
        Dim sb As New StringBuilder()
        For Each c As Char In s
            Select Case c
                Case "\"c, "*"c, "("c, ")"c, ChrW(0)
                    sb.Append("\"c).Append(AscW(c).ToString("x2"))
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function
End Module
