' Provides the shared machinery for BELLERO imports. Subclasses implement ImportData, convert raw
' text values into business properties through SetProperty, and queue their writes in a DBScript
' that CommitIntermediate runs in batches. Within a batch, new items are known only by a pending
' guid in m_IDS_map. After the commit, their resolved IDs move into m_ID_map, and MapToIDString
' can serve either kind. BELLEROIdentifierHelper looks up and creates "ADRGroup" identifiers
' through the same maps, so an identifier created earlier in a batch is reused before it is
' committed. Static helpers write files and drive a progress bar whose main and inner loops share
' one percentage range.
Imports System.Globalization
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.SharedClasses
Imports OblaTec.BW2Browser.SystemSolution
Imports System.IO

Namespace Interfaces.BELLERO

    ''' <summary>
    ''' Base for one import run. A subclass must assign m_LogText and call DisposeAndInitDBS before
    ''' using SetProperty, FindItemID or the commit methods, because the constructor creates
    ''' neither.
    ''' </summary>
    Public MustInherit Class ImportBase

        ''' <summary>
        ''' Receives the "SavedItems" count of the script executed by each CommitIntermediate, after
        ''' the next script has already been prepared.
        ''' </summary>
        Public Delegate Sub ReportIntermediateCommits(ByVal itemsCommited As Integer)

        Private m_ReportIntermediateCommitsDelegate As ReportIntermediateCommits

        Public Property ReportIntermediateCommitsDelegate As ReportIntermediateCommits
            Get
                Return m_ReportIntermediateCommitsDelegate
            End Get
            Set(ByVal value As ReportIntermediateCommits)
                m_ReportIntermediateCommitsDelegate = value
            End Set
        End Property

        Protected m_BItem As BusinessItem = Nothing
        Protected m_FindIDMatchExact As Boolean = False
        Public IgnoreWriteLogFile As Boolean = False
        Public ProgressBarItem As ProgressItem = Nothing
        Public AsThreadSafe As Boolean = False
        Protected m_LogText As Text.StringBuilder
        Protected m_LogAtRow As String = ""
        Protected m_IdentifierHelper As BELLEROIdentifierHelper = Nothing
        ''' <summary>
        ''' Keys have the form "category.extkey". m_ID_map holds IDs resolved by a finished commit.
        ''' m_IDS_map holds item guids created in the batch that has not been committed yet.
        ''' </summary>
        Private m_ID_map As New Hashtable
        Public m_IDS_map As New Hashtable
        Private m_BOID_map As New Hashtable

        Public MustOverride Sub ImportData()
        Protected MustOverride Function InterfaceName() As String
        Protected MustOverride Function LogFileName() As String

        ''' <summary>
        ''' m_BItem must be assigned first, because the Portal property passed to the helper reads
        ''' it.
        ''' </summary>
        Public Sub New(ByVal BItem As BusinessItem)
            m_BItem = BItem

            m_IdentifierHelper = New BELLEROIdentifierHelper(Me, Portal, Configuration.GetSystemLanguageCode(Configuration.DEFAULT_LANGUAGE_CODE))
            m_IdentifierHelper.DefaultCaption = "BELLEROImport"
            m_IdentifierHelper.DefaultCode = "BELLEROImport"
            m_IdentifierHelper.DefaultFillCode = True
            m_IdentifierHelper.DefaultSetCodeAsCaption = False
        End Sub

        Protected ReadOnly Property Portal() As OblaTec.BW2Browser.Portal
            Get
                Return m_BItem.Portal
            End Get
        End Property

        ''' <summary>
        ''' Hook run before every conversion. Setting Cancel to True leaves the property untouched.
        ''' </summary>
        Protected Overridable Sub OnSetProperty(ByVal Prop As BusinessProperty, ByVal Value As String, ByRef Cancel As Boolean)

        End Sub

        ''' <summary>
        ''' Converts one text value according to the property's data type. Any conversion error,
        ''' such as a date that does not match its format, is appended to m_LogText with m_LogAtRow
        ''' instead of being thrown, so one bad cell does not stop the import.
        ''' </summary>
        Protected Overridable Sub SetProperty(ByVal Prop As BusinessProperty, ByVal Value As String)
            Try
                Dim Cancel As Boolean = False

                Me.OnSetProperty(Prop, Value, Cancel)

                If Cancel Then Return

                Select Case Prop.DataType
                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                        'value de tipo numeric 0 = false  diferente de 0 = true
                        If IsNumeric(Value) Then
                            ' For example, "2" gives True and "0" gives False. A non-numeric value
                            ' is True only for "true" or "yes" in any letter case; every other
                            ' value, including Nothing, gives False.
                            Prop.ManagedValue = CInt(Value) <> 0
                        Else
                            If Value IsNot Nothing Then
                                If Value.ToLower(CultureInfo.InvariantCulture) = "true" _
                                OrElse Value.ToLower(CultureInfo.InvariantCulture) = "yes" Then
                                    Prop.ManagedValue = True
                                    Return
                                End If
                            End If
                            Prop.ManagedValue = False
                        End If
                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                        ' An empty value or "0" leaves the existing date unchanged rather than
                        ' clearing it.
                        If Value = "" OrElse Value = "0" Then
                            Return
                        End If
                        If IsNumeric(Value) Then
                            ' The date format is chosen by the first separator found: digits only
                            ' are taken as ticks, "-" means "yyyy-MM-dd HH:mm:ss", "/" means
                            ' "MM/dd/yyyy" and "." means "dd.MM.yyyy". A separator at position 0,
                            ' or no separator at all, sets nothing and logs nothing.
                            Prop.ManagedValue = New DateTime(CLng(Value))
                        ElseIf Value.IndexOf("-") > 0 Then
                            Prop.ManagedValue = DateTime.ParseExact(Value, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                        ElseIf Value.IndexOf("/") > 0 Then
                            Prop.ManagedValue = DateTime.ParseExact(Value, "MM/dd/yyyy", CultureInfo.InvariantCulture)
                        ElseIf Value.IndexOf(".") > 0 Then
                            Prop.ManagedValue = DateTime.ParseExact(Value, "dd.MM.yyyy", CultureInfo.InvariantCulture)
                        End If
                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tID
                        Prop.ManagedValue = Value
                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger
                        Prop.ManagedValue = Value
                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tString, BusinessProperty.BusinessPropertyDataTypeEnum.tString
                        Prop.ManagedValue = Value
                    Case Else
                        ' Unsupported types are logged with the column name and type filled into
                        ' the captioned message, and the property is left as it was.
                        Dim ExcelErrorDatatypeNotSupported As String = Prop.BusinessItem.GetCaptionByKey("ExcelErrorDatatypeNotSupported")
                        ExcelErrorDatatypeNotSupported = Replace(ExcelErrorDatatypeNotSupported, "[{ColumnName}]", Prop.Name, 1, -1, CompareMethod.Text)
                        ExcelErrorDatatypeNotSupported = Replace(ExcelErrorDatatypeNotSupported, "[{datatype}]", Prop.DataType.ToString, 1, -1, CompareMethod.Text)
                        m_LogText.Append(ExcelErrorDatatypeNotSupported).Append(" - At " & m_LogAtRow).Append(vbCrLf)

                End Select

            Catch ex As Exception
                m_LogText.Append(ex.Message).Append(" - At " & m_LogAtRow).Append(vbCrLf)
            End Try
        End Sub

#Region "Intermediate Commit"

        Protected m_dbs As DBScript
        Const EscapeQuotedStrings As Boolean = False

        ''' <summary>
        ''' For each item guid queued in the batch, gets the ID the executed script assigned and
        ''' stores it under the same key in m_ID_map. Keys that cannot be resolved are skipped
        ''' without logging.
        ''' </summary>
        Protected Overridable Sub OnCommitedIntermediate(ByVal rs As ResultSet)
            For Each de As DictionaryEntry In m_IDS_map
                Try
                    m_ID_map(de.Key) = m_dbs.GetResolvedID(rs, CStr(de.Value))
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>
        ''' The order matters. IDs and the saved count must be read from m_dbs before it is
        ''' disposed, and m_IDS_map must be cleared only after resolving, so that MapToIDString
        ''' finds the new items in m_ID_map from then on.
        ''' </summary>
        Protected Sub CommitIntermediate()
            Dim rs As ResultSet = m_dbs.Execute

            'Now the resolveid has since changed.
            OnCommitedIntermediate(rs)

            Dim ItemsCommited As Integer = m_dbs.IntegerItem("SavedItems")
            ' Resets the per-batch counter on the old script; the replacement script created just
            ' below starts without it.
            m_dbs.IntegerItem("BELLERO.IMPORT.COUNT") = 0
            m_IDS_map.Clear()

            DisposeAndInitDBS()

            If m_ReportIntermediateCommitsDelegate IsNot Nothing Then
                m_ReportIntermediateCommitsDelegate.Invoke(ItemsCommited)
            End If
        End Sub

        ''' <summary>
        ''' Starts a new batch: one transaction, committed when the script executes. It also copies
        ''' the import's current AsThreadSafe flag to the identifier helper, which is how a flag set
        ''' after construction reaches the helper.
        ''' </summary>
        Protected Sub DisposeAndInitDBS()
            'if disposing ,needs init again because commit the handle ID changes
            If m_dbs IsNot Nothing Then m_dbs.Dispose()
            m_dbs = Portal.CreateDBScript()

            m_IdentifierHelper.AsThreadSafe = Me.AsThreadSafe

            If Me.AsThreadSafe Then
                'never scans  module structure .it crashes when two Commit Intermediates happen at the same time
                m_dbs.AutomaticCacheUpdate = False
            End If

            m_dbs.AddBeginTransaction()
            m_dbs.AddCommitAllTransactionsOnExecute()
        End Sub


#End Region

        ''' <summary>
        ''' Splits a line on every ";" and turns doubled quotes into single ones. Quoted fields are
        ''' not treated specially, so `1;"a""b"` gives `1` and `"a"b"`, with the outer quotes kept,
        ''' and a ";" inside quotes still splits. The ReDim keeps the array at its original length.
        ''' </summary>
        Protected Function GetValues(ByVal line As String) As String()
            Dim s() As String = Split(line, ";")
            Dim i As Integer = 0
            For Each strValue As String In s
                Dim m As String = Replace(strValue, """""", """", 1, -1, CompareMethod.Text)
                s(i) = m
                i += 1
            Next
            ReDim Preserve s(i - 1)
            Return s
        End Function

        ''' <summary>
        ''' Records only the item guid, keyed as objname.extkey. An existing entry for the same key
        ''' is overwritten.
        ''' </summary>
        Public Sub AddMapping(ByVal objname As String, ByVal extkey As String, ByVal itemGuid As String, ByVal itemBOGuid As String)
            m_IDS_map(objname & "." & extkey) = itemGuid
        End Sub

        Protected Function MapToItemID(ByVal category As String, ByVal extkey As String) As Long
            ' An unknown key yields Nothing from the Hashtable, and CLng turns that into 0.
            Return CLng(m_ID_map(category & "." & extkey))
        End Function

        Protected Function MapToItemBOID(ByVal category As String, ByVal extkey As String) As Long
            Return CLng(m_BOID_map(category & "." & extkey))
        End Function

        ''' <summary>
        ''' Returns the committed ID as text when one exists. Otherwise it returns a resolver string
        ''' built on the current script for a guid created in this batch, or Nothing when the key is
        ''' unknown.
        ''' </summary>
        Public Function MapToIDString(ByVal category As String, ByVal extkey As String) As String
            'this needs to resolve both the IDS and/or the itemGuids
            'first look if it has been resolved already the old fashioned way with old method
            Dim k As String = category & "." & extkey
            Dim ik As Long = CLng(m_ID_map(k))

            If ik <> 0 Then
                Return CStr(ik)
            End If

            Dim v As String = CStr(m_IDS_map(k))
            If v <> "" Then
                Return BusinessObjects.ResolveID.GetResolverString(m_dbs, v)
            End If
            Return Nothing
        End Function

        Public ReadOnly Property SyncObject() As Object
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_BItem.Portal.Application
            End Get
        End Property

        ''' <summary>
        ''' Called through BELLEROIdentifierHelper before it links an item to an identifier.
        ''' Subclasses may set Cancel to skip the link.
        ''' </summary>
        Public Overridable Sub OnCreateIdentifierLink(ByVal ItemID As Object, ByVal IdentifierID As Object, ByRef Cancel As Boolean)

        End Sub

        ''' <summary>
        ''' Creates the directory if needed and overwrites the file with the text plus a line break,
        ''' written in UTF-16 (Encoding.Unicode). The writer is closed in Finally so the file handle
        ''' is released even if writing fails.
        ''' </summary>
        Public Shared Sub WriteFile(ByVal DirectoryPath As String, ByVal FileName As String, ByVal Text As String)
            If Not Directory.Exists(DirectoryPath) Then
                'Create the directory.
                Directory.CreateDirectory(DirectoryPath)
            End If
            Dim path As String = DirectoryPath & "\" & FileName
            Dim fs As New FileStream(path, FileMode.Create)
            Dim writer As New StreamWriter(fs, System.Text.Encoding.Unicode)
            Try
                writer.WriteLine(Text)
            Finally
                writer.Close()
                fs.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Opens the written file with the shell. When Windows reports error 1155 it falls back to
        ''' an Explorer window with the file selected; any other failure is shown in a message box
        ''' and not rethrown.
        ''' </summary>
        Public Shared Sub WriteAndOpenFile(ByVal DirectoryPath As String, ByVal FileName As String, ByVal Text As String)
            ImportBase.WriteFile(DirectoryPath, FileName, Text)

            Dim path As String = DirectoryPath & "\" & FileName
            Dim procstart As New ProcessStartInfo(path)
            procstart.UseShellExecute = True
            procstart.Verb = "open" 'not always functional thus following block (file type options '.xml' )
            Dim P As New Process
            P.StartInfo = procstart
            Try
                P.Start()
            Catch ex As System.ComponentModel.Win32Exception When ex.NativeErrorCode = 1155
                'handle myproc.ExitCode which has no program associated
                If procstart.Verb = "open" Then
                    Shell("Explorer.exe /e,/root,""" & DirectoryPath & """,/select,""" & path & """", AppWinStyle.NormalFocus)
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Looks up ItemNo in CodeColumn of the table and returns the matching IDColumn value. It
        ''' returns 0 for an empty ItemNo without logging, and 0 with a log line when the table is
        ''' Nothing or the code is missing, for example "Code 'X1' not found for No 'A7' - At row
        ''' 12".
        ''' </summary>
        Protected Function FindItemID(ByVal No As String, ByVal ItemNo As String, ByVal Table As OblaTec.BW2Browser.Tools.Table, Optional ByVal CodeColumn As String = "Dimension_Code", Optional ByVal IDColumn As String = "Dimension_ID", Optional ByVal MsgPrefix As String = "Code") As Long
            If ItemNo = "" Then Return 0
            If Table Is Nothing Then
                m_LogText.Append(MsgPrefix & " '" & ItemNo & "' not found for No '" & No & "'. Table was empty.").Append(" - At " & m_LogAtRow).Append(vbCrLf)
                Return 0
            End If
            Dim ItemID As Long = 0
            Dim RowIndex As Integer = Table.GetRowIndex(ItemNo, CodeColumn)
            If RowIndex >= 0 Then
                ItemID = CLng(Table.GetValue(RowIndex, IDColumn))
            Else
                m_LogText.Append(MsgPrefix & " '" & ItemNo & "' not found for No '" & No & "'").Append(" - At " & m_LogAtRow).Append(vbCrLf)
            End If
            Return ItemID
        End Function

        ''' <summary>
        ''' Blue is set as the starting colour because CloseProgressItem treats a bar that is still
        ''' blue as a success.
        ''' </summary>
        Public Shared Function CreateProgressItem(ByVal Portal As OblaTec.BW2Browser.Portal, ByVal ImportType As String) As ProgressItem
            Dim ProgressItem As ProgressItem = Portal.CreateProgressItem
            ProgressItem.Title = ProgressItem.GetCaptionByKey("Import '" & ImportType & "'")
            ProgressItem.AllowCancel = True
            ProgressItem.AskOnCancel = True
            ProgressItem.KeepOpenOptions = BackgroundProcessKeepOpenOptions.None
            ProgressItem.ProgressColor = Drawing.Color.Blue
            ProgressItem.ProgressPercent = 0
            ProgressItem.Line1 = ProgressItem.GetCaptionByKey("Processing") & "..."

            ProgressItem.Show()

            Return ProgressItem
        End Function

        ''' <summary>
        ''' A cancelled bar is just closed. Otherwise a bar that is still blue is marked green at
        ''' 100 percent, while a bar whose colour was changed elsewhere keeps its colour and text
        ''' when Done is called.
        ''' </summary>
        Public Shared Sub CloseProgressItem(ByVal ProgressItem As ProgressItem, ByVal ImportType As String)
            If ProgressItem Is Nothing Then Exit Sub

            If ProgressItem.Cancelled Then
                ProgressItem.Close()
            Else
                If ProgressItem.ProgressColor = Drawing.Color.Blue Then
                    'assume success
                    ProgressItem.ProgressPercent = 100
                    ProgressItem.ProgressColor = Color.Green
                    ProgressItem.Line1 = "Import '" & ImportType & "' finished successfully."
                End If
                ProgressItem.Line3 = ""
                ProgressItem.Done()
            End If
        End Sub

        ''' <summary>
        ''' Adjusts the Percentage of the ProgressItem, according to the current status of the for-next loop.
        ''' </summary>
        ''' <param name="ProgressItem">Progress Item that is being access</param>
        ''' <param name="Index">Index of current loop</param>
        ''' <param name="IsMainProgress">This tag is to determinate that the current progressItem is not dependant on any other progress Item. To consider it as Main Progress Item, this parameter must be set True.</param>
        ''' <remarks>
        ''' For Extending this Progress for Progress items Internal to another main Progress item, that could update with No Redundancy, the access should be considered to make it. 
        ''' </remarks>
        Public Shared Sub AdjustProgressItem(ByVal ProgressItem As ProgressItem, ByRef Index As Integer, ByVal Count As Integer, Optional ByVal IsMainProgress As Boolean = False)
            'adjust percentage
            Index = Index + 1
            If ProgressItem IsNot Nothing Then
                Dim Percent As Double = Index * 100 / Count
                If IsMainProgress Then
                    ProgressItem.CustomItem("MainCurrentPos") = Index
                    ProgressItem.CustomItem("MainCount") = Count
                End If
                ProgressItem.ProgressPercent = Percent
                ProgressItem.ProgressText = Index & "/" & Count
                ProgressItem.Application.DoEvents(False)
            End If
        End Sub

        ''' <summary>
        ''' Shows inner progress on Line3 and maps its percentage into the slice of the main bar
        ''' given by the stored main position.
        ''' </summary>
        Public Shared Sub AdjustInnerProgressItem(ByVal ProgressItem As ProgressItem, ByRef Index As Integer, ByVal Count As Integer)
            'adjust percentage
            Index = Index + 1
            If ProgressItem IsNot Nothing Then
                ProgressItem.ProgressPercent = GetProgressPercentWithinMainRange(ProgressItem, Index * 100 / Count)
                ProgressItem.Line3 = Index & "/" & Count
                ProgressItem.Application.DoEvents(False)
            End If
        End Sub

        ''' <summary>
        ''' This Function calculates the range of percent which belongs to 
        ''' current progress for it to be consider inside the Interval of Empty progress (MainPos)
        ''' </summary>
        ''' <param name="ProgressItem"></param>
        ''' <returns>Double with range % close and to be added to current progress percent</returns>
        ''' <remarks></remarks>
        Private Shared Function GetProgressPercentWithinMainRange(ByVal ProgressItem As ProgressItem, ByVal Percent As Double) As Double
            ' The percentage is interpolated between MainCurrentPos/MainCount and
            ' (MainCurrentPos+1)/MainCount. With MainCurrentPos 1 and MainCount 4, the range is 25
            ' to 50, so an inner 50 percent gives 37.5. With no stored main count, the function
            ' returns 0.
            Dim MainCurrentPos As Integer = CInt(ProgressItem.CustomItem("MainCurrentPos"))
            Dim MainCount As Integer = CInt(ProgressItem.CustomItem("MainCount"))
            Dim MainRangeStartPercent, MainRangeStopPercent As Double
            If MainCount > 0 Then
                MainRangeStartPercent = MainCurrentPos * 100 / MainCount
                MainRangeStopPercent = (MainCurrentPos + 1) * 100 / MainCount
                Return MainRangeStartPercent + Percent / 100 * (MainRangeStopPercent - MainRangeStartPercent)
            End If
        End Function

    End Class

    ''' <summary>
    ''' Identifier helper that resolves and records "ADRGroup" identifiers through the import's ID
    ''' maps and forwards link decisions to the import.
    ''' </summary>
    Public Class BELLEROIdentifierHelper
        Inherits IdentifierHelper

        Protected m_Import As ImportBase = Nothing

        Public Sub New(ByVal Import As ImportBase, ByVal Portal As OblaTec.BW2Browser.Portal, Optional ByVal DefaultIdentifierLanguageCode As String = "02")
            MyBase.New(Portal, DefaultIdentifierLanguageCode)
            m_Import = Import
            ' The helper copies AsThreadSafe here, while ImportBase's constructor is still
            ' running, so it always gets False. Setting the import's flag later reaches the helper
            ' when DisposeAndInitDBS runs.
            Me.AsThreadSafe = m_Import.AsThreadSafe
        End Sub

        ''' <summary>
        ''' Releases the back reference to the import after the base cleanup.
        ''' </summary>
        Public Overrides Sub Dispose()
            MyBase.Dispose()
            m_Import = Nothing
        End Sub

        ''' <summary>
        ''' An already committed ID is returned as text. A resolver string for an item created in
        ''' this batch is replaced by a ResolveID built from the stored item guid. An unknown code
        ''' returns Nothing.
        ''' </summary>
        Protected Overrides Function OnGetIdentifierID(ByVal Code As String) As Object
            Dim val As Object = m_Import.MapToIDString("ADRGroup", Code)
            If CStr(val) <> "" AndAlso CStr(val).StartsWith("[{ResultSet.") Then
                val = New OblaTec.BW2Browser.BusinessObjects.ResolveID(New Nortavex.ObjectModel.ItemUniqueId(CStr(m_Import.m_IDS_map("ADRGroup." & Code))), True)
            End If
            Return val
        End Function

        ''' <summary>
        ''' The caption is split into parts on "//". A part without "__" sets the caption in the
        ''' default language. A part "xx__Text" sets the caption for the system language code
        ''' derived from "xx", and anything after a second "__" is ignored. For example, "A//xx__B"
        ''' sets two captions.
        ''' </summary>
        Protected Overrides Sub OnSetIdentifierCaption(ByVal BItem As BusinessItem, ByVal Caption As String)
            Dim Captions() As String = Split(Caption, "//")
            Dim lng As String()
            For i As Integer = 0 To Captions.GetUpperBound(0)
                lng = Split(Captions(i), "__")
                If lng.Length = 1 Then
                    BItem.Properties("Caption_Caption" & DefaultLanguageCode).ManagedValue = lng(0)
                Else
                    'complex creation with language prefix
                    BItem.Properties("Caption_Caption" & Configuration.GetSystemLanguageCode(lng(0))).ManagedValue = lng(1)
                End If
            Next
            ' A fixed business object guid is filled in only when none was set.
            If BItem.Properties("Identifier_BusinessObject_Guid").Value Is Nothing Then
                BItem.Properties("Identifier_BusinessObject_Guid").ManagedValue = "995837f1-b13f-4010-aef1-85d6b56b8797"
            End If
        End Sub

        ''' <summary>
        ''' Records the new identifier under "ADRGroup.code", so OnGetIdentifierID finds it for
        ''' later rows before the batch is committed.
        ''' </summary>
        Protected Overrides Sub OnAfterCreateIdentifier(ByVal DBS As DBScript, ByVal Code As String, ByVal ItemID As ResolveID, ByVal BOGUID As String)
            m_Import.AddMapping("ADRGroup", Code, ItemID.InValue, BOGUID)
        End Sub

        Protected Overrides Sub OnCreateIdentifierLink(ByVal ItemID As Object, ByVal IdentifierID As Object, ByRef Cancel As Boolean)
            m_Import.OnCreateIdentifierLink(ItemID, IdentifierID, Cancel)
        End Sub

    End Class

End Namespace
