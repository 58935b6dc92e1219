' Backs the designer's property editor for one form control. It registers the control's editable
' properties and builds a four-page layout (metrics, security, tags, context help) whose input
' controls bind to those properties by name. It also keeps a table of security roles that its grid
' and the currently selected form control both use. Role rows are added, edited and removed
' through wizard dialogs reached from menu items and grid events, and after each change the table
' is handed to the selected control through SetSecurityTable. A related control, set through
' OnSetObject under the key "BW2Control", decides whether the user-settings override button is
' enabled, and a browse section fills a property by letting the user pick an item.
Imports OblaTec.BW2Browser.Controls.Design.EditControlMethods
Imports OblaTec.BW2Browser.Forms

Namespace Controls.Design
    ''' <summary>
    ''' Builds on the business item's Properties, Menus and Host members. The layout-dependent
    ''' methods find their controls through Host by name, so they depend on FillLayout having
    ''' created them.
    ''' </summary>
    Public Class EditControlItem
        Inherits BusinessObjects.BusinessItem

        ''' <summary>
        ''' Role table shown in the TGSecurityRoles grid and passed to the selected form control.
        ''' Its rows carry the Role_Guid, Access and SQLStatement columns that the role wizards
        ''' write. SetSecurityTable replaces the whole table, so the grid has to be rebound when
        ''' that happens.
        ''' </summary>
        Private m_tbSecurityRoles As Tools.Table
        ''' <summary>
        ''' Index of the toolbar cell that AddCell returns in FillContextPage; the role-wizard menu
        ''' item is placed into that cell.
        ''' </summary>
        Private m_tbCellWizard As Integer
        ''' <summary>
        ''' Set True only while InnerBrowseProperty writes a browsed value (and may show its
        ''' balloon), then set back to False in its Finally block. It is Friend, so other code in
        ''' the assembly can check it.
        ''' </summary>
        Friend m_IgnoreHideBalloons As Boolean = False

        ''' <summary>
        ''' Drops the references to the related control and the browse menu so the item no longer
        ''' holds them after disposal.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            m_RelatedControl = Nothing
            m_BrowseMItem = Nothing
        End Sub

        ''' <summary>
        ''' Runs on creation, before any layout. Each name registered here is the name an input
        ''' control in FillLayout binds to through PropertyName, so renaming one means renaming the
        ''' other. The role table is created empty and given its columns by AddSecurityFields, and
        ''' the two role menu items are registered so the grid's new and delete events can click
        ''' them later.
        ''' </summary>
        Private Sub HandleCreatingEvent() Handles MyBase.Creating
            Properties.Add("Name", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, 0, 0)
            Properties.Add("Position.x", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, 0, 0)
            Properties.Add("Position.y", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, 0, 0)
            Properties.Add("Size.Width", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, 0, 0)
            Properties.Add("Size.Height", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, 0, 0)
            Properties.Add("AnchorLeft", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, 0, 0)
            Properties.Add("AnchorTop", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, 0, 0)
            Properties.Add("AnchorRight", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, 0, 0)
            Properties.Add("AnchorBottom", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, 0, 0)
            Properties.Add("AnchorRelativeLeft", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, 0, 0)
            Properties.Add("AnchorRelativeTop", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, 0, 0)
            Properties.Add("AnchorRelativeRight", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, 0, 0)
            Properties.Add("AnchorRelativeBottom", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, 0, 0)
            Properties.Add("DefaultEnabled", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, 0, 0)
            Properties.Add("DefaultVisible", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, 0, 0)
            Properties.Add("TabStop", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, 0, 0)
            Properties.Add("TabIndex", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, 0, 0)
            Properties.Add("AvailablePlattform", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, 0, 0)
            Properties.Add("AvailableWeb", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, 0, 0)
            Properties.Add("HotKey", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, 0, 0)
            Properties.Add("SecurityEnabled", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, 0, 0)
            Properties.Add("ContextHelpKey", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, 0, 0)
            Properties.Add("Tag1", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, 0, 0)
            Properties.Add("Tag2", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, 0, 0)
            Properties.Add("Tag3", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, 0, 0)
            Properties.Add("LayoutHint", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, 0, 0)

            m_tbSecurityRoles = New Tools.Table
            AddSecurityFields(m_tbSecurityRoles)

            ' These keys must match the Case labels in EditControlMenuItemClick and the Menus(...)
            ' lookups in the grid's control-event handler.
            Menus.Add("AddControlRole", "AddRole", "New", "TTTAddControlRole")
            Menus.Add("RemoveControlRole", "RemoveRole", "Delete", "TTTRemoveControlRole")
        End Sub

        ''' <summary>
        ''' Replaces the role table and rebinds the grid to it. The grid is fetched from Host by
        ''' name, so this only has effect once FillLayout has created TGSecurityRoles.
        ''' </summary>
        Friend Sub SetSecurityTable(ByVal tb As Tools.Table)
            m_tbSecurityRoles = tb
            CType(Host("TGSecurityRoles"), TreeGrid).InnerTable = m_tbSecurityRoles
        End Sub


        ''' <summary>
        ''' Dispatches the role menu items by key and acts only on the left mouse button. Each
        ''' branch that changes the table ends by passing it to the form host's selected control,
        ''' which keeps that control's security settings in step with the grid.
        ''' </summary>
        Friend Sub EditControlMenuItemClick(ByVal sender As Tools.MenuItem, ByVal Button As MouseButtons)
            If Button = MouseButtons.Left Then
                Select Case sender.Key
                    Case "AddControlRole"
                        Dim SecurityWizardBO As BusinessObjects.BusinessItem
                        ' The wizard is created from a fixed item GUID. Its Role, Access,
                        ' SQLStatement and Button properties are read back after the modal dialog
                        ' returns.
                        SecurityWizardBO = CreateItem("b08ac43c-ceb8-4aa6-993d-f930fdd48679", False)
                        SecurityWizardBO.ShowDialog()
                        ' Only a Button value of 1 commits the new row. Any other value leaves the
                        ' table unchanged, but the wizard is still closed below.
                        If CInt(SecurityWizardBO.Properties("Button").Value) = 1 Then
                            ' Appends one row and fills it through RowCount - 1, which is the row
                            ' just added. With three existing rows, the new values go to index 3.
                            m_tbSecurityRoles.Rows.Add(1)
                            m_tbSecurityRoles.SetValue(m_tbSecurityRoles.RowCount - 1, "Role_Guid", SecurityWizardBO.Properties("Role").Value)
                            m_tbSecurityRoles.SetValue(m_tbSecurityRoles.RowCount - 1, "Access", SecurityWizardBO.Properties("Access").Value)
                            m_tbSecurityRoles.SetValue(m_tbSecurityRoles.RowCount - 1, "SQLStatement", SecurityWizardBO.Properties("SQLStatement").Value)
                            ' The Host check lets the table change even when the editor has no
                            ' host; in that case only the grid refresh is skipped.
                            If Not Host Is Nothing Then CType(Host("TGSecurityRoles"), TreeGrid).RefreshData()
                            CType(Forms.FormHost.SelectedControl, Forms.Control).SetSecurityTable(m_tbSecurityRoles)
                        End If
                        SecurityWizardBO.Close()
                    Case "RemoveControlRole"
                        ' CurrentRowIndex is outside the range when no row is selected, for
                        ' example -1. That case skips both the delete and the hand-off to the
                        ' selected control.
                        If (m_tbSecurityRoles.CurrentRowIndex >= 0) AndAlso (m_tbSecurityRoles.CurrentRowIndex < m_tbSecurityRoles.RowCount) Then
                            m_tbSecurityRoles.DeleteRow(m_tbSecurityRoles.CurrentRowIndex)
                            If Not Host Is Nothing Then CType(Host("TGSecurityRoles"), TreeGrid).RefreshData()
                            CType(Forms.FormHost.SelectedControl, Forms.Control).SetSecurityTable(m_tbSecurityRoles)
                        End If
                    Case "OpenControlRoleWizard"
                        Dim SecurityWizardBO As BusinessObjects.BusinessItem
                        ' A different wizard, loaded with the whole role table through FillList.
                        ' Unlike the add branch, this method writes no rows itself after the
                        ' dialog closes.
                        SecurityWizardBO = CreateItem("10aec232-7de8-43b2-86ee-ac5aa57280b8", False)
                        CType(SecurityWizardBO, BusinessObjects.EditSecuritySettingWizard).FillList(m_tbSecurityRoles)
                        SecurityWizardBO.ShowDialog()
                        If CInt(SecurityWizardBO.Properties("Button").Value) = 1 Then
                            CType(Host("TGSecurityRoles"), TreeGrid).RefreshData()
                        End If
                        ' The table is passed to the selected control whatever Button value the
                        ' wizard returns.
                        CType(Forms.FormHost.SelectedControl, Forms.Control).SetSecurityTable(m_tbSecurityRoles)
                        SecurityWizardBO.Close()
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Handles clicks on the override button built in FillLayout by asking the related control
        ''' to raise its required user-settings version. The same support check that sets the
        ''' button's Enabled state also guards against a missing related control or one that does
        ''' not support user-setting versions.
        ''' </summary>
        Friend Sub EditControlControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            If (sender.Name = "ButtonOverrideUserSettings") AndAlso (e.Name = "Click") Then
                If (m_RelatedControl IsNot Nothing) AndAlso m_RelatedControl.SupportsUserSettingVersions() Then
                    m_RelatedControl.IncrementRequiredUserSettingsVersion()
                End If
            End If
        End Sub

        Friend Sub EditControlPropertyChanged(ByVal sender As BusinessObjects.BusinessProperty)
        End Sub

        ''' <summary>
        ''' Runs after the host has laid out the item. FillLayout must run before UpdateSecurity,
        ''' because UpdateSecurity looks up the TGSecurityRoles grid that FillLayout creates. Any
        ''' exception is traced instead of propagating, and nothing runs when there is no host.
        ''' </summary>
        Protected Overrides Sub OnLayoutComplete()
            If Not Host Is Nothing Then
                Try
                    Host.ShowStatusBar = False
                    FillLayout()
                    UpdateSecurity()
                Catch ex As Exception
                    Portal.m_Trace.BW2Trace(ex, Me)
                End Try
            End If
        End Sub
        ''' <summary>
        ''' Builds every page of the editor in one container. On the metrics page, each row starts
        ''' below the previous one by the control height plus DistVertical, and the columns start at
        ''' the HorDiv offsets. Tab indices run down each column in turn, so Tab visits Left, Top,
        ''' Width and Height before moving to the anchor column.
        ''' </summary>
        Protected Sub FillLayout()
            Dim L1 As Integer
            Dim C As Forms.Container
            Dim HorDiv(3) As Integer
            Dim HorWidth As Integer
            Dim FirstLen As Integer
            Dim VertOffset As Integer
            Dim Anchor13 As Forms.Anchor
            Dim Anchor123 As Forms.Anchor
            Dim Anchor13S As Forms.Anchor
            Dim BaseHeight As Integer
            Dim IC As InputControl
            Dim B As Button
            Dim CP As CaptionControl

            ' Forces a single-box host so there is one container to fill.
            If Host.Style <> FormHostStyle.SingleBox Then Host.Style = FormHostStyle.SingleBox

            ' Adds a container and then takes it back as FirstContainer, so the rest of the method
            ' works on whichever container comes first.
            Host.Containers.Add(Nothing)

            C = Host.Containers.FirstContainer
            ' Height recalculation is held off while controls are added. It is released at the end
            ' and followed by a single Host.Recalculate.
            C.InhibitSetHeight = True

            ' Full usable width. The Name field and every full-width page control use it, and the
            ' widths in the right-hand column are derived from it.
            L1 = C.GetRectangle.Width

            HorWidth = 150
            ' Column starts for the metrics grid. The first column (at LeftBorder) holds inputs
            ' HorWidth wide, HorDiv(0) the anchor checkboxes BoolWidth wide, HorDiv(1) the
            ' 17-pixel relative checkboxes, HorDiv(2) the enabled, visible and tab inputs, and
            ' HorDiv(3) the hotkey column. For example, with LeftBorder 10, DistHorizontal 5 and
            ' BoolWidth 60: 150+5+10+15 = 180, 180+5+60 = 245, 245+5+17+15 = 282, and 282+5+150+12
            ' = 449.
            HorDiv(0) = HorWidth + DistHorizontal + C.LeftBorder + 15
            HorDiv(1) = HorDiv(0) + DistHorizontal + BoolWidth
            HorDiv(2) = HorDiv(1) + DistHorizontal + 17 + 15
            HorDiv(3) = HorDiv(2) + DistHorizontal + HorWidth + 12

            ' Caption width shared by most labelled inputs. The relative checkboxes use 0 and the
            ' right-hand column uses 50.
            FirstLen = 90

            ' Anchor13 sets the first and third flags and marks left and right as relative, for
            ' controls that stretch with the container. Anchor123 sets only the first flag, for
            ' the fixed-size cells. Anchor13S sets the same two flags as Anchor13 without the
            ' relative marks, for the right-hand column.
            Anchor13 = New Forms.Anchor(True, False, True, False)
            Anchor13.LeftRelative = True
            Anchor13.RightRelative = True
            Anchor123 = New Forms.Anchor(True, False, False, False)
            Anchor13S = New Forms.Anchor(True, False, True, False)

            BaseHeight = Host.Skin.ControlSkin.ControlBaseHeight

            ' Page captions are set in the same order that SetActivePage(1), (2) and (3) later
            ' fill the pages: Security, Tags, ContextHelp. After SetActivePage(0), the first page
            ' is named Metrics.
            C.AddPage()
            C.Page.CaptionKey = "Security"

            C.AddPage()
            C.Page.CaptionKey = "Tags"

            C.AddPage()
            C.Page.CaptionKey = "ContextHelp"

            C.SetActivePage(0)

            C.Page.CaptionKey = "Metrics"

            ' UppOffset is the top margin of each page, and every page restarts its rows from it.
            VertOffset = UppOffset


            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(C.LeftBorder, VertOffset)
                .Size = New Size(L1, BaseHeight)
                .CaptionKey = "Name"
                .PropertyName = "Name"
                .CaptionWidth = FirstLen
                .Anchor = Anchor13
                .TabIndex = 1
                ' OriginalSize records the designed size and is taken after Size is set; each
                ' control below repeats this step.
                .OriginalSize = .Size
            End With
            C.Add(IC)

            ' Row step: the next row starts below this control plus the vertical gap.
            VertOffset += IC.Size.Height
            VertOffset += DistVertical

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(C.LeftBorder, VertOffset)
                .Size = New Size(HorWidth, BaseHeight)
                .CaptionKey = "Left"
                .PropertyName = "Position.x"
                .CaptionWidth = FirstLen
                .Anchor = Anchor123
                .TabIndex = 2
                .OriginalSize = .Size
            End With
            C.Add(IC)

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(HorDiv(0), VertOffset)
                .Size = New Size(BoolWidth, BaseHeight)
                .CaptionKey = "AnchorLeft"
                .PropertyName = "AnchorLeft"
                .CaptionWidth = FirstLen
                .Anchor = Anchor123
                .TabIndex = 6
                .OriginalSize = .Size
            End With
            C.Add(IC)

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(HorDiv(1), VertOffset)
                .Size = New Size(17, BaseHeight)
                .CaptionKey = "AnchorRelativeLeft"
                .PropertyName = "AnchorRelativeLeft"
                .CaptionWidth = 0
                .Anchor = Anchor123
                .TabIndex = 10
                .OriginalSize = .Size
            End With
            C.Add(IC)

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(HorDiv(2), VertOffset)
                .Size = New Size(BoolWidth, BaseHeight)
                .CaptionKey = "Enabled"
                .PropertyName = "DefaultEnabled"
                .CaptionWidth = FirstLen
                .Anchor = Anchor123
                .TabIndex = 14
                .OriginalSize = .Size
            End With
            C.Add(IC)
            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(HorDiv(3), VertOffset)
                ' This width makes the right edge land at LeftBorder + L1, in line with the Name
                ' field. For example, L1 600, LeftBorder 10 and X 449 give a width of 161, ending
                ' at 610.
                .Size = New Size(L1 - .Position.X + C.LeftBorder, BaseHeight)
                .CaptionKey = "HotKey"
                .PropertyName = "HotKey"
                .ContextHelpKey = "HotKeyContextHelp"
                .CaptionWidth = 50
                .Anchor = Anchor13S
                .TabIndex = 18
                .OriginalSize = .Size
            End With
            C.Add(IC)

            VertOffset += IC.Size.Height
            VertOffset += DistVertical

            ' The right-hand column has its own stack (LayoutHint, then the override button)
            ' beside the Top and Width rows. The offset is saved here and restored afterwards, so
            ' the Top row starts at the same height as LayoutHint.
            Dim SavedVertOffset As Integer = VertOffset

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(HorDiv(3), VertOffset)
                .Size = New Size(L1 - .Position.X + C.LeftBorder, BaseHeight)
                .CaptionKey = "LayoutHint"
                .PropertyName = "LayoutHint"
                .ContextHelpKey = "LayoutHintContextHelp"
                .CaptionWidth = 50
                .Anchor = Anchor13S
                .TabIndex = 19
                .OriginalSize = .Size
            End With
            C.Add(IC)

            VertOffset += IC.Size.Height
            VertOffset += DistVertical

            B = CType(Application.Controls.CreateInstance("Button", C), Button)
            With B
                .Position = New Point(HorDiv(3), VertOffset)
                .Size = New Size(L1 - .Position.X + C.LeftBorder, BaseHeight)
                .CaptionKey = "OverrideUserSettings"
                .Name = "ButtonOverrideUserSettings"
                .ContextHelpKey = "OverrideUserSettingsContextHelp"
                .Anchor = Anchor13S
                .TabIndex = 20
                .OriginalSize = .Size
                ' The button starts disabled unless a related control that supports user-setting
                ' versions is already set; OnSetObject updates the button later.
                .Enabled = (m_RelatedControl IsNot Nothing) AndAlso m_RelatedControl.SupportsUserSettingVersions()
            End With
            C.Add(B)

            VertOffset += B.Size.Height
            VertOffset += DistVertical

            ' Discards the offset gained by the right-hand stack, including the increment just
            ' above.
            VertOffset = SavedVertOffset

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(C.LeftBorder, VertOffset)
                .Size = New Size(HorWidth, BaseHeight)
                .CaptionKey = "Top"
                .PropertyName = "Position.y"
                .CaptionWidth = FirstLen
                .Anchor = Anchor123
                .TabIndex = 3
                .OriginalSize = .Size
            End With
            C.Add(IC)

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(HorDiv(0), VertOffset)
                .Size = New Size(BoolWidth, BaseHeight)
                .CaptionKey = "AnchorTop"
                .PropertyName = "AnchorTop"
                .CaptionWidth = FirstLen
                .Anchor = Anchor123
                .TabIndex = 7
                .OriginalSize = .Size
            End With
            C.Add(IC)

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(HorDiv(1), VertOffset)
                .Size = New Size(17, BaseHeight)
                .CaptionKey = "AnchorRelativeTop"
                .PropertyName = "AnchorRelativeTop"
                .CaptionWidth = 0
                .Anchor = Anchor123
                .TabIndex = 11
                .OriginalSize = .Size
            End With
            C.Add(IC)
            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(HorDiv(2), VertOffset)
                .Size = New Size(BoolWidth, BaseHeight)
                .CaptionKey = "Visible"
                .PropertyName = "DefaultVisible"
                .CaptionWidth = FirstLen
                .Anchor = Anchor123
                .TabIndex = 15
                .OriginalSize = .Size
            End With
            C.Add(IC)

            VertOffset += IC.Size.Height
            VertOffset += DistVertical

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(C.LeftBorder, VertOffset)
                .Size = New Size(HorWidth, BaseHeight)
                .CaptionKey = "Width"
                .PropertyName = "Size.Width"
                .CaptionWidth = FirstLen
                .Anchor = Anchor123
                .TabIndex = 4
                .OriginalSize = .Size
            End With
            C.Add(IC)

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(HorDiv(0), VertOffset)
                .Size = New Size(BoolWidth, BaseHeight)
                .CaptionKey = "AnchorRight"
                .PropertyName = "AnchorRight"
                .CaptionWidth = FirstLen
                .Anchor = Anchor123
                .TabIndex = 8
                .OriginalSize = .Size
            End With
            C.Add(IC)

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(HorDiv(1), VertOffset)
                .Size = New Size(17, BaseHeight)
                .CaptionKey = "AnchorRelativeRight"
                .PropertyName = "AnchorRelativeRight"
                .CaptionWidth = 0
                .Anchor = Anchor123
                .TabIndex = 12
                .OriginalSize = .Size
            End With
            C.Add(IC)

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(HorDiv(2), VertOffset)
                .Size = New Size(BoolWidth, BaseHeight)
                .CaptionKey = "TabStop"
                .PropertyName = "TabStop"
                .CaptionWidth = FirstLen
                .Anchor = Anchor123
                .TabIndex = 16
                .OriginalSize = .Size
            End With
            C.Add(IC)

            VertOffset += IC.Size.Height
            VertOffset += DistVertical

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(C.LeftBorder, VertOffset)
                .Size = New Size(HorWidth, BaseHeight)
                .CaptionKey = "Height"
                .PropertyName = "Size.Height"
                .CaptionWidth = FirstLen
                .Anchor = Anchor123
                .TabIndex = 5
                .OriginalSize = .Size
            End With
            C.Add(IC)

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(HorDiv(0), VertOffset)
                .Size = New Size(BoolWidth, BaseHeight)
                .CaptionKey = "AnchorBottom"
                .PropertyName = "AnchorBottom"
                .CaptionWidth = FirstLen
                .Anchor = Anchor123
                .TabIndex = 9
                .OriginalSize = .Size
            End With
            C.Add(IC)

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(HorDiv(1), VertOffset)
                .Size = New Size(17, BaseHeight)
                .CaptionKey = "AnchorRelativeBottom"
                .PropertyName = "AnchorRelativeBottom"
                .CaptionWidth = 0
                .Anchor = Anchor123
                .TabIndex = 13
                .OriginalSize = .Size
            End With
            C.Add(IC)

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(HorDiv(2), VertOffset)
                .Size = New Size(HorWidth, BaseHeight)
                .CaptionKey = "TabIndex"
                .PropertyName = "TabIndex"
                .CaptionWidth = FirstLen
                .Anchor = Anchor123
                .TabIndex = 17
                .OriginalSize = .Size
            End With
            C.Add(IC)

            '____________________________________________________________________________________
            '____________________________________________________________________________________
            ' Security Page
            '____________________________________________________________________________________
            '____________________________________________________________________________________
            C.SetActivePage(1)


            ' The security page is built by FillContextPage, using the full width, the stretching
            ' anchor and the shared caption width.
            FillContextPage(C, L1, Anchor13, FirstLen)

            '____________________________________________________________________________________
            '____________________________________________________________________________________
            ' Tags Page
            '____________________________________________________________________________________
            '____________________________________________________________________________________
            C.SetActivePage(2)

            VertOffset = UppOffset

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(C.LeftBorder, VertOffset)
                .Size = New Size(L1, BaseHeight)
                .CaptionKey = "Tag 1"
                .PropertyName = "Tag1"
                .CaptionWidth = FirstLen
                .Anchor = Anchor13
                .TabIndex = 1
                .OriginalSize = .Size
                ' Here the offset advances inside the With block, before C.Add. The order makes no
                ' difference because the position has already been set.
                VertOffset += .Size.Height
                VertOffset += DistVertical
            End With
            C.Add(IC)

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(C.LeftBorder, VertOffset)
                .Size = New Size(L1, BaseHeight)
                .CaptionKey = "Tag 2"
                .PropertyName = "Tag2"
                .CaptionWidth = FirstLen
                .Anchor = Anchor13
                .TabIndex = 2
                .OriginalSize = .Size
                VertOffset += .Size.Height
                VertOffset += DistVertical
            End With
            C.Add(IC)

            IC = CType(Application.Controls.CreateInstance("InputControl", C), InputControl)
            With IC
                .Position = New Point(C.LeftBorder, VertOffset)
                .Size = New Size(L1, BaseHeight)
                .CaptionKey = "Tag 3"
                .PropertyName = "Tag3"
                .CaptionWidth = FirstLen
                .Anchor = Anchor13
                .TabIndex = 3
                .OriginalSize = .Size
                VertOffset += .Size.Height
                VertOffset += DistVertical
            End With
            C.Add(IC)

            '____________________________________________________________________________________
            '____________________________________________________________________________________
            ' ContextHelp Page
            '____________________________________________________________________________________
            '____________________________________________________________________________________
            C.SetActivePage(3)

            VertOffset = UppOffset

            CP = CType(Application.Controls.CreateInstance("CaptionControl", C), CaptionControl)
            With CP
                .EditPropertyChanged(Nothing, "TextFormat", 1)
                .Position = New Point(C.LeftBorder, VertOffset)
                .Size = New Size(L1, 50)
                .PropertyName = "ContextHelpKey"
                .CaptionWidth = FirstLen
                .DefaultType = "ContextHelp"
                .Anchor = Anchor13
                .TabIndex = 1
                ' The recorded original height comes from the control's preferred size, not from
                ' the nominal 50.
                .OriginalSize = New Size(.Size.Width, .GetPreferredSize.Height)
            End With
            C.Add(CP)
            ' Size is set again after the control joins the container, so its height follows
            ' GetPreferredSize at that point.
            CP.Size = New Size(L1, CP.GetPreferredSize.Height)

            ' Releasing the height lock and returning to the metrics page before Recalculate means
            ' the host measures once, with the first page showing.
            C.InhibitSetHeight = False
            C.SetActivePage(0)

            Host.Recalculate()
        End Sub

        ''' <summary>
        ''' Builds the security page on the active page of c: a SecurityEnabled checkbox and the
        ''' TGSecurityRoles grid bound to m_tbSecurityRoles. The grid starts disabled, and
        ''' UpdateSecurity enables it from SecurityEnabled after layout. The method is Public and
        ''' takes any container, but it still sizes controls from this item's Host skin.
        ''' </summary>
        Public Sub FillContextPage(ByVal c As Forms.Container, ByVal FullWidth As Integer, ByVal a As Forms.Anchor, ByVal CaptionWidth As Integer)
            Dim VertOffset As Integer = UppOffset
            Dim BaseHeight As Integer = Host.Skin.ControlSkin.ControlBaseHeight

            Dim IC As InputControl
            Dim TG As TreeGrid

            IC = CType(Application.Controls.CreateInstance("InputControl", c), InputControl)
            With IC
                .Position = New Point(c.LeftBorder, VertOffset)
                .Size = New Size(BoolWidth, BaseHeight)
                .CaptionKey = "SecurityEnabled"
                .PropertyName = "SecurityEnabled"
                .CaptionWidth = CaptionWidth
                .TabIndex = 2
                .OriginalSize = .Size
                VertOffset += .Size.Height
                VertOffset += DistVertical
            End With
            c.Add(IC)

            TG = CType(Application.Controls.CreateInstance("TreeGrid", c), TreeGrid)
            With TG
                .Position = New Point(c.LeftBorder, VertOffset)
                .Size = New Size(FullWidth, 200)
                .Name = "TGSecurityRoles"
                .Anchor = a
                .TabIndex = 3
                .OriginalSize = .Size
                VertOffset += .Size.Height
                VertOffset += DistVertical
            End With
            c.Add(TG)
            TG.Enabled = False
            ' The grid reads the role table held in m_tbSecurityRoles; SetSecurityTable rebinds it
            ' when that field is replaced.
            TG.InnerTable = m_tbSecurityRoles
            TG.Columns.Add("Role_Guid", "Role_Guid", "Medium", "", False, True, True)
            ' Access values are shown translated, using the Security_Restriction_ prefix.
            TG.Columns.AddWithPrefixTranslation("Access", "Security_Restriction_", "", False, True, True)
            TG.Columns.Add("SQLStatement", "", "Medium", "", False, True, True)
            TG.ToolbarVisible = True
            ' A new toolbar cell receives the role-wizard item.
            m_tbCellWizard = TG.ToolBar.AddCell(True)
            ' The menu item is registered only once. A repeated call reuses the registered item
            ' instead of adding the same key again.
            If Not Menus.KeyExists("OpenControlRoleWizard") Then
                TG.ToolBar.Add(Menus.Add("OpenControlRoleWizard", "RoleWizard", "Wizard", "TTTOpenSecuritySettingWizard"), False, m_tbCellWizard)
            Else
                TG.ToolBar.Add(Menus("OpenControlRoleWizard"), False, m_tbCellWizard)
            End If
        End Sub

        ''' <summary>
        ''' Grid toolbar actions arrive here as control events. New and delete are handled by
        ''' clicking the registered menu items, so they take the same path as those menus, and
        ''' Handled marks the event as dealt with. Open edits the current row in place.
        ''' </summary>
        Private Sub EditControlItem_ControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg) Handles MyBase.ControlEvent
            If sender.Name = "TGSecurityRoles" Then
                If e.Name = "MenuItem.NewItem" Then
                    Menus("AddControlRole").Click()
                    e.Handled = True
                ElseIf e.Name = "MenuItem.DeleteItem" Then
                    Menus("RemoveControlRole").Click()
                    e.Handled = True
                ElseIf e.Name = "MenuItem.OpenItem" Then
                    Dim SecurityWizardBO As BusinessObjects.BusinessItem
                    ' Same wizard as for adding, but prefilled from the current row; Access is
                    ' converted to an integer first.
                    SecurityWizardBO = CreateItem("b08ac43c-ceb8-4aa6-993d-f930fdd48679", False)
                    SecurityWizardBO.Properties("Role").Value = m_tbSecurityRoles.GetValue("Role_Guid")
                    SecurityWizardBO.Properties("Access").Value = CInt(m_tbSecurityRoles.GetValue("Access"))
                    SecurityWizardBO.Properties("SQLStatement").Value = m_tbSecurityRoles.GetValue("SQLStatement")
                    SecurityWizardBO.ShowDialog()
                    If CInt(SecurityWizardBO.Properties("Button").Value) = 1 Then
                        ' Writes go to CurrentRowIndex, the row the values were read from.
                        m_tbSecurityRoles.SetValue(m_tbSecurityRoles.CurrentRowIndex, "Role_Guid", SecurityWizardBO.Properties("Role").Value)
                        m_tbSecurityRoles.SetValue(m_tbSecurityRoles.CurrentRowIndex, "Access", SecurityWizardBO.Properties("Access").Value)
                        m_tbSecurityRoles.SetValue(m_tbSecurityRoles.CurrentRowIndex, "SQLStatement", SecurityWizardBO.Properties("SQLStatement").Value)
                        CType(sender, TreeGrid).RefreshData()
                    End If
                    CType(Forms.FormHost.SelectedControl, Forms.Control).SetSecurityTable(m_tbSecurityRoles)
                    SecurityWizardBO.Close()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Keeps the grid's enabled state in step with the SecurityEnabled checkbox.
        ''' </summary>
        Private Sub EditControlItem_PropertyChanged(ByVal sender As BusinessObjects.BusinessProperty, ByVal OldValue As Object) Handles MyBase.PropertyChanged
            If sender.Name = "SecurityEnabled" Then
                UpdateSecurity()
            End If
        End Sub

        ''' <summary>
        ''' Enables or disables both the grid and its toolbar from SecurityEnabled, then refreshes
        ''' the toolbar so the change shows. Any exception is swallowed, which covers calls made
        ''' before FillLayout has created the grid.
        ''' </summary>
        Private Sub UpdateSecurity()
            Try
                Host("TGSecurityRoles").Enabled = CBool(Properties("SecurityEnabled").Value)
                CType(Host("TGSecurityRoles"), TreeGrid).ToolBar.Enabled = CBool(Properties("SecurityEnabled").Value)
                CType(Host("TGSecurityRoles"), TreeGrid).ToolBar.Refresh()
            Catch
            End Try
        End Sub


#Region "RelatedControl"
        ''' <summary>
        ''' Form control this editor describes; it is set only through OnSetObject.
        ''' </summary>
        Private m_RelatedControl As Forms.Control

        Protected ReadOnly Property RelatedControl() As Forms.Control
            Get
                RelatedControl = m_RelatedControl
            End Get
        End Property

        ''' <summary>
        ''' Hook for derived editors, called after m_RelatedControl and the override button have
        ''' been updated; it does nothing here.
        ''' </summary>
        Protected Overridable Sub OnRelatedControlSet()
            On Error Resume Next
        End Sub

        ''' <summary>
        ''' Only the BW2Control key is handled beyond the base call. An object that is not a form
        ''' control clears the related control instead of leaving the previous one in place.
        ''' </summary>
        Protected Overrides Sub OnSetObject(ByVal key As String, ByVal obj As Object)
            MyBase.OnSetObject(key, obj)

            If key = "BW2Control" Then
                If TypeOf obj Is Forms.Control Then
                    m_RelatedControl = obj
                Else
                    m_RelatedControl = Nothing
                End If
                ' Errors from here on are ignored, so a missing host control (before FillLayout
                ' has built the button) does not stop OnRelatedControlSet from running.
                On Error Resume Next
                If Host IsNot Nothing Then
                    Host("ButtonOverrideUserSettings").Enabled = (m_RelatedControl IsNot Nothing) AndAlso m_RelatedControl.SupportsUserSettingVersions()
                End If
                OnRelatedControlSet()
            End If
        End Sub
#End Region

#Region "Browse Property Details"
        ''' <summary>
        ''' Target property and control for the current browse. Both BrowseProperty overloads set
        ''' them, and InnerBrowseProperty reads them, including when it is reached from a popup
        ''' click after the overload has already returned.
        ''' </summary>
        Dim m_TargetPropertyName As String = ""
        Dim m_TargetControlName As String = ""

        ''' <summary>
        ''' Runs the browse dialog for BrowseGUID and writes the result into m_TargetPropertyName.
        ''' Cancel changes nothing, and ID 0 clears the property. Any other ID is turned into its
        ''' GUID and stored as a lookup expression.
        ''' </summary>
        Private Sub InnerBrowseProperty(ByVal BrowseGUID As String)
            Dim Button As Forms.MessageBoxButton
            Dim ItemID As Long
            Dim ItemGUID As String = ""
            ItemID = CType(Browse(BrowseGUID, 0, "", "", Button), Long)
            If Button <> Forms.MessageBoxButton.Cancel Then
                Try
                    m_IgnoreHideBalloons = True
                    ' Exit Sub still passes through the Finally block, so the flag is set back to
                    ' False.
                    If ItemID = 0 Then
                        Properties(m_TargetPropertyName).Value = Nothing
                        Exit Sub
                    End If

                    Try
                        With m_Portal
                            Dim BOInfoDeleted As Boolean
                            Dim BOCached As Boolean

                            ' BOInfoDeleted is True when the ID has no business-object info.
                            ' BOCached is True when the ID is not in the cache, and also when it
                            ' is cached with an empty GUID.
                            BOInfoDeleted = Not .ConfigurationInfo.BusinessObjectInfos.Exists(ItemID)
                            BOCached = Not .Cache.IsCached(ItemID)

                            If BOCached = False Then
                                If .Cache.GetItemGuid(ItemID) = "" Then
                                    BOCached = True
                                End If
                            End If

                            ' A balloon on the target control is shown only when both flags are
                            ' True.
                            If BOInfoDeleted Then
                                If BOCached Then
                                    Dim NS As String
                                    NS = GetCaptionByKey("BW2IDNotCached")
                                    Host(m_TargetControlName).BalloonBox(NS, GetCaptionByKey("BW2Notification"), "msgbox2", Nothing, Nothing)
                                End If
                            End If
                            ' Any failure in the checks or in the GUID lookup leaves ItemGUID
                            ' empty, and the property is then not written.
                            ItemGUID = CStr(.GetItemGUIDbyID(ItemID))

                        End With
                    Catch
                        ItemGUID = ""
                    End Try
                    If Not ItemGUID = "" Then
                        ' Stores an expression instead of the numeric ID; for example, GUID abc
                        ' becomes [{GetItemIDByGUID(abc)}].
                        Properties(m_TargetPropertyName).Value = "[{GetItemIDByGUID(" & ItemGUID & ")}]"
                    End If
                Finally
                    m_IgnoreHideBalloons = False
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Browses for one business object's property. Appending an empty string turns a Nothing
        ''' name into an empty string, and trimming plus invariant lower-casing means " Customer "
        ''' is looked up as "customer". Nothing happens if the info is missing, the property is
        ''' unknown, or it has no browse GUID.
        ''' </summary>
        Friend Sub BrowseProperty(ByVal BOInfo As Infos.BusinessObjectInfo, ByVal PropertyName As String, ByVal TargetPropertyName As String, ByVal TargetControlName As String)
            If BOInfo Is Nothing Then Exit Sub
            PropertyName = PropertyName & ""
            PropertyName = PropertyName.Trim.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            m_TargetPropertyName = TargetPropertyName
            m_TargetControlName = TargetControlName
            If BOInfo.PropertyInfos.KeyExists(PropertyName) AndAlso Not BOInfo.PropertyInfos(PropertyName).m_BrowseGUID = "" Then
                InnerBrowseProperty(BOInfo.PropertyInfos(PropertyName).m_BrowseGUID)
            End If
        End Sub

        ''' <summary>
        ''' Group version: collects the distinct browse GUIDs of the named property across the
        ''' group's comma-separated members. If there are none, nothing happens; exactly one is
        ''' browsed directly; several produce a popup menu to choose from. For example, members A, B
        ''' and C, where A and C browse X and B browses Y, give X and Y, so a two-entry popup
        ''' appears.
        ''' </summary>
        Friend Sub BrowseProperty(ByVal GroupInfo As Infos.BusinessObjectGroupInfo, ByVal PropertyName As String, ByVal TranslateFormat As String, ByVal ButtonName As String, ByVal TargetPropertyName As String, ByVal TargetControlName As String)
            If GroupInfo Is Nothing Then Exit Sub
            PropertyName = PropertyName & ""
            PropertyName = PropertyName.Trim.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            m_TargetPropertyName = TargetPropertyName
            m_TargetControlName = TargetControlName
            TranslateFormat = TranslateFormat & ""
            Dim BOGuids() As String
            BOGuids = Split(GroupInfo.MembersGUID, ",")
            ' Hashtable keyed and valued by the browse GUID, used only to drop duplicates.
            Dim ht As New Hashtable

            For I As Integer = 0 To BOGuids.GetUpperBound(0)
                Dim BOInfo As Infos.BusinessObjectInfo
                BOInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(BOGuids(I))
                If BOInfo.PropertyInfos.KeyExists(PropertyName) Then
                    Dim BrowseGUID As String
                    BrowseGUID = BOInfo.PropertyInfos(PropertyName).m_BrowseGUID
                    If Not BrowseGUID = "" Then
                        If Not ht.ContainsKey(BrowseGUID) Then
                            ht.Add(BrowseGUID, BrowseGUID)
                        End If
                    End If
                End If
            Next I
            Dim enm As Collections.IEnumerator = ht.Keys.GetEnumerator
            If ht.Count = 1 Then
                enm.MoveNext()
                InnerBrowseProperty(CStr(ht(enm.Current)))
            ElseIf ht.Count > 1 Then
                ' The popup is rebuilt on every call. m_BrowseMItem is created once and cleared
                ' each time, so its sub-items raise their clicks through the same handler.
                Dim MB As New Tools.MenuBar
                If m_BrowseMItem Is Nothing Then
                    m_BrowseMItem = Menus.Add("BrowseMenu")
                End If
                m_BrowseMItem.Clear()
                While enm.MoveNext
                    Dim Key As String
                    Key = CStr(ht(enm.Current))

                    Dim BOInfo As Infos.BusinessObjectInfo = Nothing
                    Dim BOGInfo As Infos.BusinessObjectGroupInfo = Nothing
                    ' A key that is a group gets its caption from the cache text of the group's
                    ' item ID, formatted with TranslateFormat. A business object gets its caption
                    ' and, if set, its picture. Keys found in neither are left out of the popup.
                    If m_Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(Key) Then
                        BOGInfo = m_Portal.ConfigurationInfo.BusinessObjectGroupInfos(Key)
                    ElseIf m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(Key) Then
                        BOInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(Key)
                    End If

                    If Not BOInfo Is Nothing Then
                        If BOInfo.PictureKey.Trim = "" Then
                            If Not m_BrowseMItem.KeyExists(Key) Then
                                m_BrowseMItem.Add(Key, BOInfo.CurrentCaption, "", "")
                            End If
                        Else
                            If Not m_BrowseMItem.KeyExists(Key) Then
                                m_BrowseMItem.Add(Key, BOInfo.CurrentCaption, BOInfo.PictureKey, "")
                            End If
                        End If
                        MB.Add(m_BrowseMItem(Key))
                    ElseIf Not BOGInfo Is Nothing Then
                        Dim I As Long = m_Portal.GetItemIDbyGUID(Key)
                        Dim NS As String = m_Portal.Cache.GetItemText(I, TranslateFormat)
                        If Not m_BrowseMItem.KeyExists(Key) Then
                            m_BrowseMItem.Add(Key, NS)
                        End If
                        MB.Add(m_BrowseMItem(Key))
                    End If
                End While
                ' The popup opens at the bottom-left corner of the ButtonName control. If that
                ' lookup or the screen conversion fails, it opens at the default position.
                If MB.Count > 0 Then
                    Try
                        With Host(ButtonName)
                            MB.ShowPopUp(.Container.Box.PointToScreen(New Point(.Rect.X, .Rect.Bottom)))
                        End With
                    Catch ex As System.Exception
                        MB.ShowPopUp()
                    End Try
                End If
            End If
        End Sub
        ''' <summary>
        ''' Parent of the browse popup items; WithEvents lets the handler below receive their
        ''' clicks.
        ''' </summary>
        Private WithEvents m_BrowseMItem As Tools.MenuItem
        ''' <summary>
        ''' Clicking a popup entry browses with that entry's key as the browse GUID, using the
        ''' target names stored before the popup opened. Keys that are no longer known as object or
        ''' group infos are ignored.
        ''' </summary>
        Private Sub m_BrowseMItem_OnClick(ByVal sender As Tools.MenuItem, ByVal Button As MouseButtons) Handles m_BrowseMItem.OnClick
            With m_Portal
                If .ConfigurationInfo.BusinessObjectInfos.Exists(sender.Key) OrElse .ConfigurationInfo.BusinessObjectGroupInfos.Exists(sender.Key) Then
                    InnerBrowseProperty(sender.Key)
                End If
            End With
        End Sub
#End Region

    End Class
End Namespace
