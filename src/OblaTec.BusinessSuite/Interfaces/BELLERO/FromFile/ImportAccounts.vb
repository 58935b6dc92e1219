' Reads a text file whose first line holds column names and creates or updates one account item
' for each non-empty data line after it. OnImportData maps each header name to its column index,
' requires the key column, loads the lookup tables through GetHelperData and then sends each line
' through CreateUpdateItem. CreateUpdateItem picks an existing or new item, UpdateItem copies the
' column values into properties of the same name, and the item is saved into the shared script
' m_dbs, which the base class runs after OnImportData returns. The source file is renamed once any
' data line has been processed.
Imports System
Imports System.Text
Imports System.IO
Imports System.Collections.Generic
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.Interfaces.BELLERO

Namespace Interfaces.BELLERO.FromFile
    Public Class ImportAccounts
        Inherits ImportBase

        ''' <summary>
        ''' Lookup tables filled by GetHelperData before any line is processed; UpdateItem turns
        ''' codes into IDs through them, and m_tbAccounts finds existing accounts by key.
        ''' </summary>
        Protected m_tbDimensionFlag As Table = Nothing
        Protected m_tbDimensionPriority As Table = Nothing
        Protected m_tbDimensionCountry As Table = Nothing
        Protected m_tbDimensionLanguage As Table = Nothing
        Protected m_tbDimensionPrizeGroup As Table = Nothing
        Protected m_tbDimensionCondition As Table = Nothing
        Protected m_tbDimensionShipping As Table = Nothing
        Protected m_tbDimensionTerritory As Table = Nothing
        Protected m_tbCurrencies As Table = Nothing
        Protected m_tbFinancialAccount As Table = Nothing
        Protected m_tbTaxCode As Table = Nothing
        Protected m_tbAccounts As Table = Nothing

        ''' <summary>
        ''' Combined with "FILEIMPORT." to form the mapping category used to look up and record
        ''' items by account number.
        ''' </summary>
        Protected m_MappingObjectName As String = "ACCOUNT"

        ''' <summary>
        ''' Maps each header name to its zero-based column index; if a name appears twice, the later
        ''' column wins because its index overwrites the earlier one.
        ''' </summary>
        Private m_Columns As new Hashtable
        ''' <summary>
        ''' Serves as the header column, the account table column and the item property that hold
        ''' the account number.
        ''' </summary>
        Private m_KeyName As String = "Account_InterfaceKey1"

        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New(BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
            MyBase.New(BItem)
        End Sub

        Protected Overrides Function InterfaceName() As String
            Return "Accounts"
        End Function

        Protected Overrides Function LogFileName() As String
            ' The timestamp has minute resolution, so two runs in the same minute produce the same
            ' log file name.
            Return "ImportData_Accounts_" & Format(DateTime.Now, "ddMMyyyy_HHmm") & ".log"
        End Function

        ''' <summary>
        ''' Shows the Wizard
        ''' </summary>
        Protected Overrides Function ShowWizard() As OblaTec.BW2Browser.Forms.MessageBoxButton
            Return MessageBoxButton.Yes
        End Function

        ''' <summary>
        ''' Overridden. 
        ''' </summary>
        Protected Overrides Sub OnImportData()
            ' Set as soon as a data line is reached, even if that line then fails, so that the
            ' Finally block renames the file.
            Dim FileRenameRequired As Boolean = False
            Dim oStrRd As StreamReader = Nothing

            Try
                ' The file is decoded as ISO-8859-1 (Latin-1), so its bytes are not read as UTF-8.
                oStrRd = New StreamReader(FilePath, System.Text.Encoding.GetEncoding("ISO-8859-1"))

                'Get Columns
                m_Columns.Clear
                ' The first line is taken as the header and is never imported as data.
                Dim cols As String() = GetValues(oStrRd.ReadLine)
                For idx As Integer = 0 To cols.GetUpperBound(0)
                    m_Columns(cols(idx)) = idx
                Next
                ' Without the key column no line can be matched, so the import stops before
                ' reading any data, and the file is not renamed because no line was processed.
                If m_Columns.ContainsKey(m_KeyName)=false Then
                    m_logtext.Append("Error - KeyColumn '" & m_KeyName & "' not found.").Append(" - At " & m_LogAtRow).Append(vbCrLf)
                    Exit sub
                End If

                'Get HelperData
                GetHelperData

                '----- Extract all data
                Dim al As New ArrayList()
                ' Counts physical lines after the header, blank ones included, so a read failure
                ' is logged at the line where it occurred.
                Dim i As Integer = 0
                ' Reading stops at end of file; empty lines are skipped.
                Dim line As String = oStrRd.ReadLine()
                ' The whole file is buffered first, so all reading is finished before any item is
                ' created.
                While Not line Is Nothing
                    i += 1
                    m_LogAtRow = i
                    ' Blank lines are dropped, so row numbers logged later count only non-empty
                    ' lines: if the first data line is blank, the third physical data line is
                    ' logged as row 2.
                    If line <> "" Then al.Add(line)
                    line = oStrRd.ReadLine()
                End While
                For j As Integer = 0 To al.Count - 1
                    line = CStr(al(j))
                    ' Set before the line is processed, so a line that fails still causes the
                    ' rename.
                    FileRenameRequired = True
                    m_LogAtRow = j + 1
                    Dim vals As String() = GetValues(line)
                    Try
                        ' In thread-safe mode, each creation or update runs under SyncObject so
                        ' that threads sharing it do not interleave.
                        If AsThreadSafe Then
                            SyncLock SyncObject
                                CreateUpdateItem(vals, line)
                            End SyncLock
                        Else
                            CreateUpdateItem(vals, line)
                        End If

                        CommitIntermediate
                    Catch ex As Exception
                        ' A failing line is logged with its row number, and the loop continues
                        ' with the next line.
                        m_logtext.Append("Error " & ex.Message).Append(" - At " & m_LogAtRow).Append(vbCrLf)
                    End Try
                Next

            Catch ex As Exception
                ' Catches failures outside the per-line handler, such as opening the file, a bad
                ' header or loading the lookup tables.
                m_LogText.Append("Error " & ex.Message & VbCrLf & ex.StackTrace).Append(" - At " & m_LogAtRow).Append(vbCrLf)
            Finally
                If m_BItem.Visible Then m_BItem.ProgressBarVisible = False
                ' The reader is closed before the rename so the file is not held open while it is
                ' moved.
                If oStrRd IsNot Nothing Then oStrRd.Close()
                If FileRenameRequired Then
                    ' Appends "_ld" plus a timestamp before the extension, e.g. "accounts.csv"
                    ' becomes "accounts_ld<stamp>.csv".
                    RenameFile(FilePath, "_ld" & Format(DateTime.Now, "ddMMyyy_HHmm"))
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Loads all twelve lookup tables in one call; each table is assigned by its query's index,
        ''' so the sql array and the assignments below must stay in the same order.
        ''' </summary>
        Protected Overridable Sub GetHelperData()
            ' Dimension queries are completed with the business object ID resolved from a GUID, so
            ' each returns only the codes of that dimension list.
            Dim Format As String = "SELECT Dimension_ID, Dimension_Code FROM terpDimensions WHERE Dimension_BOID="

            Dim sql(11) As String
            sql(0) = Format & Portal.GetItemIDbyGUID("549d7654-12aa-4cf0-8092-617f004ae4f2")           'DL.COUNTRY
            sql(1) = Format & Portal.GetItemIDbyGUID("0c4ab787-2c1e-4a17-a708-9af64a2cb712")           'DL.LANGUAGE
            sql(2) = Format & Portal.GetItemIDbyGUID("1fadcaba-2476-4ffd-90d6-491fcad8d39b")           'DL.PRIZEGROUP
            sql(3) = "SELECT Currency_ID, Currency_Code FROM terpCurrencies"                 'Currencies
            sql(4) = "SELECT PaymentCondition_ID, PaymentCondition_Code FROM terpPaymentConditions "
            sql(5) = "SELECT FinancialAccount_ID, FinancialAccount_Code FROM terpFinancialAccounts "
            sql(6) = "SELECT Taxcode_ID, Taxcode_Code FROM terpTaxcodes"                     'Taxcodes
            sql(7) = Format & Portal.GetItemIDbyGUID("86bb3bbc-7acf-4756-832a-69417d763bc2")           'DL.SHIPPING
            sql(8) = Format & Portal.GetItemIDbyGUID("92bcdbef-0e5f-44b7-9ea6-551349fe69d4")           'DL.TERRITORY
            ' Includes Account_InterfaceKey1 so that CreateUpdateItem can find an existing account
            ' by its key column.
            sql(9) = "SELECT Account_ID, Account_BOID, Account_InterfaceKey1 FROM terpAccounts "
            sql(10) = Format & Portal.GetItemIDbyGUID("9b69d85e-2c93-4d7c-896b-155cb3eeb9a8")          'DL.FLAG
            sql(11) = Format & Portal.GetItemIDbyGUID("1a0c591f-1cdf-4543-a4d4-601d26dadc36")          'DL.PRIORITY

            Dim tbs() As Table = Portal.GetTablesNoCacheUpdate(sql) 
            m_tbDimensionCountry = tbs(0)
            m_tbDimensionLanguage = tbs(1)
            m_tbDimensionPrizeGroup = tbs(2)
            m_tbCurrencies = tbs(3)
            m_tbDimensionCondition = tbs(4)
            m_tbFinancialAccount = tbs(5)
            m_tbTaxCode = tbs(6)
            m_tbDimensionShipping = tbs(7)
            m_tbDimensionTerritory = tbs(8)
            m_tbAccounts = tbs(9)
            m_tbDimensionFlag = tbs(10)
            m_tbDimensionPriority = tbs(11)
        End Sub

        ''' <summary>
        ''' A line with fewer fields than the key column's index raises an index error, which the
        ''' loop in OnImportData logs before moving on.
        ''' </summary>
        Private Sub CreateUpdateItem(vals() As String, line As String)
            Dim AccountNumber As String = Trim(vals(m_Columns(m_KeyName)))

            Dim r As Integer = m_tbAccounts.GetRowIndex(AccountNumber, m_KeyName)
            ' A mapping entry takes precedence over the account table when both know the number;
            ' an ID of 0 means there is no mapping.
            Dim ID As Long = MapToItemID("FILEIMPORT." & m_MappingObjectName, AccountNumber)
            Dim bi As BusinessItem = Nothing
            Try
                ' Only a number absent from both the mapping and the table creates a new item, and
                ' its key is set at once because UpdateItem skips the key column.
                If ID = 0 AndAlso r < 0 Then
                    bi = m_BItem.CreateItem("ac83260e-4585-4df0-bc37-8c90649a4e27", True)
                    bi.Properties(m_KeyName).ManagedValue = AccountNumber
                Else
                    Dim bo_id As Long = 0
                    If ID <> 0 Then
                        bo_id = MapToItemBOID("FILEIMPORT." & m_MappingObjectName, AccountNumber)
                    Else
                        ID = CLng(m_tbAccounts.GetValue(r, "Account_ID"))
                        bo_id = CLng(m_tbAccounts.GetValue(r, "Account_BOID"))
                    End If
                    bi = m_BItem.OpenItem(ID, bo_id, BusinessItem.OpenStyle.OpenForWrite)
                End If

                ' The GUID of the business object is read before saving so it can be stored with a
                ' new mapping.
                Dim bo_guid As String = bi.BusinessObject.GUID
                UpdateItem(vals, bi, line)
                ' The save is queued in the shared script and only reaches the database when
                ' ImportData executes m_dbs.
                bi.SaveAndCloseToDBScript(m_dbs, False)

                ' A mapping is added only while the item still has ID 0, using the GUIDs of the
                ' item and its business object.
                If bi.ID = 0 Then
                    AddMapping("FILEIMPORT." & m_MappingObjectName, AccountNumber, bi.GUID, bo_guid)
                End If
            Finally
                ' The item is closed even when the update or save throws, so a failing line leaves
                ' no item open.
                If bi IsNot Nothing Then
                    bi.Close()
                    bi = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Updates the Item
        ''' </summary>
        ''' <param name="vals">Values in line</param>
        ''' <param name="bi">The Item</param>
        ''' <param name="line">The Line to import</param>
        Protected Overridable Sub UpdateItem(vals() As String, bi As BusinessItem, line As String)
            ' Hashtable key order is not defined, but each value is taken from the index stored
            ' for its name, so the order of processing does not matter.
            Dim en As IEnumerator = m_Columns.Keys.GetEnumerator
            While en.MoveNext()
                Dim s As String = CStr(en.Current)
                Dim idx As Integer = CInt(m_Columns(en.Current)) ' Fields always delivered in same order.

                ' The key column is skipped because CreateUpdateItem already set or matched it.
                If s = m_KeyName Then Continue While
                ' A header column with no matching property is logged again on every line and
                ' otherwise ignored.
                If bi.Properties.Exists(s) = False Then
                    m_LogText.Append("Property '" & s & "' not existing").Append(" - At " & m_LogAtRow).Append(vbCrLf)
                    Continue While
                End If

                ' ID-typed properties receive a code from the file and are turned into an ID; all
                ' other types get the trimmed text as it stands.
                Select Case bi.Properties(s).DataType
                    Case OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID
                        Dim Code As String = Trim(vals(idx))
                        Dim ItemID As Long = 0
                        ' The table is chosen by a case-insensitive substring of the property
                        ' name, and the first match in this order wins, e.g. "Account_Country_ID"
                        ' contains "_Country_" and uses the country list.
                        If InStr(s, "_Country_", CompareMethod.Text) > 0 Then
                            ItemID = GetItemIDByCode(Code, m_tbDimensionCountry, "Dimension_ID", "Dimension_Code", s)
                        ElseIf InStr(s, "_Language_", CompareMethod.Text) > 0 Then
                            ItemID = GetItemIDByCode(Code, m_tbDimensionLanguage, "Dimension_ID", "Dimension_Code", s)
                        ElseIf InStr(s, "_Currency_", CompareMethod.Text) > 0 Then
                            ItemID = GetItemIDByCode(Code, m_tbCurrencies, "Currency_ID", "Currency_Code", s)
                        ElseIf InStr(s, "_Territory_", CompareMethod.Text) > 0 Then
                            ItemID = GetItemIDByCode(Code, m_tbDimensionTerritory, "Dimension_ID", "Dimension_Code", s)
                        ElseIf InStr(s, "_PaymentCondition_", CompareMethod.Text) > 0 Then
                            ItemID = GetItemIDByCode(Code, m_tbDimensionCondition, "PaymentCondition_ID", "PaymentCondition_Code", s)
                        ElseIf InStr(s, "_FinancialAccount_", CompareMethod.Text) > 0 Then
                            ItemID = GetItemIDByCode(Code, m_tbFinancialAccount, "FinancialAccount_ID", "FinancialAccount_Code", s)
                        ElseIf InStr(s, "_TaxCode_", CompareMethod.Text) > 0 Then
                            ItemID = GetItemIDByCode(Code, m_tbTaxCode, "TaxCode_ID", "TaxCode_Code", s)
                        ElseIf InStr(s, "_PrizeGroup_", CompareMethod.Text) > 0 Then
                            ItemID = GetItemIDByCode(Code, m_tbDimensionPrizeGroup, "Dimension_ID", "Dimension_Code", s)
                        ElseIf InStr(s, "_Shipping_", CompareMethod.Text) > 0 Then
                            ItemID = GetItemIDByCode(Code, m_tbDimensionShipping, "Dimension_ID", "Dimension_Code", s)
                        ElseIf InStr(s, "_Flag_", CompareMethod.Text) > 0 Then
                            ItemID = GetItemIDByCode(Code, m_tbDimensionFlag, "Dimension_ID", "Dimension_Code", s)
                        ElseIf InStr(s, "_Priority_", CompareMethod.Text) > 0 Then
                            ItemID = GetItemIDByCode(Code, m_tbDimensionPriority, "Dimension_ID", "Dimension_Code", s)
                        Else
                            ' With no matching table, ItemID stays 0, so the property is set to
                            ' "0" after the message is logged.
                            m_LogText.Append("Convert for '" & s & "' not implemented").Append(" - At " & m_LogAtRow).Append(vbCrLf)
                        End If
                        ' A code that is not found also yields 0, so the property is set to "0"
                        ' instead of keeping its old value.
                        SetProperty(bi.Properties(s), CStr(ItemID))
                    Case Else
                        SetProperty(bi.Properties(s), Trim(vals(idx)))
                End Select
            End While
        End Sub

    End Class
End Namespace
