' Registers the application's services with the container. The message box and toolbar builder
' interfaces resolve to a registered custom implementation when one exists, else to the built-in
' class. Settings, time and translation services are registered through instance factories.
Imports Nortavex
Imports OblaTec.BW2Browser.Tools
Public Class Startup
    Implements IStartup

    Public Sub Init() Implements IStartup.Init


        ' Registered by concrete type so the IMessageBox fallback below can resolve it.
        ContainerFactory.Register(Of BW2Browser.Forms.MessageBox)()
        ContainerFactory.Register(Of IMessageBox)(
            Function(ByVal context As IContainerContext) As IMessageBox
                If context.IsRegistered(Of OblaTec.BW2Browser.Controls.ui.ICustomMessageBox)() Then
                    Return context.GetItem(Of OblaTec.BW2Browser.Controls.ui.ICustomMessageBox)
                Else
                    Return context.GetItem(Of BW2Browser.Forms.MessageBox)()
                End If
            End Function
        )

        ' Same pattern for the toolbar builder.
        ContainerFactory.Register(Of Controls.Toolbars.ToolbarBuilder)()
        ContainerFactory.Register(Of Controls.Toolbars.IToolbarBuilder)(
            Function(ByVal context As IContainerContext) As Controls.Toolbars.IToolbarBuilder
                If context.IsRegistered(Of BW2Browser.Controls.Toolbars.ICustomToolbarBuilder)() Then
                    Return context.GetItem(Of BW2Browser.Controls.Toolbars.ICustomToolbarBuilder)
                Else
                    Return context.GetItem(Of Controls.Toolbars.ToolbarBuilder)()
                End If
            End Function
        )

        'container
        ' One settings object for the session: the login fills in the user, the portal the address.
        ContainerFactory.RegisterInstance(Of Transport.CPortalConnectionSettings)(
            Function(ByVal x) New Transport.CPortalConnectionSettings())
        ContainerFactory.RegisterInstance(Of ITimeService)(
            Function(ByVal x) New TimeService())

        ' Needs the Portal from the container, so Portal must be resolvable when this factory
        ' runs.
        ContainerFactory.RegisterInstance(Of ITranslationService)(
            Function(ByVal x) New TranslationService(ContainerFactory.GetItem(Of BW2Browser.Portal)()))

    End Sub

    ''' <summary>
    ''' Holds nothing, so there is nothing to release.
    ''' </summary>
    Public Sub Dispose() Implements IStartup.Dispose

    End Sub

End Class
