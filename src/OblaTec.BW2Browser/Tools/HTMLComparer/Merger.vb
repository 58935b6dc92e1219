Imports System.Text
Imports System.Text.RegularExpressions

Namespace Tools.HTMLComparer
	''' <summary>
	''' Compares two HTML texts word by word and merges them into one HTML text: words only in the
	''' old text are shown struck out in red, words only in the new text underlined in green, and
	''' the markup follows the new text.
	''' </summary>
	Public Class Merger

		Friend Const DeletedStart As String = "<span style=""color:red;text-decoration:line-through"">"
		Friend Const InsertedStart As String = "<span style=""color:green;text-decoration:underline"">"
		Friend Const MarkEnd As String = "</span>"

		Private Shared ReadOnly TokenPattern As New Regex("<[^>]*>|\s+|[^<\s]+", RegexOptions.Compiled)

		Private ReadOnly m_Old As String()
		Private ReadOnly m_New As String()

		Public Sub New(ByVal OldText As String, ByVal NewText As String)
			m_Old = Tokenize(OldText)
			m_New = Tokenize(NewText)
		End Sub

		''' <summary>
		''' Tags, runs of white space and words, in their order in the text.
		''' </summary>
		Friend Shared Function Tokenize(ByVal Text As String) As String()
			If String.IsNullOrEmpty(Text) Then Return New String() {}
			Return TokenPattern.Matches(Text).Cast(Of Match)().Select(Function(m) m.Value).ToArray()
		End Function

		Private Shared Function IsTag(ByVal Token As String) As Boolean
			Return Token.StartsWith("<", StringComparison.Ordinal)
		End Function

		''' <summary>
		''' The tokens of both texts with their status, in text order: unchanged tokens once, then
		''' at each difference the deleted tokens before the inserted ones.
		''' </summary>
		Friend Function Compare() As List(Of KeyValuePair(Of SequenceStatus, String))
			Dim n As Integer = m_Old.Length, m As Integer = m_New.Length
			' Length of the longest common subsequence of the suffixes starting at i and j.
			Dim lcs(n, m) As Integer
			For i As Integer = n - 1 To 0 Step -1
				For j As Integer = m - 1 To 0 Step -1
					If m_Old(i) = m_New(j) Then
						lcs(i, j) = lcs(i + 1, j + 1) + 1
					Else
						lcs(i, j) = Math.Max(lcs(i + 1, j), lcs(i, j + 1))
					End If
				Next
			Next
			Dim result As New List(Of KeyValuePair(Of SequenceStatus, String))
			Dim a As Integer = 0, b As Integer = 0
			While a < n OrElse b < m
				If a < n AndAlso b < m AndAlso m_Old(a) = m_New(b) Then
					result.Add(New KeyValuePair(Of SequenceStatus, String)(SequenceStatus.NoChange, m_Old(a)))
					a += 1 : b += 1
				ElseIf b >= m OrElse (a < n AndAlso lcs(a + 1, b) >= lcs(a, b + 1)) Then
					result.Add(New KeyValuePair(Of SequenceStatus, String)(SequenceStatus.Deleted, m_Old(a)))
					a += 1
				Else
					result.Add(New KeyValuePair(Of SequenceStatus, String)(SequenceStatus.Inserted, m_New(b)))
					b += 1
				End If
			End While
			Return result
		End Function

		''' <summary>
		''' The merged HTML text. Deleted tags are left out and inserted tags kept, so the markup is
		''' that of the new text; changed words are marked.
		''' </summary>
		Public Function merge() As String
			Dim sb As New StringBuilder()
			Dim open As SequenceStatus = SequenceStatus.NoChange
			For Each item In Compare()
				Dim status As SequenceStatus = item.Key
				Dim token As String = item.Value
				If IsTag(token) Then
					If open <> SequenceStatus.NoChange Then sb.Append(MarkEnd) : open = SequenceStatus.NoChange
					If status <> SequenceStatus.Deleted Then sb.Append(token)
					Continue For
				End If
				If status <> open Then
					If open <> SequenceStatus.NoChange Then sb.Append(MarkEnd)
					If status = SequenceStatus.Deleted Then sb.Append(DeletedStart)
					If status = SequenceStatus.Inserted Then sb.Append(InsertedStart)
					open = status
				End If
				sb.Append(token)
			Next
			If open <> SequenceStatus.NoChange Then sb.Append(MarkEnd)
			Return sb.ToString()
		End Function

	End Class
End Namespace
