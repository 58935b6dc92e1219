' Keeps the sales documents recorded as charges of an advance payment in step with it, and offers
' actions to pick another account and to switch the edit status. On save, the base script runs
' first. The code then queries the linked charges, copies the company, site, account and, when
' set, the contact onto them, and posts an update event for them. The two status actions each set
' the edit status, save, and then recompute the read-only state.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports Nortavex
Imports Nortavex.Resources.Language

Namespace Financials.Debtors
    Public Class AdvancePayment : Inherits DebtorDocumentBase

        Protected Overrides Sub OnSaveInternal(dbs As DBScript, propertyResolver As Hashtable)
            ' The base writes are queued in dbs before the charge statements below are appended to
            ' the same script.
            MyBase.OnSaveInternal(dbs, propertyResolver)
            ' A Long ID equal to Nothing is 0, so an item without an ID queues no charge lookup.
            If Not ID = Nothing Then
                ' Charges are found through their SalesDocument_BaseItem_SalesDocument_ID pointing
                ' at this document. The result set name "Charges" is what the
                ' [{ResultSet.Charges...}] placeholders in the following statements refer to.
                dbs.AddSelect("Charges",
                              "SELECT SalesDocument_ID, SalesDocument_BOID FROM terpSalesDocuments WHERE SalesDocument_BaseItem_SalesDocument_ID=" & ID)
                ' A contact ID of 0 means no contact is set. In that case the contact column of
                ' the charges is left untouched instead of being overwritten with 0.
                If CLng(Properties.Item("SalesDocument_AccountContact_ID").Value) <> Nothing Then
                    dbs.AddSQL("UPDATE terpSalesDocuments" &
                               " SET SalesDocument_Company_ID=" & CLng(Properties.Item("SalesDocument_Company_ID").Value) &
                               ", SalesDocument_CompanySite_ID=" & CLng(Properties.Item("SalesDocument_CompanySite_ID").Value) &
                               ", SalesDocument_Account_ID=" & CLng(Properties.Item("SalesDocument_Account_ID").Value) &
                               ", SalesDocument_AccountContact_ID=" & CLng(Properties.Item("SalesDocument_AccountContact_ID").Value) &
                               " WHERE SalesDocument_ID=[{ResultSet.Charges.SalesDocument_ID}]")
                Else
                    dbs.AddSQL("UPDATE terpSalesDocuments" &
                               " SET SalesDocument_Company_ID=" & CLng(Properties.Item("SalesDocument_Company_ID").Value) &
                               ", SalesDocument_CompanySite_ID=" & CLng(Properties.Item("SalesDocument_CompanySite_ID").Value) &
                               ", SalesDocument_Account_ID=" & CLng(Properties.Item("SalesDocument_Account_ID").Value) &
                               " WHERE SalesDocument_ID=[{ResultSet.Charges.SalesDocument_ID}]")
                End If
                ' The event is queued after the updates and uses the same placeholders, so it
                ' refers to the charge rows just changed.
                Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent,
                                       "[{ResultSet.Charges.SalesDocument_ID}]",
                                       "[{ResultSet.Charges.SalesDocument_BOID}]", Long.MaxValue, Long.MaxValue, "", "")
            End If
        End Sub

        Protected Overrides Sub SetReadOnly()
            MyBase.SetReadOnly()
            If Not Me.ReadOnly Then
            End If
        End Sub

        <CallableAction()>
        Public Sub ChangeAddress()
            With Properties("SalesDocument_Account_ID")
                Dim q As String = CStr(.Value)
                ' The filter excludes the current account, so only a different one is offered. A
                ' result of 0 means nothing was picked, and the account stays as it was.
                Dim accountId As Long = Browse("995837f1-b13f-4010-aef1-85d6b56b8797", 0, "Account_ID <>" & CLng(.Value))
                If Not accountId = Nothing Then .ManagedValue = accountId
            End With
        End Sub

        <CallableAction()>
        Public Sub SetEditStatusReleased()
            Properties.Item(Me.Prefix & "Document_Edit_Status_Dimension_ID").ManagedValue =
                DocumentEditStatus.ID.Released
            ' Saving comes before SetReadOnly, so the read-only state is computed from the
            ' released status just written.
            Save()
            SetReadOnly()
        End Sub


        <CallableAction()>
        Public Sub SetEditStatusInProcess()
            ' The hook runs before anything changes. In Refund it throws while the document is in
            ' a payment order, which leaves status and read-only state untouched.
            OnBeforeSetEditableStatus()
            ' Read-only is lifted first so that the edit status property can be written and saved.
            Me.ReadOnly = False
            Properties(Prefix & "Document_Edit_Status_Dimension_ID").ManagedValue = DocumentEditStatus.ID.Editing
            Save()
            SetReadOnly()
        End Sub
    End Class
End Namespace
