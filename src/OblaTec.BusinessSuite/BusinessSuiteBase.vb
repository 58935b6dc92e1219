' Prepares a business item when it is created, disposed, imported and browsed. OnCreate adds
' runtime properties: a product variant field limited to its product, caption and description key
' fields, and password entry fields. It also locks synchronized price and discount columns, links
' the second custom dimension's browse target to the item chosen in the first, and adds document
' menus. OnBrowseValue resolves typed text to a single ID through the portal cache. The fields set
' during OnCreate (m_PVInitialChange, m_Custom2BOID, m_CommentsCount) and isImport, set by
' OnBeforeSaveImport, hold per-instance state.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports Nortavex
Imports Nortavex.Business.Common

Partial Public Class BusinessSuiteBase
       Inherits BusinessItem

       Public Const OriginalPropertyValuePrefix As String = "Original_"
       Public Shared ObjectPictureLoader As Tools.IObjectPictureLoader
       Public Const ItemAssignedEventKey As String = "ItemAssigned"
       Public Const ItemRestoredEventKey As String = "ItemRestored"
       Public Const ItemDeletedEventKey As String = "ItemDeleted"
       Public Const ItemDeletedFromRecycleBinEventKey As String = "ItemDeletedFromRecycleBin"
       Public Const ItemDeletedCaptionKey As String = "ItemDeletedCaption"
       Private Const FollowActionKey As String = "FollowStatusChange"
       Private Const UnfollowActionKey As String = "UnfollowStatusChange"

       Private m_RelatedPropertyChange As Boolean = False
       Private m_PVInitialChange As Boolean = False
       Private m_Custom2BOID As Boolean = False
       Private m_AddTBItems() As String = New String() {}
       Private isImport As Boolean = False
       ''' <summary>
       ''' Both services are resolved from ContainerFactory on first access to Value, and the result
       ''' is shared by all instances of the class.
       ''' </summary>
       Private Shared ReadOnly additionalRelationController As Lazy(Of IAdditionalRelationController) = New Lazy(Of IAdditionalRelationController)(Function() ContainerFactory.GetItem(Of IAdditionalRelationController)(Nothing))
       Private Shared ReadOnly reportActionService As Lazy(Of Global.OblaTec.BW2Browser.IReportActionService) = New Lazy(Of Global.OblaTec.BW2Browser.IReportActionService)(Function() ContainerFactory.GetItem(Of Global.OblaTec.BW2Browser.IReportActionService)(Nothing))
       Private Shared ReadOnly AdditionalRelationsTreeGridNames() As String = {"TGIdentifiers", "TGAdditionalRelations", "TreeGridRelations", "TGDocumentIdentifiers"}

       Private m_documentCell As Hashtable = New Hashtable
       Private m_icThumbnails As ImageControl = Nothing
       ''' <summary>
       ''' Stays -1 unless OnCreate finds that comments are available for this item, in which case
       ''' it becomes 0.
       ''' </summary>
       Private m_CommentsCount As Integer = -1
       Private m_CompanySecurityValidation As CompanySecurityValidation

       Protected Overrides Sub OnCreate()
           Dim Po As BusinessProperty
           ' For each product variant property that has a matching product property, adds a
           ' runtime copy. For example, "Order_ProductVariant_ID" pairs with "Order_Product_ID"
           ' and gets "RuntimePV_Order_ProductVariant_ID". Pairs with no product property are
           ' skipped.
           For Each PVP As BusinessProperty In FindProperties("ProductVariant_ID")
               Dim ProdP As String = PVP.Name.Replace("ProductVariant_ID", "Product_ID")
               If (Properties.Exists(ProdP)) Then
                   Po = Properties.Item(ProdP)
                   Dim PvR As BusinessProperty = Properties.Add("RuntimePV_" & PVP.Name, PVP.DataType, True, PropertyInfo.ContentType.ctNormal, 0)
                   PvR.BrowseGUID = "0490015d-86a2-4c5a-9d60-f784e0a560e8"
                   ' The runtime field only accepts variants whose ProductVariant_Product_ID
                   ' equals the current product value, or any variant while the product is 0.
                   PvR.UserValidationRuleSQL = "(ProductVariant_Product_ID = [{" & ProdP & "}] OR [{" & ProdP & "}] = 0)"
                   ' If the product is empty, the field stays editable. If the variant value
                   ' equals the product value (for example 5 and 5), it is locked. Otherwise the
                   ' variant value is copied in and the field stays editable.
                   If Po.IsEmpty Then
                       PvR.ReadOnly = False
                   Else
                       If CLng(PVP.Value) = CLng(Po.Value) Then
                           PvR.ReadOnly = True
                       Else
                           PvR.ReadOnly = False
                           ' m_PVInitialChange is True only while this assignment runs, which
                           ' marks the copy as part of creation rather than a later edit.
                           m_PVInitialChange = True
                           PvR.Value = CLng(PVP.Value)
                           m_PVInitialChange = False
                       End If
                   End If
                   PvR = Nothing
               End If
           Next
           UpdateUserValidationRulesSQL()
           Menus.Add("DeleteDocument", "DeleteOriginalDocumentWithQuestion", "delete", "")
           Menus.Add("TranslationWizard", "Translations", ".txt", "TranslationWizard")
           Menus.Add("DocumentViewModeDetails", Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, False, "ViewMode_Details", "table", "ViewMode_Details")
           Menus.Add("DocumentViewModeThumbnail", Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, False, "ViewMode_Thumbnail", "viewmode", "ViewMode_Thumbnail")

           ' Add Foreknowledge properties if necessary
           If Properties.Exists("Caption_ID") Then
               Properties.Add("Runtime_CaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
           End If
           If Properties.Exists("Caption2_ID") Then
               Properties.Add("Runtime_Caption2Key", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
           End If
           If Properties.Exists("Description_ID") Then
               Properties.Add("Runtime_DescriptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
           End If
           If Properties.Exists("Description2_ID") Then
               Properties.Add("Runtime_Description2Key", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
           End If

           ' Only new items (ID 0) default Dimension_Active to True, so the stored value of
           ' existing items is never overwritten.
           If Me.ID = 0 AndAlso Me.Properties.Exists("Dimension_Active") Then
               Me.Properties.Item("Dimension_Active").Value = True
           End If

           ' Checks SalesSynchronizePrizes, PurchaseSynchronizePrizes and plain SynchronizePrizes.
           ' If a flag is missing or False, that type is skipped. If it is set, Prize02 to Prize05
           ' with the same prefix become read-only, and any that do not exist are ignored.
           For Each DocumentType As String In New String() {"Sales", "Purchase", ""}
               Dim flagProperty As BusinessProperty = FindProperty(DocumentType & "SynchronizePrizes")
               If flagProperty Is Nothing OrElse Not CBool(flagProperty.Value) Then Continue For

               Dim destinationProperty = FindProperty(Replace(flagProperty.Name, "SynchronizePrizes", "Prize02"))
               If Not destinationProperty Is Nothing Then destinationProperty.ReadOnly = True
               destinationProperty = FindProperty(Replace(flagProperty.Name, "SynchronizePrizes", "Prize03"))
               If Not destinationProperty Is Nothing Then destinationProperty.ReadOnly = True
               destinationProperty = FindProperty(Replace(flagProperty.Name, "SynchronizePrizes", "Prize04"))
               If Not destinationProperty Is Nothing Then destinationProperty.ReadOnly = True
               destinationProperty = FindProperty(Replace(flagProperty.Name, "SynchronizePrizes", "Prize05"))
               If Not destinationProperty Is Nothing Then destinationProperty.ReadOnly = True
           Next

           ' Replacing only "SynchronizeDiscounts" keeps the prefix and underscore, so
           ' "Item_SynchronizeDiscounts" locks "Item_Discount02" to "Item_Discount05".
           For Each flagProperty As BusinessProperty In FindProperties("_SynchronizeDiscounts")
               If Not CBool(flagProperty.Value) Then Continue For

               Dim destinationProperty = FindProperty(Replace(flagProperty.Name, "SynchronizeDiscounts", "Discount02"))
               If Not destinationProperty Is Nothing Then destinationProperty.ReadOnly = True
               destinationProperty = FindProperty(Replace(flagProperty.Name, "SynchronizeDiscounts", "Discount03"))
               If Not destinationProperty Is Nothing Then destinationProperty.ReadOnly = True
               destinationProperty = FindProperty(Replace(flagProperty.Name, "SynchronizeDiscounts", "Discount04"))
               If Not destinationProperty Is Nothing Then destinationProperty.ReadOnly = True
               destinationProperty = FindProperty(Replace(flagProperty.Name, "SynchronizeDiscounts", "Discount05"))
               If Not destinationProperty Is Nothing Then destinationProperty.ReadOnly = True
           Next

           ' An encrypted password gets an entry field only when its salt sibling exists. For
           ' example, "Mail_PasswordEncrypted" together with "Mail_PasswordSalt" adds
           ' "Runtime_Mail_Password", with the same maximum length as the encrypted property.
           For Each passwordProperty As BusinessProperty In FindProperties("_PasswordEncrypted")
               Dim saltPropertyName = Replace(passwordProperty.Name, "_PasswordEncrypted", "_PasswordSalt")
               If Not Properties.Exists(saltPropertyName) Then Continue For

               Dim pssd = "Runtime_" & Replace(passwordProperty.Name, "_PasswordEncrypted", "_Password")
               Dim passwordProp = Properties.Add(pssd, BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, passwordProperty.MaxLength)
               ' Saved items (ID not 0) start with three CR-LF pairs in the entry field rather
               ' than an empty value.
               If Me.ID <> 0 Then passwordProp.Value = vbCrLf & vbCrLf & vbCrLf
               passwordProp = Nothing
           Next

           ' Applies only when Custom1 has one of the two listed browse GUIDs and Custom2 has the
           ' listed one. In that case Custom2 browses the object type of the item selected in
           ' Custom1. When Custom1 is 0, Custom2 keeps its browse GUID and becomes read-only.
           If Properties.Exists("Dimension_Custom2_Item_ID") Then
               If Properties("Dimension_Custom1_Item_ID").BrowseGUID = "6757bd16-bb73-4418-96b9-0371e087edee" OrElse Properties("Dimension_Custom1_Item_ID").BrowseGUID = "7bab845a-7270-4a6e-8b33-0b16bb2a8482" Then
                   If Properties("Dimension_Custom2_Item_ID").BrowseGUID = "5502de68-8ff3-4e8f-a9df-7a5a32ea038e" Then
                       m_Custom2BOID = True
                       Dim C1ID As Long = CLng(Properties("Dimension_Custom1_Item_ID").Value)
                       If C1ID <> 0 Then
                           Properties("Dimension_Custom2_Item_ID").BrowseGUID = Portal.GetItemGUIDbyID(C1ID)
                       End If
                       Properties("Dimension_Custom2_Item_ID").ReadOnly = (C1ID = 0)
                   End If
               End If
           End If
           ' Runs after all runtime properties have been added, so they exist by the time
           ' read-only state is applied.
           SetReadOnly()
           If AreCommentsAvailable(ID, BusinessObject) Then
               m_CommentsCount = 0
           End If
       End Sub

       Protected Overrides Sub OnDispose()

           ' The base class is disposed first. Resume Next then keeps a failure while disposing
           ' the thumbnail control from propagating, and GoTo 0 restores normal error handling
           ' afterwards.
           MyBase.OnDispose()

           On Error Resume Next

           If Not m_icThumbnails Is Nothing Then
               m_icThumbnails.Dispose()
               m_icThumbnails = Nothing
           End If

           On Error GoTo 0
       End Sub

       Public Overrides Sub OnBeforeSaveImport()
           MyBase.OnBeforeSaveImport()
           ' Marks this instance as being saved by an import. The flag is never reset in this
           ' class.
           isImport = True
       End Sub

       Protected Overrides Function OnBrowseValue(ByVal context As BrowseContext) As Long
           ' Passes the context's GUID, search text, format and restriction straight through, so
           ' lookups from here never request an exact match.
           Return BrowseValue(context.BrowseGuid, context.SearchText, context.Format, context.RestrictionSQL)
       End Function

       Private Function BrowseValue(ByVal ObjectGUID As String, ByVal InValue As String, ByVal Format As String, ByVal ValidationRuleSQL As String, Optional ByVal MatchExact As Boolean = False) As Long

           Dim foundIDs As List(Of CacheLookupMatch) = Nothing

           ' A GUID registered as a business object group is looked up against the group
           ' definition. Any other GUID is treated as a single business object.
           If Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(ObjectGUID) Then
               foundIDs = Portal.Cache.LookupItemIDs(Portal.ConfigurationInfo.BusinessObjectGroupInfos.Item(ObjectGUID), InValue, Format, ValidationRuleSQL, MatchExact).ToList()
           Else
               foundIDs = Portal.Cache.LookupItemIDs(Portal.ConfigurationInfo.BusinessObjectInfos.Item(ObjectGUID), InValue, Format, ValidationRuleSQL, MatchExact).ToList()
           End If

           ' Only an unambiguous hit resolves. For example, text matching three items returns 0,
           ' the same result as no match at all.
           Return If(foundIDs.Count = 1, foundIDs(0).ID, 0)
       End Function

   End Class
