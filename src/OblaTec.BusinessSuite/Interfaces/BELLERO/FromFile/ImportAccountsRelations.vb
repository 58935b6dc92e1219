' Imports account relations, each linking an account to another account and/or to a personnel
' record, from a delimited text file. OnImportData maps header names to indexes and requires the
' account key column plus at least one of the two relation columns. It then loads the dimension
' and account tables, plus the personnel table when its column exists, and passes each buffered
' non-empty line to CreateUpdateItem under SyncObject when AsThreadSafe is set. CreateUpdateItem
' builds an identity key, finds a match through the import mapping or a per-account cache of
' stored relations, then opens or creates the relation item. It fills the item through UpdateItem
' and saves it only when the account and at least one relation side resolve.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global.BW2GlobalModule
Imports OblaTec.BW2Browser.BusinessObjects
Imports System.IO
Imports System.Data


Namespace Interfaces.BELLERO.FromFile
Public Class ImportAccountsRelations
    Inherits ImportBase

    Protected m_tbDimensionFlag As Tools.Table = Nothing
    Protected m_tbDimensionPriority As Tools.Table = Nothing
    Protected m_tbDimensionType As Tools.Table = Nothing
    Protected m_tbAccounts As Tools.Table = Nothing
    ''' <summary>
    ''' Stays Nothing when the file has no personnel column; it is read only for a non-empty
    ''' personnel value, and that value can exist only when the column does.
    ''' </summary>
    Protected m_tbPersons As Tools.Table = Nothing

    Protected m_MappingObjectName As String = "ACCOUNTRELATION"

    Dim m_Columns As New Hashtable

    Dim m_KeyName As String = "Account_InterfaceKey1"
    Dim m_AccountName As String = "AccountRelation_Account_ID"
    Dim m_PersonnelName As String = "AccountRelation_Personnel_ID"


    ''' <summary>
    ''' Maps an account key to a table of every stored relation in which that account is first or
    ''' second; it is queried once per key.
    ''' </summary>
    Dim m_htExistingRelations As New Hashtable

    Sub New(ByVal BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
        MyBase.New(BItem)
    End Sub

    Protected Overrides Function InterfaceName() As String
        Return "AccountsRelations"
    End Function

    Protected Overrides Function LogFileName() As String
        Return "ImportData_AccountsRelations_" & Format(Date.Now, "ddMMyyyy_HHmm") & ".log"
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
            Dim vals() As String = GetValues(sr.ReadLine)
            For i As Integer = 0 To vals.GetUpperBound(0)
                m_Columns(vals(i)) = i
            Next

            ' Mandatory columns
            If Not m_Columns.ContainsKey(m_KeyName) Then
                m_LogText.Append("Error - KeyColumn '" & m_KeyName & "' not found.").Append(" - At " & m_LogAtRow).Append(vbCrLf)
                Exit Sub
            End If
            ' A header passes with either relation column or with both; the account key column is
            ' checked first and is always required.
            If Not m_Columns.ContainsKey(m_AccountName) AndAlso Not m_Columns.ContainsKey(m_PersonnelName) Then
                m_LogText.Append("Error - At leat 1 relation column must be specified. " & m_AccountName & ", " & m_PersonnelName & " not found.").Append(" - At " & m_LogAtRow).Append(vbCrLf)
                Exit Sub
            End If

            GetHelperData()

            Dim AllLines As New ArrayList
            Dim LineNumber As Integer = 0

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

                ' Log row numbers count only buffered non-empty lines, not physical file lines.
                m_LogAtRow = k + 1

                Dim words() As String = GetValues(currentline)

                Try
                    If (Me.AsThreadSafe) Then
                        SyncLock SyncObject
                            CreateUpdateItem(words, currentline)
                        End SyncLock
                    Else
                        CreateUpdateItem(words, currentline)
                    End If
                    ' The commit runs only after a line succeeds; an exception skips it, is logged
                    ' with the row number, and the loop continues.
                    CommitIntermediate()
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
            If DataFromFile = True Then
                RenameFile(FilePath, "_ld" & Format(DateTime.Now, "ddMMyyy_HHmm"))
            End If
        End Try

    End Sub

    Protected Overridable Sub GetHelperData()

        Dim returnPersonnel As Boolean = m_Columns.ContainsKey(m_PersonnelName)

        Dim numtables As Integer = 3
        ' numtables is used as the array's upper bound, so 3 gives slots 0 to 3 for the dimension
        ' and account queries, and 4 adds slot 4 for personnel.
        If returnPersonnel Then numtables = numtables + 1

        Dim baseQuery As String = "SELECT Dimension_ID, Dimension_Code FROM terpDimensions WHERE Dimension_BOID="
        Dim querys(numtables) As String

        querys(0) = baseQuery & Portal.GetItemIDbyGUID("9b69d85e-2c93-4d7c-896b-155cb3eeb9a8")
        querys(1) = baseQuery & Portal.GetItemIDbyGUID("1a0c591f-1cdf-4543-a4d4-601d26dadc36")
        querys(2) = baseQuery & Portal.GetItemIDbyGUID("6ba77bfd-e42f-4560-91f6-2ae72961ecb4")
        querys(3) = "SELECT Account_ID, Account_InterfaceKey1 FROM terpAccounts"

        If returnPersonnel Then
            querys(4) = "SELECT Personnel_ID, Personnel_ShortName FROM terpPersonnels"
        End If

        Dim tables As Tools.Table() = Portal.GetTablesNoCacheUpdate(querys)

        m_tbDimensionFlag = tables(0)
        m_tbDimensionPriority = tables(1)
        m_tbDimensionType = tables(2)
        m_tbAccounts = tables(3)

        If returnPersonnel Then
            m_tbPersons = tables(4)
        End If

    End Sub

    Private Sub CreateUpdateItem(ByVal vals() As String, ByVal line As String)

        Dim Key As String = Trim(vals(CInt(m_Columns(m_KeyName))))

        ' The identity key joins the non-empty parts with ":"; for example, key A100 with relation
        ' A200 and person XY gives "A100:A200:XY", and with a blank relation it gives "A100:XY".
        Dim IdentifyKey As String = Key

        Dim Relation As String = ""
        If m_Columns.ContainsKey(m_AccountName) Then
            Relation = Trim(vals(CInt(m_Columns(m_AccountName))))
            If Not Relation = "" Then
                IdentifyKey = IdentifyKey & ":" & Relation
            End If
        End If

        Dim RelationPerson As String = ""
        If m_Columns.ContainsKey(m_PersonnelName) Then
            RelationPerson = Trim(vals(CInt(m_Columns(m_PersonnelName))))
            If Not RelationPerson = "" Then
                IdentifyKey = IdentifyKey & ":" & RelationPerson
            End If
        End If


        ' Relation Exists?

        If Not m_htExistingRelations.ContainsKey(Key) Then
            Dim q As String
            q = "SELECT terpAccountsRelations.*"
            ' UseFirst is 0 when the file's account is stored in the first field and 1 otherwise;
            ' the Account_InterfaceKey1 column always carries the other account's key, which is
            ' the value matched against Relation below.
            q = q & ", CASE WHEN (AccountRelation_First_Account_ID=a1.Account_ID) THEN 0 ELSE 1 END As UseFirst"
            q = q & ", CASE WHEN (AccountRelation_First_Account_ID=a1.Account_ID) THEN sa.Account_InterfaceKey1 ELSE fa.Account_InterfaceKey1 END As Account_InterfaceKey1"
            q = q & ", Personnel_ShortName"
            q = q & " FROM terpAccountsRelations "
            ' The OR join picks up relations that have the file's account on either side, so one
            ' cached table covers both directions.
            q = q & " INNER JOIN terpAccounts AS a1 ON (AccountRelation_First_Account_ID=a1.Account_ID OR AccountRelation_Second_Account_ID=a1.Account_ID)"
            q = q & " LEFT OUTER JOIN terpAccounts AS fa ON AccountRelation_First_Account_ID=fa.Account_ID "
            q = q & " LEFT OUTER JOIN terpAccounts AS sa ON AccountRelation_Second_Account_ID=sa.Account_ID"
            q = q & " LEFT OUTER JOIN terpPersonnels ON Personnel_ID=AccountRelation_Personnel_ID"

            q = q & " WHERE a1.Account_InterfaceKey1=" & CDBStr(Key)

            m_htExistingRelations(Key) = Portal.GetTableNoCacheUpdate(q)
        End If

        Dim tbExistingRelations As Tools.Table = CType(m_htExistingRelations(Key), Tools.Table)

        ' Search row
        Dim existingRowIndex As Integer = -1

        ' The row search uses both person and account when both are given, otherwise whichever one
        ' is present; if neither is present it stays -1, leaving only the mapping or a new item.
        If Not RelationPerson = "" AndAlso Not Relation = "" Then
            existingRowIndex = tbExistingRelations.GetMultiKeyIndex(New String() {"Personnel_ShortName", "Account_InterfaceKey1"}).GetRowIndex(New Object() {RelationPerson, Relation})
        ElseIf Not RelationPerson = "" Then
            existingRowIndex = tbExistingRelations.GetRowIndex(RelationPerson, "Personnel_ShortName")
        ElseIf Not Relation = "" Then
            existingRowIndex = tbExistingRelations.GetRowIndex(Relation, "Account_InterfaceKey1")
        End If

        Dim currentItemID As Long = MapToItemID("FILEIMPORT." & m_MappingObjectName, IdentifyKey)

        Dim bItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing
        Try

            Dim UseFirst As Boolean = (existingRowIndex >= 0) AndAlso CBool(tbExistingRelations.GetValue(existingRowIndex, "UseFirst"))
            Dim fAccountFieldName As String = "AccountRelation_First_Account_ID"
            Dim sAccountFieldName As String = "AccountRelation_Second_Account_ID"
            ' The field names are swapped so that fAccountFieldName always names the field holding
            ' the file's account; for example, a stored row with that account as second gets
            ' fAccountFieldName set to the second field.
            If UseFirst Then
                fAccountFieldName = "AccountRelation_Second_Account_ID"
                sAccountFieldName = "AccountRelation_First_Account_ID"
            End If

            If currentItemID = 0 AndAlso existingRowIndex < 0 Then
                bItem = m_BItem.CreateItem("85d6ff73-49e1-4da6-a86a-c7e786c0b822", True)
                ' Only new items get the file's account written here; opened items keep their
                ' stored account field.
                SetProperty(bItem.Properties(fAccountFieldName), CStr(GetItemIDByCode(Key, m_tbAccounts, "Account_ID", "Account_InterfaceKey1", "Account")))
            Else
                Dim ItemBOID As Long = 0
                If currentItemID <> 0 Then
                    ItemBOID = MapToItemBOID("FILEIMPORT." & m_MappingObjectName, IdentifyKey)
                Else
                    currentItemID = CLng(tbExistingRelations.GetValue(existingRowIndex, "AccountRelation_ID"))
                    ItemBOID = CLng(tbExistingRelations.GetValue(existingRowIndex, "AccountRelation_BOID"))
                End If
                bItem = m_BItem.OpenItem(currentItemID, ItemBOID, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite)
            End If

            Dim IndentityGUID As String = bItem.BusinessObject.GUID

            ' The personnel and other-account fields are written for both new and opened items,
            ' overwriting any stored values.
            If Not RelationPerson = "" Then SetProperty(bItem.Properties("AccountRelation_Personnel_ID"), CStr(GetItemIDByCode(RelationPerson, m_tbPersons, "Personnel_ID", "Personnel_ShortName", "Personnel")))
            If Not Relation = "" Then SetProperty(bItem.Properties(sAccountFieldName), CStr(GetItemIDByCode(Relation, m_tbAccounts, "Account_ID", "Account_InterfaceKey1", "Account")))

            ' The remaining file columns are applied after the relation fields and before the
            ' checks below.
            UpdateItem(vals, bItem, line)

            ' Exit Sub leaves without saving; Finally still closes the item, so an unresolved
            ' account discards all changes to it.
            If CLng(bItem.Properties(fAccountFieldName).Value) = 0 Then
                m_LogText.Append("Relation for Account '" & Key & "' not created/updated. Account not found.").Append(" - At " & m_LogAtRow).Append(vbCrLf)
                Exit Sub
            End If

            ' At least one side must resolve, either the other account or the personnel record; if
            ' both are 0 the item is discarded.
            If CLng(bItem.Properties(sAccountFieldName).Value) = 0 AndAlso CLng(bItem.Properties("AccountRelation_Personnel_ID").Value) = 0 Then
                m_LogText.Append("Relation for Account '" & Key & "' not created/updated. Relation '" & Relation & "' and/or '" & RelationPerson & "' not found.").Append(" - At " & m_LogAtRow).Append(vbCrLf)
                Exit Sub
            End If

            bItem.SaveAndCloseToDBScript(m_dbs, False)

            ' The mapping is added only for items that are still unsaved to the database, keyed by
            ' the identity key so that later runs reopen the same item.
            If bItem.ID = 0 Then
                AddMapping("FILEIMPORT." & m_MappingObjectName, IdentifyKey, bItem.GUID, IndentityGUID)
            End If
        Finally
            If Not bItem Is Nothing Then
                bItem.Close()
                bItem = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Copies every header column except the key and the two relation columns onto the item's
    ''' same-named property, logging columns that have no such property.
    ''' </summary>
    Protected Overridable Sub UpdateItem(ByVal vals() As String, ByVal bi As OblaTec.BW2Browser.BusinessObjects.BusinessItem, ByVal line As String)
        ' Hashtable enumeration does not follow the file's column order, so properties are set in
        ' no fixed order.
        For Each [single] As String In m_Columns.Keys
            Dim j As Integer = CInt(m_Columns([single]))
            If [single] <> m_KeyName AndAlso [single] <> m_AccountName AndAlso _
            [single] <> m_PersonnelName Then
                If bi.Properties.Exists([single]) Then
                    Select Case bi.Properties([single]).DataType
                        Case OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger
                            Dim pValue As String = Trim(vals(j))
                            Dim itemID As Long = 0
                            ' The matches are case-insensitive and checked in the order Type,
                            ' Flag, Priority; for example, "AccountRelation_Type_ID" with value
                            ' "X" is looked up by Dimension_Code in the type table.
                            If InStr([single], "_Type_", CompareMethod.Text) > 0 Then
                                itemID = GetItemIDByCode(pValue, m_tbDimensionType, "Dimension_ID", "Dimension_Code", [single])
                            ElseIf InStr([single], "_Flag_", CompareMethod.Text) > 0 Then
                                itemID = GetItemIDByCode(pValue, m_tbDimensionFlag, "Dimension_ID", "Dimension_Code", [single])
                            ElseIf InStr([single], "_Priority_", CompareMethod.Text) > 0 Then
                                itemID = GetItemIDByCode(pValue, m_tbDimensionPriority, "Dimension_ID", "Dimension_Code", [single])
                            Else
                                m_LogText.Append("Convert for '" & [single] & "' not implemented").Append(" - At " & m_LogAtRow).Append(vbCrLf)
                                ' ID or integer columns that have no recognised marker are logged
                                ' and left unchanged on the item.
                                Continue For
                            End If
                            bi.Properties([single]).ManagedValue = itemID
                        Case Else
                            ' Every other data type receives the trimmed text as is.
                            bi.Properties([single]).ManagedValue = Trim(vals(j))
                    End Select
                Else
                    m_LogText.Append("Property '" & [single] & "' not existing").Append(" - At " & m_LogAtRow).Append(vbCrLf)
                End If
            End If
        Next

    End Sub

End Class
End Namespace
