' Shows a TreeGrid's display options as editable business properties and applies each edit to the
' grid as soon as it is made. The caller sets the grid reference and then calls Init, which copies
' the grid's current values into the properties with change handling switched off.
' OnPropertyChanged then writes each later edit back to the grid. The toolbar's SaveIt entry
' stores the settings through SaveUserDefaults and closes. Closing without saving reloads the
' grid's stored defaults, which undoes the edits.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos

Namespace Controls

	Public Class GridUserSettings
		Inherits BusinessItem

		''' <summary>
		''' Set from outside before Init is called. While it is Nothing, Init, OnClose, OnLayout and
		''' OnPropertyChanged do nothing.
		''' </summary>
		Friend m_TG As TreeGrid
		''' <summary>
		''' True only while Init is loading values, so that OnPropertyChanged does not write those
		''' loaded values back onto the grid.
		''' </summary>
		Private m_IgnoreChanges As Boolean = False
		''' <summary>
		''' Set only after SaveUserDefaults succeeds. OnClose reads it to decide whether to undo the
		''' edits.
		''' </summary>
		Private m_IsSaved As Boolean = False

		Protected Overrides Sub OnCreate()
			With Properties
				.Add("OrganizeShowColumns", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
				.Add("OrganizeGCVisible", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
				.Add("OrganizeTBShowRecordCount", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
				.Add("OrganizeFixColumnsCount", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
				.Add("OrganizeAutosize", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)

				' Each list maps the stored integer value to a caption key. For example,
				' OrganizeShowLines value 3 shows as GridShowLinesBoth.
				Dim Items As New ListItems(True)

				Items.Add(0, "none")
				Items.Add(1, "GridShowLinesHorizontal")
				Items.Add(2, "GridShowLinesVertical")
				Items.Add(3, "GridShowLinesBoth")
				.Add("OrganizeShowLines", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
				.Item("OrganizeShowLines").ListItems = Items

				Items = New ListItems(True)
				Items.Add(0, "GridCollapseStyleAllCollapsed")
				Items.Add(1, "GridCollapseStyleAllExpanded")
				Items.Add(2, "GridCollapseStyleUserSetting")
				.Add("OrganizeCollapseStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
				.Item("OrganizeCollapseStyle").ListItems = Items

				Items = New ListItems(True)
				Items.Add(0, "GridBehaviourStyleStandard")
				Items.Add(1, "GridBehaviourStyleSingleExpanded")
				.Add("OrganizeBehaviourStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
				.Item("OrganizeBehaviourStyle").ListItems = Items

				.Add("OrganizeSaveUserFilters", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
				.Add("OrganizeSaveUserSelected", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)

			End With
		End Sub

		''' <summary>
		''' The base close runs first, and then unsaved edits are undone.
		''' </summary>
		Protected Overrides Sub OnClose(ByRef cancel As Boolean)
			MyBase.OnClose(cancel)

			If Not m_TG Is Nothing Then
				If Not m_IsSaved Then
					' Edits have already changed the grid, so the stored defaults are reloaded and
					' the data refreshed to show them again.
					m_TG.LoadUserDefaults()
					m_TG.RefreshDataLocal()
				End If
			End If
		End Sub

		Friend Sub Init()
			If Not m_TG Is Nothing Then

				Try
					m_IgnoreChanges = True

					With Properties
						.Item("OrganizeShowColumns").Value = m_TG.HeadersVisible
						' The option loads as checked only if the GC row is visible and the grid
						' style is Normal. A visible GC row on any other style loads as False.
						.Item("OrganizeGCVisible").Value = (m_TG.RowGCVisible AndAlso (m_TG.m_Style = TreeGrid.StyleTypes.Normal))
						.Item("OrganizeTBShowRecordCount").Value = m_TG.ShowTBRecordCount
						.Item("OrganizeFixColumnsCount").Value = m_TG.FixColumns
						.Item("OrganizeAutosize").Value = m_TG.AutosizeColumns

						Dim Items As New ListItems(True)

						Items.Add(0, "none")
						Items.Add(1, "GridShowLinesHorizontal")
						Items.Add(2, "GridShowLinesVertical")
						Items.Add(3, "GridShowLinesBoth")
						' The list is attached before Value is set, using the same entries as
						' OnCreate.
						.Item("OrganizeShowLines").ListItems = Items
						.Item("OrganizeShowLines").Value = m_TG.ShowLines

						Items = New ListItems(True)
						Items.Add(0, "GridCollapseStyleAllCollapsed")
						Items.Add(1, "GridCollapseStyleAllExpanded")
						Items.Add(2, "GridCollapseStyleUserSetting")
						.Item("OrganizeCollapseStyle").ListItems = Items
						.Item("OrganizeCollapseStyle").Value = m_TG.CollapseStyle

						Items = New ListItems(True)
						Items.Add(0, "GridBehaviourStyleStandard")
						Items.Add(1, "GridBehaviourStyleSingleExpanded")
						.Item("OrganizeBehaviourStyle").ListItems = Items
						.Item("OrganizeBehaviourStyle").Value = m_TG.BehaviourStyle

						.Item("OrganizeSaveUserFilters").Value = m_TG.IsSaveUserFilters
						.Item("OrganizeSaveUserSelected").Value = m_TG.IsSaveUserSelection

					End With

				Finally
					' Runs in Finally so that an exception while reading the grid still clears the
					' flag. Otherwise every later edit would be ignored.
					m_IgnoreChanges = False
				End Try
			End If
		End Sub


		Protected Overrides Sub OnFillToolBar()
			Call MyBase.OnFillToolBar()

			' These checks stop a second SaveIt menu entry or toolbar button from being added when
			' the toolbar is filled again.
			If Not Me.Menus.KeyExists("SaveIt") Then
				Me.Menus.Add("SaveIt", "SaveAndClose", "GenSaveClose", "")
			End If

			If Not Me.Host.ToolBar.Exists("SaveIt") Then
				Me.Host.ToolBar.Add(Me.Menus("SaveIt"), True, 0)
			End If

			Me.Host.ToolBar.Visible = True


		End Sub

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()

			If Not Me.m_TG Is Nothing AndAlso Me.Host.ControlNames.ContainsKey("InputOrganizeGCVisible") Then
				With Me.Host("InputOrganizeGCVisible")
					' The GC option can only be edited for the Normal style, the same condition
					' Init uses.
					.Enabled = (Me.m_TG.Style = Controls.TreeGrid.StyleTypes.Normal)

				End With
			End If
		End Sub

		Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
			With sender

				Select Case .Key
					Case "SaveIt"
						With Me.Application
							Try
								.Hourglass()

								Me.m_TG.SaveUserDefaults()
								' Set before Close so that OnClose does not undo the settings that
								' were just saved. If SaveUserDefaults throws, the flag stays
								' False, the error is traced and the form stays open.
								Me.m_IsSaved = True
								Me.Close()

							Catch ex As Exception
								.Portal.Trace.BW2Trace(ex, Me)
							Finally
								.EndHourglass()
							End Try
						End With
				End Select

			End With

		End Sub

		Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
			If Not Me.m_TG Is Nothing Then

				If Not m_IgnoreChanges Then


					With sender
						' Names are lowercased with the invariant culture, so every Case label
						' must be lowercase. Names that match no label are ignored.
						Select Case .Name.ToLower(Globalization.CultureInfo.InvariantCulture)

							Case "organizecollapsestyle"
								Me.m_TG.CollapseStyle = .Value

							Case "organizebehaviourstyle"
								Me.m_TG.BehaviourStyle = .Value

							Case "organizeshowlines"
								Me.m_TG.ShowLines = .Value

							Case "organizegcvisible"
								Me.m_TG.RowGCVisible = .Value

							Case "organizesaveuserfilters"
								Me.m_TG.IsSaveUserFilters = .Value

							Case "organizesaveuserselected"
								Me.m_TG.IsSaveUserSelection = .Value

							Case "organizeshowcolumns"
								Me.m_TG.HeadersVisible = .Value

							Case "organizefixcolumnscount"
								' The property is declared as a string; its value is passed to
								' FixColumns unchanged.
								Me.m_TG.FixColumns = .Value

							Case "organizeautosize"
								Me.m_TG.AutosizeColumns = .Value

							Case "organizetbshowrecordcount"
								Me.m_TG.ShowTBRecordCount = .Value
						End Select
					End With

				End If
			End If
		End Sub
End Class
End Namespace
