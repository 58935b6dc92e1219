' Edits a single default value taken from the current row of a supplied Table, with an optional
' Null flag, and writes it back only when the user closes through SaveAndClose. OnLayout builds a
' chooser table of placeholder tokens and binds it to the TGOptions tree grid. Double-clicking a
' token wraps it in "[{...}]" and pastes it into the RTFValue editor through the clipboard. The
' Table must be assigned before layout or close, because those steps read its columns.
' ParentObjectGUID, ParentPrefix and ParentGroup must be set before OnLayout for the parent rows
' to appear.
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools


Namespace BusinessObjects

  Public Class EditDefaultValueItem
    Inherits BusinessItem

    ''' <summary>
    ''' Source table; the edited values are written back to its CurrentRowIndex row in OnClose.
    ''' </summary>
    Private m_tb As Table
    ''' <summary>
    ''' Stays Nothing when the GUID lookup fails, which drops the parent rows from the chooser.
    ''' </summary>
    Private m_ParentObjectInfo As BusinessObjectInfo
    Private m_ParentPrefix As String = "Parent."
    Private m_ParentGroup As String = "Parent"

    Protected Overrides Sub OnCreate()
      ' Set to 1 only by SaveAndClose; OnClose checks it to decide whether to write anything back.
      Properties.Add("Button", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
      Properties.Add("Name", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Properties.Add("Value", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Properties.Add("Null", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
    End Sub
    Public Property Table As Table
      Get
        Return m_tb
      End Get
      Set(value As Table)
        m_tb = value
        ' Copies Name, Value and, when the table has that column, Null into the editable
        ' properties.
        Properties("Name").Value = m_tb.GetValue("Name")
        Properties("Value").Value = m_tb.GetValue("Value")
        If m_tb.Columns("Null") Then
          Properties("Null").Value = m_tb.GetValue("Null")
        End If
      End Set
    End Property
    Public Property ParentObjectGUID As String
      Get
        Return m_ParentObjectInfo.GUID
      End Get
      Set(value As String)
        Try
          ' Any exception during the lookup, such as an unknown GUID, is swallowed and leaves no
          ' parent info.
          m_ParentObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(value)
        Catch
          m_ParentObjectInfo = Nothing
        End Try
      End Set
    End Property
    Public Property ParentPrefix As String
      Get
        Return m_ParentPrefix
      End Get
      Set(value As String)
        m_ParentPrefix = value
      End Set
    End Property
    Public Property ParentGroup As String
      Get
        Return m_ParentGroup
      End Get
      Set(value As String)
        m_ParentGroup = value
      End Set
    End Property

    Protected Overrides Sub OnFillToolBar()
      MyBase.OnFillToolBar()
      Host.ToolBar.Add("SaveAndClose", "SaveAndClose", "GenSaveClose", "TTTSaveAndClose")
    End Sub
    Protected Overrides Sub OnLayout()
      BuildChooser()
      With CType(Host("TGOptions"), TreeGrid)
        .InnerTable = m_tbChooser
        .RefreshData()
      End With
      ' The Null checkbox is shown only when the source table has a Null column, matching the
      ' guarded reads and writes.
      Host("InputControlNull").Visible = m_tb.Columns("Null")
      ' Failures from this point on are ignored, so layout continues if RTFValue lacks
      ' ContainsSQL.
      On Error Resume Next
      Host("RTFValue").ContainsSQL = True
    End Sub
    Private m_tbChooser As New Table
    ''' <summary>
    ''' Rebuilds the chooser in order: 5 fixed Current rows, one row per user property, 4 Browse
    ''' rows, the parent rows, then one Statement row. With 3 user properties and a parent with 2
    ''' properties, this gives 5+3+4+(2+2)+1 = 17 rows.
    ''' </summary>
    Private Sub BuildChooser()
      Dim iStart, iEnd, iIndex As Integer

      m_tbChooser = New Table
      m_tbChooser.Columns.Add("Group")
      m_tbChooser.Columns.Add("Option")
      m_tbChooser.Columns.Add("WriteValue")

      m_tbChooser.Rows.Add(5)
      For iIndex = 0 To 4
        m_tbChooser.SetValue(iIndex, "Group", "Current...")
      Next iIndex

      m_tbChooser.SetValue(0, "Option", "CurrentLanguage")

      m_tbChooser.SetValue(1, "Option", "CurrentUser.IsInRole()")
      ' WriteValue overrides Option as the pasted text; rows without it paste their Option.
      m_tbChooser.SetValue(1, "WriteValue", "CurrentUser.IsInRole(RoleGuid)")

      m_tbChooser.SetValue(2, "Option", "CurrentUserID")

      m_tbChooser.SetValue(3, "Option", "CurrentUserGUID")

      m_tbChooser.SetValue(4, "Option", "CurrentUserName")

      ' Length and the 0-to-upper-bound loop give one row per user property, filled from row 5 on.
      m_tbChooser.Rows.Add(Portal.User.m_UserProperties.Length)
      iStart = 5
      iEnd = Portal.User.m_UserProperties.GetUpperBound(0)
      For iIndex = 0 To iEnd
        m_tbChooser.SetValue(iStart, "Option", "CurrentUser." & Portal.User.m_UserProperties(iIndex).Name)
        m_tbChooser.SetValue(iStart, "Group", "Current...")
        iStart = iStart + 1
      Next iIndex

      ' The Browse rows start directly after the last user-property row.
      iStart = m_tbChooser.RowCount
      m_tbChooser.Rows.Add(4)
      For iIndex = iStart To iStart + 3
        m_tbChooser.SetValue(iIndex, "Group", "Browse...")
      Next iIndex
      m_tbChooser.SetValue(iStart, "Option", "Browse")
      m_tbChooser.SetValue(iStart + 1, "Option", "BrowseUnique")
      m_tbChooser.SetValue(iStart + 2, "Option", "BrowseMultiple")
      m_tbChooser.SetValue(iStart + 3, "Option", "BrowseMultipleUnique")

      If m_ParentObjectInfo IsNot Nothing Then
        Dim astrPropertyGuids() As String = m_ParentObjectInfo.GetPropertyNames

        iStart = m_tbChooser.RowCount
        ' Two extra rows hold Item_ID and Item_GUID ahead of the property names.
        m_tbChooser.Rows.Add(astrPropertyGuids.Length + 2)
        m_tbChooser.SetValue(iStart, "Group", m_ParentGroup)
        m_tbChooser.SetValue(iStart, "Option", m_ParentPrefix & "Item_ID")
        iStart = iStart + 1
        m_tbChooser.SetValue(iStart, "Group", m_ParentGroup)
        m_tbChooser.SetValue(iStart, "Option", m_ParentPrefix & "Item_GUID")
        iStart = iStart + 1

        Dim iTo = astrPropertyGuids.GetUpperBound(0)
        For iIndex = 0 To iTo
          m_tbChooser.SetValue(iStart, "Group", m_ParentGroup)
          m_tbChooser.SetValue(iStart, "Option", m_ParentPrefix & astrPropertyGuids(iIndex))
          iStart = iStart + 1
        Next iIndex
      End If

      ' The Statement row is always last and is addressed as RowCount - 1.
      m_tbChooser.Rows.Add(1)
      m_tbChooser.SetValue(m_tbChooser.RowCount - 1, "Group", "Statement")
      m_tbChooser.SetValue(m_tbChooser.RowCount - 1, "Option", "SELECT * FROM")

    End Sub
    Protected Friend Overrides Sub OnMenuItemClickInternal(sender As Tools.MenuItem, Button As Windows.Forms.MouseButtons)
      Select Case sender.Key
        Case "SaveAndClose"
          Properties("Button").Value = 1
          Close()
      End Select
    End Sub
    ''' <summary>
    ''' Writes back only after SaveAndClose; closing any other way leaves the source row unchanged.
    ''' </summary>
    Protected Overrides Sub OnClose(ByRef cancel As Boolean)
      If CInt(Properties("Button").Value) = 1 Then
        ' set properties
        m_tb.SetValue(m_tb.CurrentRowIndex, "Value", Properties("Value").Value)
        If m_tb.Columns("Null") Then
          m_tb.SetValue(m_tb.CurrentRowIndex, "Null", Properties("Null").Value)
        End If
      End If
    End Sub
    Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
      If sender.Name = "TGOptions" AndAlso TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.DoubleClickRow Then
        ' Reads the chooser row bound to the grid. A Nothing value compares equal to "" in VB, so
        ' the fallback to Option covers both. For example, CurrentLanguage becomes
        ' "[{CurrentLanguage}]", and the IsInRole row becomes
        ' "[{CurrentUser.IsInRole(RoleGuid)}]".
        Dim strItem As String = m_tbChooser.GetValue("WriteValue")
        If strItem = "" Then
          strItem = m_tbChooser.GetValue("Option")
        End If

        If strItem = "SELECT * FROM" Then
          ' Clears a plain value so the statement does not mix with it. The trailing space gives
          ' "[{SELECT * FROM }]", ready for a table name.
          If Not CStr(Properties("Value").Value).StartsWith("[{select ", StringComparison.InvariantCultureIgnoreCase) AndAlso Not CStr(Properties("Value").Value).StartsWith("select ", StringComparison.InvariantCultureIgnoreCase) Then
            Properties("Value").Value = ""
          End If
          strItem = strItem & " "
        End If

        strItem = "[{" & strItem & "}]"

        ' The token reaches the editor as a Ctrl+V paste into the focused RTFValue, which replaces
        ' the user's clipboard content.
        Dim doitem As New Windows.Forms.DataObject
        doitem.SetData(Windows.Forms.DataFormats.Text, strItem)
        Windows.Forms.Clipboard.SetDataObject(doitem)

        Host("RTFValue").SetFocus()
        Windows.Forms.SendKeys.Send("^v")
      End If
    End Sub
    Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
      If sender.Name = "Null" Then
        ' A checked Null makes Value read-only.
        Properties("Value").ReadOnly = CBool(sender.Value)
      End If
    End Sub
    Public Overrides Sub OnCollectIntelliSenseItems(ispc As IntelliSensePropertyCollector)
      ' Inside an edit grid on a non-overview object, the container item's suggestions are offered
      ' under "Parent.". The Finally block resets the prefix even if collection throws, before the
      ' Special group with the selected-item tokens is added.
      If TypeOf Parent Is Design.EditGridItem Then
        With CType(Parent, Controls.Design.EditGridItem).m_TG
          If .Container.BusinessItem.BusinessObject.Type <> BusinessObject.ObjectType.Overview Then
            Try
              ispc.Prefix = "Parent."
              .Container.BusinessItem.OnCollectIntelliSenseItems(ispc)
            Finally
              ispc.Prefix = ""
            End Try

            ispc.AddGroup("Special", "Special", "")
            ispc.Add("SelectedItemID", "SelectedItemID", "[{EventControl.SelectedItemID}]", "Special")
            ispc.Add("SelectedItemIDs", "SelectedItemIDs", "[{EventControl.SelectedItemIDs}]", "Special")
          End If
        End With
      Else
        MyBase.OnCollectIntelliSenseItems(ispc)
      End If
    End Sub
  End Class

End Namespace
