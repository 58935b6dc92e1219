' Adds an editable TAPI line choice to the user platform settings item and saves it back. On
' create it adds a string property loaded from the per-computer platform setting, fills a
' single-select list from TelephoneHandler.GetAddresses when that handler is active, and
' subscribes to BeforeSaveSettings; a close that is not cancelled unsubscribes. Layout places a
' drop-down input bound to the property on the computer settings page. The save hook writes the
' value back to the setting that TelephoneHandler.OpenTapiLine reads.
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.BW2Client.Extensions.InteractiveObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser

Imports Nortavex.Business.Constants

Namespace Activities
''' <summary>
''' The extender linked to the User Business Object so that the  Tapi setting in the User Plattofm Settings is editable 
''' </summary>
''' <remarks></remarks>
Public Class TapiSettingsExtender
    Inherits BusinessItemExtender

    Shared Sub New()
        ' Registers this extender type with the business item registry under the fixed id when the
        ' type is first initialized.
        BusinessItems.RegisterBusinessItemExtender(GetType(TapiSettingsExtender), "3c351950-dd2d-4189-bda7-2a050e55bf2f", Nothing)
    End Sub

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' The same key names the property, the platform setting read here and written on save, and
        ' the input control's PropertyName, so all of them must stay identical.
        Dim prop As BusinessProperty = MyItem.Properties.Add("Computer_TelephoneAddresses", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        prop.Value = Portal.User.GetPlattformSetting("Computer_TelephoneAddresses", Infos.User.PlattformSettingLevel.PortalComputer)
        ' When the application's handler is not a TelephoneHandler, no list is assigned to the
        ' property.
        Dim theHandler As TelephoneHandler = TryCast(Application.TelephoneHandler, TelephoneHandler)
        If theHandler IsNot Nothing Then
            Dim lstAdresses As New Tools.ListItems(theHandler.GetAddresses().ToArray(), False)
            lstAdresses.Type = Tools.ListItems.ListItemsType.SingleSelect
            prop.ListItems = lstAdresses
        End If
        ' CType throws if the extended item is not a UserPlattformSettings; the matching
        ' RemoveHandler is in OnClose.
        AddHandler CType(MyItem, SystemSolution.UserPlattformSettings).BeforeSaveSettings, AddressOf OnBeforeSaveSettings
    End Sub

    Protected Overrides Sub OnClose(ByRef cancel As Boolean)
        MyBase.OnClose(cancel)
        ' A cancelled close keeps the item open, so the save hook must stay attached.
        If Not cancel Then
            RemoveHandler CType(MyItem, SystemSolution.UserPlattformSettings).BeforeSaveSettings, AddressOf OnBeforeSaveSettings
        End If
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        If MyItem.Host Is Nothing Then
            Return
        End If
        Dim container = MyItem.Host.Container("Container1")
        If container Is Nothing Then
            Exit Sub
        End If
        ' Remembers the page the user is on, so switching pages to add the control does not leave
        ' a different page showing.
        Dim actPage As String = Nothing
        Dim pages = container.Pages
        For i = 0 To pages.Count - 1
            Dim page = pages.Item(i)
            If page.Active Then
                actPage = page.Key
                Exit For
            End If
        Next
        If container.Pages.Exists("pageUserSettingsComputer") Then
            Dim pageCommunications = container.Pages.Item("pageUserSettingsComputer")
            ' The computer-settings page is made active while the control is created and added;
            ' the remembered page is restored afterwards.
            container.SetActivePage("pageUserSettingsComputer")

            Dim ctl = CType(Application.Controls.CreateInstance("InputControl", container), InputControl)
            ctl.Position = New System.Drawing.Point(container.LeftBorder, 10)
            With ctl
                .Size = New System.Drawing.Size(container.GetRectangle().Width, Host.Skin.ControlSkin.ControlBaseHeight)
                .CaptionKey = "UserSettingTapiAddresses"
                .PropertyName = "Computer_TelephoneAddresses"
                .CaptionWidth = 90
                .ListAsDropDown = True
                .TabIndex = 1
                .OriginalSize = .Size
            End With
            container.Add(ctl)
            If actPage IsNot Nothing Then
                container.SetActivePage(actPage)
            End If
        End If
    End Sub

    Private Sub OnBeforeSaveSettings()
        ' Appending "" turns a Nothing value into an empty string, which OpenTapiLine then treats
        ' as no registered address.
        portal.User.SetPlattformSetting("Computer_TelephoneAddresses", Infos.User.PlattformSettingLevel.PortalComputer, CStr(MyItem.Properties.Item("Computer_TelephoneAddresses").Value) & "")
    End Sub

End Class
End Namespace
