' Guards company security settings on items: a setting can only be created, never changed. Both
' creation and deletion are checked by a CompanySecurityValidation that the factory picks from the
' owner item's business object GUID and ID. On creation the validation is told the added company,
' on deletion the removed setting's ID, and Assert decides. Any failure is rethrown as
' BW2CancelledException carrying the original message.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms.Components

''' <summary>
''' This class implements a subtype of <see cref="BusinessSuiteBase"/> belonging to an ItemCustomValue
''' Business Object that is used for Company Security Settings.
''' </summary>
Public Class ItemCompanySecuritySetting
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)
        Try
            'Validate the creation of an item company security setting
            If ID <> 0 Then
                Throw New InvalidOperationException("Security items are immutable. They cannot be modified")
            Else
                ' When the owner value is a ResolveID instead of a numeric ID, no check runs.
                If Not (TypeOf Properties("ItemSecuritySetting_Item_ID").Value Is BusinessObjects.ResolveID) Then
                    Dim ownerId As Long = CLng(Properties("ItemSecuritySetting_Item_ID").Value)
                    If ownerId = 0 Then
                        Throw New ApplicationException("Item company security requires a valid relation to an item")
                    End If
                    Dim companyId As Long = CLng(Properties("ItemSecuritySetting_Related_Item_ID").Value)
                    Dim security As CompanySecurityValidation = CompanySecurityValidationFactory.GetValidationByOwner(Portal.GetItemBOGUID(ownerId), ownerId)
                    ' A null validation lets the setting through unchecked.
                    If security IsNot Nothing Then
                        security.AddedCompanyId = companyId
                        security.Assert()
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New BW2CancelledException(ex.Message, Nothing)
        End Try


    End Sub

    Public Shared Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As Infos.BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)
        'Validate the deletion of an item company security setting
        If Not DeleteInfo.IsDeletingUnchecked AndAlso Not DeleteInfo.HardDelete Then
            ' Columns: 0 owner ID as stored on the setting, 1 related company, 2 and 3 the owner
            ' item's ID and business object ID from the left join.
            Dim Row As Object() = DeleteInfo.Portal.GetSQLTableRow("SELECT ItemSecuritySetting_Item_ID, ItemSecuritySetting_Related_Item_ID, Item_ID AS OwnerItem_ID, Item_BOID AS OwnerItem_BOID FROM terpItemsSecuritySettings LEFT JOIN tbw2Items ON Item_ID = ItemSecuritySetting_Item_ID WHERE ItemSecuritySetting_ID = " & ItemID)
            If Row IsNot Nothing Then
                Dim companyId As Long = CLng(Row(1))
                Dim ownerId As Long = CLng(Row(2))
                Dim ownerBOID As Long = CLng(Row(3))
                ' A missing owner cannot be validated, so the deletion is only logged and allowed
                ' to proceed.
                If ownerId = 0 OrElse ownerBOID = 0 Then
                    DeleteInfo.Portal.Trace.Log(String.Format("Cannot validate deletion of company security setting by owner {0}. The owner item does not exist.", CLng(Row(0))), Nothing)
                Else
                    Try
                        Dim security As CompanySecurityValidation = CompanySecurityValidationFactory.GetValidationByOwner(DeleteInfo.Portal.GetItemGUIDbyID(ownerBOID), ownerId)
                        If security IsNot Nothing Then
                            ' Tells the validation which setting would be removed; an exception
                            ' from Assert cancels the delete.
                            security.DeletedSecurityId = ItemID
                            security.Assert()
                        End If
                    Catch ex As Exception
                        Throw New BW2CancelledException(ex.Message, Nothing)
                    End Try
                End If
            End If
        End If
    End Sub
End Class
