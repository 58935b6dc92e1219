' Builds the SQL that suggests recipients for SMS address entry from the text the user has typed.
' Blank input selects the six most recent addresses the current user sent to, resolving the owning
' item through e-mail accounts or stored addresses. Other input is cleaned and split into words,
' and each word becomes prefix LIKE conditions over personnel, account, account contact and
' personnel contact name columns. Those conditions fill a SQL template through the start item's
' ReplaceSQL.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Script
Imports OblaTec.BW2Browser.Tools

Namespace Activities

    Public Class SmsAddressesIntelliSense
        Implements IEnumerable(Of SmsAddressesIntelliSense.Value)

        Private Const MaxLines As Integer = 10
        ''' <summary>
        ''' Count and the enumerator treat a Nothing list as empty.
        ''' </summary>
        Private m_Values As List(Of Value)
        Private m_MatchCount As Integer

        Public Structure Value
            Public Email As String
            Public Text As String
            Public OwnerId As Long
            Public OwnerBoid As Long
        End Structure

        Public ReadOnly Property Count As Integer
            Get
                If m_Values Is Nothing Then Return 0
                Return m_Values.Count
            End Get
        End Property

        Public ReadOnly Property MatchCount As Integer
            Get
                Return m_MatchCount
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Value) Implements IEnumerable(Of Value).GetEnumerator
            If m_Values Is Nothing Then Return Enumerable.Empty(Of Value)().GetEnumerator()
            Return m_Values.GetEnumerator
        End Function

        Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>
        ''' Each space-separated word must prefix-match at least one column. With several words the
        ''' whole phrase is also offered, so "ann lee" over columns A and B gives "((A LIKE 'ann%'
        ''' OR B LIKE 'ann%') AND (A LIKE 'lee%' OR B LIKE 'lee%')) OR (A LIKE 'ann lee%' OR B LIKE
        ''' 'ann lee%'))".
        ''' </summary>
        Private Function GetLikeWords(searchString As String, props As String()) As String
            Dim sb As New Text.StringBuilder

            Dim arrWords As String() = Split(searchString, " ")
            For i As Integer = 0 To arrWords.Length - 1
                If i > 0 Then sb.Append(" AND ")
                sb.Append("("c)
                AppendLikeWordSqlCondition(arrWords(i), props, sb)
                sb.Append(")"c)
            Next

            If arrWords.Length > 1 Then
                sb.Insert(0, "((").Append(") OR (")
                AppendLikeWordSqlCondition(searchString, props, sb)
                sb.Append("))")
            End If

            Return sb.ToString()
        End Function

        Private Function AppendLikeWordSqlCondition(word As String, props As String(), sb As System.Text.StringBuilder) As String
            For x As Integer = 0 To props.Length - 1
                If x > 0 Then sb.Append(" OR ")
                ' Writes into the caller's builder one escaped prefix LIKE per column, joined by
                ' OR.
                sb.Append(props(x)).Append(" LIKE '").Append(TextConverter.EscapeSqlLIKE(word, False, False, False)).Append("%'")
            Next
        End Function

        Public Function GetSelectionSql(searchString As String, p As Portal) As String
            Dim sql As String = Nothing

            Dim strClean As String = searchString
            ' Whitespace-only input counts as blank.
            If Trim(strClean) = "" Then
                sql = "SELECT TOP 6 " &
                        "CASE WHEN PersonnelContact_Personnel_ID IS NULL OR PersonnelContact_Personnel_ID=EmailSent_User_ID THEN COALESCE(i1.Item_ID,i2.Item_ID) END AS Item_ID, " &
                        "CASE WHEN PersonnelContact_Personnel_ID IS NULL OR PersonnelContact_Personnel_ID=EmailSent_User_ID THEN COALESCE(i1.Item_BOID,i2.Item_BOID) END AS Item_BOID, " &
                        "EmailSent_Address FROM terpEmailsSent " &
                        "LEFT JOIN terpEmailAccounts ON EmailAccount_Email = EmailSent_Address " &
                        "LEFT JOIN tbw2Items i1 ON i1.Item_ID=EmailAccount_Item_ID " &
                        "LEFT JOIN tbw2EmailAddresses ON EmailAddress_Address = EmailSent_Address " &
                        "LEFT JOIN tbw2Items i2 ON i2.Item_ID=EmailAddress_Item_ID " &
                        "LEFT JOIN terpPersonnelsContacts ON PersonnelContact_ID=EmailAddress_Item_ID " &
                        "WHERE EmailSent_User_ID=" & p.User.ID & " ORDER BY EmailSent_Date DESC"
            Else
                ' Removes double quotes and doubles single quotes. Double spaces are collapsed in
                ' a single pass, so three spaces become two.
                strClean = Replace(strClean, Chr(34), "")
                strClean = strClean.Replace("  ", " ")
                strClean = strClean.Replace("'", "''")

                Dim replacements As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
                ' LIKETEXT is built from the raw search string, not the cleaned one.
                replacements("LIKETEXT") = "'" & TextConverter.EscapeSqlLIKE(searchString.Replace("'", "''"), False, False, False) & "%'"

                ' Asterisks are dropped before the text is split into words.
                Dim strCleanNW As String = Replace(strClean, "*", "")
                Dim arrWords As String() = Split(strCleanNW, " ")

                replacements("Personnel_LIKE_WORDS") = GetLikeWords(strCleanNW, New [String]() {"Personnel_LastName", "Personnel_FirstName", "Personnel_ShortName"})
                replacements("Account_LIKE_WORDS") = GetLikeWords(strCleanNW, New [String]() {"Account_LastName", "Account_FirstName"})
                replacements("AccountContact_LIKE_WORDS") = GetLikeWords(strCleanNW, New [String]() {"AccountContact_LastName", "AccountContact_FirstName"})
                replacements("PersonnelContact_LIKE_WORDS") = GetLikeWords(strCleanNW, New [String]() {"PersonnelContact_LastName", "PersonnelContact_FirstName", "PersonnelContact_Company_Name"})

                ' The dictionary's comparer makes the placeholder names case-insensitive.
                sql = p.Application.StartItem.ReplaceSQL("[{SQLTemplate.Sms.SelectRecipients}]", True, replacements, False)
            End If

            Return sql
        End Function

    End Class

End Namespace
