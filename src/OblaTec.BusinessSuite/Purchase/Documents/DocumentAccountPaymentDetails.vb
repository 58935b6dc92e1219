' Edits the payment details of the creditor account on a parent purchase document: the user picks
' a payment detail kind, sees that kind's page, can reuse an active record stored for the account,
' and gets IBAN and reference checks while typing. Four parallel static tables, indexed by the
' same position, link each kind to its business object GUID, host page, payment method dimension
' and editable columns. In OnCreate the item copies the parent's account, bank account, selected
' record and payment code, then subscribes to the parent's events. From then on, changes flow both
' ways: the parent's handlers update this item, and OnPropertyChanged writes values back to the
' parent once m_InitializationCompleted is set. When the parent is about to save,
' Invoice_BeforeCheckSave validates the input and, if no stored record was chosen, creates a new
' one from the typed fields.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BusinessSuite.Financials.Creditors
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Erp

Namespace Purchase.Documents
    Public Class DocumentAccountPaymentDetails
        Inherits BusinessItem

        ''' <summary>
        ''' Maps each account number to the AccountPaymentDetail_ID of an active record for the
        ''' current account and kind. LoadSuggestions fills it, keeping the first row when an
        ''' account number repeats. The end of OnPropertyChanged reads it, so typing a known number
        ''' selects the existing record instead of creating a new one.
        ''' </summary>
        Private m_PaymentDetailsSuggestions As Dictionary(Of String, Long)
        ''' <summary>
        ''' Set only at the end of OnCreate when the parent exposes the account property. While it
        ''' is False, values copied from the parent do not echo back to it, and the account and kind
        ''' handlers skip loading records.
        ''' </summary>
        Private m_InitializationCompleted As Boolean

        ''' <summary>
        ''' Resolved once per instance. OnPropertyValidate uses it for both the plain IBAN check and
        ''' the QR-IBAN check.
        ''' </summary>
        Private ReadOnly ibanValidator As Business.Finance.IProxyIbanValidator =
            ContainerFactory.GetItem(Of Business.Finance.IProxyIbanValidator)(Nothing)

        Private ReadOnly ibanFormatter As Business.Finance.IIbanFormatter =
            ContainerFactory.GetItem(Of Business.Finance.IIbanFormatter)(Nothing)

        ''' <summary>
        ''' Index k in this array, PaymentDetailsPageNames, PaymentDetailsTransactionGuids and
        ''' PaymentDetailsPropertyNames describes the same kind, so an entry added or moved here
        ''' must be added or moved in all four. For example, index 2 pairs the payment slip object
        ''' with "pagePaymentSlip", PaymentModeEsr and the "PaymentSlip_" group.
        ''' </summary>
        Private Shared ReadOnly PaymentDetailsBoGuids As String() = {
            Constants.Finance.Objects.PaymentDetailIban.Guid,
            Constants.Finance.Objects.PaymentDetailCash.Guid,
            Constants.Finance.Objects.PaymentDetailPaymentSlip.Guid,
            Constants.Finance.Objects.PaymentDetailCreditCard.Guid,
            Constants.Finance.Objects.PaymentDetailSepa.Guid,
            Constants.Finance.Objects.PaymentDetailForeign.Guid,
            Constants.Finance.Objects.PaymentDetailQR.Guid}

        ''' <summary>
        ''' Kinds that carry a charging rule. OnCreate and ResetChargingRules look up each id's
        ''' charging rule and account number properties through GetPaymentDetailsProperty, so every
        ''' id here needs both columns in its group of PaymentDetailsPropertyNames.
        ''' </summary>
        Private Shared ReadOnly PaymentDetailsBoIdsWithChargingRule As New List(Of Long)(New Long() {
            Constants.Finance.Objects.PaymentDetailIban.Id,
            Constants.Finance.Objects.PaymentDetailForeign.Id})

        ''' <summary>
        ''' Pages of the host's "Main" frame. UpdatePageVisibility shows the one at the selected
        ''' kind's index.
        ''' </summary>
        Private Shared ReadOnly PaymentDetailsPageNames As String() = {
            "pageIban",
            "pageCash",
            "pagePaymentSlip",
            "pageCreditCard",
            "pageSepa",
            "pageForeign",
            "pageQR"}

        ''' <summary>
        ''' Written to AccountPaymentDetail_PaymentMethod_ID by SavePaymentDetails. Cash (index 1)
        ''' and credit card (index 3) have Nothing here, so their new records get no payment method.
        ''' </summary>
        Private Shared ReadOnly PaymentDetailsTransactionGuids As String() = {
            Constants.Finance.Dimensions.PaymentModeIban.Guid,
            Nothing,
            Constants.Finance.Dimensions.PaymentModeEsr.Guid,
            Nothing,
            Constants.Finance.Dimensions.PaymentModeSepa.Guid,
            Constants.Finance.Dimensions.PaymentModeForeign.Guid,
            Constants.Finance.Dimensions.PaymentModeQR.Guid}

        ''' <summary>
        ''' Element 0 of each group is the local prefix; the rest are column names of the payment
        ''' detail record. A local property name is prefix plus column, e.g. "Sepa_" +
        ''' "AccountPaymentDetail_BankIdentifierCode". Only these columns are loaded from a record,
        ''' locked, reset and saved. The reference number properties are absent, so
        ''' ResetPaymentDetailsProperties leaves them alone and they are never written to the
        ''' record.
        ''' </summary>
        Private Shared ReadOnly PaymentDetailsPropertyNames As String()() = {
            New String() {
                "IBAN_",
                "AccountPaymentDetail_AccountNumber",
                "AccountPaymentDetail_BankIdentifierCode",
                "AccountPaymentDetail_PaymentChargingRule_Dimension_ID"},
            New String() {
                "Cash_",
                "AccountPaymentDetail_AccountNumber"},
            New String() {
                "PaymentSlip_",
                "AccountPaymentDetail_AccountNumber",
                "AccountPaymentDetail_Key"},
            New String() {
                "CreditCard_",
                "AccountPaymentDetail_AccountNumber"},
            New String() {
                "Sepa_",
                "AccountPaymentDetail_AccountNumber",
                "AccountPaymentDetail_BankIdentifierCode"},
            New String() {
                "Foreign_",
                "AccountPaymentDetail_CreditorAgentType",
                "AccountPaymentDetail_AccountNumber",
                "AccountPaymentDetail_BankIdentifierCode",
                "AccountPaymentDetail_Bank_ID",
                "AccountPaymentDetail_PaymentChargingRule_Dimension_ID"},
            New String() {
                "QR_",
                "AccountPaymentDetail_AccountNumber"}}

        ''' <summary>
        ''' Id of the selected kind. An empty value reads as 0 through CLng, which the callers treat
        ''' as "no kind chosen".
        ''' </summary>
        Public Property PaymentDetailsBOID As Long
            Get
                Return CLng(Properties("AccountPaymentDetail_BusinessObject_ID").Value)
            End Get
            Set(value As Long)
                Properties("AccountPaymentDetail_BusinessObject_ID").ManagedValue = value
            End Set
        End Property

        ''' <summary>
        ''' GUID form obtained through the portal. Callers compare it ordinally with
        ''' PaymentDetailsBoGuids to find the kind's index.
        ''' </summary>
        Public Property PaymentDetailsBOGuid As String
            Get
                Return Portal.GetItemGUIDbyID(PaymentDetailsBOID)
            End Get
            Set(value As String)
                Properties("AccountPaymentDetail_BusinessObject_ID").ManagedValue = Portal.GetItemIDbyGUID(value)
            End Set
        End Property

        ''' <summary>
        ''' These three flags decide which reference property UpdateReferenceNumber fills and which
        ''' reference change OnPropertyChanged forwards to the parent.
        ''' </summary>
        Public ReadOnly Property IsPaymentSlip As Boolean
            Get
                Return PaymentDetailsBOID = Constants.Finance.Objects.PaymentDetailPaymentSlip.Id
            End Get
        End Property

        Public ReadOnly Property IsQR As Boolean
            Get
                Return PaymentDetailsBOID = Constants.Finance.Objects.PaymentDetailQR.Id
            End Get
        End Property

        Public ReadOnly Property IsIbanPayment As Boolean
            Get
                Return PaymentDetailsBOID = Constants.Finance.Objects.PaymentDetailIban.Id
            End Get
        End Property

        ''' <summary>
        ''' Mirrors the parent's account. Setting it raises OnPropertyChanged, which clears the
        ''' selected record and kind when the previous account was nonzero.
        ''' </summary>
        Public Property AccountId As Long
            Get
                Return CLng(Properties("PurchaseDocument_Account_ID").Value)
            End Get
            Set(value As Long)
                Properties("PurchaseDocument_Account_ID").ManagedValue = value
            End Set
        End Property

        ''' <summary>
        ''' Mirrors the parent's bank account. The charging rule state computed in
        ''' ResetChargingRules, and the payment file type checked in AssertValid, both depend on it.
        ''' </summary>
        Public Property BankAccountId As Long
            Get
                Return CLng(Properties("PurchaseDocument_BankAccount_ID").Value)
            End Get
            Set(value As Long)
                Properties("PurchaseDocument_BankAccount_ID").ManagedValue = value
            End Set
        End Property

        ''' <summary>
        ''' Id of the chosen stored record; 0 means the typed fields describe a new record. A
        ''' nonzero value locks the editor fields and makes SavePaymentDetails do nothing.
        ''' </summary>
        Public Property PaymentDetailsId As Long
            Get
                Return CLng(Properties("PurchaseDocument_AccountPaymentDetail_ID").Value)
            End Get
            Set(value As Long)
                Properties("PurchaseDocument_AccountPaymentDetail_ID").ManagedValue = value
            End Set
        End Property

        ''' <summary>
        ''' Returns False for an unselected kind without asking AccountPaymentDetailsUtils.
        ''' </summary>
        Public ReadOnly Property PaymentReasonAllowed As Boolean
            Get
                Return PaymentDetailsBOID <> 0 AndAlso AccountPaymentDetailsUtils.PaymentReasonAllowed(PaymentDetailsBOID)
            End Get
        End Property

        ''' <summary>
        ''' Defines every editor property first, then pulls the state from the parent. The order
        ''' matters because the copied values trigger OnPropertyChanged, which indexes these
        ''' properties by name.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' These three carry the parent's fields of the same names. They keep those names so
            ' the parent's PropertyChanged handler and this item's handlers can match on one set
            ' of strings.
            Properties.Add("PurchaseDocument_Account_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("PurchaseDocument_BankAccount_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            ' The validation rule fills the bracketed placeholders from this item's properties. A
            ' chosen record must therefore belong to the current account, match the current kind
            ' and be active.
            With Properties.Add("PurchaseDocument_AccountPaymentDetail_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
                .RequiresValue = True
                .BrowseGUID = "59861711-4bb3-49a1-a1a3-a4abbaaa37a6"
                .UserValidationRuleSQL = "AccountPaymentDetail_Account_ID = [{PurchaseDocument_Account_ID}] AND AccountPaymentDetail_BOID = [{AccountPaymentDetail_BusinessObject_ID}] AND AccountPaymentDetail_Active = 1"
            End With

            ' The kind is restricted to the members returned for the same GUID that the record
            ' property above browses.
            With Properties.Add("AccountPaymentDetail_BusinessObject_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
                .RequiresValue = True
                .BrowseGUID = "6757bd16-bb73-4418-96b9-0371e087edee"
                .UserValidationRuleSQL = "Stream_ID IN ([{GetBusinessObjectGroupMemberIDs(59861711-4bb3-49a1-a1a3-a4abbaaa37a6)}])"
            End With

            ' Per-kind editor fields, named by the prefix plus column scheme. OnCheckReadOnly,
            ' ResetPaymentDetailsProperties and SavePaymentDetails index Properties with names
            ' built from PaymentDetailsPropertyNames, so every such name must be added here.
            Properties.Add("IBAN_AccountPaymentDetail_AccountNumber", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True
            Properties.Add("IBAN_AccountPaymentDetail_BankIdentifierCode", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True
            With Properties.Add("IBAN_AccountPaymentDetail_PaymentChargingRule_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
                .RequiresValue = True
                .BrowseGUID = Constants.Finance.Objects.PaymentChargingRule.Guid
            End With
            ' Optional and outside every group. Its value reaches the parent's
            ' PurchaseDocument_ElectronicPaymentCode, not the saved record.
            Properties.Add("IBAN_AccountPaymentDetail_ReferenceNumber", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = False
            Properties.Add("Cash_AccountPaymentDetail_AccountNumber", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True

            ' For the account number and key, OnCheckReadOnly later replaces this flag with
            ' whether a record is selected. The reference number is not in any group, so it stays
            ' read-only and is filled only by UpdateReferenceNumber.
            Properties.Add("PaymentSlip_AccountPaymentDetail_AccountNumber", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).ReadOnly = True
            Properties.Add("PaymentSlip_AccountPaymentDetail_ReferenceNumber", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).ReadOnly = True
            Properties.Add("PaymentSlip_AccountPaymentDetail_Key", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).ReadOnly = True

            Properties.Add("QR_AccountPaymentDetail_AccountNumber", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True
            ' Required here, and AssertValid checks it again explicitly for the QR kind before
            ' saving.
            Properties.Add("QR_AccountPaymentDetail_ReferenceNumber", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True

            Properties.Add("CreditCard_AccountPaymentDetail_AccountNumber", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True

            Properties.Add("Sepa_AccountPaymentDetail_AccountNumber", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True
            ' Optional, unlike the IBAN kind's identifier code.
            Properties.Add("Sepa_AccountPaymentDetail_BankIdentifierCode", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            ' List property with keys 0 (SWIFT/BIC caption) and 1 (bank caption), restricted to
            ' those keys, defaulting to 0. It is stored as a decimal and read through CInt. The
            ' key decides which foreign container is visible and which field
            ' UpdateBankIdentityFields clears.
            With Properties.Add("Foreign_AccountPaymentDetail_CreditorAgentType", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
                .RequiresValue = True

                Dim creditorAgentTypes = New Tools.ListItems(True)
                creditorAgentTypes.Add(0, GetCaptionByKey("SWIFTBIC"))
                creditorAgentTypes.Add(1, GetCaptionByKey("Bank"))

                .ListItems = creditorAgentTypes
                .ListStrict = True
                .Value = 0
            End With
            Properties.Add("Foreign_AccountPaymentDetail_AccountNumber", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True
            Properties.Add("Foreign_AccountPaymentDetail_BankIdentifierCode", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            With Properties.Add("Foreign_AccountPaymentDetail_PaymentChargingRule_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
                .RequiresValue = True
                .BrowseGUID = Constants.Finance.Objects.PaymentChargingRule.Guid
            End With
            ' Browses foreign banks. Its id also drives the tooltip of the "BankDetails" picture.
            With Properties.Add("Foreign_AccountPaymentDetail_Bank_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
                .RequiresValue = True
                .BrowseGUID = Constants.Finance.Objects.ForeignBank.Guid
            End With

            ' Created before the parent values are copied below, because those assignments run
            ' OnPropertyChanged, whose final step may read this dictionary.
            m_PaymentDetailsSuggestions = New Dictionary(Of String, Long)

            ' Without a parent, or with a parent lacking the account property, no handlers are
            ' attached and AccountId stays 0, so OnCheckReadOnly leaves the item read-only.
            If Parent IsNot Nothing AndAlso Parent.Properties.Exists("PurchaseDocument_Account_ID") Then
                ' Assigned in this order: account, then bank account, then record. Setting the
                ' record id loads its columns, and can set the kind from the record. That makes
                ' the kind known before the code line is applied below. Because the flag is still
                ' False, none of these assignments is written back to the parent.
                AccountId = CLng(Parent.Properties("PurchaseDocument_Account_ID").Value)
                BankAccountId = CLng(Parent.Properties("PurchaseDocument_BankAccount_ID").Value)
                PaymentDetailsId = CLng(Parent.Properties("PurchaseDocument_AccountPaymentDetail_ID").Value)

                ' UpdateReferenceNumber routes the code by the kind flags, so it runs only after
                ' the record, and with it the kind, has been loaded.
                Dim paymentCode = CStr(Parent.Properties("PurchaseDocument_ElectronicPaymentCode").Value)
                If Not String.IsNullOrEmpty(paymentCode) Then
                    UpdateReferenceNumber(paymentCode)
                End If

                ' The parent's charging rule is copied into the IBAN and foreign properties only
                ' when the utility reports a nonzero state for that kind, given the bank account
                ' and that kind's account number. A state of 0 leaves the property as it is.
                For Each paymentDetailBoId In PaymentDetailsBoIdsWithChargingRule
                    Dim chargingRuleState = AccountPaymentDetailsUtils.GetChargingRulePropertyState(
                            Portal, BankAccountId, paymentDetailBoId,
                            GetAccountNumberProperty(paymentDetailBoId).ValueAsString)
                    If chargingRuleState <> 0 Then
                        GetPaymentChargingRuleProperty(paymentDetailBoId).Value =
                            Parent.Properties("PurchaseDocument_PaymentChargingRule_Dimension_ID").ValueAsInt64
                    End If
                Next

                ' These handlers keep the item in step with later changes on the parent document.
                AddHandler Parent.ReadOnlyChanged, AddressOf Invoice_ReadOnlyChanged
                AddHandler Parent.PropertyChanged, AddressOf Invoice_PropertyChanged
                AddHandler Parent.BeforeCheckSave, AddressOf Invoice_BeforeCheckSave

                ' From here on, local edits are pushed to the parent and account or kind changes
                ' load stored records.
                m_InitializationCompleted = True
            End If

            ' Runs OnCheckReadOnly so the item's editability reflects the values just copied.
            CheckReadOnly()
        End Sub

        Protected Overrides Sub OnCheckReadOnly()
            MyBase.OnCheckReadOnly()

            'Should be able to modify in copy Stream
            [ReadOnly] = Parent Is Nothing OrElse Parent.ReadOnly OrElse AccountId = 0

            ' Once a stored record is chosen, its columns show that record and are locked. With no
            ' record chosen, they are open for typing a new one. For example, selecting Sepa
            ' record 42 locks the Sepa account number and identifier code; resetting the id to 0
            ' unlocks them.
            Dim readOnlyPaymentDetails = (PaymentDetailsId <> 0)

            ' Index 0 of each group is the prefix, so the inner loop starts at 1.
            For groupIndex = 0 To PaymentDetailsPropertyNames.Length - 1
                For propertyIndex = 1 To PaymentDetailsPropertyNames(groupIndex).Length - 1
                    Dim propertyName = PaymentDetailsPropertyNames(groupIndex)(0) +
                        PaymentDetailsPropertyNames(groupIndex)(propertyIndex)
                    ' Charging rule properties are skipped here and stay under the control of
                    ' ResetChargingRules and AccountPaymentDetailsUtils.
                    If Not String.Equals(PaymentDetailsPropertyNames(groupIndex)(propertyIndex),
                        "AccountPaymentDetail_PaymentChargingRule_Dimension_ID",
                        StringComparison.InvariantCultureIgnoreCase) Then

                        Properties(propertyName).ReadOnly = readOnlyPaymentDetails
                    End If
                Next propertyIndex
            Next groupIndex
        End Sub

        ''' <summary>
        ''' Can rewrite NewValue (the formatted IBAN) or veto the change through cancel, before the
        ''' value is stored.
        ''' </summary>
        Protected Overrides Sub OnPropertyValidate(sender As BusinessProperty, ByRef NewValue As Object,
                                                   ByRef cancel As Boolean)
            MyBase.OnPropertyValidate(sender, NewValue, cancel)

            Select Case sender.Name
                ' An empty QR reference passes here; AssertValid enforces it at save time. A
                ' reference failing the check shows a message and cancels the change. Any
                ' exception while resolving or calling the validator is swallowed, which lets the
                ' value through.
                Case "QR_AccountPaymentDetail_ReferenceNumber"
                    Try
                        Dim isrReference = CStr(NewValue)
                        If Not String.IsNullOrEmpty(isrReference) _
                            AndAlso Not ContainerFactory.GetItem(Of Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation.IIsrReferenceValidator)(Nothing).IsCorrectReference(
                                        isrReference) Then
                            ShowInformation(Of IInteractive)("ErrorCheckDigitReference", "Prime", True, Nothing)
                            cancel = True
                        End If
                    Catch
                        ' Ignored
                    End Try
                ' Follows the same pattern as the QR reference, but uses the
                ' IScorReferenceValidator, and this property is optional overall.
                Case "IBAN_AccountPaymentDetail_ReferenceNumber"
                    Try
                        Dim scorReference = CStr(NewValue)
                        If Not String.IsNullOrEmpty(scorReference) _
                            AndAlso Not ContainerFactory.GetItem(Of Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation.IScorReferenceValidator)(Nothing).IsCorrectReference(
                                    scorReference) Then

                            ShowInformation(Of IInteractive)("ErrorCheckDigitReference", "Prime", True, Nothing)
                            cancel = True
                        End If
                    Catch
                    End Try
                ' The IBAN and SEPA account numbers share one check: the value must be a valid
                ' IBAN and must not also pass the QR-IBAN check, and is then formatted. When
                ' ExecuteAsInteractive returns, the formatted text replaces NewValue, and a
                ' failure recorded by the lambda cancels the change.
                Case "IBAN_AccountPaymentDetail_AccountNumber", "Sepa_AccountPaymentDetail_AccountNumber"
                    Try
                        Dim iban = CStr(NewValue)
                        If Not String.IsNullOrEmpty(iban) Then
                            Dim invalidIban = False
                            ExecuteAsInteractive(Of IInteractive)(Sub(i)
                                                                      Try
                                                                          ibanValidator.ValidateIban(iban)

                                                                          ' ValidateQRIban signals a non-QR IBAN by throwing.
                                                                          ' Passing it means the number is a QR-IBAN, which
                                                                          ' this kind refuses with a localizable message
                                                                          ' pointing to the QR method.
                                                                          Dim isQrIban = False
                                                                          Try
                                                                              ibanValidator.ValidateQRIban(iban)
                                                                              isQrIban = True
                                                                          Catch ex As Exception
                                                                              isQrIban = False
                                                                          End Try

                                                                          If isQrIban Then
                                                                              Throw New LocalizableException("QrIbanInIbanPayment", "QR-IBAN is not supported in payment method [IBAN], Use payment method [QR] instead")
                                                                          End If

                                                                          ' Assigns the captured local variable, so the
                                                                          ' formatted form is what lands in NewValue after the
                                                                          ' call.
                                                                          iban = ibanFormatter.Format(iban)
                                                                      Catch
                                                                          ' Recording the failure before rethrowing lets the
                                                                          ' code after ExecuteAsInteractive cancel the change.
                                                                          invalidIban = True
                                                                          Throw
                                                                      End Try
                                                                  End Sub, Nothing)
                            NewValue = iban
                            cancel = invalidIban
                        End If
                    Catch
                        ' Ignored
                    End Try
                ' QR account numbers must pass the QR-IBAN check rather than the plain one, and
                ' are then formatted the same way.
                Case "QR_AccountPaymentDetail_AccountNumber"
                    Try
                        Dim iban = CStr(NewValue)
                        If Not String.IsNullOrEmpty(iban) Then
                            Dim invalidIban = False
                            ExecuteAsInteractive(Of IInteractive)(Sub(i)
                                                                      Try
                                                                          ibanValidator.ValidateQRIban(iban)
                                                                          iban = ibanFormatter.Format(iban)
                                                                      Catch
                                                                          invalidIban = True
                                                                          Throw
                                                                      End Try
                                                                  End Sub, Nothing)
                            NewValue = iban
                            cancel = invalidIban
                        End If
                    Catch
                        ' Ignored
                    End Try
            End Select
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            Select Case sender.Name
                ' The selected record and kind belong to the old account, so they are cleared when
                ' that account was nonzero. The first assignment from 0 in OnCreate keeps them,
                ' which lets the record id copied right after it survive.
                Case "PurchaseDocument_Account_ID"
                    If CLng(OldValue) <> 0 Then
                        Properties("PurchaseDocument_AccountPaymentDetail_ID").ManagedValue = Nothing
                        Properties("AccountPaymentDetail_BusinessObject_ID").ManagedValue = Nothing
                    End If
                    CheckReadOnly()
                    ' Automatic loading waits for initialization, so the copy in OnCreate does not
                    ' pick a record on its own.
                    If CLng(sender.Value) <> 0 AndAlso m_InitializationCompleted Then
                        LoadPaymentDetailsByAddress()
                    End If
                Case "AccountPaymentDetail_BusinessObject_ID"
                    ' A record of another kind cannot stay selected. Clearing it, then every
                    ' editor field and both references, leaves a blank form for the new kind, with
                    ' charging rules recomputed.
                    Properties("PurchaseDocument_AccountPaymentDetail_ID").ManagedValue = Nothing
                    UpdatePageVisibility()
                    ResetPaymentDetailsProperties()
                    ResetChargingRules()

                    Properties("QR_AccountPaymentDetail_ReferenceNumber").ManagedValue = Nothing
                    Properties("IBAN_AccountPaymentDetail_ReferenceNumber").ManagedValue = Nothing

                    If m_InitializationCompleted Then
                        LoadSuggestions()
                        ' A foreign kind starts with creditor agent type 0, so the BIC container
                        ' is the visible one.
                        If CLng(sender.Value) = Constants.Finance.Objects.PaymentDetailForeign.Id Then
                            Properties("Foreign_AccountPaymentDetail_CreditorAgentType").Value = 0
                        End If
                    End If
                Case "PurchaseDocument_AccountPaymentDetail_ID"
                    If Host IsNot Nothing AndAlso m_InitializationCompleted Then
                        ' Marks the host modified only when a kind is set, and only after
                        ' initialization, so loading from the parent does not flag a change.
                        CType(Host, Control).Modified = (Properties("AccountPaymentDetail_BusinessObject_ID").Value IsNot Nothing)
                    End If
                    ' Clears all editor fields before loading, so a cleared id or a missing column
                    ' leaves the fields empty instead of stale.
                    ResetPaymentDetailsProperties()
                    Dim pdId As Long = CLng(sender.Value)
                    If pdId <> 0 Then
                        Dim pdTable = GetTable(
                            "SELECT " & _
                                "AccountPaymentDetail_AccountNumber, " & _
                                "AccountPaymentDetail_BankIdentifierCode, " & _
                                "AccountPaymentDetail_Bank_ID, " & _
                                "AccountPaymentDetail_Key, " & _
                                "AccountPaymentDetail_BOID, " & _
                                "AccountPaymentDetail_PaymentChargingRule_Dimension_ID, " & _
                                "AccountPaymentDetail_CreditorAgentType FROM " & _
                                "terpAccountsPaymentDetails WHERE " & _
                                "AccountPaymentDetail_ID = " & CStr(pdId))
                        ' When the kind is empty, it is taken from the record. Change events are
                        ' suppressed while doing so because the kind handler would otherwise clear
                        ' the very record being loaded. The pages are updated by hand instead.
                        If Properties("AccountPaymentDetail_BusinessObject_ID").Value Is Nothing Then
                            SuppressPropertyChanged = True
                            Try
                                Properties("AccountPaymentDetail_BusinessObject_ID").ManagedValue = _
                                    CLng(pdTable.GetValue(0, "AccountPaymentDetail_BOID"))
                                UpdatePageVisibility()
                            Finally
                                SuppressPropertyChanged = False
                            End Try
                        End If
                        ' Refreshes the suggestions for the now-known kind. The list is
                        ' unconditionally reloaded on this path, even during OnCreate.
                        LoadSuggestions()

                        ' Finds the group of the selected kind and copies each of its columns from
                        ' the first row into the prefixed property. For example, a foreign record
                        ' fills Foreign_AccountPaymentDetail_AccountNumber from
                        ' AccountPaymentDetail_AccountNumber.
                        For boIndex = 0 To PaymentDetailsBoGuids.Length - 1
                            If String.CompareOrdinal(PaymentDetailsBoGuids(boIndex), PaymentDetailsBOGuid) = 0 Then
                                For propIndex = 1 To PaymentDetailsPropertyNames(boIndex).Length - 1
                                    ' The creditor agent type is a list property keyed by
                                    ' integers, so it is converted with CInt. Every other column
                                    ' is copied as a string.
                                    If _
                                    "Foreign_AccountPaymentDetail_CreditorAgentType".Equals(
                                        PaymentDetailsPropertyNames(boIndex)(0) + PaymentDetailsPropertyNames(
                                            boIndex)(propIndex)) Then
                                        Properties(PaymentDetailsPropertyNames(boIndex)(0) +
                                                   PaymentDetailsPropertyNames(boIndex)(propIndex)).ManagedValue =
                                            CInt(
                                                pdTable.GetValue(0, PaymentDetailsPropertyNames(boIndex)(propIndex)))
                                    Else
                                        Properties(PaymentDetailsPropertyNames(boIndex)(0) +
                                                   PaymentDetailsPropertyNames(boIndex)(propIndex)).ManagedValue =
                                            CStr(
                                                pdTable.GetValue(0, PaymentDetailsPropertyNames(boIndex)(propIndex)))
                                    End If

                                Next propIndex
                                Exit For
                            End If
                        Next boIndex
                    End If
                    ' Locking runs after loading so the stored values end up read-only. An id of 0
                    ' reopens the fields. Charging rules are then recomputed for the loaded
                    ' account numbers.
                    CheckReadOnly()
                    ResetChargingRules()
                    If m_InitializationCompleted Then
                        ' Once initialized, the chosen id is pushed to the parent document,
                        ' including 0 when the selection was cleared.
                        Parent.Properties("PurchaseDocument_AccountPaymentDetail_ID").ManagedValue = pdId
                    End If
                Case _
                    "IBAN_AccountPaymentDetail_PaymentChargingRule_Dimension_ID",
                    "Foreign_AccountPaymentDetail_PaymentChargingRule_Dimension_ID"
                    ' Either kind's charging rule is written to the parent's single charging rule
                    ' field.
                    If m_InitializationCompleted Then
                        Parent.Properties("PurchaseDocument_PaymentChargingRule_Dimension_ID").ManagedValue = sender.Value
                    End If
                Case "QR_AccountPaymentDetail_ReferenceNumber"
                    ' Forwarded only when the kind matches, so a reference on a hidden page never
                    ' overwrites the parent's payment code.
                    If m_InitializationCompleted AndAlso IsQR Then
                        Dim isrReference = CStr(Properties("QR_AccountPaymentDetail_ReferenceNumber").Value)
                        Parent.Properties("PurchaseDocument_ElectronicPaymentCode").ManagedValue = sender.Value
                    End If
                Case "IBAN_AccountPaymentDetail_ReferenceNumber"
                    If m_InitializationCompleted AndAlso IsIbanPayment Then
                        Dim scorReference = CStr(Properties("IBAN_AccountPaymentDetail_ReferenceNumber").Value)
                        Parent.Properties("PurchaseDocument_ElectronicPaymentCode").ManagedValue = sender.Value
                    End If
                Case "Foreign_AccountPaymentDetail_Bank_ID"
                    ' Rebuilds the bank details tooltip for the newly chosen bank. This is skipped
                    ' during initialization; OnLayoutComplete builds it once the host exists.
                    If m_InitializationCompleted Then
                        CType(Host.Control("BankDetails"), BW2Browser.Controls.Picture).TooltipText =
                            PaymentMethodForeign.BuildBankDataTooltip(
                                Me, Portal, CLng(sender.Value))
                    End If
                Case "Foreign_AccountPaymentDetail_CreditorAgentType"
                    ' The containers are toggled even during initialization. Clearing the other
                    ' option's field waits until after it, so values copied from a record are
                    ' kept.
                    UpdateForeignContainersVisibility()
                    If m_InitializationCompleted Then
                        UpdateBankIdentityFields()
                    End If
            End Select

            ' This applies to every kind's account number. With no record selected, a number found
            ' among the suggestions selects its record. For example, if "A1" maps to 17, entering
            ' "A1" sets PaymentDetailsId to 17, which loads and locks that record's fields.
            If sender.Name.EndsWith("_AccountPaymentDetail_AccountNumber") AndAlso PaymentDetailsId = 0 AndAlso _
                m_PaymentDetailsSuggestions.ContainsKey(CStr(sender.Value)) Then

                PaymentDetailsId = m_PaymentDetailsSuggestions(CStr(sender.Value))
            End If
        End Sub

        ''' <summary>
        ''' The host and its controls exist only now, so page visibility and the bank tooltip are
        ''' set here as well as in the change handlers.
        ''' </summary>
        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()
            UpdatePageVisibility()
            CType(Host.Control("BankDetails"), BW2Browser.Controls.Picture).TooltipText =
                PaymentMethodForeign.BuildBankDataTooltip(
                    Me, Portal, CLng(Properties("Foreign_AccountPaymentDetail_Bank_ID").Value))

            AddHandler CType(Host, Control).GotFocus, AddressOf DocumentAccountPaymentDetails_GotFocus
            AddHandler Host.ControlEvent, AddressOf Host_ControlEvent
        End Sub

        ''' <summary>
        ''' Entering the embedded control moves focus to its own first field.
        ''' </summary>
        Private Sub DocumentAccountPaymentDetails_GotFocus(sender As Control)
            Host.SetFirstFocus(True)
        End Sub

        ''' <summary>
        ''' On Shift+Tab in "txtPaymentMethod", focus goes to the parent's control whose tab index
        ''' is one lower on the same page. The event is marked handled so default tabbing does not
        ''' also run. Any other key, or another focused control, is left to the default handling.
        ''' </summary>
        Private Sub Host_ControlEvent(sender As Control, e As ControlEventArg)
            If e.Name = "CheckHotKey" Then
                Dim focusControl = FormHost.FocusControl
                If focusControl IsNot Nothing Then
                    If focusControl.Name = "txtPaymentMethod" Then
                        Select Case e.StringArgument("Shortcut")
                            Case "Shift+Tab"
                                Dim tabIndex = CType(Host, Control).TabIndex
                                For Each siblingControl In Parent.Host.GetControls()
                                    If siblingControl.TabIndex = tabIndex - 1 AndAlso Object.ReferenceEquals(siblingControl.Page, CType(Host, Control).Page) Then
                                        e.Handled = True
                                        siblingControl.SetFocus()
                                        Exit For
                                    End If
                                Next siblingControl
                        End Select
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only a SetFocus on a control named "lblLeavePaymentDetails…" continues past the early
        ''' return. The comment label instead passes focus to the next container. Every other event
        ''' stops here.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If Not sender.Name.StartsWith("lblLeavePaymentDetails") OrElse e.Name <> "SetFocus" Then
                If String.Compare(sender.Name, "lblAccountPaymentDetailsComment") = 0 AndAlso e.Name = "SetFocus" Then
                    ' Set focus to next container.
                    sender.Page.Container.ToNextContainer()
                End If
                Return
            End If

            ' Forward exit: focus goes to the parent's control whose tab index is one higher on
            ' the same page.
            Dim tabIndex = CType(Host, Control).TabIndex
            For Each siblingControl In Parent.Host.GetControls()
                If siblingControl.TabIndex = tabIndex + 1 AndAlso Object.ReferenceEquals(siblingControl.Page, CType(Host, Control).Page) Then
                    siblingControl.SetFocus()
                    Exit For
                End If
            Next siblingControl
        End Sub

        ''' <summary>
        ''' With a kind chosen, loading suggestions may auto-select a single record. With no kind, a
        ''' record is chosen only if the account has exactly one active record of any kind;
        ''' selecting it then sets the kind from that record. Zero or several records leave the form
        ''' empty.
        ''' </summary>
        Private Sub LoadPaymentDetailsByAddress()
            If AccountId <> 0 Then
                If PaymentDetailsBOID <> 0 Then
                    LoadSuggestions()
                Else
                    Dim paymentDetailstable As Tools.Table = GetTable("SELECT AccountPaymentDetail_ID FROM terpAccountsPaymentDetails " & _
                        "WHERE AccountPaymentDetail_Active = 1 AND AccountPaymentDetail_Account_ID = " & AccountId)
                    If paymentDetailstable.RowCount = 1 Then
                        PaymentDetailsId = CLng(paymentDetailstable.GetValue(0, 0))
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Starts by clearing the dictionary and the comment label, so a missing account or kind
        ''' leaves no stale suggestions.
        ''' </summary>
        Private Sub LoadSuggestions()
            m_PaymentDetailsSuggestions.Clear()
            Dim comment As String = String.Empty
            If Host IsNot Nothing AndAlso Host.Control("lblAccountPaymentDetailsComment") IsNot Nothing Then
                CType(Host.Control("lblAccountPaymentDetailsComment"), BW2Browser.Controls.Label).CurrentCaption = Nothing
            End If
            If AccountId <> 0 AndAlso PaymentDetailsBOID <> 0 Then
                Dim paymentDetailstable As Tools.Table = GetTable("SELECT AccountPaymentDetail_ID, AccountPaymentDetail_AccountNumber FROM " & _
                    "terpAccountsPaymentDetails WHERE AccountPaymentDetail_Active = 1 AND AccountPaymentDetail_Account_ID = " & AccountId & _
                    " AND AccountPaymentDetail_BOID = " & PaymentDetailsBOID)
                ' Rows whose account number repeats keep the id of the first row only.
                For i = 0 To paymentDetailstable.RowCount - 1
                    Dim key = CStr(paymentDetailstable.GetValue(i, "AccountPaymentDetail_AccountNumber"))
                    If Not m_PaymentDetailsSuggestions.ContainsKey(key) Then
                        m_PaymentDetailsSuggestions.Add(key, CLng(paymentDetailstable.GetValue(i, "AccountPaymentDetail_ID")))
                    End If
                Next
                ' The count shown uses RowCount, which includes repeated account numbers. Three
                ' rows give the caption formatted with 3.
                If paymentDetailstable.RowCount > 1 Then
                    comment = GetCaptionByKey("AccountPaymentDetailsMultipleItemsExist")
                    comment = String.Format(comment, paymentDetailstable.RowCount)
                    If Host IsNot Nothing AndAlso Host.Control("lblAccountPaymentDetailsComment") IsNot Nothing Then
                        CType(Host.Control("lblAccountPaymentDetailsComment"), BW2Browser.Controls.Label).CurrentCaption = comment
                    End If
                ElseIf paymentDetailstable.RowCount = 1 AndAlso PaymentDetailsId = 0 Then
                    ' Assigns through Value so OnPropertyChanged runs and loads the single record,
                    ' but only when nothing is selected yet.
                    Properties("PurchaseDocument_AccountPaymentDetail_ID").Value = CLng(paymentDetailstable.GetValue(0, "AccountPaymentDetail_ID"))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Shows the page at the index whose GUID matches the kind and hides the rest. "pageNone"
        ''' stays visible only when no kind matches, such as when no kind is chosen. Without a host,
        ''' nothing happens.
        ''' </summary>
        Private Sub UpdatePageVisibility()
            If Host IsNot Nothing Then
                Host.Page("Main", "pageNone").Visible = True
                For k As Integer = 0 To PaymentDetailsBoGuids.Length - 1
                    Dim visible = (String.CompareOrdinal(PaymentDetailsBOGuid, PaymentDetailsBoGuids(k)) = 0)
                    Host.Page("Main", PaymentDetailsPageNames(k)).Visible = visible
                    If visible Then
                        Host.Page("Main", "pageNone").Visible = False
                    End If
                Next
                UpdateForeignContainersVisibility()
                Host.CalcScrollVertical()
            End If
        End Sub

        ''' <summary>
        ''' Clears the field of the option not chosen: type 0 (BIC) drops the bank id, type 1 (bank)
        ''' drops the BIC. Other values change nothing.
        ''' </summary>
        Private Sub UpdateBankIdentityFields()
            Select Case CInt(Properties("Foreign_AccountPaymentDetail_CreditorAgentType").Value)
                Case 0
                    Properties("Foreign_AccountPaymentDetail_Bank_ID").Value = 0
                Case 1
                    Properties("Foreign_AccountPaymentDetail_BankIdentifierCode").Value = Nothing
            End Select
        End Sub

        ''' <summary>
        ''' Type 0 shows only "ForeignBic", type 1 only "ForeignBank". Any other value hides both.
        ''' </summary>
        Private Sub UpdateForeignContainersVisibility()
            If Host IsNot Nothing Then
                Dim creditorAgentType As Integer = CInt(Properties("Foreign_AccountPaymentDetail_CreditorAgentType").Value)
                Host.Container("ForeignBic").Visible = creditorAgentType = 0
                Host.Container("ForeignBank").Visible = creditorAgentType = 1
                Host.CalcScrollVertical()
            End If
        End Sub

        ''' <summary>
        ''' Clears the grouped fields of every kind, not just the selected one. Reference numbers
        ''' are outside the groups and need separate clearing.
        ''' </summary>
        Private Sub ResetPaymentDetailsProperties()
            For groupIndex = 0 To PaymentDetailsPropertyNames.Length - 1
                For propertyIndex = 1 To PaymentDetailsPropertyNames(groupIndex).Length - 1
                    Dim propertyName = PaymentDetailsPropertyNames(groupIndex)(0) + PaymentDetailsPropertyNames(groupIndex)(propertyIndex)
                    Properties(propertyName).ManagedValue = Nothing
                Next propertyIndex
            Next groupIndex
        End Sub

        ''' <summary>
        ''' Returns Nothing for kinds without a charging rule column, such as cash. AssertValid
        ''' relies on that to skip the check.
        ''' </summary>
        Private Function GetPaymentChargingRuleProperty(paymentDetailBoId As Long) As BusinessProperty
            Return GetPaymentDetailsProperty(paymentDetailBoId, "AccountPaymentDetail_PaymentChargingRule_Dimension_ID")
        End Function

        Private Function GetAccountNumberProperty(paymentDetailBoId As Long) As BusinessProperty
            Return GetPaymentDetailsProperty(paymentDetailBoId, "AccountPaymentDetail_AccountNumber")
        End Function

        ''' <summary>
        ''' Converts the id to its GUID, finds the matching group case-insensitively and returns the
        ''' prefixed property for the column. For example, the foreign id with
        ''' "AccountPaymentDetail_AccountNumber" yields
        ''' "Foreign_AccountPaymentDetail_AccountNumber". An unknown kind or an absent column gives
        ''' Nothing.
        ''' </summary>
        Private Function GetPaymentDetailsProperty(paymentDetailBoId As Long, propertyPostfix As String) _
            As BusinessProperty
            Dim item = Portal.GetItemGUIDbyID(paymentDetailBoId)

            For boIndex = 0 To PaymentDetailsBoGuids.Length - 1
                If String.Equals(PaymentDetailsBoGuids(boIndex), item, StringComparison.InvariantCultureIgnoreCase) Then
                    For propertyIndex = 1 To PaymentDetailsPropertyNames(boIndex).Length - 1
                        If (String.Equals(propertyPostfix, PaymentDetailsPropertyNames(boIndex)(propertyIndex)) AndAlso _
                            Properties.Exists(PaymentDetailsPropertyNames(boIndex)(0) + PaymentDetailsPropertyNames(boIndex)(propertyIndex))) Then

                            Return Properties(PaymentDetailsPropertyNames(boIndex)(0) + PaymentDetailsPropertyNames(boIndex)(propertyIndex))
                        End If
                    Next propertyIndex
                    Exit For
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Does nothing while read-only. Otherwise, for the IBAN and foreign kinds, it computes the
        ''' state from the bank account and account number and lets AccountPaymentDetailsUtils reset
        ''' the property. Every caller in this class uses the default id 0.
        ''' </summary>
        Private Sub ResetChargingRules(Optional defaultChargingRuleId As Long = 0)
            If Not [ReadOnly] Then
                For Each paymentDetailBoId In PaymentDetailsBoIdsWithChargingRule
                    Dim chargingRuleState = AccountPaymentDetailsUtils.GetChargingRulePropertyState(
                        Portal, BankAccountId, paymentDetailBoId, GetAccountNumberProperty(paymentDetailBoId).ValueAsString)
                    Dim chargingRuleProperty = GetPaymentChargingRuleProperty(paymentDetailBoId)
                    AccountPaymentDetailsUtils.ResetChargingRule(chargingRuleState, chargingRuleProperty, defaultChargingRuleId)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Runs before SavePaymentDetails so no incomplete record is created. The QR kind needs
        ''' both its account and reference. The bank account's payment file type must be 0 or the
        ''' ISO 20022 type for every kind. A required charging rule of the current kind must be set.
        ''' </summary>
        Private Sub AssertValid()
            If IsQR Then
                If String.IsNullOrEmpty(CStr(Properties("QR_AccountPaymentDetail_AccountNumber").Value)) Then
                    Throw CreateLocalizableExceptionForMandatoryField("QR_AccountPaymentDetail_AccountNumber")
                End If

                If String.IsNullOrEmpty(CStr(Properties("QR_AccountPaymentDetail_ReferenceNumber").Value)) Then
                    Throw CreateLocalizableExceptionForMandatoryField("QR_AccountPaymentDetail_ReferenceNumber")
                End If
            End If

            Dim paymentFileType = AccountPaymentDetailsUtils.GetBankAccountPaymentFileType(Portal, BankAccountId)
            If paymentFileType <> 0 AndAlso
                paymentFileType <> Constants.Finance.Dimensions.PaymentFileTypeIso20022.Id Then

                Throw New LocalizableException("DtaEzagObsolete", "'DTA' and 'EZAG' payment types are obsolete")
            End If

            Dim chargingRuleProperty = GetPaymentChargingRuleProperty(PaymentDetailsBOID)
            If chargingRuleProperty IsNot Nothing AndAlso chargingRuleProperty.RequiresValue AndAlso chargingRuleProperty.IsEmpty Then
                Throw CreateLocalizableExceptionForMandatoryField(chargingRuleProperty.Name)
            End If
        End Sub

        ''' <summary>
        ''' Returns False without side effects when a stored record is already chosen, or when the
        ''' kind or account is missing. Otherwise it creates a record of the kind and copies the
        ''' account and group columns. It sets the payment method from
        ''' PaymentDetailsTransactionGuids, saves, and selects the new id, which loads and locks it
        ''' and, after initialization, pushes it to the parent.
        ''' </summary>
        Public Function SavePaymentDetails() As Boolean
            ' Simply return false if there are no necessary content exists.
            If PaymentDetailsId <> 0 OrElse PaymentDetailsBOID = 0 OrElse AccountId = 0 Then
                Return False
            End If
            Dim bo As BusinessItem = Portal.CreateItem(PaymentDetailsBOGuid, False)

            bo.Properties("AccountPaymentDetail_Account_ID").Value = AccountId
            Dim prefix As String = Nothing

            For boIndex = 0 To PaymentDetailsBoGuids.Length - 1
                If String.CompareOrdinal(PaymentDetailsBoGuids(boIndex), PaymentDetailsBOGuid) = 0 Then
                    prefix = PaymentDetailsPropertyNames(boIndex)(0)
                    For propertyIndex = 1 To PaymentDetailsPropertyNames(boIndex).Length - 1
                        bo.Properties(PaymentDetailsPropertyNames(boIndex)(propertyIndex)).Value = Properties(prefix + PaymentDetailsPropertyNames(boIndex)(propertyIndex)).Value
                    Next propertyIndex
                    'Transaction uses the boIndex at the time as we didn't create a mapping until now.
                    bo.Properties("AccountPaymentDetail_PaymentMethod_ID").Value = PaymentDetailsTransactionGuids(boIndex)
                    Exit For
                End If
            Next boIndex

            Try
                bo.SaveAndClose()
            Catch ex As BW2DataMissingException
                ' The exception names a record column. Adding the prefix gives the local property,
                ' whose on-screen caption can then appear in the message.
                Throw CreateLocalizableExceptionForMandatoryField(prefix & ex.PropertyName)
            End Try

            PaymentDetailsId = Portal.GetItemIDbyGUID(bo.GUID)

            Return True
        End Function

        ''' <summary>
        ''' Uses the caption of the control bound to the property when there is a non-empty one.
        ''' Otherwise the raw name goes into the message. Names with no matching property are used
        ''' unchanged.
        ''' </summary>
        Private Function CreateLocalizableExceptionForMandatoryField(ByVal propertyName As String) _
            As LocalizableException
            Dim localizable = New LocalizableException("PaymentMethodDataMissing",
                                                       "Payment details object cannot be created. " &
                                                       "The following property is not set [{propertyName}]")
            Dim localizedProperty = propertyName
            If Properties.Exists(propertyName) Then
                Dim propertyControl As Control = Properties(propertyName).FindControl
                If TypeOf propertyControl Is ICaptionControl Then
                    Dim caption = CType(propertyControl, ICaptionControl).CurrentCaption
                    If String.IsNullOrEmpty(caption) Then
                        localizedProperty = propertyName
                    Else
                        localizedProperty = caption
                    End If
                End If
            End If
            localizable.LocalizableMessage.SetString("propertyName", localizedProperty)

            Return localizable
        End Function

        ''' <summary>
        ''' Applies the parent's read-only state using the same rule as OnCheckReadOnly.
        ''' </summary>
        Private Sub Invoice_ReadOnlyChanged(ByVal sender As BusinessItem)
            'Should be able to modify in copy Stream
            [ReadOnly] = sender.ReadOnly OrElse AccountId = 0
        End Sub

        ''' <summary>
        ''' Mirrors later edits on the parent. A bank account change resets charging rules because
        ''' their state depends on it. An account change also rechecks editability. A new payment
        ''' code goes to the matching reference property.
        ''' </summary>
        Private Sub Invoice_PropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            Select Case sender.Name
                Case "PurchaseDocument_Account_ID"
                    AccountId = CType(sender.Value, Long)
                    CheckReadOnly()
                    ResetChargingRules()
                Case "PurchaseDocument_AccountPaymentDetail_ID"
                    PaymentDetailsId = CType(sender.Value, Long)
                Case "PurchaseDocument_BankAccount_ID"
                    BankAccountId = CType(sender.Value, Long)
                    ResetChargingRules()
                Case "PurchaseDocument_ElectronicPaymentCode"
                    UpdateReferenceNumber(CType(sender.Value, String))
            End Select
        End Sub

        ''' <summary>
        ''' Runs only while editable. Any failure in validation or saving cancels the parent's save
        ''' and reports the message through ProcessMessage.
        ''' </summary>
        Private Sub Invoice_BeforeCheckSave(ByVal sender As BusinessItem, ByRef Cancel As Boolean)
            If Not [ReadOnly] Then
                Try
                    AssertValid()
                    SavePaymentDetails()
                Catch ex As LocalizableException
                    Cancel = True
                    ProcessMessage(LocalizableMessageTranslator.Translate(ex.LocalizableMessage))
                Catch ex As Exception
                    Cancel = True
                    ProcessMessage(ex.Message)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Interactive sessions show the message. Otherwise it becomes a BW2CancelledException, so
        ''' callers without a user interface see the failure.
        ''' </summary>
        Private Sub ProcessMessage(errorMessage As String)
            If Portal.Application.Interactive Then
                ShowInformation(Of IInteractive)(errorMessage, "Prime", True, Nothing)
            Else
                Throw New BW2CancelledException(errorMessage, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' The payment slip kind extracts the reference from the code line with IsrFormatHelper.
        ''' The QR and IBAN kinds store the code line unchanged. Other kinds ignore it.
        ''' </summary>
        Private Sub UpdateReferenceNumber(codeLine As String)
            If IsPaymentSlip Then
                Properties("PaymentSlip_AccountPaymentDetail_ReferenceNumber").Value =
                Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers.IsrFormatHelper.GetIsrReferenceNumber(codeLine)
            ElseIf IsQR Then
                Properties("QR_AccountPaymentDetail_ReferenceNumber").Value = codeLine
            ElseIf IsIbanPayment Then
                Properties("IBAN_AccountPaymentDetail_ReferenceNumber").Value = codeLine
            End If
        End Sub

    End Class
End Namespace
