Imports Nortavex.Connectivity.Ebics

Namespace Administration
    ''' <summary>
    ''' The runtime fields of an EBICS connector that show the BTF parameters of its mapped order
    ''' types, one set of text fields per type, named prefix + parameter (for example
    ''' "Runtime_OrderTypeMapping_Pain001_ServiceName").
    ''' </summary>
    Friend NotInheritable Class EbicsBtfParametersHelper

        ''' <summary>
        ''' Each prefix ends in an underscore, so appending a parameter name such as "Scope" gives
        ''' the full field name, e.g. "Runtime_OrderTypeMapping_Pain001_Scope".
        ''' </summary>
        Private Const OrderTypePain001 As String = "Runtime_OrderTypeMapping_Pain001_"
        Private Const OrderStatusTypePain002 As String = "Runtime_OrderStatusTypeMapping_Pain002_"
        Private Const AccountStatementTypeCamt053 As String = "Runtime_AccountStatementTypeMapping_Camt053_"
        Private Const AccountStatementTypeCamt054 As String = "Runtime_AccountStatementTypeMapping_Camt054_"

        ''' <summary>
        ''' The four mapped types in one array let CreateBtfParameterRuntimeFields loop over them.
        ''' The Set and Get methods look fields up by these same names, so the fields must be
        ''' created before either is called.
        ''' </summary>
        Private Shared ReadOnly Prefixes As String() = {OrderTypePain001, OrderStatusTypePain002, AccountStatementTypeCamt053, AccountStatementTypeCamt054}

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Adds four prefixes times six parameter names, that is 24 string fields, to the item.
        ''' </summary>
        Public Shared Sub CreateBtfParameterRuntimeFields(ByVal item As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
            For Each prefix As String In Prefixes
                ' These six names must match the ones GetBtfParameterRuntimeFields and SetFields
                ' use, or the lookups name fields that were never added.
                For Each name As String In {"ServiceName", "ServiceOption", "Scope", "MsgName", "MsgVersion", "ContainerType"}
                    item.Properties.Add(prefix & name, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Fills the fields from the configuration's mappings; a type without a mapping gets empty
        ''' fields. With setOriginalValue the values count as unchanged.
        ''' </summary>
        Public Shared Sub SetBtfParameterRuntimeFields(ByVal item As OblaTec.BW2Browser.BusinessObjects.BusinessItem, ByVal configuration As IEbicsConnectorConfiguration, ByVal setOriginalValue As Boolean)
            ' Each of the four lookups uses its own dictionary and key. camt053 and camt054 both
            ' read AccountStatementTypeMappings and differ only by the key.
            SetFields(item, OrderTypePain001, Find(configuration.OrderTypeMappings, EbicsOrderType.pain001), setOriginalValue)
            SetFields(item, OrderStatusTypePain002, Find(configuration.OrderStatusTypeMappings, EbicsOrderStatusType.pain002), setOriginalValue)
            SetFields(item, AccountStatementTypeCamt053, Find(configuration.AccountStatementTypeMappings, EbicsAccountStatementType.camt053), setOriginalValue)
            SetFields(item, AccountStatementTypeCamt054, Find(configuration.AccountStatementTypeMappings, EbicsAccountStatementType.camt054), setOriginalValue)
        End Sub

        ''' <summary>
        ''' Builds a new EbicsBtfParameter from the six fields under the given prefix. It is the
        ''' reverse of SetFields, so a value written by SetFields and read back here yields the same
        ''' six strings.
        ''' </summary>
        Public Shared Function GetBtfParameterRuntimeFields(ByVal item As OblaTec.BW2Browser.BusinessObjects.BusinessItem, ByVal prefix As String) As EbicsBtfParameter
            Dim value As New EbicsBtfParameter()
            value.ServiceName = item.Properties(prefix & "ServiceName").ValueAsString
            value.ServiceOption = item.Properties(prefix & "ServiceOption").ValueAsString
            value.Scope = item.Properties(prefix & "Scope").ValueAsString
            value.MsgName = item.Properties(prefix & "MsgName").ValueAsString
            value.MsgVersion = item.Properties(prefix & "MsgVersion").ValueAsString
            value.ContainerType = item.Properties(prefix & "ContainerType").ValueAsString
            Return value
        End Function

        ''' <summary>
        ''' Generic over the key type, so one helper serves the three mapping dictionaries with
        ''' their different key enums. A Nothing dictionary or an absent key both give Nothing.
        ''' </summary>
        Private Shared Function Find(Of TKey)(ByVal mappings As Dictionary(Of TKey, EbicsBtfParameter), ByVal key As TKey) As EbicsBtfParameter
            Dim value As EbicsBtfParameter = Nothing
            If mappings IsNot Nothing AndAlso mappings.TryGetValue(key, value) Then Return value
            Return Nothing
        End Function

        Private Shared Sub SetFields(ByVal item As OblaTec.BW2Browser.BusinessObjects.BusinessItem, ByVal prefix As String, ByVal value As EbicsBtfParameter, ByVal setOriginalValue As Boolean)
            ' Swapping Nothing for a fresh EbicsBtfParameter lets the six SetField calls below run
            ' without a Nothing check.
            If value Is Nothing Then value = New EbicsBtfParameter()
            SetField(item.Properties(prefix & "ServiceName"), value.ServiceName, setOriginalValue)
            SetField(item.Properties(prefix & "ServiceOption"), value.ServiceOption, setOriginalValue)
            SetField(item.Properties(prefix & "Scope"), value.Scope, setOriginalValue)
            SetField(item.Properties(prefix & "MsgName"), value.MsgName, setOriginalValue)
            SetField(item.Properties(prefix & "MsgVersion"), value.MsgVersion, setOriginalValue)
            SetField(item.Properties(prefix & "ContainerType"), value.ContainerType, setOriginalValue)
        End Sub

        Private Shared Sub SetField(ByVal p As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal value As String, ByVal setOriginalValue As Boolean)
            p.Value = value
            ' Without setOriginalValue, OriginalValue keeps its previous content, so the new Value
            ' stands apart from it. With it, both hold the same string.
            If setOriginalValue Then p.OriginalValue = value
        End Sub

    End Class
End Namespace
