' Dialog that lets the user pick a trace switch from a fixed list of names and a TraceLevel. It
' exposes both through SwitchName and SwitchLevel for the caller to read once btnOk has set
' DialogResult to OK.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports System.Diagnostics

Namespace Administration
Public Class SetTraceSwitchDialog

	Inherits BusinessItem

#Region " Properties "

	' Changes to these strings should be reflected in Nortavex.ComponentBase.TraceSwitches in Nortavex.Shared
	Private Shared ReadOnly TraceSwitches As String() = {
	"LegacyTraceSource",
	"Business.Activities.Generation",
	"Business.Activities.EmailRules",
	"Business.Logistics",
	"Business.Logistics.eBilling",
	"Business.Logistics.Packing",
	"Business.Financials.Dunning",
	"Business.Projects.ResourceDisposition",
	"Business.Projects.TaskDisposition",
	"Business.Financials.Payments",
	"Business.Financials.Payments.ISO20022",
	"Portal.Service",
	"Portal.Service.JobEngine",
	"Portal.Connection",
	"Portal.Connection.Statistics",
	"Portal.Cache.Images",
	"Portal.Cache.Update",
	"Portal.Workflows",
	"Portal.FTSearch",
	"Portal.Documents.DigitalSignature",
	"Portal.Printing",
	"Connectivity.Mail",
	"Connectivity.Mail.Pop3",
	"Connectivity.Mail.Smtp",
	"Connectivity.Mail.Drop",
	"Connectivity.Exchange",
	"Connectivity.Exchange.Mapping",
	"Connectivity.Exchange.SyncState",
	"Connectivity.Google",
	"Connectivity.Google.Mapping",
	"Connectivity.Google.SyncState",
	"Connectivity.Import",
	"Connectivity.EShop",
	"WsApi.Service",
	"WsApi.Mapping",
	"WsApi.Authentication",
	"WsApi.Channels",
	"WsApi.Faults",
	"WsApi.App",
	"WsApi.App.Documents",
	"WsApi.App.Activities",
	"WsApi.App.Sales",
	"Mobile.PushNotification",
	"Mobile.Session",
	"Client.Tapi",
	"Client.Controls",
	"Client.Controls.TextEditors",
	"Client.Connectivity.AccountSearch"}

	''' <summary>
	''' Returns the selected switch name from the runtime property, which OnCreate presets to the
	''' first list entry.
	''' </summary>
	Public ReadOnly Property SwitchName() As String
		Get
			Return CStr(Me.Properties("Runtime_TraceSwitch").Value)
		End Get
	End Property

	''' <summary>
	''' Converts the runtime level property to TraceLevel; OnCreate sets no default for it.
	''' </summary>
	Public ReadOnly Property SwitchLevel() As TraceLevel
		Get
			Return CType(Me.Properties("Runtime_TraceLevel").Value, TraceLevel)
		End Get
	End Property

#End Region

#Region " UI Overrides "

	Protected Overrides Sub OnCreate()

		MyBase.OnCreate()

        Dim traceLevelListItems As New ListItems(True)
        ' Fills the level list from the TraceLevel enum values.
        traceLevelListItems.AddEnum(New TraceLevel, Nothing)
        Me.Properties.Add("Runtime_TraceLevel", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).ListItems = traceLevelListItems

        Dim traceSwitchListItems As New ListItems(True)
        ' Each switch name serves as both the value and the display text.
        For i As Integer = 0 To TraceSwitches.Length - 1
            traceSwitchListItems.Add(TraceSwitches(i), TraceSwitches(i))
        Next
        With Me.Properties.Add("Runtime_TraceSwitch", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            .ListItems = traceSwitchListItems
            ' Preset to the first entry, so SwitchName has a value even if the user picks nothing.
            .Value = TraceSwitches(0)
        End With

    End Sub

	Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)

		MyBase.OnControlEvent(sender, e)

		' The base handler runs first; only a Click on btnOk sets the OK result here.
		If sender.Name = "btnOk" Then
			If e.Name = "Click" Then
				e.Handled = True
                Me.DialogResult = BW2DialogResult.OK
			End If
		End If

	End Sub

#End Region

End Class
End Namespace
