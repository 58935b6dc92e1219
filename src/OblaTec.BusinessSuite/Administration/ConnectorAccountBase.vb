Namespace Administration

    ''' <summary>
    ''' Common base of a user's account on an external connector (Exchange, Google, mail). The
    ''' accounts share the terpExternalConnectorsUsers record and its ExternalConnectorUser_*
    ''' properties; each connector type supplies its own authorization and layout.
    ''' </summary>
    Public MustInherit Class ConnectorAccountBase
        Inherits BusinessSuiteBase

    End Class

End Namespace
