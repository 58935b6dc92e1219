' Defines three sales-document line item types. The rounding line takes its product, variant,
' code, tax code, financial account and cost unit from one product found by a fixed GUID, and sets
' quantity, price dimension and unit factor to 1. The sum line keeps a runtime inverted checkbox
' in step with the stored IncludeInSum flag. When that flag changes on a saved row, it queues
' three things into the caller's DBScript: an update that copies the flag to every descendant
' item, an update event for those rows, and a refresh of the document amounts. The text line adds
' nothing to its base.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Wizards
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Business

Namespace Sales.Documents.Items
    ''' <exclude/>
    <ComponentModel.Description("Sales document rounding difference record.")>
    Public Class [RoundingDiff]
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Runs after the base create, so the item's properties exist before these defaults are
        ''' written into them.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            Dim Rounding_Product_ID As Long = Portal.GetItemIDbyGUID("82873266-8dba-4fe4-8624-aab871989ecc")
            ' Product and variant both get the same ID, the one looked up above.
            Me.Properties.Item("SalesDocumentItem_Product_ID").Value = Rounding_Product_ID
            Me.Properties.Item("SalesDocumentItem_ProductVariant_ID").Value = Rounding_Product_ID
            ' The bracketed field templates are resolved through the portal cache against that one
            ' item, so code, tax code, account and cost unit all come from the same product.
            Me.Properties.Item("SalesDocumentItem_ProductCode").Value = Portal.Cache.GetItemTextFormatted(Rounding_Product_ID, "[{Product_Code}]")
            Me.Properties.Item("SalesDocumentItem_Taxcode_ID").Value = CLng(Portal.Cache.GetItemTextFormatted(Rounding_Product_ID, "[{ProductVariantPrize_Sales_Taxcode_ID}]"))
            Me.Properties.Item("SalesDocumentItem_FinancialAccount_ID").Value = CLng(Portal.Cache.GetItemTextFormatted(Rounding_Product_ID, "[{ProductVariantPrize_Sales_FinancialAccount_ID}]"))
            Me.Properties.Item("SalesDocumentItem_CostUnit_ID").Value = CLng(Portal.Cache.GetItemTextFormatted(Rounding_Product_ID, "[{ProductVariant_Sales_CostUnit_ID}]"))
            Me.Properties.Item("SalesDocumentItem_Quantity").Value = 1
            Me.Properties.Item("SalesDocumentItem_PrizeDimension").Value = 1
            Me.Properties.Item("SalesDocumentItem_UnitFactor").Value = 1
        End Sub

    End Class

    ''' <exclude/>
    Public Class [Sum]
        Inherits SalesPurchaseBase.Documents.Items.SumBase

        Public Const BusinessObjectGuid As String = "cca7a878-b47d-4e41-a2e5-b859a1147deb"

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            ' The inverted flag starts as the negation of the stored flag, so its checkbox shows
            ' the opposite state from the first moment. For example, IncludeInSum True gives
            ' Runtime_InvertedIncludeInSum False. It is added after MyBase.OnCreate so that
            ' SalesDocumentItem_IncludeInSum can already be read.
            Me.Properties.Add("Runtime_InvertedIncludeInSum",
                              BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean,
                              True, Infos.PropertyInfo.ContentType.ctNormal).Value = Not CBool(Properties.Item("SalesDocumentItem_IncludeInSum").Value)
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            Dim control As Forms.Control = Me.Host.Control("InputIsVariant")
            If control IsNot Nothing Then
                ' The control is hidden when there is no parent, and shown only when the parent's
                ' business object GUID equals this fixed value.
                control.Visible = Me.Parent IsNot Nothing AndAlso Me.Parent.BusinessObject.GUID = "eb55afa4-b8e9-4e7f-904a-01f8ed52baed"
            End If
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            ' The two cases mirror each other: changing either property writes the negation of its
            ' new value into the other one through ManagedValue.
            Select Case sender.Name
                Case "Runtime_InvertedIncludeInSum"
                    'SalesInvoiceItem_IncludeInSum has InvertedCheckBoxLinkedname defined, 
                    'so it's OnPropertyChanged will be triggered, when it's updated via ManagedValue
                    Me.Properties.Item("SalesDocumentItem_IncludeInSum").ManagedValue = Not CBool(sender.Value)
                Case "SalesDocumentItem_IncludeInSum"
                    Me.Properties.Item("Runtime_InvertedIncludeInSum").ManagedValue = Not CBool(sender.Value)
            End Select
        End Sub

        Protected Overrides Sub OnSaveInternal(dbs As Database.DBScript, propertyResolver As System.Collections.Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)
            ' A row with ID 0 never cascades and never triggers an amount refresh.
            If Not Me.ID = 0 Then
                If Me.Properties.Item("SalesDocumentItem_IncludeInSum").HasChanged Then
                    ' The cascade is queued before the refresh, so in script order the child flags
                    ' are written before the amounts are recalculated.
                    IncludeChildrenInSum(dbs, Me.ID, CBool(Me.Properties.Item("SalesDocumentItem_IncludeInSum").Value))
                    'refresh sales document amounts
                    'use base class static method - It handles Sales and Purchase
                    SalesPurchaseBase.Documents.DocumentBase.RefreshAmounts(dbs, "Sales", CLng(Me.Properties.Item("SalesDocumentItem_SalesDocument_ID").Value).ToString())
                End If
            End If
        End Sub

        ''' <summary>
        ''' Queues a recursive CTE. The anchor picks the direct children of id, and each recursive
        ''' step adds the items whose parent was already found, so descendants at any depth are
        ''' collected but the item itself is not. For example, item 10 with child 11 and grandchild
        ''' 12 yields rows 11 and 12 in result set LinesToBeUpdated. The id is a Long, so only
        ''' digits enter the SQL.
        ''' </summary>
        Public Shared Sub IncludeChildrenInSum(dbs As Database.DBScript, id As Long, includeInSum As Boolean)
            Dim strDB_SQL As String = "WITH CTE (BOID, ID) AS ("
            strDB_SQL &= "    SELECT"
            strDB_SQL &= "        SalesDocumentItem_BOID AS BOID,"
            strDB_SQL &= "        SalesDocumentItem_ID"
            strDB_SQL &= "    FROM terpSalesDocumentsItems"
            strDB_SQL &= "    WHERE SalesDocumentItem_Parent_SalesDocumentItem_ID = " & id
            strDB_SQL &= "    UNION ALL"
            strDB_SQL &= "    SELECT"
            strDB_SQL &= "        terpSalesDocumentsItems.SalesDocumentItem_BOID AS BOID,"
            strDB_SQL &= "        terpSalesDocumentsItems.SalesDocumentItem_ID"
            strDB_SQL &= "    FROM CTE"
            strDB_SQL &= "    INNER JOIN terpSalesDocumentsItems ON terpSalesDocumentsItems.SalesDocumentItem_Parent_SalesDocumentItem_ID = CTE.ID"
            strDB_SQL &= ") "
            strDB_SQL &= "SELECT"
            strDB_SQL &= "    BOID,"
            strDB_SQL &= "    ID "
            strDB_SQL &= "FROM CTE"
            dbs.AddSelect("LinesToBeUpdated", strDB_SQL)

            'Update IncludeInSum for all childnodes that were found in Select
            strDB_SQL = "UPDATE terpSalesDocumentsItems SET SalesDocumentItem_IncludeInSum = "
            ' The Boolean becomes the literal 1 or 0 in the SQL text.
            If includeInSum Then
                strDB_SQL &= 1
            Else
                strDB_SQL &= 0
            End If
            ' The placeholder refers to the ID column of LinesToBeUpdated, so that select must be
            ' queued before this update.
            strDB_SQL &= " WHERE SalesDocumentItem_ID = [{ForEach.ResultSet.LinesToBeUpdated.ID}]"
            dbs.AddSQL(strDB_SQL)

            'update olap references - post Server Event Type: DocumentPeriodChanged
            With Portal.CurrentInstance
                ' Posts an update event with the same per-row ID placeholder and a BOID
                ' placeholder, tied to the rows selected above.
                .PostServerEvent(dbs, OblaTec.BW2Global.ServerEventEnum.UpdateEvent, "[{ForEach.ResultSet.LinesToBeUpdated.ID}]", "[{ForEachOther.BOID}]", Long.MaxValue, Long.MaxValue, "", "")
            End With

        End Sub
    End Class
    ''' <exclude/>
    Public Class [Text]
        Inherits SalesPurchaseBase.Documents.Items.TextBase

    End Class

End Namespace
