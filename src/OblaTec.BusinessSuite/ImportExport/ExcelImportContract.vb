' Imports contracts from Excel rows into sales documents, adding contract-specific hooks on top of
' ImportBase. While properties are being set, account number columns are turned into account IDs,
' and each row's contract number is remembered per item GUID in m_ContractNumbers. After an item
' is saved, that number is written straight to terpSalesDocuments by an UPDATE added to the same
' script. A new document is found through a resolver, a saved one by its ID, and newly created
' documents are flagged as requiring activation.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Namespace ImportExport
Public Class ExcelImportContract
    Inherits FromExcel.ImportBase

#Region "Private Fields"

    ''' <summary>
    ''' Maps an item GUID to the contract number read for it; it is filled in OnSetProperty and read
    ''' back in OnAfterSaveItem.
    ''' </summary>
    Protected m_ContractNumbers As New Hashtable


#End Region


#Region " Constructors "

    Public Sub New(bItem As BusinessItem, boGUID As String, Optional additionalProperties As Hashtable = Nothing)
        MyBase.New(bItem, boGUID, "", additionalProperties)
        ImportName = "ImportContracts"
        UpdateColumnName = "SalesDocument_Number"

    End Sub

#End Region

#Region "Override Methods"

    Protected Overrides Sub OnCheckColumnsAvailable(ByRef message As String)
        MyBase.OnCheckColumnsAvailable(message)

        ' Both columns must be present in the sheet, in addition to whatever the base class
        ' already checks.
        CheckColumnAvailable("SalesDocument_Number", message)
        CheckColumnAvailable("SalesDocument_Personnel_ID", message)
    End Sub

    Protected Overrides Sub OnImportItem(dbScript As DBScript, bItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
        MyBase.OnImportItem(dbScript, bItem)
        ' ID 0 means the item is new, so only newly created documents get the activation flag.
        If bItem.ID = 0 Then
            bItem.Properties("SalesDocument_ImportRequiresActivation").ManagedValue = True
        End If
    End Sub

    Protected Overrides Sub OnSetProperty(toBItem As BusinessItem, propertyInfo As PropertyInfo, value As String, ByRef cancel As Boolean)
        Select Case propertyInfo.Name
            Case "SalesDocument_Account_ID"
                ' Setting cancel stops the base from writing the raw number, and the looked-up
                ' account ID is set instead. An unknown number (ID 0) aborts the row with the
                ' localized caption, with its placeholder replaced by the number from the sheet.
                cancel = True
                Dim account_ID As Long = FindID(propertyInfo.BrowseGUID, value, "[{Account_Number}]")
                If account_ID = 0 Then
                    Throw New Exception(Replace(m_BItem.GetCaptionByKey("AccountNotExisting"), "[{Account_Number}]", value, 1, -1, CompareMethod.Text))
                End If

                toBItem.Properties("SalesDocument_Account_ID").ManagedValue = account_ID
            Case "SalesDocument_AddressInvoiceTo_Account_ID"
                cancel = True
                ' The invoice-to account follows the same lookup and error rule as the main
                ' account above.
                Dim account_ID As Long = FindID(propertyInfo.BrowseGUID, value, "[{Account_Number}]")
                If account_ID = 0 Then
                    Throw New Exception(Replace(m_BItem.GetCaptionByKey("AccountNotExisting"), "[{Account_Number}]", value, 1, -1, CompareMethod.Text))
                End If

                toBItem.Properties("SalesDocument_AddressInvoiceTo_Account_ID").ManagedValue = account_ID
            Case "SalesDocument_Number"
                ' Cancel is not set here, so the number is also assigned normally; the copy kept
                ' here is written again after the save.
                m_ContractNumbers(toBItem.GUID) = value
        End Select
    End Sub

    Protected Overrides Sub OnAfterSaveItem(dbScript As DBScript, bItem As BusinessItem)
        If m_ContractNumbers.Count > 0 Then
            ' A saved item is targeted by its own ID. A new item has no ID yet, so the resolver
            ' string lets the script refer to the ID assigned when it runs.
            If Not bItem.ID = 0 Then
                dbScript.AddSQL("UPDATE terpSalesDocuments SET SalesDocument_Number=" & CDBStr(m_ContractNumbers(bItem.GUID)) & " WHERE SalesDocument_ID = " & bItem.ID)
            Else
                dbScript.AddSQL("UPDATE terpSalesDocuments SET SalesDocument_Number=" & CDBStr(m_ContractNumbers(bItem.GUID)) & " WHERE SalesDocument_ID = " & ResolveID.GetResolverString(dbScript, bItem.GUID))
            End If
        End If
    End Sub

#End Region

End Class
End Namespace
