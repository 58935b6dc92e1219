' Models a line of an assembling document whose product may be a bill of materials, adding two
' runtime properties when the line is created. The line's total quantity is its own quantity times
' the parent document's quantity, recomputed at creation and whenever the line quantity changes.
' Read-only state follows the parent document, and a line with no parent is locked once it has an
' ID. An action opens the line's product, asks AssemblingDocument to build an assembling order for
' the total quantity with the parent's company and site, and shows the new order.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.UI
Imports Nortavex.Business.BusinessMethods
Imports Nortavex.Business.BusinessMethods.Sales
Imports Nortavex.BW2Client.BusinessObjects


Namespace Products

    Public Class AssemblingDocumentItem
        Inherits OblaTec.BusinessSuite.BusinessSuiteBase

#Region " Initialisation "

        Protected Overrides Sub OnCreate()
            ' Runtime_ProductIsBOM is true when the product's business-object identifier from the
            ' portal cache equals the fixed identifier string below.
            MyBase.OnCreate()
            'Définit la propriété runtime permettant d'identifier si le produit est une nomenclature ou non pour l'affichage sur un sous-projet ou une ligne du document d'assemblage
            Properties.Add("Runtime_ProductIsBOM", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0).Value = _
                Portal.Cache.GetItemBOGUID(CLng(Properties("AssemblingDocumentItem_Product_ID").Value)) = _
                "6547eb1b-205a-4049-bed4-16413fe25f28"

            'Ajoute les propriétés calculées
            Properties.Add("Runtime_TotalQuantity", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
            ' Called only after Runtime_TotalQuantity is added, since it writes to it; without a
            ' parent the value is left unset.
            RefreshTotalQuantity()

        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            ' Only the line quantity triggers a refresh; a later change to the parent's quantity
            ' is not picked up here.
            If sender.Name = "AssemblingDocumentItem_Quantity" Then
                RefreshTotalQuantity()
            End If
        End Sub

        Private Sub RefreshTotalQuantity()
            If Parent IsNot Nothing AndAlso Parent.Properties.Exists("AssemblingDocument_Quantity") Then
                ' Example: parent quantity 3 and line quantity 2 give a total of 6. The Exists
                ' check skips parents that lack the quantity property.
                Properties("Runtime_TotalQuantity").Value = CDec(Parent.Properties("AssemblingDocument_Quantity").Value) * CDec(Properties("AssemblingDocumentItem_Quantity").Value)
            End If
        End Sub

#End Region

#Region " Validation pour propriétés en lecture seule "

        Protected Overrides Sub SetReadOnly()
            ' Reset first so the base class and the checks below decide afresh rather than keeping
            ' an earlier locked state.
            [ReadOnly] = False
            MyBase.SetReadOnly()
            'Vérifie si un document d'assemblage est en lecture seule
            If Not [ReadOnly] Then
                If Parent IsNot Nothing Then
                    If Parent.ReadOnly Then
                        [ReadOnly] = True
                        Exit Sub
                    End If
                Else
                    ' A parentless line that is already stored (nonzero ID) is locked, so only new
                    ' lines can be edited on their own.
                    If ID <> 0 Then
                        [ReadOnly] = True
                        Exit Sub
                    End If
                End If
            End If
        End Sub

#End Region

        <CallableAction(CallableActionMode.None)>
        Public Sub GenerateAssemblingOrder()
            ' Declared outside Try so the Finally block can close it.
            Dim prod As BusinessItem = Nothing
            Try
                Dim companyID As Long = 0
                Dim companySiteID As Long = 0
                ' Company and site stay 0 when there is no open parent that carries them.
                If Parent IsNot Nothing AndAlso Not Parent.IsClosed AndAlso Parent.Properties.Exists("AssemblingDocument_Company_ID") Then
                    companyID = CLng(Parent.Properties("AssemblingDocument_Company_ID").Value)
                    companySiteID = CLng(Parent.Properties("AssemblingDocument_CompanySite_ID").Value)
                End If

                Dim productID As Long = CLng(Properties("AssemblingDocumentItem_Product_ID").Value)
                If productID = 0 Then
                    Throw New ArgumentException("Product should be defined for the assembling order line in order to generate an assembling order from it!")
                End If

                'Récupère le produit reliée à cette ligne du document d'assemblage
                prod = CType(OpenItem(productID, BusinessItem.OpenStyle.OpenForWrite, Nothing), BillOfMaterial)

                'Récupère la quantité de la nomenclature à produire
                Dim prodQty As Decimal = CType(Properties("AssemblingDocumentItem_Quantity").Value, Decimal)
                Dim docQty As Decimal = 1
                If Parent IsNot Nothing Then docQty = CType(Parent.Properties("AssemblingDocument_Quantity").Value, Decimal)
                'Créer l'ordre d'assemblage
                Dim assemblingOrderID As Long = AssemblingDocument.GenerateAssemblingOrder(prod, prodQty * docQty, companyID, companySiteID)

                'Ouvre le document créé et le présente
                Portal.OpenItem(assemblingOrderID, BusinessItem.OpenStyle.OpenReadOnly, Nothing).Show()

            Catch ex As Exception
                ' Any failure, including a missing product, is shown to the user instead of
                ' propagating to the caller.
                MsgBox(ex.Message, "Error", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
            Finally
                ' The product was opened for write, so it is closed on success and failure alike.
                If prod IsNot Nothing AndAlso Not prod.IsClosed Then prod.Close()
            End Try
        End Sub

    End Class

End Namespace
