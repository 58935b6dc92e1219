Option Explicit On 
Option Strict On

Imports Microsoft.VisualBasic
Imports OblaTec.BW2Browser.Tools
Imports System.Text.RegularExpressions
Imports Nortavex.Utils


Namespace Tools
''' <summary>
''' Contains string utility methods
''' </summary>
''' <remarks></remarks>
Public Class StringFunctions

  ''' <summary>
  ''' Reverses a given string.
  ''' </summary>
  ''' <param name="s">The string to reverse.</param>
  ''' <returns>The reversed form of <b>s</b>.</returns>
  ''' <remarks></remarks>
  Public Shared Function Reverse(ByVal s As String) As String
    ' Reverses UTF-16 code units, so surrogate pairs and combining marks come out split or
    ' reordered.
    Dim c() As Char = s.ToCharArray
    Array.Reverse(c)
    Return New String(c)
  End Function

  Private Shared m_GuidRegExp As Regex
  ''' <summary>
  ''' Checks, whether a string is a GUID
  ''' </summary>
  ''' <param name="str"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function IsGUID(ByVal str As String) As Boolean
    ' The regex is built once on first use and shared by later calls; Compiled makes that first
    ' call slower.
    If m_GuidRegExp Is Nothing Then
      m_GuidRegExp = New Regex(
        "^[a-f0-9]{8}(-[a-f0-9]{4}){3}-[a-f0-9]{12}$",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled
        )
    End If

    ' The length check skips the regex for other lengths; a braced form of 38 characters therefore
    ' fails. A Nothing argument throws.
    Return (str.Length = 36) AndAlso m_GuidRegExp.IsMatch(str)
  End Function

  ''' <summary>
  ''' Cleans a given Text to be readable (replace all unissented characters (tabs, returns, ...) by ''))
  ''' </summary>
  ''' <param name="Text">The Text to clean.</param>
  ''' <returns>The clean, legible version of <b>Text</b></returns>
  ''' <remarks></remarks>
  Public Shared Function CleanText(ByVal Text As String) As String
    ' Concatenating "" turns Nothing into "", so Trim cannot throw.
    Text = Text & ""
    Text = Text.Trim
    If Text <> "" Then
      Dim Chars() As Char = Text.ToCharArray
      For I As Integer = 0 To Chars.GetUpperBound(0)
        ' Whitespace, control and similar characters are replaced by spaces, not removed, so inner
        ' runs survive: "a" & vbTab & "b" becomes "a b". Only the ends are trimmed again.
        If Not Char.IsLetterOrDigit(Chars(I)) AndAlso Not Char.IsPunctuation(Chars(I)) AndAlso Not Char.IsSymbol(Chars(I)) Then
          Chars(I) = " "c
        End If
      Next
      Text = New String(Chars)
      Text = Text & ""
      Text = Text.Trim
    End If
    Return Text
  End Function

  ''' <summary>
  ''' Removes / replaces forbidden characters in filenames.
  ''' </summary>
  ''' <remarks></remarks>
  ''' <param name="Filename">Filename.</param>
  ''' <returns>A valid filename.</returns>
  Public Shared Function CleanFilename(ByVal Filename As String) As String
    Filename = Filename & ""
    Filename = Filename.Trim

    ' CR and LF are dropped outright before ValidateFileName handles the remaining characters with
    ' '_'.
    Filename = Replace(Replace(Filename, vbCr, ""), vbLf, "") 'changed this so that now it removes cr and lf from filenames
    Return Filename.ValidateFileName("_"c, False)
  End Function

  ''' <summary>
  ''' Returns an SQL-Conform text (enclosed in ', and " replaced by "")
  ''' </summary>
  ''' <param name="Text">The Text to be SQL-conform.</param>
  ''' <returns>The enclosed text</returns>
  ''' <remarks></remarks>
  Public Shared Function GetSQLConformText(ByVal Text As String) As String
    ' Single quotes are doubled and the text wrapped: O'Brien becomes 'O''Brien'. Double quotes
    ' are left as they are.
    Return "'" & Replace(Text, "'", "''") & "'"
  End Function

  ''' <summary>
  ''' Converts a hashtable to string.
  ''' </summary>
  ''' <param name="ht">The Hashtable which should be converted</param>
  ''' <returns>The converted hashtable.</returns>
  ''' <remarks>The hashtable will be sorted by the key.</remarks>
  Public Shared Function HashtableToString(ByVal ht As Hashtable) As String
    ' Copying into a SortedList orders lines by key; keys must be mutually comparable or
    ' SortedList throws. A Nothing value throws at ToString.
    Dim sl As New SortedList
    Dim de As DictionaryEntry

    For Each de In ht
      sl(de.Key) = de.Value
    Next

    Dim sb As New System.Text.StringBuilder

    For Each de In sl
      sb.Append(ObjectToString(de.Key)).Append("=").Append(de.Value.ToString).Append(vbNewLine)
    Next
    sl.Clear()
    Return sb.ToString
  End Function

  ''' <summary>
  ''' Converts a sortedlist into a string
  ''' </summary>
  ''' <param name="sl">The sortedlist to convert.</param>
  ''' <returns>The given sortedlist as string.</returns>
  ''' <remarks></remarks>
  Public Shared Function SortedListToString(ByVal sl As SortedList) As String
    Dim sb As New System.Text.StringBuilder
    Dim de As DictionaryEntry

    For Each de In sl
      sb.Append(ObjectToString(de.Key)).Append("=").Append(de.Value.ToString).Append(vbNewLine)
    Next

    Return sb.ToString
  End Function

  ''' <summary>
  ''' Converts any object to a string.
  ''' </summary>
  ''' <param name="o">The object to convert.</param>
  ''' <returns>The resulting string.</returns>
  ''' <remarks></remarks>
  Public Shared Function ObjectToString(ByVal o As Object) As String
    If o Is Nothing Then
      Return "Nothing"
    Else
      Dim s As String = ""
      Try
        ' Arrays print element type, dimension lengths, then values: an Integer array {1, 2}
        ' becomes Int32(2)=[{Int32} 1, {Int32} 2].
        If o.GetType.IsArray Then
          s &= o.GetType.GetElementType.Name
          Dim a As Array = CType(o, Array)
          s &= "("
          For I As Integer = 0 To a.Rank - 1
            If I <> 0 Then s &= ", "
            s &= CStr(CType(o, Array).GetLength(I))
          Next
          s &= ")=["
          ' Values are read with a single index, so for a multi-dimensional array GetValue throws
          ' and the Catch output is returned.
          For I As Integer = 0 To a.GetUpperBound(0)
            If I <> 0 Then s &= ", "
            s &= ObjectToString(a.GetValue(I))
          Next
          s &= "]"
          a = Nothing
        Else
          If TypeOf o Is System.Collections.Hashtable Then
            Return HashtableToString(CType(o, Hashtable))
          End If
          If TypeOf o Is SortedList Then
            Return SortedListToString(CType(o, SortedList))
          End If

          If TypeOf o Is String Then
            s &= """" & CStr(o) & """"
          Else
            s &= "{" & o.GetType.Name & "} "
            s &= o.ToString()
          End If
        End If
        Return s
      Catch
        Return "{" & o.GetType.Name & "}" & "..."
      End Try
    End If
  End Function

End Class

End Namespace
