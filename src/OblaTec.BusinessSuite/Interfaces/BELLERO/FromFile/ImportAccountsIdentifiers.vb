' Imports links between accounts and related items from a delimited text file read as ISO-8859-1.
' OnImportData maps header names to field indexes, requires the account key and related-item
' columns, loads the lookup tables, buffers the non-empty lines and passes each one to
' ProcessLine. ProcessLine resolves the account, caches its stored relation rows and calls the
' identifier helper, which calls back into OnCreateIdentifierLink. That callback depends on
' m_CurrentKey and the cache, which ProcessLine sets just before the call. CreateUpdateItem then
' reuses a mapped or stored relation item, or creates a new one, and writes it to the database
' script.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global.BW2GlobalModule
Imports OblaTec.BW2Browser.BusinessObjects
Imports System.IO
Imports System.Data


Namespace Interfaces.BELLERO.FromFile
Public Class ImportAccountsIdentifiers
    Inherits ImportBase

    Protected m_tbDimensionFlag As Tools.Table = Nothing
    Protected m_tbDimensionPriority As Tools.Table = Nothing
    ''' <summary>
    ''' Pairs of Account_ID and Account_InterfaceKey1, read once per import; ProcessLine resolves
    ''' each line's key against this table.
    ''' </summary>
    Protected m_tbAccounts As Tools.Table = Nothing

    ''' <summary>
    ''' Prefixed with "FILEIMPORT." to form the mapping namespace passed to MapToItemID,
    ''' MapToItemBOID and AddMapping.
    ''' </summary>
    Protected m_MappingObjectName As String = "ACCOUNTIDENTIFIER"

    ''' <summary>
    ''' Maps each header column name to its zero-based field index; it is rebuilt at the start of
    ''' every import.
    ''' </summary>
    Dim m_Columns As New Hashtable

    Dim m_KeyName As String = "Account_InterfaceKey1"
    Dim m_GroupKeyName As String = "ItemAdditionalRelation_Related_Item_ID"

    ''' <summary>
    ''' Maps an account item ID to a table of its stored additional-relation rows; it is queried
    ''' once per account and reused for later lines with the same account.
    ''' </summary>
    Dim m_htExistingIdentifiers As New Hashtable
    Dim m_htCreatedGroups As New Hashtable

    Dim m_DefaultSetCodeAsCaption As Boolean = False

    ''' <summary>
    ''' ProcessLine sets this to "key:group" before each helper call, and CreateUpdateItem reads it
    ''' for the mapping lookup; for example, key A100 and group G5 give "A100:G5".
    ''' </summary>
    Dim m_CurrentKey As String = ""

    Sub New(ByVal BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
        MyBase.New(BItem)
        m_IdentifierHelper.DefaultCode = "Created by Service"
        m_IdentifierHelper.DefaultCaption = "Created by Service"
        m_IdentifierHelper.DefaultSetCodeAsCaption = True
    End Sub

    Protected Overrides Function InterfaceName() As String
        Return "AccountsIdentifiers"
    End Function

    Protected Overrides Function LogFileName() As String
        Return "ImportData_AccountsIdentifiers_" & Format(Date.Now, "ddMMyyyy_HHmm") & ".log"
    End Function

    Protected Overrides Function ShowWizard() As OblaTec.BW2Browser.Forms.MessageBoxButton
        Return 0
    End Function

    Protected Overrides Sub OnImportData()
        Dim DataFromFile As Boolean = False
        Dim sr As StreamReader = Nothing
        Try
            sr = New StreamReader(FilePath, System.Text.Encoding.GetEncoding("ISO-8859-1"))

            m_Columns.Clear()
            ' The first line is the header; if a column name repeats, the later index overwrites
            ' the earlier one.
            Dim vals() As String = GetValues(sr.ReadLine)
            For i As Integer = 0 To vals.GetUpperBound(0)
                m_Columns(vals(i)) = i
            Next

            ' Mandatory columns
            If Not m_Columns.ContainsKey(m_KeyName) Then
                m_LogText.Append("Error - KeyColumn '" & m_KeyName & "' not found.").Append(" - At " & m_LogAtRow).Append(vbCrLf)
                Exit Sub
            End If
            If Not m_Columns.ContainsKey(m_GroupKeyName) Then
                m_LogText.Append("Error - KeyColumn '" & m_GroupKeyName & "' not found.").Append(" - At " & m_LogAtRow).Append(vbCrLf)
                Exit Sub
            End If

            ' Runs only after both mandatory columns are confirmed, so a bad header triggers no
            ' database queries.
            GetHelperData()

            Dim AllLines As New ArrayList
            Dim LineNumber As Integer = 0

            ' Reading stops at end of file; empty lines are skipped. All lines are buffered
            ' before processing starts.
            Dim line As String = sr.ReadLine
            While Not line Is Nothing
                LineNumber = LineNumber + 1
                m_LogAtRow = LineNumber
                If line <> "" Then AllLines.Add(line)

                line = sr.ReadLine
            End While

            For k As Integer = 0 To AllLines.Count - 1
                Dim currentline As String = CStr(AllLines(k))
                DataFromFile = True
                ' Log row numbers count only buffered non-empty lines, so they differ from
                ' physical line numbers when the file contains blank lines.
                m_LogAtRow = k + 1
                Dim words() As String = GetValues(currentline)
                ' A failing line is logged and skipped, and the loop continues; for example, a
                ' line with fewer fields than the header throws when it is indexed.
                Try
                    ProcessLine(words, currentline)
                Catch ex As Exception
                    m_LogText.Append("Error " & ex.Message).Append(" - At " & m_LogAtRow).Append(vbCrLf)
                End Try
            Next

        Catch ex As Exception
            m_LogText.Append("Error " & ex.Message & vbCrLf & ex.StackTrace).Append(" - At " & m_LogAtRow).Append(vbCrLf)
        Finally
            If (m_BItem.Visible) Then
                m_BItem.ProgressBarVisible = False
            End If
            If Not sr Is Nothing Then sr.Close()
            ' The "_ld" timestamp suffix is added only if at least one data line was reached, even
            ' when that line failed; a header-only file keeps its name.
            If DataFromFile = True Then
                RenameFile(FilePath, "_ld" & Format(DateTime.Now, "ddMMyyy_HHmm"))
            End If
        End Try

    End Sub

    Protected Overridable Sub GetHelperData()
        Dim numtables As Integer = 3
        Dim baseQuery As String = "SELECT Dimension_ID, Dimension_Code FROM terpDimensions WHERE Dimension_BOID="
        Dim querys(numtables - 1) As String

        querys(0) = baseQuery & Portal.GetItemIDbyGUID("9b69d85e-2c93-4d7c-896b-155cb3eeb9a8")
        querys(1) = baseQuery & Portal.GetItemIDbyGUID("1a0c591f-1cdf-4543-a4d4-601d26dadc36")
        querys(2) = "SELECT Account_ID, Account_InterfaceKey1 FROM terpAccounts"

        Dim tables As Tools.Table() = Portal.GetTablesNoCacheUpdate(querys)

        m_tbDimensionFlag = tables(0)
        m_tbDimensionPriority = tables(1)
        m_tbAccounts = tables(2)
    End Sub

    Protected Overridable Sub ProcessLine(ByVal vals() As String, ByVal line As String)

        Dim GroupKey As String = Trim(vals(CInt(m_Columns(m_GroupKeyName))))

        ' A line with an empty related-item value is skipped silently, with no log entry and no
        ' commit.
        If GroupKey = "" Then Exit Sub

        Dim Key As String = Trim(vals(CInt(m_Columns(m_KeyName))))

        ' Get (first) item ID
        Dim FirstItemID As Long = GetItemIDByCode(Key, m_tbAccounts, "Account_ID", "Account_InterfaceKey1", "Account")

        ' For an unknown account the line is logged and no link is written, but CommitIntermediate
        ' below still runs.
        If FirstItemID = 0 Then
            m_LogText.Append("Groups '" & GroupKey & "' for Account '" & Key & "' not created/updated. Account not found.").Append(" - At " & m_LogAtRow).Append(vbCrLf)
        Else
            m_CurrentKey = Key & ":" & GroupKey
            ' The cache must be filled before CreateIdentifiers, because the callback reads it by
            ' the same account ID.
            If Not m_htExistingIdentifiers.ContainsKey(FirstItemID) Then
                m_htExistingIdentifiers(FirstItemID) = Portal.GetTableNoCacheUpdate("select ItemAdditionalRelation_ID, ItemAdditionalRelation_BOID, ItemAdditionalRelation_Item_ID, ItemAdditionalRelation_Related_Item_ID FROM terpItemsAdditionalRelations where ItemAdditionalRelation_Item_ID = " & FirstItemID)
            End If

            m_IdentifierHelper.CreateIdentifiers(m_dbs, FirstItemID, GroupKey)
        End If

        CommitIntermediate()

    End Sub

    ''' <summary>
    ''' The identifier helper calls this back; it returns Cancel = True to the caller and writes the
    ''' link itself, under SyncObject when AsThreadSafe is set.
    ''' </summary>
    Public Overrides Sub OnCreateIdentifierLink(ItemID As Object, GroupID As Object, ByRef Cancel As Boolean)
        Cancel = True
        If Me.AsThreadSafe Then
            SyncLock SyncObject
                CreateUpdateItem(CLng(ItemID), GroupID)
            End SyncLock
        Else
            CreateUpdateItem(CLng(ItemID), GroupID)
        End If

    End Sub

    Private Sub CreateUpdateItem(FirstItemID As Long, GroupID As Object)
        Dim tbExistingIDs As Tools.Table = CType(m_htExistingIdentifiers(FirstItemID), Tools.Table)

        Dim existingRowIndex As Integer = -1
        ' A non-numeric GroupID never matches a stored row, so only a mapping entry can lead to
        ' reuse of an existing item.
        If IsNumeric(GroupID) Then
            existingRowIndex = tbExistingIDs.GetRowIndex(GroupID, m_GroupKeyName)
        End If

        Dim currentItemID As Long = MapToItemID("FILEIMPORT." & m_MappingObjectName, m_CurrentKey)

        Dim bItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing

        Try
            ' The lookup order is the import mapping first, then a stored row with the same
            ' related item; only when both miss is a new link item created.
            If currentItemID = 0 AndAlso existingRowIndex < 0 Then
                bItem = m_BItem.CreateItem(m_IdentifierHelper.LinkGUID, True)
            Else
                Dim ItemBOID As Long = 0
                If currentItemID <> 0 Then
                    ItemBOID = MapToItemBOID("FILEIMPORT." & m_MappingObjectName, m_CurrentKey)
                Else
                    currentItemID = CLng(tbExistingIDs.GetValue(existingRowIndex, "ItemAdditionalRelation_ID"))
                    ItemBOID = CLng(tbExistingIDs.GetValue(existingRowIndex, "ItemAdditionalRelation_BOID"))
                End If
                bItem = m_BItem.OpenItem(currentItemID, ItemBOID, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite)
            End If

            Dim IndentityGUID As String = bItem.BusinessObject.GUID

            ' Account and related item are set only on items not yet in the database, so an
            ' existing item is saved with its fields unchanged.
            If bItem.ID = 0 Then
                bItem.Properties("ItemAdditionalRelation_Item_ID").ManagedValue = FirstItemID
                bItem.Properties("ItemAdditionalRelation_Related_Item_ID").ManagedValue = GroupID
            End If

            bItem.SaveAndCloseToDBScript(m_dbs, False)

            ' Uses the same ID = 0 test after the save, so the mapping is added only for items
            ' created here, and a later run finds them through MapToItemID.
            If bItem.ID = 0 Then
                AddMapping("FILEIMPORT." & m_MappingObjectName, m_CurrentKey, bItem.GUID, IndentityGUID)
            End If
        Finally
            ' The item is closed even if opening or saving throws.
            If Not bItem Is Nothing Then
                bItem.Close()
                bItem = Nothing
            End If
        End Try
    End Sub

End Class
End Namespace
