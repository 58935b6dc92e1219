' Reads item attribute definitions and their stored values from the database and copies, creates
' and translates them. Definitions come from GetAttributesStatement, which lists the attributes
' linked to one item in link sort order. GetAttribute turns each row into an Attribute structure,
' and GetAttributes collects them in a SortedList keyed by row position. The other methods use
' that list to add value columns to a Table, copy links and values, or replace stored IDs with
' captions. Several methods pair lists, tables and batched query results by index, so they rely on
' that list keeping query order.
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser

Namespace Attributes
    ''' <summary>
    ''' Holds only shared members, with no instance state. Every call gets its data through the
    ''' BusinessItem or Portal passed in.
    ''' </summary>
    Public Class AttributeManager

#Region "Structure Attribute"

        ''' <summary>
        ''' One attribute definition as GetAttribute builds it from a row of the
        ''' GetAttributesStatement query.
        ''' </summary>
        Public Structure Attribute
            ''' <summary>
            ''' Attribute ID (terpAttributes)
            ''' </summary>
            Public ID As Long
            ''' <summary>
            ''' Attribute BOID (tbw2BusinessObjects)
            ''' </summary>
            Public BOID As Long
            ''' <summary>
            ''' Unique only among the attributes of one GetAttributes call. A repeated name gets a
            ''' number suffix, and browsable attributes also get "_ID". Other methods use it as a
            ''' table column name and as a lookup key.
            ''' </summary>
            Public Name As String
            ''' <summary>
            ''' Column type for the attribute's value column. It is forced to tInteger whenever
            ''' BrowseGUID is set.
            ''' </summary>
            Public DataType As OblaTec.BW2Global.DataTypeEnum
            ''' <summary>
            ''' Attribute_Datatype as stored, except that type 6 is rewritten to 5.
            ''' </summary>
            Public PropertyDataType As BusinessProperty.BusinessPropertyDataTypeEnum
            ''' <summary>
            ''' Empty unless the attribute is type 5 or 6. Its presence makes the attribute hold an
            ''' item ID rather than text.
            ''' </summary>
            Public BrowseGUID As String
            ''' <summary>
            ''' Filter for the browse list. It is filled only for type 6 and bounds
            ''' Dimension_Custom1_Item_ID to the attribute's BO ID.
            ''' </summary>
            Public BrowseRestriction As String
            ''' <summary>
            ''' Row position plus one in the definition query. This is the key under which
            ''' GetAttributes stores the structure.
            ''' </summary>
            Public Order As Integer
            ''' <summary>
            ''' Copy of the CaptionNN field that matches the user's current language code from "01"
            ''' to "05". Any other code leaves it Nothing.
            ''' </summary>
            Public CurrentCaption As String
            Public Caption01 As String
            Public Caption02 As String
            Public Caption03 As String
            Public Caption04 As String
            Public Caption05 As String
        End Structure

#End Region

#Region "Structure AttributeValue"

        Public Structure AttributeValue
            ''' <summary>
            ''' Attribute Value ID (terpAttributesValues)
            ''' </summary>
            Public ID As Long
            ''' <summary>
            ''' Attribute Value BOID (tbw2BusinessObjects)
            ''' </summary>
            Public BOID As Long
            ''' <summary>
            ''' Definition the value belongs to, as found by name in GetAttributeValue.
            ''' </summary>
            Public Attribute As Attribute
            ''' <summary>
            ''' Item that owns the value, matched against AttributeValue_Item_ID.
            ''' </summary>
            Public ItemID As Long
            Public Value As String
        End Structure

#End Region

#Region "Shared"

#Region "Attributes"

#Region "Shared function AddAttributesInfo(BusinessItem, Table, String) As SortedList"

        ''' <summary>
        ''' Adds two columns per attribute to ToTable: one named after the attribute and one named
        ''' after it plus "_IDColumn". It fills them from terpAttributesValues by matching each
        ''' row's TableIDColumn value to AttributeValue_Item_ID. It returns the attribute list so
        ''' RemoveAttributesInfo can drop the same columns later.
        ''' </summary>
        Public Shared Function AddAttributesInfo(ForBItem As BusinessItem, ToTable As Table, TableIDColumn As String, Optional Restriction As String = "") As SortedList
            Dim colAttributes As SortedList

            colAttributes = GetAttributes(ForBItem, Restriction)

            ' One statement per attribute, sent together through GetTables. Result table i
            ' therefore belongs to attribute i of the sorted list. With no attributes the bound is
            ' -1 and the array is empty.
            Dim Stms(colAttributes.Count - 1) As String
            Dim Tabs() As Table
            For i As Integer = 0 To colAttributes.Count - 1
                Dim stAttrib As Attribute = CType(colAttributes.GetByIndex(i), Attribute)
                Stms(i) = "SELECT AttributeValue_ID, AttributeValue_Item_ID, AttributeValue_Value FROM terpAttributesValues WHERE AttributeValue_Attribute_ID = " & stAttrib.ID
            Next
            Tabs = ForBItem.Portal.GetTables(Stms)

            For i As Integer = 0 To colAttributes.Count - 1
                Dim stAttrib As Attribute = CType(colAttributes.GetByIndex(i), Attribute)
                ' The "_IDColumn" column receives the AttributeValue_ID of the matched row. This
                ' lets callers tell an existing value record from a missing one.
                ToTable.Columns.Add(stAttrib.Name, stAttrib.DataType)
                ToTable.Columns.Add(stAttrib.Name & "_IDColumn", 0)

                Dim ValuesTable As Table = Tabs(i)
                For t As Integer = 0 To ToTable.RowCount - 1
                    Dim Value As String = ""
                    Dim valID As Long = -1

                    ' GetRowIndex finds the value row whose AttributeValue_Item_ID equals this
                    ' row's item ID. The range check treats any index outside the table as no
                    ' value.
                    Dim valRowIndex As Integer = ValuesTable.GetRowIndex(CLng(ToTable.GetValue(t, TableIDColumn)), "AttributeValue_Item_ID")
                    If valRowIndex >= 0 AndAlso valRowIndex < ValuesTable.RowCount Then
                        Value = ValuesTable.GetValue(valRowIndex, "AttributeValue_Value")
                        valID = ValuesTable.GetValue(valRowIndex, "AttributeValue_ID")
                    End If

                    ' -1 marks no value record, so rows without a stored value keep the column's
                    ' default.
                    If valID <> -1 Then
                        ToTable.SetValue(t, stAttrib.Name & "_IDColumn", valID)
                    End If

                    If Value <> "" Then
                        ToTable.SetValue(t, stAttrib.Name, Value)
                    End If
                Next
            Next

            Return colAttributes
        End Function

        ''' <summary>
        ''' Variant that takes an already loaded definition table and fetches all values for all
        ''' attributes and rows in a single joined query. Every added column is a string. A second
        ''' "_BrowseGUID" column holds the GUID of the browse object for type 5 and 6 attributes.
        ''' TranslateAttributeValues with a language later reads that column.
        ''' </summary>
        Public Shared Function AddAttributesInfo(BItem As BusinessItem, AttributesTable As Table, ToTable As Table, TableIDColumn As String) As SortedList
            Dim colAttributes As SortedList
            colAttributes = GetAttributes(BItem.Portal, AttributesTable)

            ' Builds a comma list for the IN clause. For example, IDs 4, 9 and 12 give "4,9,12".
            Dim ColAttribIDs As String = ""
            For Each Key As Object In colAttributes.Keys
                Dim stAttrib As Attribute = CType(colAttributes(Key), Attribute)
                If ColAttribIDs = "" Then
                    ColAttribIDs = stAttrib.ID
                Else
                    ColAttribIDs &= "," & stAttrib.ID
                End If
            Next

            ' Reads the item IDs as strings straight from TableIDColumn and joins them the same
            ' way.
            Dim ColItemIDs As String = ""
            For t As Integer = 0 To ToTable.RowCount - 1
                Dim ItemID As String = ToTable.GetValue(t, TableIDColumn)
                If ColItemIDs = "" Then
                    ColItemIDs = ItemID
                Else
                    ColItemIDs &= "," & ItemID
                End If
            Next

            Dim AttributesQueryStm As String
            AttributesQueryStm = "SELECT Attribute_Datatype, AttributeValue_ID, AttributeValue_Item_ID, AttributeValue_Value, Attribute_ID, COALESCE(Attribute_BusinessObject_ID, Attribute_Characteristic_ID) AS Attribute_BO_ID "
            AttributesQueryStm &= "FROM terpAttributesValues INNER JOIN terpAttributes ON AttributeValue_Attribute_ID = Attribute_ID "
            AttributesQueryStm &= "WHERE Attribute_ID IN (" & ColAttribIDs & ") AND AttributeValue_Item_ID IN (" & ColItemIDs & ")"

            Dim AttribValuesTable As Table = Nothing
            ' The query runs only when both lists are filled. If either list is empty, no
            ' attributes or no rows exist, so the loops below that read AttribValuesTable do not
            ' run.
            If ColAttribIDs <> "" AndAlso ColItemIDs <> "" Then
                AttribValuesTable = BItem.Portal.GetTable(AttributesQueryStm)
            End If

            For i As Integer = 0 To colAttributes.Count - 1
                Dim stAttrib As Attribute = CType(colAttributes.GetByIndex(i), Attribute)
                ToTable.Columns.Add(stAttrib.Name, DataTypeEnum.tString)
                ToTable.Columns.Add(stAttrib.Name & "_BrowseGUID", DataTypeEnum.tString)

                For t As Integer = 0 To ToTable.RowCount - 1
                    Dim Value As String = ""
                    Dim ValueGUID As String = ""

                    ' Linear scan of the joined result. The first row matching both the attribute
                    ' and the item wins, and Exit For stops the search.
                    For r As Integer = 0 To AttribValuesTable.RowCount - 1
                        If CLng(AttribValuesTable.GetValue(r, "Attribute_ID")) = stAttrib.ID AndAlso CLng(AttribValuesTable.GetValue(r, "AttributeValue_Item_ID")) = CLng(ToTable.GetValue(t, TableIDColumn)) Then
                            Value = AttribValuesTable.GetValue(r, "AttributeValue_Value")

                            Dim stDataType As BusinessProperty.BusinessPropertyDataTypeEnum
                            ' Uses the raw stored type, so type 6 is still distinct here even
                            ' though GetAttribute has rewritten it to 5 in the definition.
                            stDataType = AttribValuesTable.GetValue(r, "Attribute_Datatype")
                            Select Case stDataType
                                Case 5 'Characteristics
                                    ' Both types resolve Attribute_BO_ID, taken as COALESCE of the
                                    ' business object and characteristic IDs, into an item GUID.
                                    ValueGUID = BItem.Portal.GetItemGUIDbyID(CLng(AttribValuesTable.GetValue(r, "Attribute_BO_ID")))
                                Case 6 'CustomDimension
                                    Dim ValueID As Long
                                    ValueID = AttribValuesTable.GetValue(r, "Attribute_BO_ID")
                                    ValueGUID = BItem.Portal.GetItemGUIDbyID(ValueID)
                            End Select
                            Exit For
                        End If
                    Next

                    If Value <> "" Then
                        ToTable.SetValue(t, stAttrib.Name, Value)
                    End If
                    If ValueGUID <> "" Then
                        ToTable.SetValue(t, stAttrib.Name & "_BrowseGUID", ValueGUID)
                    End If
                Next
            Next

            Return colAttributes
        End Function

#End Region

        ''' <summary>
        ''' Removes the value and "_IDColumn" columns that the first AddAttributesInfo overload
        ''' added. It checks each column before deleting it, so calling it twice or with a partial
        ''' table is tolerated. A null or empty list returns at once.
        ''' </summary>
        Friend Shared Sub RemoveAttributesInfo(FromTable As Table, Attributes As SortedList)
            If Attributes Is Nothing OrElse Attributes.Count <= 0 Then Return

            For Each Key As Object In Attributes.Keys
                Dim stAttrib As Attribute = CType(Attributes(Key), Attribute)

                If FromTable.Columns.Exists(stAttrib.Name) Then FromTable.Columns.Delete(FromTable.Columns.Column(stAttrib.Name))
                If FromTable.Columns.Exists(stAttrib.Name & "_IDColumn") Then FromTable.Columns.Delete(FromTable.Columns.Column(stAttrib.Name & "_IDColumn"))
            Next
        End Sub

#Region "Shared Sub TranslateValues(Table, Portal, String, String)"

        ''' <summary>
        ''' Replaces numeric IDs in ValueColumn with the item's medium text from the portal cache.
        ''' Rows are skipped when BusinessObjectColumn is 0, because no linked object means the
        ''' value is plain text. Rows are also skipped when the value is empty or not numeric. The
        ''' method does nothing if either column is missing.
        ''' </summary>
        Private Shared Sub TranslateValues(ByVal Table As Table, ByVal Portal As Portal, ByVal BusinessObjectColumn As String, ByVal ValueColumn As String)
            If Table.Columns.Exists(BusinessObjectColumn) = False Then Exit Sub
            If Table.Columns.Exists(ValueColumn) = False Then Exit Sub

            For i As Integer = 0 To Table.RowCount - 1
                Dim BOID As Long = Table.GetValue(i, BusinessObjectColumn)
                If BOID = 0 Then Continue For

                Dim ValueID As String = Table.GetValue(i, ValueColumn)
                If ValueID = "" Then Continue For
                If IsNumeric(ValueID) = False Then Continue For

                Dim Value As String = Portal.Cache.GetItemTextMedium(CLng(ValueID))
                Table.SetValue(i, ValueColumn, Value)
            Next
        End Sub

#End Region

#Region "Shared Function GetAttributesStatement(Long) As String"

        ''' <summary>
        ''' Builds the definition query for one item. The LEFT join keeps attributes that have no
        ''' caption row. The INNER join keeps only attributes linked to the item. ORDER BY
        ''' ItemAttribute_SortOrder fixes the row order that GetAttributes turns into Order keys.
        ''' </summary>
        Public Shared Function GetAttributesStatement(ForAttributeItemID As Long, Optional Restriction As String = "") As String
            Dim Query As String = "SELECT *, Caption_ID, COALESCE(Attribute_BusinessObject_ID, Attribute_Characteristic_ID) AS Attribute_BO_ID "
            Query &= "FROM terpAttributes "
            Query &= "LEFT OUTER JOIN terpCaptions ON Caption_ID = Attribute_ID "
            Query &= "INNER JOIN terpItemsAttributes ON Attribute_ID = ItemAttribute_Attribute_ID "
            Query &= "WHERE ItemAttribute_Item_ID = " & ForAttributeItemID
            ' The restriction is wrapped in parentheses so that an OR inside it cannot widen the
            ' item filter.
            If Restriction <> "" Then Query &= " AND (" & Restriction & ")"
            Query &= " ORDER BY ItemAttribute_SortOrder"
            Return Query
        End Function

#End Region

#Region "Shared Function GetAttributes(...)"

        ''' <summary>
        ''' Reads the attributes linked to the item itself, using its own ID.
        ''' </summary>
        Friend Shared Function GetAttributes(ByVal FromBItem As BusinessItem, ByVal Restriction As String) As SortedList
            Return GetAttributes(FromBItem, FromBItem.ID, Restriction)
        End Function

        Friend Shared Function GetAttributes(ByVal BItem As BusinessItem, ByVal AttributeItemID As Long, ByVal Restriction As String) As SortedList
            Dim Query As String = GetAttributesStatement(AttributeItemID, Restriction)
            Dim Table As Table = BItem.Portal.GetTable(Query)
            Return GetAttributes(BItem.Portal, Table)
        End Function

        ''' <summary>
        ''' Converts each definition row into an Attribute keyed by Order, which is row index plus
        ''' one. The keys are unique and rise with query order, so GetByIndex(i) returns the
        ''' attribute from row i. The AttribNames table is shared across rows so that duplicate
        ''' names get distinct suffixes.
        ''' </summary>
        Private Shared Function GetAttributes(ByVal Portal As Portal, ByVal Table As Table) As SortedList
            Dim Attributes As New SortedList
            Dim AttribNames As New Hashtable

            For i As Integer = 0 To Table.RowCount - 1
                Dim stAttrib As Attribute = GetAttribute(Portal, AttribNames, Table, i)
                Attributes.Add(stAttrib.Order, stAttrib)
            Next

            Return Attributes
        End Function

        ''' <summary>
        ''' Builds one Attribute from a definition row and records its final base name in
        ''' AttribNames. Callers must pass the same Hashtable for all rows of one list, or duplicate
        ''' names will not be renamed.
        ''' </summary>
        Public Shared Function GetAttribute(ByVal Portal As Portal, ByVal AttribNames As Hashtable, ByVal Table As Table, ByVal RowIndex As Integer) As Attribute
            Dim AttribName As String
            AttribName = Table.GetValue(RowIndex, "Attribute_Name")
            ' Finds the first unused numeric suffix. Three rows named "Color" become "Color",
            ' "Color1" and "Color2".
            If AttribNames.ContainsKey(AttribName) Then
                Dim n As Integer = 1
                While AttribNames.ContainsKey(AttribName & n)
                    n += 1
                End While
                AttribName &= n
            End If
            ' The name is stored before "_ID" is appended, so later duplicates are checked against
            ' the base name.
            AttribNames.Add(AttribName, AttribName)

            Dim ptType As BusinessProperty.BusinessPropertyDataTypeEnum
            Dim BrowseGUID As String, BrowseRestriction As String
            Dim BOID As Long

            ptType = Table.GetValue(RowIndex, "Attribute_Datatype")
            BrowseGUID = ""
            BrowseRestriction = ""
            BOID = Table.GetValue(RowIndex, "Attribute_BO_ID")
            ' Type 5 browses the object given by Attribute_BO_ID. Type 6 becomes type 5 with a
            ' fixed browse GUID and a restriction on that ID. Both therefore end up as browsable
            ' type 5 attributes.
            If ptType = 5 Then 'Characteristics
                BrowseGUID = Portal.GetItemGUIDbyID(BOID)
            ElseIf ptType = 6 Then 'CustomDimension
                ptType = 5 'Characteristics
                BrowseGUID = "a7afc62b-fb05-4091-bbcc-63167e72f73b"
                BrowseRestriction = "Dimension_Custom1_Item_ID <> 0 AND Dimension_Custom1_Item_ID = " & BOID
            End If

            Dim DataType As DataTypeEnum
            DataType = BusinessItem.DatatypeFromPropertyType(ptType)
            ' Browsable attributes store an item ID, so the column becomes an integer and its name
            ' gains "_ID". "Color" thus becomes "Color_ID".
            If BrowseGUID <> "" Then
                DataType = DataTypeEnum.tInteger
                AttribName &= "_ID"
            End If

            Dim stAttrib As New Attribute
            stAttrib.ID = Table.GetValue(RowIndex, "Attribute_ID")
            stAttrib.BOID = Table.GetValue(RowIndex, "Attribute_BOID")
            stAttrib.Name = AttribName
            stAttrib.PropertyDataType = ptType
            stAttrib.DataType = DataType
            stAttrib.Order = RowIndex + 1
            stAttrib.BrowseGUID = BrowseGUID
            stAttrib.BrowseRestriction = BrowseRestriction

            stAttrib.Caption01 = Table.GetValue(RowIndex, "Caption_Caption01")
            stAttrib.Caption02 = Table.GetValue(RowIndex, "Caption_Caption02")
            stAttrib.Caption03 = Table.GetValue(RowIndex, "Caption_Caption03")
            stAttrib.Caption04 = Table.GetValue(RowIndex, "Caption_Caption04")
            stAttrib.Caption05 = Table.GetValue(RowIndex, "Caption_Caption05")
            ' CurrentLanguage is matched as a two-character code. Codes outside "01" to "05" leave
            ' CurrentCaption unset.
            Select Case Portal.User.CurrentLanguage
                Case "01" : stAttrib.CurrentCaption = stAttrib.Caption01
                Case "02" : stAttrib.CurrentCaption = stAttrib.Caption02
                Case "03" : stAttrib.CurrentCaption = stAttrib.Caption03
                Case "04" : stAttrib.CurrentCaption = stAttrib.Caption04
                Case "05" : stAttrib.CurrentCaption = stAttrib.Caption05
            End Select

            Return stAttrib
        End Function

#End Region

#Region "Shared Sub CopyAttributes(BusinessItem, Long, String)"

        ''' <summary>
        ''' Links ToID to the same attributes as FromBItem, optionally filtered by Restriction. Sort
        ''' orders are renumbered 1, 2, 3 and so on in source order. All links are queued into one
        ''' DBScript and executed together. Nothing is written when no attributes match.
        ''' </summary>
        Public Shared Sub CopyAttributes(ByVal FromBItem As BusinessItem, ByVal ToID As Long, Optional ByVal Restriction As String = "")
            Dim Attributes As SortedList
            Attributes = GetAttributes(FromBItem, Restriction)
            If Attributes.Count <= 0 Then Exit Sub

            Dim DBS As DBScript = FromBItem.Portal.CreateDBScript
            ' The script opens a transaction and commits on execute, so the links are written as
            ' one unit.
            DBS.AddBeginTransaction()
            DBS.AddCommitAllTransactionsOnExecute()
            Dim pOrder As Integer = 1
            For Each Key As Object In Attributes.Keys
                Dim stAttrib As AttributeManager.Attribute
                stAttrib = CType(Attributes(Key), AttributeManager.Attribute)

                ' A new item is created for each attribute, and its ItemAttribute_ properties link
                ' ToID to the attribute at position pOrder.
                Dim BItem As BusinessItem = FromBItem.CreateItem("959e06f0-d48b-4da1-aeb6-d024d1756f22", True)
                BItem.Properties("ItemAttribute_Item_ID").Value = ToID
                BItem.Properties("ItemAttribute_Attribute_ID").Value = stAttrib.ID
                BItem.Properties("ItemAttribute_SortOrder").Value = pOrder
                BItem.SaveAndCloseToDBScript(DBS, True)

                pOrder += 1
            Next

            ' Dispose runs even when Execute throws, so the script is always released.
            Try
                DBS.Execute()
            Finally
                DBS.Dispose()
            End Try
        End Sub

#End Region

#Region "Shared Sub CopyAttributeValues(...)"

        ''' <summary>
        ''' Shortcut for the case where source and target share the same attribute definitions.
        ''' </summary>
        Friend Shared Sub CopyAttributeValues(ByVal BItem As BusinessItem, ByVal DBS As DBScript, ByVal AttributeItemID As Long, ByVal FromID As Long, ByVal NewItemGUID As String, ByVal Restriction As String)
            CopyAttributeValues(BItem, DBS, AttributeItemID, FromID, NewItemGUID, AttributeItemID, Restriction)
        End Sub

        ''' <summary>
        ''' Copy Attribute Values from the old Attribute Item to the New Attribute Item
        ''' </summary>
        ''' <param name="BItem">Business Item</param>
        ''' <param name="DBS">DBScript requesting the copy</param>
        ''' <param name="AttributeItemID">Old Attribute Item ID</param>
        ''' <param name="FromID">ID of the Item to check for the Attribute Values</param>
        ''' <param name="NewItemGUID">GUID of the Item to receive the Attribute Values</param>
        ''' <param name="NewAttributeItemID">New Attribute Item ID</param>
        ''' <param name="Restriction"></param>
        ''' <remarks></remarks>
        Public Shared Sub CopyAttributeValues(ByVal BItem As BusinessItem, ByVal DBS As DBScript, ByVal AttributeItemID As Long, ByVal FromID As Long, ByVal NewItemGUID As String, ByVal NewAttributeItemID As Long, ByVal Restriction As String)
            ' Serves both as a flag and as the upper bound of the statement array. A value of 0
            ' means one query, and 1 adds a query for the new definitions.
            Dim bDiffItemID As Integer = 0
            If AttributeItemID <> NewAttributeItemID Then
                bDiffItemID = 1
            End If

            Dim Stements(bDiffItemID) As String
            Stements(0) = GetAttributesStatement(AttributeItemID, Restriction)
            If bDiffItemID = 1 Then
                Stements(1) = GetAttributesStatement(NewAttributeItemID, Restriction)
            End If

            Dim Tables() As Table
            Tables = BItem.Portal.GetTables(Stements)

            Dim Attributes As SortedList, NewAttributes As SortedList = Nothing

            ' Old and new lists are paired by position i. This relies on both definition queries
            ' returning the attributes in the same sort order.
            Attributes = GetAttributes(BItem.Portal, Tables(0))
            If bDiffItemID = 1 Then
                NewAttributes = GetAttributes(BItem.Portal, Tables(1))
            End If

            ' The statement array is reused for one value query per attribute, batched through
            ' GetTables so that ValueTables(i) matches attribute i.
            ReDim Stements(Attributes.Count - 1)
            Dim ValueTables() As Table
            For i As Integer = 0 To Attributes.Count - 1
                Dim stAttrib As AttributeManager.Attribute
                stAttrib = CType(Attributes.GetByIndex(i), AttributeManager.Attribute)
                Stements(i) = "SELECT AttributeValue_Value FROM terpAttributesValues WHERE AttributeValue_Attribute_ID = " & stAttrib.ID & " AND AttributeValue_Item_ID = " & FromID
            Next
            ValueTables = BItem.Portal.GetTables(Stements)

            For i As Integer = 0 To Attributes.Count - 1
                Dim stAttrib As AttributeManager.Attribute
                stAttrib = CType(Attributes.GetByIndex(i), AttributeManager.Attribute)

                Dim Value As String = ""
                ' Only the first stored value is read. Missing tables, missing rows and null
                ' values all count as empty, and empty values are not copied.
                If Not ValueTables(i) Is Nothing AndAlso ValueTables(i).RowCount > 0 Then
                    Value = ValueTables(i).GetValue(0, "AttributeValue_Value")
                    If Value Is Nothing Then Value = ""
                End If
                If Value <> "" Then
                    Dim BItem2 As BusinessItem
                    BItem2 = BItem.CreateItem("99fc0115-6c27-4814-aa85-a6a510da0922", True)
                    If NewAttributes Is Nothing Then
                        BItem2.Properties("AttributeValue_Attribute_ID").Value = stAttrib.ID
                    Else
                        ' With different definitions, the value is saved against the attribute at
                        ' the same position in the new list.
                        BItem2.Properties("AttributeValue_Attribute_ID").Value = CType(NewAttributes.GetByIndex(i), AttributeManager.Attribute).ID
                    End If
                    ' The target item is passed as a ResolveID built from NewItemGUID instead of a
                    ' numeric ID.
                    BItem2.Properties("AttributeValue_Item_ID").Value = New ResolveID(New Global.Nortavex.ObjectModel.ItemUniqueId(NewItemGUID))
                    BItem2.Properties("AttributeValue_Value").Value = Value
                    If NewAttributes Is Nothing Then
                        ' Row i of the definition table is the link row for attribute i, because
                        ' Order is row index plus one. Its ItemAttribute_ID ties the value to that
                        ' link.
                        BItem2.Properties("AttributeValue_ItemAttribute_ID").Value = Tables(0).GetValue(i, "ItemAttribute_ID")
                    Else
                        BItem2.Properties("AttributeValue_ItemAttribute_ID").Value = Tables(1).GetValue(i, "ItemAttribute_ID")
                    End If

                    ' Only queued into the caller's DBScript. Execution and the transaction are
                    ' left to the caller.
                    BItem2.SaveAndCloseToDBScript(DBS, False)
                End If
            Next
        End Sub

#End Region

#Region "Shared Sub CleanAttributeValues(Table)"

        ''' <summary>
        ''' Delete Attributes having the same Attribute_ID in different rows and 0 as ID
        ''' </summary>
        Public Shared Sub CleanAttributeValues(Table As Table)
            ' Needs both ID columns. An empty table or one missing either column is left
            ' unchanged.
            If Table.RowCount <= 0 OrElse Table.Columns.Exists("AttributeValue_ID") = False OrElse Table.Columns.Exists("Attribute_ID") = False Then Exit Sub

            ' Find the Rows of the AttributeValues with ID 0
            Dim AttributeIDBlankRecordDictionary As New Hashtable
            ' DeleteRow shifts later rows. The original index is kept in a temporary column so
            ' that each recorded row can still be found after earlier deletions.
            Table.Columns.Add("tmpRowIndex", DataTypeEnum.tInteger)
            For t As Integer = 0 To Table.RowCount - 1
                Table.SetValue(t, "tmpRowIndex", t)  'Simply copy the Index because rows will disappear
                Dim ValueID As Long = Table.GetValue(t, "AttributeValue_ID")
                If ValueID = 0 Then
                    Dim AttributeID As Long = Table.GetValue(t, "Attribute_ID")
                    ' Keeps one zero-ID row per attribute. If an attribute has several, the last
                    ' one seen overwrites earlier entries.
                    AttributeIDBlankRecordDictionary(AttributeID) = t
                End If
            Next

            If AttributeIDBlankRecordDictionary.Count <= 0 Then GoTo CleanUp

            ' Find all the Blank Value that are duplicated (same Attribute present more than once)
            Dim AttributesToDeleteDictionary As New Hashtable
            For t As Integer = 0 To Table.RowCount - 1
                Dim AttributeID As Long = Table.GetValue(t, "Attribute_ID")
                ' A zero-ID row is marked for deletion only when the same attribute also has a row
                ' with a real ID. For example, rows (Attribute 7, ID 0) and (Attribute 7, ID 42)
                ' remove the first row. A lone (Attribute 9, ID 0) row stays.
                If AttributeIDBlankRecordDictionary.ContainsKey(AttributeID) AndAlso CLng(Table.GetValue(t, "AttributeValue_ID")) <> 0 Then
                    AttributesToDeleteDictionary(AttributeID) = AttributeIDBlankRecordDictionary(AttributeID)
                End If
            Next

            If AttributesToDeleteDictionary.Count <= 0 Then GoTo CleanUp

            ' Delete the duplicated Attributes with 0 as ID
            For Each Key As Object In AttributesToDeleteDictionary.Keys
                Dim rowIndex As Integer = AttributesToDeleteDictionary(Key)
                ' Turns the stored original index into the current position by looking it up in
                ' tmpRowIndex.
                rowIndex = Table.GetRowIndex(rowIndex, "tmpRowIndex")
                If rowIndex >= 0 AndAlso rowIndex < Table.RowCount Then
                    Table.DeleteRow(rowIndex)
                End If
            Next

' Every exit path after the column was added arrives here, so the temporary column is always
' removed.
CleanUp:
            Table.Columns.Delete(Table.Columns.Column("tmpRowIndex"))
        End Sub

#End Region

#Region "Shared Sub TranslateAttributeValues(...)"

        ''' <summary>
        ''' Replaces numeric attribute values with item text for rows whose Attribute_BO_ID is set.
        ''' </summary>
        Public Shared Sub TranslateAttributeValues(ByVal Table As Table, ByVal Portal As Portal)
            TranslateValues(Table, Portal, "Attribute_BO_ID", "AttributeValue_Value")
        End Sub

        ''' <summary>
        ''' Replaces the ID in each attribute column with that item's caption in Language. It works
        ''' on a Table filled by the second AddAttributesInfo overload. Any column ending in
        ''' "_BrowseGUID" with a non-empty value marks the column before it, for example "Color_ID"
        ''' for "Color_ID_BrowseGUID", as holding an item ID.
        ''' </summary>
        Public Shared Sub TranslateAttributeValues(ByVal Table As Table, ByVal Portal As Portal, ByVal Language As String)
            Dim ItemsIDSList As String = ""

            Dim coltmpAttributes As Hashtable = New Hashtable
            For i As Integer = 0 To Table.RowCount - 1
                For nCol As Integer = 0 To Table.Columns.Count - 1
                    Dim colName As String = Table.Columns.Column(nCol).Name
                    If colName.EndsWith("_BrowseGUID") Then
                        Dim colValue As String = Table.GetValue(i, nCol)
                        If colValue <> "" Then
                            Dim Attrib As String
                            Attrib = colName.Substring(0, colName.IndexOf("_BrowseGUID"))
                            Dim lID As Long = Table.GetValue(i, Attrib)
                            ' The key stores row and column as "row¦||¦column", for example
                            ' "3¦||¦Color_ID". It is split again after the caption query. The
                            ' value read from that column must convert to Long.
                            coltmpAttributes.Add(i & "¦||¦" & Attrib, lID)
                            ' Pads the list with commas to avoid duplicate IDs. For "5,12",
                            ' checking ",5,12," for ",12," finds it, so 12 is not added again.
                            If ("," & ItemsIDSList & ",").IndexOf("," & lID & ",") < 0 Then
                                If ItemsIDSList = "" Then
                                    ItemsIDSList = lID
                                Else
                                    ItemsIDSList &= "," & lID
                                End If
                            End If
                        End If
                    End If
                Next
            Next

            ' The language must be exactly two digits, such as "02", because it is concatenated
            ' into the column name Caption_Caption02.
            If ItemsIDSList <> "" AndAlso Language Like "##" Then
                Dim itemsCaptions As Table = Portal.GetTable("Select Item_ID, Caption_Caption" & Language & " AS Caption FROM tbw2Items INNER JOIN terpCaptions ON Caption_ID = Item_ID WHERE Item_ID IN (" & ItemsIDSList & ")")
                For Each Key As Object In coltmpAttributes.Keys
                    Dim stKey As String = Key
                    ' The separator "¦||¦" has four characters, so the column name starts at
                    ' indexOfkey + 4 and the row number is the text before it.
                    Dim indexOfkey As Integer = stKey.IndexOf("¦||¦")
                    Dim stCaptionID As String = coltmpAttributes(Key)
                    Dim stcaptionIndex As Integer = itemsCaptions.GetRowIndex(CLng(stCaptionID), "Item_ID")
                    If stcaptionIndex >= 0 AndAlso stcaptionIndex < itemsCaptions.RowCount Then
                        Table.SetValue(CInt(stKey.Substring(0, indexOfkey)), stKey.Substring(indexOfkey + 4), itemsCaptions.GetValue(stcaptionIndex, "Caption"))
                    End If
                Next
            End If
        End Sub

#End Region

#Region "Shared Sub GetDistinctAttributeValues(...)"

        ''' <summary>
        ''' Collects the distinct non-empty values that the items in IDs hold for any attribute of
        ''' FromID. The item IDs are the Hashtable's values, not its keys. The result has no defined
        ''' order because it comes from a Hashtable. With no matches it is an empty array.
        ''' </summary>
        Public Shared Function GetDistinctAttributeValues(ByVal BItem As BusinessItem, ByVal FromID As Long, ByVal IDs As Hashtable, Optional ByVal Restriction As String = "") As String()
            Dim Attributes As SortedList
            Dim Values As New Hashtable
            Attributes = GetAttributes(BItem, FromID, Restriction)

            For Each Key As Object In Attributes.Keys
                Dim stAttrib As Attribute = CType(Attributes(Key), Attribute)
                ' Loads every value row of the attribute once. Each item is then looked up in
                ' memory through GetAttributeValue.
                Dim Table As Table = BItem.Portal.GetTable("SELECT * FROM terpAttributesValues WHERE AttributeValue_Attribute_ID = " & stAttrib.ID)

                For Each CurID As Object In IDs.Keys
                    Dim Value As String = GetAttributeValue(Table, IDs.Item(CurID))
                    If Value <> "" AndAlso Values.ContainsKey(Value) = False Then
                        Values.Add(Value, Value)
                    End If
                Next
            Next

            Dim stValues() As String
            ReDim stValues(Values.Count - 1)
            Values.Keys.CopyTo(stValues, 0)
            Return stValues
        End Function

        ''' <summary>
        ''' Returns the value of the first row for ItemID, or "" when no row matches.
        ''' </summary>
        Private Shared Function GetAttributeValue(ByVal Values As Table, ByVal ItemID As Long) As String
            Dim Value As String = ""
            Dim rowIndex As Integer
            rowIndex = Values.GetRowIndex(ItemID, "AttributeValue_Item_ID")
            If rowIndex >= 0 AndAlso rowIndex < Values.RowCount Then
                Value = Values.GetValue(rowIndex, "AttributeValue_Value")
            End If
            Return Value
        End Function

#End Region

#Region "Shared Function GetAttributeValue(ByVal BItem As BusinessItem, ByVal Attributes As SortedList, ByVal AttributeName As String, ByVal AttributeItemID As Long, ByVal ItemID As Long) As AttributeValue"

        ''' <summary>
        ''' Finds an attribute by its final name, which may include a suffix such as "Color1" or
        ''' "Color_ID", and returns its value for ItemID. If the name is not in the list, an empty
        ''' structure is returned. If no value row exists yet, one is created and saved at once with
        ''' an empty value, and its new IDs are returned.
        ''' </summary>
        Public Shared Function GetAttributeValue(ByVal BItem As BusinessItem, ByVal Attributes As SortedList, ByVal AttributeName As String, ByVal AttributeItemID As Long, ByVal ItemID As Long) As AttributeValue
            Dim stAttrib As New Attribute
            Dim stAttribValue As New AttributeValue
            Dim bFound As Boolean

            bFound = False
            For Each Key As Object In Attributes.Keys
                stAttrib = CType(Attributes(Key), Attribute)
                If stAttrib.Name = AttributeName Then
                    bFound = True
                    Exit For
                End If
            Next

            If bFound = True Then
                stAttribValue.Attribute = stAttrib
                stAttribValue.ItemID = ItemID

                Dim Table As Table
                Table = BItem.Portal.GetTable("SELECT * FROM terpAttributesValues WHERE AttributeValue_Attribute_ID = " & stAttrib.ID & " AND AttributeValue_Item_ID = " & stAttribValue.ItemID)
                If Table.RowCount <= 0 Then
                    Dim CurrentBItem As BusinessItem = Nothing
                    Try
                        CurrentBItem = BItem.CreateItem("99fc0115-6c27-4814-aa85-a6a510da0922", True)
                        ' Silent is set before saving. The ItemAttribute_ID link comes from the
                        ' terpItemsAttributes row joining AttributeItemID to this attribute.
                        CurrentBItem.Silent = True
                        CurrentBItem.Properties("AttributeValue_Attribute_ID").Value = stAttrib.ID
                        CurrentBItem.Properties("AttributeValue_Item_ID").Value = ItemID
                        CurrentBItem.Properties("AttributeValue_ItemAttribute_ID").Value = CLng(BItem.GetSQLValue("SELECT ItemAttribute_ID FROM terpItemsAttributes WHERE ItemAttribute_Item_ID = " & AttributeItemID & " And ItemAttribute_Attribute_ID = " & stAttrib.ID))
                        CurrentBItem.Save()

                        stAttribValue.ID = CurrentBItem.ID
                        stAttribValue.BOID = CurrentBItem.BusinessObject.ID
                        stAttribValue.Value = ""
                    Catch ex As Exception
                        BItem.Portal.Trace.Log(ex, BItem)

                    Finally
                        ' The created item is closed whether the save succeeded or failed.
                        If Not CurrentBItem Is Nothing Then
                            CurrentBItem.Close()
                            CurrentBItem = Nothing
                        End If
                    End Try
                Else
                    ' If several rows exist, only the first row is used.
                    stAttribValue.ID = Table.GetValue(0, "AttributeValue_ID")
                    stAttribValue.BOID = Table.GetValue(0, "AttributeValue_BOID")
                    stAttribValue.Value = Table.GetValue(0, "AttributeValue_Value")
                End If

            End If

            Return stAttribValue
        End Function

#End Region

#Region "Shared Sub TranslateAttributeValuesRanges(Table, Portal)"

        ''' <summary>
        ''' Same translation as TranslateAttributeValues, applied to the AttributeValueRange_Value
        ''' column.
        ''' </summary>
        Public Shared Sub TranslateAttributeValuesRanges(ByVal Table As Table, ByVal Portal As Portal)
            TranslateValues(Table, Portal, "Attribute_BO_ID", "AttributeValueRange_Value")
        End Sub

#End Region

#Region "Shared Sub CreateAttributeValueRange(...)"

        ''' <summary>
        ''' Queues a new range value row for ItemID and attribute ID into DBS. Its sort order is one
        ''' more than the highest stored for the item, so a stored maximum of 3 gives 4. Entries in
        ''' Properties are applied last and overwrite any property set before, including the sort
        ''' order.
        ''' </summary>
        Public Shared Sub CreateAttributeValueRange(ByVal BItem As BusinessItem, ByVal DBS As DBScript, ByVal ID As Long, ByVal ItemID As Long, Optional ByVal Properties As Hashtable = Nothing)
            Dim saveBItem As BusinessItem = BItem.CreateItem("62240a1c-6555-49fd-af04-c6ac0e83f25e", False)
            saveBItem.Properties("AttributeValueRange_Attribute_ID").Value = ID
            saveBItem.Properties("AttributeValueRange_Item_ID").Value = ItemID

            Dim dblSortOrder As Double
            dblSortOrder = CDbl(BItem.GetSQLValue("SELECT Max(AttributeValueRange_SortOrder) FROM terpAttributesValuesRanges WHERE AttributeValueRange_Item_ID = " & ItemID))
            saveBItem.Properties("AttributeValueRange_SortOrder").Value = dblSortOrder + 1

            If Properties Is Nothing = False Then
                For Each Property_Key As Object In Properties.Keys
                    saveBItem.Properties(Property_Key).Value = Properties(Property_Key)
                Next
            End If

            saveBItem.SaveAndCloseToDBScript(DBS, False)
        End Sub

        ''' <summary>
        ''' Same pattern for an item-attribute link. The new link is placed after the item's highest
        ''' ItemAttribute_SortOrder, and optional properties override the defaults before the item
        ''' is queued into DBS.
        ''' </summary>
        Friend Shared Sub CreateItemAttribute(ByVal BItem As BusinessItem, ByVal DBS As DBScript, ByVal AttributeID As Long, ByVal ItemID As Long, Optional ByVal Properties As Hashtable = Nothing)
            Dim saveBItem As BusinessItem = BItem.CreateItem("959e06f0-d48b-4da1-aeb6-d024d1756f22", False)
            saveBItem.Properties("ItemAttribute_Attribute_ID").Value = AttributeID
            saveBItem.Properties("ItemAttribute_Item_ID").Value = ItemID

            Dim dblSortOrder As Double
            dblSortOrder = CDbl(BItem.GetSQLValue("SELECT Max(ItemAttribute_SortOrder) FROM terpItemsAttributes WHERE ItemAttribute_Item_ID = " & ItemID))
            saveBItem.Properties("ItemAttribute_SortOrder").Value = dblSortOrder + 1

            If Properties Is Nothing = False Then
                For Each Property_Key As Object In Properties.Keys
                    saveBItem.Properties(Property_Key).Value = Properties(Property_Key)
                Next
            End If

            saveBItem.SaveAndCloseToDBScript(DBS, False)
        End Sub

#End Region

#End Region

#End Region
    End Class
End Namespace
