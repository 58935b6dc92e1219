' A delivery note on the purchase side whose behaviour comes entirely from DocumentBase. It adds
' nothing beyond a constructor that calls the base constructor.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports NortaVex.Business
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports NortaVex.Business.Appointments
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents

Namespace Purchase.Documents
    Public Class DeliveryNote
        Inherits DocumentBase

        Public Sub New()
            MyBase.new()
        End Sub
    End Class
End Namespace
