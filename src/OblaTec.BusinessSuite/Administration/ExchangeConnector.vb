' Configures an Exchange connector record by filling the authorization-mode choices from
' ExchangeAuthorizationMode and keeping the form in step with the chosen mode. After layout
' completes, and whenever the mode changes, UpdateAuthPages shows the auth container and requires
' the authority URL and runtime password only under OAuth2. Switching to OAuth2 fills in a default
' authority URL only when the field is empty, so a value already entered is kept.
Imports System.Diagnostics
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global
Imports Nortavex.Connectivity.Exchange
Imports Nortavex

Namespace Administration

Public Class ExchangeConnector
    Inherits BusinessSuiteBase

    Public Shared ts As New TraceSource("Connectivity.Exchange")

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Me.Properties.Item("ExternalConnectorExchange_AuthorizationMode").SetListItemsFromEnum(GetType(ExchangeAuthorizationMode), "ExchangeAuthorizationMode_")
    End Sub

    Protected Overrides Sub OnLayoutComplete()

        MyBase.OnLayoutComplete()
        UpdateAuthPages()

    End Sub

    Private Sub UpdateAuthPages()

        ' True only for OAuth2; this one flag drives the container visibility and both
        ' required-field rules below.
        Dim authorize = Me.Properties.Item("ExternalConnectorExchange_AuthorizationMode").ValueAsInt32 = ExchangeAuthorizationMode.OAuth2
        ' Host can be Nothing when no layout is attached; the required-field rules below still run
        ' in that case.
        If Me.Host IsNot Nothing Then
            Me.Host.Container("AuthContainer").Visible = authorize
        End If

        Me.Properties.Item("ExternalConnectorExchange_AuthorityUrl").RequiresValue = authorize
        Me.Properties.Item("Runtime_ExternalConnector_Password").RequiresValue = authorize

    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)

        MyBase.OnPropertyChanged(sender, OldValue)

        Select Case sender.Name

            Case "ExternalConnectorExchange_AuthorizationMode"

                UpdateAuthPages()

                ' The emptiness test means a user-entered authority URL survives switching away
                ' from OAuth2 and back again.
                If sender.ValueAsInt32 = ExchangeAuthorizationMode.OAuth2 AndAlso String.IsNullOrEmpty(Properties.Item("ExternalConnectorExchange_AuthorityUrl").ValueAsString) Then
                    Me.Properties.Item("ExternalConnectorExchange_AuthorityUrl").Value = "https://login.microsoftonline.com/common"

                End If

        End Select

    End Sub

End Class
End Namespace
