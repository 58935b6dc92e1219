' Holds the application's single skin, pairing a control skin with the form skin it creates.
' Instance builds the object lazily under a lock, but the constructor's reset returns at once, so
' both skins stay Nothing until InitComplete runs the first real reset. Each reset disposes the
' current pair and builds a control skin from the registered type, or else from the class named in
' a portal registry entry. It falls back to the default skin class when neither yields an
' instance.
Imports OblaTec.BW2Browser.Forms

Namespace Skin
Public Class BW2Skin
    Implements ISkin

    Private Shared m_Instance As BW2Skin

    Private m_ControlSkin As IControlSkin = Nothing
    Private m_FormSkin As IFormSkin = Nothing
    ''' <summary>
    ''' Gates ResetSkin and stays False until InitComplete, so resets requested earlier do nothing.
    ''' </summary>
    Private m_init As Boolean = False

    Private m_Colors As Colors

    Private Shared m_SyncObj As New Object
    ''' <summary>
    ''' When set, this type takes priority over the registry entry on the next reset; a registration
    ''' after InitComplete needs another ResetSkin call to take effect.
    ''' </summary>
    Private Shared m_ControlSkinType As Type = Nothing
    Public Shared Sub RegisterControlSkinType(Of TControlSkin As IControlSkin)()
        m_ControlSkinType = GetType(TControlSkin)
    End Sub

    Public Sub InitComplete()
        If Not m_init Then
            m_init = True
            ResetSkin()
        End If
    End Sub

    ''' <summary>
    ''' Resets the skin
    ''' </summary>
    Friend Sub ResetSkin()
        If Not (m_init) Then Return

        If m_ControlSkin IsNot Nothing Then
            m_ControlSkin.Dispose()
            m_ControlSkin = Nothing
        End If

        If m_FormSkin IsNot Nothing Then
            m_FormSkin.Dispose()
            m_FormSkin = Nothing
        End If

        Dim defaultClassName As String = "OblaTec.BW2Browser.Skin.BW2DefaultSkin"
        Dim className As String = ""
        ' Any failure reading the entry is swallowed and leaves the name empty, which selects the
        ' default class below.
        Try
            className = Portal.CurrentInstance.RegistryEntry("7b4d160a-71b2-44bf-8132-771eaa81a818")
        Catch ex As Exception
        End Try

        If className = "" Then
            className = defaultClassName
        End If

        If (m_ControlSkin Is Nothing) Then

            Dim t As Type = m_ControlSkinType
            If t Is Nothing Then
                t = Application.CurrentInstance.BusinessItems().GetType(className)
            End If
            Try
                If t Is Nothing Then
                    m_ControlSkin = Nothing
                Else
                    m_ControlSkin = CType(Activator.CreateInstance(t), IControlSkin)
                End If
            Catch
                m_ControlSkin = Nothing
            End Try
            ' Reached when no type was found, or when creating or casting the instance threw; the
            ' default class is used instead.
            If m_ControlSkin Is Nothing Then
                t = Application.CurrentInstance.BusinessItems().GetType(defaultClassName)
                m_ControlSkin = CType(Activator.CreateInstance(t), IControlSkin)
            End If
        End If

        If m_FormSkin Is Nothing Then
            ' The form skin always comes from the control skin just built, so the two are replaced
            ' together.
            m_FormSkin = m_ControlSkin.CreateFormSkin()
        End If
    End Sub

    Private Sub New(ByVal colors As Colors)
        m_Colors = colors
        ResetSkin()
    End Sub

    Public Shared ReadOnly Property Instance() As BW2Skin
        Get
            SyncLock m_SyncObj
                If m_Instance Is Nothing Then
                    ' Nothing is cached while business items are unavailable, so later calls try
                    ' again.
                    If Application.CurrentInstance.BusinessItems() Is Nothing Then
                        Return Nothing
                    Else
                        m_Instance = New BW2Skin(Application.CurrentInstance.CurrentStyle.Colors)
                    End If
                End If
                Return m_Instance
            End SyncLock


        End Get
    End Property

    Public ReadOnly Property ControlSkin() As IControlSkin Implements ISkin.ControlSkin
        Get
            Return m_ControlSkin
        End Get
    End Property

    Public ReadOnly Property FormSkin() As IFormSkin Implements ISkin.FormSkin
        Get
            Return m_FormSkin
        End Get
    End Property

End Class
End Namespace 'OblaTec.BW2Browser.Skin
