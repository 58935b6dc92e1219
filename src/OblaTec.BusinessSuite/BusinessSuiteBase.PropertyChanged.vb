' Keeps dependent properties of a business suite item consistent whenever one of them changes,
' deciding what to do from the prefix or suffix of the changed property's name. Regardless of
' Silent, it encrypts Runtime_ password entries into salt and encrypted siblings, refreshes the
' host's status bar after date, priority or flag changes, and enables the second custom dimension
' from the first. Outside Silent mode it keeps pairs such as account and contact, project and
' task, product and variant, and company and site in step in both directions. The shared
' m_RelatedPropertyChange flag marks writes the handler makes itself, so the reverse branch does
' not undo them. Prize and discount slots mirror their first slot while a synchronize switch is
' on, and, with a visible host, postal code and city are cross-filled from terpLookups.
Imports System.ComponentModel
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business.Dimensions
Imports Nortavex.Business.PublicData
Imports Nortavex.Business.Security
Imports Nortavex.Shared
Imports Nortavex.Shared.Common
Imports System.Net.Mail
Imports Nortavex.Business.FinancialMessages
Imports Nortavex.Business.DataContainers.FinancialMessages
Imports System.Drawing
Imports Nortavex.Business.Sales
Imports Nortavex.Collaboration
Imports Nortavex.HR


Partial Public Class BusinessSuiteBase
    Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

#Region "Business Suite Extraction"

    ''' <summary>
    ''' Called when the property value is changed
    ''' </summary>
    ''' <param name="sender">Resource that triggered the call</param>
    ''' <param name="OldValue">Old value of the property</param>
    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
        ' Applies only to names that both start with "Runtime_" and end with "_Password", and only
        ' when the value is neither the empty string nor exactly three consecutive vbCrLf pairs,
        ' so clearing the field or writing that fixed value leaves the stored salt and encrypted
        ' password untouched.
        If sender.Name.StartsWith("Runtime_") AndAlso sender.Name.EndsWith("_Password") AndAlso CStr(sender.Value) <> "" AndAlso CStr(sender.Value) <> vbCrLf & vbCrLf & vbCrLf Then
            ' Derives the sibling names from the runtime name, for example "Runtime_Smtp_Password"
            ' loses its prefix to give "Smtp_Password", which becomes "Smtp_PasswordSalt" here and
            ' "Smtp_PasswordEncrypted" on the next line; Replace changes every occurrence, so a
            ' name containing "_Password" twice is rewritten in both places.
            Dim PropSaltName As String = Replace(sender.Name.Substring("Runtime_".Length), "_Password", "_PasswordSalt")
            Dim PropEncryptedPasswordName As String = Replace(PropSaltName, "_PasswordSalt", "_PasswordEncrypted")

            ' If either sibling property is absent the plain value is left as it is and nothing is
            ' encrypted; when both exist, a new CryptoProvider is created for each change and its
            ' returned pair is split, Item2 going to the salt and Item1 to the encrypted password.
            If Properties.Exists(PropSaltName) AndAlso Properties.Exists(PropEncryptedPasswordName) Then
                Dim provider As New BW2Global.Security.CryptoProvider
                Dim toReturn = provider.EncryptPassword(CStr(sender.Value))
                Properties(PropSaltName).Value = toReturn.Item2
                Properties(PropEncryptedPasswordName).Value = toReturn.Item1
            End If
        End If

        ' Creation and mutation dates, and any priority or flag dimension, feed what the host's
        ' status bar shows, so it is redrawn; without a host the change is only stored.
        If sender.Name = "Item_MutationDate" OrElse sender.Name = "Item_CreationDate" _
            OrElse sender.Name.EndsWith("_Priority_Dimension_ID") _
            OrElse sender.Name.EndsWith("_Flag_Dimension_ID") Then
            ' Update the priority color
            If Not Host Is Nothing Then
                Host.FillStatusBar()
            End If
        End If

        ' Runs only while m_Custom2BOID evaluates to True. A non-zero first custom dimension
        ' points the second one's browse at that item's GUID and clears its current choice; a
        ' value of 0 leaves the browse GUID as it was and only locks the second dimension, so it
        ' is editable exactly when the first one is set.
        If sender.Name = "Dimension_Custom1_Item_ID" AndAlso m_Custom2BOID Then
            Dim lCustom As Long = sender.Value
            If lCustom <> 0 Then
                Dim sCustomGuid As String = Portal.GetItemGUIDbyID(lCustom)
                Properties("Dimension_Custom2_Item_ID").BrowseGUID = sCustomGuid
                Properties("Dimension_Custom2_Item_ID").ManagedValue = Nothing
            End If
            Properties("Dimension_Custom2_Item_ID").ReadOnly = (lCustom = 0)
        End If

        ' Everything below, including all related-property cascades and the address lookups, is
        ' skipped while Silent is set, so bulk or programmatic loads can write values without
        ' triggering these follow-up writes.
        If Not Silent Then
            Dim oRelatedProp As BusinessProperty
            Dim sPropName As String

            ' Changing an account clears its contact, for example "Order_Account_ID" clears
            ' "Order_AccountContact_ID", unless the account itself was just written by the contact
            ' branch below, which raises m_RelatedPropertyChange; the validation rules are
            ' refreshed in both cases.
            If sender.Name.EndsWith("_Account_ID") Then
                ' Find the corresponding external property
                If Not m_RelatedPropertyChange Then
                    sPropName = Replace(sender.Name, "_Account_ID", "_AccountContact_ID")
                    oRelatedProp = FindProperty(sPropName)
                    If Not oRelatedProp Is Nothing AndAlso Not oRelatedProp.ReadOnly Then
                        oRelatedProp.Value = Nothing
                    End If
                End If
                ' Add to the account filtered validation rules info
                UpdateUserValidationRulesSQL()
            End If
            ' A contact change derives its account and its address. The account is written only
            ' for a non-empty contact, whereas the address property, named by removing the suffix
            ' ("Order_AccountContact_ID" gives "Order"), is refilled from GetMailingAddress even
            ' when the contact was cleared.
            If sender.Name.EndsWith("_AccountContact_ID") Then
                ' Find the corresponding internal property
                sPropName = Replace(sender.Name, "_AccountContact_ID", "_Account_ID")
                ' Find the corresponding internal property
                oRelatedProp = FindProperty(sPropName)
                If Not oRelatedProp Is Nothing AndAlso Not oRelatedProp.ReadOnly AndAlso Not sender.IsEmpty Then
                    ' The previous flag value is saved and restored instead of being reset to
                    ' False, so a nested cascade that was already inside a related change stays
                    ' flagged after this write returns.
                    Dim OldChange As Boolean = m_RelatedPropertyChange
                    m_RelatedPropertyChange = True
                    ' The account is read from the selected contact's AccountContact_Account_ID
                    ' through the item cache, with no database query; the raised flag keeps the
                    ' account branch from clearing the contact that caused this write, should the
                    ' write re-enter this handler.
                    oRelatedProp.Value = GetItemIDByCache(sender.Value, "[{AccountContact_Account_ID}]")
                    m_RelatedPropertyChange = OldChange
                End If
                ' Find the corresponding external address
                oRelatedProp = FindProperty(Replace(sender.Name, "_AccountContact_ID", ""))
                If Not oRelatedProp Is Nothing AndAlso Not oRelatedProp.ReadOnly Then
                    oRelatedProp.Value = GetMailingAddress()
                End If
            End If

            ' Choosing another project resets its task through ManagedValue to 0, without checking
            ' whether the task property is read-only; this reset is skipped when the project was
            ' itself derived from a task, so the task just picked survives.
            If sender.Name.EndsWith("_Project_ID") Then
                ' Find the corresponding external property
                If Not m_RelatedPropertyChange Then
                    sPropName = Replace(sender.Name, "_Project_ID", "_ProjectTask_ID")
                    oRelatedProp = FindProperty(sPropName)
                    If Not oRelatedProp Is Nothing Then
                        oRelatedProp.ManagedValue = 0
                    End If
                End If
                ' Add to the account filtered validation rules info
                UpdateUserValidationRulesSQL()
            End If
            If sender.Name.EndsWith("_MaintenanceObject_ID") Then
                ' Add to the account filtered validation rules info
                UpdateUserValidationRulesSQL()
            End If
            ' A task fills in its project only when no project is set yet (value 0); an existing
            ' project is never overwritten here, even if it differs from the task's project.
            If sender.Name.EndsWith("_ProjectTask_ID") Then
                ' Find the corresponding internal property
                sPropName = Replace(sender.Name, "_ProjectTask_ID", "_Project_ID")
                ' Find the corresponding internal property
                oRelatedProp = FindProperty(sPropName)
                If Not oRelatedProp Is Nothing AndAlso Not oRelatedProp.ReadOnly Then
                    If CLng(oRelatedProp.Value) = 0 Then
                        Dim OldChange As Boolean = m_RelatedPropertyChange
                        m_RelatedPropertyChange = True
                        oRelatedProp.Value = Projects.Tasks.TaskBase.GetProjectTask_Project_ID(Portal, CLng(sender.Value))
                        m_RelatedPropertyChange = OldChange
                    End If
                End If
            End If

            ' For a sender such as "Line_Product_ID" the variant property is
            ' "Line_ProductVariant_ID" and its runtime companion is
            ' "RuntimePV_Line_ProductVariant_ID"; the companion is looked up up front because both
            ' the direct branch and the ElseIf branch below use it.
            If sender.Name.EndsWith("_Product_ID") Then
                ' Property for product variants
                sPropName = Replace(sender.Name, "_Product_ID", "_ProductVariant_ID")
                Dim oRelatedProp2 As BusinessProperty = FindProperty("RuntimePV_" & sPropName)
                ' On a direct product change the stored variant is reset to 0 and the runtime
                ' companion is cleared; an empty product unlocks the companion, and a ResolveID
                ' value is left alone because it is not yet a numeric ID.
                If Not m_RelatedPropertyChange Then
                    oRelatedProp = FindProperty(sPropName)
                    If Not oRelatedProp Is Nothing AndAlso Not oRelatedProp.ReadOnly Then
                        oRelatedProp.Value = 0
                    End If
                    If Not oRelatedProp2 Is Nothing Then
                        oRelatedProp2.ManagedValue = Nothing
                        If sender.IsEmpty Then
                            oRelatedProp2.ReadOnly = False
                        ElseIf TypeOf sender.Value IsNot ResolveID Then
                            Dim lProductID As Long = sender.Value
                            ' Checks whether the chosen ID is itself a ProductVariant_ID; if it
                            ' is, the companion is locked and the stored variant is set to the
                            ' same ID, so picking a variant in the product field keeps both fields
                            ' on that ID.
                            Dim oRes As Object = GetSQLValue("SELECT ProductVariant_ID FROM terpProductsVariants WHERE ProductVariant_ID=" & lProductID)
                            If CLng(oRes) = lProductID Then
                                oRelatedProp2.ReadOnly = True
                                oRelatedProp.ManagedValue = lProductID
                            Else
                                oRelatedProp2.ReadOnly = False
                                ' Otherwise the companion stays editable and only the active
                                ' variants of the product are considered; exactly one such row
                                ' preselects it, while zero or several rows leave the companion
                                ' empty for the user to choose.
                                Dim oTable As Table = GetTable("SELECT ProductVariant_ID FROM terpProductsVariants WHERE ProductVariant_Product_ID=" & CStr(lProductID) & " AND ProductVariant_Active=1")
                                If oTable.RowCount = 1 Then
                                    oRelatedProp2.ManagedValue = CLng(oTable.GetValue(0, "ProductVariant_ID"))
                                End If
                            End If
                        End If
                    End If
                ElseIf Not oRelatedProp2 Is Nothing Then
                    ' Special case in sync situation when the product variant has the same value as the product
                    ' Qty calculation must be disabled
                    If CLng(sender.Value) = CLng(oRelatedProp2.Value) Then
                        ' While m_PVInitialChange is set, the runtime variant branch below does
                        ' not copy its cleared value back into the stored variant, so clearing the
                        ' companion here keeps the variant the product was derived from.
                        m_PVInitialChange = True
                        oRelatedProp2.ManagedValue = Nothing
                        m_PVInitialChange = False
                        oRelatedProp2.ReadOnly = True
                    Else
                        oRelatedProp2.ReadOnly = False
                    End If
                End If
            End If
            If sender.Name.EndsWith("_ProductVariant_ID") Then
                ' Could be a product variant property
                If sender.Name.StartsWith("RuntimePV") Then
                    ' The runtime companion mirrors user input into the real variant property,
                    ' named by removing "RuntimePV_", through the Properties indexer rather than
                    ' FindProperty, so that property is expected to exist whenever a runtime
                    ' companion does.
                    If Not m_PVInitialChange Then
                        Properties(sender.Name.Replace("RuntimePV_", "")).Value = sender.Value
                    End If
                Else
                    ' Find the corresponding internal property
                    sPropName = Replace(sender.Name, "_ProductVariant_ID", "_Product_ID")
                    ' Find the corresponding internal property
                    oRelatedProp = FindProperty(sPropName)
                    ' For the real variant property the parent product is written back only when
                    ' the variant is non-empty and already a numeric ID; the raised flag makes the
                    ' product branch above take its ElseIf path and not reset the variant.
                    If Not oRelatedProp Is Nothing AndAlso Not oRelatedProp.ReadOnly AndAlso Not sender.IsEmpty AndAlso TypeOf sender.Value IsNot ResolveID Then
                        Dim OldChange As Boolean = m_RelatedPropertyChange
                        m_RelatedPropertyChange = True
                        oRelatedProp.Value = Products.ProductBase.GetProductVariant_Product_ID(Portal, CLng(sender.Value))
                        m_RelatedPropertyChange = OldChange
                    End If
                End If
            End If

            ' Records who made the assignment: if the current user (ID 42, say) assigns to person
            ' 17, the matching AssignedFrom property becomes 42; assigning to oneself or clearing
            ' the assignee sets it to 0.
            If sender.Name.EndsWith("_AssignedTo_Personnel_ID") Then
                sPropName = Replace(sender.Name, "_AssignedTo_Personnel_ID", "_AssignedFrom_Personnel_ID")
                oRelatedProp = FindProperty(sPropName)
                If Not oRelatedProp Is Nothing AndAlso Not oRelatedProp.ReadOnly Then
                    If CLng(sender.Value) = Application.Portal.User.ID OrElse CLng(sender.Value) = 0 Then
                        oRelatedProp.Value = 0
                    Else
                        oRelatedProp.Value = Application.Portal.User.ID
                    End If
                End If
            End If


            ' Preselects a company site from the cached items of the site property's browse type,
            ' counting those whose CompanySite_Company_ID equals the new company; exactly one
            ' match, for example site 5 alone for company 3, selects it, while sites 5 and 9 both
            ' matching, no match, or company 0 all give 0.
            If sender.Name.EndsWith("_Company_ID") AndAlso Not m_RelatedPropertyChange Then
                ' Find the corresponding external property
                sPropName = Replace(sender.Name, "_Company_ID", "_CompanySite_ID")
                oRelatedProp = FindProperty(sPropName)
                If Not oRelatedProp Is Nothing AndAlso Not oRelatedProp.ReadOnly Then
                    Dim OldChange As Boolean = m_RelatedPropertyChange
                    m_RelatedPropertyChange = True
                    ' Any exception while scanning the cache is swallowed by the empty Catch, so
                    ' the site keeps its previous value and the change goes on; Finally restores
                    ' the flag whatever happens.
                    Try
                        Dim CompSiteID As Long = 0
                        Dim NumSites As Integer = 0
                        If CLng(sender.Value) <> 0 Then
                            ' Select the first site if there is only one for the selected company
                            For Each CSiteID As Long In Portal.Cache.GetCachedIDs(oRelatedProp.BrowseGUID)
                                If Portal.Cache.GetItemID(CSiteID, "[{CompanySite_Company_ID}]") = CLng(sender.Value) Then
                                    CompSiteID = CSiteID
                                    NumSites += 1
                                End If
                            Next
                            ' More than one sites => return empty
                            If NumSites > 1 Then
                                CompSiteID = 0
                            End If
                        End If
                        oRelatedProp.Value = CompSiteID
                    Catch
                    Finally
                        m_RelatedPropertyChange = OldChange
                    End Try
                End If
            End If
            ' Choosing a site writes its company, read from CompanySite_Company_ID through the
            ' cache, with the flag raised so the company branch does not recompute and overwrite
            ' the site just chosen; an empty site leaves the company unchanged.
            If sender.Name.EndsWith("_CompanySite_ID") Then
                ' Find the corresponding internal property
                sPropName = Replace(sender.Name, "_CompanySite_ID", "_Company_ID")
                oRelatedProp = FindProperty(sPropName)
                If Not oRelatedProp Is Nothing AndAlso Not oRelatedProp.ReadOnly AndAlso Not sender.IsEmpty Then
                    Dim OldChange As Boolean = m_RelatedPropertyChange
                    m_RelatedPropertyChange = True
                    Try
                        ' Replacing the SQL value by the new business key function
                        oRelatedProp.Value = GetItemIDByCache(sender.Value, "[{CompanySite_Company_ID}]")
                    Finally
                        m_RelatedPropertyChange = OldChange
                    End Try
                End If
            End If


            Dim oRefProp As BusinessProperty
            ' The empty suffix means any name ending in "SynchronizePrizes" or "Prize01" matches,
            ' so a name such as "Item_SalesSynchronizePrizes" matches in both the "Sales" pass and
            ' the "" pass and the same writes are made twice.
            Dim SalesPurchasSuffixes() As String = {"Sales", "Purchase", ""}
            Dim Suffix As String
            For Each Suffix In SalesPurchasSuffixes
                ' Turning prize synchronization on copies Prize01's value into Prize02 to Prize05
                ' through ManagedValue and locks them, for example "Item_SalesSynchronizePrizes"
                ' reads "Item_SalesPrize01"; turning it off only unlocks them and keeps their
                ' copied values. Nothing happens when the Prize01 property does not exist.
                If sender.Name.EndsWith(String.Concat(Suffix, "SynchronizePrizes")) Then
                    oRefProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", "Prize01"))
                    If Not oRefProp Is Nothing Then
                        If CBool(sender.Value) Then
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", "Prize02"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.ManagedValue = oRefProp.Value
                                oRelatedProp.ReadOnly = True
                            End If
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", "Prize03"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.ManagedValue = oRefProp.Value
                                oRelatedProp.ReadOnly = True
                            End If
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", "Prize04"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.ManagedValue = oRefProp.Value
                                oRelatedProp.ReadOnly = True
                            End If
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", "Prize05"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.ManagedValue = oRefProp.Value
                                oRelatedProp.ReadOnly = True
                            End If
                        Else
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", "Prize02"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.ReadOnly = False
                            End If
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", "Prize03"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.ReadOnly = False
                            End If
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", "Prize04"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.ReadOnly = False
                            End If
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", "Prize05"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.ReadOnly = False
                            End If
                        End If
                    End If
                End If
                ' While the matching SynchronizePrizes switch is on, each Prize01 edit is copied
                ' into Prize02 to Prize05 again; the slots were locked when synchronization was
                ' switched on, so this branch does not lock them.
                If sender.Name.EndsWith(String.Concat(Suffix, "Prize01")) Then
                    oRelatedProp = FindProperty(Replace(sender.Name, "Prize01", "SynchronizePrizes"))
                    If Not oRelatedProp Is Nothing AndAlso CBool(oRelatedProp.Value) Then
                        oRelatedProp = FindProperty(Replace(sender.Name, "Prize01", "Prize02"))
                        If Not oRelatedProp Is Nothing Then
                            oRelatedProp.ManagedValue = sender.Value
                        End If
                        oRelatedProp = FindProperty(Replace(sender.Name, "Prize01", "Prize03"))
                        If Not oRelatedProp Is Nothing Then
                            oRelatedProp.ManagedValue = sender.Value
                        End If
                        oRelatedProp = FindProperty(Replace(sender.Name, "Prize01", "Prize04"))
                        If Not oRelatedProp Is Nothing Then
                            oRelatedProp.ManagedValue = sender.Value
                        End If
                        oRelatedProp = FindProperty(Replace(sender.Name, "Prize01", "Prize05"))
                        If Not oRelatedProp Is Nothing Then
                            oRelatedProp.ManagedValue = sender.Value
                        End If
                    End If
                End If
            Next

            ' Same scheme for discounts: the switch must end in "_SynchronizeDiscounts", its
            ' Discount01 property is the source for Discount02 to Discount05, and switching off
            ' unlocks the slots and keeps their values. Unlike the prize block, the lock-up branch
            ' is skipped entirely when Discount01 is missing.
            If sender.Name.EndsWith("_SynchronizeDiscounts") Then
                If CBool(sender.Value) Then
                    oRefProp = FindProperty(Replace(sender.Name, "SynchronizeDiscounts", "Discount01"))
                    If Not oRefProp Is Nothing Then
                        oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizeDiscounts", "Discount02"))
                        If Not oRelatedProp Is Nothing Then
                            oRelatedProp.ManagedValue = oRefProp.Value
                            oRelatedProp.ReadOnly = True
                        End If
                        oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizeDiscounts", "Discount03"))
                        If Not oRelatedProp Is Nothing Then
                            oRelatedProp.ManagedValue = oRefProp.Value
                            oRelatedProp.ReadOnly = True
                        End If
                        oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizeDiscounts", "Discount04"))
                        If Not oRelatedProp Is Nothing Then
                            oRelatedProp.ManagedValue = oRefProp.Value
                            oRelatedProp.ReadOnly = True
                        End If
                        oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizeDiscounts", "Discount05"))
                        If Not oRelatedProp Is Nothing Then
                            oRelatedProp.ManagedValue = oRefProp.Value
                            oRelatedProp.ReadOnly = True
                        End If
                    End If
                Else
                    oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizeDiscounts", "Discount02"))
                    If Not oRelatedProp Is Nothing Then
                        oRelatedProp.ReadOnly = False
                    End If
                    oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizeDiscounts", "Discount03"))
                    If Not oRelatedProp Is Nothing Then
                        oRelatedProp.ReadOnly = False
                    End If
                    oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizeDiscounts", "Discount04"))
                    If Not oRelatedProp Is Nothing Then
                        oRelatedProp.ReadOnly = False
                    End If
                    oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizeDiscounts", "Discount05"))
                    If Not oRelatedProp Is Nothing Then
                        oRelatedProp.ReadOnly = False
                    End If
                End If
            ElseIf sender.Name.EndsWith("_Discount01") Then
                ' Find the SynchronizeDiscount property
                oRelatedProp = FindProperty(Replace(sender.Name, "Discount01", "SynchronizeDiscounts"))
                ' Because of the ElseIf, a Discount01 edit is propagated only when the sender is
                ' not itself a synchronize switch, and only while the switch derived from its name
                ' is on.
                If Not oRelatedProp Is Nothing AndAlso CBool(oRelatedProp.Value) Then
                    oRelatedProp = FindProperty(Replace(sender.Name, "Discount01", "Discount02"))
                    If Not oRelatedProp Is Nothing Then
                        oRelatedProp.ManagedValue = sender.Value
                    End If
                    oRelatedProp = FindProperty(Replace(sender.Name, "Discount01", "Discount03"))
                    If Not oRelatedProp Is Nothing Then
                        oRelatedProp.ManagedValue = sender.Value
                    End If
                    oRelatedProp = FindProperty(Replace(sender.Name, "Discount01", "Discount04"))
                    If Not oRelatedProp Is Nothing Then
                        oRelatedProp.ManagedValue = sender.Value
                    End If
                    oRelatedProp = FindProperty(Replace(sender.Name, "Discount01", "Discount05"))
                    If Not oRelatedProp Is Nothing Then
                        oRelatedProp.ManagedValue = sender.Value
                    End If
                End If
            End If

            ' This second prize pass inserts the type before the slot name, so
            ' "Item_SynchronizePrizes" drives both "Item_SalesPrize01" and "Item_PurchasePrize01"
            ' groups, and it writes through Value rather than ManagedValue; the earlier loop has
            ' already run for the same sender.
            Dim Types() As String = {"Sales", "Purchase"}
            If sender.Name.EndsWith("SynchronizePrizes") Then
                For Each Typ As String In Types
                    oRefProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", Typ & "Prize01"))
                    If Not oRefProp Is Nothing Then
                        If CBool(sender.Value) Then
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", Typ & "Prize02"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.Value = oRefProp.Value
                                oRelatedProp.ReadOnly = True
                            End If
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", Typ & "Prize03"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.Value = oRefProp.Value
                                oRelatedProp.ReadOnly = True
                            End If
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", Typ & "Prize04"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.Value = oRefProp.Value
                                oRelatedProp.ReadOnly = True
                            End If
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", Typ & "Prize05"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.Value = oRefProp.Value
                                oRelatedProp.ReadOnly = True
                            End If
                        Else
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", Typ & "Prize02"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.ReadOnly = False
                            End If
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", Typ & "Prize03"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.ReadOnly = False
                            End If
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", Typ & "Prize04"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.ReadOnly = False
                            End If
                            oRelatedProp = FindProperty(Replace(sender.Name, "SynchronizePrizes", Typ & "Prize05"))
                            If Not oRelatedProp Is Nothing Then
                                oRelatedProp.ReadOnly = False
                            End If
                        End If
                    End If
                Next
            End If

            ' Unlike the loop above, the switch is looked up by the fixed name
            ' "_SynchronizePrizes" rather than being derived from the sender's name, and the
            ' copies into Prize02 to Prize05 are written through Value.
            If sender.Name.EndsWith("Prize01") Then
                ' Find the SynchronizePrize property
                oRelatedProp = FindProperty("_SynchronizePrizes")
                If Not oRelatedProp Is Nothing AndAlso CBool(oRelatedProp.Value) Then
                    oRelatedProp = FindProperty(Replace(sender.Name, "Prize01", "Prize02"))
                    If Not oRelatedProp Is Nothing Then
                        oRelatedProp.Value = sender.Value
                    End If
                    oRelatedProp = FindProperty(Replace(sender.Name, "Prize01", "Prize03"))
                    If Not oRelatedProp Is Nothing Then
                        oRelatedProp.Value = sender.Value
                    End If
                    oRelatedProp = FindProperty(Replace(sender.Name, "Prize01", "Prize04"))
                    If Not oRelatedProp Is Nothing Then
                        oRelatedProp.Value = sender.Value
                    End If
                    oRelatedProp = FindProperty(Replace(sender.Name, "Prize01", "Prize05"))
                    If Not oRelatedProp Is Nothing Then
                        oRelatedProp.Value = sender.Value
                    End If
                End If
            End If

            ' We must update the reference caption[description] ID if any value mentioned belwo is changed from UI or Behavior
            If InStr(sender.Name, "_Referenced_Caption_ID", CompareMethod.Text) > 0 OrElse InStr(sender.Name, "_Referenced_Description_ID", CompareMethod.Text) > 0 Then
                ' Here we update the infos from dimension to [finmsg_Items].[Item_Caption]/[finmsg_Items].[Item_Description]
                ChangeVocabularyValues(sender)
            End If

            ' The message history and address lookups below run only while the host form is shown,
            ' so a hidden or missing host skips the database queries they make.
            If Not Host Is Nothing AndAlso Host.Visible Then

                ' Update the message history popup preview if necessary
                If sender.Name.EndsWith("_Account_ID") OrElse sender.Name.EndsWith("_Project_ID") OrElse sender.Name.EndsWith("_Product_ID") Then
                    ' The old value is passed along with the sender so the message history preview
                    ' can be updated for the account, project or product that was replaced.
                    UpdateMessageHistoryEntries(sender, OldValue)
                End If

                ' Exit Sub ends the whole handler, so a postal code written by the city branch
                ' skips the lookup and the later City and User_Code checks. The country is taken
                ' from the same prefix, for example "Invoice_PostalCode" uses
                ' "Invoice_Country_Dimension_ID", and falls back to the unprefixed
                ' "_Country_Dimension_ID".
                If sender.Name.EndsWith("_PostalCode") Then
                    If m_RelatedPropertyChange Then Exit Sub
                    Dim oCountryProperty As BusinessProperty = FindProperty(sender.Name.Substring(0, sender.Name.LastIndexOf("_")) & "_Country_Dimension_ID")
                    If oCountryProperty Is Nothing Then oCountryProperty = FindProperty("_Country_Dimension_ID")
                    Dim sSQL As String
                    ' Without a country the query also returns Lookup_Filter_Dimension_ID so the
                    ' country can be filled in from the first row later; with a country the rows
                    ' are filtered by it. The key is quoted through CDBStr and rows are ordered by
                    ' Lookup_Order, then by value.
                    If oCountryProperty Is Nothing OrElse CLng(oCountryProperty.Value) = 0 Then
                        ' Select all lookups having corresponding lookup property
                        sSQL = "SELECT Lookup_Value, Lookup_Filter_Dimension_ID, Lookup_Language_Dimension_ID, Lookup_ID" & _
                               " FROM terpLookups" & _
                               " WHERE Lookup_Key = " & BW2Global.BW2GlobalModule.CDBStr(sender.Value) & _
                               " AND Lookup_BOID = " & Portal.ConfigurationInfo.BusinessObjectInfos("e5137f0b-d64f-48ac-95d1-edd40a9f217f").ID & _
                               " ORDER BY Lookup_Order, Lookup_Value"
                    Else
                        ' Select all lookups having corresponding lookup property
                        sSQL = "SELECT Lookup_Value, Lookup_Language_Dimension_ID, Lookup_ID" & _
                               " FROM terpLookups" & _
                               " WHERE Lookup_Key = " & BW2Global.BW2GlobalModule.CDBStr(sender.Value) & _
                               " AND Lookup_BOID = " & Portal.ConfigurationInfo.BusinessObjectInfos("e5137f0b-d64f-48ac-95d1-edd40a9f217f").ID & _
                               " AND Lookup_Filter_Dimension_ID = " & CStr(oCountryProperty.Value) & _
                               " ORDER BY Lookup_Order, Lookup_Value"
                    End If
                    Dim oAddressesTable As Table = GetTable(sSQL)
                    Dim sPrefix As String = sender.Name.Substring(0, sender.Name.LastIndexOf("_"))
                    Dim oCityProperty As BusinessProperty = FindProperty(sPrefix & "_City")
                    ' A city pick list is offered only when more than one row comes back;
                    ' duplicate city names make Add fail and are dropped, so if fewer than two
                    ' distinct names remain the list is cleared instead.
                    If oCityProperty IsNot Nothing AndAlso oAddressesTable.RowCount > 1 Then
                        Dim oItems As New ListItems(False)
                        For i As Integer = 0 To oAddressesTable.RowCount - 1
                            Try
                                ' Note that this may fail in the case of duplicates, resulting in a single value
                                oItems.Add(CStr(oAddressesTable.GetValue(i, 0)), CStr(oAddressesTable.GetValue(i, 0)))
                            Catch
                            End Try
                        Next
                        If oItems.Count > 1 Then
                            oCityProperty.ListItems = oItems
                        Else
                            oCityProperty.ListItems = Nothing
                        End If
                    ElseIf oCityProperty IsNot Nothing Then
                        oCityProperty.ListItems = Nothing
                    End If
                    If oAddressesTable.RowCount > 0 Then
                        ' The flag keeps the city and country writes below from starting the
                        ' reverse city lookup; it is set back to False afterwards rather than
                        ' restored, and it is left unchanged when no row matches.
                        m_RelatedPropertyChange = True
                        ' Check that current value is in tha list of values
                        Dim bFound As Boolean = False
                        For i As Integer = 0 To oAddressesTable.RowCount - 1
                            ' The city comparison ignores case, and when there is no city property
                            ' the first row counts as found, so the write below is only reached
                            ' when a city property exists and its value matches none of the rows.
                            If oCityProperty Is Nothing OrElse String.Compare(CStr(oCityProperty.Value), CStr(oAddressesTable.GetValue(i, 0)), True) = 0 Then
                                bFound = True
                                Exit For
                            End If
                        Next
                        If Not bFound Then
                            oCityProperty.Value = CStr(oAddressesTable.GetValue(0, 0))
                        End If
                        ' The country is written only when the query was the unfiltered one, since
                        ' only that query has the Lookup_Filter_Dimension_ID column, and it takes
                        ' the first row's country.
                        If oAddressesTable.Columns.Exists("Lookup_Filter_Dimension_ID") AndAlso Not oCountryProperty Is Nothing Then
                            oCountryProperty.Value = CStr(oAddressesTable.GetValue(0, "Lookup_Filter_Dimension_ID"))
                        End If

                        ' OnPostalCodeChanged receives the first row's lookup ID and language
                        ' together with the country and city as they now stand, with 0 or Nothing
                        ' for whichever property is missing.
                        OnPostalCodeChanged(sender, CLng(oAddressesTable.GetValue(0, "Lookup_ID")), If(oCountryProperty IsNot Nothing, CLng(oCountryProperty.Value), 0), If(oCityProperty IsNot Nothing, CStr(oCityProperty.Value), Nothing), CLng(oAddressesTable.GetValue(0, "Lookup_Language_Dimension_ID")))

                        m_RelatedPropertyChange = False
                    End If
                End If
                ' The reverse lookup runs only while the postal code is still empty, so typing a
                ' city never overwrites an existing postal code; rows come back ordered by
                ' Lookup_Key.
                If sender.Name.EndsWith("_City") Then
                    If m_RelatedPropertyChange Then Exit Sub
                    Dim sPrefix As String = sender.Name.Substring(0, sender.Name.LastIndexOf("_"))
                    Dim prop As BusinessProperty = FindProperty(sPrefix & "_PostalCode")
                    If Not prop Is Nothing AndAlso CStr(prop.Value) = "" Then
                        Dim oCountryProperty As BusinessProperty = FindProperty(sPrefix & "_Country_Dimension_ID")
                        Dim sSQL As String
                        If oCountryProperty Is Nothing OrElse CLng(oCountryProperty.Value) = 0 Then
                            ' Select all lookups having corresponding lookup property
                            sSQL = "SELECT Lookup_Key, Lookup_Filter_Dimension_ID, Lookup_Language_Dimension_ID, Lookup_ID" & _
                                   " FROM terpLookups" & _
                                   " WHERE Lookup_Value = " & BW2Global.BW2GlobalModule.CDBStr(sender.Value) & _
                                   " AND Lookup_BOID = " & Portal.ConfigurationInfo.BusinessObjectInfos("e5137f0b-d64f-48ac-95d1-edd40a9f217f").ID & _
                                   " ORDER BY Lookup_Key"
                        Else
                            ' Select all lookups having corresponding lookup property
                            sSQL = "SELECT Lookup_Key, Lookup_Language_Dimension_ID, Lookup_ID" & _
                                   " FROM terpLookups" & _
                                   " WHERE Lookup_Value = " & BW2Global.BW2GlobalModule.CDBStr(sender.Value) & _
                                   " AND Lookup_BOID = " & Portal.ConfigurationInfo.BusinessObjectInfos("e5137f0b-d64f-48ac-95d1-edd40a9f217f").ID & _
                                   " AND Lookup_Filter_Dimension_ID = " & CStr(oCountryProperty.Value) & _
                                   " ORDER BY Lookup_Key"
                        End If
                        Dim oAddressesTable As Table = GetTable(sSQL)
                        ' The pick list built here is for the postal code property, with the same
                        ' duplicate handling as the city list: fewer than two distinct keys clears
                        ' it.
                        If oAddressesTable.RowCount > 1 Then
                            Dim oItems As New ListItems(False)
                            For i As Integer = 0 To oAddressesTable.RowCount - 1
                                Try
                                    ' Note that this may fail in the case of duplicates, resulting in a single value
                                    oItems.Add(CStr(oAddressesTable.GetValue(i, 0)), CStr(oAddressesTable.GetValue(i, 0)))
                                Catch
                                End Try
                            Next
                            If oItems.Count > 1 Then
                                prop.ListItems = oItems
                            Else
                                prop.ListItems = Nothing
                            End If
                        Else
                            prop.ListItems = Nothing
                        End If
                        ' If the current postal code (empty at this point) does not match any key
                        ' case-insensitively, the first key is written; the flag is lowered before
                        ' the country is written, unlike in the postal-code branch.
                        If oAddressesTable.RowCount > 0 Then
                            m_RelatedPropertyChange = True
                            ' Check that current value is in tha list of values
                            Dim bFound As Boolean = False
                            For i As Integer = 0 To oAddressesTable.RowCount - 1
                                If String.Compare(CStr(prop.Value), CStr(oAddressesTable.GetValue(i, 0)), True) = 0 Then
                                    bFound = True
                                    Exit For
                                End If
                            Next
                            If Not bFound Then
                                prop.Value = CStr(oAddressesTable.GetValue(0, 0))
                            End If
                            m_RelatedPropertyChange = False

                            If oAddressesTable.Columns.Exists("Lookup_Filter_Dimension_ID") AndAlso Not oCountryProperty Is Nothing Then
                                oCountryProperty.Value = CStr(oAddressesTable.GetValue(0, "Lookup_Filter_Dimension_ID"))
                            End If

                            ' The postal code property is passed in place of the sender, together
                            ' with the city exactly as the user typed it, so OnPostalCodeChanged
                            ' gets the same arguments as it does when a postal code is entered.
                            OnPostalCodeChanged(prop, CLng(oAddressesTable.GetValue(0, "Lookup_ID")), If(oCountryProperty IsNot Nothing, CLng(oCountryProperty.Value), 0), CStr(sender.Value), CLng(oAddressesTable.GetValue(0, "Lookup_Language_Dimension_ID")))
                        End If
                    End If

                End If
                ' Clearing User_Code replaces it with a new GUID string, so the code never stays
                ' empty; this writes the sender's own value from inside its change handler.
                If sender.Name = "User_Code" AndAlso CStr(sender.Value) = "" Then
                    sender.Value = System.Guid.NewGuid.ToString
                End If
            End If
        End If
    End Sub

#End Region

End Class
