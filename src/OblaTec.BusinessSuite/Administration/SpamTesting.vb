' Decides whether an incoming mail is spam by running a fixed sequence of checks and returning a
' SpamResult whose WhyTrueOrFalse names the rule that decided. RefreshCachedData must run first:
' it fills the keyword tables and the sender whitelists that IsSpam, CheckFromPrivate and
' CheckFromShared read. IsSpam tries the personal sender blacklist, then the whitelists, then
' header flags, shared blacklists and keyword searches. Last come DNS checks: relay IPs found in
' the received-history header and hosts linked from the body go through CheckAddress to the
' spamhaus DNS blacklist. Every stage polls TimeoutToken, and a cancellation anywhere makes IsSpam
' report the mail as spam with reason "TimeOut".
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Client
Imports OblaTec.BW2Global
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net
Imports OblaTec.BusinessSuite.Activities

Namespace Administration
Public Class SpamTesting
    Implements ISpamTesting

    ''' <summary>
    ''' Link prefixes that GetHrefs strips from a lowercased URL; the value 1 becomes the "/1"
    ''' suffix on the host it reports, which CheckEmail reads.
    ''' </summary>
    Dim htDeny As System.Collections.SortedList

    ''' <summary>
    ''' Keys are lowercased addresses with Nothing values. The field stays Nothing until
    ''' RefreshCachedData loads it, and IsSpam then falls back to per-mail SQL queries.
    ''' </summary>
    Private m_EmailAddresses As Hashtable
    Private m_EmailSents As Hashtable

    ''' <summary>
    ''' Keyed by BlacklistKey; these rows have CheckFrom set.
    ''' </summary>
    Private m_BlacklistFrom As Hashtable
    ''' <summary>
    ''' Keyed by BlacklistKey; these rows have CheckFrom cleared, and the subject and text searches
    ''' look them up.
    ''' </summary>
    Private m_BlacklistOthers As Hashtable
    ''' <summary>
    ''' Maps each distinct lowercased keyword to the CheckFrom flag of the first row loaded with
    ''' that text. The subject and text searches skip keywords whose flag is True, and the sender
    ''' checks skip those whose flag is False.
    ''' </summary>
    Private m_BlacklistSearch As Hashtable
    ''' <summary>
    ''' Shared header keywords, from rows whose ItemID is 0.
    ''' </summary>
    Private m_BlacklistSearchHeader As Hashtable
    ''' <summary>
    ''' Per-user header keywords, keyed by BlacklistKey so the user id can be filtered.
    ''' </summary>
    Private m_BlacklistSearchHeaderIndividual As Hashtable

    ''' <summary>
    ''' Per-keyword switches copied from one terpSpamKeywords row.
    ''' </summary>
    Public Structure BlacklistValue
        Public IsFrom As Boolean
        Public IsHeader As Boolean
        Public IsSubject As Boolean
        Public IsText As Boolean
        Public IsDelete As Boolean
    End Structure

    ''' <summary>
    ''' While left at its default value it never reports cancellation, so the many polls in this
    ''' class have no effect until a caller assigns a real token.
    ''' </summary>
    Friend TimeoutToken As CancellationToken
    ''' <summary>
    ''' Used as a Hashtable key. Default structure equality compares both fields, so the same text
    ''' for two users gives two entries. ItemID 0 marks a shared entry, and any other value is the
    ''' owning user.
    ''' </summary>
    Public Structure BlacklistKey
        Public BlacklistText As String
        Public ItemID As Long
    End Structure

    Private m_Portal As Portal

    ''' <summary>
    ''' The prefixes are added here once per instance; GetHrefs only reads them.
    ''' </summary>
    Public Sub New(ByVal portal As Portal)
        m_Portal = portal
        htDeny = New System.Collections.SortedList
        htDeny("http://") = 1
        htDeny("https://") = 1
        htDeny("ftp://") = 1
        htDeny("\\") = 1
        htDeny("//") = 1
    End Sub

    ''' <summary>
    ''' Holds one string per host: a result digit, a digit for the DNSLookupErrorIsSpam flag, then
    ''' the reason, e.g. "10IP on Blacklist Server". RefreshCachedData clears it.
    ''' </summary>
    Private m_AddressLookupCache As New Hashtable()
    ''' <summary>
    ''' Returns True when the host should count as spam and puts the cause in reason. Results are
    ''' cached by host only, so a cached answer is returned even when a later call passes a
    ''' different DNSLookupErrorIsSpam.
    ''' </summary>
    Function CheckAddress(hostString As String, ByRef reason As String, Optional DNSLookupErrorIsSpam As Boolean = False) As Boolean
        Dim result As Boolean = False
        reason = ""

        If m_AddressLookupCache.ContainsKey(hostString) Then
            ' Character 0 is the result and character 1 is the cached flag, so the reason starts
            ' at index 2.
            reason = m_AddressLookupCache.Item(hostString)
            result = CBool(reason.Substring(0, 1))
            reason = reason.Substring(2)
        Else

            Try
                Dim ipaddr As Boolean = True

                ' A non-numeric label only ends the scan and leaves ipaddr True, so host names
                ' also reach resolution. A numeric label outside 0..255, such as "300", skips the
                ' lookup.
                For Each ipadr As String In Split(hostString, ".")
                    If Not IsNumeric(ipadr) Then
                        Exit For
                    End If
                    Dim val As Integer = CInt(ipadr)
                    If val < 0 OrElse val > 255 Then
                        ipaddr = False
                        Exit For
                    End If
                Next

                If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

                If ipaddr Then
                    Dim host As IPHostEntry = Dns.GetHostEntry(hostString)

                    If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

                    For x As Integer = 0 To host.AddressList.Length - 1
                        Dim bytes As Byte() = host.AddressList(x).GetAddressBytes()
                        Dim address As String = ""
                        For i As Integer = bytes.GetUpperBound(0) To 0 Step -1
                            If address <> "" Then
                                address += "."
                            End If
                            address &= bytes(i)
                        Next

                        If CheckIPBlacklist(address) Then
                            result = True
                            reason = "IP on Blacklist Server"
                            Exit For
                        End If
                    Next
                End If
            Catch ex As SocketException
                ' With this error the result is not spam whatever the flag says. Other socket
                ' errors count as spam only when the caller passes DNSLookupErrorIsSpam.
                If ex.ErrorCode = SocketErrorCode.WSATRY_AGAIN Then ' Host not found
                    result = False
                ElseIf DNSLookupErrorIsSpam Then
                    result = True
                    reason = "DNS lookup error"
                End If
            Catch ex As OperationCanceledException
                ' Cancellation is rethrown so that IsSpam can turn it into a "TimeOut" result
                ' instead of caching it.
                Throw
            Catch ex As ArgumentNullException
                result = True
                reason = "internal error"
            Catch ex As Exception
                result = True
                reason = "internal error"
            End Try

            ' Failures are cached as well, so a host that failed once keeps that answer until
            ' RefreshCachedData clears the cache.
            m_AddressLookupCache.Item(hostString) = IIf(result, "1", "0") & IIf(DNSLookupErrorIsSpam, "1", "0") & reason

        End If

        Return result
    End Function

    ''' <summary>
    ''' Winsock error numbers as reported by SocketException.ErrorCode.
    ''' </summary>
    Private Enum SocketErrorCode
        WSAHOST_NOT_FOUND = 11001
        WSATRY_AGAIN = 11002
        WSANO_RECOVERY = 11003
        WSANO_DATA = 11004
    End Enum

    ''' <summary>
    ''' Shared and reads Portal.CurrentInstance instead of an instance portal. When that registry
    ''' switch is off, no DNS query is made at all.
    ''' </summary>
    Public Shared Function CheckIPBlacklist(ByVal IPString As String) As Boolean
        If Not Portal.CurrentInstance.RegistryEntryBoolean("548d2c17-47d8-47ec-b664-35193aa960d6") Then
            Return False
        End If

        Try
            ' Expects the reversed address from CheckAddress. A listed address resolves under the
            ' spamhaus zone, and an unlisted one raises a SocketException, which the handler below
            ' turns into False.
            Dim host As IPHostEntry = Dns.GetHostEntry(IPString & ".sbl-xbl.spamhaus.org")

            For x As Integer = 0 To host.AddressList.Length - 1
                ' Listed entries answer with a loopback address in 127.0.0.x; any other answer is
                ' ignored.
                If host.AddressList(x).ToString().StartsWith("127.0.0.") Then
                    Return True
                End If
            Next
        Catch ex As SocketException
            Return False
        Catch ex As ArgumentNullException
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks each bracketed IP in the received-history header field, in order, and stops at the
    ''' first one CheckAddress flags. A DNS failure is not spam here, because the flag is left at
    ''' its default.
    ''' </summary>
    Function CheckEmailFile(header As String, ByRef reason As String) As Boolean
        reason = ""
        Dim ret As Boolean
        Dim value As String = GetHeaderField(header, "urn:schemas:mailheader:received-history")
        Dim itemRegex As New Regex("\[(\d+.\d+.\d+.\d+)\]")
        Dim foundmatch As Match = itemRegex.Match(value)
        Do While foundmatch.Success
            If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

            If CheckAddress(foundmatch.Groups(1).Value, reason) Then
                ret = True
                Exit Do
            End If
            foundmatch = foundmatch.NextMatch
        Loop
        Return ret
    End Function

    ''' <summary>
    ''' Treats the header as "name=value" lines separated by CRLF and returns the value, or "" when
    ''' the name is absent. For example, in "x=1" CRLF "urn:a=foo" CRLF the name "urn:a" is found at
    ''' index 5, the CRLF at 14, and the substring from 11 with length 3 is "foo".
    ''' </summary>
    Private Function GetHeaderField(Header As String, urn As String) As String
        Dim i As Integer
        i = Header.IndexOf(urn & "=")
        If i >= 0 Then
            Dim j As Integer = Header.IndexOf(vbCrLf, i)
            If j < 0 Then
                j = Header.Length
            End If

            Return Header.Substring(i + urn.Length + 1, j - i - urn.Length - 1)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Stops at the first linked host CheckAddress flags. With no hit the function ends without a
    ''' Return, so it yields False.
    ''' </summary>
    Function CheckEmail(Text As String, From As String, ByRef reason As String) As Boolean
        For Each value As String In GetHrefs(Text, From)
            If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

            Dim l() As String = Split(value, "/")
            ' Each entry GetHrefs returns ends either with no suffix or with "/1", so this
            ' argument is True for all of them and a DNS lookup error counts as spam.
            If CheckAddress(l(0), reason, l.Length = 1 OrElse l(1) = "1") Then
                Return True
            End If
        Next
    End Function

    Protected Function GetMailDomain(ByVal emailadr As String) As String
        Dim idx As Integer = emailadr.LastIndexOf("@")
        If idx >= 0 Then
            emailadr = emailadr.Substring(idx + 1)
            idx = emailadr.IndexOf(">")
            If idx >= 0 Then
                emailadr = emailadr.Substring(0, idx)
            End If
            Return emailadr
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Gathers distinct host names from href attributes and bare URLs. The sender's own domain is
    ''' pre-seeded in the duplicate table, so it is never reported.
    ''' </summary>
    Private Function GetHrefs(Text As String, From As String) As String()
        Dim List As New ArrayList
        Dim match As Match
        Dim total As String = Text

        Dim hash As New Hashtable
        Dim domain As String = GetMailDomain(From)
        If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()
        If drx.IsMatch(domain) Then
            hash(domain) = 1
        End If
        If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

        For Each reg As Regex In regexs
            If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

            match = reg.Match(total)
            Do While match.Success
                If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

                Dim href As String = match.Groups(1).Value.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                Dim val As String = ""
                For Each de As DictionaryEntry In htDeny
                    If href.StartsWith(de.Key) Then
                        href = href.Substring(CStr(de.Key).Length)
                        val = "/" & de.Value
                        Exit For
                    End If
                Next
                ' A link that still starts with '/' after stripping is a local path, and "/0"
                ' drops it.
                If href.StartsWith("/") Then
                    val = "/0"
                End If

                Dim i As Integer = href.IndexOfAny("\/><:".ToCharArray)
                If i >= 0 Then
                    href = href.Substring(0, i)
                End If

                ' A name with no dot, such as "localhost", is dropped.
                If href.IndexOf("."c) < 0 Then
                    val = "/0"
                End If

                If Not drx.IsMatch(href) Then
                    val = "/0"
                End If

                If val <> "/0" Then
                    ' Names starting with "www" are marked "/1" even without a scheme prefix.
                    If href.StartsWith("www") Then
                        val = "/1"
                    End If
                    If Not hash.ContainsKey(href) Then
                        hash(href) = 1
                        List.Add(href & val)
                    End If
                End If
                match = match.NextMatch
            Loop
        Next

        Return List.ToArray(GetType(String))
    End Function

    ''' <summary>
    ''' Clears the DNS cache and rebuilds every keyword table from terpSpamKeywords, making up to
    ''' three attempts with two seconds between failures.
    ''' </summary>
    Public Sub RefreshCachedData()
        m_AddressLookupCache.Clear()

        For count As Integer = 1 To 3
            Try
                Dim cmBlacklist As String = "SELECT * FROM terpSpamKeywords"
                Dim tbBlacklist As Tools.Table = m_Portal.GetTable(cmBlacklist)
                ' New tables are created on each attempt, so a failed attempt leaves partly filled
                ' tables until a later attempt replaces them.
                m_BlacklistFrom = New Hashtable
                m_BlacklistOthers = New Hashtable
                m_BlacklistSearch = New Hashtable
                m_BlacklistSearchHeader = New Hashtable
                m_BlacklistSearchHeaderIndividual = New Hashtable

                Dim key As SpamTesting.BlacklistKey
                Dim value As SpamTesting.BlacklistValue
                For i As Integer = 0 To tbBlacklist.RowCount - 1
                    key.BlacklistText = CStr(tbBlacklist.GetValue(i, "SpamKeyword_Text")).ToLower(System.Globalization.CultureInfo.InvariantCulture)
                    key.ItemID = CLng(tbBlacklist.GetValue(i, "SpamKeyword_User_ID"))
                    value.IsFrom = CBool(tbBlacklist.GetValue(i, "SpamKeyword_CheckFrom"))
                    value.IsHeader = CBool(tbBlacklist.GetValue(i, "SpamKeyword_CheckHeader"))
                    value.IsSubject = CBool(tbBlacklist.GetValue(i, "SpamKeyword_CheckSubject"))
                    value.IsText = CBool(tbBlacklist.GetValue(i, "SpamKeyword_CheckText"))
                    value.IsDelete = CBool(tbBlacklist.GetValue(i, "SpamKeyword_DeleteMail"))

                    ' When several rows share a text, for example one per user, only the first
                    ' row's CheckFrom flag is kept here.
                    If Not m_BlacklistSearch.ContainsKey(key.BlacklistText) Then
                        m_BlacklistSearch.Add(key.BlacklistText, value.IsFrom)
                    End If

                    If value.IsFrom Then
                        If Not m_BlacklistFrom.ContainsKey(key) Then
                            m_BlacklistFrom.Add(key, value)
                        End If
                    Else
                        If Not m_BlacklistOthers.ContainsKey(key) Then
                            m_BlacklistOthers.Add(key, value)
                        End If
                    End If

                    If value.IsHeader Then
                        ' Header keywords with ItemID 0 apply to every user; any other ItemID is
                        ' matched only for that user.
                        If key.ItemID = 0 Then
                            m_BlacklistSearchHeader(key.BlacklistText) = True
                        Else
                            m_BlacklistSearchHeaderIndividual(key) = value
                        End If
                    End If
                Next

                Dim tableCount As Long = m_Portal.GetSQLValue("SELECT COUNT (*) FROM tbw2EmailAddresses")
                ' At 50000 or more rows the whitelists are not reloaded. They stay as they were,
                ' which is Nothing before any load, and IsSpam then queries the database per mail.
                If tableCount < 50000 Then
                    Dim tables() As OblaTec.BW2Browser.Tools.Table = m_Portal.GetTables("SELECT EmailAddress_Address FROM tbw2EmailAddresses", "SELECT EmailSent_Address,EmailSent_User_ID FROM terpEmailsSent")

                    m_EmailAddresses = New Hashtable

                    Dim addr As String
                    Dim i As Integer
                    For i = 0 To tables(0).RowCount - 1
                        addr = CStr(tables(0).GetValue(i, "EmailAddress_Address")).ToLower(System.Globalization.CultureInfo.InvariantCulture)
                        If addr <> "" Then
                            If Not m_EmailAddresses.ContainsKey(addr) Then
                                m_EmailAddresses.Add(addr, Nothing)
                            End If
                        End If
                    Next

                    m_EmailSents = New Hashtable

                    i = 0
                    For i = 0 To tables(1).RowCount - 1
                        addr = CStr(tables(1).GetValue(i, "EmailSent_Address")).ToLower(System.Globalization.CultureInfo.InvariantCulture)
                        Dim uid As Long = CLng(tables(1).GetValue(i, "EmailSent_User_ID"))
                        ' Rows with an empty address or user id 0 are left out of the
                        ' "uid;address" set.
                        If addr <> "" AndAlso uid <> 0 Then
                            Dim combo As String = uid.ToString & ";" & addr
                            If Not m_EmailSents.ContainsKey(combo) Then
                                m_EmailSents.Add(combo, Nothing)
                            End If
                        End If
                    Next

                    tables = Nothing
                End If

            Catch ex As Exception
                m_Portal.Trace.Log(ex, "Refreshing Cached Data", Me)
                ' A failure after an earlier successful whitelist load ends the retries and keeps
                ' that load; otherwise the loop waits and tries again.
                If m_EmailSents Is Nothing = False Then Exit For
                Thread.Sleep(2000)
                Continue For
            End Try
            ' Reached only after an attempt completes without an exception.
            Exit For
        Next
    End Sub

    Dim drx As New Regex("^(?:[a-zA-Z0-9](?:[a-zA-Z0-9\-](?!\.)){0,61}[a-zA-Z0-9]?\.)*[a-zA-Z0-9](?:[a-zA-Z0-9\-](?!$)){0,61}[a-zA-Z0-9]?$", RegexOptions.Compiled)

    ''' <summary>
    ''' The first pattern takes an href value in double-quoted, single-quoted or bare form; the
    ''' second takes whole http or https URLs up to whitespace. A link caught by both is reported
    ''' once, because GetHrefs removes duplicates.
    ''' </summary>
    Dim regexs() As Regex = _
        {New Regex("href\s*=\s*(?:""(?<1>[^""]*)""|'(?<1>[^']*)'|(?<1>\S+))", RegexOptions.IgnoreCase Or RegexOptions.Compiled), _
         New Regex("(http[s]?://\S+)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)}

    ''' <summary>
    ''' Runs the checks in a fixed order and returns at the first one that decides. The personal
    ''' sender blacklist wins over the whitelists, while shared blacklists and keyword rules only
    ''' run for senders that are not whitelisted. It depends on RefreshCachedData having filled the
    ''' tables; otherwise the null reference is caught below and the mail is reported as not spam.
    ''' </summary>
    Public Function IsSpam(MailFrom As String, UserID As Long, MailSubject As String, MailText As String, MailHeader As String, Optional ByVal Aggressive As Boolean = True) As SpamResult
        Dim spamKey As SpamTesting.SpamResult
        If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

        Try
            Dim CheckTextAndSubject As Boolean = True
            Dim Domains As String() = Me.Domains
            ' A list whose first entry is "" counts as no local domains.
            If Domains Is Nothing OrElse Domains.Length = 0 OrElse Domains(0) = "" Then Domains = New String() {}
            Dim domain As String = GetMailDomain(MailFrom).ToLower(System.Globalization.CultureInfo.InvariantCulture)

            ' Array.IndexOf compares exactly, so Domains entries must be lowercase to match the
            ' lowered sender domain. A match with whitelisting disabled skips only the whitelist
            ' lookups.
            If Domains.Length > 0 AndAlso Array.IndexOf(Domains, domain) >= 0 Then
                If Not WhitelistingEnabled Then CheckTextAndSubject = False
            End If

            Dim key As SpamTesting.BlacklistKey
            spamKey = New SpamTesting.SpamResult With {.IsSpam = False, .DeleteMail = False, .OnWhiteList = False, .WhyTrueOrFalse = ""}
            ' Mail for user 0 is never tested and returns the not-spam result.
            If UserID = 0 Then Return spamKey

            MailFrom = MailFrom.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            MailSubject = MailSubject.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            ' Only the body is allowed to be Nothing; a Nothing subject or header throws, and the
            ' general handler returns the result without marking spam.
            MailText = If(MailText IsNot Nothing, MailText.ToLower(System.Globalization.CultureInfo.InvariantCulture), String.Empty)
            MailHeader = MailHeader.ToLower(System.Globalization.CultureInfo.InvariantCulture)

            MailFrom = EmailBase.GetMailAddress(MailFrom)

            If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

            'Check From
            If CheckFromPrivate(UserID, MailFrom, spamKey) Then Return spamKey
            If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()
            ' A whitelisted sender returns here, so the shared blacklist and keyword checks after
            ' this block never apply to it.
            If CheckTextAndSubject Then
                ' Without the cached whitelists, two queries check the address table and this
                ' user's sent-mail table for the sender.
                If m_EmailAddresses Is Nothing Then
                    'EMAIL ADDRESS LOOK-UP
                    Dim cms() As String = _
                        {"SELECT EmailAddress_Address FROM tbw2EmailAddresses WHERE EmailAddress_Address= " & CDBStr(MailFrom), _
                         "SELECT EmailAccount_Item_ID FROM terpEmailsSent INNER JOIN terpEmailAccounts ON EmailAccount_Item_ID=EmailSent_User_ID WHERE EmailAccount_Item_ID=" & CDBStr(UserID) & " AND EmailSent_Address=" & CDBStr(MailFrom)}
                    Dim tables() As Tools.Table = m_Portal.GetTables(cms)
                    If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()
                    If tables(0).RowCount > 0 Then
                        spamKey.IsSpam = False
                        spamKey.OnWhiteList = True
                        spamKey.WhyTrueOrFalse = "Sender on Address Table"
                        Return spamKey
                    ElseIf tables(1).RowCount > 0 Then
                        spamKey.IsSpam = False
                        spamKey.OnWhiteList = True
                        spamKey.WhyTrueOrFalse = "Sender on Sent Table"
                        Return spamKey
                    End If
                ElseIf m_EmailAddresses.ContainsKey(MailFrom) Then
                    spamKey.IsSpam = False
                    spamKey.OnWhiteList = True
                    spamKey.WhyTrueOrFalse = "Sender on Address Hashtable"
                    Return spamKey
                Else
                    If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()
                    'EMAIL SEND LOOK-UP
                    Dim combo As String = UserID & ";" & MailFrom
                    ' The combination key matches the "uid;address" format built by
                    ' RefreshCachedData.
                    If m_EmailSents.ContainsKey(combo) Then
                        spamKey.IsSpam = False
                        spamKey.OnWhiteList = True
                        spamKey.WhyTrueOrFalse = "Sender on Sent Hashtable"
                        Return spamKey
                    End If
                End If
            End If

            If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

            ' The header is already lowercased, so this flag is found whatever its original case.
            If MailHeader.IndexOf("spam-flag=yes") > -1 Then
                spamKey.IsSpam = True
                spamKey.WhyTrueOrFalse = "External Spam Check"
                Return spamKey
            End If

            If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()
            ' Only the Aggressive overload applies this rule, and it needs both an anchor and an
            ' image tag in the lowered body.
            If Aggressive AndAlso MailText.IndexOf("<a href=") > -1 AndAlso MailText.IndexOf("<img src=") > -1 Then
                spamKey.IsSpam = True
                spamKey.WhyTrueOrFalse = "Link and Image"
                Return spamKey
            End If

            If CheckFromShared(MailFrom, spamKey) Then Return spamKey
            If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

            'The following steps need to do complete word searches rather than sub-string searches
            'Check Text input
            Dim testtext As String = MailHeader

            ' Only the first occurrence of each keyword is tested. If that occurrence is part of a
            ' longer word, the keyword is skipped even when a standalone copy appears later.
            For Each searchString As String In m_BlacklistSearchHeader.Keys
                If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

                Dim index As Integer = testtext.IndexOf(searchString)
                If index < 0 Then Continue For
                ' The character before the match must not be a letter; "loan" inside "aloan" is
                ' skipped, and inside "x-loan" it matches.
                If index <> 0 AndAlso IsWordDelimiter(testtext.Chars(index - 1)) = False Then Continue For

                ' A match that reaches the end of the text needs no delimiter after it.
                If (index + searchString.Length) < testtext.Length Then
                    Dim endIndex As Integer = (index + searchString.Length)
                    If IsWordDelimiter(testtext.Chars(endIndex)) = False Then Continue For
                End If

                spamKey.WhyTrueOrFalse = "Header Text on Blacklist: " & searchString
                spamKey.IsSpam = True
                Return spamKey
            Next

            testtext = MailHeader
            For Each pair As DictionaryEntry In m_BlacklistSearchHeaderIndividual
                If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

                Dim item As SpamTesting.BlacklistKey = CType(pair.Key, SpamTesting.BlacklistKey)
                ' Entries belonging to other users are passed over.
                If item.ItemID <> UserID Then Continue For

                Dim searchString As String = item.BlacklistText
                Dim index As Integer = testtext.IndexOf(searchString)
                If index < 0 Then Continue For
                If index <> 0 AndAlso IsWordDelimiter(testtext.Chars(index - 1)) = False Then Continue For

                If (index + searchString.Length) < testtext.Length Then
                    Dim endIndex As Integer = (index + searchString.Length)
                    If IsWordDelimiter(testtext.Chars(endIndex)) = False Then Continue For
                End If

                spamKey.WhyTrueOrFalse = "Individual Header Text on Blacklist: " & searchString
                spamKey.IsSpam = True
                Return spamKey
            Next

            'Check Subject with special characters ?!. Special Characters except for '?!.' are counted as part of the word.
            For Each pair As DictionaryEntry In m_BlacklistSearch
                If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

                ' Keywords whose first loaded row is a sender entry are left to the sender checks.
                If CBool(pair.Value) Then Continue For

                Dim testpairtext As String = MailSubject
                Dim searchpairstring As String = CStr(pair.Key)

                ' Strips ?, ! and . from the subject unless the keyword itself contains them.
                ' "free money!!!" then matches "money", while "cheap.pills" becomes "cheappills"
                ' and no longer matches "cheap".
                If InStr(searchpairstring, "?") = 0 Then
                    testpairtext = testpairtext.Replace("?", "")
                End If
                If InStr(searchpairstring, "!") = 0 Then
                    testpairtext = testpairtext.Replace("!", "")
                End If
                If InStr(searchpairstring, ".") = 0 Then
                    testpairtext = testpairtext.Replace(".", "")
                End If

                Dim index As Integer = testpairtext.IndexOf(searchpairstring)
                If index >= 0 Then
                    If index = 0 OrElse IsWordDelimiter(testpairtext.Chars(index - 1)) Then
                        If (index + searchpairstring.Length) >= testpairtext.Length OrElse IsWordDelimiter(testpairtext.Chars(index + searchpairstring.Length)) Then
                            key.BlacklistText = pair.Key
                            key.ItemID = 0
                            ' The personal entry for this user is looked up only when no shared
                            ' entry exists. A shared entry without the subject flag ends the check
                            ' for that keyword.
                            If m_BlacklistOthers.ContainsKey(key) Then
                                Dim val As SpamTesting.BlacklistValue = CType(m_BlacklistOthers.Item(key), SpamTesting.BlacklistValue)
                                If val.IsSubject Then
                                    spamKey.WhyTrueOrFalse = "Subject on Blacklist: " & pair.Key
                                    spamKey.IsSpam = True
                                    Return spamKey
                                End If
                            Else
                                key.ItemID = UserID
                                If m_BlacklistOthers.ContainsKey(key) Then
                                    Dim val As SpamTesting.BlacklistValue = CType(m_BlacklistOthers.Item(key), SpamTesting.BlacklistValue)
                                    If val.IsSubject Then
                                        spamKey.WhyTrueOrFalse = "Subject on Personal Blacklist: " & pair.Key
                                        spamKey.IsSpam = True
                                        Return spamKey
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            'Check Text with special characters ?. Special Characters except for '?.' are counted as part of the word.
            testtext = MailSubject & vbCrLf & MailText
            ' Searches the subject, left unstripped here, joined to the body. It uses the same
            ' shared-then-personal lookup as above but checks the text flag.
            For Each pair As DictionaryEntry In m_BlacklistSearch
                If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()
                If CBool(pair.Value) Then Continue For

                Dim searchString As String = CStr(pair.Key)

                Dim index As Integer = testtext.IndexOf(searchString)
                If index >= 0 Then
                    If index = 0 OrElse IsWordDelimiter(testtext.Chars(index - 1)) Then
                        If (index + searchString.Length) >= testtext.Length OrElse IsWordDelimiter(testtext.Chars(index + searchString.Length)) Then
                            key.BlacklistText = pair.Key
                            key.ItemID = 0
                            If m_BlacklistOthers.ContainsKey(key) Then
                                Dim val As SpamTesting.BlacklistValue = CType(m_BlacklistOthers.Item(key), SpamTesting.BlacklistValue)
                                If val.IsText Then
                                    spamKey.WhyTrueOrFalse = "Text on Blacklist: " & pair.Key
                                    spamKey.IsSpam = True
                                    Return spamKey
                                End If
                            Else
                                key.ItemID = UserID
                                If m_BlacklistOthers.ContainsKey(key) Then
                                    Dim val As SpamTesting.BlacklistValue = CType(m_BlacklistOthers.Item(key), SpamTesting.BlacklistValue)
                                    If val.IsText Then
                                        spamKey.WhyTrueOrFalse = "Text on Personal Blacklist: " & pair.Key
                                        spamKey.IsSpam = True
                                        Return spamKey
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            'SPF Flags
            If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

            ' The reason is written straight into the result. CheckAddress resets it to "" for a
            ' clean host, so a mail that passes every check usually ends with an empty reason.
            spamKey.IsSpam = CheckEmailFile(MailHeader, spamKey.WhyTrueOrFalse)
            If spamKey.IsSpam Then Return spamKey

            If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

            'check if email provider is on blacklist
            spamKey.IsSpam = CheckEmail(MailText, MailFrom, spamKey.WhyTrueOrFalse)
            ' CheckEmail reports the last CheckAddress reason it saw, or leaves the previous one
            ' in place when the body links to no hosts.
            If spamKey.IsSpam Then Return spamKey

            Return spamKey

        Catch e As OperationCanceledException
            ' Any cancellation during the checks marks the mail as spam.
            spamKey.IsSpam = True
            spamKey.WhyTrueOrFalse = "TimeOut"
            Return spamKey

        Catch ex As Exception
            ' Other errors are logged and return the result as it stood. Before initialization
            ' that result is the default structure, whose WhyTrueOrFalse is Nothing.
            m_Portal.Trace.Log(ex, Me)
            Return spamKey

        End Try

    End Function

    ''' <summary>
    ''' Looks for this user's personal sender entries, first for the full address and then for its
    ''' domain. Both need the keyword's search flag set and a BlacklistKey with this UserID in the
    ''' sender table. Without a hit the function yields False.
    ''' </summary>
    Private Function CheckFromPrivate(UserID As Long, MailFrom As String, ByRef IsSpam As SpamTesting.SpamResult) As Boolean
        If m_BlacklistSearch.ContainsKey(MailFrom) Then
            If CBool(m_BlacklistSearch.Item(MailFrom)) Then
                Dim key As SpamTesting.BlacklistKey
                key.BlacklistText = MailFrom
                key.ItemID = UserID
                If m_BlacklistFrom.ContainsKey(key) Then
                    IsSpam.WhyTrueOrFalse = "Sender on Personal Blacklist"
                    IsSpam.IsSpam = True
                    Return True
                End If
            End If
        End If

        If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

        Dim addressPosition As Integer = MailFrom.IndexOf("@")
        ' An '@' in the last position leaves no domain; for "a@" the position 1 is greater than 0,
        ' so it is discarded. The first '@' is used here, while GetMailDomain uses the last.
        If addressPosition > -1 AndAlso addressPosition > MailFrom.Length - 2 Then addressPosition = -1
        If addressPosition > -1 Then
            Dim domainName As String = MailFrom.Substring(addressPosition + 1)
            If m_BlacklistSearch.ContainsKey(domainName) Then
                If CBool(m_BlacklistSearch.Item(domainName)) Then
                    Dim key As SpamTesting.BlacklistKey
                    key.BlacklistText = domainName
                    key.ItemID = UserID
                    If m_BlacklistFrom.ContainsKey(key) Then
                        IsSpam.WhyTrueOrFalse = "Sender Domain on Personal Blacklist"
                        IsSpam.IsSpam = True
                        Return True
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Same two lookups as CheckFromPrivate but with ItemID 0, so only shared sender entries match.
    ''' </summary>
    Private Function CheckFromShared(MailFrom As String, ByRef IsSpam As SpamTesting.SpamResult) As Boolean
        'CHECK BLACKLIST
        If m_BlacklistSearch.ContainsKey(MailFrom) Then
            If CBool(m_BlacklistSearch.Item(MailFrom)) Then
                Dim key As SpamTesting.BlacklistKey
                key.BlacklistText = MailFrom
                key.ItemID = 0
                If m_BlacklistFrom.ContainsKey(key) Then
                    IsSpam.WhyTrueOrFalse = "Sender on Blacklist"
                    IsSpam.IsSpam = True
                    Return True
                End If
            End If
        End If

        If TimeoutToken.IsCancellationRequested Then TimeoutToken.ThrowIfCancellationRequested()

        Dim addressPosition As Integer = MailFrom.IndexOf("@")
        If addressPosition > -1 AndAlso addressPosition > MailFrom.Length - 2 Then addressPosition = -1
        If addressPosition > -1 Then
            Dim domainName As String = MailFrom.Substring(addressPosition + 1)
            If m_BlacklistSearch.ContainsKey(domainName) Then
                If CBool(m_BlacklistSearch.Item(domainName)) Then
                    Dim key As SpamTesting.BlacklistKey
                    key.BlacklistText = domainName
                    key.ItemID = 0
                    If m_BlacklistFrom.ContainsKey(key) Then
                        IsSpam.WhyTrueOrFalse = "Sender Domain on Blacklist"
                        IsSpam.IsSpam = True
                        Return True
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Any non-letter is a boundary, including digits and punctuation, so "loan" matches inside
    ''' "loan2" but not inside "loans".
    ''' </summary>
    Private Function IsWordDelimiter(ch As Char) As Boolean
        Return Not Char.IsLetter(ch)
    End Function

    ''' <summary>
    ''' Filled by IsSpam. WhyTrueOrFalse names the deciding rule.
    ''' </summary>
    Public Structure SpamResult
        Public IsSpam As Boolean
        Public DeleteMail As Boolean
        Public OnWhiteList As Boolean
        Public WhyTrueOrFalse As String
    End Structure

    Public Function IsSpam(emailFrom As String, userID As Long, subject As String, body As String, header As String) As SpamResult Implements ISpamTesting.IsSpam
        ' The interface entry point runs with Aggressive off, so the link-and-image rule never
        ' applies through it.
        Return IsSpam(emailFrom, userID, subject, body, header, False)
    End Function

    ''' <summary>
    ''' Lowercase domains of the local organisation; see the whitelisting rule in IsSpam.
    ''' </summary>
    Public Domains As String() = {}
    ''' <summary>
    ''' When False, senders from Domains skip the whitelist lookups and go through the remaining
    ''' checks.
    ''' </summary>
    Public WhitelistingEnabled As Boolean = True
End Class
End Namespace
