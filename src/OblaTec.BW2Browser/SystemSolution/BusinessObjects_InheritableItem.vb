' Business-object behaviour for inheritance records, item browse dialogs, item rules and default
' values. InheritableItem keeps the read-only state of its inheritance flags consistent, both when
' created and as they change, and toggles the hide flag of a derived record. The two browse items
' copy a column of the selected TGItems row into their Value property, and a double-click also
' sets Button. ItemRuleBO shows its stored integer flags and colours as typed Runtime_ properties
' and writes edits back. ItemRuleBO and DefaultValue both clear the chosen item whenever the
' chosen business object changes.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports System.Drawing
Imports System.Globalization

Namespace SystemSolution
  Public Class InheritableItem

    Inherits BusinessItem


    Protected Overridable Sub OnInherit(dbs As DBScript)
    End Sub

    ''' <summary>
    ''' Re-points inheritance rows. Every row that inherits from BaseItemID, and whose solution is
    ''' itself a row inheriting from SolutionID, is changed to inherit from ItemID. Each update is
    ''' only queued into dbs, with a lock before it, a write mutation after it and then an unlock.
    ''' The IDs pass through CLng(Val()), so non-numeric text becomes 0 before it is put into the
    ''' SQL.
    ''' </summary>
    Private Sub UpdateInheritance(ItemID As String, BaseItemID As String, SolutionID As String, dbs As DBScript)

      Dim t As Table = GetTable("SELECT Inheritance_ID, Inheritance_BOID FROM tbw2Inheritance WHERE Inheritance_InheritFrom_Inheritance_ID=" & CLng(Val(BaseItemID)) & " AND Inheritance_Solution_ID IN (SELECT Inheritance_ID FROM tbw2Inheritance WHERE Inheritance_InheritFrom_Inheritance_ID=" & CLng(Val(SolutionID)) & ")")
      For i = 0 To t.RowCount - 1
        ' Column 0 is the row's Inheritance_ID and column 1 its Inheritance_BOID, in the order the
        ' SELECT above lists them.
        dbs.AddLockItem(CLng(t.GetValue(i, 0)), CLng(t.GetValue(i, 1)))
        dbs.AddSQL("UPDATE tbw2Inheritance SET Inheritance_InheritFrom_Inheritance_ID=" & CLng(Val(ItemID)) & " WHERE Inheritance_ID=" & CStr(t.GetValue(i, 0)))
        dbs.AddWriteMutation(CStr(t.GetValue(i, 0)), CLng(t.GetValue(i, 1)))
        dbs.AddUnlockItem(CLng(t.GetValue(i, 0)), CLng(t.GetValue(i, 1)))
      Next
    End Sub

    <CallableAction(CallableActionMode.None)> _
    Public Sub Action_InheritItem()

    End Sub

    ''' <summary>
    ''' Toggles Inheritance_Hides, but only when this record belongs to the parent's solution
    ''' (Inheritance_Solution_ID equals Parent.ID); otherwise the call does nothing. A record whose
    ''' InheritFrom ID is 0 is not derived, so the action is cancelled with BW2CancelledException.
    ''' </summary>
    <CallableAction(CallableActionMode.None)> _
    Public Sub Action_HideInheritedItem()
      If CLng(Properties("Inheritance_Solution_ID").Value) = Parent.ID Then
        If CLng(Properties("Inheritance_InheritFrom_Inheritance_ID").Value) <> 0 Then
          If CBool(Properties("Inheritance_Hides").Value) Then
            Properties("Inheritance_Hides").Value = False
          Else
            Properties("Inheritance_Hides").Value = True
          End If
        Else
          Throw New BW2CancelledException("Not derived!", Nothing)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Keeps the flags' editability consistent. b holds the new value only for Boolean properties
    ''' and stays False otherwise, which is why the ID case reads sender.Value through CLng instead.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
      Dim b As Boolean

      If TypeOf sender.Value Is Boolean Then b = CBool(sender.Value)
      Select Case sender.Name.ToLower(CultureInfo.InvariantCulture)
        Case "inheritance_inheritable"
          ' Inheritable off makes Overridable read-only, with OverrideReadOnly(False) applied
          ' first; Inheritable on makes Overridable editable again.
          If Not b Then Properties("Inheritance_Overridable").OverrideReadOnly(False)
          Properties("Inheritance_Overridable").ReadOnly = Not b
        ' Overridable and NotOverridable act on each other: the other property's OverrideReadOnly
        ' receives the inverse of the new value. For example, setting Overridable to True calls
        ' NotOverridable's OverrideReadOnly(False).
        Case "inheritance_overridable"
          Properties("Inheritance_NotOverridable").OverrideReadOnly(Not b)
        Case "inheritance_notoverridable"
          Properties("Inheritance_Overridable").OverrideReadOnly(Not b)
        ' Hides True makes Inheritable read-only, and Hides False makes it editable.
        Case "inheritance_hides"
          If b Then Properties("Inheritance_Inheritable").OverrideReadOnly(False)
          Properties("Inheritance_Inheritable").ReadOnly = b
        ' An InheritFrom ID of 0 locks Hides and Overrides, and any other ID unlocks both.
        ' OnCreate applies the same rule to the initial value.
        Case "inheritance_inheritfrom_inheritance_id"
          If CLng(sender.Value) = 0 Then 'we are not inheriting
            Properties("Inheritance_Hides").ReadOnly = True
            Properties("Inheritance_Hides").OverrideReadOnly(False)
            Properties("Inheritance_Overrides").ReadOnly = True
            Properties("Inheritance_Overrides").OverrideReadOnly(False)
          Else
            Properties("Inheritance_Hides").ReadOnly = False 'remove read only (is set in OverridableBusinessItem.OnPropertyChanged()
            Properties("Inheritance_Overrides").ReadOnly = False 'remove read only (is set in OverridableBusinessItem.OnPropertyChanged()
          End If
      End Select


    End Sub


    ''' <summary>
    ''' Same rule as the inheritance_inheritfrom_inheritance_id case of OnPropertyChanged, applied
    ''' to the value the item is created with.
    ''' </summary>
    Protected Overrides Sub OnCreate()
      If CLng(Properties("Inheritance_InheritFrom_Inheritance_ID").Value) = 0 Then
        Properties("Inheritance_Hides").ReadOnly = True
        Properties("Inheritance_Hides").OverrideReadOnly(False)
        Properties("Inheritance_Overrides").ReadOnly = True
        Properties("Inheritance_Overrides").OverrideReadOnly(False)
      Else
        Properties("Inheritance_Hides").ReadOnly = False 'remove read only (is set in OverridableBusinessItem.OnPropertyChanged()
        Properties("Inheritance_Overrides").ReadOnly = False 'remove read only (is set in OverridableBusinessItem.OnPropertyChanged()
      End If
    End Sub

  End Class

  ''' <summary>
  ''' The result is the Item_Guid of the current TGItems row. SelectRow only updates Value, while a
  ''' double-click also sets Button to 1. Events from other controls go to the base class.
  ''' </summary>
  Public Class ItemBrowseForGuid
    Inherits CustomBrowseItem

    Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)

      Dim Ctrl As BW2Browser.Controls.ICtrlTreeGrid
      Dim t As Table

      Select Case sender.Name
        Case "TGItems"
          Ctrl = CType(Host("TGItems"), BW2Browser.Controls.ICtrlTreeGrid)
          t = Ctrl.InnerTable
          If e.Name = "SelectRow" Then
            Properties("Value").Value = t.GetValue(t.CurrentRowIndex, "Item_Guid")
          ElseIf TypeOf e Is Controls.TreeGrid.DoubleClickRow Then
            Properties("Value").Value = t.GetValue(t.CurrentRowIndex, "Item_Guid")
            Properties("Button").Value = 1
          End If
        Case Else
          MyBase.OnControlEvent(sender, e)
      End Select

    End Sub
  End Class

  ''' <summary>
  ''' Works like ItemBrowseForGuid but returns the row's Item_ID column.
  ''' </summary>
  Public Class ItemBrowseForID
    Inherits CustomBrowseItem

    Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)

      Dim Ctrl As BW2Browser.Controls.ICtrlTreeGrid
      Dim t As Table

      Select Case sender.Name
        Case "TGItems"
          Ctrl = CType(Host("TGItems"), BW2Browser.Controls.ICtrlTreeGrid)
          t = Ctrl.InnerTable
          If e.Name = "SelectRow" Then
            Properties("Value").Value = t.GetValue(t.CurrentRowIndex, "Item_ID")
          ElseIf TypeOf e Is Controls.TreeGrid.DoubleClickRow Then
            Properties("Value").Value = t.GetValue(t.CurrentRowIndex, "Item_ID")
            Properties("Button").Value = 1
          End If
        Case Else
          MyBase.OnControlEvent(sender, e)
      End Select
    End Sub
  End Class

  ''' <summary>
  ''' Item rule whose ItemRule_ columns store booleans as Utility.Triboolean integers and colours as
  ''' ARGB integers. These columns are edited through typed Runtime_ mirrors.
  ''' </summary>
  Public Class ItemRuleBO
    Inherits OverridableBusinessItem

    Protected Overrides Sub OnCreate()
      ' The Runtime_ names must match the ItemRule_ names after the prefix, because
      ' OnPropertyChanged finds the write-back target by replacing "Runtime" with "ItemRule".
      Properties.Add("Runtime_Bold", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("Runtime_Italic", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("Runtime_Underline", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("Runtime_Strikethrough", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("Runtime_BackColor", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("Runtime_FontColor", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("Runtime_BorderColor", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

      SyncBool("Runtime_Bold", "ItemRule_Bold")
      SyncBool("Runtime_Italic", "ItemRule_Italic")
      SyncBool("Runtime_Underline", "ItemRule_Underline")
      SyncBool("Runtime_Strikethrough", "ItemRule_Strikethrough")
      SyncColor("Runtime_BackColor", "ItemRule_BackColor")
      SyncColor("Runtime_FontColor", "ItemRule_FontColor")
      SyncColor("Runtime_BorderColor", "ItemRule_BorderColor")

      ' Points the Item_ID browse at the stored business object GUID.
      Properties("ItemRule_Item_ID").BrowseGUID = CStr(Properties("ItemRule_BusinessObject_Guid").Value)
    End Sub

    ''' <summary>
    ''' A stored 0 or Nothing means no colour and becomes Nothing. Any other integer is read as
    ''' ARGB, e.g. -16777216 gives opaque black. A colour whose ARGB is 0 therefore reads back as
    ''' Nothing.
    ''' </summary>
    Private Sub SyncColor(dest As String, source As String)
      Dim pSource As BusinessProperty = Properties(source)
      If pSource.Value Is Nothing OrElse CInt(pSource.Value) = 0 Then
        Properties(dest).Value = Nothing
      Else
        Properties(dest).Value = Color.FromArgb(CInt(pSource.Value))
      End If
      pSource = Nothing
    End Sub

    ''' <summary>
    ''' Triboolean.Null or Nothing becomes Nothing, and every value other than Triboolean.False
    ''' counts as True.
    ''' </summary>
    Private Sub SyncBool(dest As String, source As String)
      Dim pSource As BusinessProperty = Properties(source)
      If pSource.Value Is Nothing OrElse CInt(pSource.Value) = Utility.Triboolean.Null Then
        Properties(dest).Value = Nothing
      ElseIf CInt(pSource.Value) <> Utility.Triboolean.False Then
        Properties(dest).Value = True
      Else
        Properties(dest).Value = False
      End If
      pSource = Nothing
    End Sub

    ''' <summary>
    ''' Reverse of SyncBool and SyncColor. Boolean Nothing, True and False become the integer
    ''' Triboolean values. A Color becomes its ARGB integer, and Nothing becomes Color.Empty.ToArgb
    ''' (0), which SyncColor reads back as Nothing. Other types are copied unchanged.
    ''' </summary>
    Private Sub SyncFrom(dest As String, source As String)
      Dim pSource As BusinessProperty = Properties(source)
      Select Case pSource.DataType
        Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
          If pSource.Value Is Nothing Then
            Properties(dest).Value = CInt(Utility.Triboolean.Null)
          ElseIf CBool(pSource.Value) Then
            Properties(dest).Value = CInt(Utility.Triboolean.True)
          Else
            Properties(dest).Value = CInt(Utility.Triboolean.False)
          End If
        Case BusinessProperty.BusinessPropertyDataTypeEnum.tColor
          If pSource.Value Is Nothing Then
            Properties(dest).Value = Color.Empty.ToArgb
          Else
            Properties(dest).Value = CType(pSource.Value, Color).ToArgb
          End If
        Case Else
          Properties(dest).Value = pSource.Value
      End Select
      pSource = Nothing
    End Sub

    ''' <summary>
    ''' A new business object makes the chosen item meaningless, so Item_ID is cleared and its
    ''' browse retargeted. Any Runtime_X edit is written back to ItemRule_X, e.g. Runtime_BackColor
    ''' to ItemRule_BackColor.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
      Select Case sender.Name
        Case "ItemRule_BusinessObject_Guid"
          Dim prop As BusinessProperty = Properties("ItemRule_Item_ID")
          prop.Value = ""
          prop.BrowseGUID = CStr(sender.Value)
      End Select
      If sender.Name.StartsWith("Runtime_") Then SyncFrom(Replace(sender.Name, "Runtime", "ItemRule"), sender.Name)
    End Sub

    ''' <summary>
    ''' An expression and an explicit item or business object are alternatives. A non-empty
    ''' expression disables the item inputs and drops their required flags. The expression input is
    ''' enabled only while Item_ID is 0 and the GUID is empty.
    ''' </summary>
    Protected Overrides Sub OnSyncUIState(reason As BusinessProperty)
      MyBase.OnSyncUIState(reason)
      Dim Expr As String = CStr(Properties("ItemRule_Expression").Value)
      Host("ItemIDInput").Enabled = (Expr = "")
      Host("ItemBOInput").Enabled = (Expr = "")
      Properties("ItemRule_Item_ID").RequiresValue = (Expr = "")
      Properties("ItemRule_BusinessObject_Guid").RequiresValue = (Expr = "")
      Host("ExpressionInput").Enabled = (CLng(Properties("ItemRule_Item_ID").Value) = 0 AndAlso CStr(Properties("ItemRule_BusinessObject_Guid").Value) = "")
    End Sub
  End Class

  Public Class DefaultValue
    Inherits BusinessItem

    ''' <summary>
    ''' Guarantees a non-null GUID and makes the item required. Only a stored record (ID not 0) gets
    ''' its item browse pointed at the stored business object; a new record starts with an empty
    ''' browse GUID.
    ''' </summary>
    Protected Overrides Sub OnCreate()
      Dim Prop1 As BusinessProperty = Properties("DefaultValue_BusinessObject_Guid")
      If Prop1.Value Is Nothing Then
        Prop1.Value = ""
      End If
      Prop1 = Nothing

      Dim Prop2 As BusinessProperty = Properties("DefaultValue_Item_ID")
      Prop2.RequiresValue = True

      If ID <> 0 Then
        Prop2.BrowseGUID = CStr(Properties("DefaultValue_BusinessObject_Guid").Value)
      Else
        Prop2.BrowseGUID = ""
      End If
      Prop2 = Nothing
    End Sub

    ''' <summary>
    ''' Same reset as in ItemRuleBO: a new business object clears DefaultValue_Item_ID and retargets
    ''' its browse.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
      Select Case sender.Name
        Case "DefaultValue_BusinessObject_Guid"
          Dim prop As BusinessProperty = Properties("DefaultValue_Item_ID")
          prop.Value = ""
          prop.BrowseGUID = CStr(sender.Value)
      End Select
    End Sub

  End Class

End Namespace
