' A purchase document type that takes all of its behaviour from DocumentBase. Its only member is a
' constructor that calls the base constructor.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports NortaVex.Business.Appointments
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents

Namespace Purchase.Documents
    Public Class Abonnement
        Inherits DocumentBase

        Public Sub New()
            MyBase.new()
        End Sub

    End Class
End Namespace
