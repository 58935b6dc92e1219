' Builds a tabular data set describing a document, with columns drawn from configured SQL queries,
' linked items and the document's own properties, and registers the document actions on the
' templates menu. FillTable starts a fresh table, then FillPropertyTables adds the rows and copies
' row-wise query results, and FillListTables folds list queries into text columns. Values are
' written to every existing row, so rows must be added before any field is set.
' AddDocumentInfoColumn keeps column names unique by adding a numeric suffix.
Imports System.Xml
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.DataSourceDefinitions
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser
Imports Nortavex.Connectivity.Exchange
Imports Nortavex.Shared
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports MailBee
Imports Nortavex.DigitalSignature

Partial Public Class BusinessSuiteBase
    Inherits BusinessItem

    ''' <summary>
    ''' Adds four document actions to the menu item named "TemplatesMenu", none shown in the toolbar
    ''' and all available for every control type; when that menu item is absent nothing is added.
    ''' </summary>
    Private Shared Sub AddTemplateActions(ByVal SharedActions As BW2Browser.BusinessObjects.SharedActions, ByVal BOInfo As Infos.BusinessObjectInfo)
        Dim menu As Tools.MenuItem = SharedActions.MenuItem.FindMenuItem("TemplatesMenu")
        If menu IsNot Nothing Then
            SharedActions.AddActionToMenu(menu, "document:documentwizard", "CreateDocument", "documentwizard", "", Nothing, ActionInfo.ActionShowInToolbar.No, ActionInfo.ControlActionAvailability.All)
            SharedActions.AddActionToMenu(menu, "document:attachfiles", "Document_Attachment", "Document_Attachment", "", Nothing, ActionInfo.ActionShowInToolbar.No, ActionInfo.ControlActionAvailability.All)
            SharedActions.AddActionToMenu(menu, "document:attachdocumentlinks", "Document_Link", "Document_Link", "", Nothing, ActionInfo.ActionShowInToolbar.No, ActionInfo.ControlActionAvailability.All)
            SharedActions.AddActionToMenu(menu, "document:attachscans", "BusinessObject_e0dc9b8e-5983-42b7-ab5d-8fa802c549b7", "ClbScannedDocuments", "", Nothing, ActionInfo.ActionShowInToolbar.No, ActionInfo.ControlActionAvailability.All)
        End If
    End Sub

    ''' <summary>
    ''' Finds a free column name by appending the first unused counter to the requested name. For
    ''' example, if "Amount" and "Amount1" exist, this adds "Amount2". The caller must use the
    ''' returned column's Name, because it can differ from ColName.
    ''' </summary>
    Private Shared Function AddDocumentInfoColumn(ByVal di As DocumentInfo, ByVal ColName As String, ByVal ColDataType As OblaTec.BW2Global.DataTypeEnum) As Column
        If di.Table.Columns.Exists(ColName) Then
            Dim Index As Integer = 1
            Do While di.Table.Columns.Exists(ColName & Index)
                Index = Index + 1
            Loop
            Return di.Table.Columns.Add(ColName & Index, ColDataType)
        Else
            Return di.Table.Columns.Add(ColName, ColDataType)
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when the XML definition has no FromStatements node, so callers must check
    ''' for Nothing; otherwise it returns one result table per non-empty child element.
    ''' </summary>
    Private Shared Function GetXMLTables(ByVal di As DocumentInfo, ByVal XMLDef As XMLFile, ByVal FromStatements As String) As Table()
        Dim n As XmlNode = XMLDef.GetNode(FromStatements, "")
        If n IsNot Nothing Then
            ' The keys are a running counter, so the sorted order is the document order of the
            ' non-empty elements.
            Dim SortList As SortedList = New SortedList
            Dim Item As Integer
            Dim SQLs As String()
            For i As Integer = 0 To n.ChildNodes.Count - 1 Step 1
                If TypeOf n.ChildNodes(i) Is XmlElement Then
                    Dim SQL As String = CType(n.ChildNodes(i), XmlElement).InnerText
                    ' Empty elements are skipped without taking a key, so the counter stays
                    ' contiguous from 0.
                    If SQL <> "" Then
                        SortList.Add(Item, SQL)
                        Item = Item + 1
                    End If
                End If
            Next
            ' With no statements this is ReDim SQLs(-1), which gives a zero-length array.
            ReDim SQLs(SortList.Count - 1)
            For i As Integer = 0 To SortList.Count - 1 Step 1
                Dim SQL As String = CType(SortList.GetByIndex(i), String)
                ' Each statement passes through the item's ReplaceSQL before all of them go to the
                ' portal in a single GetTables call.
                SQLs(i) = di.BItem.ReplaceSQL(SQL, True, Nothing, False)
            Next
            Return di.BItem.Portal.GetTables(SQLs)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Each list query becomes two text columns on di.Table, named from the query's last column.
    ''' The vertical column joins rows with line breaks, and the horizontal column joins rows with
    ''' ", ".
    ''' </summary>
    Private Shared Sub FillListTables(ByVal di As DocumentInfo, ByVal XMLDef As XMLFile)
        Dim Tables As Table() = GetXMLTables(di, XMLDef, "ListSQLStatements")
        If Tables IsNot Nothing Then
            ' This guarantees at least one row when FillPropertyTables produced none, because the
            ' concatenated values below are written only to rows that already exist.
            If di.Table.RowCount <= 0 Then
                di.Table.Rows.Add(1)
            End If
            For i As Integer = 0 To Tables.GetUpperBound(0) Step 1
                Dim Table As Table = Tables(i)
                If Table Is Nothing Then
                    Continue For
                End If
                ' The last column's name is taken as the base name before any related column is
                ' added to the table.
                Dim TableName As String = Table.Columns.Column(Table.Columns.Count - 1).Name
                ' Both target columns are created even when the query returns no rows, so an empty
                ' result still yields empty strings.
                Dim VertColName As String = AddDocumentInfoColumn(di, TableName & "_Vertical", DataTypeEnum.tString).Name
                Dim HoriColName As String = AddDocumentInfoColumn(di, TableName & "_Horizontal", DataTypeEnum.tString).Name
                Dim VertString As String = ""
                Dim HoriString As String = ""
                If Table.RowCount > 0 Then
                    For ci As Integer = 0 To Table.Columns.Count - 1 Step 1
                        Dim ColumnName As String = Table.Columns.Column(ci).Name
                        ' Each "_ID" column gets a related medium-text column. All of them share
                        ' the name TableName_Medium, so the first one adds the column and later
                        ' ones refresh it.
                        If ColumnName.EndsWith("_ID") Then
                            Dim MediumName As String = TableName & "_Medium"
                            If Table.Columns.Exists(MediumName) Then
                                ' The For upper bound was evaluated once, so this loop does not
                                ' revisit the column it adds.
                                Table.Columns.RefreshRelated(MediumName, ColumnName, Table.Columns.Column(MediumName).Index, "Medium", ColumnName, di.BItem.Portal, "", DataTypeEnum.tString)
                            Else
                                Table.Columns.AddRelated(MediumName, ColumnName, "Medium", ColumnName, di.BItem.Portal, "", DataTypeEnum.tString)
                            End If
                        End If
                    Next
                    For ri As Integer = 0 To Table.RowCount - 1 Step 1
                        Dim RowStringVert As String = ""
                        Dim RowStringHori As String = ""
                        ' Only string columns contribute text, joined with single spaces. For
                        ' example, rows ("A","B") and ("C","") give "A B" + vbNewLine + "C"
                        ' vertically and "A B, C" horizontally.
                        For ci As Integer = 0 To Table.Columns.Count - 1 Step 1
                            Dim Col As Column = Table.Columns.Column(ci)
                            If Col.DataType = DataTypeEnum.tString Then
                                Dim Value As String = Table.GetValue(ri, ci)
                                If Value <> "" Then
                                    If RowStringVert <> "" Then
                                        RowStringVert = RowStringVert & " "
                                    End If
                                    If RowStringHori <> "" Then
                                        RowStringHori = RowStringHori & " "
                                    End If
                                    RowStringVert = RowStringVert & Value
                                    RowStringHori = RowStringHori & Value
                                End If
                            End If
                        Next
                        ' Rows whose string cells are all empty add no separator, so no blank
                        ' lines or stray commas appear.
                        If RowStringVert <> "" Then
                            If VertString <> "" Then
                                VertString = VertString & vbNewLine
                            End If
                            VertString = VertString & RowStringVert
                        End If
                        If RowStringHori <> "" Then
                            If HoriString <> "" Then
                                HoriString = HoriString & ", "
                            End If
                            HoriString = HoriString & RowStringHori
                        End If
                    Next
                End If
                ' The same aggregated string is written into every row of di.Table.
                For ri As Integer = 0 To di.Table.RowCount - 1 Step 1
                    di.Table.SetValue(ri, VertColName, VertString)
                    di.Table.SetValue(ri, HoriColName, HoriString)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' The number of rows in di.Table is the largest row count among the property queries, and at
    ''' least 1. Row r of each query is copied into row r, so cells past a shorter query's last row
    ''' keep their defaults.
    ''' </summary>
    Private Shared Sub FillPropertyTables(ByVal di As DocumentInfo, ByVal XMLDef As XMLFile, ByVal ExtractionLanguageID As Long)
        Dim Tables As Table() = GetXMLTables(di, XMLDef, "PropertySQLStatements")
        If Tables IsNot Nothing Then
            Dim Count As Integer = 1
            For i As Integer = 0 To Tables.GetUpperBound(0) Step 1
                Dim Table As Table = Tables(i)
                If Table Is Nothing Then
                    Continue For
                End If
                If Table.RowCount > 0 Then
                    Count = Math.Max(Count, Table.RowCount)
                End If
            Next
            di.Table.Rows.Add(Count)
            Dim LanguageNumber As Integer = 0
            If ExtractionLanguageID <> 0 Then
                ' The text that the cache returns for the language item is converted with CInt.
                ' Text that is not numeric throws here, and FillTable catches it.
                LanguageNumber = CInt(di.BItem.Portal.Cache.GetItemText(ExtractionLanguageID, "[{Dimension_Name}]"))
            End If
            For i As Integer = 0 To Tables.GetUpperBound(0) Step 1
                Dim Table As Table = Tables(i)
                If Table Is Nothing Then
                    Continue For
                End If
                Table.LanguageNumber = LanguageNumber
                ' TranslateTable runs before the column map is built, so the added
                ' _Short/_Medium/_Long text columns are copied as well.
                TranslateTable(di, Table)
                ' Maps each source column name to the name actually created in di.Table, which may
                ' carry a numeric suffix when several queries share a column name.
                Dim HT As Hashtable = New Hashtable
                For ci As Integer = 0 To Table.Columns.Count - 1 Step 1
                    Dim Col As Column = Table.Columns.Column(ci)
                    HT(Col.Name) = AddDocumentInfoColumn(di, Col.Name, Col.DataType).Name
                Next
                For r As Integer = 0 To Table.RowCount - 1 Step 1
                    For c As Integer = 0 To Table.Columns.Count - 1 Step 1
                        Dim Value As Object = Table.GetValue(r, c)
                        di.Table.SetValue(r, CStr(HT(Table.Columns.Column(c).Name)), Value)
                    Next
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Replaces any previous table. Property queries run first because they create the rows that
    ''' the list columns are written into. Any exception is logged and shown to the user, and
    ''' whatever was filled up to that point stays in di.Table.
    ''' </summary>
    Private Shared Sub FillTable(ByVal di As DocumentInfo, ByVal XMLDef As XMLFile, ByVal ExtractionLanguageID As Long)
        Try
            di.Table = New Table

            FillPropertyTables(di, XMLDef, ExtractionLanguageID)
            FillListTables(di, XMLDef)
        Catch ex As System.Exception
            di.BItem.Portal.Trace.Log(ex, di.BItem)
            di.BItem.MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' Collects the distinct non-zero item IDs linked to this document. BOIDs receives a parallel
    ''' array of each item's business object ID.
    ''' </summary>
    Private Shared Function GetDocumentRelatedItemIDs(ByVal di As DocumentInfo, ByRef BOIDs As Long()) As Long()
        Dim ht As New Hashtable
        Dim Table As Table = di.BItem.Portal.GetTable("SELECT DocumentLink_Item_ID FROM terpDocumentsLinks WHERE DocumentLink_Document_ID=" & di.BItem.ID)
        For r As Integer = 0 To Table.RowCount - 1 Step 1
            Dim Item_ID As Long = Table.GetValue(r, "DocumentLink_Item_ID")
            If Item_ID <> 0 Then
                ' Keying the Hashtable by item ID removes duplicate links.
                ht(Item_ID) = di.BItem.Portal.GetItemBOID(Item_ID)
            End If
        Next
        Dim IDs() As Long
        ReDim IDs(ht.Count - 1)
        ' A Hashtable enumerates Keys and Values in the same order, so IDs(i) and BOIDs(i) belong
        ' together.
        ht.Keys.CopyTo(IDs, 0)
        ReDim BOIDs(ht.Count - 1)
        ht.Values.CopyTo(BOIDs, 0)
        Return IDs
    End Function

    ''' <summary>
    ''' For every column ending in "_ID", adds or refreshes three related text columns with the
    ''' suffixes _Short, _Medium and _Long. The For bound is fixed at loop start, so the added
    ''' columns are not scanned.
    ''' </summary>
    Private Shared Sub TranslateTable(ByVal di As DocumentInfo, ByVal Table As Table)
        If Table Is Nothing Then
            Exit Sub
        End If
        For Col As Integer = 0 To Table.Columns.Count - 1 Step 1
            Dim ColName As String = Table.Columns.Column(Col).Name
            If ColName.EndsWith("_ID") = True Then
                For Each Format As String In {"Short", "Medium", "Long"}
                    Dim RelatedTextColumn As String = ColName & "_" & Format
                    If Table.Columns.Exists(RelatedTextColumn) = True Then
                        Table.Columns.RefreshRelated(RelatedTextColumn, ColName, Table.Columns.Column(RelatedTextColumn).Index, Format, ColName, di.BItem.Portal, "", DataTypeEnum.tString)
                    Else
                        Table.Columns.AddRelated(RelatedTextColumn, ColName, Format, ColName, di.BItem.Portal, "", DataTypeEnum.tString)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Properties are visited in sorted name order, so the columns are created alphabetically. A
    ''' Mode that is not listed below adds nothing.
    ''' </summary>
    Private Shared Sub FillProperties(ByVal di As DocumentInfo, ByVal BItem As BusinessItem, ByVal Mode As LinkMode)
        Dim PropNames As String() = BItem.Properties.GetNames
        Array.Sort(PropNames)
        For i As Integer = 0 To PropNames.GetUpperBound(0) Step 1
            Dim PropName As String = PropNames(i)
            Select Case Mode
                Case LinkMode.OnlyStandardProperties, LinkMode.OnlyStandardProperties
                    ' A name without an underscore, or one that starts with an underscore, is
                    ' always included. Otherwise the property is skipped when the character before
                    ' the first underscore is '2'. For example, "Document_Title" is kept and
                    ' "Document2_Note" is skipped.
                    Dim Index As Integer = PropName.IndexOf("_"c)
                    If Index <= 0 Then
                        FillPropertyDocumentInfo(di, BItem.Properties(PropName))
                    Else
                        Dim c As Char = PropName(Index - 1)
                        If c <> "2"c Then
                            FillPropertyDocumentInfo(di, BItem.Properties(PropName))
                        End If
                    End If
                Case LinkMode.AllProperties
                    FillPropertyDocumentInfo(di, BItem.Properties(PropName))
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Creates the column only if it is missing, as a boolean column for boolean properties and as
    ''' a string column otherwise. Then it writes Value into every existing row, so nothing is
    ''' stored when the table has no rows yet.
    ''' </summary>
    Private Shared Sub AddDocumentInfoField(ByVal di As DocumentInfo, ByVal Name As String, ByVal Value As Object, Optional ByVal DataType As BusinessProperty.BusinessPropertyDataTypeEnum = BusinessProperty.BusinessPropertyDataTypeEnum.tString)
        If di.Table Is Nothing Then
            Exit Sub
        End If
        If Not di.Table.Columns.Exists(Name) Then
            If DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
                di.Table.Columns.Add(Name, DataTypeEnum.tBoolean)
            Else
                di.Table.Columns.Add(Name, DataTypeEnum.tString)
            End If
        End If
        For i As Integer = 0 To di.Table.RowCount - 1 Step 1
            di.Table.SetValue(i, Name, Value)
        Next
    End Sub

    ''' <summary>
    ''' Browse-linked properties get three extra text columns filled from the portal cache. Their
    ''' own column receives the display value only when the ID is 0 or not cached, and stays Nothing
    ''' otherwise.
    ''' </summary>
    Private Shared Sub FillPropertyDocumentInfo(ByVal di As DocumentInfo, ByVal bp As BusinessProperty)
        If di.Table Is Nothing Then
            Exit Sub
        End If
        Dim Value As Object = Nothing
        If bp.BrowseGUID <> "" Then
            Dim Item_ID As Long = bp.Value
            If Item_ID = 0 OrElse Not di.BItem.Portal.Cache.IsCached(Item_ID) Then
                Value = bp.DisplayValue("", "")
            End If
            Dim ShortColName As String = bp.Name & "_Short"
            Dim MediumColName As String = bp.Name & "_Medium"
            Dim LongColName As String = bp.Name & "_Long"
            If Not di.Table.Columns.Exists(ShortColName) Then
                di.Table.Columns.Add(ShortColName, DataTypeEnum.tString)
            End If
            If Not di.Table.Columns.Exists(MediumColName) Then
                di.Table.Columns.Add(MediumColName, DataTypeEnum.tString)
            End If
            If Not di.Table.Columns.Exists(LongColName) Then
                di.Table.Columns.Add(LongColName, DataTypeEnum.tString)
            End If
            ' An ID of 0 writes empty strings, so the three text columns are always present and
            ' defined.
            For i As Integer = 0 To di.Table.RowCount - 1 Step 1
                If Item_ID = 0 Then
                    di.Table.SetValue(i, ShortColName, "")
                    di.Table.SetValue(i, MediumColName, "")
                    di.Table.SetValue(i, LongColName, "")
                Else
                    di.Table.SetValue(i, ShortColName, di.BItem.Portal.Cache.GetItemTextShort(Item_ID))
                    di.Table.SetValue(i, MediumColName, di.BItem.Portal.Cache.GetItemTextMedium(Item_ID))
                    di.Table.SetValue(i, LongColName, di.BItem.Portal.Cache.GetItemTextLong(Item_ID))
                End If
            Next
        Else
            If (bp.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tID) AndAlso (bp.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tString) Then
                ' Booleans keep their raw value to match the boolean column that
                ' AddDocumentInfoField creates. Other types apart from ID and string are written
                ' as their formatted display value.
                If bp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
                    Value = bp.Value
                Else
                    Value = bp.DisplayValue("", "")
                End If
            End If
        End If
        AddDocumentInfoField(di, bp.Name, Value, bp.DataType)
    End Sub

    ''' <summary>
    ''' Silently does nothing when the item has no property with that name.
    ''' </summary>
    Private Shared Sub FillPropertyDocumentInfo(ByVal di As DocumentInfo, ByVal BItem As BusinessItem, ByVal PropName As String)
        If BItem.Properties.Exists(PropName) Then
            FillPropertyDocumentInfo(di, BItem.Properties(PropName))
        End If
    End Sub

    ''' <summary>
    ''' Runs only for items that have Document_DocumentType_ID. It fills the document-type group
    ''' columns, all of the item's properties, and the three Document_Editing* fields.
    ''' </summary>
    Private Shared Sub FillDocumentProperties(ByVal di As DocumentInfo, ByVal Mode As LinkMode)
        If di.BItem.Properties.Exists("Document_DocumentType_ID") = True Then
            Dim DocumentType_ID As Long = di.BItem.Properties("Document_DocumentType_ID").Value
            ' Without a document type, the three group-dimension fields are still created with
            ' empty values, using the same names that the branch below produces from the
            ' DocumentType_Group_Dimension_ID property.
            If DocumentType_ID = 0 Then
                AddDocumentInfoField(di, "DocumentType_Group_Dimension_ID_Short", "")
                AddDocumentInfoField(di, "DocumentType_Group_Dimension_ID_Medium", "")
                AddDocumentInfoField(di, "DocumentType_Group_Dimension_ID_Long", "")
            Else
                Dim DocumentTypeItem As BusinessItem = di.BItem.OpenItem(DocumentType_ID, BusinessItem.OpenStyle.Normal, Nothing)
                Try
                    FillPropertyDocumentInfo(di, DocumentTypeItem.Properties("DocumentType_Group_Dimension_ID"))
                Finally
                    DocumentTypeItem.Close()
                    DocumentTypeItem = Nothing
                End Try
            End If

            FillProperties(di, di.BItem, Mode)
            Dim Revision As String = di.BItem.Properties("Document_Revision").Value
            Dim EditingVersion As String
            ' In edit mode the revision is increased by one and marked with "*". For example,
            ' version "2" and revision "3" give EditingRevision "4" and EditingVersion "2/4*", and
            ' an empty revision with no version gives "1*".
            If di.Edit Then
                If Revision = "" Then
                    Revision = "0"
                End If
                ' CInt needs a numeric revision string, which is why an empty revision is first
                ' replaced by "0".
                Revision = CStr(CInt(Revision) + 1)
                EditingVersion = ""
                If CStr(di.BItem.Properties("Document_Version").Value) <> "" Then
                    EditingVersion = EditingVersion & CStr(di.BItem.Properties("Document_Version").Value)
                End If
                If EditingVersion <> "" Then
                    EditingVersion = EditingVersion & "/"
                End If
                EditingVersion = EditingVersion & Revision
                EditingVersion = EditingVersion & "*"
                AddDocumentInfoField(di, "Document_EditingRevision", Revision)
                AddDocumentInfoField(di, "Document_EditingFlag", "*")
                AddDocumentInfoField(di, "Document_EditingVersion", EditingVersion)
            Else
                AddDocumentInfoField(di, "Document_EditingRevision", Revision)
                AddDocumentInfoField(di, "Document_EditingFlag", "")
                EditingVersion = ""
                If CStr(di.BItem.Properties("Document_Version").Value) <> "" Then
                    EditingVersion = EditingVersion & CStr(di.BItem.Properties("Document_Version").Value)
                End If
                If Revision <> "" Then
                    If EditingVersion <> "" Then
                        EditingVersion = EditingVersion & "/"
                    End If
                    EditingVersion = EditingVersion & Revision
                End If
                AddDocumentInfoField(di, "Document_EditingVersion", EditingVersion)
            End If
        End If
    End Sub

End Class
