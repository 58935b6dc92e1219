' A payment method for foreign accounts, where the creditor agent is named either by a SWIFT BIC
' (agent type 0) or by a bank record (agent type 1). Changing the agent type switches which layout
' container is visible and clears the identity field of the other type. Seven read-only helper
' properties mirror the chosen bank's row from terpBanks. They are added in OnCreate before they
' are first filled, so AddBankDataProperties must run before LoadBankDataProperties. The shared
' helpers work on any BusinessItem that carries these properties. Before each save, the BIC and
' account number are normalised and then the base checks run.
Imports System.Text
Imports Nortavex.Business.FinancialMessages.CheckDigitFunctions
Imports System.Globalization
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools

Namespace Financials.Creditors

    Public Class PaymentMethodForeign
        Inherits PaymentMethodBase

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' The agent type is a required, strict list with only two entries: 0 for SWIFT BIC and
            ' 1 for Bank. UpdateBankIdentityFields and UpdateForeignContainersVisibility rely on
            ' these two values.
            Dim creditorAgentTypeProperty As BusinessProperty = Properties("AccountPaymentDetail_CreditorAgentType")
            creditorAgentTypeProperty.RequiresValue = True
            Dim creditorAgentTypeListItems As ListItems = New ListItems(True)
            creditorAgentTypeListItems.Add(0, GetCaptionByKey("SWIFTBIC"))
            creditorAgentTypeListItems.Add(1, GetCaptionByKey("Bank"))
            creditorAgentTypeProperty.ListItems = creditorAgentTypeListItems
            creditorAgentTypeProperty.ListStrict = True

            ' Only a new record (ID 0) gets the default BIC type, so a stored record keeps the
            ' type it was saved with.
            If ID = 0 Then
                creditorAgentTypeProperty.Value = 0
            End If

            creditorAgentTypeProperty = Nothing

            ' The helper properties are added first because LoadBankDataProperties writes to them
            ' by name. The initial fill then uses the bank ID already on the record, where 0
            ' leaves them empty.
            AddBankDataProperties(Me)
            LoadBankDataProperties(Me, Portal, Properties("AccountPaymentDetail_Bank_ID").Value)
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            UpdateForeignContainersVisibility()
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)

            Select Case sender.Name
                Case "AccountPaymentDetail_Bank_ID"
                    ' CLng turns a Nothing old value into 0, so the bank data is reloaded only on
                    ' a real change, for example from 0 to 5, and not when the same ID is set
                    ' again.
                    If CLng(sender.Value) <> CLng(OldValue) Then
                        LoadBankDataProperties(Me, Portal, sender.Value)
                    End If

                Case "AccountPaymentDetail_CreditorAgentType"
                    ' Visibility is updated before the field that does not belong to the new type
                    ' is cleared.
                    UpdateForeignContainersVisibility()
                    UpdateBankIdentityFields()
            End Select
        End Sub

        ''' <summary>
        ''' Choosing BIC (0) resets the bank ID to 0. Choosing Bank (1) clears the BIC. Any other
        ''' value leaves both fields as they are.
        ''' </summary>
        Private Sub UpdateBankIdentityFields()
            Dim creditorAgentType As Integer = Properties("AccountPaymentDetail_CreditorAgentType").Value
            If creditorAgentType = 0 Then
                Properties("AccountPaymentDetail_Bank_ID").Value = 0
            Else
                If creditorAgentType = 1 Then
                    Properties("AccountPaymentDetail_BankIdentifierCode").Value = Nothing
                End If
            End If
        End Sub

        Private Sub UpdateForeignContainersVisibility()
            ' Without a host there are no containers to change, so the method does nothing.
            ' OnLayout calls it again so the visibility matches the agent type once a layout
            ' exists.
            If Host IsNot Nothing Then
                Dim CreditorAgentTypeIsBic As Boolean = Properties("AccountPaymentDetail_CreditorAgentType").Value = 0
                Host.Container("ForeignBic").Visible = CreditorAgentTypeIsBic
                Host.Container("ForeignBank").Visible = Not CreditorAgentTypeIsBic
            End If
        End Sub

        ''' <summary>
        ''' A bank ID of 0 empties all seven helper fields, setting the country to 0 and the rest to
        ''' Nothing. Any other ID reads that bank's row and copies its columns across. Omitting the
        ''' ID has the same effect as passing 0.
        ''' </summary>
        Public Shared Sub LoadBankDataProperties(bi As BusinessItem, portal As Portal, Optional bankId As Long = 0)
            If bankId = 0 Then
                bi.Properties("Foreign_AccountPaymentDetail_Bank_ClearingNumber").Value = Nothing
                bi.Properties("Foreign_AccountPaymentDetail_Bank_Name").Value = Nothing
                bi.Properties("Foreign_AccountPaymentDetail_Bank_Street").Value = Nothing
                bi.Properties("Foreign_AccountPaymentDetail_Bank_PostalCode").Value = Nothing
                bi.Properties("Foreign_AccountPaymentDetail_Bank_City").Value = Nothing
                bi.Properties("Foreign_AccountPaymentDetail_Bank_Country_Dimension_ID").Value = 0
                bi.Properties("Foreign_AccountPaymentDetail_Bank_HouseNumber").Value = Nothing
            Else
                ' The query selects by the numeric bank ID. GetValue then reads each named column
                ' from the result.
                Dim bankTable As Table = portal.GetTable("SELECT * FROM terpBanks WHERE Bank_ID = " & bankId)

                bi.Properties("Foreign_AccountPaymentDetail_Bank_ClearingNumber").Value = CStr(bankTable.GetValue("Bank_ClearingNumber"))
                bi.Properties("Foreign_AccountPaymentDetail_Bank_Name").Value = CStr(bankTable.GetValue("Bank_Name"))
                bi.Properties("Foreign_AccountPaymentDetail_Bank_Street").Value = CStr(bankTable.GetValue("Bank_Street"))
                bi.Properties("Foreign_AccountPaymentDetail_Bank_PostalCode").Value = CStr(bankTable.GetValue("Bank_PostalCode"))
                bi.Properties("Foreign_AccountPaymentDetail_Bank_City").Value = CStr(bankTable.GetValue("Bank_City"))
                ' The country is held as a dimension ID (a tID property), so it is converted to
                ' Long, unlike the other fields, which are stored as text.
                bi.Properties("Foreign_AccountPaymentDetail_Bank_Country_Dimension_ID").Value = CLng(bankTable.GetValue("Bank_Country_Dimension_ID"))
                bi.Properties("Foreign_AccountPaymentDetail_Bank_HouseNumber").Value = CStr(bankTable.GetValue("Bank_HouseNumber"))
            End If
        End Sub

        ''' <summary>
        ''' Returns an empty string for bank ID 0. For any other ID it returns one "caption: value"
        ''' line per bank field, each ending with a line break. The country is shown as its medium
        ''' text from the portal cache instead of its ID. Street and house number share the last
        ''' line, for example "Street: Main Road, 12".
        ''' </summary>
        Public Overloads Shared Function BuildBankDataTooltip(bi As BusinessItem, portal As Portal, bankId As Long) As String
            If bankId = 0 Then
                Return String.Empty
            Else
                Dim bankTable As Table = portal.GetTable("SELECT * FROM terpBanks WHERE Bank_ID = " & bankId)

                Dim bankTooltip As StringBuilder = New StringBuilder
                bankTooltip.Append(bi.GetCaptionByKey("BankCode")).Append(": ").AppendLine(CStr(bankTable.GetValue("Bank_ClearingNumber")))
                bankTooltip.Append(bi.GetCaptionByKey("Bank_Name")).Append(": ").AppendLine(CStr(bankTable.GetValue("Bank_Name")))
                bankTooltip.Append(bi.GetCaptionByKey("Bank_Country_Dimension_ID")).Append(": ").AppendLine(portal.Cache.GetItemTextMedium(CLng(bankTable.GetValue("Bank_Country_Dimension_ID"))))
                bankTooltip.Append(bi.GetCaptionByKey("Bank_PostalCode")).Append(": ").AppendLine(CStr(bankTable.GetValue("Bank_PostalCode")))
                bankTooltip.Append(bi.GetCaptionByKey("Bank_City")).Append(": ").AppendLine(CStr(bankTable.GetValue("Bank_City")))
                bankTooltip.Append(bi.GetCaptionByKey("Bank_Street")).Append(": ").Append(CStr(bankTable.GetValue("Bank_Street"))).Append(", ").AppendLine(CStr(bankTable.GetValue("Bank_HouseNumber")))

                Return bankTooltip.ToString
            End If
        End Function

        ''' <summary>
        ''' Adds the seven bank mirror properties. All are read-only and not required, so they only
        ''' display data and never block a save. The country is typed tID and the others tString.
        ''' </summary>
        Public Shared Sub AddBankDataProperties(bi As BusinessItem)
            Dim bp01 As BusinessProperty = bi.Properties.Add("Foreign_AccountPaymentDetail_Bank_ClearingNumber", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
            bp01.RequiresValue = False
            bp01.ReadOnly = True
            Dim bp02 As BusinessProperty = bi.Properties.Add("Foreign_AccountPaymentDetail_Bank_Name", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
            bp02.RequiresValue = False
            bp02.ReadOnly = True
            Dim bp03 As BusinessProperty = bi.Properties.Add("Foreign_AccountPaymentDetail_Bank_Street", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
            bp03.RequiresValue = False
            bp03.ReadOnly = True
            Dim bp04 As BusinessProperty = bi.Properties.Add("Foreign_AccountPaymentDetail_Bank_PostalCode", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
            bp04.RequiresValue = False
            bp04.ReadOnly = True
            Dim bp05 As BusinessProperty = bi.Properties.Add("Foreign_AccountPaymentDetail_Bank_City", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
            bp05.RequiresValue = False
            bp05.ReadOnly = True
            Dim bp06 As BusinessProperty = bi.Properties.Add("Foreign_AccountPaymentDetail_Bank_Country_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
            bp06.RequiresValue = False
            bp06.ReadOnly = True
            Dim bp07 As BusinessProperty = bi.Properties.Add("Foreign_AccountPaymentDetail_Bank_HouseNumber", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
            bp07.RequiresValue = False
            bp07.ReadOnly = True
        End Sub

        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            Dim bic As BusinessProperty = Properties("AccountPaymentDetail_BankIdentifierCode")
            ' BIC and account number are normalised on every save, before the base checks see them,
            ' so the duplicate check compares the account number as it is stored.
            bic.Value = FormatBIC(CStr(bic.Value))

            ' Spaces are removed and letters are upper-cased using the invariant culture, so the
            ' result does not depend on the user's locale. For example, "de89 3704 0044" becomes
            ' "DE8937040044".
            Dim account As BusinessProperty = Properties("AccountPaymentDetail_AccountNumber")
            account.Value = CStr(account.Value).Replace(" ", "").ToUpper(CultureInfo.InvariantCulture)

            MyBase.OnBeforeSave(Cancel)
        End Sub

    End Class
End Namespace
