' Builds recipient suggestions for an e-mail address box from a search string. Load builds SQL
' with GetSelectionSql, runs it through the portal without a cache update, and hands the table to
' ParseSelectionResults. That method reads at most ten rows, drops duplicates and inactive owners,
' and turns each remaining row into a Value with owner, address and display text. An empty search
' lists the current user's recently sent addresses; otherwise a named SQL template is filled with
' prefix LIKE conditions built per word. Results are read through enumeration, Count and
' MatchCount.
Imports System.Linq
Imports System.Collections.Generic
Imports OblaTec.BW2Browser

Namespace Activities

    Public Class EmailAddressesIntelliSense
        Implements IEnumerable(Of Value)

        ''' <summary>
        ''' One suggestion. OwnerId and OwnerBoid stay zero for a bare address with no owning item;
        ''' Text is what the list shows.
        ''' </summary>
        Public Structure Value
            Dim Email As String
            Dim Text As String
            Dim OwnerId As Long
            Dim OwnerBoid As Long
        End Structure

        ''' <summary>
        ''' Limits the rows examined, not the suggestions kept, so skipped duplicates and inactive
        ''' rows shrink the result.
        ''' </summary>
        Private Const MaxLines As Integer = 10
        Private m_Values As List(Of Value)
        ''' <summary>
        ''' Row count of the query before the limit and filters, so it can exceed Count.
        ''' </summary>
        Private m_MatchCount As Integer

        Public ReadOnly Property Count As Integer
            Get
                Return If(m_Values Is Nothing, 0, m_Values.Count)
            End Get
        End Property

        Public ReadOnly Property MatchCount As Integer
            Get
                Return m_MatchCount
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Value) Implements IEnumerable(Of Value).GetEnumerator
            ' Before Load, enumeration yields nothing instead of failing.
            Return If(m_Values Is Nothing, Enumerable.Empty(Of Value)().GetEnumerator(), m_Values.GetEnumerator())
        End Function

        Public Function GetEnumerator1() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
            Return If(m_Values Is Nothing, Enumerable.Empty(Of Value)().GetEnumerator(), m_Values.GetEnumerator())
        End Function

        ''' <summary>
        ''' Every word must match one of the columns; a search of several words may also match the
        ''' whole phrase as a prefix. Example: Ann Lee with columns A, B gives (((A LIKE 'Ann%' OR B
        ''' LIKE 'Ann%') AND (A LIKE 'Lee%' OR B LIKE 'Lee%')) OR (A LIKE 'Ann Lee%' OR B LIKE 'Ann
        ''' Lee%')).
        ''' </summary>
        Private Function GetLikeWords(searchString As String, props As String()) As String
            Dim sb = New Text.StringBuilder()

            Dim words = Split(searchString, " ")
            For i = 0 To words.Length - 1
                If i > 0 Then
                    sb.Append(" AND ")
                End If
                sb.Append("(")
                AppendLikeWordSqlCondition(words(i), props, sb)
                sb.Append(")")
            Next

            If words.Length > 1 Then
                sb.Insert(0, "((").Append(") OR (")
                AppendLikeWordSqlCondition(searchString, props, sb)
                sb.Append("))")
            End If

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Appends one prefix LIKE per column, joined by OR, straight into sb; callers ignore the
        ''' return value.
        ''' </summary>
        Private Function AppendLikeWordSqlCondition(word As String, props As String(), sb As Text.StringBuilder) As String
            For i = 0 To props.Length - 1
                If i > 0 Then
                    sb.Append(" OR ")
                End If
                sb.Append(props(i)).Append(" LIKE '").Append(TextConverter.EscapeSqlLIKE(word)).Append("%'")
            Next
        End Function

        Public Function GetSelectionSql(searchString As String, p As Portal) As String

            ' With no search text, returns the six latest sent addresses of the current user. The
            ' item columns are filled only when the address is not a personnel contact of another
            ' user.
            If String.IsNullOrWhiteSpace(searchString) Then
                Return String.Format("SELECT TOP 6
CASE WHEN PersonnelContact_Personnel_ID IS NULL OR PersonnelContact_Personnel_ID = EmailSent_User_ID THEN COALESCE(i1.Item_ID,i2.Item_ID) END AS Item_ID
, CASE WHEN PersonnelContact_Personnel_ID IS NULL OR PersonnelContact_Personnel_ID = EmailSent_User_ID THEN COALESCE(i1.Item_BOID,i2.Item_BOID) END AS Item_BOID
, EmailSent_Address
FROM terpEmailsSent
LEFT JOIN terpEmailAccounts ON EmailAccount_Email = EmailSent_Address
LEFT JOIN tbw2Items i1 ON i1.Item_ID = EmailAccount_Item_ID
LEFT JOIN tbw2EmailAddresses ON EmailAddress_Address = EmailSent_Address
LEFT JOIN tbw2Items i2 ON i2.Item_ID=EmailAddress_Item_ID
LEFT JOIN terpPersonnelsContacts ON PersonnelContact_ID=EmailAddress_Item_ID
WHERE EmailSent_User_ID = {0}
ORDER BY EmailSent_Date DESC", p.User.ID)
            End If

            ' Stars are removed first. LIKETEXT keeps the raw prefix with single quotes doubled.
            ' The word lists also lose double quotes and have each pair of spaces collapsed once,
            ' so four spaces become two.
            searchString = searchString.Replace("*", "")
            Dim replacements As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
            replacements("LIKETEXT") = "'" + TextConverter.EscapeSqlLIKE(searchString.Replace("'", "''")) + "%'"
            searchString = searchString.Replace(ControlChars.Quote, "").Replace("  ", " ").Replace("'", "''")
            replacements("Personnel_LIKE_WORDS") = GetLikeWords(searchString, {"Personnel_LastName", "Personnel_FirstName", "Personnel_ShortName"})
            replacements("Account_LIKE_WORDS") = GetLikeWords(searchString, {"Account_LastName", "Account_FirstName"})
            replacements("AccountContact_LIKE_WORDS") = GetLikeWords(searchString, {"AccountContact_LastName", "AccountContact_FirstName"})
            replacements("PersonnelContact_LIKE_WORDS") = GetLikeWords(searchString, {"PersonnelContact_LastName", "PersonnelContact_FirstName", "PersonnelContact_Company_Name"})
            ' The named template is expanded with the replacements, matched by key ignoring case.
            ' ParseSelectionResults reads its first three columns by position as item id, object
            ' id and address.
            Return p.Application.StartItem.ReplaceSQL("[{SQLTemplate.Emails.SelectRecipients}]", True, replacements)
        End Function

        Public Sub ParseSelectionResults(t As BW2Browser.Tools.Table, p As Portal)
            m_Values = New List(Of Value)()
            ' m_Values is replaced on each call, so earlier results are dropped.
            m_MatchCount = t.RowCount
            If t.BaseRowCount <= 0 Then
                Return
            End If
            ' Only the template result has this column; the recent-sent query keeps its date
            ' order. These keys are sorted in this priority.
            If t.Columns.Exists("EmailAccount_IsDefault") Then
                t.SortIndexes.Clear()
                t.SortIndexes.Add("EmailAccount_IsDefault", True)
                t.SortIndexes.Add("WasSent", True)
                t.SortIndexes.Add("MyEmail", False)
                t.SortIndexes.Add("WasSentOthers", True)
                t.SortIndexes.Add("EmailSent_Date", True)
                t.SortIndexes.Add("Email", False)
                t.SortIndexes.Sort()
            End If
            ' Keys are id.email for owned rows, plus the bare address for ownerless ones, compared
            ' ignoring case.
            Dim usedTexts As New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
            For i = 0 To t.BaseRowCount - 1
                If i >= MaxLines Then
                    Exit For
                End If
                Dim id As Long = CLng(t.GetValue(i, 0))
                Dim boid As Long = CLng(t.GetValue(i, 1))
                Dim email As String = ""
                If t.Columns.Count > 2 Then
                    email = CStr(t.GetValue(i, 2))
                End If
                ' Example: a row 42, x@y is skipped after 42, X@Y; a row 0, x@y is skipped once an
                ' ownerless x@y was kept, but not because of an owned row with that address.
                If ((id <> 0) AndAlso Not usedTexts.Contains(id & "." & email)) OrElse (id = 0 AndAlso Not usedTexts.Contains(email)) Then
                    ' Inactive owners are skipped before any key is recorded, so a later row for
                    ' the same owner is still checked.
                    If Not IsActive(id, boid) Then
                        Continue For
                    End If
                    Dim vv = New Value()

                    usedTexts.Add(id & "." & email)

                    If boid <> 0 Then
                        vv.OwnerId = id
                        vv.OwnerBoid = boid
                        ' With an address column, the text is the medium item text followed by the
                        ' address in brackets.
                        If t.Columns.Count > 2 Then
                            vv.Email = email
                            vv.Text = String.Format("{0} ({1})", p.Cache.GetItemTextMedium(id), email).Trim()
                        Else
                            vv.Text = p.Cache.GetItemTextLong(id).Trim() ' should be Text instead of email
                        End If
                    Else
                        ' 0 is for emails with a missing contact item in table tbw2EmailAddresses (old data..)
                        usedTexts.Add(email)
                        vv.Text = email
                        vv.Email = email
                    End If

                    m_Values.Add(vv)
                Else
                    Continue For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Reads the owner's active flag from the portal cache, chosen by object kind; kinds not
        ''' listed count as active.
        ''' </summary>
        Private Function IsActive(id As Long, boid As Long) As Boolean
            If boid = Nortavex.Business.Constants.Accounts.Objects.Contact.Id OrElse boid = Nortavex.Business.Constants.Accounts.Objects.ExternalEmployee.Id Then
                Return Portal.CurrentInstance.Cache.GetItemBoolean(id, "[{AccountContact_Active}]")
            ElseIf boid = Nortavex.Business.Constants.Accounts.Objects.PrivateContact.Id Then
                Return Portal.CurrentInstance.Cache.GetItemBoolean(id, "[{PersonnelContact_Active}]")
            ElseIf boid = Nortavex.Business.Constants.Accounts.Objects.Account.Id Then
                Return Portal.CurrentInstance.Cache.GetItemBoolean(id, "[{Account_Active}]")
            ElseIf boid = Nortavex.Business.Constants.Activities.Objects.EmailAccount.Id Then
                Return Portal.CurrentInstance.Cache.GetItemBoolean(id, "[{EmailAccount_Active}]")
            ElseIf boid = Nortavex.Business.Constants.Organization.Objects.Employee.Id Then
                Return Portal.CurrentInstance.Cache.GetItemBoolean(id, "[{Personnel_Active}]")
            Else
                Return True
            End If
        End Function

        Public Sub Load(searchString As String, p As Portal)
            Dim selectionSql = GetSelectionSql(searchString, p)
            Dim t As BW2Browser.Tools.Table = p.GetTableNoCacheUpdate(selectionSql)
            ParseSelectionResults(t, p)
        End Sub

    End Class

End Namespace
