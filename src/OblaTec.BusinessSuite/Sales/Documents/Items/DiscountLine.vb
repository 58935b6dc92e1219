Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Items

Namespace Sales.Documents.Items
    Public Class DiscountLine
        Inherits DiscountLineBase
        Public Const BusinessObjectGuid As String = "02828481-72fe-4fc4-b90c-e6c9b03adcac"

        ''' <summary>
        ''' A line with a parent item is rejected before the base save logic runs.
        ''' </summary>
        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            If Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value IsNot Nothing Then
                Throw New BW2CancelledException("OrderDiscountLineInAGroup", Nothing)
            End If
            MyBase.OnBeforeSave(Cancel)
        End Sub

        Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As System.Collections.Hashtable)
            Dim sql As String
            MyBase.OnSaveInternal(dbs, propertyResolver)
            ' Check under the mark MultipleOrderDiscountLines. The query selects other discount
            ' lines of this type in the same document that have the same group, or no group when
            ' this line has none. CheckType.Empty pairs the check with an empty result.
            dbs.AddMark("MultipleOrderDiscountLines")
            sql = "SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems"
            sql &= " JOIN terpSalesDocumentsItems2 ON SalesDocumentItem_ID = SalesDocumentItem2_ID"
            sql &= " WHERE SalesDocumentItem_SalesDocument_ID = "
            ' The document id is a ResolveID when the document is saved in the same script and has
            ' no id yet; otherwise it is a plain number.
            If TypeOf Properties("SalesDocumentItem_SalesDocument_ID").Value Is ResolveID Then
                sql &= DirectCast(Properties("SalesDocumentItem_SalesDocument_ID").Value, ResolveID).ToResolverString
            Else
                sql &= CLng(Properties("SalesDocumentItem_SalesDocument_ID").Value)
            End If
            ' Excludes this line itself: its id once it is saved, otherwise its id resolved from
            ' the GUID inside the script.
            sql &= " AND SalesDocumentItem_ID <> " & IIf(ID <> 0, ID, ResolveID.FromGuid(dbs, GUID)).ToString
            sql &= " AND SalesDocumentItem_BOID = " & Portal.GetItemIDbyGUID(BusinessObjectGuid)
            If CLng(Properties("SalesDocumentItem2_Item01_Item_ID").Value) <> 0 Then
                sql &= " AND SalesDocumentItem2_Item01_Item_ID = " & CLng(Properties("SalesDocumentItem2_Item01_Item_ID").Value)
            Else
                sql &= " AND (SalesDocumentItem2_Item01_Item_ID IS NULL OR SalesDocumentItem2_Item01_Item_ID = 0)"
            End If
            dbs.AddCheck(CheckType.Empty, sql)
            dbs.AddMark("")

            ' Check under the mark BadDiscountLineTaxCode. The query selects any item of the
            ' document with a different tax code, limited to products of the line's group when one
            ' is set.
            dbs.AddMark("BadDiscountLineTaxCode")
            sql = "SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems"
            sql &= " WHERE SalesDocumentItem_SalesDocument_ID = "
            If TypeOf Properties("SalesDocumentItem_SalesDocument_ID").Value Is ResolveID Then
                sql &= DirectCast(Properties("SalesDocumentItem_SalesDocument_ID").Value, ResolveID).ToResolverString
            Else
                sql &= CLng(Properties("SalesDocumentItem_SalesDocument_ID").Value)
            End If
            sql &= " AND SalesDocumentItem_TaxCode_ID <> " & CLng(Properties("SalesDocumentItem_TaxCode_ID").Value)
            If CLng(Properties("SalesDocumentItem2_Item01_Item_ID").Value) <> 0 Then
                sql &= " AND EXISTS (SELECT 1 FROM terpProducts WHERE Product_Group_Dimension_ID = " & CLng(Properties("SalesDocumentItem2_Item01_Item_ID").Value)
                sql &= " AND SalesDocumentItem_Product_ID = Product_ID)"
            End If
            dbs.AddCheck(CheckType.Empty, sql)
            dbs.AddMark("")

            ' Amounts are recomputed only when DoNotRefreshTotals is off and a value that affects
            ' them has changed.
            If DoNotRefreshTotals = False Then
                If Properties("SalesDocumentItem_Discount").HasChanged OrElse Properties("SalesDocumentItem_DiscountPercent").HasChanged OrElse Properties("SalesDocumentItem_Taxcode_ID").HasChanged OrElse Properties("SalesDocumentItem_FinancialAccount_ID").HasChanged OrElse Properties("SalesDocumentItem2_Item01_Item_ID").HasChanged Then
                    Dim strDocumentIDRes As String
                    Dim objDocumentID As Object
                    objDocumentID = Properties("SalesDocumentItem_SalesDocument_ID").Value
                    If TypeOf objDocumentID Is ResolveID Then
                        strDocumentIDRes = DirectCast(objDocumentID, ResolveID).ResolverString(dbs)
                    Else
                        strDocumentIDRes = CStr(objDocumentID)
                    End If
                    DocumentBase.RefreshAmounts(dbs, "Sales", strDocumentIDRes)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Example: with a group set and a percent of 12.5, the text is the formatted group caption
        ''' followed by " 12.50%". A percent of 0 or less appends the FixedAmount caption with no
        ''' separator added.
        ''' </summary>
        Protected Overrides ReadOnly Property AutogeneratedDescription() As String
            Get
                Dim strNewDescription As String
                Dim decDiscountPercent As Decimal
                strNewDescription = String.Empty
                If CLng(Properties("SalesDocumentItem2_Item01_Item_ID").Value) <> 0 Then
                    strNewDescription &= String.Format(GetCaptionByKey("ProductGroupDiscountLineName"), Portal.Cache.GetItemText(CLng(Properties("SalesDocumentItem2_Item01_Item_ID").Value), "[{Caption_Caption[{CurrentLanguage}]}]"))
                Else
                    strNewDescription &= GetCaptionByKey("OrderDiscountLineName")
                End If
                decDiscountPercent = CDec(Properties("SalesDocumentItem_DiscountPercent").Value)
                If decDiscountPercent > 0 Then
                    'order discount is percent based
                    strNewDescription &= String.Format(" {0:f2}%", CDec(Properties("SalesDocumentItem_DiscountPercent").Value))
                Else
                    'order discount is fixed amount:
                    strNewDescription &= GetCaptionByKey("FixedAmount")
                End If
                Return strNewDescription
            End Get
        End Property
    End Class
End Namespace
