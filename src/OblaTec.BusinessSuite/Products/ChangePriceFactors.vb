' Asks the user for one non-negative percentage and writes it into a named factor property on
' every selected item, all in a single database script. ChangeAFactor prompts until the input
' parses or the prompt returns Nothing, then passes each ID to UpdateFactor. An ID whose item
' lacks the property is treated as a product, and its variants are updated instead. All saves are
' queued in one transaction and written by one Execute at the end.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Namespace Products
Public NotInheritable Class ChangePriceFactors
    ''' <summary>
    ''' Globally changes a defined factor. 
    ''' </summary>
    Public Shared Sub ChangeAFactor(ByVal aci As ActionCallerInfo, ByVal propertyName As String)
        ' The value -1 marks that nothing was accepted. It survives only when the prompt returns
        ' Nothing, which ends the loop and skips all updates.
        Dim value As Decimal = -1.0D
        Dim rebuildFromString As Boolean = True
        While rebuildFromString
            rebuildFromString = False
            Dim fromString As String = Portal.CurrentInstance.Application.StartItem. _
            InputBox("FactorInPercent", "Prime", "msgbox2")

            If Not fromString Is Nothing Then
                Try
                    value = CDec(fromString)
                    ' Negative numbers take the same error path as unparseable text, so both show
                    ' the message and prompt again.
                    If value < 0.0D Then
                        Throw New ArgumentOutOfRangeException()
                    End If
                Catch ex As Exception
                    Portal.CurrentInstance.Application.StartItem.MsgBox("EnterAPositiveDecimal", "BW2PropertyInvalidValueTitle", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly)
                    value = -1.0D
                    rebuildFromString = True
                End Try
            End If
        End While

        If value >= 0.0D Then
            Using dbs As DBScript = Portal.CurrentInstance.CreateDBScript
                ' Every item save is collected into this one transaction, so nothing is written
                ' until Execute runs for the whole selection.
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                For Each id As Long In aci.RelatedItemIDRange
                    Dim returnValue As Boolean = UpdateFactor(id, propertyName, value, dbs)

                    ' False means the item has no such property. For example, a product whose
                    ' factor lives on its variants gets each matching row of terpProductsVariants
                    ' updated instead.
                    If Not returnValue Then
                        Dim querySql As String = "SELECT ProductVariant_ID FROM terpProductsVariants WHERE ProductVariant_Product_ID = " & id
                        Dim productVariantsTable As Table = Portal.CurrentInstance.GetTableNoCacheUpdate(querySql)

                        If Not productVariantsTable Is Nothing AndAlso productVariantsTable.RowCount > 0 Then
                            For row As Integer = 0 To productVariantsTable.RowCount - 1
                                Dim returnValue2 As Boolean = UpdateFactor(productVariantsTable.GetValue(row, "ProductVariant_ID"), propertyName, value, dbs)
                                If Not returnValue2 Then
                                    ' This is logged once per variant that also lacks the
                                    ' property, and a product with no variants logs nothing.
                                    Portal.CurrentInstance.Trace.Log("Error when updating " & propertyName & ". Item is neither product, nor variant")
                                End If
                            Next
                        End If
                    End If

                Next
                dbs.Execute()
            End Using
        End If
    End Sub


    ''' <summary>
    ''' Changes the factor valuefor the object with the id id. Param PropertyName defines which factor to change.
    ''' </summary>
    Public Shared Function UpdateFactor(ByVal id As Long, ByVal propertyName As String, ByVal value As Decimal, ByVal dbs As BW2Browser.Database.DBScript) As Boolean
        ' Opens the item, sets the factor and queues its save into the caller's script. It returns
        ' False without changes when the property does not exist.
        Dim result As Boolean = False
        Dim bi As BusinessItem = OblaTec.BW2Browser.Portal.CurrentInstance.OpenItem(id)
        Try
            If bi.Properties.Exists(propertyName) Then
                'do the transfer
                bi.Properties(propertyName).Value = value
                bi.SaveAndCloseToDBScript(dbs, False)
                ' Clearing the reference makes the Finally block skip Close after a queued save.
                ' When the property is missing or an exception occurs, the item is closed there
                ' instead.
                bi = Nothing
                result = True
            End If
        Finally
            If Not bi Is Nothing Then
                bi.Close()
            End If
        End Try
        Return result
    End Function
End Class
End Namespace
