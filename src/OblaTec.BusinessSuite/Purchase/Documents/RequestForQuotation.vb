' A request for quotation on the purchase side. The positions grid follows DocumentItemsReadOnly.
' Companies and sites are limited to active ones the user may use under the Purchase role alone,
' and numbering uses the PurchaseDocument_Number_Request filter. The due date is always editable
' and defaults to today, and the ProcessToPurchaseOrder action hands the request to a transfer
' form that targets purchase orders.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports NortaVex.Business.Appointments
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Items
Imports OblaTec.BW2Browser.Database

Namespace Purchase.Documents
    Public Class RequestForQuotation
        Inherits DocumentBase

        Public Sub New()
            MyBase.New()
        End Sub

#Region " Overrides "

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            ' The layout may not contain TGPositions, so the control is checked before it is cast.
            If Host.Control("TGPositions") IsNot Nothing Then
                DirectCast(Host.Control("TGPositions"), OblaTec.BW2Browser.Controls.TreeGrid).ReadOnly = DocumentItemsReadOnly
            End If
        End Sub

        '''<summary> Set default values for some properties used in user validation rules sql, userproperties, etc. </summary>
        Protected Overrides Sub SetUserValidationRulesSQL()
            MyBase.SetUserValidationRulesSQL()
            ' Unlike the credit note, only the Purchase role qualifies a company here.
            Properties(Prefix & "Document_Company_ID").UserValidationRuleSQL = "([{SQLTemplate.Company.WhereAllowROLE(ROLE=Purchase)}]) AND Company_Active = 1"
            Dim property_Document_Company_ID As String = Prefix & "Document_Company_ID"
            Properties(Prefix & "Document_CompanySite_ID").UserValidationRuleSQL = "([{" & property_Document_Company_ID & "}]=0 OR CompanySite_Company_ID = [{" & property_Document_Company_ID & "}]) AND ([{SQLTemplate.CompanySite.WhereAllowROLE(ROLE=Purchase)}]) AND EXISTS (SELECT 1 FROM terpCompanies WHERE Company_Active = 1 AND Company_ID = CompanySite_Company_ID)"
        End Sub

        Protected Overrides Sub SetAutoNumberFilter()
            MyBase.SetAutoNumberFilter()
            ' This is set after the base call, so this filter replaces whatever the base assigned.
            Properties("Runtime_AutoNumberFilter").ManagedValue = "PurchaseDocument_Number_Request"
        End Sub

        ''' <summary>
        ''' The base implementation is not called, so its due date logic is fully replaced by an
        ''' editable field set to today.
        ''' </summary>
        Public Overrides Sub SetDateDue()
            Properties(Prefix & "Document_DateDue").ReadOnly = False
            Properties(Prefix & "Document_DateDue").ManagedValue = DateTime.Today
        End Sub

#End Region

#Region " Actions "
        ''' <summary>
        ''' Nothing is saved here. The transfer item receives this request's ID, business object
        ''' GUID, subject and number, plus the purchase order object as its target, through its
        ''' Runtime properties. It is then shown so the user can complete the transfer.
        ''' </summary>
        <CallableAction(CallableActionMode.None)> _
        Public Sub ProcessToPurchaseOrder()
            Dim ToBI As OblaTec.BW2Browser.BusinessObjects.BusinessItem

            ' Call subform creation business object
            ToBI = MyBase.CreateItem(Constants.Purchase.Objects.TransferToPurchaseOrder.Guid, False)
            ToBI.Properties("Runtime_Source_Item_ID").Value = Me.ID
            ToBI.Properties("Runtime_Source_BusinessObject_Guid").Value = MyBase.BusinessObject.GUID
            ToBI.Properties("Runtime_Target_BusinessObject_Guid").Value = Constants.Purchase.Objects.Order.Guid
            ToBI.Properties("Runtime_Source_Subject").Value = Properties(Prefix + "Document_Subject").Value
            ToBI.Properties("Runtime_Source_Number").Value = Properties(Prefix + "Document_Number").Value
            ToBI.Show()
        End Sub

#End Region

    End Class
End Namespace
