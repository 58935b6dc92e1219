' When the dunning's financial account changes, this looks up that account's default tax code in
' the portal cache and copies it into the dunning's tax code, after the base class handles the
' change.
Imports OblaTec.BusinessSuite.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.BusinessViews
Imports OblaTec.Xfer.Business

Namespace Financials.Debtors
Public Class Dunning
    Inherits BusinessSuiteBase
    
    Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        If sender.Name = "Dunning_FinancialAccount_ID" Then
            Dim lngTemp As Long=sender.Value
            ' For a Long, Nothing means 0, so an unset account skips the lookup.
            If lngTemp  <> Nothing Then
                Dim lngItemID As Long = Portal.Cache.GetItemID(lngTemp, "[{FinancialAccount_Default_Taxcode_ID}]")

                ' A zero result keeps whatever tax code is already set.
                If lngItemID <> Nothing Then
                    Me.Properties("Dunning_TaxCode_ID").Value = lngItemID
                End If
                
            End If
        End If

    End Sub
   
End Class
End Namespace
