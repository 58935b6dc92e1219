Imports OblaTec.BW2Global
Imports System.IO
Imports System.Web.Services
Imports System.Xml.Serialization
Imports System.Text
Imports OblaTec.PelriVex.Transactions
Imports System.Text.RegularExpressions

''' <summary>
''' Interprets a binary request stream of script statements against one or more storage groups. It
''' keeps per-request state across statements: named result-set variables, the active storage group
''' and restriction, nested transaction depths, queued delayed statements, and the IF/ELSEIF/ELSE
''' condition state. HandleRequest is the entry point, and each ScriptCmd_ method carries out one
''' kind of statement, writing any result tables to the output writer. Dispose closes the storage
''' groups that are still open.
''' </summary>
Public Class DBScript
	Implements IDisposable

	''' <summary>
	''' Characters that AddRowLock treats as the end of a table name. Only space, CR and LF are
	''' included, so a tab directly after a table name does not end it.
	''' </summary>
	Private Shared m_whitespaceChars() As Char = (" " & vbCrLf).ToCharArray

	''' <summary>
	''' Saved condition state for nested IF blocks. Each IF pushes conditionTrue, conditionWasTrue
	''' and conditionOuterIsFalse in that order, and the matching ENDIF pops them in reverse order,
	''' so IF and ENDIF statements must balance or Pop throws.
	''' </summary>
	Private m_conditionStack As New Stack(Of Boolean)


	Public Enum ReturnCode
		OK = 0
		CheckFailed = 1
		DBError = 2
		DBException = 3
		TransactionUncommitted = 4
	End Enum

	Public Const WebDBAccessString As String = "/*BW2WebDBAccess:"

	''' <summary>
	''' Extra typed arguments of the statement being processed. HandleRequest fills them for XSTR
	''' statements and resets them to Nothing for STR. Execute receives them, and delayed statements
	''' capture the array as it was when they were queued.
	''' </summary>
	Dim args() As Object = Nothing
	''' <summary>
	''' Delayed SQL statements, stored as flat triplets of command name, final statement text and
	''' args. COMMITALL runs them before it commits.
	''' </summary>
	Dim delayedStms As New ArrayList
	''' <summary>
	''' Delayed selects, stored as triplets of result name, already substituted and validated
	''' statement, and args. COMMITALL runs them after the delayed statements.
	''' </summary>
	Dim delayedSelects As New ArrayList
	Dim itemID As Long
	Dim handler As IOHandler
	Dim sess As Session
	''' <summary>
	''' Storage group that statements run against. Its lower-cased name in currentStorageGroupName
	''' keys transactionDepth and openTransactions, so BEGIN and COMMIT are counted separately for
	''' each group.
	''' </summary>
	Dim currentStorageGroup As StorageGroup
	Dim currentStorageGroupName As String
	''' <summary>
	''' Restriction passed to WillExecute and Execute. RESTRICT sets it, and it is reset to 0
	''' whenever the current group changes.
	''' </summary>
	Dim currentRestriction As StorageRestriction
	''' <summary>
	''' Groups known to this script, keyed by lower-cased name here and by lower-cased connect
	''' string in storageGroupConnections. Both maps are handed to handler.FindStorageGroup when
	''' SELECTSG names a group not yet seen.
	''' </summary>
	Dim storageGroups As New Hashtable
	Dim storageGroupConnections As New Hashtable
	''' <summary>
	''' Groups with an open transaction, keyed by group name. transactionDepth holds the BEGIN
	''' nesting count for the same key, and a missing entry means no transaction is open.
	''' </summary>
	Dim openTransactions As New Hashtable
	Dim transactionDepth As New Hashtable
	Dim condition As DBCondition = CType(0, DBCondition)
	''' <summary>
	''' conditionTrue says whether statements currently execute. conditionWasTrue says whether a
	''' branch of the innermost IF has already been taken. conditionOuterIsFalse says whether the
	''' enclosing block is inactive, which stops ELSEIF and ELSE from being evaluated.
	''' </summary>
	Dim conditionTrue As Boolean = True
	Dim conditionWasTrue As Boolean = False
	Dim conditionOuterIsFalse As Boolean = False
	''' <summary>
	''' Result sets by lower-cased name. Each value is a Hashtable with "types:&lt;field&gt;",
	''' "fields:&lt;i&gt;" (raw column name), "rows:count", and one entry per cell: "&lt;field&gt;"
	''' for row 0 and "&lt;field&gt;.&lt;n&gt;" for row n. For example, field Id of the third row is
	''' stored under "id.2".
	''' </summary>
	Dim variables As New Hashtable
	''' <summary>
	''' Last mark set by an "M" statement. It is attached to every PelriVexException so the failing
	''' part of the script can be located.
	''' </summary>
	Dim currentMark As String

	Sub New(ByVal handler As IOHandler, ByVal sess As Session)

		' Sets the invariant culture on the calling thread so that CStr, CLng and IsNumeric in the
		' conversions and comparisons below give the same results for every client locale.
		System.Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture

		Me.handler = handler
		Me.sess = sess
		' The session's portal name becomes the initial group name. The system group is registered
		' under that name and under its lower-cased connect string, so later SELECTSG lookups can
		' find it.
		currentStorageGroupName = sess.m_Portal


		currentStorageGroup = handler.GetSystemStorageGroup(sess)
		currentRestriction = 0
		storageGroups.Add(currentStorageGroupName, currentStorageGroup)
		storageGroupConnections.Add(currentStorageGroup.ConnectString.ToLower(Globalization.CultureInfo.InvariantCulture), currentStorageGroup)
	End Sub

	''' <summary>
	''' Every line goes to the application server log. Error and warning types also go to the
	''' handler's error log, and all other types go to its normal log.
	''' </summary>
	Private Sub ServerLog(ByVal logline As String, ByVal type As ServerLogType)
		sess.App.ServerLog(sess, logline, type)
		If type = ServerLogType.DBError OrElse type = ServerLogType.DBWarning OrElse type = ServerLogType.Error OrElse type = ServerLogType.Warning Then
			handler.logError(logline)
		Else
			handler.log(logline)
		End If
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' On Error Resume Next lets each cleanup step run even if closing a group throws, so the
		' maps are always cleared and the session reference released. Groups with open
		' transactions are closed here without any Commit call.
		On Error Resume Next
		For Each sg As StorageGroup In openTransactions.Values
			sg.Close()
		Next
		currentStorageGroup.Close()
		openTransactions.Clear()
		transactionDepth.Clear()
		storageGroups.Clear()
		storageGroupConnections.Clear()
		sess = Nothing
	End Sub

	''' <summary>
	''' Only the Cache database type gets a rewritten select; for all other types the statement is
	''' returned unchanged.
	''' </summary>
	Private Function ValidateSelect(ByVal stm As String) As String
		If handler.Application.DatabaseType = "Cache" Then
			stm = ValidateSelectCache(stm)
		End If
		Return stm
	End Function

	''' <summary>
	''' Inserts a WITH (ROWLOCK) hint after the target table of UPDATE, INSERT and DELETE. The table
	''' name runs up to the next space, CR or LF, and exactly one separator character after it is
	''' consumed. For example, "update Orders set x=1" becomes "UPDATE Orders WITH (ROWLOCK) set
	''' x=1", and "insert t values (1)" becomes "INSERT INTO t WITH (ROWLOCK) values (1)". Other
	''' statements and the Cache type pass through unchanged.
	''' </summary>
	Private Function AddRowLock(ByVal stm As String) As String
		If handler.Application.DatabaseType = "Cache" Then
			Return stm
		End If

		Try
			stm = Trim(stm)

			' Lower-cased copy used only for keyword tests. The substrings come from stm at the
			' same indexes, so the table name and the rest of the statement keep their original
			' case.
			Dim tstm As String = stm.ToLower(Globalization.CultureInfo.InvariantCulture)
			' 'with' already defines locking
			If DBScript.IndexOfWordNotInBrackets(tstm, "with") >= 0 Then
				Return stm
			End If

			If tstm.StartsWith("update") Then
				Dim ixS As Int32 = "update".Length
				While Char.IsWhiteSpace(tstm(ixS))
					ixS += 1
				End While
				' If nothing but the table name follows, IndexOfAny returns -1 and the Substring
				' below throws. The Catch then returns the statement unchanged, so "delete from t"
				' gets no hint.
				Dim ixE As Int32 = tstm.IndexOfAny(m_whitespaceChars, ixS)
				Return "UPDATE " & stm.Substring(ixS, ixE - ixS) & " WITH (ROWLOCK) " & stm.Substring(ixE + 1)
			ElseIf tstm.StartsWith("insert") Then
				Dim ixS As Int32 = "insert".Length
				While Char.IsWhiteSpace(tstm(ixS))
					ixS += 1
				End While
				' "into" is optional in the input but always present in the output.
				If tstm.Substring(ixS, 4) = "into" Then
					ixS += 4
				End If
				While Char.IsWhiteSpace(tstm(ixS))
					ixS += 1
				End While
				Dim ixE As Int32 = tstm.IndexOfAny(m_whitespaceChars, ixS)
				Return "INSERT INTO " & stm.Substring(ixS, ixE - ixS) & " WITH (ROWLOCK) " & stm.Substring(ixE + 1)
			ElseIf tstm.StartsWith("delete") Then
				Dim ixS As Int32 = "delete".Length
				While Char.IsWhiteSpace(tstm(ixS))
					ixS += 1
				End While
				' "from" is optional in the input but always present in the output.
				If tstm.Substring(ixS, 4) = "from" Then
					ixS += 4
				End If
				While Char.IsWhiteSpace(tstm(ixS))
					ixS += 1
				End While
				Dim ixE As Int32 = tstm.IndexOfAny(m_whitespaceChars, ixS)
				Return "DELETE FROM " & stm.Substring(ixS, ixE - ixS) & " WITH (ROWLOCK) " & stm.Substring(ixE + 1)
			End If
		Catch
			Return stm
		End Try

		Return stm
	End Function

	Private Sub ScriptCmd_(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)

	End Sub

	''' <summary>
	''' Only the first BEGIN on a group starts a real transaction and registers it in
	''' openTransactions; nested BEGINs just increase the depth. For example, BEGIN, BEGIN, COMMIT,
	''' COMMIT calls Begin once, takes the depth 1, 2, 1, and commits on the last COMMIT.
	''' </summary>
	Private Sub ScriptCmd_Begin(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)
		Dim td As Object = transactionDepth(currentStorageGroupName)
		Dim newDepth As Integer = 1
		If Not (td Is Nothing) Then
			newDepth = newDepth + CInt(td)
		Else
			currentStorageGroup.Begin()
			openTransactions.Add(currentStorageGroupName, currentStorageGroup)
		End If
		transactionDepth(currentStorageGroupName) = newDepth
	End Sub

	''' <remarks>COMMIT; arg1 and arg2 are not used</remarks>
	Private Sub ScriptCmd_Commit(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)
		' Only the COMMIT matching the outermost BEGIN commits, and a COMMIT with no open
		' transaction on the current group does nothing. Depth is tracked per group name, so a
		' COMMIT after SELECTSG affects the newly selected group.
		Dim td As Object = transactionDepth(currentStorageGroupName)
		If Not (td Is Nothing) Then
			If CInt(td) = 1 Then
				currentStorageGroup.Commit()
				openTransactions.Remove(currentStorageGroupName)
				transactionDepth.Remove(currentStorageGroupName)
			Else
				transactionDepth(currentStorageGroupName) = CInt(td) - 1
			End If
		End If
	End Sub

	''' <remarks>COMMITALL; arg1 and arg2 are not used</remarks>
	Private Sub ScriptCmd_CommitAll(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)
		' Delayed statements run first, in queue order, against the group current at COMMITALL
		' time rather than when they were queued. The exception filter only catches statements
		' queued by SQLIGN: their error is written as an Exception table named "SQLIGN:Exc" and
		' the loop continues. Any other failure propagates and aborts COMMITALL before anything is
		' committed.
		For i As Int32 = 0 To delayedStms.Count - 1 Step 3
			arg1 = delayedStms(i)
			currentStm = delayedStms(i + 1)
			Dim args() As Object = delayedStms(i + 2)
			handler.log("[ delayed ] " & currentStm)
			Try
				currentStorageGroup.Execute(currentStm, 0, args)
			Catch ex As Exception When arg1 = "SQLIGN"
				msgOut.Write(CByte(1)) : WriteStringAsTable("Exception", ex.Message, msgOut) : msgOut.Write(arg1 & ":Exc")
				ServerLog("[" & currentStm & "] throws " & ex.Message, ServerLogType.DBWarning)
			End Try
		Next
		delayedStms.Clear()
		' Delayed selects run after all delayed statements. Each result is written under its name.
		' A failure is written in-band as an Exception table "<name>:Exc" and logged as a warning,
		' and the remaining selects still run.
		For i As Int32 = 0 To delayedSelects.Count - 1 Step 3
			arg1 = delayedSelects(i)
			currentStm = delayedSelects(i + 1)
			Dim args() As Object = delayedSelects(i + 2)
			Try
				Dim rdr As IDataReader = currentStorageGroup.GetDataReader(currentStm, args)
				Try
					msgOut.Write(CByte(1)) : GetTable(rdr, arg1, msgOut)
					msgOut.Write(arg1)
				Finally
					currentStorageGroup.CloseDataReader()
				End Try
			Catch ex As Exception
				msgOut.Write(CByte(1)) : WriteStringAsTable("Exception", ex.Message, msgOut) : msgOut.Write(arg1 & ":Exc")
				ServerLog("[" & currentStm & "] throws " & ex.Message, ServerLogType.DBWarning)
			End Try
		Next
		delayedSelects.Clear()
		' Resets the by-reference values so an error raised while committing is reported by
		' HandleRequest as COMMITALL rather than as the last delayed statement.
		currentStm = "COMMITALL" : arg1 = "" : arg2 = ""
		' Commits every open transaction once, whatever its depth. On the first failure it logs
		' @@TRANCOUNT (0 if that query also fails) and rethrows, which leaves later groups
		' uncommitted and both maps uncleared.
		For Each sg As StorageGroup In openTransactions.Values
			Try
				sg.Commit()
			Catch ex As Exception
				Dim tl As Int32 = 0
				Try
					tl = GetCurrentTransactionLevel()
				Catch
				End Try
				handler.logError("COMMIT ALL failed. TRANSACTION LEVEL=" & tl & " Error=" & ex.Message)
				Throw
			End Try
		Next
		openTransactions.Clear()
		transactionDepth.Clear()
	End Sub

	''' <summary>
	''' Replaces each "[{ForEachOther.&lt;field&gt;}]" with the SQL literal of that field for one
	''' row; rowixs is "" for row 0 or ".&lt;n&gt;" for row n. For example, with rowixs ".1",
	''' "[{ForEachOther.Name}]" becomes ToSQLString(ht("name.1"), type of name). A numeric field is
	''' first mapped through "fields:&lt;i&gt;". Processing stops at a placeholder with no "}]" or
	''' an unknown type, leaving it and all later ones in place.
	''' </summary>
	Private Function SubstituteForEachOther(ByVal s As String, ByVal ht As Hashtable, ByVal rowixs As String) As String
		Dim forStr As String = "[{ForEachOther."
		Dim i As Int32 = s.IndexOf(forStr)
		While i >= 0
			Dim j As Int32 = s.IndexOf("}]", i)
			If j < 0 Then Exit While

			Dim subFld As String = s.Substring(i + forStr.Length, j - i - forStr.Length).ToLower(Globalization.CultureInfo.InvariantCulture)
			If IsNumeric(subFld) Then
				subFld = CStr(ht("fields:" & subFld))
			End If
			Dim dtObject As Object = ht("types:" & subFld)
			If dtObject Is Nothing Then Exit While

			Dim dt As DataTypeEnum = CByte(dtObject)
			s = s.Substring(0, i) & Database.ToSQLString(ht(subFld & rowixs), dt) & s.Substring(j + 2)
			i = s.IndexOf(forStr)
		End While
		Return s
	End Function

	''' <remarks>UPLOADRESULTSET; arg1 is the name of the result set, arg2 is not used</remarks>
	Private Sub ScriptCmd_UploadResultSet(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)
		' Needs exactly one argument holding a byte array, as sent by an XSTR statement. Any other
		' argument shape leaves the variables untouched.
		If args.Length <> 1 Then Return
		If Not (TypeOf (args(0)) Is Byte()) Then Return

		Dim tbl As New Tools.Table
		tbl.SetBytes(DirectCast(args(0), Byte()))

		Dim name As String = arg1
		Dim ht As New Hashtable
		' A variable with the same name is replaced. Names are case-insensitive because they are
		' lower-cased.
		variables.Remove(name.ToLower(Globalization.CultureInfo.InvariantCulture))

		Dim nCols As Int32 = tbl.Columns.Count
		Dim lastCol As Int32 = nCols - 1

		Dim types(lastCol) As DataTypeEnum
		Dim fieldsraw(lastCol) As String
		Dim fields(lastCol) As String
		For i As Int32 = 0 To lastCol
			fieldsraw(i) = tbl.Columns.Column(i).Name
			fields(i) = fieldsraw(i).ToLower(Globalization.CultureInfo.InvariantCulture)

			types(i) = tbl.Columns.Column(i).DataType

			ht("types:" & fields(i)) = types(i)
			ht("fields:" & i) = fieldsraw(i)
		Next
		' Stores "fields:count" so that WriteTable and AddInlineJoin can read this variable like
		' one built by GetTableInternal.
		ht("fields:count") = nCols

		Dim rowix As Int32
		For rowix = 0 To tbl.RowCount - 1
			Dim obj(lastCol) As Object
			Dim ixs As String
			If rowix = 0 Then ixs = "" Else ixs = "." & CStr(rowix)
			For i As Int32 = 0 To lastCol
				ht(fields(i) & ixs) = tbl.GetValue(rowix, i)
			Next
		Next
		' After a For loop, Visual Basic leaves the counter one past the last value, so this
		' equals the number of rows: 3 for a three-row table, 0 for an empty one.
		ht("rows:count") = rowix

		variables.Add(name.ToLower(Globalization.CultureInfo.InvariantCulture), ht)
	End Sub

	Private Sub ScriptCmd_Sql(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)
		' Statements are skipped entirely when the current restriction excludes the current group.
		' A leading "delayed " (checked case-insensitively) queues the statement for COMMITALL
		' instead of running it. Execution errors are not caught here and abort the request in
		' HandleRequest.
		If Not currentStorageGroup.WillExecute(currentRestriction) Then Return

		Dim delayed As Boolean = arg1.StartsWith("delayed ", StringComparison.InvariantCultureIgnoreCase)
		If delayed Then arg1 = arg1.Substring("delayed ".Length)

		Dim ixw As Integer = arg1.IndexOf(WebDBAccessString, StringComparison.InvariantCultureIgnoreCase)
		Dim webDBAccessor As BW2WebDBAccess.BW2DBAccess = Nothing
		If ixw >= 0 Then
			Dim t As String = arg1
			Dim ixe As Integer = t.IndexOf("*/", ixw)
			If ixe >= 0 Then
				arg1 = t.Substring(0, ixw) & t.Substring(ixe + 2)
				ixw += WebDBAccessString.Length
				Dim webUrl As String = Trim(t.Substring(ixw, ixe - ixw))
				webDBAccessor = New BW2WebDBAccess.BW2DBAccess
				webDBAccessor.Url = webUrl
			End If
		End If

		' The row-lock hint is added only to statements that run against a storage group, not to
		' those sent to the web service.
		If webDBAccessor Is Nothing Then arg1 = AddRowLock(arg1)

		Dim executed As Boolean = False
		Dim forStr As String = "[{ForEach.ResultSet."
		Dim forOtherStr As String = "[{ForEachOther."
		Dim i As Int32 = arg1.IndexOf(forStr)
		Dim iOther As Int32 = arg1.IndexOf(forOtherStr)
		If i >= 0 Then
			Dim errorMessage As String = "matching }]"
			Dim j As Int32 = arg1.IndexOf("}]", i)
			If j > 0 Then
				' Skips "[{ForEach." (2 + 8 characters), so "[{ForEach.ResultSet.Orders.Id}]"
				' splits into "resultset", "orders" and "id". Only the count of parts is checked,
				' not the first part.
				Dim p() As String = Split(arg1.Substring(i + 2 + 8, j - i - 2 - 8).ToLower(Globalization.CultureInfo.InvariantCulture), ".")
				If p.Length = 3 Then
					Dim ht As Hashtable = variables(p(1))
					If ht IsNot Nothing Then
						If IsNumeric(p(2)) Then
							p(2) = LCase(CStr(ht("fields:" & p(2))))
						End If

						Dim rowcount As Int32 = CInt(ht("rows:count"))
						If rowcount > 0 Then
							Dim dtObject As Object = ht("types:" & p(2))
							If dtObject IsNot Nothing Then
								Dim dt As DataTypeEnum = CByte(dtObject)

								' The text around the placeholder is resolved once, so any
								' [{ResultSet...}] value in it is the same for every row.
								Dim pre As String = SubstituteProperties(arg1.Substring(0, i))
								Dim post As String = SubstituteProperties(arg1.Substring(j + 2))

								Dim rowix As Int32
								Dim cnt As Int32 = 0

								For rowix = 0 To rowcount - 1
									Dim preS = pre
									Dim postS = post
									Dim sqlVal As String = ""
									Dim lookupS As String = p(2)
									Dim rowixs As String = ""
									If rowix > 0 Then
										rowixs = "." & CStr(rowix)
									End If

									' ForEachOther placeholders are resolved again for each row so
									' they pick that row's value. The prefix is processed only
									' when the first ForEachOther lies before the ForEach
									' placeholder.
									If iOther >= 0 Then
										If iOther < i Then
											preS = SubstituteForEachOther(preS, ht, rowixs)
										End If
										postS = SubstituteForEachOther(postS, ht, rowixs)
									End If

									' Row n of the looped field is read from "<field>.<n>"; for
									' example, row 2 of field id is read from "id.2".
									lookupS = lookupS & rowixs
									sqlVal = Database.ToSQLString(ht(lookupS), dt)
									currentStm = preS & sqlVal & postS

									' Each row is queued separately, so three rows add nine
									' entries to delayedStms.
									If delayed Then
										delayedStms.Add(s)
										delayedStms.Add(currentStm)
										delayedStms.Add(args)
									Else
										If webDBAccessor IsNot Nothing Then
											handler.log("Executing BW2WebDBAccess " & webDBAccessor.Url & " for " & currentStm)
											webDBAccessor.ExecuteSQL(sess.m_Portal, currentStm)
										Else
											currentStorageGroup.Execute(currentStm, currentRestriction, args)
											cnt += currentStorageGroup.AffectedRowCount
										End If
									End If
								Next

								If delayed Then
									handler.log("delayed")
								Else
									handler.log("execute of ForEach(" & rowcount & " rows) affects " & cnt & " rows")
								End If

								executed = True
							Else
								' Unknown field, unknown variable and wrong format are not thrown.
								' They are logged as a DBError below and the statement is skipped.
								errorMessage = "Unknown Field '" & p(2) & "'"
							End If
						Else
							' An empty result set runs nothing but still counts as handled, so no
							' error is logged.
							executed = True
							handler.log("Ignored execute of ForEach: " & p(1) & "." & p(2) & " is empty")
						End If
					Else
						errorMessage = "Unknown Variable '" & p(1) & "'"
					End If
				Else
					errorMessage = "Wrong numer of arguments. Must be [{ForEach.ResultSet.VarName.Field}]"
				End If
			End If

			If Not executed Then
				ServerLog("ForEach failed: " & errorMessage & vbCrLf & "  for " & arg1, ServerLogType.DBError)
			End If
		Else
			currentStm = SubstituteProperties(arg1)

			If delayed Then
				delayedStms.Add(s)
				delayedStms.Add(currentStm)
				delayedStms.Add(args)
				handler.log("delayed")
			Else
				If webDBAccessor IsNot Nothing Then
					handler.log("Executing BW2WebDBAccess " & webDBAccessor.Url & " for " & currentStm)
					webDBAccessor.ExecuteSQL(sess.m_Portal, currentStm)
				Else
					currentStorageGroup.Execute(currentStm, currentRestriction, args)
					handler.log("execute affects " & currentStorageGroup.AffectedRowCount & " rows")
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Behaves like SQL except that there is no web-service routing and execution errors do not
	''' abort the script. In the ForEach form a failing row is logged as a warning and the next row
	''' still runs. In the single-statement form the error is also written in-band as an Exception
	''' table named after the statement text followed by ":Exc".
	''' </summary>
	Private Sub ScriptCmd_SqlIgn(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)
		If Not currentStorageGroup.WillExecute(currentRestriction) Then Return

		Dim delayed As Boolean = arg1.StartsWith("delayed ", StringComparison.InvariantCultureIgnoreCase)
		If delayed Then arg1 = arg1.Substring("delayed ".Length)
		arg1 = AddRowLock(arg1)
		Dim executed As Boolean = False
		Dim forStr As String = "[{ForEach.ResultSet."
		Dim forOtherStr As String = "[{ForEachOther."
		Dim i As Int32 = arg1.IndexOf(forStr)
		Dim iOther As Int32 = arg1.IndexOf(forOtherStr)
		If i >= 0 Then
			Dim errorMessage As String = "matching }]"
			Dim j As Int32 = arg1.IndexOf("}]", i)
			If j > 0 Then
				Dim p() As String = Split(arg1.Substring(i + 2 + 8, j - i - 2 - 8).ToLower(Globalization.CultureInfo.InvariantCulture), ".")
				If p.Length = 3 Then
					Dim ht As Hashtable = variables(p(1))
					If ht IsNot Nothing Then
						If IsNumeric(p(2)) Then
							p(2) = LCase(CStr(ht("fields:" & p(2))))
						End If

						Dim rowcount As Int32 = CInt(ht("rows:count"))
						If rowcount > 0 Then
							Dim dtObject As Object = ht("types:" & p(2))
							If dtObject IsNot Nothing Then
								Dim dt As DataTypeEnum = CByte(dtObject)

								Dim pre As String = SubstituteProperties(arg1.Substring(0, i))
								Dim post As String = SubstituteProperties(arg1.Substring(j + 2))

								Dim rowix As Int32
								Dim cnt As Int32 = 0

								For rowix = 0 To rowcount - 1
									Dim preS = pre
									Dim postS = post
									Dim sqlVal As String = ""
									Dim lookupS As String = p(2)
									Dim rowixs As String = ""
									If rowix > 0 Then
										rowixs = "." & CStr(rowix)
									End If

									If iOther >= 0 Then
										If iOther < i Then
											preS = SubstituteForEachOther(preS, ht, rowixs)
										End If
										postS = SubstituteForEachOther(postS, ht, rowixs)
									End If

									lookupS = lookupS & rowixs
									sqlVal = Database.ToSQLString(ht(lookupS), dt)
									currentStm = preS & sqlVal & postS

									If delayed Then
										delayedStms.Add(s)
										delayedStms.Add(currentStm)
										delayedStms.Add(args)
									Else
										Try
											currentStorageGroup.Execute(currentStm, currentRestriction, args)
											cnt += currentStorageGroup.AffectedRowCount
										Catch ex As Exception
											ServerLog("[" & currentStm & "] throws " & ex.Message, ServerLogType.DBWarning)
										End Try
									End If
								Next

								If delayed Then
									handler.log("delayed")
								Else
									handler.log("execute of ForEach(" & rowcount & " rows) affects " & cnt & " rows")
								End If

								executed = True
							Else
								errorMessage = "Unknown Field '" & p(2) & "'"
							End If
						Else
							executed = True
							handler.log("Ignored execute of ForEach: " & p(1) & "." & p(2) & " is empty")
						End If
					Else
						errorMessage = "Unknown Variable '" & p(1) & "'"
					End If
				Else
					errorMessage = "Wrong numer of arguments. Must be [{ForEach.ResultSet.VarName.Field}]"
				End If
			End If

			If Not executed Then
				ServerLog("ForEach failed: " & errorMessage & vbCrLf & "  for " & arg1, ServerLogType.DBError)
			End If
		Else
			currentStm = SubstituteProperties(arg1)
			If delayed Then
				delayedStms.Add(s)
				delayedStms.Add(currentStm)
				delayedStms.Add(args)
				handler.log("delayed")
			Else
				Try
					currentStorageGroup.Execute(currentStm, currentRestriction, args)
					handler.log("execute affects " & currentStorageGroup.AffectedRowCount & " rows")
				Catch ex As Exception
					msgOut.Write(CByte(1)) : WriteStringAsTable("Exception", ex.Message, msgOut) : msgOut.Write(arg1 & ":Exc")
					ServerLog("[" & currentStm & "] throws " & ex.Message, ServerLogType.DBWarning)
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Runs a query into the result-set variable named by arg1 and, when writeResult is set, writes
	''' it to the output. Each "[{ForEach.ResultSet.var.field}]" expands to a comma list of all the
	''' rows' values, and GENERATE_COLUMN entries add columns filled by a second query. Errors from
	''' the query itself propagate, unlike SELECTIGN.
	''' </summary>
	Private Sub ScriptCmd_Select(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList, Optional ByVal writeResult As Boolean = True)
		Dim ixw As Integer = arg2.IndexOf(WebDBAccessString, StringComparison.InvariantCultureIgnoreCase)
		Dim webDBAccessor As BW2WebDBAccess.BW2DBAccess = Nothing
		If ixw >= 0 Then
			ixw = arg2.IndexOf(WebDBAccessString, StringComparison.InvariantCultureIgnoreCase)
			Dim ixe As Integer = arg2.IndexOf("*/", ixw)
			If ixe >= 0 Then
				Dim t As String = arg2.Substring(0, ixw) & arg2.Substring(ixe + 2)
				ixw += WebDBAccessString.Length
				Dim webUrl As String = Trim(arg2.Substring(ixw, ixe - ixw))
				arg2 = t
				webDBAccessor = New BW2WebDBAccess.BW2DBAccess
				webDBAccessor.Url = webUrl
			End If
		End If

		currentStm = arg2
		Dim converted As Boolean = False
		Dim selblocked As Boolean = False
		Dim forStr As String = "[{ForEach.ResultSet."
		Dim i As Int32 = currentStm.IndexOf(forStr)
		If i >= 0 Then
			Do While i >= 0
				converted = False
				Dim replace As String = ""
				Dim errorMessage As String = "matching }]"
				Dim j As Int32 = currentStm.IndexOf("}]", i)
				If j > 0 Then
					' An optional default follows a comma in the field part. For example,
					' "[{ForEach.ResultSet.Orders.Id,0}]" gives field "id" with default "0"; the
					' default is lower-cased along with the rest.
					Dim p() As String = Split(currentStm.Substring(i + 2 + 8, j - i - 2 - 8).ToLower(Globalization.CultureInfo.InvariantCulture), ".")
					If p.Length = 3 Then
						Dim defaultS As String = ""
						Dim i2 As Int32 = p(2).IndexOf(",")
						If i2 >= 0 Then
							defaultS = p(2).Substring(i2 + 1)
							p(2) = p(2).Substring(0, i2)
						End If

						Dim ht As Hashtable = variables(p(1))
						If ht IsNot Nothing Then
							If IsNumeric(p(2)) Then
								p(2) = LCase(CStr(ht("fields:" & p(2))))
							End If

							Dim rowcount As Int32 = CInt(ht("rows:count"))
							If rowcount > 0 Then
								Dim dtObject As Object = ht("types:" & p(2))
								If dtObject IsNot Nothing Then
									Dim dt As DataTypeEnum = CByte(dtObject)

									' For example, a variable holding ids 3 and 5 turns "... IN
									' ([{ForEach.ResultSet.v.Id}])" into "... IN (3,5)". The loop
									' then searches the rewritten statement for the next
									' placeholder, so several placeholders are expanded left to
									' right.
									Dim pre As String = SubstituteProperties(currentStm.Substring(0, i))
									Dim post As String = SubstituteProperties(currentStm.Substring(j + 2))

									If rowcount = 0 AndAlso defaultS <> "" Then
										replace = defaultS
									End If

									For rowix As Int32 = 0 To rowcount - 1
										Dim sqlVal As String = ""
										Dim lookupS As String = p(2)
										If rowix > 0 Then
											lookupS = lookupS & "." & CStr(rowix)
										End If
										sqlVal = Database.ToSQLString(ht(lookupS), dt)

										If replace <> "" Then
											replace += ","
										End If
										replace += sqlVal
									Next
									converted = True

									currentStm = pre & replace & post

									If replace = "" Then
										selblocked = True
										handler.log("Ignored SelectForEach: " & p(1) & "." & p(2) & " is empty for " & arg2)
										Exit Do
									End If
								Else
									errorMessage = "Unknown Field '" & p(2) & "'"
								End If
							Else
								' When the referenced result set is empty and the placeholder
								' directly follows "(0,", it becomes "0", so "IN (0,[{...}])"
								' gives "IN (0,0)". Otherwise the default is used if one was
								' given; if not, the query is blocked.
								If i > 3 AndAlso currentStm.Substring(i - 3, 3) = "(0," Then
									Dim pre As String = SubstituteProperties(currentStm.Substring(0, i))
									Dim post As String = SubstituteProperties(currentStm.Substring(j + 2))
									currentStm = pre & "0" & post
									converted = True
								ElseIf defaultS <> "" Then
									currentStm = SubstituteProperties(currentStm.Substring(0, i)) & defaultS & SubstituteProperties(currentStm.Substring(j + 2))
									converted = True
								Else
									selblocked = True
									handler.log("Ignored SelectForEach: " & p(1) & "." & p(2) & " is empty for " & arg2)
									Exit Do
								End If

							End If
						Else
							errorMessage = "Unknown Variable '" & p(1) & "'"
						End If
					Else
						errorMessage = "Wrong number of arguments. Must be [{ForEach.ResultSet.VarName.Field}]"
					End If
				End If
				' An unknown variable, unknown field or bad format is logged as a DBError and
				' blocks the query instead of throwing.
				If Not converted Then
					selblocked = True
					ServerLog("ForEach failed: " & errorMessage & vbCrLf & "  for " & arg2, ServerLogType.DBError)
					Exit Do
				Else
					i = currentStm.IndexOf(forStr)
				End If
			Loop
		Else
			currentStm = SubstituteProperties(currentStm)
		End If

		If Not selblocked Then
			If Not webDBAccessor Is Nothing Then
				handler.log("Calling BW2WebDBAccess " & webDBAccessor.Url & " for " & currentStm)
				' The web service returns an already serialized table, which is written between
				' the leading 1 byte and the name. No variable is stored for this result.
				Dim bytes() As Byte = webDBAccessor.GetTable(sess.m_Portal, currentStm)
				msgOut.Write(CByte(1)) : msgOut.Write(bytes, 0, bytes.Length)
				msgOut.Write(arg1)
			Else
				currentStm = ValidateSelect(currentStm)

				' Each GENERATE_COLUMN(name, idfield, subselect) is cut out of the select list;
				' the split limit of 3 keeps commas inside the subselect. Every case-insensitive
				' occurrence of name in the remaining statement is replaced by "'' AS name", so
				' the column exists and starts out empty in the result.
				Dim generatedColumns As New ArrayList
				Dim ix As Int32 = 0
				Dim findStr As String = "GENERATE_COLUMN("
				Dim lenFindStr As Int32 = findStr.Length
				ix = currentStm.IndexOf(findStr, ix, StringComparison.InvariantCultureIgnoreCase)
				While ix >= 0
					Dim ixe As Int32 = FindClosingBracket(currentStm, ix + lenFindStr)
					If ixe < 0 Then Exit While

					Dim gc As String = currentStm.Substring(ix + lenFindStr, ixe - ix - lenFindStr)
					currentStm = currentStm.Remove(ix, ixe - ix + 1)

					Dim p As String() = Split(gc, ",", 3)
					p(0) = Trim(p(0))
					p(1) = Trim(p(1))
					generatedColumns.Add(p)

					currentStm = Replace(currentStm, p(0), "'' AS " & p(0), 1, -1, CompareMethod.Text)

					ix = currentStm.IndexOf(findStr, StringComparison.InvariantCultureIgnoreCase)
				End While

				Dim rdr As IDataReader = currentStorageGroup.GetDataReader(currentStm)
				If generatedColumns.Count = 0 Then
					Try
						If writeResult Then
							msgOut.Write(CByte(1)) : GetTable(rdr, arg1, msgOut)
							msgOut.Write(arg1)
						Else
							GetTableInternal(rdr, arg1)
						End If
					Finally
						currentStorageGroup.CloseDataReader()
					End Try
				Else
					' Parenthesised groups are stripped so that a "*" before FROM can be found in
					' the outer select list only. If one is found, ForceAdd lets AddInlineJoin
					' append a generated column that the result does not contain.
					Dim ss As String = currentStm

					ix = ss.IndexOf("(")
					While ix >= 0
						Dim ixe As Int32 = FindClosingBracket(ss, ix + 1)
						If ixe < 0 Then Exit While
						ss = ss.Remove(ix, ixe + 1 - ix)
						ix = ss.IndexOf("(")
					End While

					ix = ss.IndexOf(" from ", StringComparison.InvariantCultureIgnoreCase)
					Dim astriskIndex As Int32 = ss.IndexOf("*")
					Dim astrisk As Boolean = (astriskIndex >= 0 AndAlso astriskIndex < ix)

					' The result is first stored without being written, then the joins fill the
					' generated columns, and only then does WriteTable serialize it, so the output
					' includes the joined values.
					Try
						GetTableInternal(rdr, arg1)
					Finally
						currentStorageGroup.CloseDataReader()
					End Try

					For ig As Int32 = 0 To generatedColumns.Count - 1
						Dim p As String() = generatedColumns(ig)
						AddInlineJoin(arg1, p(0), p(1), p(2), astrisk)
					Next
					If writeResult Then
						msgOut.Write(CByte(1)) : WriteTable(arg1, msgOut)
						msgOut.Write(arg1)
					End If
				End If
			End If
		Else
			' A blocked select still defines arg1 as an empty result set with rows:count 0, so
			' later ForEach, IF and CHECK statements see it as empty. Nothing is written to the
			' output.
			DeclareEmptyTable(arg1)
		End If
	End Sub

	''' <summary>
	''' Has no ForEach expansion and no web routing. Query errors are logged as warnings and, when
	''' writeResult is set, reported in-band as an Exception table "&lt;name&gt;:Exc". With a
	''' "delayed " prefix, placeholder substitution and Cache rewriting happen now, while execution
	''' waits for COMMITALL.
	''' </summary>
	Private Sub ScriptCmd_SelectIgn(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList, Optional ByVal writeResult As Boolean = True)
		If arg2.StartsWith("delayed ", StringComparison.InvariantCultureIgnoreCase) Then
			arg2 = arg2.Substring("delayed ".Length)
			delayedSelects.Add(arg1)
			delayedSelects.Add(ValidateSelect(SubstituteProperties(arg2)))
			delayedSelects.Add(args)
			handler.log("delayed")
		Else
			currentStm = SubstituteProperties(arg2)
			currentStm = ValidateSelect(currentStm)
			Try
				Dim rdr As IDataReader = currentStorageGroup.GetDataReader(currentStm)
				Try
					If writeResult Then
						msgOut.Write(CByte(1)) : GetTable(rdr, arg1, msgOut)
						msgOut.Write(arg1)
					Else
						GetTableInternal(rdr, arg1)
					End If
				Finally
					currentStorageGroup.CloseDataReader()
				End Try
			Catch ex As Exception
				If writeResult Then
					msgOut.Write(CByte(1)) : WriteStringAsTable("Exception", ex.Message, msgOut) : msgOut.Write(arg1 & ":Exc")
				End If
				ServerLog("[" & currentStm & "] throws " & ex.Message, ServerLogType.DBWarning)
			End Try
		End If
	End Sub

	Private Sub ScriptCmd_If(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)
		' arg1 carries a DBCondition code. For CompareValue, arg2 is substituted and then read as
		' "<left><operator><right>".
		Dim cond As DBCondition = CByte(arg1)
		If cond = DBCondition.CompareValue Then
			Dim t As String = ""
			conditionTrue = False
			Dim nums(1) As String
			Dim op As Int32 = -1
			Dim bothNumeric As Boolean = False
			Try
				t = SubstituteProperties(arg2)
				Dim ix As Int32
				Dim lastix As Int32 = -1
				' Operators are tested in a fixed order, and a later one replaces an earlier match
				' only if it is found to the right of it. For example, in "a>=b", ">=" sets op 2
				' with lastix at the "=", so the plain "=" and ">" tests do not override it.
				ix = t.IndexOf("<=")
				If ix > -1 AndAlso ix > lastix Then
					op = 1
					lastix = ix + 1
					nums(0) = Left(t, ix)
					nums(1) = t.Substring(ix + 2)
				End If
				ix = t.IndexOf(">=")
				If ix > -1 AndAlso ix > lastix Then
					op = 2
					lastix = ix + 1
					nums(0) = Left(t, ix)
					nums(1) = t.Substring(ix + 2)
				End If
				ix = t.IndexOf("=")
				If ix > -1 AndAlso ix > lastix Then
					op = 3
					lastix = ix
					nums(0) = Left(t, ix)
					nums(1) = t.Substring(ix + 1)
				End If
				ix = t.IndexOf("<>")
				If ix > -1 AndAlso ix > lastix Then
					op = 4
					lastix = ix + 1
					nums(0) = Left(t, ix)
					nums(1) = t.Substring(ix + 2)
				End If
				ix = t.IndexOf(" is null", StringComparison.InvariantCultureIgnoreCase)
				If ix > -1 AndAlso ix > lastix Then
					op = 5
					lastix = ix
					nums(0) = Left(t, ix) : nums(1) = Nothing
				End If
				ix = t.IndexOf(" is not null", StringComparison.InvariantCultureIgnoreCase)
				If ix > -1 AndAlso ix > lastix Then
					op = 6 : lastix = ix
					nums(0) = Left(t, ix) : nums(1) = Nothing
				End If
				ix = t.IndexOf("<")
				If ix > -1 AndAlso ix > lastix Then
					op = 7
					lastix = ix
					nums(0) = Left(t, ix)
					nums(1) = t.Substring(ix + 1)
				End If
				ix = t.IndexOf(">")
				If ix > -1 AndAlso ix > lastix Then
					op = 8
					lastix = ix
					nums(0) = Left(t, ix)
					nums(1) = t.Substring(ix + 1)
				End If
				' " like " is treated as equality of both sides after lower-casing, with no
				' wildcard matching. Only the lower-case spelling is found.
				ix = t.IndexOf(" like ")
				If ix > -1 AndAlso ix > lastix Then
					op = 3
					lastix = ix
					nums(0) = Left(t, ix).ToLower(Globalization.CultureInfo.InvariantCulture)
					nums(1) = t.Substring(ix + 6).ToLower(Globalization.CultureInfo.InvariantCulture)
				End If

				' Operands are not trimmed. IsNumeric accepts surrounding spaces, so "5 <= 10"
				' compares the numbers 5 and 10; otherwise the strings are compared with their
				' spaces. "is null" holds for an empty or "null" left side.
				bothNumeric = IsNumeric(nums(0)) AndAlso IsNumeric(nums(1))

				If bothNumeric Then
					Select Case op
						Case 1 : conditionTrue = CLng(nums(0)) <= CLng(nums(1))
						Case 2 : conditionTrue = CLng(nums(0)) >= CLng(nums(1))
						Case 3 : conditionTrue = CLng(nums(0)) = CLng(nums(1))
						Case 8 : conditionTrue = CLng(nums(0)) > CLng(nums(1))
						Case 4 : conditionTrue = CLng(nums(0)) <> CLng(nums(1))
						Case 5 : conditionTrue = CLng(nums(0)) = 0
						Case 6 : conditionTrue = CLng(nums(0)) <> 0
						Case 7 : conditionTrue = CLng(nums(0)) < CLng(nums(1))
					End Select
				Else
					Select Case op
						Case 1 : conditionTrue = nums(0) <= nums(1)
						Case 2 : conditionTrue = nums(0) >= nums(1)
						Case 3 : conditionTrue = nums(0) = nums(1)
						Case 8 : conditionTrue = nums(0) > nums(1)
						Case 4 : conditionTrue = nums(0) <> nums(1)
						Case 5 : conditionTrue = (nums(0) = "" OrElse nums(0).ToLower(Globalization.CultureInfo.InvariantCulture) = "null")
						Case 6 : conditionTrue = (nums(0) <> "" AndAlso nums(0).ToLower(Globalization.CultureInfo.InvariantCulture) <> "null")
						Case 7 : conditionTrue = nums(0) < nums(1)
					End Select
				End If
			Catch ex As Exception
				' Parse and conversion errors are logged, the condition stays false, and the
				' script goes on.
				handler.logError(ex.Message & ": If-Condition: " & t & " Arg1=" & ServerRPC.MethodCall.ObjectToString(nums(0)) & " Arg2=" & ServerRPC.MethodCall.ObjectToString(nums(1)) & " numeric=" & bothNumeric & " op=" & op)
			End Try
		Else
			' c is the number of rows, capped at 2 when a select is run, which is enough to tell
			' empty, one row and more apart. An unknown variable counts as 0 rows. The Finally
			' sets conditionTrue even if the query throws, but the exception still propagates.
			Dim c As Int32 = 0
			Try
				If arg2.StartsWith("[{ResultSet.") AndAlso arg2.EndsWith("}]") Then
					arg2 = arg2.Substring("[{ResultSet.".Length)
					arg2 = arg2.Remove(arg2.Length - 2, 2)
					Dim ht As Hashtable = variables(arg2.ToLower(Globalization.CultureInfo.InvariantCulture))
					If Not ht Is Nothing Then
						c = CInt(ht("rows:count"))
					End If
				ElseIf arg2.StartsWith("select ", StringComparison.InvariantCultureIgnoreCase) Then
					Dim rdr As IDataReader = currentStorageGroup.GetDataReader(SubstituteProperties(arg2))
					Try
						While rdr.Read() AndAlso c < 2
							c += 1
						End While
					Finally
						currentStorageGroup.CloseDataReader()
					End Try
				Else
					Dim ht As Hashtable = variables(arg2.ToLower(Globalization.CultureInfo.InvariantCulture))
					If Not ht Is Nothing Then
						c = CInt(ht("rows:count"))
					End If
				End If
			Finally
				Select Case cond
					Case DBCondition.Empty : conditionTrue = (c = 0)
					Case DBCondition.NonEmpty : conditionTrue = (c <> 0)
					Case DBCondition.OneRow : conditionTrue = (c = 1)
					Case Else : conditionTrue = True
				End Select
			End Try
		End If

	End Sub

	Private Sub ScriptCmd_ElseIf(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)
		' Works like ScriptCmd_If, but comparison errors are not caught and propagate to
		' HandleRequest. HandleRequest calls it only when no earlier branch was taken and the
		' enclosing block is active.
		Dim cond As DBCondition = CByte(arg1)
		If cond = DBCondition.CompareValue Then
			conditionTrue = False
			Dim t As String = SubstituteProperties(arg2)
			Dim nums(1) As String
			Dim op As Int32 = -1
			Dim lastix As Int32 = -1
			Dim ix As Int32
			ix = t.IndexOf("<=")
			If ix > -1 AndAlso ix > lastix Then
				op = 1 : lastix = ix + 1 : nums(0) = Left(t, ix) : nums(1) = t.Substring(ix + 2)
			End If
			ix = t.IndexOf(">=")
			If ix > -1 AndAlso ix > lastix Then
				op = 2 : lastix = ix + 1 : nums(0) = Left(t, ix) : nums(1) = t.Substring(ix + 2)
			End If
			ix = t.IndexOf("=")
			If ix > -1 AndAlso ix > lastix Then
				op = 3 : lastix = ix : nums(0) = Left(t, ix) : nums(1) = t.Substring(ix + 1)
			End If
			ix = t.IndexOf("<>")
			If ix > -1 AndAlso ix > lastix Then
				op = 4 : lastix = ix + 1 : nums(0) = Left(t, ix) : nums(1) = t.Substring(ix + 2)
			End If
			ix = t.IndexOf(" is null", StringComparison.InvariantCultureIgnoreCase)
			If ix > -1 AndAlso ix > lastix Then
				op = 5 : lastix = ix : nums(0) = Left(t, ix) : nums(1) = Nothing
			End If
			ix = t.IndexOf(" is not null", StringComparison.InvariantCultureIgnoreCase)
			If ix > -1 AndAlso ix > lastix Then
				op = 6 : lastix = ix : nums(0) = Left(t, ix) : nums(1) = Nothing
			End If
			ix = t.IndexOf("<")
			If ix > -1 AndAlso ix > lastix Then
				op = 7 : lastix = ix : nums(0) = Left(t, ix) : nums(1) = t.Substring(ix + 1)
			End If
			ix = t.IndexOf(">")
			If ix > -1 AndAlso ix > lastix Then
				op = 8 : lastix = ix : nums(0) = Left(t, ix) : nums(1) = t.Substring(ix + 1)
			End If
			ix = t.IndexOf(" like ")
			If ix > -1 AndAlso ix > lastix Then
				op = 3 : lastix = ix : nums(0) = Left(t, ix).ToLower(Globalization.CultureInfo.InvariantCulture) : nums(1) = t.Substring(ix + 6).ToLower(Globalization.CultureInfo.InvariantCulture)
			End If

			If IsNumeric(nums(0)) AndAlso IsNumeric(nums(1)) Then
				Select Case op
					Case 1 : conditionTrue = CLng(nums(0)) <= CLng(nums(1))
					Case 2 : conditionTrue = CLng(nums(0)) >= CLng(nums(1))
					Case 3 : conditionTrue = CLng(nums(0)) = CLng(nums(1))
					Case 8 : conditionTrue = CLng(nums(0)) > CLng(nums(1))
					Case 4 : conditionTrue = CLng(nums(0)) <> CLng(nums(1))
					Case 5 : conditionTrue = CLng(nums(0)) = 0
					Case 6 : conditionTrue = CLng(nums(0)) <> 0
					Case 7 : conditionTrue = CLng(nums(0)) < CLng(nums(1))
				End Select
			Else
				Select Case op
					Case 1 : conditionTrue = nums(0) <= nums(1)
					Case 2 : conditionTrue = nums(0) >= nums(1)
					Case 3 : conditionTrue = nums(0) = nums(1)
					Case 8 : conditionTrue = nums(0) > nums(1)
					Case 4 : conditionTrue = nums(0) <> nums(1)
					Case 5 : conditionTrue = (nums(0) = "" OrElse nums(0).ToLower(Globalization.CultureInfo.InvariantCulture) = "null")
					Case 6 : conditionTrue = (nums(0) <> "" AndAlso nums(0).ToLower(Globalization.CultureInfo.InvariantCulture) <> "null")
					Case 7 : conditionTrue = nums(0) < nums(1)
				End Select
			End If
		Else
			Dim c As Int32 = 0
			Try
				If arg2.StartsWith("[{ResultSet.") AndAlso arg2.EndsWith("}]") Then
					arg2 = arg2.Substring("[{ResultSet.".Length)
					arg2 = arg2.Remove(arg2.Length - 2, 2)
					Dim ht As Hashtable = variables(arg2.ToLower(Globalization.CultureInfo.InvariantCulture))
					If Not ht Is Nothing Then
						c = CInt(ht("rows:count"))
					End If
				ElseIf arg2.StartsWith("select ", StringComparison.InvariantCultureIgnoreCase) Then
					Dim rdr As IDataReader = currentStorageGroup.GetDataReader(SubstituteProperties(arg2))
					Try
						While rdr.Read() AndAlso c < 2
							c += 1
						End While
					Finally
						currentStorageGroup.CloseDataReader()
					End Try
				Else
					Dim ht As Hashtable = variables(arg2.ToLower(Globalization.CultureInfo.InvariantCulture))
					If Not ht Is Nothing Then
						c = CInt(ht("rows:count"))
					End If
				End If
			Finally
				Select Case cond
					Case DBCondition.Empty : conditionTrue = (c = 0)
					Case DBCondition.NonEmpty : conditionTrue = (c <> 0)
					Case DBCondition.OneRow : conditionTrue = (c = 1)
					Case Else : conditionTrue = True
				End Select
			End Try
		End If
	End Sub

	Private Sub ScriptCmd_Else(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)
		' The ELSE block becomes active only if the current branch is false and no earlier branch
		' was taken. For example, IF false then ELSE gives true, and IF true then ELSE gives
		' false.
		condition = CType(0, DBCondition)
		conditionTrue = Not conditionWasTrue AndAlso Not conditionTrue
	End Sub

	Private Sub ScriptCmd_EndIf(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)
		' Resets the branch state; HandleRequest then pops the saved outer values, which overwrite
		' these.
		condition = CType(0, DBCondition)
		conditionTrue = True
		conditionWasTrue = False
	End Sub


	Private Sub ScriptCmd_Check(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)
		' When arg1 is 2, arg2 is a comparison. Any other arg1 selects a row check, where 1
		' requires no rows and other values require at least one. A failure throws
		' PelriVexException with the current mark, which ends the request.
		If CByte(arg1) = 2 Then
			Dim t As String
			Dim condValue As Boolean = False
			Try
				t = SubstituteProperties(arg2)
				Dim nums(1) As String
				Dim op As Int32 = -1
				Dim lastix As Int32 = -1
				Dim ix As Int32
				ix = t.IndexOf("<=")
				If ix > -1 AndAlso ix > lastix Then
					op = 1 : lastix = ix + 1 : nums(0) = Left(t, ix) : nums(1) = t.Substring(ix + 2)
				End If
				ix = t.IndexOf(">=")
				If ix > -1 AndAlso ix > lastix Then
					op = 2 : lastix = ix + 1 : nums(0) = Left(t, ix) : nums(1) = t.Substring(ix + 2)
				End If
				ix = t.IndexOf("=")
				If ix > -1 AndAlso ix > lastix Then
					op = 3 : lastix = ix : nums(0) = Left(t, ix) : nums(1) = t.Substring(ix + 1)
				End If
				ix = t.IndexOf("<>")
				If ix > -1 AndAlso ix > lastix Then
					op = 4 : lastix = ix + 1 : nums(0) = Left(t, ix) : nums(1) = t.Substring(ix + 2)
				End If
				ix = t.IndexOf(" is null", StringComparison.InvariantCultureIgnoreCase)
				If ix > -1 AndAlso ix > lastix Then
					op = 5 : lastix = ix : nums(0) = Left(t, ix) : nums(1) = Nothing
				End If
				ix = t.IndexOf(" is not null", StringComparison.InvariantCultureIgnoreCase)
				If ix > -1 AndAlso ix > lastix Then
					op = 6 : lastix = ix : nums(0) = Left(t, ix) : nums(1) = Nothing
				End If
				ix = t.IndexOf("<")
				If ix > -1 AndAlso ix > lastix Then
					op = 7 : lastix = ix : nums(0) = Left(t, ix) : nums(1) = t.Substring(ix + 1)
				End If
				ix = t.IndexOf(">")
				If ix > -1 AndAlso ix > lastix Then
					op = 8 : lastix = ix : nums(0) = Left(t, ix) : nums(1) = t.Substring(ix + 1)
				End If
				ix = t.IndexOf(" like ")
				If ix > -1 AndAlso ix > lastix Then
					op = 3 : lastix = ix : nums(0) = Left(t, ix).ToLower(Globalization.CultureInfo.InvariantCulture) : nums(1) = t.Substring(ix + 6).ToLower(Globalization.CultureInfo.InvariantCulture)
				End If

				If IsNumeric(nums(0)) AndAlso IsNumeric(nums(1)) Then
					Select Case op
						Case 1 : condValue = CLng(nums(0)) <= CLng(nums(1))
						Case 2 : condValue = CLng(nums(0)) >= CLng(nums(1))
						Case 3 : condValue = CLng(nums(0)) = CLng(nums(1))
						Case 8 : condValue = CLng(nums(0)) > CLng(nums(1))
						Case 4 : condValue = CLng(nums(0)) <> CLng(nums(1))
						Case 5 : condValue = CLng(nums(0)) = 0
						Case 6 : condValue = CLng(nums(0)) <> 0
						Case 7 : condValue = CLng(nums(0)) < CLng(nums(1))
					End Select
				Else
					Select Case op
						Case 1 : condValue = nums(0) <= nums(1)
						Case 2 : condValue = nums(0) >= nums(1)
						Case 3 : condValue = nums(0) = nums(1)
						Case 8 : condValue = nums(0) > nums(1)
						Case 4 : condValue = nums(0) <> nums(1)
						Case 5 : condValue = (nums(0) = "" OrElse nums(0).ToLower(Globalization.CultureInfo.InvariantCulture) = "null")
						Case 6 : condValue = (nums(0) <> "" AndAlso nums(0).ToLower(Globalization.CultureInfo.InvariantCulture) <> "null")
						Case 7 : condValue = nums(0) < nums(1)
					End Select
				End If
			Catch ex As Exception
				' A parse or conversion error replaces the logged text with the error message and
				' leaves condValue false, so the check fails.
				t = ex.Message
			End Try
			If Not condValue Then
				handler.log("Constraint failed: " & t)
				Throw New PelriVexException("CheckConstraint failed.", currentMark)
			End If
		Else
			Dim checkEmpty As Boolean = (CByte(arg1) = 1)
			Dim hasData As Boolean = False
			Try
				If arg2.StartsWith("[{ResultSet.") AndAlso arg2.EndsWith("}]") Then
					arg2 = arg2.Substring("[{ResultSet.".Length)
					arg2 = arg2.Remove(arg2.Length - 2, 2)
					Dim ht As Hashtable = variables(arg2.ToLower(Globalization.CultureInfo.InvariantCulture))
					If Not ht Is Nothing Then
						hasData = (CInt(ht("rows:count")) > 0)
					End If
				Else
					' Anything that is not a [{ResultSet...}] reference is run as a query, and
					' only the first row is read.
					Dim rdr As IDataReader = currentStorageGroup.GetDataReader(SubstituteProperties(arg2))
					Try
						hasData = rdr.Read()
					Finally
						currentStorageGroup.CloseDataReader()
					End Try
				End If
			Finally
				' Fails exactly when hasData equals checkEmpty: rows were required but none exist,
				' or emptiness was required but a row was found. An unknown variable counts as
				' having no data. A throw here replaces any exception from the query.
				If (Not hasData OrElse checkEmpty) AndAlso (Not checkEmpty OrElse hasData) Then
					handler.log("Constraint failed: hasData=" & hasData & " checkEmpty=" & checkEmpty)
					Throw New PelriVexException("CheckConstraint failed.", currentMark)
				End If
			End Try
		End If
	End Sub


	Private Sub ScriptCmd_FirstOf(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)
		' Like SELECT but limited to one row: GetFirstRow stores and writes only the first row.
		' Every error, including a failing web call, is written in-band as an Exception table
		' "<name>:Exc" and is neither logged nor rethrown.
		Dim ixw As Integer = arg2.IndexOf(WebDBAccessString, StringComparison.InvariantCultureIgnoreCase)
		Dim webDBAccessor As BW2WebDBAccess.BW2DBAccess = Nothing
		If ixw >= 0 Then
			ixw = arg2.IndexOf(WebDBAccessString, StringComparison.InvariantCultureIgnoreCase)
			Dim ixe As Integer = arg2.IndexOf("*/", ixw)
			If ixe >= 0 Then
				Dim t As String = arg2.Substring(0, ixw) & arg2.Substring(ixe + 2)
				ixw += WebDBAccessString.Length
				Dim webUrl As String = Trim(arg2.Substring(ixw, ixe - ixw))
				arg2 = t
				webDBAccessor = New BW2WebDBAccess.BW2DBAccess
				webDBAccessor.Url = webUrl
			End If
		End If

		currentStm = SubstituteProperties(arg2)

		Try
			If Not webDBAccessor Is Nothing Then
				handler.log("Calling BW2WebDBAccess " & webDBAccessor.Url & " for " & currentStm)
				Dim bytes() As Byte = webDBAccessor.GetTable(sess.m_Portal, currentStm)
				msgOut.Write(CByte(1)) : msgOut.Write(bytes, 0, bytes.Length)
				msgOut.Write(arg1)
			Else
				currentStm = ValidateSelect(currentStm)
				Dim rdr As IDataReader = currentStorageGroup.GetDataReader(currentStm)
				Try
					msgOut.Write(CByte(1)) : GetFirstRow(rdr, arg1, msgOut)
					msgOut.Write(arg1)
				Finally
					currentStorageGroup.CloseDataReader()
				End Try
			End If
		Catch ex As Exception
			msgOut.Write(CByte(1)) : WriteStringAsTable("Exception", ex.Message, msgOut) : msgOut.Write(arg1 & ":Exc")
		End Try
	End Sub

	Private Sub ScriptCmd_SelectSG(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)
		' The group name is case-insensitive. An unknown name is resolved through the handler and
		' cached under both the name and the connect string. The restriction is reset, and
		' transactions open on the previous group stay open.
		arg1 = arg1.ToLower(Globalization.CultureInfo.InvariantCulture)
		Dim sg As StorageGroup = storageGroups.Item(arg1)
		If sg Is Nothing Then
			sg = handler.FindStorageGroup(sess, arg1, storageGroups, storageGroupConnections)

			storageGroups(arg1) = sg
			storageGroupConnections(sg.ConnectString.ToLower(Globalization.CultureInfo.InvariantCulture)) = sg
		End If

		currentStorageGroup = sg
		currentStorageGroupName = arg1
		currentRestriction = 0
	End Sub

	Private Sub ScriptCmd_CmdTout(ByRef s As String, ByRef arg1 As String, ByRef arg2 As String, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)
		' arg1 is converted with CInt and becomes the group's CommandTimeout, but only when the
		' current restriction lets the group execute.
		If currentStorageGroup.WillExecute(currentRestriction) Then
			currentStorageGroup.CommandTimeout = CInt(arg1)
		End If
	End Sub

	Private Sub ScriptCmd_Proc(ByRef s As String, ByRef msgIn As BinaryReader, ByRef msgOut As BinaryWriter, ByRef currentStm As String, ByRef delayedStms As ArrayList, ByRef delayedSelects As ArrayList)
		' PROC reads its whole statement from the stream itself, even when the block is inactive,
		' so the stream stays aligned for the next statement. The layout is a discarded string,
		' the procedure name, an Int32 count, and then for each parameter a key, a type byte and a
		' type-specific value.
		msgIn.ReadString()
		Dim procName As String = msgIn.ReadString()
		Dim nParams As Int32 = msgIn.ReadInt32()
		handler.log("[" & currentRestriction.ToString & "] cond=" & conditionTrue & " --> Procedure call: " & procName & " count=" & nParams)
		Dim params As New List(Of KeyValuePair(Of String, Object))
		For i As Int32 = 1 To nParams
			Dim key As String = msgIn.ReadString
			Dim type As DataTypeEnum = msgIn.ReadByte
			Dim value As Object = Nothing

			Select Case type
				Case DataTypeEnum.tByteArray
					Dim length As Integer = msgIn.ReadInt32
					value = msgIn.ReadBytes(length)
				Case DataTypeEnum.tString
					Dim strValue As String = msgIn.ReadString
					' In an inactive block, string parameters are not resolved, so references to
					' result sets that do not exist cannot throw.
					If Not conditionTrue Then
						value = strValue
					ElseIf strValue.StartsWith("[{ResultSet.") AndAlso strValue.EndsWith("}]") Then
						strValue = strValue.Substring("[{ResultSet.".Length, strValue.Length - "[{ResultSet.".Length - 2)
						Dim p() As String = strValue.Split(".".ToCharArray)
						If p.Length = 2 Then
							Dim ht As Hashtable = variables(p(0).ToLower(Globalization.CultureInfo.InvariantCulture))
							If Not ht Is Nothing Then
								value = ht(p(1).ToLower(Globalization.CultureInfo.InvariantCulture))
							Else
								Throw New ArgumentException("Unknown ResultSet variable: " & p(0))
							End If
						Else
							Throw New ArgumentException("Invalid ResultSet variable format: " & strValue)
						End If
					Else
						value = SubstituteProperties(strValue)
					End If
				Case DataTypeEnum.tUniqueID
					value = New Guid(msgIn.ReadBytes(16))
				Case DataTypeEnum.tInteger
					value = msgIn.ReadInt32
				Case DataTypeEnum.tLong
					value = msgIn.ReadInt64
				Case DataTypeEnum.tDouble
					value = msgIn.ReadDouble
				Case DataTypeEnum.tDate
					value = New DateTime(msgIn.ReadInt64)
				Case DataTypeEnum.tDecimal
					value = msgIn.ReadDecimal
			End Select

			params.Add(New KeyValuePair(Of String, Object)(key, value))
			' These calls only log. Their failures, such as a Nothing value left by a type code
			' not listed above, are swallowed.
			Try
				handler.log(key & "=" & value.GetType.Name)
				If TypeOf value Is Byte() Then
					handler.log("length=" & CType(value, Byte()).Length)
				ElseIf value IsNot Nothing Then
					Try
						handler.log("val=" & CStr(value))
					Catch
					End Try
				End If
			Catch

			End Try
		Next

		' The procedure runs only in an active block and with the current restriction.
		If conditionTrue Then
			currentStorageGroup.Execute(procName, params, currentRestriction)
		End If
	End Sub

	Private Sub ScriptCmd_Isolation(ByVal arg1 As String)
		' A group that does not support isolation levels silently ignores the statement.
		If TypeOf currentStorageGroup Is IIsolationLevelSupport Then
			DirectCast(currentStorageGroup, IIsolationLevelSupport).IsolationLevel = arg1
		End If
	End Sub

	Private Function ValidateSelectCache(ByVal stm As String) As String
		stm = Replace(stm, "@@IDENTITY", "LAST_IDENTITY()", 1, -1, CompareMethod.Binary)
		stm = System.Text.RegularExpressions.Regex.Replace(stm, "(LOG10\(.*?\))", "{fn $1}", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
		Dim ixFrom As Int32 = IndexOfWordNotInBrackets(stm, "FROM")
		If ixFrom < 0 Then
			' A select with no top-level FROM gets a FROM on tbw2PortalInfo, so "SELECT 1" becomes
			' "SELECT 1 FROM tbw2PortalInfo".
			stm = stm & " FROM tbw2PortalInfo"
			ixFrom = IndexOfWordNotInBrackets(stm, "FROM")
		End If

		If ixFrom >= 0 Then
			Dim v As New System.Text.StringBuilder

			Dim t As String = stm.Substring(ixFrom)
			Dim cols As String = stm.Substring(0, ixFrom)
			Dim buf As String = ""

			Dim selectClause As String = ""
			' Keeps the SELECT keyword and any TOP n [%] and DISTINCT prefix as they are, so only
			' the columns after them are rewritten.
			selectClause = System.Text.RegularExpressions.Regex.Match(cols, "^(SELECT\s*(TOP\s*\d*\s*%?\s*)?(DISTINCT\s*)?)", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Value
			v.Append(selectClause)

			Dim i1 As Int32 = selectClause.Length

			' Columns are split only at commas outside parentheses and string literals; buf caches
			' the bracket buffer for cols across calls.
			Dim i2 As Int32 = IndexOfCharNotInBrackets(cols, ",", i1, buf)
			While i2 >= 0
				' "alias = expr" becomes "expr AS alias"; a column without "=" is left as it is.
				Dim col As String = System.Text.RegularExpressions.Regex.Replace(cols.Substring(i1, i2 - i1), "^\s*(\S*)\s*=\s*(.*)?\s*$", "$2 AS $1", RegexOptions.Singleline)
				col = ValidateExpressionCache(col)
				v.Append(Trim(col))
				v.Append(", ")
				i1 = i2 + 1

				i2 = IndexOfCharNotInBrackets(cols, ",", i1, buf)
			End While
			If i1 < cols.Length Then
				Dim col As String = System.Text.RegularExpressions.Regex.Replace(cols.Substring(i1), "^\s*(\S*)\s*=\s*(.*)?\s*$", "$2 AS $1", RegexOptions.Singleline)
				col = ValidateExpressionCache(col)
				v.Append(Trim(col))
			End If
			v.Append(" ")

			' %NOTOPOPT is added right after FROM unless it already appears anywhere in the FROM
			' part.
			If t.IndexOf("%NOTOPOPT") < 0 Then
				t = System.Text.RegularExpressions.Regex.Replace(t, "^(\s*FROM\s*)", "$1%NOTOPOPT ", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
			End If

			v.Append(t)

			stm = v.ToString
		End If
		Return stm
	End Function

	''' <summary>
	''' Converts + string concatenation into ||, but only at a + whose nearest non-space neighbour
	''' is a quote. Expressions without quotes, and those using concat or round, come back
	''' unchanged. A trailing "AS alias" is cut off first and reattached at the end.
	''' </summary>
	Private Function ValidateExpressionCache(ByVal sql As String) As String
		If sql.IndexOf("'") < 0 Then
			Return sql
		End If

		Dim sqlIn As String = sql
		Dim i1 As Int32 = 0
		Dim buf As String = ReplaceQuotesByBrackets(sql)
		If IndexOfWordNotInQuotes(sql, "concat", buf) >= 0 Then Return sqlIn
		If IndexOfWordNotInQuotes(sql, "round", buf) >= 0 Then Return sqlIn
		Dim i2 As Int32 = IndexOfWordNotInBrackets(sql, "AS", buf)
		Dim asPart As String = ""
		If i2 >= 0 Then
			asPart = " " & sql.Substring(i2)
			sql = sql.Substring(0, i2)
			buf = buf.Substring(0, i2)
		End If
		Dim sql2 As String = sql.Trim((vbCrLf & vbTab & " ").ToCharArray)
		' A fully parenthesised expression is processed from the inside and then wrapped again.
		If sql2.StartsWith("(") AndAlso sql2.EndsWith(")") Then
			Return "(" & ValidateExpressionCache(sql2.Substring(1, sql2.Length - 2)) & ")" & asPart
		End If
		buf = ReplaceQuotes(sql)
		' In a CASE expression, each result between THEN (or ELSE) and the next WHEN, ELSE or END
		' is rewritten recursively. After END the search moves on to the next THEN. If no closing
		' word follows, the expression is returned unchanged.
		Dim iThen As Int32 = IndexOfWordNotInQuotes(sql, "THEN", buf)
		Dim lenWord As Int32 = 4
		Static substWords() As String = {"WHEN", "END", "ELSE"}
		If iThen > 0 Then
			Dim positions As New List(Of Int32)
			Dim lengths As New List(Of Int32)
			Dim replacements As New List(Of String)
			Do While iThen > 0
				Dim minix As Int32 = Int32.MaxValue
				Dim minlen As Int32 = 0
				For i As Int32 = 0 To substWords.GetUpperBound(0)
					Dim i4 As Int32 = IndexOfWordNotInQuotes(sql, substWords(i), buf, iThen + lenWord)
					If i4 > 0 Then
						If i4 < minix Then
							minix = i4
							minlen = substWords(i).Length
						End If
					End If
				Next
				If minlen > 0 Then
					Dim sub1 As String = Trim(sql.Substring(iThen + lenWord, minix - iThen - lenWord))
					Dim sub2 As String = ValidateExpressionCache(sub1)
					If sub2 <> sub1 Then
						positions.Add(iThen + lenWord)
						lengths.Add(minix - iThen - lenWord)
						replacements.Add(sub2)
					End If
					If minlen = 3 Then
						iThen = IndexOfWordNotInQuotes(sql, "THEN", buf, minix + minlen)
					Else
						iThen = minix
						lenWord = minlen
					End If
				Else
					Return sqlIn
				End If
			Loop
			' Replacements are applied from last to first, so the positions recorded earlier in
			' the string are still valid.
			For i As Int32 = replacements.Count - 1 To 0 Step -1
				sql = Trim(sql.Substring(0, positions(i))) & " " & replacements(i) & " " & sql.Substring(positions(i) + lengths(i))
			Next
		End If

		buf = ""
		' For example, "a + 1 + 'x'" becomes "a + 1 || 'x'": the first + is not next to a quote,
		' so it stays as numeric addition.
		i2 = IndexOfCharNotInBracketsNearQuote(sql, "+", i1, buf)
		If i2 < 0 Then Return Trim(sql) & asPart
		Dim newsql As String = Trim(sql.Substring(0, i2))
		While i2 >= 0
			If i1 > 0 Then
				Dim arg As String = sql.Substring(i1, i2 - i1)
				newsql = newsql & " || " & Trim(arg)
			End If
			i1 = i2 + 1
			i2 = IndexOfCharNotInBracketsNearQuote(sql, "+", i1, buf)
		End While
		If i1 > 0 Then
			Dim arg As String = sql.Substring(i1)
			newsql = newsql & " || " & Trim(arg)
		End If
		sql = newsql
		newsql = sql & asPart

		Return newsql
	End Function

	''' <summary>
	''' Marks string literals as parenthesised groups: each quote becomes "(" or ")" in turn, and
	''' parentheses inside literals become square brackets. "a='x(y)'" becomes "a=(x[y])". The
	''' length is kept, so indexes in the result match the original string.
	''' </summary>
	Public Shared Function ReplaceQuotesByBrackets(ByVal sql As String) As String
		Dim i1 As Int32 = sql.IndexOf("'")
		If i1 < 0 Then Return sql
		Dim t As New Text.StringBuilder(sql.Length)
		Dim i2 As Int32 = 0
		Dim quote As Boolean = False
		While i1 >= 0
			Dim tt As String = sql.Substring(i2, i1 - i2)
			If quote Then
				tt = Replace(Replace(tt, "(", "["), ")", "]")
			End If
			t.Append(tt)
			If quote Then
				t.Append(")")
			Else
				t.Append("(")
			End If
			quote = Not quote
			i2 = i1 + 1
			i1 = sql.IndexOf("'", i2)
		End While
		t.Append(sql.Substring(i2))
		Return t.ToString
	End Function

	''' <summary>
	''' Blanks literal contents to spaces, turns the quotes into "[" and "]", and replaces square
	''' brackets outside literals with spaces. "a='xy' [b]" becomes "a=[  ]  b ". The length is
	''' kept, so word searches on the result map back to the original string.
	''' </summary>
	Public Shared Function ReplaceQuotes(ByVal sql As String) As String
		Dim i1 As Int32 = sql.IndexOf("'")
		If i1 < 0 Then Return sql
		Dim t As New Text.StringBuilder(sql.Length)
		Dim i2 As Int32 = 0
		Dim quote As Boolean = False
		While i1 >= 0
			Dim tt As String = sql.Substring(i2, i1 - i2)
			If quote Then
				If tt.Length > 0 Then
					tt = " ".PadRight(tt.Length)
				End If
			Else
				tt = Replace(Replace(tt, "[", " "), "]", " ")
			End If
			t.Append(tt)
			If quote Then
				t.Append("]")
			Else
				t.Append("[")
			End If
			quote = Not quote
			i2 = i1 + 1
			i1 = sql.IndexOf("'", i2)
		End While
		t.Append(Replace(Replace(sql.Substring(i2), "[", " "), "]", " "))
		Return t.ToString
	End Function

	''' <summary>
	''' Returns the first case-insensitive index of find at or after ix that lies outside
	''' parentheses, or -1. Literals count as parenthesised because the bracket buffer is used. A
	''' cached buf is reused whenever its length matches sql, so callers must pass a buffer built
	''' from the same text. A match at index 0 is returned without the bracket check.
	''' </summary>
	Public Shared Function IndexOfCharNotInBrackets(ByVal sql As String, ByVal find As String, Optional ByVal ix As Int32 = 0, Optional ByRef buf As String = Nothing) As Int32
		If buf = "" OrElse buf.Length <> sql.Length Then
			buf = DBScript.ReplaceQuotesByBrackets(sql)
		End If
		Dim s As String = LCase(buf)
		find = LCase(find)
		ix = s.IndexOf(find, ix)
		Dim jx As Int32 = s.IndexOf("("c)
		Do While ix > 0 AndAlso (jx >= 0 AndAlso jx < ix)
			jx = FindClosingBracket(s, jx + 1)
			If jx < 0 Then Return -1
			If jx >= ix Then
				ix = s.IndexOf(find, jx)
				jx = s.IndexOf("("c, jx)
			Else
				jx = s.IndexOf("("c, jx)
				If jx > ix Then
					Exit Do
				End If
			End If
			If jx < 0 Then
				Exit Do
			End If
		Loop
		Return ix
	End Function

	''' <summary>
	''' Accepts a match only if the nearest non-whitespace character before or after it is a quote.
	''' Other matches are skipped and the search resumes after them.
	''' </summary>
	Public Shared Function IndexOfCharNotInBracketsNearQuote(ByVal sql As String, ByVal find As String, Optional ByVal ix As Int32 = 0, Optional ByRef buf As String = Nothing) As Int32
		ix = IndexOfCharNotInBrackets(sql, find, ix, buf)
		While ix >= 0
			Dim jx As Int32 = ix - 1
			While jx >= 0 AndAlso Char.IsWhiteSpace(sql, jx)
				jx -= 1
			End While
			If jx >= 0 AndAlso sql(jx) = "'"c Then Return ix

			jx = ix + 1
			While jx <= sql.Length - 1 AndAlso Char.IsWhiteSpace(sql, jx)
				jx += 1
			End While
			If jx < sql.Length AndAlso sql(jx) = "'"c Then Return ix

			ix = IndexOfCharNotInBrackets(sql, find, jx, buf)
		End While
		Return ix
	End Function

	''' <summary>
	''' Case-sensitive search over the quote-blanked buffer, so matches inside literals are ignored.
	''' </summary>
	Public Shared Function IndexOfCharNotInQuotes(ByVal sql As String, ByVal find As String, Optional ByVal ix As Int32 = 0, Optional ByRef buf As String = Nothing) As Int32
		If buf = "" OrElse buf.Length <> sql.Length Then
			buf = DBScript.ReplaceQuotes(sql)
		End If
		ix = buf.IndexOf(find, ix)
		Return ix
	End Function

	''' <summary>
	''' Whole-word, case-insensitive search outside parentheses and literals, starting at ixStart.
	''' The same buffer-reuse rule as IndexOfCharNotInBrackets applies.
	''' </summary>
	Public Shared Function IndexOfWordNotInBrackets(ByVal sql As String, ByVal find As String, Optional ByRef buf As String = Nothing, Optional ByVal ixStart As Int32 = 0) As Int32
		If buf = "" OrElse buf.Length <> sql.Length Then
			buf = DBScript.ReplaceQuotesByBrackets(sql)
		End If
		Dim s As String = LCase(buf)
		find = LCase(find)
		Dim ix As Int32 = IndexOfWord(s, find, ixStart)
		Dim jx As Int32 = s.IndexOf("("c)
		While ix > 0 AndAlso (jx >= 0 AndAlso jx < ix)
			jx = DBScript.FindClosingBracket(s, jx + 1)
			If jx < 0 Then Return -1

			If jx >= ix Then
				ix = DBScript.IndexOfWord(s, find, jx)
				jx = s.IndexOf("("c, jx)
			Else
				jx = s.IndexOf("("c, jx)
				If jx > ix Then
					Exit While
				End If
			End If
			If jx < 0 Then
				Exit While
			End If
		End While
		Return ix
	End Function

	Public Shared Function IndexOfWordNotInQuotes(ByVal sql As String, ByVal find As String, Optional ByRef buf As String = Nothing, Optional ByVal ixStart As Int32 = 0) As Int32
		If buf = "" OrElse buf.Length <> sql.Length Then
			buf = DBScript.ReplaceQuotes(sql)
		End If
		Dim s As String = LCase(buf)
		find = LCase(find)
		' Whole-word search with literal contents blanked out; parentheses are not skipped.
		Return IndexOfWord(s, find, ixStart)
	End Function

	''' <summary>
	''' Returns the first occurrence of find at or after ix that has a separator or a string edge on
	''' both sides, else -1. For example, "from" in "x_from from" matches at 7, because the "_"
	''' before the first occurrence is not a separator.
	''' </summary>
	Public Shared Function IndexOfWord(ByVal text As String, ByVal find As String, Optional ByVal ix As Int32 = 0) As Int32
		ix = text.IndexOf(find, ix)
		Dim l As Int32 = find.Length
		Dim le As Int32 = text.Length
		While ix >= 0
			If (ix <= 0 OrElse DBScript.IsWordSeparator(text, ix - 1)) AndAlso _
			   (ix + l >= le OrElse DBScript.IsWordSeparator(text, ix + l)) Then
				Exit While
			End If
			ix = text.IndexOf(find, ix + l)
		End While
		Return ix
	End Function

	''' <summary>
	''' Underscore counts as part of a word. Whitespace, control and punctuation characters separate
	''' words, while math symbols such as "=", "+", "&lt;" and "&gt;" do not, because
	''' Char.IsPunctuation excludes them.
	''' </summary>
	Public Shared Function IsWordSeparator(ByVal text As String, ByVal ix As Int32) As Boolean
		Dim c As Char = text(ix)
		If c = "_"c Then Return False
		Return Char.IsWhiteSpace(c) OrElse _
			Char.IsControl(c) OrElse _
			Char.IsPunctuation(c)
	End Function

	''' <summary>
	''' ixFirstInner is the index just after an opening "(". Returns the index of the matching ")",
	''' or -1 if the brackets never balance. For example, "f(a(b))" with ixFirstInner 2 returns 6.
	''' </summary>
	Public Shared Function FindClosingBracket(ByVal stm As String, ByVal ixFirstInner As Int32) As Int32
		Dim bOpen As Int32 = 1

		Dim charsToFind() As Char = "()".ToCharArray
		Dim ixSearch As Int32 = ixFirstInner
		While bOpen > 0
			Dim ixFound As Int32 = stm.IndexOfAny(charsToFind, ixSearch)

			If ixFound < 0 Then
				Return -1
			ElseIf stm.Chars(ixFound) = "("c Then
				bOpen += 1
			Else
				bOpen -= 1
			End If
			ixSearch = ixFound + 1
		End While
		Return ixSearch - 1
	End Function

	''' <summary>
	''' Matches (, [ and { with their own closers and skips quoted literals, treating '' as an
	''' escaped quote. For an opener at index i in "([{''}])", the expected closer is charsToFind(7
	''' - i). A closer of the wrong kind returns -1, except at the outermost level, where any closer
	''' ends the search.
	''' </summary>
	Public Shared Function FindClosingBracketEx(ByVal stm As String, ByVal ixFirstInner As Int32) As Int32
		Dim bOpen As Int32 = 1

		Dim specialChars As String = "([{''}])"
		Dim charsToFind() As Char = specialChars.ToCharArray
		Dim ixSearch As Int32 = ixFirstInner
		Dim brackets(64) As Char
		While bOpen > 0
			Dim ixFound As Int32 = stm.IndexOfAny(charsToFind, ixSearch)

			If ixFound < 0 Then
				Return -1
			Else
				Dim c As Char = stm.Chars(ixFound)
				If c = "'" Then
					ixSearch = stm.IndexOf("'"c, ixFound + 1)
					While ixSearch >= 0 AndAlso ixSearch + 1 < stm.Length AndAlso stm.Chars(ixSearch + 1) = "'"c
						ixSearch = stm.IndexOf("'"c, ixSearch + 2)
					End While
					If ixSearch < 0 Then Return -1
					ixSearch += 1
				Else
					Dim i As Int32 = specialChars.IndexOf(c)
					If i < specialChars.Length \ 2 Then
						Dim t As Char = charsToFind(charsToFind.GetUpperBound(0) - i)
						brackets(bOpen) = t
						bOpen += 1
					ElseIf bOpen = 1 OrElse brackets(bOpen - 1) = c Then
						bOpen -= 1
					Else
						Return -1
					End If
					ixSearch = ixFound + 1
				End If
			End If
		End While
		Return ixSearch - 1
	End Function

	''' <summary>
	''' Runs one request: an Int32 statement count followed by the statements. HandleRequest can be
	''' called repeatedly, including recursively from ReadFromDB, and shares all variables,
	''' transaction and condition state. Every failure is logged and rethrown as a PelriVexException
	''' carrying the current mark.
	''' </summary>
	Public Sub HandleRequest(ByVal msgIn As BinaryReader, ByVal msgOut As BinaryWriter)
		Dim inPos As Int64 = msgIn.BaseStream.Position
		Dim outPos As Int64 = 0
		Try
			outPos = msgOut.BaseStream.Position
		Catch ex As Exception
		End Try

		Dim tries As Int32 = 1
		If tries > 1 Then
			If msgIn.BaseStream.Position <> inPos Then
				msgIn.BaseStream.Seek(inPos, SeekOrigin.Begin)
			End If
			Try
				If msgOut.BaseStream.Position <> outPos Then
					msgOut.BaseStream.Seek(0, SeekOrigin.Begin)
					msgOut.BaseStream.SetLength(outPos)
				End If
			Catch
			End Try
		End If

		Dim currentCmd As String = ""

		Try
			Dim logLine As String = ""

			Dim nstms As Int32 = msgIn.ReadInt32
			While nstms > 0
				Dim arg0 As String = msgIn.ReadString
				' STR and XSTR statements carry a command, arg1 and arg2. XSTR adds an Int16 count
				' of typed arguments with type codes 0 to 7: null, string, length-prefixed bytes,
				' DateTime ticks, Guid, Double, Decimal, Single. All fields are read even in
				' inactive blocks, so the stream stays aligned.
				If arg0 = "STR" OrElse arg0 = "XSTR" Then
					Dim extended As Boolean = (arg0 = "XSTR")

					arg0 = msgIn.ReadString

					Dim arg1 As String = msgIn.ReadString
					Dim arg2 As String = msgIn.ReadString

					args = Nothing
					If extended Then
						Dim argCount As Int32 = msgIn.ReadInt16
						ReDim args(argCount - 1)
						For j As Int32 = 0 To argCount - 1
							Dim argType As Byte = msgIn.ReadByte
							Select Case argType
								Case 0
									args(j) = Nothing
								Case 1
									args(j) = msgIn.ReadString
								Case 2
									Dim strLen As Int32 = msgIn.ReadInt32
									args(j) = msgIn.ReadBytes(strLen)
								Case 3
									Dim ticks As Int64 = msgIn.ReadInt64
									args(j) = New DateTime(ticks)
								Case 4
									args(j) = New Guid(msgIn.ReadBytes(16))
								Case 5
									args(j) = msgIn.ReadDouble
								Case 6
									args(j) = msgIn.ReadDecimal
								Case 7
									args(j) = msgIn.ReadSingle
							End Select
						Next
					End If

					logLine = "cond=" & conditionTrue & " " & arg0 & "; " & arg1 & "; " & arg2
					handler.log(logLine)

					currentCmd = arg0 & " arg1=" & arg1 & " arg2=" & arg2

					' ExecDBS runs stored scripts whose guid is arg1, with options in arg2, but
					' only in an active block.
					If arg0 = "ExecDBS" Then
						If conditionTrue Then
							ReadFromDB(arg1, arg2, msgOut)
						End If
					Else
						If conditionTrue Then
							If arg0 = "BEGIN" Then
								ScriptCmd_Begin(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects)
							ElseIf arg0 = "COMMIT" Then
								ScriptCmd_Commit(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects)
							ElseIf arg0 = "COMMITALL" Then
								ScriptCmd_CommitAll(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects)
							ElseIf arg0 = "CMDTOUT" Then
								ScriptCmd_CmdTout(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects)
							ElseIf arg0 = "SQL" Then
								ScriptCmd_Sql(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects)
							ElseIf arg0 = "SELECT" Then
								ScriptCmd_Select(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects, True)
							ElseIf arg0 = "SELECTNORES" Then
								ScriptCmd_Select(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects, False)
							ElseIf arg0 = "SQLIGN" Then
								ScriptCmd_SqlIgn(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects)
							ElseIf arg0 = "SELECTIGN" Then
								ScriptCmd_SelectIgn(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects, True)
							ElseIf arg0 = "SELECTIGNNORES" Then
								ScriptCmd_SelectIgn(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects, False)
							ElseIf arg0 = "UPLOADRESULTSET" Then
								ScriptCmd_UploadResultSet(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects)
							ElseIf arg0 = "FIRSTOF" Then
								ScriptCmd_FirstOf(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects)
							ElseIf arg0 = "SELECTSG" Then
								ScriptCmd_SelectSG(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects)
							ElseIf arg0 = "RESTRICT" Then
								' RESTRICT sets the restriction used by the following SQL, SQLIGN,
								' CMDTOUT and PROC statements until it is changed or SELECTSG
								' resets it.
								currentRestriction = CByte(arg1)
							ElseIf arg0 = "CHECK" Then
								ScriptCmd_Check(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects)
							ElseIf arg0 = "IF" Then
								' Before evaluating, the outer state is saved and whether the
								' enclosing block is inactive is recorded. conditionWasTrue then
								' records whether this branch was taken.
								m_conditionStack.Push(conditionTrue)
								m_conditionStack.Push(conditionWasTrue)
								m_conditionStack.Push(conditionOuterIsFalse)
								conditionOuterIsFalse = Not conditionTrue
								conditionWasTrue = False
								ScriptCmd_If(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects)
								conditionWasTrue = conditionTrue
							ElseIf arg0 = "ELSE" Then
								If Not conditionOuterIsFalse Then
									ScriptCmd_Else(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects)
								End If
							ElseIf arg0 = "ELSEIF" Then
								' Reaching ELSEIF while a branch is running ends that branch.
								' Because conditionWasTrue is already true, later ELSEIF and ELSE
								' statements in this IF stay inactive.
								conditionTrue = False
							ElseIf arg0 = "M" Then
								currentMark = arg1
							ElseIf arg0 = "ISOLATION" Then
								ScriptCmd_Isolation(arg1)
							End If
						Else
							' An IF inside an inactive block is not evaluated. It saves state and
							' marks the outer block as inactive, so all its branches stay off
							' until the matching ENDIF.
							If arg0 = "IF" Then
								m_conditionStack.Push(conditionTrue)
								m_conditionStack.Push(conditionWasTrue)
								m_conditionStack.Push(conditionOuterIsFalse)
								conditionOuterIsFalse = Not conditionTrue
								conditionTrue = False
								conditionWasTrue = False
							End If

							If Not conditionOuterIsFalse Then
								If arg0 = "ELSEIF" Then
									If Not conditionWasTrue Then
										ScriptCmd_ElseIf(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects)
										conditionWasTrue = conditionTrue
									End If
								ElseIf arg0 = "ELSE" Then
									ScriptCmd_Else(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects)
								End If
							End If
						End If

						' ENDIF is processed whether or not the block is active, so nesting stays
						' balanced.
						If arg0 = "ENDIF" Then
							ScriptCmd_EndIf(arg0, arg1, arg2, msgOut, currentCmd, delayedStms, delayedSelects)

							conditionOuterIsFalse = m_conditionStack.Pop()
							conditionWasTrue = m_conditionStack.Pop()
							conditionTrue = m_conditionStack.Pop()
						End If
					End If
				ElseIf arg0 = "PROC" Then
					' PROC has its own layout and reads it even when the block is inactive.
					ScriptCmd_Proc(arg0, msgIn, msgOut, currentCmd, delayedStms, delayedSelects)
				End If

				nstms -= 1
			End While

		Catch ex As Exception
			' A PelriVexException, such as one from CHECK, is rethrown unchanged. Anything else is
			' wrapped with the failing command text and the current mark.
			ServerLog("[" & currentCmd & "] throws " & ex.Message, ServerLogType.DBError)
			If TypeOf (ex) Is PelriVexException Then
				Throw
			End If
			Throw New PelriVexException("Error while executing DBScript:" & vbCrLf & " [" & currentCmd & "] throws " & ex.Message, ex, currentMark)
		End Try
	End Sub

	Private Class NullStream
		Inherits Stream

		Sub New()

		End Sub

		Public Overrides ReadOnly Property CanRead() As Boolean
			Get
				Return False
			End Get
		End Property

		Public Overrides ReadOnly Property CanSeek() As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property CanWrite() As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides Sub Flush()

		End Sub

		Public Overrides ReadOnly Property Length() As Long
			Get
				Return 0
			End Get
		End Property

		Public Overrides Property Position() As Long
			Get
				Return 0
			End Get
			Set(ByVal Value As Long)

			End Set
		End Property

		Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
			Return 0
		End Function

		Public Overrides Function Seek(ByVal offset As Long, ByVal origin As System.IO.SeekOrigin) As Long
			Return 0
		End Function

		Public Overrides Sub SetLength(ByVal value As Long)

		End Sub

		Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)

		End Sub
	End Class

	Private Function GetCurrentTransactionLevel() As Int32
		Dim rv As Int32 = 0
		Dim rdr As IDataReader = currentStorageGroup.GetDataReader("SELECT @@TRANCOUNT")
		If rdr.Read() Then
			rv = CInt(rdr.GetValue(0))
		End If
		currentStorageGroup.CloseDataReader()
		Return rv
	End Function

	''' <summary>
	''' Stores the reader's rows as variable name and writes them as a table: Int32 rows, Int32
	''' fields, then each field name and type byte, then values column by column, then a 0 byte.
	''' topN limits the rows read; FirstOf passes 1. This variable records its column count under
	''' "fieldcount".
	''' </summary>
	Private Sub GetTable(ByVal r As IDataReader, ByVal name As String, ByVal bw As BinaryWriter, Optional ByVal topN As Int32 = -1)
		Dim ht As Hashtable = New Hashtable
		Dim verbose As Boolean = handler.Application.Verbose

		variables.Remove(name.ToLower(Globalization.CultureInfo.InvariantCulture))

		Dim nFields As Int32 = r.FieldCount
		Dim lastField As Int32 = nFields - 1

		Dim types(lastField) As DataTypeEnum
		Dim fieldsraw(lastField) As String
		Dim fields(lastField) As String
		Dim ftypes(lastField) As String
		Dim dttypes(lastField) As String
		For i As Int32 = 0 To lastField
			fieldsraw(i) = r.GetName(i)
			fields(i) = fieldsraw(i).ToLower(Globalization.CultureInfo.InvariantCulture)

			types(i) = Database.DatabaseTypeToDataType(fieldsraw(i), r.GetFieldType(i), r.GetDataTypeName(i))

			If verbose Then
				ftypes(i) = r.GetFieldType(i).Name
				dttypes(i) = r.GetDataTypeName(i)
			End If

			ht("types:" & fields(i)) = types(i)
			ht("fields:" & i) = fieldsraw(i)
		Next
		ht("fieldcount") = nFields

		If verbose Then
			LogFields(fieldsraw)
			LogFields(types)
			LogFields(ftypes)
			LogFields(dttypes)
		End If

		Dim rowix As Int32 = 0
		Dim rowData As ArrayList = Nothing
		' rowData holds the rows one after another, nFields values per row, for the
		' column-by-column writing below.
		If r.Read() Then
			Dim objRow(lastField) As Object

			rowData = New ArrayList

			Dim ixs As String
			Do
				If rowix = 0 Then
					ixs = ""
				Else
					ixs = "." & CStr(rowix)
				End If


				' If GetValues fails with an empty message, values are read one field at a time,
				' and fields that still fail are skipped.
				Try
					r.GetValues(objRow)
				Catch ex As Exception When ex.Message = ""
					For i As Int32 = 0 To lastField
						Try
							objRow(i) = r.GetValue(i)
						Catch
						End Try
					Next
				End Try
				If verbose Then
					LogData(objRow, types)
				End If


				For i As Int32 = 0 To lastField
					ht(fields(i) & ixs) = objRow(i)
				Next

				rowData.AddRange(objRow)

				rowix += 1

				' Stops after topN rows; -1 means no limit.
				If topN >= 0 AndAlso rowix >= topN Then
					Exit Do
				End If
			Loop While r.Read()
		End If

		Dim logvat As String = ""

		If Not rowData Is Nothing AndAlso rowData.Count = 1 Then
			' When exactly one cell was read, its value is added to the log line.
			logvat = " Value=" & ServerRPC.MethodCall.ObjectToString(rowData.Item(0))
		End If

		ht("rows:count") = rowix
		handler.log("  -> results " & rowix & " rows" & logvat)


		bw.Write(rowix)
		bw.Write(nFields)

		For i As Int32 = 0 To lastField
			bw.Write(fieldsraw(i))
			bw.Write(CByte(types(i)))
		Next

		If rowix > 0 Then
			Dim nrows As Int32
			Dim loopFieldIx As Int32 = 0
			' Writes column by column. Column i starts at index i and steps by nFields; for
			' example, with 2 fields and 3 rows, column 0 reads indexes 0, 2 and 4.
			For i As Int32 = 0 To lastField
				loopFieldIx = i

				For nrows = 0 To rowix - 1
					Database.WriteTypeSpecific(types(i), rowData(loopFieldIx), bw)
					' Byte arrays over 10000 bytes are removed from rowData once written; the
					' variable still holds its own reference to the value.
					If types(i) = DataTypeEnum.tByteArray AndAlso _
					  rowData(loopFieldIx) IsNot DBNull.Value AndAlso _
					  rowData(loopFieldIx) IsNot Nothing AndAlso _
					  CType(rowData(loopFieldIx), Byte()).Length > 10000 Then
						rowData(loopFieldIx) = Nothing
					End If

					loopFieldIx += nFields
				Next
			Next
		End If

		bw.Write(CByte(0))

		variables.Add(name.ToLower(Globalization.CultureInfo.InvariantCulture), ht)
	End Sub

	''' <summary>
	''' Same as GetTable, but it only stores the variable without writing anything, and it records
	''' "fields:count" so that WriteTable and AddInlineJoin can use the result.
	''' </summary>
	Private Sub GetTableInternal(ByVal r As IDataReader, ByVal name As String)
		Dim ht As Hashtable = New Hashtable
		Dim verbose As Boolean = handler.Application.Verbose

		variables.Remove(name.ToLower(Globalization.CultureInfo.InvariantCulture))

		Dim nFields As Int32 = r.FieldCount
		Dim lastField As Int32 = nFields - 1

		Dim types(lastField) As DataTypeEnum
		Dim fieldsraw(lastField) As String
		Dim fields(lastField) As String
		Dim ftypes(lastField) As String
		Dim dttypes(lastField) As String
		For i As Int32 = 0 To lastField
			fieldsraw(i) = r.GetName(i)
			fields(i) = fieldsraw(i).ToLower(Globalization.CultureInfo.InvariantCulture)

			types(i) = Database.DatabaseTypeToDataType(fieldsraw(i), r.GetFieldType(i), r.GetDataTypeName(i))

			If verbose Then
				ftypes(i) = r.GetFieldType(i).Name
				dttypes(i) = r.GetDataTypeName(i)
			End If

			ht("types:" & fields(i)) = types(i)
			ht("fields:" & i) = fieldsraw(i)
		Next
		ht("fields:count") = nFields

		If verbose Then
			LogFields(fieldsraw)
			LogFields(types)
			LogFields(ftypes)
			LogFields(dttypes)
		End If

		Dim rowix As Int32 = 0
		If r.Read() Then
			Dim objRow(lastField) As Object

			Do
				Dim ixs As String
				If rowix = 0 Then
					ixs = ""
				Else
					ixs = "." & CStr(rowix)
				End If


				Try
					r.GetValues(objRow)
				Catch ex As Exception When ex.Message = ""
					For i As Int32 = 0 To lastField
						Try
							objRow(i) = r.GetValue(i)
						Catch
						End Try
					Next
				End Try
				If verbose Then
					LogData(objRow, types)
				End If


				For i As Int32 = 0 To lastField
					ht(fields(i) & ixs) = objRow(i)
				Next

				rowix += 1
			Loop While r.Read()
		End If

		ht("rows:count") = rowix

		variables.Add(name.ToLower(Globalization.CultureInfo.InvariantCulture), ht)
	End Sub


	''' <summary>
	''' Fills column targetfield of result set name from a subselect. idfield values from the rows
	''' replace "Parent.IDS" in selectSQL, and each returned row (id, value) appends value,
	''' separated by ", ", to the target cell of every row with that id. If the target column is
	''' missing, it is added as a string column only when ForceAdd is set; otherwise nothing
	''' changes.
	''' </summary>
	Private Sub AddInlineJoin(ByVal name As String, ByVal targetfield As String, ByVal idfield As String, ByVal selectSQL As String, Optional ByVal ForceAdd As Boolean = False)
		Dim ht As Hashtable = variables(name.ToLower(Globalization.CultureInfo.InvariantCulture))

		Dim nFields As Int32 = ht("fields:count")
		Dim lastField As Int32 = nFields - 1

		' Arrays get one extra slot so a forced column can be appended after the existing ones.
		Dim types(nFields) As DataTypeEnum
		Dim fieldsraw(nFields) As String
		Dim fields(nFields) As String
		Dim targetlower As String = targetfield.ToLower(Globalization.CultureInfo.InvariantCulture)
		Dim mapped As Boolean = False
		For i As Int32 = 0 To lastField
			fieldsraw(i) = ht("fields:" & i)
			fields(i) = fieldsraw(i).ToLower(Globalization.CultureInfo.InvariantCulture)
			types(i) = CByte(ht("types:" & fields(i)))
			If fields(i) = targetlower Then
				mapped = True
			End If
		Next

		If Not mapped Then
			If Not ForceAdd Then
				Exit Sub
			End If

			fieldsraw(nFields) = targetfield
			fields(nFields) = targetlower
			types(nFields) = DataTypeEnum.tString

			ht("fields:count") = nFields + 1
			ht("fields:" & nFields) = targetfield
			ht("types:" & targetlower) = DataTypeEnum.tString
		End If

		Dim nValues As Int32 = ht("rows:count")

		Dim allValues As New Dictionary(Of String, List(Of String))

		idfield = LCase(idfield)

		' Rows are processed in batches of 2000, so each subselect receives at most 2000 ids.
		For ix2 As Integer = 0 To nValues - 1 Step 2000
			allValues.Clear()

			Dim values As New List(Of String)

			For i As Int32 = ix2 To Math.Min(nValues, ix2 + 2000) - 1
				Dim ixs As String
				If i = 0 Then
					ixs = ""
				Else
					ixs = "." & CStr(i)
				End If

				' Null and DBNull ids are left out of the list. The same id can appear in several
				' rows, and then all of those target cells receive the value.
				Dim value As Object = ht(idfield & ixs)
				If Not value Is Nothing AndAlso Not value Is DBNull.Value Then
					Dim s As String = Convert.ToString(value)
					values.Add(s)
					If Not allValues.ContainsKey(s) Then
						allValues.Add(s, New List(Of String))
					End If
					allValues(s).Add(targetlower & ixs)
				End If
			Next

			If values.Any Then
				Dim rdr As System.Data.IDataReader

				' For example, ids 5, 7 and 5 turn "... WHERE Id IN (Parent.IDS)" into "... WHERE
				' Id IN (5, 7, 5)".
				Dim sql As String = Replace(selectSQL, "Parent.IDS", String.Join(", ", values), 1, -1, CompareMethod.Text)
				Try
					rdr = currentStorageGroup.GetDataReader(sql)

					While rdr.Read()
						If Not rdr.IsDBNull(0) AndAlso Not rdr.IsDBNull(1) Then
							' The returned id is looked up by its CStr text, so it must match
							' Convert.ToString of a parent id. A missing key throws, and the error
							' is logged and rethrown as a subquery error.
							For Each subtargetlower As String In allValues.Item(CStr(rdr.GetValue(0)))
								If Not String.IsNullOrEmpty(subtargetlower) Then
									Dim s As String = CStr(ht(subtargetlower))
									If s <> "" Then
										s &= ", "
									End If
									s &= CStr(rdr.GetValue(1))
									ht(subtargetlower) = s
								End If
							Next
						End If
					End While
				Catch ex As Exception
					' Any failure here, from the query or the id lookup, is logged with the SQL
					' and rethrown as a PelriVexException carrying the current mark.
					ServerLog("Error in SQL: " & sql & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, ServerLogType.DBError)
					Throw New PelriVexException("SQL Error in Subquery: " & sql, ex, currentMark)
				Finally
					currentStorageGroup.CloseDataReader()
				End Try
			End If
		Next
	End Sub


	''' <summary>
	''' Serializes a stored variable in the same layout as GetTable, reading its field list, types
	''' and cells from the Hashtable. The variable needs "fields:count", which UploadResultSet and
	''' GetTableInternal store.
	''' </summary>
	Private Sub WriteTable(ByVal name As String, ByVal bw As BinaryWriter)
		Dim ht As Hashtable = variables(name.ToLower(Globalization.CultureInfo.InvariantCulture))

		Dim nFields As Int32 = ht("fields:count")
		Dim lastField As Int32 = nFields - 1

		Dim types(lastField) As DataTypeEnum
		Dim fieldsraw(lastField) As String
		Dim fields(lastField) As String
		For i As Int32 = 0 To lastField
			fieldsraw(i) = ht("fields:" & i)
			fields(i) = fieldsraw(i).ToLower(Globalization.CultureInfo.InvariantCulture)
			types(i) = CByte(ht("types:" & fields(i)))
		Next

		Dim rowix As Int32 = ht("rows:count")
		Dim logvat As String = ""

		' Only a one-row, one-column result adds its value to the log line.
		If rowix = 1 AndAlso nFields = 1 Then
			logvat = " Value=" & ServerRPC.MethodCall.ObjectToString(ht.Item(fields(0)))
		End If

		handler.log("  -> results " & rowix & " rows" & logvat)


		bw.Write(rowix)
		bw.Write(nFields)

		For i As Int32 = 0 To lastField
			bw.Write(fieldsraw(i))
			bw.Write(CByte(types(i)))
		Next

		If rowix > 0 Then
			Dim nrows As Int32
			Dim ixs As String

			For i As Int32 = 0 To lastField
				For nrows = 0 To rowix - 1
					If nrows = 0 Then
						ixs = ""
					Else
						ixs = "." & CStr(nrows)
					End If

					Database.WriteTypeSpecific(types(i), ht(fields(i) & ixs), bw)
				Next
			Next
		End If

		bw.Write(CByte(0))
	End Sub

	''' <summary>
	''' Logs one line of values, each cut or padded to 32 characters and separated by " | ". Errors
	''' are logged and not rethrown.
	''' </summary>
	Private Sub LogFields(ByVal v() As Object)
		Try
			Dim s As New System.Text.StringBuilder
			For i As Int32 = 0 To v.GetUpperBound(0)
				If i > 0 Then s.Append(" | ")
				s.Append(Left(v(i).ToString, 32).PadRight(32))
			Next
			handler.log(s.ToString)
		Catch ex As Exception
			handler.logError(ex.Message & vbCrLf & ex.StackTrace)
		End Try
	End Sub

	Private Sub LogFields(ByVal v() As DataTypeEnum)
		Try
			Dim s As New System.Text.StringBuilder
			For i As Int32 = 0 To v.GetUpperBound(0)
				If i > 0 Then s.Append(" | ")
				s.Append(Left(v(i).ToString, 32).PadRight(32))
			Next
			handler.log(s.ToString)
		Catch ex As Exception
			handler.logError(ex.Message & vbCrLf & ex.StackTrace)
		End Try
	End Sub

	''' <summary>
	''' Logs one row in the same fixed-width format, showing each value as its SQL literal for that
	''' column type.
	''' </summary>
	Private Sub LogData(ByVal v() As Object, ByVal dttype() As DataTypeEnum)
		Try
			Dim s As New System.Text.StringBuilder
			For i As Int32 = 0 To v.GetUpperBound(0)
				If i > 0 Then s.Append(" | ")
				s.Append(Left(Database.ToSQLString(v(i), dttype(i)), 32).PadRight(32))
			Next
			handler.log(s.ToString)
		Catch ex As Exception
			handler.logError(ex.Message & vbCrLf & ex.StackTrace)
		End Try
	End Sub

	Private Sub GetFirstRow(ByVal r As IDataReader, ByVal name As String, ByVal bw As BinaryWriter)
		Me.GetTable(r, name, bw, 1)
	End Sub

	''' <summary>
	''' Defines name as a result set with zero rows and no fields, which the row-count checks in IF,
	''' CHECK and ForEach treat as empty.
	''' </summary>
	Private Sub DeclareEmptyTable(ByVal name As String)
		variables.Remove(name.ToLower(Globalization.CultureInfo.InvariantCulture))

		Dim ht As New Hashtable
		ht("rows:count") = 0
		variables(name.ToLower(Globalization.CultureInfo.InvariantCulture)) = ht
	End Sub

	''' <summary>
	''' Writes a one-row, one-column string table in the GetTable layout, used to report errors
	''' in-band under a "&lt;name&gt;:Exc" name.
	''' </summary>
	Private Sub WriteStringAsTable(ByVal field As String, ByVal value As String, ByVal bw As BinaryWriter)
		bw.Write(1)
		bw.Write(1)
		bw.Write(field)
		bw.Write(CByte(DataTypeEnum.tString))
		Database.WriteTypeSpecific(DataTypeEnum.tString, value, bw)
		bw.Write(CByte(0))
	End Sub

	''' <summary>
	''' Replaces "[{ResultSet.var.field}]" with the SQL literal of row 0 of that field.
	''' "var.field.n" reads row n, and a trailing ".sql" inserts the plain string instead of a
	''' literal (nothing for DBNull or a missing row). A numeric field is mapped through
	''' "fields:&lt;i&gt;". An unknown variable is logged and throws BW2Exception, while an unknown
	''' field or a reference with fewer than two parts is left in place.
	''' </summary>
	Private Function SubstituteProperties(ByVal sqlStm As String) As String
		Dim ix As Int32 = 0
		Dim ixLast As Int32 = 0

		Dim b As New StringBuilder()
		Dim forStr As String = "[{ResultSet."
		Do While ix >= 0
			ix = sqlStm.IndexOf(forStr, ixLast)
			If ix >= 0 Then
				b.Append(sqlStm.Substring(ixLast, ix - ixLast))

				Dim ix2 As Int32 = sqlStm.IndexOf("}]", ix + forStr.Length)
				If ix2 > ix Then
					Dim varName As String = sqlStm.Substring(ix + forStr.Length, ix2 - ix - forStr.Length)
					Dim p() As String = varName.ToLower(Globalization.CultureInfo.InvariantCulture).Split(".".ToCharArray)

					If p.Length >= 2 Then
						Dim ht As Hashtable = variables(p(0))
						If Not ht Is Nothing Then
							If IsNumeric(p(1)) Then
								p(1) = CStr(ht("fields:" & p(1)))
							End If

							Dim dtObject As Object = ht("types:" & p(1))
							If Not dtObject Is Nothing Then
								Dim dt As DataTypeEnum = CByte(dtObject)
								Dim f As String = p(1)
								Dim doToSql As Boolean = True

								If p.Length = 3 Then
									If p(2) = "sql" Then
										doToSql = False
									Else
										f = f & "." & p(2)
									End If
								ElseIf p.Length = 4 Then
									f = f & "." & p(2)
									If p(3) = "sql" Then
										doToSql = False
									End If
								End If

								If doToSql Then
									b.Append(Database.ToSQLString(ht(f), dt))
								Else
									If ht.ContainsKey(f) AndAlso ht(f) IsNot DBNull.Value Then
										b.Append(Database.GetString(ht(f), dt))
									End If
								End If

								' Skips the closing "}]" after a resolved value. In the unresolved
								' cases ixLast points at "}]", so the next append copies it and
								' the placeholder is kept intact.
								ix2 += 2
							Else
								b.Append(sqlStm.Substring(ix, ix2 - ix))
							End If
						Else
							Dim msg As String = "Could not resolve DBScript variable [{ResultSet." & varName & "}]"
							ServerLog(msg, ServerLogType.DBError)
							Throw New OblaTec.BW2Global.BW2Exception(msg)
						End If
					Else
						b.Append(sqlStm.Substring(ix, ix2 - ix))
					End If

					ixLast = ix2
				Else
					b.Append(sqlStm.Substring(ix))
					Exit Do
				End If
			Else
				b.Append(sqlStm.Substring(ixLast))
				Exit Do
			End If
		Loop
		Return b.ToString
	End Function

	''' <summary>
	''' Runs the stored scripts whose guid is scriptGuid in order of ascending ID, each through
	''' HandleRequest with this object's shared state, deleting each row after it has run. Options
	''' "1" discards their output, "" sends it to msgOut, and any other value deletes them without
	''' running them. On any failure, all remaining rows for the guid are deleted and the error is
	''' rethrown.
	''' </summary>
	Private Sub ReadFromDB(ByVal scriptGuid As String, ByVal options As String, ByVal msgOut As BinaryWriter)
		Dim sg As StorageGroup = handler.GetSystemStorageGroup(sess)
		' Single quotes are doubled so the guid can be embedded in the literal of the query below.
		Dim guidSql As String = Replace(scriptGuid, "'", "''")
		Try
			Do
				Dim rdr As IDataReader = sg.GetDataReader("SELECT TOP 1 DBScript_ID, DBScript_Data FROM tbw2DBScripts WHERE DBScript_ScriptGuid='" & guidSql & "' ORDER BY DBScript_ID ASC")
				Try
					If rdr.Read Then
						Dim id As Int64 = rdr.GetValue(0)
						Dim data() As Byte = CType(rdr.GetValue(1), Byte())
						' The reader is closed before the script runs, because the nested
						' HandleRequest can issue its own queries. The Finally closes it again.
						sg.CloseDataReader()

						Dim ms As New System.IO.MemoryStream(data, False)
						Dim msIn As New System.IO.BinaryReader(ms)

						If options = "1" Then
							Dim msOut As New System.IO.BinaryWriter(System.IO.Stream.Null)
							Me.HandleRequest(msIn, msOut)
							msOut.Close()
							msOut = Nothing
						ElseIf options = "" Then
							Me.HandleRequest(msIn, msgOut)
						End If

						msIn.Close()
						ms.Close()

						sg.Execute("DELETE FROM tbw2DBScripts WHERE DBScript_ID=" & id)
					Else
						Exit Do
					End If
				Finally
					sg.CloseDataReader()
				End Try
			Loop
		Catch
			Try
				sg.Execute("DELETE FROM tbw2DBScripts WHERE DBScript_ScriptGuid='" & guidSql & "'")
			Catch ex As Exception
			End Try
			Throw
		Finally
			sg.Close()
		End Try
	End Sub

End Class
