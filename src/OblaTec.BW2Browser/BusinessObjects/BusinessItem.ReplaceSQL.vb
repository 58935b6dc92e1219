Imports System.Text.RegularExpressions
Imports System.Globalization
Imports OblaTec.BW2Browser.Forms
Imports Nortavex.Shared
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports System.Web
Imports System.Dynamic

Namespace BusinessObjects
  Partial Public Class BusinessItem
    Implements IDisposable
    Implements OblaTec.BW2Browser.Forms.IntelliSensePropertyProvider
    Implements IProgressBarProvider
    Implements IControlDataProvider

    ''' <summary>
    ''' Replaces every [{expression}] marker in s1 and returns the resulting text. Each pass finds
    ''' the next "}]" and pairs it with the nearest "[{" before it, so the inner marker of a nested
    ''' pair is resolved first. For example, "[{a[{b}]}]" with b giving "x" becomes "[{ax}]", and
    ''' then "ax" is resolved. Lookup order is: a "--" prefix, FirstPlaceReplacements, a property
    ''' path, user values, text-element templates, function calls, replacement statements and
    ''' finally the item cache.
    ''' </summary>
    Public Function ReplaceSQL(ByVal s1 As String, Optional ByVal SQLConform As Boolean = False, Optional ByVal FirstPlaceReplacements As IDictionary = Nothing, Optional ByVal UnresolvedAsException As Boolean = False) As String Implements IControlDataProvider.ReplaceSQL
      Dim StartID As Integer = 1
      Dim EndID As Integer = 1
      Dim TestMatchID As Integer = 0
      Dim LastSearchStartID As Integer = 1
      Do
        'check, if we have searched for "}]" and found the end already
        EndID = InStr(LastSearchStartID, s1, "}]")
        ' When no "}]" is left after the search position, every marker has been handled.
        If EndID = 0 Then Exit Do

        ' InStrRev searches backwards from EndID, so it finds the "[{" closest before the closer.
        StartID = InStrRev(s1, "[{", EndID)
        If (StartID > 0) AndAlso (EndID > StartID) Then
          'found an expression. The name of the property is the string
          'after this expression.
          'The next LikeID searches are to prevent S1[{Test}]S2 to return EndID=2 and StartID=0. EndID must be > StartID.
          'The LastSearchStartID-value prevents searching for "}]" in a loop and finding it always at the same place
          LastSearchStartID = EndID + 2
          ' InStr gives 1-based positions but Substring takes a 0-based index. For "a[{x}]",
          ' StartID is 2 and EndID is 5, so Substring(3, 1) yields "x".
          Dim lCaption As String = s1.Substring(StartID + 1, EndID - StartID - 2)
          ' Lookups by DoubleCheck use the lowered text. The original-case lCaption is kept for
          ' property, replacement-statement and cache lookups, and for rebuilding the marker.
          Dim DoubleCheck As String = lCaption.ToLower(System.Globalization.CultureInfo.InvariantCulture)
          Dim s As String = ""
          'check, if it is Hierarchical Property: 
          If (DoubleCheck.StartsWith("--")) Then
            s = "" 'this path does not support tags. 
          ElseIf (FirstPlaceReplacements IsNot Nothing) AndAlso FirstPlaceReplacements.Contains(DoubleCheck) Then
            ' Keys in FirstPlaceReplacements must be lowercase to match here, unless the
            ' dictionary itself ignores case.
            s = CType(FirstPlaceReplacements.Item(DoubleCheck), String)
          Else
            Dim HierarchicalProperty As BusinessProperty = BusinessItem.GetHierarchicalProperty(Me, lCaption)
            If HierarchicalProperty IsNot Nothing Then
              ' With SQLConform, every data type is formatted by GetValueSQL. Without it, Booleans
              ' become "1" or "0" and other values are converted to String.
              If SQLConform AndAlso (HierarchicalProperty.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID) Then
                s = HierarchicalProperty.GetValueSQL(True, DateFormat.GeneralDate)
              Else
                If SQLConform AndAlso (HierarchicalProperty.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tGUID) Then
                  s = HierarchicalProperty.GetValueSQL(True, DateFormat.GeneralDate)
                ElseIf HierarchicalProperty.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
                  If CType(HierarchicalProperty.Value, Boolean) Then
                    s = "1"
                  Else
                    s = "0"
                  End If
                Else
                  s = CType(HierarchicalProperty.Value, String)
                End If
                ' A Nothing value becomes "0" for ID and integer properties and an empty string
                ' for any other type.
                If s Is Nothing Then
                  If (HierarchicalProperty.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID) OrElse (HierarchicalProperty.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tInteger) Then
                    s = "0"
                  Else
                    s = ""
                  End If
                End If
              End If
            Else

              'That's to prevent {IsAdmin} to return True for Users not in the Administrator-Group
              Dim lCaption_Function As String = DoubleCheck
              Dim lCaption_Parameters() As String = New String() {}
              ' The first "(" and the last ")" bound the parameter list. Nested parentheses
              ' therefore stay inside a parameter, but a comma inside them still splits it.
              ' Because they come from the lowered text, names and parameters are lowercase.
              Dim iOpen As Integer = DoubleCheck.IndexOf("("c)
              Dim iClose As Integer = DoubleCheck.LastIndexOf(")"c)
              If (iOpen >= 0) AndAlso (iClose >= iOpen) Then
                lCaption_Function = DoubleCheck.Substring(0, iOpen)
                lCaption_Parameters = Split(DoubleCheck.Substring(iOpen + 1, iClose - iOpen - 1), ",")
                For i As Integer = 0 To lCaption_Parameters.GetUpperBound(0)
                  lCaption_Parameters(i) = lCaption_Parameters(i).Trim
                Next
              End If


              Select Case DoubleCheck
                Case "currentlanguage"
                  s = Portal.User.CurrentLanguage
                Case Else
                  If IsCurrentUserStatement(DoubleCheck) Then
                    If SQLConform Then
                      s = GetCurrentUserValue(DoubleCheck, True)
                    Else
                      s = GetCurrentUserValue(DoubleCheck, False)
                    End If
                  ElseIf Portal.TextElements.HasSQLReplacement(lCaption_Function) Then
                    If lCaption_Parameters.Length > 0 Then
                      Dim hLocalReplacements As IDictionary = New Generic.Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
                      If FirstPlaceReplacements IsNot Nothing Then
                        For Each de As DictionaryEntry In FirstPlaceReplacements
                          hLocalReplacements(de.Key) = de.Value
                        Next
                      End If

                      ' Each "key=value" or "key:=value" parameter is added to a case-insensitive
                      ' copy of FirstPlaceReplacements, overriding a matching entry. The text
                      ' element's template is then resolved recursively with that copy. For
                      ' example, "MyText(Name:=Abc)" adds key "name" with value "abc". A parameter
                      ' without exactly one "=" is ignored.
                      For i As Integer = 0 To lCaption_Parameters.Length - 1
                        Dim lv() As String = Split(lCaption_Parameters(i), "=")
                        If lv.Length = 2 Then
                          For j As Integer = 0 To lv.GetUpperBound(0)
                            lv(j) = Trim(lv(j))
                          Next
                          If lv(0).EndsWith(":") Then
                            lv(0) = lv(0).Substring(0, lv(0).Length - 1)
                            lv(0) = Trim(lv(0))
                          End If
                          hLocalReplacements(lv(0)) = lv(1)
                        End If
                      Next
                      s = Me.ReplaceSQL(Portal.TextElements.SQLReplacement(lCaption_Function), SQLConform, hLocalReplacements, UnresolvedAsException)
                      hLocalReplacements.Clear()
                    Else
                      ' Without parameters, the template is resolved with the caller's
                      ' replacements unchanged.
                      s = Me.ReplaceSQL(Portal.TextElements.SQLReplacement(lCaption_Function), SQLConform, FirstPlaceReplacements, UnresolvedAsException)
                    End If
                  ElseIf (iOpen >= 0) AndAlso (iClose > iOpen) Then
                    ' isadmin yields "0" without calling CustomFunction when the replacements
                    ' carry a currentuserid that is not numeric or differs from Portal.User.ID.
                    ' OrElse ensures the Long conversion only runs on a numeric value.
                    If (lCaption_Function = "isadmin") AndAlso (FirstPlaceReplacements IsNot Nothing) AndAlso FirstPlaceReplacements.Contains("currentuserid") Then
                      If Not IsNumeric(FirstPlaceReplacements("currentuserid")) OrElse (CType(FirstPlaceReplacements("currentuserid"), Long) <> Portal.User.ID) Then
                        s = "0" 'if the user isn't the current user, then we do not enforce this deny
                        GoTo SkipNextPart
                      End If
                    End If

                    s = CustomFunction(lCaption_Function, lCaption_Parameters, SQLConform, FirstPlaceReplacements)

                  ElseIf IsReplacementStatement(lCaption) Then
                    s = GetReplacementValue(lCaption)
                  Else
                    Dim CacheItemID As Long = 0
                    ' The cache fallback needs an entry under exactly the key "Item_ID", unlike
                    ' the lowercased captions. It reads the caption as a cached field of that
                    ' item.
                    If (FirstPlaceReplacements IsNot Nothing) AndAlso FirstPlaceReplacements.Contains("Item_ID") Then
                      Try
                        'save the item id in case there is no such property
                        CacheItemID = CType(FirstPlaceReplacements("Item_ID"), Long)
                        If Portal.Cache.CacheExists(CacheItemID) Then
                          Dim FieldIndex As Integer = Portal.Cache.GetCacheFieldIndex(Portal.Cache.GetItemBOID(CacheItemID), lCaption)
                          If FieldIndex >= 0 Then
                            Dim Values As String() = Portal.Cache.GetCachedValues(CacheItemID)
                            s = If(Values(FieldIndex), "")
                            ' Single quotes are doubled so the value can sit inside a SQL string
                            ' literal.
                            If SQLConform Then s = s.Replace("'", "''")
                          Else
                            CacheItemID = 0
                          End If
                        Else
                          CacheItemID = 0
                        End If
                      Catch
                        ' Any failure, including an Item_ID that cannot convert to Long, counts as
                        ' unresolved.
                        CacheItemID = 0
                      End Try
                    End If
                    If CacheItemID = 0 Then
                      If UnresolvedAsException Then
                        Throw New ArgumentException(GetCaptionByKey("Unknown expression or property") + " '" + lCaption + "'")
                      Else
                        ' The unresolved marker is written back unchanged. Because the search then
                        ' resumes after the inserted text, this marker is not examined again.
                        s = "[{" + lCaption + "}]"
                      End If
                    End If
                  End If
              End Select
            End If
          End If
SkipNextPart:
          ' A Nothing result from any branch is treated as empty, so Replace and s.Length below
          ' can use it.
          If s Is Nothing Then s = ""

          ' Every occurrence of the same marker text is replaced at once, so repeated markers are
          ' resolved only once.
          s1 = Replace(s1, "[{" + lCaption + "}]", s)
          ' Searching resumes right after the inserted value. The value itself is not scanned
          ' again, but the "}]" of an enclosing marker that follows it is still found.
          LastSearchStartID = StartID + s.Length
          If TestMatchID > 0 Then
            TestMatchID = 0
            EndID = 1
          End If
        Else
          ' A "}]" with no "[{" before it ends processing and leaves any later markers untouched;
          ' in "x}] [{a}]" the marker stays.
          Exit Do
        End If
      Loop
      Return s1
    End Function

  End Class
End Namespace
