Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports OblaTec.BusinessSuite.Accounts
Imports OblaTec.BW2Browser.Tools

''' <summary>
''' The account search dialog, created with the search.ch provider whose key the portal's registry
''' holds, sends what the user typed to the search.ch directory (its stand-in on 127.0.0.1) and lists
''' the entries found: AccountSearch's OnCreate, then its search as its Search button runs it.
''' </summary>
Public Class AccountSearchTests

    <Fact>
    Public Sub TheDialogsFieldsAreSearchedAndTheEntriesFoundListed()
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Using server As New SearchChStandIn.SearchChServer($"http://127.0.0.1:{port}/api/", "test-key")
            server.Start()
            ' Set before the dialog is opened and searches; the query is appended after the
            ' trailing "?".
            Environment.SetEnvironmentVariable("SEARCHCH_API_URL", $"http://127.0.0.1:{port}/api/?")
            LoggedInPortal.Begin()
            LoggedInPortal.Registry("7506ad77-bdd9-489d-90ab-3dca368b6667", "test-key")
            Dim dialog = LoggedInPortal.OpenedItem(GetType(AccountSearch), 1, 0)
            Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
            Dim previous = SynchronizationContext.Current
            ' OnCreate and the search run under a plain SynchronizationContext, and the one in
            ' place before is restored in Finally.
            SynchronizationContext.SetSynchronizationContext(New SynchronizationContext())
            Try
                GetType(AccountSearch).GetMethod("OnCreate", flags, Nothing, Type.EmptyTypes, Nothing).Invoke(dialog, Nothing)
                Assert.Equal("search_ch", dialog.Properties("Account_SearchProvider").Value)
                Dim typed As String() = {"Account_LastName", "Muster", "Account_FirstName", "Hans", "Account_PostalCode", "8001",
                    "Account_City", "Zürich", "Account_Street", "Bahnhofstrasse", "Account_HouseNumber", "12"}
                ' The array holds name/value pairs, so each step of 2 sets property typed(i) to
                ' typed(i+1), for example Account_City to "Zürich".
                For i As Integer = 0 To typed.Length - 1 Step 2
                    dialog.Properties(typed(i)).Value = typed(i + 1)
                Next
                GetType(AccountSearch).GetMethod("SearchInternal", flags).Invoke(dialog, Nothing)
            Finally
                SynchronizationContext.SetSynchronizationContext(previous)
            End Try
            Dim found As Table = Nothing
            ' Results may arrive after SearchInternal returns, so the loop polls up to 300 times
            ' at 100 ms (about 30 s) for a table with rows.
            For i As Integer = 1 To 300
                found = CType(GetType(AccountSearch).GetField("m_SearchResultsTable", flags).GetValue(dialog), Table)
                If found IsNot Nothing AndAlso found.RowCount > 0 Then Exit For
                Thread.Sleep(100)
            Next
            ' "was" joins last and first name with "+", and "wo" joins street, house number,
            ' postal code and city; "ü" is UTF-8 percent-encoded as %c3%bc, and the
            ' case-insensitive comparison also accepts %C3%BC.
            Assert.Equal("was=Muster+Hans&wo=Bahnhofstrasse+12+8001+Z%c3%bcrich&maxnum=10&key=test-key", server.LastQuery, StringComparer.OrdinalIgnoreCase)
            Assert.Equal(1, found.RowCount)
            Assert.Equal({"Muster", "Bahnhofstrasse", "+41441234567", "hans.muster@example.ch"},
                         {found.GetValue(0, "Account_LastName"), found.GetValue(0, "Account_Street"), found.GetValue(0, "Account_Phone"), found.GetValue(0, "Account_Email")})
        End Using
    End Sub

    <Fact>
    Public Sub WithNoProviderKeyThePhoneFieldTakesWhatIsTyped()
        LoggedInPortal.Begin()
        ' With an empty provider key, the phone value set below is expected to read back
        ' unchanged.
        LoggedInPortal.Registry("7506ad77-bdd9-489d-90ab-3dca368b6667", "")
        Dim dialog = LoggedInPortal.OpenedItem(GetType(AccountSearch), 1, 0)
        GetType(AccountSearch).GetMethod("OnCreate", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, Type.EmptyTypes, Nothing).Invoke(dialog, Nothing)
        dialog.Properties("Account_Phone").Value = "044 123 45 67"
        Assert.Equal("044 123 45 67", dialog.Properties("Account_Phone").Value)
    End Sub
End Class
