' Edits and drives an EBICS bank connector whose settings are stored as XML in
' ExternalConnector_ConfigXML. On create the XML is parsed into a connector configuration, and
' editable runtime properties are created and filled from it. Before save those properties are
' copied back into the configuration, which is upgraded from H004 to H005 and serialised again. If
' the XML cannot be parsed, the item falls back to a restricted mode that skips the runtime
' fields, the save-time updates and the bank actions. The callable actions move the status from
' created, through INI and HIA sending, to activated once the downloaded bank keys are accepted in
' a dialog.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports Nortavex
Imports Nortavex.Connectivity.Ebics
Imports Nortavex.Diagnostics.Extensions

Namespace Administration
    Public Class EbicsConnector
        Inherits BusinessSuiteBase
        ''' <summary>
        ''' Shared by all instances; it receives the load-failure warning from OnCreate and the
        ''' state text from CheckConnectorConfigurationState.
        ''' </summary>
        Private Shared ts As New TraceSource("Business.Financials.Processing")

        ''' <summary>
        ''' Chosen once in OnCreate and checked throughout; a new connector keeps Normal because it
        ''' is the enum's default value.
        ''' </summary>
        Private Enum EbicsConnectorOpenMode As Byte
            Normal
            ''' <summary>
            ''' PIN and User cannot be modified
            ''' </summary>
            WithoutPin
        End Enum

        ''' <summary>
        ''' Parsed form of ExternalConnector_ConfigXML; runtime properties are filled from it and
        ''' written back into it before save. It stays Nothing when loading an existing connector
        ''' fails.
        ''' </summary>
        Private connectorConfiguration As IEbicsConnectorConfiguration
        Private connectorOpenMode As EbicsConnectorOpenMode

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            If ID = 0 Then
                'Creation of a new ebics connector
                connectorConfiguration = New EbicsConnectorConfiguration()
            Else
                'load the existing connector
                Try
                    Dim xmlConfig As String = CType(Properties("ExternalConnector_ConfigXML").Value, String)
                    connectorConfiguration = New EbicsConnectorConfiguration(xmlConfig)
                    connectorOpenMode = EbicsConnectorOpenMode.Normal
                Catch lex As LocalizableException
                    ' A parse failure is not fatal: the message is translated, traced and shown to
                    ' the user, and the connector opens in WithoutPin mode without a
                    ' configuration.
                    Dim msg As String = OblaTec.BW2Browser.LocalizableMessageTranslator.Translate(lex.LocalizableMessage)
                    ts.Warning1(msg)
                    ShowInformation(Of OblaTec.BW2Browser.IInteractive)(msg, "Prime", False, Nothing)

                    connectorOpenMode = EbicsConnectorOpenMode.WithoutPin
                End Try
            End If
            ' Order matters: the mode must be settled before CreateRuntimeFields decides which
            ' fields exist, and the fields must exist before InitRuntimeFields fills them.
            CreateRuntimeFields()
            InitRuntimeFields()
        End Sub

        ''' <summary>
        ''' In WithoutPin mode only the contact name is added, so code touching the other runtime
        ''' fields must check the mode first, as every caller in this class does.
        ''' </summary>
        Private Sub CreateRuntimeFields()
            With Properties.Add("Runtime_ContactName", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
                .ReadOnly = True
            End With
            ' WithoutPin: nothing is created besides the contact name, and the user name is made
            ' read-only.
            If connectorOpenMode = EbicsConnectorOpenMode.WithoutPin Then
                Properties("ExternalConnector_UserName").ReadOnly = True
            Else
                With Properties.Add("Runtime_CertificateThumbprint", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
                    .ReadOnly = True
                End With
                With Properties.Add("Runtime_BankName", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
                    .RequiresValue = True
                End With
                ' Display only: the version comes from the configuration and is not copied back on
                ' save; ListStrict limits the value to the H004 (4) and H005 (5) entries.
                With Properties.Add("Runtime_EbicsVersion", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
                    .ReadOnly = True
                    Dim items As New ListItems(False)
                    items.Add(4L, "H004")
                    items.Add(5L, "H005")
                    .ListItems = items
                    .ListStrict = True
                End With

                ' The Camt053 and Camt054 ServiceName properties read in OnSaveInternal carry the
                ' same prefixes that FillConnectorConfigFromRuntimeProperties passes to this
                ' helper.
                EbicsBtfParametersHelper.CreateBtfParameterRuntimeFields(Me)

                With Properties.Add("Runtime_PaymentOrderStartDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate)
                    .RequiresValue = True
                End With
                ' Not part of the configuration: it is used only in OnSaveInternal as the date of
                ' newly inserted statement sync-state rows.
                With Properties.Add("Runtime_AccountStatementDateStart", BusinessProperty.BusinessPropertyDataTypeEnum.tDate)
                    .RequiresValue = True
                End With
            End If
        End Sub

        ''' <summary>
        ''' The contact name mirrors ExternalConnector_Name, with Value and OriginalValue equal, so
        ''' it starts out unchanged.
        ''' </summary>
        Private Sub InitRuntimeFields()
            With Properties("Runtime_ContactName")
                .Value = Properties("ExternalConnector_Name").Value
                .OriginalValue = Properties("ExternalConnector_Name").Value
            End With

            If connectorOpenMode <> EbicsConnectorOpenMode.WithoutPin Then
                ' Loaded values are also set as original values, so they form the unchanged
                ' baseline; the statement start date defaults to today.
                SetRuntimeFields(connectorConfiguration, True)

                Properties("Runtime_AccountStatementDateStart").Value = Date.Today
            End If
        End Sub

        ''' <summary>
        ''' Called with True at load, so the loaded values become the baseline, and with False after
        ''' the XML property changes, so the new values show as edits against that baseline.
        ''' </summary>
        Private Sub SetRuntimeFields(ByVal configuration As IEbicsConnectorConfiguration, ByVal setOriginalValue As Boolean)
            Properties("Runtime_CertificateThumbprint").Value = configuration.CertificateThumbprint
            Properties("Runtime_BankName").Value = configuration.BankName
            Properties("Runtime_EbicsVersion").Value = CType(configuration.EbicsVersion, UInteger)
            Properties("Runtime_PaymentOrderStartDate").Value = configuration.PaymentOrderStartDate

            EbicsBtfParametersHelper.SetBtfParameterRuntimeFields(Me, configuration, setOriginalValue)

            If setOriginalValue Then
                Properties("Runtime_CertificateThumbprint").OriginalValue = configuration.CertificateThumbprint
                Properties("Runtime_BankName").OriginalValue = configuration.BankName
                Properties("Runtime_EbicsVersion").OriginalValue = CType(configuration.EbicsVersion, UInteger)
                Properties("Runtime_PaymentOrderStartDate").OriginalValue = configuration.PaymentOrderStartDate
            End If
        End Sub

        Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            ' Re-parses only in Normal mode, because in WithoutPin mode the fields it would fill
            ' do not exist. A parse exception here propagates and leaves the previous
            ' configuration in place.
            If sender.Name = "ExternalConnector_ConfigXML" AndAlso connectorOpenMode = EbicsConnectorOpenMode.Normal Then
                Dim xmlConfig As String = CType(Properties("ExternalConnector_ConfigXML").Value, String)
                connectorConfiguration = New EbicsConnectorConfiguration(xmlConfig)

                SetRuntimeFields(connectorConfiguration, False)
            End If
        End Sub

        ''' <summary>
        ''' For a loadable connector, copies the edits into the configuration, upgrades H004 to H005
        ''' and writes the rebuilt XML back so it is saved with the item. In WithoutPin mode the
        ''' stored XML is left as it is.
        ''' </summary>
        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)
            If connectorOpenMode <> EbicsConnectorOpenMode.WithoutPin Then
                ' Throwing, rather than setting Cancel, aborts the save with an error.
                If connectorConfiguration Is Nothing Then
                    'The complete changes to the bank parameter were undone: define correct user name, or the password...
                    Throw New Exception("Operation cancelled")
                End If

                ' Skipped when the base has already cancelled, so a cancelled save does not alter
                ' the configuration.
                If Cancel = False Then
                    FillConnectorConfigFromRuntimeProperties()
                    If connectorConfiguration.EbicsVersion = PrimeEbicsVersion.H004 Then
                        ' The upgrade needs a working folder, the Ebics subfolder of the portal
                        ' temp path, as do the bank actions below.
                        connectorConfiguration.UpdateToH005(IO.Path.Combine(Me.Portal.TempPath, "Ebics"))
                    End If

                    Properties("ExternalConnector_ConfigXML").Value = connectorConfiguration.BuildXml()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Copies each editable part back: the BTF mappings for Pain001, Pain002, Camt053 and
        ''' Camt054, then the bank name and payment order start date. The read-only thumbprint and
        ''' version are not copied.
        ''' </summary>
        Private Sub FillConnectorConfigFromRuntimeProperties()
            UpdateOrderTypeMapping(EbicsOrderType.Pain001, EbicsBtfParametersHelper.GetBtfParameterRuntimeFields(Me, "Runtime_OrderTypeMapping_Pain001_"))
            UpdateOrderStatusTypeMapping(EbicsOrderStatusType.Pain002, EbicsBtfParametersHelper.GetBtfParameterRuntimeFields(Me, "Runtime_OrderStatusTypeMapping_Pain002_"))
            UpdateAccountStatementMapping(EbicsAccountStatementType.Camt053, EbicsBtfParametersHelper.GetBtfParameterRuntimeFields(Me, "Runtime_AccountStatementTypeMapping_Camt053_"))
            UpdateAccountStatementMapping(EbicsAccountStatementType.Camt054, EbicsBtfParametersHelper.GetBtfParameterRuntimeFields(Me, "Runtime_AccountStatementTypeMapping_Camt054_"))
            connectorConfiguration.BankName = Properties("Runtime_BankName").ValueAsString
            ' Converted through ValueAsString and CDate, which parses using the current culture.
            connectorConfiguration.PaymentOrderStartDate = CDate(Properties("Runtime_PaymentOrderStartDate").ValueAsString)
        End Sub

        ''' <summary>
        ''' Asked times were stored in the past in EbicsConnector. 
        ''' Move them to a separate table with one line by statement type (and connector)
        ''' </summary>
        Protected Overrides Sub OnSaveInternal(ByVal dbs As OblaTec.BW2Browser.Database.DBScript, ByVal propertyResolver As System.Collections.Hashtable)
            ' The base statements go into the script before the sync-state statements added below.
            MyBase.OnSaveInternal(dbs, propertyResolver)
            If connectorOpenMode <> EbicsConnectorOpenMode.WithoutPin Then
                ' clean asked times of removed order types
                Dim lAccountStatementTypesToInsert As New List(Of Byte)
                Dim lAccountStatementTypesToDelete As New List(Of Byte)

                ' The time of day is dropped, so a value at 10:15 is stored as midnight of the
                ' same day.
                Dim lDate As Date = CType(Properties("Runtime_AccountStatementDateStart").Value, Date)
                Dim lDateOnly As Date = lDate.Date

                ' Only a ServiceName edit since load counts. Cleared means the type was unmapped
                ' and its sync state is removed; filled means it needs a row. Example: Camt054
                ' going from empty to a service name gives insert list [3] and an empty delete
                ' list.
                If Properties("Runtime_AccountStatementTypeMapping_Camt053_ServiceName").HasChanged Then
                    If Properties("Runtime_AccountStatementTypeMapping_Camt053_ServiceName").IsEmpty Then
                        lAccountStatementTypesToDelete.Add(2)
                    Else
                        lAccountStatementTypesToInsert.Add(2)
                    End If
                End If

                If Properties("Runtime_AccountStatementTypeMapping_Camt054_ServiceName").HasChanged Then
                    If Properties("Runtime_AccountStatementTypeMapping_Camt054_ServiceName").IsEmpty Then
                        lAccountStatementTypesToDelete.Add(3)
                    Else
                        lAccountStatementTypesToInsert.Add(3)
                    End If
                End If

                If lAccountStatementTypesToDelete.Any Then
                    ' 2: EbicsAccountStatementType.Camt053
                    ' 3: EbicsAccountStatementType.Camt054
                    Dim lList As String = String.Join(",", lAccountStatementTypesToDelete)
                    ' The IN list is the collected type bytes, so clearing both gives IN (2,3).
                    dbs.AddSQL("DELETE FROM terpEbicsAccountStatementSyncStates" &
                               " WHERE EbicsAccountStatementSyncState_Ebics_ExternalConnector_ID = " & Me.ID &
                               " AND EbicsAccountStatementSyncState_StatementType IN (" & lList & ")")
                End If

                ' {0} and {1} are filled by String.Format for the existence check, while the
                ' INSERT takes @1, @2 and @3 from the parameter array passed with the script, in
                ' that order.
                Const lQuery As String = "IF NOT EXISTS (" & vbCrLf & _
                    "    SELECT 1" & vbCrLf & _
                    "    FROM terpEbicsAccountStatementSyncStates" & vbCrLf & _
                    "    WHERE EbicsAccountStatementSyncState_Ebics_ExternalConnector_ID = {0}" & vbCrLf & _
                    "    AND EbicsAccountStatementSyncState_StatementType = {1})" & vbCrLf & _
                    "BEGIN" & vbCrLf & _
                    "    INSERT INTO terpEbicsAccountStatementSyncStates (" & vbCrLf & _
                    "        EbicsAccountStatementSyncState_Ebics_ExternalConnector_ID," & vbCrLf & _
                    "        EbicsAccountStatementSyncState_StatementType," & vbCrLf & _
                    "        EbicsAccountStatementSyncState_Date)" & vbCrLf & _
                    "    VALUES (@1 , @2, @3)" & vbCrLf & _
                    "END"

                ' An existing row for this connector and type keeps its date; a row is inserted
                ' only when none exists.
                For Each AccountStatementType As Byte In lAccountStatementTypesToInsert
                    Dim lStrQuery As String = String.Format(lQuery, Me.ID, AccountStatementType)
                    dbs.AddSQL(lStrQuery, New Object() {Me.ID, AccountStatementType, lDateOnly})
                Next
            End If
        End Sub

        ''' <summary>
        ''' A null parameter or empty ServiceName removes the mapping for that type, or does nothing
        ''' if none exists. Otherwise the entry is replaced or added, keeping one entry per key.
        ''' </summary>
        Private Sub UpdateOrderTypeMapping(ByVal orderType As EbicsOrderType, ByVal value As EbicsBtfParameter)
            If String.IsNullOrEmpty(If(value Is Nothing, Nothing, value.ServiceName)) Then
                'the user would like to delete the orderType mapping
                If connectorConfiguration.OrderTypeMappings.ContainsKey(orderType) Then
                    connectorConfiguration.OrderTypeMappings.Remove(orderType)
                End If
            Else
                If connectorConfiguration.OrderTypeMappings.ContainsKey(orderType) Then
                    connectorConfiguration.OrderTypeMappings(orderType) = value
                Else
                    connectorConfiguration.OrderTypeMappings.Add(orderType, value)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same rule as UpdateOrderTypeMapping, applied to the order status map.
        ''' </summary>
        Private Sub UpdateOrderStatusTypeMapping(ByVal orderType As EbicsOrderStatusType, ByVal value As EbicsBtfParameter)
            If String.IsNullOrEmpty(If(value Is Nothing, Nothing, value.ServiceName)) Then
                'the user would like to delete the orderType mapping
                If connectorConfiguration.OrderStatusTypeMappings.ContainsKey(orderType) Then
                    connectorConfiguration.OrderStatusTypeMappings.Remove(orderType)
                End If
            Else
                If connectorConfiguration.OrderStatusTypeMappings.ContainsKey(orderType) Then
                    connectorConfiguration.OrderStatusTypeMappings(orderType) = value
                Else
                    connectorConfiguration.OrderStatusTypeMappings.Add(orderType, value)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same rule again, applied to the account statement map.
        ''' </summary>
        Private Sub UpdateAccountStatementMapping(ByVal orderType As EbicsAccountStatementType, ByVal value As EbicsBtfParameter)
            If String.IsNullOrEmpty(If(value Is Nothing, Nothing, value.ServiceName)) Then
                'the user would like to delete the orderType mapping
                If connectorConfiguration.AccountStatementTypeMappings.ContainsKey(orderType) Then
                    connectorConfiguration.AccountStatementTypeMappings.Remove(orderType)
                End If
            Else
                If connectorConfiguration.AccountStatementTypeMappings.ContainsKey(orderType) Then
                    connectorConfiguration.AccountStatementTypeMappings(orderType) = value
                Else
                    connectorConfiguration.AccountStatementTypeMappings.Add(orderType, value)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Allowed only in the INI-and-HIA-sent status; any other status throws
        ''' EbicsConnectorAlreadyActivated. On OK the downloaded keys are accepted and the status
        ''' becomes Activated; otherwise they are declined and the status stays. The item is saved
        ''' either way, and nothing happens in WithoutPin mode.
        ''' </summary>
        <CallableAction()>
        Public Sub GetBankKeys()
            If connectorOpenMode <> EbicsConnectorOpenMode.WithoutPin Then
                If CType(Properties("ExternalConnector_Status_Dimension_ID").Value, Long) = Nortavex.Business.Constants.Finance.Dimensions.EbicsConnectorStatusIniAndHiaSent.Id Then
                    ' Item1 is shown as the authentication hash and Item2 as the encryption hash,
                    ' so the tuple order must match.
                    Dim bankKeys As Tuple(Of Byte(), Byte()) = connectorConfiguration.DownloadBankKeys(IO.Path.Combine(Me.Portal.TempPath, "Ebics"))
                    Dim dialog As BusinessItem = CreateItem(Nortavex.Business.Constants.Finance.Objects.EbicsAcceptBankKeysDialog.Guid, False)
                    dialog.Properties("Runtime_BankAuthenticationPubKeyHash").Value = FormatHex(bankKeys.Item1, 16)
                    dialog.Properties("Runtime_BankEncryptionPubKeyHash").Value = FormatHex(bankKeys.Item2, 16)
                    If dialog.ShowDialog() = OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK Then
                        connectorConfiguration.AcceptBankKeys(IO.Path.Combine(Me.Portal.TempPath, "Ebics"))
                        Properties("ExternalConnector_Status_Dimension_ID").Value = Nortavex.Business.Constants.Finance.Dimensions.EbicsConnectorStatusActivated.Id
                    Else
                        connectorConfiguration.DeclineBankKeys()
                    End If
                    Save()
                Else
                    Throw New LocalizableException("EbicsConnectorAlreadyActivated")
                End If
            End If
        End Sub

        ''' <summary>
        ''' INI and HIA can be sent in either order: Created moves to IniSent and HiaSent moves to
        ''' IniAndHiaSent. Any other status throws EbicsConnectorAlreadySent, and nothing happens in
        ''' WithoutPin mode.
        ''' </summary>
        <CallableAction()> _
        Public Sub SendIniToBank()
            If connectorOpenMode <> EbicsConnectorOpenMode.WithoutPin Then
                Dim status As Long = CType(Properties("ExternalConnector_Status_Dimension_ID").Value, Long)
                If status = Nortavex.Business.Constants.Finance.Dimensions.EbicsConnectorStatusCreated.Id _
                    OrElse status = Nortavex.Business.Constants.Finance.Dimensions.EbicsConnectorStatusHiaSent.Id Then
                    ' The status is changed and saved only after the send returns; if the send
                    ' throws, the status stays as it was.
                    connectorConfiguration.SendIniToBank(IO.Path.Combine(Me.Portal.TempPath, "Ebics"))
                    If status = Nortavex.Business.Constants.Finance.Dimensions.EbicsConnectorStatusCreated.Id Then
                        Properties("ExternalConnector_Status_Dimension_ID").Value = Nortavex.Business.Constants.Finance.Dimensions.EbicsConnectorStatusIniSent.Id
                    Else
                        Properties("ExternalConnector_Status_Dimension_ID").Value = Nortavex.Business.Constants.Finance.Dimensions.EbicsConnectorStatusIniAndHiaSent.Id
                    End If
                    Save()
                Else
                    Throw New LocalizableException("EbicsConnectorAlreadySent")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Mirrors SendIniToBank: Created moves to HiaSent and IniSent moves to IniAndHiaSent,
        ''' which is the status GetBankKeys requires.
        ''' </summary>
        <CallableAction()> _
        Public Sub SendHiaToBank()
            If connectorOpenMode <> EbicsConnectorOpenMode.WithoutPin Then
                Dim status As Long = CType(Properties("ExternalConnector_Status_Dimension_ID").Value, Long)
                If status = Nortavex.Business.Constants.Finance.Dimensions.EbicsConnectorStatusCreated.Id _
                    OrElse status = Nortavex.Business.Constants.Finance.Dimensions.EbicsConnectorStatusIniSent.Id Then
                    connectorConfiguration.SendHiaToBank(IO.Path.Combine(Me.Portal.TempPath, "Ebics"))
                    If status = Nortavex.Business.Constants.Finance.Dimensions.EbicsConnectorStatusCreated.Id Then
                        Properties("ExternalConnector_Status_Dimension_ID").Value = Nortavex.Business.Constants.Finance.Dimensions.EbicsConnectorStatusHiaSent.Id
                    Else
                        Properties("ExternalConnector_Status_Dimension_ID").Value = Nortavex.Business.Constants.Finance.Dimensions.EbicsConnectorStatusIniAndHiaSent.Id
                    End If
                    Save()
                Else
                    Throw New LocalizableException("EbicsConnectorAlreadySent")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Works in both modes, since it only clears ExternalConnector_Active and saves.
        ''' </summary>
        <CallableAction()> _
        Public Sub Disable()
            Properties("ExternalConnector_Active").Value = False
            Save()
        End Sub

        ''' <summary>
        ''' Asks the configuration for a state text, traces it and shows it to the user; nothing
        ''' happens in WithoutPin mode.
        ''' </summary>
        <CallableAction()> _
        Public Sub CheckConnectorConfigurationState()
            If connectorOpenMode <> EbicsConnectorOpenMode.WithoutPin Then
                Dim lstate As String = connectorConfiguration.CheckConnectorConfigurationState(IO.Path.Combine(Me.Portal.TempPath, "Ebics"))
                ts.Information0(lstate)
                ShowInformation(Of OblaTec.BW2Browser.IInteractive)(lstate, "Prime", False, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Writes two uppercase hex digits per byte, separated by two spaces and split into rows of
        ''' nColumns bytes. Example: 20 bytes with nColumns 16 give a row of 16 pairs, a newline,
        ''' then 4 pairs; the bytes 0A and FF alone give "0A  FF". An empty array gives an empty
        ''' string.
        ''' </summary>
        Private Shared Function FormatHex(ByVal vb As Byte(), ByVal nColumns As Integer) As String
            Dim sb As New System.Text.StringBuilder()
            For n As Integer = 0 To vb.Length - 1
                sb.Append(vb(n).ToString("X2"))
                ' No separator follows the last byte; after every nColumns-th byte a newline takes
                ' the place of the spaces.
                If n + 1 < vb.Length Then
                    If (n + 1) Mod nColumns = 0 Then
                        sb.Append(System.Environment.NewLine)
                    Else
                        sb.Append("  ")
                    End If
                End If
            Next
            Return sb.ToString()
        End Function

    End Class
End Namespace
