' Imports product variants keyed by ProductVariant_Code, after first importing the products they
' belong to from the same sheet. OnImport builds a column map from the columns prefixed "product_"
' or "product2_", and from those prefixed "#" with the "#" removed. It runs
' ExcelImportVariantProducts over that map, which records each imported Product_Code with its item
' GUID in a shared dictionary. Each variant row then gets its product either by a Product_Code
' lookup or, for a product written in this same run, by a ResolveID built from that dictionary.
' New products and new variants are flagged as requiring activation.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace ImportExport.FromExcel
    Public Class ExcelImportProductVariants
        Inherits ImportBase

        ''' <summary>
        ''' Maps Product_Code to the GUID of a product item imported in this run;
        ''' ExcelImportVariantProducts fills it through the reference passed in OnImport.
        ''' </summary>
        Private importedVariantProducts As Dictionary(Of String, String)

        Public Sub New(ByVal BItem As BusinessItem, ByVal BOGUID As String, Optional ByVal AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, BOGUID, "", AdditionalProperties)
            ImportName = "ImportProductVariants"
            UpdateColumnName = "ProductVariant_Code"
            importedVariantProducts = New Dictionary(Of String, String)
        End Sub

#Region "Validations and name changes"

        ''' <summary>
        ''' Replaces the base column check without calling it, so only these six columns are
        ''' checked.
        ''' </summary>
        Protected Overrides Sub OnCheckColumnsAvailable(ByRef Message As String)
            MyBase.CheckColumnAvailable("Product_Code", Message)
            MyBase.CheckColumnAvailable("ProductVariant_Code", Message)
            MyBase.CheckColumnAvailable("ProductVariantPrize_Sales_Taxcode_ID", Message)
            MyBase.CheckColumnAvailable("ProductVariantPrize_Sales_FinancialAccount_ID", Message)
            MyBase.CheckColumnAvailable("ProductVariantPrize_Purchase_Taxcode_ID", Message)
            MyBase.CheckColumnAvailable("ProductVariantPrize_Purchase_FinancialAccount_ID", Message)
        End Sub

#End Region

        Protected Overrides Sub OnImportItem(ByVal DBS As DBScript, ByVal BItem As BusinessItem)
            Dim productCode As String = MyBase.GetValue(Me.m_ExcelDataRowIndex, "Product_Code")

            ' Product ID
            Dim productId As Long = MyBase.FindID("6c0f577e-43c8-41a5-9e21-507dec6a7e98", productCode, "[{Product_Code}]")
            ' productId 0 means no stored product has this code; the dictionary then covers
            ' products that exist only in the current script.
            If productId = 0 Then ' product is not found, maybe it is imported together with the Variant Products?
                If importedVariantProducts.ContainsKey(productCode) Then ' is this variant product?
                    ' Such a product has no ID yet, so the link is made by its unique id.
                    BItem.Properties("ProductVariant_Product_ID").ManagedValue = New ResolveID(New Nortavex.ObjectModel.ItemUniqueId(importedVariantProducts.Item(productCode)))
                Else
                    Throw New Exception(String.Format("Variant Product is not found for code [{0}]", productCode))
                End If
            Else
                ' Under the override options an existing variant may not move to another product;
                ' e.g. a variant stored under product 5 whose row code resolves to product 8
                ' throws.
                If MyBase.ImportOption = ImportOptionEnum.OverrideExistingData OrElse MyBase.ImportOption = ImportOptionEnum.OverrideOnlyExistingData Then
                    If BItem.ID <> 0 AndAlso CLng(BItem.Properties("ProductVariant_Product_ID").Value) <> productId Then
                        Throw New Exception("Changing Variant Product for an existing Product Variant is not allowed")
                    End If
                End If
                BItem.Properties("ProductVariant_Product_ID").ManagedValue = productId
            End If

            ' Runs after the product link is set, so the base import sees the link already in
            ' place.
            MyBase.OnImportItem(DBS, BItem)

            ' ID 0 marks a variant that was newly created rather than opened.
            If BItem.ID = 0 Then
                BItem.Properties("ProductVariant_ImportRequiresActivation").ManagedValue = True
            End If
        End Sub

        ''' <summary>
        ''' The product link comes only from Product_Code, so a sheet column mapped to this property
        ''' aborts the import; this override does not call the base.
        ''' </summary>
        Protected Overrides Sub OnSetProperty(ByVal ToBItem As BusinessItem, ByVal Prop As PropertyInfo, ByVal Value As String, ByRef Cancel As Boolean)
            If Prop.Name = "ProductVariant_Product_ID" Then
                Cancel = True
                Throw New System.Exception("Product ID for Variants defined by Product_Code. ProductVariant_Product_ID property should not be present!")
            End If
        End Sub

        Protected Overrides Sub OnImport(ByVal DBS As DBScript)
            'First import all variant Products
            Dim variantProductsImporter As New ExcelImportVariantProducts(MyBase.BusinessItem, "6c0f577e-43c8-41a5-9e21-507dec6a7e98", Nothing)
            variantProductsImporter.ImportOption = MyBase.ImportOption
            Dim spiExcelVariantProducts As New Dictionary(Of String, Integer)
            For Each key As String In MyBase.Columns.Keys
                If key.StartsWith("product_") OrElse key.StartsWith("product2_") Then
                    spiExcelVariantProducts.Add(key, CInt(MyBase.Columns.Item(key)))
                ElseIf key.StartsWith("#") Then
                    ' A "#" prefix targets a column at the product import only; e.g.
                    ' "#Product_Unit_ID" is passed on as "Product_Unit_ID".
                    spiExcelVariantProducts.Add(key.Substring(1), CInt(MyBase.Columns.Item(key)))
                End If
            Next
            variantProductsImporter.ImportFromExcelSheet(DBS, spiExcelVariantProducts, Me.Sheet, importedVariantProducts)
            MyBase.OnImport(DBS)
        End Sub


    End Class

    Public Class ExcelImportVariantProducts
        Inherits ImportBase

        ''' <summary>
        ''' Sheet returned by the Sheet override; it is set only by ImportFromExcelSheet.
        ''' </summary>
        Private m_AdditionalExcelSheet As OblaTec.BW2Browser.Tools.OfficeIntegration.Excel.Workbook.Sheet
        ''' <summary>
        ''' Shared with ExcelImportProductVariants; when it is Nothing, skipping duplicate products
        ''' and recording codes are both disabled.
        ''' </summary>
        Private m_ImportedVariantProducts As Dictionary(Of String, String)

        Public Sub New(ByVal BItem As BusinessItem, ByVal BOGUID As String, Optional ByVal AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, BOGUID, "", AdditionalProperties)
            ImportName = "ImportVariantProducts"
            UpdateColumnName = "Product_Code"
        End Sub

        Protected Overrides Sub OnCheckColumnsAvailable(ByRef Message As String)
            MyBase.OnCheckColumnsAvailable(Message)

            MyBase.CheckColumnAvailable("Product_Code", Message)
            MyBase.CheckColumnAvailable("Product_Unit_ID", Message)
        End Sub

        ''' <summary>
        ''' Cancels rows whose Product_Code was already imported in this run; e.g. three variant
        ''' rows for product P1 write P1 only once, because the first row's OnSetProperty records
        ''' it.
        ''' </summary>
        Protected Overrides Sub OnBeforeImportItem(ByVal DBS As DBScript, ByRef Cancel As Boolean)
            MyBase.OnBeforeImportItem(DBS, Cancel)
            If Not IsNothing(m_ImportedVariantProducts) Then
                Dim product2Code As String = MyBase.GetValue(Me.m_ExcelDataRowIndex, "Product_Code")
                If m_ImportedVariantProducts.ContainsKey(product2Code) Then
                    Cancel = True ' no need to import variant product twice
                End If
            End If
        End Sub

        Protected Overrides Sub OnImportItem(ByVal DBS As DBScript, ByVal BItem As BusinessItem)
            MyBase.OnImportItem(DBS, BItem)
            If BItem.ID = 0 Then
                BItem.Properties("Product_ImportRequiresActivation").ManagedValue = True
            End If
        End Sub

        ''' <summary>
        ''' The first GUID recorded for a code is kept; later rows with the same code do not
        ''' overwrite it.
        ''' </summary>
        Protected Overrides Sub OnSetProperty(ByVal ToBItem As BusinessItem, ByVal Prop As PropertyInfo, ByVal Value As String, ByRef Cancel As Boolean)
            MyBase.OnSetProperty(ToBItem, Prop, Value, Cancel)
            If Prop.Name = "Product_Code" AndAlso Not IsNothing(m_ImportedVariantProducts) Then
                If Not m_ImportedVariantProducts.ContainsKey(Value) Then
                    m_ImportedVariantProducts.Add(Value, ToBItem.GUID)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Replaces the column map with cols, points Sheet at excelSheet and runs the base import;
        ''' the dictionary must be passed here for the duplicate skip and recording to work.
        ''' </summary>
        Public Sub ImportFromExcelSheet(ByVal dbs As DBScript, ByVal cols As Dictionary(Of String, Integer), ByVal excelSheet As OblaTec.BW2Browser.Tools.OfficeIntegration.Excel.Workbook.Sheet, ByVal importedVariantProducts As Dictionary(Of String, String))
            MyBase.Columns.Clear()
            For Each key As String In cols.Keys
                MyBase.Columns.Add(key, cols.Item(key))
            Next
            Me.m_AdditionalExcelSheet = excelSheet
            Me.m_ImportedVariantProducts = importedVariantProducts
            MyBase.OnImport(dbs)
        End Sub

        Protected Overrides ReadOnly Property Sheet() As OblaTec.BW2Browser.Tools.OfficeIntegration.Excel.Workbook.Sheet
            Get
                If IsNothing(m_AdditionalExcelSheet) Then
                    Return MyBase.Sheet
                Else
                    Return m_AdditionalExcelSheet
                End If
            End Get
        End Property

    End Class
End Namespace
