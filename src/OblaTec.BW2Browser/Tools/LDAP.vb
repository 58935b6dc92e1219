' Looks up Active Directory objectGUIDs for users and computers through ADSI queries run over the
' ADO OLE DB provider, and can check a GUID or list all users. Each public method builds a search
' base and an LDAP filter and hands them to Search. The base comes either from the USERDNSDOMAIN
' environment variable or from the default naming context read from RootDSE. The first returned
' objectguid byte array is then turned into a Guid string. Any exception is swallowed: lookups
' return an empty string, CheckUserGuid returns False, and GetUserTable returns a table that may
' have no rows.
Namespace Tools
Class LDAP
  ''' <summary>
  ''' Binds to the directory object named by the ADsPath through COM moniker binding and returns it
  ''' late-bound.
  ''' </summary>
  Private Shared Function NewDirectoryEntry(ByVal path As String)
    Return GetObject(path)
  End Function

  Private Shared Function NewDirectorySearcher(ByVal entry As Object)
    Dim o As Object = CreateObject("System.DirectoryServices.DirectorySearcher")

    o.SearchRoot = entry

    Return o
  End Function

  ''' <summary>
  ''' Sends an ADSI dialect command of the form "&lt;base&gt;;filter;attributes;subtree", so the
  ''' whole subtree under the base is searched. The recordset has one field per listed attribute in
  ''' the listed order, which is why callers read Fields(0), Fields(1) and Fields(2) by position.
  ''' </summary>
  Private Shared Function Search(ByVal path As String, ByVal filter As String, ByVal attributes As String)
    Dim connection As Object = CreateObject("ADODB.Connection")

    connection.Provider = "ADSDSOObject"

    connection.Open("ADs Provider")

    Dim command As Object = CreateObject("ADODB.Command")

    command.ActiveConnection = connection
    command.CommandText = "<" & path & ">;" & filter & ";" & attributes & ";subtree"
    ' A page size turns on paged searching, so results are returned page by page rather than
    ' stopping at a single server reply.
    command.Properties("Page Size").Value = 1000

    Return command.Execute()
  End Function

  ''' <summary>
  ''' Replaces each character that has a meaning in a filter with a backslash and its two hex
  ''' digits. The backslash is replaced first so the backslashes added for the other characters are
  ''' not escaped again, e.g. "a*b" becomes "a\2ab". Nothing is returned unchanged.
  ''' </summary>
  Private Shared Function EscapeFilterValue(ByVal value As String) As String
    If value Is Nothing Then
      Return value
    End If

    Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
  End Function

  Public Shared Function GetUserGuid() As String
    Try
      Dim parts() As String = Split(System.Environment.GetEnvironmentVariable("USERDNSDOMAIN"), ".")
      ' Every label of the DNS domain becomes a DC component, so "A.B.C" gives "DC=A,DC=B,DC=C".
      Dim path As String = "LDAP://DC=" & String.Join(",DC=", parts)
      Dim result As Object = Search(path, "(&(objectClass=user)(samaccountname=" & System.Environment.UserName & "))", "objectguid")

      If Not (result.EOF()) Then
        ' Only the first matching record is used; the 16 objectguid bytes are read in the byte
        ' order of the Guid byte-array constructor.
        Return New System.Guid(CType(result.Fields(0).Value, Byte())).ToString()
      Else
        Return ""
      End If
    Catch ex As Exception
      Return ""
    End Try
  End Function

  Public Shared Function GetComputerGuid() As String
    Try

      Dim result As Object = Search("LDAP://RootDse", "", "DefaultNamingContext")

      If Not (result.EOF()) Then
        Dim parts As String = result.Fields(0).Value

        result = Search("LDAP://" & parts, "(&(objectClass=computer)(name=" & System.Environment.MachineName & "))", "objectguid")

        If Not (result.EOF()) Then
          Return New System.Guid(CType(result.Fields(0).Value, Byte())).ToString()
        End If
      End If

      Return ""
    Catch ex As Exception
      Return ""
    End Try
  End Function

  Public Shared Function GetUserGuid(ByVal SamAccountName As String) As String
    Try
      Dim parts() As String = Split(System.Environment.GetEnvironmentVariable("USERDNSDOMAIN"), ".")
      Dim path As String = "LDAP://DC=" & String.Join(",DC=", parts)
      Dim result As Object = Search(path, "(&(objectClass=user)(samaccountname=" & EscapeFilterValue(SamAccountName) & "))", "objectguid")

      If Not (result.EOF()) Then
        Return New System.Guid(CType(result.Fields(0).Value, Byte())).ToString()
      Else
        Return ""
      End If
    Catch ex As Exception
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Same lookup as GetUserGuid, but it matches on userprincipalname instead of samaccountname.
  ''' </summary>
  Public Shared Function GetUserGuidByPricipalName(ByVal PrincipalName As String) As String
    Try
      Dim parts() As String = Split(System.Environment.GetEnvironmentVariable("USERDNSDOMAIN"), ".")
      Dim path As String = "LDAP://DC=" & String.Join(",DC=", parts)
      Dim result As Object = Search(path, "(&(objectClass=user)(userprincipalname=" & EscapeFilterValue(PrincipalName) & "))", "objectguid")

      If Not (result.EOF()) Then
        Return New System.Guid(CType(result.Fields(0).Value, Byte())).ToString()
      Else
        Return ""
      End If
    Catch ex As Exception
      Return ""
    End Try
  End Function

  Public Shared Function GetUserTable() As Table
    Dim mappings As New System.Collections.Hashtable()

    Try
      Dim parts() As String = Split(System.Environment.GetEnvironmentVariable("USERDNSDOMAIN"), ".")
      Dim path As String = "LDAP://DC=" & String.Join(",DC=", parts)
      Dim result As Object = Search(path, "(objectClass=user)", "objectguid,samaccountname,userprincipalname")

      ' Any exception here, including Add on a repeated GUID key, ends the loop but keeps the
      ' mappings already gathered.
      While Not (result.EOF())
        Dim guid As New System.Guid(CType(result.Fields(0).Value, Byte()))

        ' The name and the principal name are packed into one value joined by ";!;" and split
        ' apart again when the rows are filled.
        mappings.Add(guid.ToString(), CStr(result.Fields(1).Value) & ";!;" & Convert.ToString(result.Fields(2).Value))

        result.MoveNext()
      End While
    Catch ex As Exception
    End Try

    Dim table As Table = New Table()

    table.Columns.Add("UserName", BW2Global.DataTypeEnum.tString)
    table.Columns.Add("UserPrincipalName", BW2Global.DataTypeEnum.tString)
    table.Columns.Add("UserGuid", BW2Global.DataTypeEnum.tString)

    If mappings.Count > 0 Then
      table.Rows.Add(mappings.Count)

      Dim index As Integer = 0

      ' Hashtable enumeration does not follow insertion order, so rows do not come out in
      ' directory order; index runs from 0 to Count-1.
      For Each entry As System.Collections.DictionaryEntry In mappings
        Dim parts() As String = Split(CStr(entry.Value), ";!;")

        table.SetValue(index, "UserName", parts(0))
        table.SetValue(index, "UserPrincipalName", parts(1))
        table.SetValue(index, "UserGuid", CStr(entry.Key))

        index += 1
      Next
    End If

    Return table
  End Function

  Public Shared Function CheckUserGuid(ByVal UserGuid As String) As Boolean
    Try
      Dim result As Object = Search("LDAP://RootDse", "", "DefaultNamingContext")

      If Not (result.EOF()) Then
        Dim parts As String = result.Fields(0).Value

        Dim guidFilter As String = ""

        ' Each GUID byte becomes "\xx" in ToByteArray order, the escaped binary form a filter
        ' needs, e.g. byte 0x0A gives "\0a". A UserGuid that cannot be parsed throws and yields
        ' False.
        For Each b As Byte In New System.Guid(UserGuid).ToByteArray()
          guidFilter &= "\" & b.ToString("x2")
        Next

        result = Search("LDAP://" & parts, "(&(objectClass=user)(objectguid=" & guidFilter & "))", "objectguid")

        If Not (result.EOF()) Then
          ' Compares ignoring case because the caller's string may be upper case while
          ' Guid.ToString gives lower case.
          Return String.Equals(New System.Guid(CType(result.Fields(0).Value, Byte())).ToString(), UserGuid, StringComparison.InvariantCultureIgnoreCase)
        End If
      End If

      Return False
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Takes its search base from RootDSE rather than from USERDNSDOMAIN, so it does not depend on
  ''' that environment variable.
  ''' </summary>
  Public Shared Function GetUserGuidServer(ByVal Name As String) As String
    Try
      Dim result As Object = Search("LDAP://RootDse", "", "DefaultNamingContext")

      If Not (result.EOF()) Then
        Dim parts As String = result.Fields(0).Value

        result = Search("LDAP://" & parts, "(&(objectClass=user)(samaccountname=" & EscapeFilterValue(Name) & "))", "objectguid")

        If Not (result.EOF()) Then
          Return New System.Guid(CType(result.Fields(0).Value, Byte())).ToString()
        End If
      End If

      Return ""
    Catch ex As Exception
      Return ""
    End Try
  End Function

  Public Shared Function GetComputerGuid(ByVal Name As String) As String
    Try
      Dim result As Object = Search("LDAP://RootDse", "", "DefaultNamingContext")

      If Not (result.EOF()) Then
        Dim parts As String = result.Fields(0).Value

        result = Search("LDAP://" & parts, "(&(objectClass=computer)(name=" & EscapeFilterValue(Name) & "))", "objectguid")

        If Not (result.EOF()) Then
          Return New System.Guid(CType(result.Fields(0).Value, Byte())).ToString()
        End If
      End If

      Return ""
    Catch ex As Exception
      Return ""
    End Try
  End Function
End Class
End Namespace
