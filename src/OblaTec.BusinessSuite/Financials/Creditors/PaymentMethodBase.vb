' Base for an account's payment details. On creation it fills the account from the nearest sales
' or purchase document above it in the parent chain. When an active record is saved, it is
' rejected if another active record for the same business object and account has a matching
' account number.
Imports OblaTec.BusinessSuite.Sales.Documents
Imports OblaTec.BusinessSuite.Purchase.Documents
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global
Imports Nortavex.Business.Finance

Namespace Financials.Creditors
    Public Class PaymentMethodBase
        Inherits OblaTec.BusinessSuite.BusinessSuiteBase

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            ' Only an item with ID zero and no account yet gets the default, so a preset or stored
            ' account is never overwritten.
            If ID = 0 AndAlso Properties("AccountPaymentDetail_Account_ID").IsEmpty Then
                Me.Properties("AccountPaymentDetail_Account_ID").Value = GetParentAccountID(Me.Parent)
            End If

        End Sub

        ''' <summary>
        ''' Recurses up through Parent until a sales or purchase document is found. Returns 0 when
        ''' the chain ends or any error occurs, which is logged.
        ''' </summary>
        Private Function GetParentAccountID(Parent As BusinessItem) As Long

            Try
                ' Get the new ID
                If Parent Is Nothing Then Return 0
                If TypeOf Parent Is Sales.Documents.DocumentBase Then Return CLng(Parent.Properties("SalesDocument_Account_ID").Value)
                If TypeOf Parent Is Purchase.Documents.DocumentBase Then Return CLng(Parent.Properties("PurchaseDocument_Account_ID").Value)
                Return GetParentAccountID(Parent.Parent)

            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
                Return 0
            End Try

        End Function

        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)

            ' Inactive details are never checked, so several inactive records may share a number.
            If Not Cancel AndAlso CBool(Me.Properties("AccountPaymentDetail_Active").Value) Then
                ' check i detail with same number already exists?

                Dim Df As String =
                   "SELECT 1 FROM terpAccountsPaymentDetails" &
                   " WHERE AccountPaymentDetail_Account_ID = " & CLng(Me.Properties("AccountPaymentDetail_Account_ID").Value) &
                   " AND AccountPaymentDetail_BOID = " & Me.BusinessObject.ID &
                   " AND AccountPaymentDetail_AccountNumber LIKE " & CDBStr(CStr(Me.Properties("AccountPaymentDetail_AccountNumber").Value)) &
                   " AND AccountPaymentDetail_ID <> " & Me.ID & " AND AccountPaymentDetail_Active=1"
                ' AccountPaymentDetail_ID <> Me.ID keeps the record from matching itself when it
                ' is saved again.
                If Portal.GetTable(Df).RowCount > 0 Then Throw New BW2CancelledException("AccountPaymentDetailsAlreadyExist")
            End If

        End Sub

    End Class
End Namespace
