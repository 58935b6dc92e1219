' Attaches SQL lookup restrictions to relation properties according to their name suffix, and
' builds "recommended" lookup filters from the IDs held by sibling properties of the same item. It
' also manages entries in the host's history bar: information bars, warnings, and messages
' attached to items referenced by this one. Further members copy a document as an attachment,
' handle favorites and translation flags, and prepare the document wizard. The rule setup pairs
' properties by swapping name suffixes. AddRecommendedFilter substitutes a sibling's current ID
' into a placeholder token. UpdateMessageHistoryEntries removes the entries for the old value
' before adding the ones for the new value.
Imports System.ComponentModel
Imports System.ServiceProcess
Imports Nortavex
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.Documents

Partial Public Class BusinessSuiteBase
    Inherits BusinessItem


#Region "Methods"

#Region "User validation rules methods"

    ''' <summary>
    ''' Scans every property name and sets UserValidationRuleSQL by suffix. A dependent property,
    ''' such as a contact, task, variant, site or warehouse, finds its parent by swapping its
    ''' suffix. For example, "Invoice_AccountContact_ID" becomes "Invoice_Account_ID". The parent is
    ''' referenced as a [{name}] token rather than by its current value, so the rule text does not
    ''' change when the parent changes. Checks later in the loop overwrite a rule set earlier for
    ''' the same name.
    ''' </summary>
    Protected Overridable Sub SetUserValidationRulesSQL()
        Dim propertyList() As String = Properties.GetNames()

        Dim relatedProp As BusinessProperty
        Dim tempPropName As String
        Dim relatedPropName As String

        For y As Integer = 0 To propertyList.Length - 1
            If propertyList(y).EndsWith("_AccountContact_ID") Then
                tempPropName = propertyList(y)
                relatedPropName = Replace(tempPropName, "_AccountContact_ID", "_Account_ID")
                relatedProp = FindProperty(relatedPropName)

                If Not relatedProp Is Nothing Then
                    ' Only contacts of the chosen account are offered, or any contact while the
                    ' account value is 0. When no sibling account property exists, no rule is set
                    ' here.
                    Properties(tempPropName).UserValidationRuleSQL = "((AccountContact_Account_ID = [{" & relatedPropName & "}] OR [{" & relatedPropName & "}] = 0))"
                End If
            End If

            If propertyList(y).EndsWith("_ProjectTask_ID") Then
                tempPropName = propertyList(y)
                relatedPropName = Replace(tempPropName, "_ProjectTask_ID", "_Project_ID")
                relatedProp = FindProperty(relatedPropName)
                If Not relatedProp Is Nothing Then
                    ' If the project property carries its own validation rule, an empty project
                    ' (0) limits tasks to projects that satisfy that rule instead of allowing
                    ' every active task.
                    Dim validationRuleSQL As String = relatedProp.GetValidationRuleSQL
                    If String.IsNullOrEmpty(validationRuleSQL) Then
                        Properties(tempPropName).UserValidationRuleSQL = "( [{SQLTemplate.ProjectsTasks.WhereStatusActive}] AND (ProjectTask_Project_ID = [{" & relatedPropName & "}] OR [{" & relatedPropName & "}] = 0 ))"
                    Else
                        Properties(tempPropName).UserValidationRuleSQL = "( [{SQLTemplate.ProjectsTasks.WhereStatusActive}] AND (ProjectTask_Project_ID = [{" & relatedPropName & "}] OR ([{" & relatedPropName & "}] = 0 AND ProjectTask_Project_ID IN (SELECT Project_ID FROM terpProjects WHERE ( " & validationRuleSQL & ")))))"

                    End If
                Else
                    ' Without a sibling project property, only the active-status template
                    ' restricts tasks.
                    Properties(tempPropName).UserValidationRuleSQL = "( [{SQLTemplate.ProjectsTasks.WhereStatusActive}] )"

                End If
            End If

            ' Products, personnel and companies need no sibling, so they are only limited to
            ' active records.
            If propertyList(y).EndsWith("_Product_ID") Then
                Properties(propertyList(y)).UserValidationRuleSQL = "(Product_Active = 1)"
            End If

            If propertyList(y).EndsWith("_ProductVariant_ID") Then
                tempPropName = propertyList(y)
                relatedPropName = Replace(tempPropName, "_ProductVariant_ID", "_Product_ID")
                relatedProp = FindProperty(relatedPropName)
                If Not relatedProp Is Nothing Then
                    Properties(tempPropName).UserValidationRuleSQL = "(ProductVariant_Product_ID = [{" & relatedPropName & "}] OR [{" & relatedPropName & "}] = 0)"
                End If
            End If

            If propertyList(y).EndsWith("_Personnel_ID") Then
                Properties(propertyList(y)).UserValidationRuleSQL = "(Personnel_Active = 1)"
            End If

            If propertyList(y).EndsWith("_Taxcode_ID") Then
                ' The sales and purchase checks sit inside the generic taxcode test because both
                ' names also end with "_Taxcode_ID". The tax type dimension ID is resolved through
                ' Portal.GetItemIDbyGUID each time this runs.
                If propertyList(y).EndsWith("_Sales_Taxcode_ID") Then
                    Properties(propertyList(y)).UserValidationRuleSQL = "(Taxcode_Active = 1 AND Taxcode_TaxType_Dimension_ID=" & Portal.GetItemIDbyGUID("0723cf57-8da7-4be5-b6e0-fc265fb0cd37") & ")"
                ElseIf propertyList(y).EndsWith("_Purchase_Taxcode_ID") Then
                    Properties(propertyList(y)).UserValidationRuleSQL = "(Taxcode_Active = 1 AND Taxcode_TaxType_Dimension_ID=" & Portal.GetItemIDbyGUID("c4c33a16-8ff9-4ad8-a424-e76b7c519f86") & ")"
                Else
                    Properties(propertyList(y)).UserValidationRuleSQL = "(Taxcode_Active = 1)"
                End If
            End If

            If propertyList(y).EndsWith("_Company_ID") Then
                Properties(propertyList(y)).UserValidationRuleSQL = "(Company_Active = 1)"
            End If

            If propertyList(y).EndsWith("_CompanySite_ID") Then
                tempPropName = propertyList(y)
                relatedPropName = Replace(tempPropName, "_CompanySite_ID", "_Company_ID")
                relatedProp = FindProperty(relatedPropName)
                If Not relatedProp Is Nothing Then
                    ' A site must belong to the chosen company, or to any company when the value
                    ' is 0. In both cases the owning company must itself be active.
                    Properties(tempPropName).UserValidationRuleSQL = "([{" & relatedPropName & "}]=0 OR CompanySite_Company_ID = [{" & relatedPropName & "}]) AND EXISTS (SELECT 1 FROM terpCompanies WHERE Company_Active = 1 AND Company_ID = CompanySite_Company_ID)"
                End If
            End If

            If propertyList(y).EndsWith("_Warehouse_ID") Then
                tempPropName = propertyList(y)
                relatedPropName = Replace(tempPropName, "_Warehouse_ID", "_CompanySite_ID")
                relatedProp = FindProperty(relatedPropName)
                If Not relatedProp Is Nothing Then
                    Properties(tempPropName).UserValidationRuleSQL = "([{" & relatedPropName & "}]=0 OR Warehouse_CompanySite_ID = [{" & relatedPropName & "}])"
                End If
            End If

            If propertyList(y).EndsWith("_WarehousePlace_ID") Then
                tempPropName = propertyList(y)
                relatedPropName = Replace(tempPropName, "_WarehousePlace_ID", "_CompanySite_ID")
                relatedProp = FindProperty(relatedPropName)
                If Not relatedProp Is Nothing Then
                    Properties(tempPropName).UserValidationRuleSQL = "([{" & relatedPropName & "}]=0 OR Warehouse_CompanySite_ID = [{" & relatedPropName & "}])"
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' For each account, project and maintenance object property, this first clears its recommended
    ''' filters. It then adds one filter for each related sibling that currently holds a non-zero
    ''' ID. Because the list is reset first, calling this again rebuilds the filters instead of
    ''' appending to them.
    ''' </summary>
    Protected Overridable Sub SetUserValidationRulesRecommendedSQL()
        Dim propertyList() As String = Properties.GetNames()

        For y As Integer = 0 To propertyList.Length - 1
            Dim propName As String = propertyList(y)

            If propName.EndsWith("_Account_ID") Then
                Dim prop As BusinessProperty = Properties(propName)
                ' Reset here so a sibling whose ID is now 0 or gone no longer leaves an old filter
                ' behind.
                prop.UserValidationRuleRecommendedFilters = Nothing

                'recommend the account of the project that the same record has
                Dim relatedProjectPropertyName As String = Replace(propName, "_Account_ID", "_Project_ID")
                If Properties.Exists(relatedProjectPropertyName) Then
                    ' Offers the project's main account, the accounts linked to that project as
                    ' partners (ProjectAccount_BOID equal to the partner object ID), and the items
                    ' additionally related to the project. Three of the format slots get the same
                    ' placeholder, so one Replace later fills them all with the project ID.
                    Dim listSQLRestriction As String = String.Format("Account_ID IN (
SELECT Project_Account_ID FROM terpProjects WHERE Project_ID = {0}
UNION ALL
SELECT ProjectAccount_Account_ID FROM terpProjectsAccounts
WHERE ProjectAccount_BOID = {1}
AND ProjectAccount_Project_ID = {2}
UNION ALL
SELECT ItemAdditionalRelation_Related_Item_ID FROM terpItemsAdditionalRelations
WHERE ItemAdditionalRelation_Item_ID={3})", "--SqlIdPlaceholder--", Nortavex.Business.Constants.Projects.Objects.ProjectPartner.Id, "--SqlIdPlaceholder--", "--SqlIdPlaceholder--")
                    ' An account property with both a project sibling and a maintenance object
                    ' sibling can end up with two recommended filters.
                    AddRecommendedFilter(relatedProjectPropertyName, prop, listSQLRestriction, "--SqlIdPlaceholder--")
                End If

                Dim relatedMaintenanceObjectPropertyName As String = Replace(propName, "_Account_ID", "_MaintenanceObject_ID")
                If Properties.Exists(relatedMaintenanceObjectPropertyName) Then
                    Dim listSQLRestriction As String = String.Format("Account_ID IN (
SELECT MaintenanceObject_Account_ID FROM terpMaintenanceObjects WHERE MaintenanceObject_ID = {0}
)", "--SqlIdPlaceholder--")
                    AddRecommendedFilter(relatedMaintenanceObjectPropertyName, prop, listSQLRestriction, "--SqlIdPlaceholder--")
                End If
            End If

            If propName.EndsWith("_Project_ID") Then
                Dim prop As BusinessProperty = Properties(propName)
                prop.UserValidationRuleRecommendedFilters = Nothing

                Dim relatedAccountPropertyName As String = Replace(propName, "_Project_ID", "_Account_ID")
                If Properties.Exists(relatedAccountPropertyName) Then
                    ' Offers projects whose main account is the chosen account, projects
                    ' additionally related to it, and projects that list it as a partner account.
                    Dim listSQLRestriction As String = String.Format("(Project_Account_ID = {0}
OR
Project_ID IN (
SELECT ItemAdditionalRelation_Item_ID FROM terpItemsAdditionalRelations 
WHERE ItemAdditionalRelation_Related_Item_ID = {1})
OR
Project_ID IN (SELECT Projectaccount_Project_ID from terpProjectsAccounts 
WHERE ProjectAccount_Account_ID = {2}))", "--SqlIdPlaceholder--", "--SqlIdPlaceholder--", "--SqlIdPlaceholder--")
                    AddRecommendedFilter(relatedAccountPropertyName, prop, listSQLRestriction, "--SqlIdPlaceholder--")
                End If
            End If

            If propName.EndsWith("_MaintenanceObject_ID") Then
                Dim prop As BusinessProperty = Properties(propName)
                prop.UserValidationRuleRecommendedFilters = Nothing

                Dim relatedAccountPropertyName As String = Replace(propName, "_MaintenanceObject_ID", "_Account_ID")
                If Properties.Exists(relatedAccountPropertyName) Then
                    Dim listSQLRestriction As String = String.Format("MaintenanceObject_Account_ID = {0}", "--SqlIdPlaceholder--")
                    AddRecommendedFilter(relatedAccountPropertyName, prop, listSQLRestriction, "--SqlIdPlaceholder--")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Does nothing when the source property is missing, its value is not an Int64 (for example
    ''' Nothing), or the value is 0. The filter list is created before the business object lookup. A
    ''' failed lookup therefore leaves an empty list on the property rather than Nothing.
    ''' </summary>
    Protected Sub AddRecommendedFilter(ByVal sourcePropertyName As String, ByVal propertyToRestrict As BusinessProperty, ByVal sqlRestriction As String, ByVal sqlIdPlaceholder As String)
        If Properties.Exists(sourcePropertyName) AndAlso TypeOf Properties(sourcePropertyName).Value Is Int64 Then
            Dim sourceID As Int64 = Properties(sourcePropertyName).ValueAsInt64
            If sourceID <> 0 Then
                Dim recommendedFilters As List(Of SimpleSQLFilter) = propertyToRestrict.UserValidationRuleRecommendedFilters
                If recommendedFilters Is Nothing Then
                    recommendedFilters = New List(Of SimpleSQLFilter)
                    propertyToRestrict.UserValidationRuleRecommendedFilters = recommendedFilters
                End If

                Dim boInfo As BusinessObjectInfo
                Try
                    ' Any exception while resolving the source item's business object ends the
                    ' method without adding a filter.
                    boInfo = Portal.ConfigurationInfo.BusinessObjectInfos(Portal.GetItemBOID(sourceID))
                Catch ex As Exception
                    Return
                End Try

                ' The caption prefers the cached medium text of the source item, such as its name.
                ' When the item is not cached, the business object's caption is used instead.
                Dim filterCaption As String = If(Portal.Cache.CacheExists(sourceID), Portal.Cache.GetItemTextMedium(sourceID), boInfo.CurrentCaption)
                Dim recommendedFilter As New SimpleSQLFilter
                recommendedFilter.Caption = filterCaption
                recommendedFilter.PictureKey = boInfo.PictureKey
                recommendedFilter.PictureKeyOverlay = "favorites_small"
                ' Every occurrence of the placeholder is replaced. With source ID 4711,
                ' "MaintenanceObject_Account_ID = --SqlIdPlaceholder--" becomes
                ' "MaintenanceObject_Account_ID = 4711".
                recommendedFilter.SQLRestriction = sqlRestriction.Replace(sqlIdPlaceholder, sourceID.ToString())
                recommendedFilter.FilterType = FilterType.Custom
                ' The key is numbered by the count before the add, giving "RecommendedFilter_0"
                ' and then "RecommendedFilter_1". ORKey reuses the same key, so each filter gets a
                ' distinct OR key.
                recommendedFilter.ExtKey = "RecommendedFilter_" & recommendedFilters.Count
                recommendedFilter.TemporaryFilterWithoutHistory = True
                recommendedFilter.ORKey = recommendedFilter.ExtKey
                recommendedFilters.Add(recommendedFilter)
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Appends " (&lt;CopyOfDate caption&gt; yyyy.MM.dd HH:mm:ss)" to the code. If the result
    ''' reaches 50 characters, the original code is dropped and only "..." plus the suffix is kept.
    ''' For example, a 40-character code plus a 30-character suffix gives 70, so it returns "..."
    ''' and the suffix. The shortened value is not measured again.
    ''' </summary>
    Protected Overridable Function GetCopyOfCode(ByVal Code As String) As String
        Dim NowSuffix As String = " (" & GetCaptionByKey("CopyOfDate") & " " & Format(Now, "yyyy.MM.dd HH:mm:ss") & ")"

        Dim NewCode As String = Code & NowSuffix

        If NewCode.Length >= 50 Then
            'If the code has reached the max number of characters than We use a shorter version (3 dots and the date)
            NewCode = "..." & NowSuffix
        End If

        Return NewCode

    End Function

    ''' <summary>
    ''' ShowDocumentWizard creates the document as an attachment only when an override returns
    ''' CopyAttachedDocument.
    ''' </summary>
    Protected Overridable ReadOnly Property GetDocumentAttachMode() As DocumentAttachMode
        Get
            Return DocumentAttachMode.CreateDocumentLinkOnly
        End Get
    End Property

    ''' <summary>
    ''' Does nothing without a host, with ItemID 0, or with a negative duration. A duration of 5
    ''' seconds is passed on as 5000 ms, while 0 stays 0. The history key "DisplayInformationBar:"
    ''' &amp; ItemID is the same for repeated calls on one item.
    ''' </summary>
    Protected Overridable Sub DisplayInformationBar(ByVal ItemID As Int64, ByVal AutoHideSecondsCount As Integer, Optional ByVal Caption As String = "", Optional ByVal PictureName As String = "")
        If Not Host Is Nothing AndAlso ItemID <> 0 AndAlso AutoHideSecondsCount >= 0 Then
            Dim BOID As Int64 = Portal.GetItemBOID(ItemID)
            Dim _autoHideSecondsCount As Integer = AutoHideSecondsCount
            If _autoHideSecondsCount > 0 Then
                _autoHideSecondsCount = _autoHideSecondsCount * 1000
            End If
            If Caption = "" Then 'create a generic caption
                ' The item's long text can be RTF or BW2 HTML. It is reduced to plain text before
                ' being placed in the caption template.
                Dim value As String = ContainerFactory.GetItem(Of OblaTec.BW2Browser.IBusinessItemTextService)(Nothing).GetText(ItemID, ItemCacheFormat.Long)
                If value IsNot Nothing AndAlso value.StartsWith("{\rtf") Then
                    value = OblaTec.BW2Browser.TextConverter.RTFToText(value)
                End If
                If OblaTec.BW2Browser.Tools.FormattedTextConverter.IsBw2Html(value) Then 'It's html maybe bw2html => convert it to text
                    value = OblaTec.BW2Browser.Tools.FormattedTextConverter.Html2Text(value)
                End If

                Caption = GetCaptionByKey("DisplayActivitiesAdditionalRelationInformationBar")
                ' Both placeholders are matched case-insensitively (CompareMethod.Text). One is
                ' filled with the medium text of the item's business object, the other with the
                ' item's text.
                Caption = Replace(Caption, "[{" & "RelatedObjectType" & "}]", Portal.Cache.GetItemTextMedium(BOID), , , CompareMethod.Text)
                Caption = Replace(Caption, "[{" & "RelatedObjectCaption" & "}]", value, , , CompareMethod.Text)
            End If

            If PictureName = "" Then 'create a generic picturename
                PictureName = Portal.Cache.GetItemTextPictureName(BOID)
            End If

            Host.AddHistoryEntry("DisplayInformationBar:" & ItemID, Caption, PictureName, ItemID, "", False, _autoHideSecondsCount, 0)
        End If
    End Sub

    ''' <summary>
    ''' Without a property, message item IDs come from this item's account, project and product
    ''' properties through GetMessageItemIDs. With a property, only that property's value is used.
    ''' An empty module SQL or an empty ID list adds nothing. Any exception is logged through
    ''' Portal.Trace and not rethrown.
    ''' </summary>
    Protected Overridable Sub AddMessageHistoryEntries(Optional ByVal prop As BusinessProperty = Nothing)
        Try
            Dim IsBOEventCode As Boolean = prop IsNot Nothing
            ' GetModuleSQL receives (True, False) when called without a property and (False, True)
            ' when called with one.
            Dim moduleSQL As String = GetModuleSQL(Not IsBOEventCode, IsBOEventCode)

            If moduleSQL <> "" Then
                Dim messageItemIDs As String = ""

                If prop Is Nothing Then
                    messageItemIDs = GetMessageItemIDs()
                ElseIf Not prop.IsEmpty Then
                    messageItemIDs = CType(prop.Value, String)
                End If
                ' Stops before an empty "IN ()" list could reach the query.
                If messageItemIDs = "" Then Exit Sub

                ' The caption column is chosen by the current user's language suffix. Captions are
                ' joined on the message ID.
                Dim SQL As String = "SELECT ItemMessage_ID, ItemMessage_Item_ID, Caption_Caption" & Portal.User.CurrentLanguage & " FROM terpItemsMessages"
                SQL = SQL & " INNER JOIN terpCaptions ON ItemMessage_ID=Caption_ID"
                SQL = SQL & " WHERE ItemMessage_BOID IN ([{GetBusinessObjectGroupMemberIDs(f161c3d6-1bc8-4cae-ae50-05277c01c2d7)}])" 'Message
                SQL = SQL & " AND ItemMessage_Item_ID IN (" & messageItemIDs & ")"
                SQL = SQL & moduleSQL
                ' Ordering by referenced item keeps the entries of one item together in the
                ' history.
                SQL = SQL & " ORDER BY ItemMessage_Item_ID"

                Dim table As Table = GetTable(SQL)
                Dim rowCount As Integer = table.RowCount
                If rowCount > 0 Then
                    Dim itemMessageID As Int64
                    Dim itemMessageItemID As Int64
                    Dim itemMessageItemCaption As String

                    For i As Integer = 0 To rowCount - 1
                        itemMessageID = CType(table.GetValue(i, "ItemMessage_ID"), Int64)
                        itemMessageItemID = CType(table.GetValue(i, "ItemMessage_Item_ID"), Int64)
                        itemMessageItemCaption = CType(table.GetValue(i, "Caption_Caption" & Portal.User.CurrentLanguage), String)

                        ' Each message is keyed by its own ID as a string, which is the key
                        ' RemoveMessageHistoryEntries uses to take it away again. The text reads
                        ' "<referenced item medium text>: <message caption>".
                        Host.AddHistoryEntry(CStr(itemMessageID), Portal.Cache.GetItemTextMedium(itemMessageItemID) & ": " & itemMessageItemCaption, "eventloginfo", itemMessageID, "", False, 0, 0)
                    Next
                End If
            End If
        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the history entries of messages on the item identified by OldValue. GetModuleSQL is
    ''' called with (False, False) here. If OldValue cannot be converted to Int64, the exception is
    ''' logged and nothing is removed.
    ''' </summary>
    Protected Overridable Sub RemoveMessageHistoryEntries(ByVal OldValue As Object)
        Try
            Dim moduleSQL As String = GetModuleSQL(False, False)

            If moduleSQL <> "" Then
                Dim SQL As String = "SELECT ItemMessage_ID FROM terpItemsMessages"
                SQL = SQL & " WHERE ItemMessage_BOID IN ([{GetBusinessObjectGroupMemberIDs(f161c3d6-1bc8-4cae-ae50-05277c01c2d7)}])" 'Message
                SQL = SQL & " AND ItemMessage_Item_ID=" & CType(OldValue, Int64)
                SQL = SQL & moduleSQL

                Dim table As Table = GetTable(SQL)
                Dim rowCount As Integer = table.RowCount
                If rowCount > 0 Then
                    Dim itemMessageID As Int64

                    For i As Integer = 0 To rowCount - 1
                        itemMessageID = CType(table.GetValue(i, "ItemMessage_ID"), Int64)

                        Host.RemoveHistoryEntry(CStr(itemMessageID))
                    Next
                End If
            End If
        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Removing comes before adding. When the old and new values share messages, their entries are
    ''' therefore restored instead of being removed after the add. Without a property, no removal
    ''' happens and entries are added for the item's own IDs.
    ''' </summary>
    Protected Overridable Sub UpdateMessageHistoryEntries(ByVal prop As BusinessProperty, ByVal OldValue As Object)
        If Not prop Is Nothing Then
            RemoveMessageHistoryEntries(OldValue)
        End If

        AddMessageHistoryEntries(prop)
    End Sub

    ''' <summary>
    ''' By default the item itself. Overriders can return another business item.
    ''' </summary>
    Protected Friend Overridable Function GetModuleSQLBusinessItem() As BusinessItem
        Return Me
    End Function

    ''' <summary>
    ''' Builds a comma-separated list from the Account_ID, Project_ID and Product_ID properties and
    ''' from every property found for the matching "_" suffix. For example, Account_ID 12,
    ''' Invoice_Account_ID 34 and Project_ID 56 give "12,34,56". Duplicates are kept. The trailing
    ''' comma is removed, and with no values the result is "".
    ''' </summary>
    Protected Overridable Function GetMessageItemIDs() As String
        Dim propertyNames() As String = {"Account_ID", "Project_ID", "Product_ID"}
        Dim result As String = ""

        For propertyNameIndex As Integer = 0 To propertyNames.GetUpperBound(0)
            If Properties.Exists(propertyNames(propertyNameIndex)) AndAlso Not (Properties(propertyNames(propertyNameIndex)).IsEmpty) Then
                result = result & CType(Properties(propertyNames(propertyNameIndex)).Value, String) & ","
            End If

            For Each prop As BusinessProperty In FindProperties("_" & propertyNames(propertyNameIndex))
                If Not prop.IsEmpty Then
                    result = result & CType(prop.Value, String) & ","
                End If
            Next
        Next


        If result <> "" Then
            result = result.Remove(result.Length - 1, 1)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Creates a new attachment owned by this item and copies the writable properties whose names
    ''' start with "document", compared case-insensitively. Three properties are left out: the
    ''' attachment owner, the personnel and the attachment flag. The lock and link fields are then
    ''' cleared, and serial letters are optionally deactivated. Both the stored file copy and the
    ''' save receive the same DBScript.
    ''' </summary>
    Public Sub AddDocumentCopyAsAttachment(DBS As DBScript, Document As DocumentBase, Optional disableSerialLetter As Boolean = True)
        Dim attachment As DocumentBase
        attachment = Application.FileManager.AttachmentManager.CreateAttachmentItem(Me).BusinessItem
        For Each propertyName As String In Document.BusinessItem.Properties.GetNames()
            If propertyName.StartsWith("document", StringComparison.InvariantCultureIgnoreCase) Then
                If propertyName <> "Document_AttachmentOf_Item_ID" AndAlso
                   propertyName <> "Document_Personnel_ID" AndAlso
                   propertyName <> "Document_IsAttachment" AndAlso
                   attachment.Properties.Exists(propertyName) AndAlso
                   attachment.Properties(propertyName).RealReadOnly = False Then
                    attachment.Properties(propertyName).Value = Document.BusinessItem.Properties(propertyName).Value
                End If
            End If
        Next

        ' The attachment flag is not copied, so it must be set by CreateAttachmentItem. If it is
        ' not, the method throws before anything is written to the DBScript.
        If Not attachment.Properties("Document_IsAttachment").ValueAsBoolean Then
            Throw New InvalidOperationException("The document should have been copied as an attachment")
        End If

        ' Clearing these stops the copy from carrying over the source document's lock.
        attachment.Properties("Document_Lock_User_ID").Value = Nothing
        attachment.Properties("Document_Lock_Computer").Value = Nothing
        attachment.Properties("Document_Lock_Date").Value = Nothing
        If attachment.Properties.Exists("Document_LinkTo_Document_ID") Then
            attachment.Properties("Document_LinkTo_Document_ID").Value = Nothing
        End If
        If disableSerialLetter Then
            attachment.Properties("Document_SerialLetter_Status_Dimension_ID").Value = DocumentBase.SerialLetterStatus.ID.Deactivated
            attachment.Properties("Document_SerialLetter_Data").Value = Nothing
        End If

        ' Copies the stored file content from the source document's GUID to the new attachment's
        ' GUID.
        Portal.FileServer.CopyDBFile(Document.GUID, attachment.GUID, attachment.Properties("Document_IsAttachment").Value, DBS)

        attachment.SaveAndCloseToDBScript(DBS, False)
    End Sub

    ''' <summary>
    ''' Every warning uses the one key "BusinessSuiteWarning", so calling this with an empty key
    ''' removes whatever warning is shown. The duration is already in milliseconds and defaults to
    ''' 10 seconds.
    ''' </summary>
    Public Sub ShowWarning(ByVal TranslationKey As String, Optional ByVal Milliseconds As Integer = 10000)
        If Not Host Is Nothing Then
            If TranslationKey = "" Then
                Host.RemoveHistoryEntry("BusinessSuiteWarning")
            Else
                Host.AddHistoryEntry("BusinessSuiteWarning", Me.GetCaptionByKey(TranslationKey), "msgbox1", 0, "", False, Milliseconds, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passes the caller's ID and BOID ranges to the favorites service. It then refreshes the grid
    ''' only when the action was called from a TreeGrid.
    ''' </summary>
    <CallableAction(CallableActionMode.None Or CallableActionMode.SharedAction)> _
    Public Shared Sub AddToFavorites(ByVal aci As ActionCallerInfo)
        ContainerFactory.GetItem(Of Nortavex.Business.Common.FavoriteItems.IFavoriteItemsService)(Nothing).AddToFavorites(aci.RelatedItemIDRange, aci.RelatedItemBOIDRange)
        Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = TryCast(aci.CallingObject, OblaTec.BW2Browser.Controls.TreeGrid)
        If tg IsNot Nothing Then tg.RefreshData()
    End Sub

    <CallableAction(CallableActionMode.None Or CallableActionMode.SharedAction)> _
    Public Shared Sub RemoveFromFavorites(ByVal aci As ActionCallerInfo)
        ContainerFactory.GetItem(Of Nortavex.Business.Common.FavoriteItems.IFavoriteItemsService)(Nothing).RemoveFromFavorites(aci.RelatedItemIDRange, aci.RelatedItemBOIDRange)
        Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = TryCast(aci.CallingObject, OblaTec.BW2Browser.Controls.TreeGrid)
        If tg IsNot Nothing Then tg.RefreshData()
    End Sub

    'Marks the captions of this item for translation
    <CallableAction(CallableActionMode.None)> _
    Public Overridable Sub MarkForTranslation()
        ' Only the first flag's existence is checked. Any item that has it must also have flags 02
        ' to 05, or the assignments below fail.
        If Not FindProperty("TranslationPending_01") Is Nothing Then
            Properties("TranslationPending_01").Value = 1
            Properties("TranslationPending_02").Value = 1
            Properties("TranslationPending_03").Value = 1
            Properties("TranslationPending_04").Value = 1
            Properties("TranslationPending_05").Value = 1
        End If
    End Sub

    ''' <summary>
    ''' Show the wizard to create a new document for the current object, set to the appendix tab
    ''' </summary>
    <CallableAction(CallableActionMode.None Or CallableActionMode.None Or CallableActionMode.None)> _
    Public Overridable Sub ShowDocumentWizard()
        ' Whether the document is created as an attachment depends on GetDocumentAttachMode. When
        ' the result is Nothing, no wizard is shown.
        Dim documentWizard As BusinessItem = CreateDocumentWizard(GetDocumentAttachMode = DocumentAttachMode.CopyAttachedDocument)
        If Not documentWizard Is Nothing Then documentWizard.Show()
    End Sub

    ''' <summary>
    ''' Returns Nothing when EnsureObjectIsSaved fails. In attachment mode, the wizard is pinned to
    ''' this item: Runtime_Item_ID is required and read-only. Otherwise each listed relation field
    ''' is looked for among this item's properties, and every non-zero ID found is copied to the
    ''' matching "Runtime_" property.
    ''' </summary>
    Protected Overridable Function CreateDocumentWizard(ByVal createDocumentAsAttachment As Boolean) As BusinessItem
        Dim documentWizard As BusinessItem = Nothing
        If EnsureObjectIsSaved() Then

            documentWizard = CreateItem("54e99391-d01e-4239-8480-abe8595a1a6d", False) 'Document_Create()

            If createDocumentAsAttachment Then 'passing the Item_Id as current object is saved => preset document.document_Item_id
                Dim p As BusinessProperty = documentWizard.Properties("Runtime_Item_ID")
                p.Value = Me.ID
                p.RequiresValue = True
                p.ReadOnly = True

                documentWizard.Properties("Runtime_CreateAsAttachment").Value = True
            Else
                ' Each field is handled on its own, so every field that has a value gets set, not
                ' just the first one.
                Dim fieldsPropertyNames() As String = {"Account_ID", "AccountContact_ID", "PersonnelContact_ID", "Project_ID", "ProjectTask_ID", "CompanySite_ID", "Personnel_ID"}
                Dim relatedObjectChosen As Boolean = False

                'Search for a relation prop that is not empty
                For Each propertyName As String In fieldsPropertyNames

                    Dim srcProperty As BusinessProperty = Nothing

                    'Try to find a relation property having caption e.g. RelatedEditProjectTask_ID
                    Dim rightCaptionRelationProperties As BusinessProperty() = FindProperties(propertyName)
                    If rightCaptionRelationProperties IsNot Nothing AndAlso rightCaptionRelationProperties.Length > 0 Then
                        ' First choice is the first matching property, whatever its value, whose
                        ' relation business object has the field as a key.
                        srcProperty = rightCaptionRelationProperties.FirstOrDefault(Function(prop) (prop.RelationBusinessObject IsNot Nothing AndAlso
                            prop.RelationBusinessObject.PropertyInfos.KeyExists(propertyName)))
                        If srcProperty Is Nothing Then
                            ' Fallback among properties that have a value. Without a relation
                            ' object, the BrowseGUID may name a business object that has the key.
                            ' It may also name a group in which any member has the key.
                            For Each prop As BusinessProperty In rightCaptionRelationProperties
                                If prop.Value IsNot Nothing Then
                                    If prop.RelationBusinessObject IsNot Nothing Then
                                        If prop.RelationBusinessObject.PropertyInfos.KeyExists(propertyName) Then
                                            srcProperty = prop
                                            Exit For
                                        Else
                                            Continue For 'skip to next relation prop
                                        End If
                                    ElseIf Not String.IsNullOrEmpty(prop.BrowseGUID) Then
                                        'Try to find a relation property with proper BrowseGUID
                                        If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(prop.BrowseGUID) Then
                                            If Portal.ConfigurationInfo.BusinessObjectInfos(prop.BrowseGUID).PropertyInfos.KeyExists(propertyName) Then
                                                srcProperty = prop
                                                Exit For
                                            Else
                                                Continue For 'skip to next relation prop
                                            End If
                                        ElseIf Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(prop.BrowseGUID) Then
                                            If Portal.ConfigurationInfo.BusinessObjectGroupInfos(prop.BrowseGUID).Members.Any(Function(bo) bo.PropertyInfos.KeyExists(propertyName)) Then
                                                srcProperty = prop
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' Only a non-zero Int64 value is copied. Otherwise this field is skipped.
                    If srcProperty Is Nothing OrElse srcProperty.Value Is Nothing OrElse TypeOf srcProperty.Value IsNot Int64 Then
                        Continue For
                    End If
                    Dim relatedObjectID As Int64 = CType(srcProperty.Value, Int64)
                    If relatedObjectID = 0 Then
                        Continue For
                    End If

                    'set the relationProperty of documentWizard
                    documentWizard.Properties("Runtime_" & propertyName).Value = relatedObjectID
                    ' The flag is set only when one of the copied IDs is this item's own ID.
                    ' Otherwise Runtime_Item_ID is set to this item below.
                    If Me.ID = relatedObjectID Then
                        relatedObjectChosen = True
                    End If
                Next

                If Not relatedObjectChosen Then
                    'if there is no valid related object to be set then set at least the document_Item_ID which will set only the Relation Caption read-only
                    documentWizard.Properties("Runtime_Item_ID").Value = Me.ID
                End If
            End If

        End If
        Return documentWizard
    End Function

#End Region

End Class
