' Evaluates named template functions for a business item: CustomFunction takes a function name,
' its already split string arguments and a flag asking for SQL-quoted output, and returns the
' result as text. Most functions wrap an argument as a "[{...}]" placeholder and resolve it
' through ReplaceSQL, then query the portal, its cache, the current user, the dimension provider
' or the lock tables. Outcomes are mapped to strings such as "1", "" or "0", or to comma-separated
' id lists. Names with no case of their own fall through to reflection on this item's own methods
' that take a String array. An exception that reaches the outer handler becomes a "<name> failed:
' <message>" string instead of being thrown.
#Region "Imports"

Imports System.Web.HttpUtility
Imports System.Globalization

Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Miscellaneous
Imports OblaTec.BW2Browser.ExportUtility

Imports Nortavex.Shared
Imports Nortavex.Shared.ExceptionHandler
Imports OblaTec.BW2Browser.Tools
Imports System.Data.SqlClient
Imports OblaTec.BW2Browser.Properties

Imports OblaTec.BW2Browser.Extensions

#End Region

Imports System.Data.SqlTypes
Imports System.IO


Namespace BusinessObjects

    Partial Public Class BusinessItem
        Implements IDisposable, IntelliSensePropertyProvider, IProgressBarProvider, IControlDataProvider

#Region "Internal method CustomFunction()"

        ''' <summary>
        ''' Dispatches on the exact text of cmd; args are read by position and are not validated up
        ''' front, so a missing argument surfaces as an exception caught below. SQLConform is a
        ''' by-value copy that some cases override from an argument. A case that uses Exit Select,
        ''' or ends without a Return, makes the function return Nothing.
        ''' </summary>
        Friend Function CustomFunction(ByVal cmd As String, ByVal args() As String, ByVal SQLConform As Boolean, Optional ByVal FirstPlaceReplacements As IDictionary = Nothing) As String
            ' Every exception not handled inside a case lands in the outer catch; for example, a
            ' wrong argument count in getdimensionids yields "getdimensionids failed: Wrong args
            ' number [2], expected 1".
            Try
                Select Case cmd
                    Case "toidlist"
                        Try
                            ' Any failure while joining, including an empty or null args array,
                            ' gives "0" instead of an error text.
                            Return TextConverter.JoinIDList(args)
                        Catch ex As Exception
                            Return "0"
                        End Try
                    Case "makehtml"
                        If args.Length = 1 Then
                            ' The argument names a placeholder, so it is resolved to its current
                            ' value before being converted to HTML. With any other argument count
                            ' the function returns Nothing.
                            Return HtmlHelper.MakeHTML(ReplaceSQL("[{" & args(0) & "}]"))
                        Else
                            Exit Select
                        End If
                    Case "htmltextbody"
                        If args.Length = 1 Then
                            Return HtmlHelper.ExtractTextFromHTMLBody(ReplaceSQL("[{" & args(0) & "}]"))
                        Else
                            Exit Select
                        End If
                    Case "htmltext"
                        If args.Length = 1 Then
                            Return HtmlHelper.ExtractTextFromHTML(ReplaceSQL("[{" & args(0) & "}]"))
                        Else
                            Exit Select
                        End If
                    Case "getitemidbyguid"
                        Try
                            ' A failed lookup, or a missing argument, yields "0" rather than the
                            ' outer error text.
                            Return Portal.GetItemIDbyGUID(args(0))
                        Catch
                            Return "0"
                        End Try
                    Case "getbusinessobjectmemberids", "getbusinessobjectgroupmemberids"
                        Dim result As String = ""
                        ' An unknown group name throws inside the indexer and is swallowed. The
                        ' result then stays empty and is reported as "0".
                        Try
                            result = Portal.ConfigurationInfo.BusinessObjectGroupInfos(args(0)).MembersID
                        Catch
                        End Try
                        ' A Nothing MembersID also compares equal to "" in Visual Basic, so it too
                        ' becomes "0".
                        If result = "" Then
                            Return "0"
                        Else
                            Return result
                        End If
                    Case "getbusinessobjectgroupmemberidswthreadaccess", "getbusinessobjectgroupmemberidswithreadaccess"
                        Dim result As String = ""
                        Try
                            result = Portal.ConfigurationInfo.BusinessObjectGroupInfos(args(0)).MembersIDWithReadAccess
                        Catch
                        End Try
                        If result = "" Then
                            Return "0"
                        Else
                            Return result
                        End If
                    Case "getinheritanceids"
                        Return Portal.GetInheritanceIDs(Me, args(0))
                    Case "getdependentids"
                        Return Portal.GetDependentIDs(Me, args(0))
                    Case "propertycondition"
                        Return TextConverter.EvalCondition(args(0))
                    Case "and"
                        Return TextConverter.EvalAnd(args(0), args(1))
                    Case "or"
                        Return TextConverter.EvalOr(args(0), args(1))
                    Case "not"
                        ' The argument is evaluated as a condition first and then negated, giving
                        ' "1" when it is false and "" otherwise.
                        Return If(Not TextConverter.EvalBool(TextConverter.EvalCondition(args(0))), "1", "")
                    Case "if"
                        Dim elseSql As String = ""
                        ' The else branch is optional; with only two arguments an empty else
                        ' expression is passed.
                        If args.Length = 3 Then
                            elseSql = args(2)
                        End If
                        Return TextConverter.EvalIf(args(0), args(1), elseSql)
                    Case "islocked"
                        ' CLng forces the argument to a number before it is concatenated into the
                        ' query, so non-numeric text throws and is reported through the outer
                        ' catch. Any matching lock row gives "1"; no row gives "".
                        Return If(GetSQLValue("SELECT ItemLock_Item_ID FROM tbw2ItemsLocks WHERE ItemLock_Item_ID=" & CLng(args(0)).ToString(CultureInfo.InvariantCulture)) Is Nothing, "", "1")
                    Case "propertyifexists"
                        ' Arguments are the placeholder path, an optional fallback value returned
                        ' when nothing resolves, and an optional flag that overrides SQLConform.
                        If args.Length > 0 AndAlso args(0) <> "" Then
                            Try
                                If args.Length > 2 Then
                                    Try
                                        SQLConform = TextConverter.EvalBool(args(2))
                                    Catch ex As Exception
                                    End Try
                                End If
                                ' A path such as "parent.parent.Name" loses every "parent." prefix
                                ' and becomes "Name". The search then starts at this item itself
                                ' and climbs the Parent chain.
                                If args(0).StartsWith("parent.", StringComparison.InvariantCultureIgnoreCase) Then
                                    While args(0).StartsWith("parent.", StringComparison.InvariantCultureIgnoreCase)
                                        args(0) = args(0).Substring("parent.".Length)
                                    End While
                                    Dim item As BusinessItem = Me
                                    While item IsNot Nothing
                                        Try
                                            ' A leading "*" means a direct property lookup by
                                            ' name, and a missing property moves on to the parent.
                                            ' Without it, the first item whose ReplaceSQL does not
                                            ' throw supplies the value.
                                            If args(0).StartsWith("*") Then
                                                Dim prop As BusinessProperty = item.FindProperty(args(0).Substring(1))
                                                If prop IsNot Nothing Then Return prop.GetValueSQL(SQLConform, DateFormat.GeneralDate)
                                            Else
                                                Return item.ReplaceSQL("[{" & Trim(args(0)) & "}]", SQLConform, Nothing, True)
                                            End If
                                        Catch ex As Exception
                                        End Try
                                        ' Errors on one item are swallowed so the walk can
                                        ' continue upward; when the root is passed without a
                                        ' result, the fallback below applies.
                                        item = item.Parent
                                    End While
                                Else
                                    Return ReplaceSQL("[{" & Trim(args(0)) & "}]", SQLConform, Nothing, True)
                                End If
                            Catch ex As Exception
                                If args.Length > 1 Then Return args(1)
                            End Try
                            If args.Length > 1 Then Return args(1)
                        End If
                        Return ""
                    Case "isreserved"
                        ' Unlike islocked, this only matches a lock held by a session that belongs
                        ' to the current portal user.
                        Return If(GetSQLValue("SELECT ItemLock_Item_ID FROM tbw2ItemsLocks, tbw2Sessions WHERE ItemLock_Item_ID=" & CLng(args(0)).ToString(CultureInfo.InvariantCulture) & " AND ItemLock_Session_Guid=Session_Guid AND Session_User_ID=" & Portal.User.ID) Is Nothing, "", "1")
                    Case "isread"
                        ' AndAlso short-circuits, so an empty argument returns "" without
                        ' converting it or asking the portal.
                        Return If(args.Length > 0 AndAlso args(0) <> "" AndAlso Portal(CLng(args(0))), "1", "")
                    Case "newguid"
                        Dim newId As Guid = System.Guid.NewGuid
                        ' The GUID is lower-cased with the invariant culture and wrapped in single
                        ' quotes when SQL output is requested.
                        Dim result As String = newId.ToString.ToLower(CultureInfo.InvariantCulture)
                        If SQLConform Then
                            Return "'" & result & "'"
                        Else
                            Return result
                        End If
                    Case "format"
                        ' A third argument that CBool cannot convert is ignored, and the caller's
                        ' SQLConform stays in effect.
                        If args.Length = 3 Then
                            Try
                                SQLConform = CBool(args(2))
                            Catch
                            End Try
                        End If
                        Return FormatText(args(0), args(1), SQLConform)
                    Case "translation", "translate"
                        If args.Length > 1 Then
                            Try
                                SQLConform = CBool(args(1))
                            Catch
                            End Try
                        End If
                        Dim result As String
                        ' The third argument selects a dimension. Numeric text shorter than three
                        ' characters is taken as the dimension id itself, so "5" gives 5. Longer
                        ' numbers, such as "1234", are treated as an item id whose Dimension_Name
                        ' text is converted to the id. Non-numeric text is first resolved as a
                        ' placeholder. Any failure leaves -1, which falls back to the default
                        ' caption lookup overload.
                        If args.Length > 2 Then
                            Dim DimensionId As Integer = -1
                            Try
                                Dim md As String = args(2)
                                If IsNumeric(md) Then
                                    If md.Length < 3 Then
                                        DimensionId = CInt(md)
                                    Else
                                        DimensionId = CInt(Portal.CurrentInstance.Cache.GetItemText(CLng(md), "[{Dimension_Name}]"))
                                    End If
                                Else
                                    DimensionId = CInt(Portal.CurrentInstance.Cache.GetItemText(CLng(ReplaceSQL("[{" & md & "}]")), "[{Dimension_Name}]"))
                                End If
                            Catch
                            End Try
                            result = GetCaptionByKey(args(0), DimensionId)
                        Else
                            result = GetCaptionByKey(args(0))
                        End If
                        If SQLConform Then
                            ' Embedded single quotes are doubled for SQL, so O'Neil becomes
                            ' 'O''Neil'.
                            result = "'" & Replace(result, "'", "''") & "'"
                        End If
                        ' A Nothing caption is returned as an empty string.
                        Return If(result, "")
                    Case "cache"
                        Try
                            ' "Medium" is the display format used when no second argument is
                            ' given.
                            Dim format As String = "Medium"
                            If args.Length > 1 Then
                                format = args(1)
                            Else
                                ' With a single argument in replacement form, the text before the
                                ' first dot becomes the Item and the text after it the Path, and
                                ' the translation is delegated entirely to m_Replacement.
                                If IsReplacementStatement(args(0)) = True Then
                                    Dim strSplit() As String = Split(args(0), ".")
                                    Return m_Replacement.GetCacheTranslation("Item=""" & Trim(strSplit(0)) & """ Path=""" & Trim(strSplit(1)) & """ Format=""" & format & """")
                                End If
                            End If
                            ' Backslashes are normalised to slashes before splitting. The first
                            ' segment is the starting item id, either literal or resolved from a
                            ' placeholder.
                            Dim pathparts() As String = Split(Replace(args(0), "\", "/"), "/")
                            Dim result As String = ""
                            If IsNumeric(pathparts(0)) Then
                                result = pathparts(0)
                            Else
                                result = ReplaceSQL("[{" & pathparts(0) & "}]", False, Nothing, False)
                            End If
                            ' An unresolved placeholder comes back in this literal form and is
                            ' treated as no value.
                            If result = "[{null}]" Then Return ""
                            Dim DimensionId As Integer = -1
                            If args.Length > 2 Then
                                Try
                                    Dim md As String = args(2)
                                    If IsNumeric(md) Then
                                        If md.Length < 3 Then
                                            DimensionId = CInt(md)
                                        Else
                                            DimensionId = CInt(Portal.CurrentInstance.Cache.GetItemText(CLng(md), "[{Dimension_Name}]"))
                                        End If
                                    Else
                                        DimensionId = CInt(Portal.CurrentInstance.Cache.GetItemText(CLng(ReplaceSQL("[{" & md & "}]")), "[{Dimension_Name}]"))
                                    End If
                                Catch
                                End Try
                            End If
                            ' Each further segment reads a field of the item whose id is the
                            ' current result. For "123/Parent_ID/Name", the code reads Parent_ID
                            ' of item 123, for example "456", and then Name of item 456.
                            For i As Integer = 1 To pathparts.GetUpperBound(0)
                                If DimensionId = -1 Then
                                    result = Portal.Cache.GetItemText(CLng(result), "[{" & pathparts(i) & "}]")
                                Else
                                    result = Portal.Cache.GetItemText(DimensionId, CLng(result), "[{" & pathparts(i) & "}]")
                                End If
                            Next
                            ' A path ending in "_id", or any explicit format, means the final
                            ' value is itself an item id, which is rendered with the format when
                            ' it is numeric.
                            If args(0).EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) OrElse args.Length > 1 Then
                                If IsNumeric(result) Then
                                    If DimensionId = -1 Then
                                        Return Portal.Cache.GetItemText(CLng(result), format)
                                    Else
                                        Return Portal.Cache.GetItemText(DimensionId, CLng(result), format)
                                    End If
                                End If
                            End If
                            Return result
                        Catch ex As Exception
                            ' After logging, control leaves the Select, so this function returns
                            ' Nothing rather than an error string.
                            Portal.Trace.Log(ex, "Cache-Translation of: Cache(" & Join(args, ", ") & ")")
                        End Try
                    Case "isinrole"
                        ' These user checks answer "1" or "0", whereas the lock and read checks
                        ' above answer "1" or "".
                        Return If(Portal.User.IsInRole(args(0)), "1", "0")
                    Case "issolutiondeveloper"
                        Return If(Portal.User.IsSolutionDeveloper, "1", "0")
                    Case "isapiuser"
                        Return If(Portal.User.IsAPIUser, "1", "0")
                    Case "isadmin"
                        Return If(Portal.User.IsAdmin, "1", "0")
                    Case "roundupdown"
                        ' Both arguments are converted with CDec, so non-numeric text throws and
                        ' is reported by the outer catch.
                        Return RoundUpDown(CDec(args(0)), CDec(args(1)))
                    Case "roundnear"
                        Return RoundNear(CDec(args(0)), CDec(args(1)))
                    Case "getfulltextqueryforcontains"
                        Dim NewSearchExpression As String = ""
                        Dim result As String = TextConverter.GetFullTextQueryForContains(args(0), NewSearchExpression)
                        ' A rewritten search expression is shown to the user as a history entry
                        ' only while this item is visible.
                        If NewSearchExpression <> "" AndAlso Visible Then
                            Host.AddHistoryEntry("SearchExpression1", GetCaptionByKey(NewSearchExpression), "msgbox1")
                        End If
                        Return result
                    Case "contains"
                        Dim criteria As String = args(0)
                        Dim searchExpression As String
                        ' A blank search argument skips the full-text conversion entirely.
                        If Trim(args(1)) = "" Then
                            searchExpression = ""
                        Else
                            Dim NewSearchExpression As String = ""
                            searchExpression = TextConverter.GetFullTextQueryForContains(args(1), NewSearchExpression, False)
                            If NewSearchExpression <> "" AndAlso Visible Then
                                Host.AddHistoryEntry("SearchExpression1", GetCaptionByKey(NewSearchExpression), "msgbox1")
                            End If
                        End If
                        If searchExpression = "" Then
                            If args.Length > 2 Then Return args(2)
                            ' With no usable search text, the optional third argument is returned,
                            ' or else the predicate "1=0", which matches no rows.
                            Return "1=0"
                        Else
                            ' Builds a SQL Server full-text CONTAINS predicate over the given
                            ' column expression, with the converted search text in single quotes.
                            Return "CONTAINS(" & criteria & ",'" & searchExpression & "')"
                        End If
                    Case "cleantext"
                        Return TextConverter.CleanText(args(0))
                    Case "length"
                        ' Unlike the other placeholder cases, this one forwards the caller's
                        ' first-place replacements to ReplaceSQL.
                        Dim result As String = ReplaceSQL("[{" & args(0) & "}]", SQLConform, FirstPlaceReplacements)
                        ' An empty value yields "0", and the length is counted in characters of
                        ' the resolved text.
                        If result = "" Then Return "0"
                        Return result.Length.ToString
                    Case "browseforexpression"
                        Dim item As BusinessItem = Me
                        ' The first item, starting with this one and moving up through its
                        ' parents, that defines the runtime property supplies the value; if none
                        ' does, the result is "".
                        While item IsNot Nothing
                            If item.Properties.Exists("Runtime_BrowseForExpression") Then
                                Return item.Properties("Runtime_BrowseForExpression").GetValueSQL
                            End If
                            item = item.Parent
                        End While
                        Return ""
                    Case "isstartitem"
                        ' This is a reference comparison with the application's start item.
                        Return If(Me Is Application.StartItem, "1", "0")
                    Case "registryentry"
                        ' One argument reads the registry entry; two arguments read an item text
                        ' from it. Any other count returns Nothing.
                        If args.Length = 1 Then
                            Return Portal.RegistryEntry(args(0))
                        ElseIf args.Length = 2 Then
                            Return Portal.RegistryEntryItemText(args(0), args(1))
                        End If
                    Case "portalguid"
                        Return Portal.GUID
                    Case "openitem"
                        ' The item is opened only as a side effect, and the function itself yields
                        ' an empty string.
                        m_Replacement.OpenItem("Name=""" & Trim(args(0)) & """ Path=""" & Trim(args(1)) & """")
                        Return ""
                    Case "invokefunction"
                        ' With at least two arguments, the first names the item and the second the
                        ' function; a single argument names only the function.
                        If args.GetUpperBound(0) > 0 Then
                            Return m_Replacement.InvokeFunction("Item=""" & Trim(args(0)) & """ Function=""" & Trim(args(1)) & """")
                        Else
                            Return m_Replacement.InvokeFunction("Function=""" & Trim(args(0)) & """")
                        End If
                    Case "controlname"
                        Return ""
                    Case "getdimensionids"
                        If args.Length = 1 Then
                            Dim ids = DimensionDataProvider.GetDimensionIds(args(0))
                            ' An empty id set is reported as "0"; otherwise the ids are joined
                            ' with ", ".
                            If ids.Any() Then
                                Return String.Join(", ", ids)
                            End If

                            Return "0"
                        Else
                            Throw New ArgumentException($"Wrong args number [{args.Length}], expected 1")
                        End If

                    Case "getactiveidentifierids"
                        If args.Length = 1 Then
                            ' The argument must convert with CLng, or the outer catch reports the
                            ' failure.
                            Dim ids = DimensionDataProvider.GetActiveIdentifierIds(CLng(args(0)))
                            If ids.Any() Then
                                Return String.Join(", ", ids)
                            End If

                            Return "0"
                        Else
                            Throw New ArgumentException($"Wrong args number [{args.Length}], expected 1")
                        End If
                    Case "getactivedimensionids"
                        If args.Length = 1 Then
                            ' This follows the same rules as getactiveidentifierids: a single
                            ' numeric argument, "0" for no ids, and ", " between ids.
                            Dim ids = DimensionDataProvider.GetActiveDimensionIds(CLng(args(0)))
                            If ids.Any() Then
                                Return String.Join(", ", ids)
                            End If

                            Return "0"
                        Else
                            Throw New ArgumentException($"Wrong args number [{args.Length}], expected 1")
                        End If

                    Case Else
                        ' Looks for a public instance method whose name matches cmd exactly,
                        ' case-sensitively, and whose only parameter is a String array.
                        Dim ptrs() As Type = New Type() {GetType(String())}
                        Dim myMethodInfo As Reflection.MethodInfo = Me.GetType.GetMethod(cmd, ptrs)
                        If myMethodInfo IsNot Nothing Then
                            Dim ptrms() As Object = New Object() {args}
                            ' The whole args array is passed as that single parameter. An
                            ' exception inside the invoked method arrives wrapped in a
                            ' TargetInvocationException, whose message then appears in the outer
                            ' catch text.
                            Return CStr(myMethodInfo.Invoke(Me, ptrms))
                        End If
                        ' Unknown function names yield an empty string, not an error.
                        Return ""
                End Select
            Catch ex As Exception
                ' The function name is prefixed so that the failing call can be told apart in the
                ' resulting output.
                Return cmd & " failed: " & ex.Message
            End Try
        End Function

#End Region

    End Class

End Namespace
