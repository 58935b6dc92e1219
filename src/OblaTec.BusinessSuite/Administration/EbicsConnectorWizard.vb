' Walks an administrator through setting up an EBICS bank connector. OnCreate registers the
' runtime fields the form binds to, with fixed protocol version choices and defaults.
' InitEbicsAccount reads those fields back, checks the certificate, builds a connector
' configuration and stores it. Storage happens in one DB script that creates the connector item
' with its configuration XML and inserts its initial payment order and account statement sync
' state rows; they are committed together when the script executes. CheckCertificate lets the user
' test the thumbprint on its own, and both paths normalise the thumbprint the same way before
' checking it.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports System.Text.RegularExpressions
Imports Nortavex.Connectivity.Ebics
Imports Nortavex.Business
Imports System.Globalization
Imports System.Security
Imports System.Security.Cryptography

Namespace Administration
Public Class EbicsConnectorWizard

    Inherits BusinessSuiteBase

#Region " Properties "

    ''' <summary>
    ''' Configuration built by the last InitEbicsAccount run; its XML is what gets saved on the new
    ''' connector item.
    ''' </summary>
    Private connectorConfiguration As IEbicsConnectorConfiguration = Nothing
    Private password As SecureString = Nothing

#End Region

#Region " UI Overrides "

    Protected Overrides Sub OnCreate()

        MyBase.OnCreate()

        ' Each of these fields must be filled before InitEbicsAccount goes on, since it throws on
        ' the first property that reports missing data.
        Me.Properties.Add("Runtime_ContactName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True
        Me.Properties.Add("Runtime_CertificateThumbprint", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True
        Me.Properties.Add("Runtime_HostId", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True
        Me.Properties.Add("Runtime_Uri", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True
        Me.Properties.Add("Runtime_UserId", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True
        Me.Properties.Add("Runtime_PartnerId", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True
        Me.Properties.Add("Runtime_BankName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True
        Me.Properties.Add("Runtime_UserName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True
        Me.Properties.Add("Runtime_PaymentOrderStartDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True

        ' The version fields are strict lists, so only listed values can be chosen; the EBICS
        ' version offers a single item, value 5 shown as H005, and is preset to it.
        With Me.Properties.Add("Runtime_EbicsVersion", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            .RequiresValue = True
            Dim listItems As New OblaTec.BW2Browser.Tools.ListItems(False)
            listItems.Add(&H5&, "H005")
            .ListItems = listItems
            .ListStrict = True
            .Value = &H5&
        End With

        With Me.Properties.Add("Runtime_AuthenticationVersion", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            .RequiresValue = True
            Dim listItems As New OblaTec.BW2Browser.Tools.ListItems(False)
            listItems.Add(&H200&, "X002")
            .ListItems = listItems
            .ListStrict = True
            .Value = &H200&
        End With

        With Me.Properties.Add("Runtime_EncryptionVersion", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            .RequiresValue = True
            Dim listItems As New OblaTec.BW2Browser.Tools.ListItems(False)
            listItems.Add(&H20000&, "E002")
            .ListItems = listItems
            .ListStrict = True
            .Value = &H20000&
        End With

        ' Signature is the only version with two choices, value 2 shown as A005 and value 4 shown
        ' as A006; it is preset to 4.
        With Me.Properties.Add("Runtime_SignatureVersion", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            .RequiresValue = True
            Dim listItems As New OblaTec.BW2Browser.Tools.ListItems(False)
            listItems.Add(&H2&, "A005")
            listItems.Add(&H4&, "A006")
            .ListItems = listItems
            .ListStrict = True
            .Value = &H4&
        End With

        ' Adds the BTF mapping fields and fills them from a newly constructed
        ' EbicsConnectorConfiguration, so the form starts with that configuration's mapping
        ' values.
        EbicsBtfParametersHelper.CreateBtfParameterRuntimeFields(Me)
        EbicsBtfParametersHelper.SetBtfParameterRuntimeFields(Me, New EbicsConnectorConfiguration(), True)

        Dim acctStmntDateStart = Me.Properties.Add("Runtime_AccountStatementDateStart", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, PropertyInfo.ContentType.ctNormal, 0)
        acctStmntDateStart.RequiresValue = True
        ' Defaults the first account statement sync date to today; InitEbicsAccount later drops
        ' any time part with .Date.
        acctStmntDateStart.Value = DateTime.Today()

    End Sub

#End Region

#Region " Methods "
    ''' <summary>
    ''' Validates the form, builds PrimeEbicsConnectorCreatorParams from the runtime fields, and
    ''' persists a new connector with its sync state rows in one transaction, then closes the
    ''' wizard. The certificate check runs before anything is written, so a failing check leaves the
    ''' database untouched.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub InitEbicsAccount()

        Dim itProp As DictionaryEntry
        ' Data validation

        For Each itProp In MyClass.Properties

            With DirectCast(itProp.Value, BusinessProperty)

                ' Stops at the first property whose data is missing and throws with its bound
                ' control, so the form can point the user at that field.
                If .IsDataMissing Then

                    Dim ctrl As Control = .FindControl()
                    Throw New BW2DataMissingException(DirectCast(itProp.Value, BusinessProperty), ctrl, Nothing)

                End If

            End With

        Next

        ' Data Initialization

        Dim certificateThumbprint As String = CStr(Me.Properties("Runtime_CertificateThumbprint").Value)
        ' Normalised the same way as in the standalone check, so the stored thumbprint is the one
        ' that was verified.
        certificateThumbprint = FormatThumbprint(certificateThumbprint)

        ' Check the certificate
        CheckCertificate(certificateThumbprint)

        Dim creatorParams As New PrimeEbicsConnectorCreatorParams()

        Dim contactName As String = Me.Properties("Runtime_ContactName").Value
        creatorParams.ContactName = contactName

        creatorParams.TemporaryFilesDirectoryPath = IO.Path.Combine(Portal.CurrentInstance.TempPath, "Ebics")
        ' The key file is named after the contact, e.g. contact Bank A gives Bank A.key, under the
        ' Ebics folder of the portal temp path.
        creatorParams.Filename = contactName & ".key"

        ' creatorParams.Password will be read-only and encrypted when init will be set so it can only be set once and cannot be read again
        ' so prepopulate it with some bytes. It will not be needed anymore when it will be decrypted, i.e
        ' at the first ebics payment order executions.
        creatorParams.Password = CreateNewPasswordToSecureString()

        creatorParams.HostId = CStr(Me.Properties("Runtime_HostId").Value)
        creatorParams.UriString = CStr(Me.Properties("Runtime_Uri").Value)
        creatorParams.UserId = CStr(Me.Properties("Runtime_UserId").Value)
        creatorParams.PartnerId = CStr(Me.Properties("Runtime_PartnerId").Value)
        creatorParams.BankName = CStr(Me.Properties("Runtime_BankName").Value)
        creatorParams.CertificateThumbprint = certificateThumbprint

        creatorParams.PaymentOrderStartDate = CDate(Me.Properties("Runtime_PaymentOrderStartDate").Value)

        ' The EBICS version is converted through Byte, while the three security codes below go
        ' through Integer before their enum casts.
        creatorParams.EbicsVersion = CType(CByte(Me.Properties("Runtime_EbicsVersion").Value), PrimeEbicsVersion)
        creatorParams.AuthenticationVersion = CType(CInt(Me.Properties("Runtime_AuthenticationVersion").Value), PrimeEbicsSecurityCode)
        creatorParams.EncryptionVersion = CType(CInt(Me.Properties("Runtime_EncryptionVersion").Value), PrimeEbicsSecurityCode)
        creatorParams.SignatureVersion = CType(CInt(Me.Properties("Runtime_SignatureVersion").Value), PrimeEbicsSecurityCode)

        Dim acctStmntStartDate As Date = CDate(Me.Properties("Runtime_AccountStatementDateStart").Value).Date
        ' Params to be mapped:
        Dim paramObj As EbicsBtfParameter = Nothing
        ' -- Order Types
        Dim orderTypesMap As Dictionary(Of EbicsOrderType, EbicsBtfParameter) = New Dictionary(Of EbicsOrderType, EbicsBtfParameter)
        ' A BTF mapping is added only when its service name is filled; otherwise that type is left
        ' out of the map handed to the creator params.
        paramObj = EbicsBtfParametersHelper.GetBtfParameterRuntimeFields(Me, "Runtime_OrderTypeMapping_Pain001_")
        If Not String.IsNullOrEmpty(paramObj.ServiceName) Then
            orderTypesMap.Add(EbicsOrderType.pain001, paramObj)
        End If
        ' -- Order Status Types
        Dim orderStatusTypesMap As Dictionary(Of EbicsOrderStatusType, EbicsBtfParameter) = New Dictionary(Of EbicsOrderStatusType, EbicsBtfParameter)
        paramObj = EbicsBtfParametersHelper.GetBtfParameterRuntimeFields(Me, "Runtime_OrderStatusTypeMapping_Pain002_")
        If Not String.IsNullOrEmpty(paramObj.ServiceName) Then
            orderStatusTypesMap.Add(EbicsOrderStatusType.pain002, paramObj)
        End If
        ' -- Account Statement Types
        Dim acctStmntEbicsTypesToSync As List(Of Byte) = New List(Of Byte)
        Dim acctStmntTypesMap As Dictionary(Of EbicsAccountStatementType, EbicsBtfParameter) = New Dictionary(Of EbicsAccountStatementType, EbicsBtfParameter)
        ' Mapped statement types are also recorded in acctStmntEbicsTypesToSync, which decides
        ' which sync state rows are inserted below; with neither camt053 nor camt054 mapped, no
        ' statement sync row is written.
        paramObj = EbicsBtfParametersHelper.GetBtfParameterRuntimeFields(Me, "Runtime_AccountStatementTypeMapping_Camt053_")
        If Not String.IsNullOrEmpty(paramObj.ServiceName) Then
            acctStmntTypesMap.Add(EbicsAccountStatementType.camt053, paramObj)
            acctStmntEbicsTypesToSync.Add(EbicsAccountStatementType.camt053)
        End If
        paramObj = EbicsBtfParametersHelper.GetBtfParameterRuntimeFields(Me, "Runtime_AccountStatementTypeMapping_Camt054_")
        If Not String.IsNullOrEmpty(paramObj.ServiceName) Then
            acctStmntTypesMap.Add(EbicsAccountStatementType.camt054, paramObj)
            acctStmntEbicsTypesToSync.Add(EbicsAccountStatementType.camt054)
        End If

        creatorParams.OrderTypeMappings = orderTypesMap
        creatorParams.OrderStatusTypeMappings = orderStatusTypesMap
        creatorParams.AccountStatementTypeMappings = acctStmntTypesMap

        connectorConfiguration = New EbicsConnectorConfiguration(creatorParams)
        Dim configXML As String = connectorConfiguration.BuildXml()

        ' Begin transaction plus commit-on-execute makes the item save and all INSERTs below one
        ' unit that only commits when Execute runs.
        Using script As DBScript = Portal.CurrentInstance.CreateDBScript()
            script.AddBeginTransaction()
            script.AddCommitAllTransactionsOnExecute()

            With Me.CreateItem(Constants.Finance.Objects.EbicsConnector.Guid, False)

                .Properties("ExternalConnector_ConfigXML").Value = configXML
                .Properties("ExternalConnector_Active").Value = True
                .Properties("ExternalConnector_Name").Value = contactName
                .Properties("ExternalConnector_Code").Value = contactName
                .Properties("ExternalConnector_UserName").Value = CStr(Me.Properties("Runtime_UserName").Value)
                .Properties("ExternalConnector_Status_Dimension_ID").Value = Constants.Finance.Dimensions.EbicsConnectorStatusCreated.Id

                ' The GUID is read before SaveAndCloseToDBScript so it can be resolved into the
                ' new row's ID within the same script.
                Dim bi As String = .GUID
                .SaveAndCloseToDBScript(script, False)

                ' The resolver string is spliced into the SQL text as the connector ID value,
                ' letting the sync state rows reference a connector created in this same script.
                Dim resID As String = ResolveID.GetResolverString(script, bi)

                Dim stmntEbicsTypeToSync As Byte
                For Each stmntEbicsTypeToSync In acctStmntEbicsTypesToSync
                    ' One row per mapped statement type, each starting at the chosen start date.
                    script.AddSQL("INSERT INTO terpEbicsAccountStatementSyncStates (EbicsAccountStatementSyncState_Ebics_ExternalConnector_ID, EbicsAccountStatementSyncState_StatementType, EbicsAccountStatementSyncState_Date)" &
                        " VALUES (" & resID & " , @1, @2)",
                        stmntEbicsTypeToSync, acctStmntStartDate)
                Next

                ' set initial EbicsPaymentOrdersSyncStates record for the newly created Ebics connector
                script.AddSQL("INSERT INTO terpEbicsPaymentOrdersSyncStates (EbicsPaymentOrderSyncState_ExternalConnector_ID)" &
                        " VALUES (" & resID & ")")
                ' Nothing reaches the database until here; an exception before this line leaves no
                ' connector behind.
                script.Execute()
            End With

        End Using

        ShowInformation(Of IInteractive)("EbicsConnectorCreated", "Prime", False, Nothing)

        ' Reached only after success; any exception above leaves the wizard open with the user's
        ' input.
        Me.Close()


    End Sub

    ''' <summary>
    ''' Lets the user test the thumbprint without creating anything; a LocalizableException from the
    ''' check is shown as a message instead of propagating, and success shows OK.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub CheckCertificate()

        Try

            Dim certificateThumbprint As String = CStr(Me.Properties("Runtime_CertificateThumbprint").Value)
            certificateThumbprint = FormatThumbprint(certificateThumbprint)

            CheckCertificate(certificateThumbprint)
            ShowInformation(Of IInteractive)("OK", "Prime", False, Nothing)

        Catch ex As Nortavex.LocalizableException

            ShowInformation(Of IInteractive)(ex.Message, "Prime", True, Nothing)

        End Try

    End Sub

    Private Function FormatThumbprint(ByVal certificateThumbprint As String) As String

        ' Upper-cases with the invariant culture, then strips every character outside A–Z and 0–9,
        ' so a pasted "ab:12 cd" becomes "AB12CD".
        Dim rgxAlphaNumSort As New Regex("[^A-Z0-9]")
        Return rgxAlphaNumSort.Replace(certificateThumbprint.ToUpper(CultureInfo.InvariantCulture), "")

    End Function

    Private Sub CheckCertificate(ByVal certificateThumbprint As String)

        ' Try get user certificate from Windows certificate store
        EbicsConnectorConfiguration.CheckCertificate(certificateThumbprint)

    End Sub

    ''' <summary>
    ''' Builds a random password for the creator parameters, filled once and then locked.
    ''' </summary>
    Private Shared Function CreateNewPasswordToSecureString() As SecureString

        Dim password As New SecureString()

        Using random As RandomNumberGenerator = New RNGCryptoServiceProvider()

            ' Runs 33 times (0 to 32 inclusive); each pass fills a two-byte buffer and appends a
            ' character from its first byte, so every character code lies in 0 to 255.
            For i As Integer = 0 To 32
                Dim b(1) As Byte
                random.GetBytes(b)
                password.AppendChar(Chr(b(0)))
            Next

        End Using

        ' Read-only, so the password cannot be changed after it is handed to the creator params.
        password.MakeReadOnly()

        Return password

    End Function

#End Region


End Class
End Namespace
