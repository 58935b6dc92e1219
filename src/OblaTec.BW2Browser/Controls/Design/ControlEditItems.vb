' Defines design-time edit items that each describe the settings of one kind of host or control as
' named, typed entries in the inherited Properties collection. Each class does its work in an
' OnCreate override, which adds entries by name. For settings limited to a fixed set of choices,
' it builds a Tools.ListItems set of value/text pairs and attaches it to an entry that has already
' been added, looked up by that name. EditDashBoardHostItem builds on EditFormhostItem by running
' its OnCreate first and then appending its own entries. EditExtendedFormhostItem derives from
' BusinessItem instead of EditControlItem and also holds a second business object passed in
' through SetBackEditItem.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Controls.Design
   ''' <summary>
   ''' Edit item for a form host: which source it shows, how that source is obtained, and which bars
   ''' and panels are visible.
   ''' </summary>
   Friend Class EditFormhostItem
      Inherits EditControlItem

      Sub New()
      End Sub

      ''' <summary>
      ''' Registers this item's entries directly; it does not call MyBase.OnCreate, so the
      ''' collection gets only the entries added here.
      ''' </summary>
      Protected Overrides Sub OnCreate()
         ' IDSource is registered with the tNone data type, unlike the typed entries that follow.
         Properties.Add("IDSource", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("IDSourceType", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         ' The choices are added with Long literals. Their order of addition is 0, 1, 3, 2, so the
         ' create-else-open choice sits between open and browse-layout even though its value is 3.
         Dim ListItems As New Tools.ListItems(True)
         ListItems.Add(0L, "FormHostCreate")
         ListItems.Add(1L, "FormHostOpen")
         ListItems.Add(3L, "FormHostCreateElseOpen")
         ListItems.Add(2L, "FormHostBrowseLayout")
         ' The lookup by name only works because IDSourceType was added above. Attaching the list
         ' before that Add would look up an entry that does not exist yet.
         Properties("IDSourceType").ListItems = ListItems
         Properties.Add("ShowToolBar", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("ShowStatusBar", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("ShowAttachments", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("ShowNavigator", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("StaticItemGUID", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
      End Sub

   End Class

   ''' <summary>
   ''' Edit item for the window-level settings of a form host, such as sizing rights, visible bars,
   ''' size limits, style, caption, button texts and splitter behaviour.
   ''' </summary>
   Friend Class EditExtendedFormhostItem
      Inherits BusinessItem
      ''' <summary>
      ''' Holds the object given to SetBackEditItem. It is Nothing until that method is called, and
      ''' nothing in this class reads it.
      ''' </summary>
      Friend m_BackEditItem As BusinessObjectBase

      Sub New()
      End Sub

      Protected Overrides Sub OnCreate()
         ' Each setting is its own boolean entry, so a caller reads or writes every permission
         ' separately by name.
         Properties.Add("AllowMaximize", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0) 'Can be maximize
         Properties.Add("AllowMinimize", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0) 'Can be minimize
         Properties.Add("AllowHide", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0) 'Can be hide
         Properties.Add("AllowSizeHorizontal", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("AllowSizeVertical", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("ShowMenu", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0) 'Display the menu bar
         Properties.Add("ShowToolBar", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0) 'Display the tool bar
         Properties.Add("ShowStatusBar", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0) 'Display the status bar
         Properties.Add("ShowActionHistoryBar", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0) 'Display the action bar
         Properties.Add("ShowNavigator", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("ShowAttachments", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

         'Form size
         Properties.Add("FormSize.Width", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         ' Width and height are separate integer entries whose names carry a dotted prefix, so a
         ' size is read as two lookups, for example FormSize.Width and FormSize.Height.
         Properties.Add("FormSize.Height", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

         'Form min size
         Properties.Add("FormMinSize.Width", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         ' Minimum size follows the same two-entry pattern as FormSize, with FormMinSize.Width and
         ' FormMinSize.Height.
         Properties.Add("FormMinSize.Height", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

         Properties.Add("Style", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         ' Style values start at 1, not 0, and run to 9. Each pair gets two strings, for example
         ' value 1 with FormHostFormstyle1 and FormStyle1, unlike the two-argument Add used for
         ' IDSourceType.
         Dim ListItems As New Tools.ListItems(True)
         ListItems.Add(1, "FormHostFormstyle1", "FormStyle1")
         ListItems.Add(2, "FormHostFormstyle2", "FormStyle2")
         ListItems.Add(3, "FormHostFormstyle3", "FormStyle3")
         ListItems.Add(4, "FormHostFormstyle4", "FormStyle4")
         ListItems.Add(5, "FormHostFormstyle5", "FormStyle5")
         ListItems.Add(6, "FormHostFormstyle6", "FormStyle6")
         ListItems.Add(7, "FormHostFormstyle7", "FormStyle7")
         ListItems.Add(8, "FormHostFormstyle8", "FormStyle8")
         ListItems.Add(9, "FormHostFormstyle9", "FormStyle9")
         Properties("Style").ListItems = ListItems

         ' CaptionKey is stored as a string.
         Properties.Add("CaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

         ' The three button entries are strings, one each for OK, Cancel and None.
         Properties.Add("ButtonOK", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("ButtonCancel", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("ButtonNone", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

         ' Four booleans cover the two splitter directions crossed with minimize and maximize,
         ' each set independently.
         Properties.Add("AllowVerticalSplitterMinimize", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("AllowHorizontalSplitterMinimize", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("AllowVerticalSplitterMaximize", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("AllowHorizontalSplitterMaximize", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

      End Sub


      ''' <summary>
      ''' Back Edit form item to retrieve value from edit boxes
      ''' </summary>
      Friend Sub SetBackEditItem(ByVal BItem As BusinessObjectBase)
         ' Stores the reference as given, replacing any earlier one, and passing Nothing clears
         ' it.
         m_BackEditItem = BItem
      End Sub

   End Class

   ''' <summary>
   ''' Dashboard host edit item that has every EditFormhostItem entry plus title-bar and icon
   ''' settings.
   ''' </summary>
   Friend Class EditDashBoardHostItem
      Inherits EditFormhostItem

      Sub New()
      End Sub

      Protected Overrides Sub OnCreate()
         ' The base entries are added first, so the collection holds IDSource through
         ' StaticItemGUID before the dashboard-specific ones. Removing this call would drop all of
         ' them.
         MyBase.OnCreate()
         ' CaptionKey is added here because EditFormhostItem does not register it;
         ' EditExtendedFormhostItem has its own separate CaptionKey.
         Properties.Add("CaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("PictureID", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("ShowTitleBar", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("ShowIcon", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("ShowText", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("ShowCollapsedButton", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

      End Sub

   End Class

   ''' <summary>
   ''' Edit item for a list control, holding three boolean switches for its toolbar and its
   ''' add/remove and up/down buttons.
   ''' </summary>
   Friend Class EditListItem
      Inherits EditControlItem

      Sub New()
      End Sub
      Protected Overrides Sub OnCreate()
         Properties.Add("ToolBarVisible", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("ShowAddRemove", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("ShowUpDown", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
      End Sub
   End Class

   ''' <summary>
   ''' Edit item for a start bar's icon sizes, spacing, alignment and drawing effects. It is Public,
   ''' unlike the other classes here, which are Friend.
   ''' </summary>
   Public Class EditStartBarItem
      Inherits EditControlItem

      Sub New()
      End Sub
      Protected Overrides Sub OnCreate()
         ' Icon sizes and distances are plain integers with no list attached, so any integer can
         ' be stored.
         Properties.Add("SmallIconSize", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("LargeIconSize", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("HorizonDistance", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("DistanceFromIconToEffect", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

         ' Unlike the other lists in this file, this one is built before its property is added; it
         ' is only attached after the Add below, once the name can be looked up.
         Dim ListItems As New Tools.ListItems(True)
         ' Alignment values run 0 to 2 for Top, Middle and Bottom.
         ListItems.Add(0, "Top")
         ListItems.Add(1, "Middle")
         ListItems.Add(2, "Bottom")
         Properties.Add("VerticalAlignment", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties("VerticalAlignment").ListItems = ListItems

         ' EffectName and SubStyle are free strings with no list of allowed values.
         Properties.Add("EffectName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("SubStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         ' Magnification and SmoothMagnitification are separate booleans, and the second name is
         ' used exactly as spelled when looking it up.
         Properties.Add("Magnification", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("SmoothMagnitification", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         ' DrawBoard and DrawBackground are independent booleans.
         Properties.Add("DrawBoard", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
         Properties.Add("DrawBackground", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)


      End Sub
   End Class

End Namespace
