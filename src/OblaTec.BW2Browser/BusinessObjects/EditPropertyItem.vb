' Edits one property definition held in a row of a shared definition table, as a dialog-style
' business item. OnCreate declares every editable property, its choice lists and the list-item
' menus; assigning the Table property then loads the table's current row into those properties,
' fills defaults for absent columns and builds the lists for synchronisation and parent updates.
' OnLayout, OnPropertyChanged and OnSyncUIState keep controls enabled or visible to match the
' chosen data type, content type and auto-number mode. OK or SaveAndClose runs WriteValues, which
' checks the name and copies every value back into the same row, adding columns as needed.
' OnCreate must run before Table is assigned, since the setter only fills properties that already
' exist.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Globals
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace BusinessObjects
Friend Class EditPropertyItem
  Inherits BusinessItem
  ' Funktioniert nur, wenn alle Mappings hintereinanderstehen, auch in der UI!!!
  Friend Shared MappedProperties() As String = {"UniqueValue", "RefreshRelatedItem", "ExportDataStyle", "ExportSQLWhere"}
  Friend Shared MappedPropertyTypes() As BW2Global.DataTypeEnum = {DataTypeEnum.tBoolean,
      DataTypeEnum.tBoolean, DataTypeEnum.tInteger, DataTypeEnum.tString}
  ''' <summary>
  ''' Resolved from the container in OnCreate and used by WriteValues to show validation messages,
  ''' so WriteValues must not run before OnCreate.
  ''' </summary>
  Private interactive As IInteractive

  ''' <summary>
  ''' Starts the remembered auto-number key as an empty string, so switching AutoNumber on before
  ''' any key was ever typed restores "" rather than Nothing.
  ''' </summary>
  Public Sub New()
    Me.m_AutoNumberLastValue = ""
  End Sub

  ''' <summary>
  ''' Declares the editor's whole schema. Everything after the interactive setup sits in one Try, so
  ''' an exception here stops the remaining Adds and is only traced; any property left out would
  ''' later make lookups in the Table setter fail.
  ''' </summary>
  Protected Overrides Sub OnCreate()
    Me.interactive = Nortavex.ContainerFactory.GetItem(Of IInteractive)()
    Me.interactive.Init(Me)
    Try
      Dim tmpListItems As Tools.ListItems
      Dim iProperty As Integer
      Dim dataType As BusinessProperty.BusinessPropertyDataTypeEnum
      Me.Properties.Add("SortHint", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("PropertyName", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("Field", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("Datatype", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
      tmpListItems = New ListItems(dataType, False)
      Me.Properties("Datatype").ListItems = tmpListItems

      Me.Properties.Add("DBDefault", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      ' Shown but not editable, so the Table setter loads it through OverrideReadOnly rather than
      ' Value.
      Me.Properties("DBDefault").ReadOnly = True
      Me.Properties.Add("Default", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("Min", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("Max", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("Browse_GUID", BusinessProperty.BusinessPropertyDataTypeEnum.tGUID)
      Me.Properties("Browse_GUID").BrowseGUID = "7bab845a-7270-4a6e-8b33-0b16bb2a8482"
      Me.Properties.Add("ValidationRuleSQL", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("ValidationRuleRecommendedSQL", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("Tag1", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("Tag2", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("Tag3", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("Description", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("UpdateParent", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("Read", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("Write", BusinessProperty.BusinessPropertyDataTypeEnum.tString)

      Me.Properties.Add("ReturnValue", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
      Me.Properties.Add("PropDefSource", BusinessProperty.BusinessPropertyDataTypeEnum.tString)

      Me.Properties.Add("ContentType", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
      tmpListItems = New ListItems(True)
      tmpListItems.Add(PropertyInfo.ContentType.ctNormal, "Normal")
      tmpListItems.Add(PropertyInfo.ContentType.ctPhoneNumber, "PhoneNumber")
      tmpListItems.Add(PropertyInfo.ContentType.ctCellPhone, "MobileNumber")
      tmpListItems.Add(PropertyInfo.ContentType.ctFaxNumber, "FaxNumber")
      tmpListItems.Add(PropertyInfo.ContentType.ctPagerNumber, "PagerNumber")
      tmpListItems.Add(PropertyInfo.ContentType.ctEmailAddress, "EmailAddress")
      tmpListItems.Add(PropertyInfo.ContentType.ctWebSite, "WebSite")
      tmpListItems.Add(PropertyInfo.ContentType.ctPictureName, "PictureName")
      tmpListItems.Add(PropertyInfo.ContentType.ctCaptionKey, "CaptionKey")
      tmpListItems.Add(PropertyInfo.ContentType.CtManagedValue, "ManagedValue")
      tmpListItems.Add(PropertyInfo.ContentType.CtContentProtected, "ContentProtected")
      Me.Properties("ContentType").ListItems = tmpListItems

      Me.Properties.Add("DeleteMethod", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
      tmpListItems = New ListItems(True)
      tmpListItems.Add(PropertyInfo.DeleteTypeEnum.NoDelete, "NoDelete")
      tmpListItems.Add(PropertyInfo.DeleteTypeEnum.KillReference, "KillReference")
      tmpListItems.Add(PropertyInfo.DeleteTypeEnum.KillItem, "KillItem")
      tmpListItems.Add(PropertyInfo.DeleteTypeEnum.None, "None")
      Me.Properties("DeleteMethod").ListItems = tmpListItems
      ' Default kept for rows whose table has no DeleteMethod column, because the setter
      ' overwrites it only when that column exists.
      Me.Properties("DeleteMethod").Value = PropertyInfo.DeleteTypeEnum.NoDelete
      Me.Properties.Add("Editable", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
      tmpListItems = New ListItems(True)
      tmpListItems.Add(PropertyInfo.Editable.Always, "Always")
      tmpListItems.Add(PropertyInfo.Editable.OnCreate, "OnCreate")
      tmpListItems.Add(PropertyInfo.Editable.ReadOnly, "ReadOnly")
      Me.Properties("Editable").ListItems = tmpListItems

      ' Both menus work on m_tbListItems and are handled in OnMenuItemClickInternal.
      Me.Menus.Add("AddListItem", "AddListItem", "new", "TTTAddListItem")
      Me.Menus.Add("RemoveListItem", "RemoveListItem", "delete", "TTTRemoveListItem")
      Me.Properties.Add("ListStrict", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
      ' Matches the setter, which backfills True into every row when it has to add the ListStrict
      ' column.
      Me.Properties("ListStrict").Value = True
      Me.Properties.Add("UniqueStatement", BusinessProperty.BusinessPropertyDataTypeEnum.tString)

      Me.Properties.Add("AutoNumber", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
      Me.Properties.Add("AutoNumberKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      tmpListItems = New ListItems(True)
      tmpListItems.Add(PropertyInfo.AutoNumberType.No, "no")
      tmpListItems.Add(PropertyInfo.AutoNumberType.OnCreate, "OnCreate")
      tmpListItems.Add(PropertyInfo.AutoNumberType.OnSave, "OnSave")
      Me.Properties("AutoNumber").ListItems = tmpListItems
      Me.Properties.Add("LookUp", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
      Me.Properties.Add("LookUpKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("LookUpDestField", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      tmpListItems = New ListItems(True)
      tmpListItems.Add(0, "no")
      tmpListItems.Add(1, "KeyField")
      tmpListItems.Add(2, "ValueField")
      Me.Properties("LookUp").ListItems = tmpListItems

      Me.Properties.Add("RegularExpression", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("TriggerPrecondition", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("TriggerStatement", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("TriggerEveryTime", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
      tmpListItems = New ListItems(True)
      tmpListItems.Add(0, "no")
      tmpListItems.Add(1, "yes")
      Me.Properties("TriggerEveryTime").ListItems = tmpListItems

      ' Starts with an empty list-items table holding Key and CaptionKey. The Table setter
      ' replaces it only when the row carries stored list bytes.
      Me.m_tbListItems = New OblaTec.BW2Browser.Tools.Table
      Me.AddListItemsFields()
      Me.Properties.Add("SynchronizeWithProperty", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("SQL_Calculation", BusinessProperty.BusinessPropertyDataTypeEnum.tString)

      Me.Properties.Add("AllowNull", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
      Me.Properties("AllowNull").ReadOnly = True
      Me.Properties.Add("RequiresValue", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
      Me.Properties.Add("RecommendedValue", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)

      'UpdateParentProperty
      Dim pSecGrGuid As BusinessProperty = Me.Properties.Add("SecurityGroupGuid", BusinessProperty.BusinessPropertyDataTypeEnum.tGUID)
      pSecGrGuid.BrowseGUID = "d171645c-c9f0-48e1-85b1-6f0153a7f492"
      Me.Properties.Add("UpdateParentBOProperty", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Me.Properties.Add("UpdateParentUpdateProperty", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      ' Bounded by MappedPropertyTypes but indexes MappedProperties as well, so a shorter names
      ' array would throw here and the remaining mapped properties would be missing.
      For iProperty = 0 To MappedPropertyTypes.GetUpperBound(0)
        Me.Properties.Add(MappedProperties(iProperty), BusinessProperties.GetPropertyDatatype(MappedPropertyTypes(iProperty)), True)
      Next
    Catch ex As Exception
      ' Failures are traced and not rethrown, so creation continues with a partial property set.
      Me.Portal.m_Trace.BW2Trace(ex, Me)
    End Try
  End Sub

  ''' <summary>
  ''' Gives the empty list-items table the two columns the list grid edits. Tables read back from
  ''' stored bytes without CaptionKey get that column in the Table setter, so both sources end up
  ''' with the same shape.
  ''' </summary>
  Private Sub AddListItemsFields()
    Dim tb As Tools.Table
    tb = Me.m_tbListItems
    tb.Columns.Add("Key", BW2Global.DataTypeEnum.tString)
    tb.Columns.Add("CaptionKey", BW2Global.DataTypeEnum.tString)
  End Sub
  ''' <summary>
  ''' Read by OnLayout to enable the field and data type inputs. It must be set before layout,
  ''' because nothing else updates those inputs.
  ''' </summary>
  Friend Property IsStreamProp() As Boolean
    Get
      Return Me.m_IsStreamProp
    End Get
    Set(ByVal Value As Boolean)
      Me.m_IsStreamProp = Value
    End Set
  End Property

  ''' <summary>
  ''' Read by OnLayout. When True, it hides the default, special-function and validation pages, the
  ''' delete method and auto-number, shows the calculated-properties page, and clears Field.
  ''' </summary>
  Friend Property IsCalcProp() As Boolean
    Get
      Return Me.m_IsCalcProp
    End Get
    Set(ByVal Value As Boolean)
      Me.m_IsCalcProp = Value
    End Set
  End Property

  ''' <summary>
  ''' The setter is the load step. It stores the table reference and fills every property from the
  ''' table's current row, using GetValue without a row index. Indexed GetValue calls scan all rows.
  ''' A failure anywhere is traced and leaves the properties filled only up to that point.
  ''' </summary>
  Friend Property Table() As Tools.Table
    Get
      Return Me.m_tb
    End Get
    Set(ByVal Value As Tools.Table)
      Me.m_tb = Value
      Try
        Dim iProp As Integer
        Dim iMapProp As Integer

        Me.Properties("SortHint").Value = Me.m_tb.GetValue("SortHint")

        ' check properties
        Me.Properties("PropertyName").Value = Me.m_tb.GetValue("PropertyName")
        ' Columns(name) serves throughout as a test for whether a column exists. Advanced mode is
        ' switched on only for the item-property stream values row of the stream table, compared
        ' case-insensitively. In that mode WriteValues also writes the definition sources back to
        ' the parent.
        If CStr(Me.m_tb.GetValue("PropertyName")) <> "" AndAlso
        String.Equals(CStr(m_tb.GetValue("PropertyName")), "itempropertystream_values", StringComparison.InvariantCultureIgnoreCase) AndAlso
        Me.m_tb.Columns("Table") AndAlso
        String.Equals(CStr(Me.m_tb.GetValue("Table")), "tbw2itemspropertystreams", StringComparison.InvariantCultureIgnoreCase) Then
          Me.m_AdvancedVisible = True
        End If

        ' With a Field column, Field is a choice among six stream slots, and an empty stored field
        ' falls back to the first slot. Without one, Field simply mirrors PropertyName, and both
        ' are locked.
        If Me.m_tb.Columns("Field") Then
          ' check field
          Dim tmpListItems As Tools.ListItems = New Tools.ListItems(False)
          tmpListItems.Add("Stream_Stream0", "Stream_Stream0")
          tmpListItems.Add("Stream_Stream1", "Stream_Stream1")
          tmpListItems.Add("Stream_Stream2", "Stream_Stream2")
          tmpListItems.Add("Stream_Stream3", "Stream_Stream3")
          tmpListItems.Add("Stream_Stream4", "Stream_Stream4")
          tmpListItems.Add("Stream_Stream5", "Stream_Stream5")
          Me.Properties("Field").ListItems = tmpListItems
          Me.Properties("Field").Value = Me.m_tb.GetValue("Field")
          If CStr(Me.Properties("Field").Value) = "" Then
            Me.Properties("Field").Value = "Stream_Stream0"
          End If

        Else
          Me.Properties("Field").Value = CStr(Me.m_tb.GetValue("PropertyName"))
          Me.Properties("Field").ReadOnly = True
          Me.Properties("PropertyName").ReadOnly = True
        End If

        ' check Datatype
        Dim datatype As BusinessProperty.BusinessPropertyDataTypeEnum
        ' A stored Datatype is used as it is. Otherwise it is derived from the SQL type, and an
        ' integer whose Field ends in "_id" becomes an ID; for example, an integer field
        ' "customer_id" gives tID.
        If Me.m_tb.Columns("Datatype") Then
          datatype = CInt(Me.m_tb.GetValue("Datatype"))
          Me.Properties("Datatype").Value = datatype
        Else
          If Me.m_tb.Columns("SQLDatatype") Then
            Dim sqlDatatype As String = CStr(Me.m_tb.GetValue("SQLDatatype"))
            datatype = PropertyInfos.GetPropertyDatatype(sqlDatatype)
            If datatype = BusinessProperty.BusinessPropertyDataTypeEnum.tInteger AndAlso CStr(Properties("Field").Value).EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) Then
              datatype = BusinessProperty.BusinessPropertyDataTypeEnum.tID
            End If
            Me.Properties("Datatype").Value = datatype
          End If

          Me.Properties("Datatype").ReadOnly = True
        End If
        ' Decides the final edit state from the stored name. Existing rows with a name lock
        ' Datatype, Field and PropertyName. A new row with an empty name unlocks Datatype even
        ' when the branch above made it read-only.
        If CStr(Me.m_tb.GetValue("PropertyName")) <> "" Then
          Me.Properties("Datatype").ReadOnly = True
          Me.Properties("Field").ReadOnly = True
          Me.Properties("PropertyName").ReadOnly = True
        Else
          Me.Properties("Datatype").ReadOnly = False
        End If
        If Me.m_tb.Columns("ContentType") Then
          Me.Properties("ContentType").Value = Me.m_tb.GetValue("ContentType")
        Else
          ' Rows from tables without the column get content type 0.
          Me.Properties("ContentType").Value = 0
        End If

        If Me.m_tb.Columns("DBDefault") Then
          Me.Properties("DBDefault").OverrideReadOnly(Me.m_tb.GetValue("DBDefault"))
        End If
        Me.Properties("Default").Value = Me.m_tb.GetValue("Default")
        Me.Properties("Min").Value = Me.m_tb.GetValue("Min")
        Me.Properties("Max").Value = Me.m_tb.GetValue("Max")

        Me.Properties("Browse_GUID").Value = Me.m_tb.GetValue("BrowseGUID")
        Me.Properties("ValidationRuleSQL").Value = Me.m_tb.GetValue("ValidationRuleSQL")


        Me.Properties("Tag1").Value = Me.m_tb.GetValue("Tag1")
        Me.Properties("Tag2").Value = Me.m_tb.GetValue("Tag2")
        Me.Properties("Tag3").Value = Me.m_tb.GetValue("Tag3")
        Me.Properties("Description").Value = Me.m_tb.GetValue("Description")
        Me.Properties("UpdateParent").Value = Me.m_tb.GetValue("UpdateParent")
        Me.Properties("Read").Value = Me.m_tb.GetValue("Read")
        Me.Properties("Write").Value = Me.m_tb.GetValue("Write")

        ' Makes sure the ListItems and ListStrict columns exist, because WriteValues persists both
        ' only when the column is present. A newly added ListStrict column is set to True on every
        ' row, not just the current one.
        If Not Me.m_tb.Columns("ListItems") Then Me.m_tb.Columns.Add("ListItems", BW2Global.DataTypeEnum.tByteArray)
        If Not Me.m_tb.Columns("ListStrict") Then
          Me.m_tb.Columns.Add("ListStrict", BW2Global.DataTypeEnum.tBoolean)
          ' Setze ListStrict auf True.
          For iProp = 0 To Me.m_tb.RowCount - 1
            Me.m_tb.SetValue(iProp, "ListStrict", True)
          Next
        End If
        If Me.m_tb.Columns("ListItems") Then
          Dim by() As Byte
          by = CType(Me.m_tb.GetValue("ListItems"), Byte())
          ' A null or zero-length array keeps the current list table. WriteValues stores a
          ' zero-length array when the list has no rows, so an emptied list reads back as no list.
          If Not by Is Nothing AndAlso by.Length > 0 Then

            Dim ms As IO.MemoryStream
            Dim br As IO.BinaryReader
            Me.m_tbListItems = New Tools.Table
            ms = New IO.MemoryStream(by)
            br = New IO.BinaryReader(ms)
            ' Reads the format that WriteValues produces with WriteToBinaryWriter, so the two must
            ' stay symmetric.
            Me.m_tbListItems.CreateFromBinaryReader(br)
            br.Close()
            ms.Close()
            ' Older stored lists may lack CaptionKey; adding it keeps them compatible with the
            ' grid and with the shape built by AddListItemsFields.
            If Not Me.m_tbListItems.Columns("CaptionKey") Then
              Me.m_tbListItems.Columns.Add("CaptionKey", BW2Global.DataTypeEnum.tString)
            End If
          End If

        End If
        If Me.m_tb.Columns("ListStrict") Then
          Me.Properties("ListStrict").Value = Me.m_tb.GetValue("ListStrict")
        End If
        If Me.m_tb.Columns("DeleteMethod") Then
          Me.Properties("DeleteMethod").Value = Me.m_tb.GetValue("DeleteMethod")
        End If
        If Me.m_tb.Columns("Editable") Then
          Me.Properties("Editable").Value = Me.m_tb.GetValue("Editable")
        Else
          ' Rows without the column are treated as always editable.
          Me.Properties("Editable").Value = PropertyInfo.Editable.Always
        End If
        If Me.m_tb.Columns("RegularExpression") Then
          Me.Properties("RegularExpression").Value = Me.m_tb.GetValue("RegularExpression")
        Else
          Me.Properties("RegularExpression").Value = ""
        End If
        If Me.m_tb.Columns("TriggerPrecondition") Then
          Me.Properties("TriggerPrecondition").Value = Me.m_tb.GetValue("TriggerPrecondition")
        Else
          Me.Properties("TriggerPrecondition").Value = ""
        End If
        If Me.m_tb.Columns("TriggerStatement") Then
          Me.Properties("TriggerStatement").Value = Me.m_tb.GetValue("TriggerStatement")
        Else
          Me.Properties("TriggerStatement").Value = ""
        End If
        If Me.m_tb.Columns("TriggerEveryTime") Then
          Me.Properties("TriggerEveryTime").Value = Me.m_tb.GetValue("TriggerEveryTime")
        Else
          Me.Properties("TriggerEveryTime").Value = 1
        End If
        ' set TriggerEveryTime to one if no statement or precondition is set
        If CStr(Me.Properties("TriggerStatement").Value) = "" AndAlso
        CStr(Me.Properties("TriggerPrecondition").Value) = "" Then
          Me.Properties("TriggerEveryTime").Value = 1
        End If

        ' UniqueStatement
        If Me.m_tb.Columns("UniqueStatement") Then
          Me.Properties("UniqueStatement").Value = Me.m_tb.GetValue("UniqueStatement")
        Else
          Me.Properties("UniqueStatement").Value = ""
        End If

        ' AutoNumber
        If Me.m_tb.Columns("AutoNumber") Then
          Me.Properties("AutoNumber").Value = Me.m_tb.GetValue("AutoNumber")
        Else
          ' Zero means no auto-number, matching the non-zero test in OnLayout that unlocks
          ' AutoNumberKey.
          Me.Properties("AutoNumber").Value = 0
        End If
        If Me.m_tb.Columns("AutoNumberKey") Then
          ' Loaded through OverrideReadOnly because OnLayout and OnPropertyChanged can make
          ' AutoNumberKey read-only.
          Me.Properties("AutoNumberKey").OverrideReadOnly(Me.m_tb.GetValue("AutoNumberKey"))
        Else
          Me.Properties("AutoNumberKey").OverrideReadOnly("")
        End If

        'Lookup
        If Me.m_tb.Columns("LookUp") Then
          Me.Properties("LookUp").Value = Me.m_tb.GetValue("LookUp")
        Else
          Me.Properties("LookUp").Value = 0
        End If
        If Me.m_tb.Columns("LookUpKey") Then
          Me.Properties("LookUpKey").Value = Me.m_tb.GetValue("LookUpKey")
        Else
          Me.Properties("LookUpKey").Value = ""
        End If
        If Me.m_tb.Columns("LookUpDestField") Then
          Me.Properties("LookUpDestField").Value = Me.m_tb.GetValue("LookUpDestField")
        Else
          Me.Properties("LookUpDestField").Value = ""
        End If

        ' The parent must expose stream0_PropertyDefinitionSources. If it returns Nothing, the
        ' Value access throws, the outer Catch traces it, and everything loaded after this point
        ' keeps its OnCreate default.
        Dim pPropDefSrcs As BusinessProperty = Me.Parent.Properties("stream0_PropertyDefinitionSources")
        Me.SetPropDefSources(CStr(pPropDefSrcs.Value))


        If Me.m_tb.Columns("SQL_Calculation") Then
          Me.Properties("SQL_Calculation").Value = Me.m_tb.GetValue("SQL_Calculation")
        Else
          Me.Properties("SQL_Calculation").Value = ""
        End If

        Dim pSynchron As BusinessProperty
        pSynchron = Me.Properties("SynchronizeWithProperty")
        ' Problem, if property is datatype SuperID: Than the not superId Properties are not visible in the listitems.
        ' Solution: Was ist the current property datatype SuperId, fill also no SuperId properties.
        If Me.m_tb.Columns("Field") AndAlso InStr(CType(Me.m_tb.Columns.Column("Field").Value, String), "Stream_Stream") = 1 Then
          pSynchron.ReadOnly = True
        Else
          Dim lstItems As Tools.ListItems = New Tools.ListItems(False)
          lstItems.Add("", "")
          Dim propDatatype As BusinessProperty.BusinessPropertyDataTypeEnum = CInt(Me.Properties("Datatype").Value)
          Dim mappedPropDatatype As BusinessProperty.BusinessPropertyDataTypeEnum
          ' Unlike the Datatype derivation above, which tests Field for "_id", this test uses
          ' PropertyName and the bare suffix "id". For example, an integer named "Userid" is
          ' compared as tID.
          If propDatatype = BusinessProperty.BusinessPropertyDataTypeEnum.tInteger AndAlso CStr(Me.Properties("PropertyName").Value).EndsWith("id", StringComparison.InvariantCultureIgnoreCase) Then
            propDatatype = BusinessProperty.BusinessPropertyDataTypeEnum.tID
          End If
          For iProp = 0 To Me.m_tb.RowCount - 1
            If Me.m_tb.Columns("Datatype") Then
              mappedPropDatatype = CInt(Me.m_tb.GetValue(iProp, "Datatype"))
            ElseIf Me.m_tb.Columns("SQLDatatype") Then
              Dim sqlDatatype As String = CStr(Me.m_tb.GetValue(iProp, "SQLDatatype"))
              mappedPropDatatype = PropertyInfos.GetPropertyDatatype(sqlDatatype)
              If mappedPropDatatype = BusinessProperty.BusinessPropertyDataTypeEnum.tInteger AndAlso CStr(Me.m_tb.GetValue(iProp, "PropertyName")).EndsWith("id", StringComparison.InvariantCultureIgnoreCase) Then
                mappedPropDatatype = BusinessProperty.BusinessPropertyDataTypeEnum.tID
              End If
            End If

            ' The row being edited is skipped by a case-sensitive name comparison, so a property
            ' cannot be synchronised with itself.
            If propDatatype = mappedPropDatatype AndAlso CStr(Me.m_tb.GetValue(iProp, "PropertyName")) <> CStr(Me.Properties("PropertyName").Value) Then
              lstItems.Add(CStr(Me.m_tb.GetValue(iProp, "PropertyName")), CStr(Me.m_tb.GetValue(iProp, "PropertyName")))
            End If
          Next
          pSynchron.ListItems = lstItems
          pSynchron.Value = Me.m_tb.GetValue("SynchronizeWithProperty")
        End If

        ' A property named after the table prefix plus "id" makes the whole item read-only; with
        ' prefix "cst", that is "cstid". A missing Table column or unknown table info is
        ' swallowed, and the check is skipped.
        Try
          If String.Equals(CStr(Me.m_tb.GetValue("PropertyName")), Me.Portal.ConfigurationInfo.GetTableInfo(CStr(Me.m_tb.GetValue("Table"))).Prefix & "id", StringComparison.InvariantCultureIgnoreCase) Then
            Me.ReadOnly = True
          End If
        Catch
        End Try
        ' Same check for the prefix plus "boid", with the same silent skip on failure.
        Try
          If String.Equals(CStr(Me.m_tb.GetValue("PropertyName")), Me.Portal.ConfigurationInfo.GetTableInfo(CStr(Me.m_tb.GetValue("Table"))).Prefix & "boid", StringComparison.InvariantCultureIgnoreCase) Then
            Me.ReadOnly = True
          End If
        Catch
        End Try
        'AllowNull
        If Me.m_tb.Columns("AllowNull") Then
          ' AllowNull is read-only in the editor and defaults to False when the column is missing.
          Me.Properties("AllowNull").OverrideReadOnly(Me.m_tb.GetValue("AllowNull"))
        Else
          Me.Properties("AllowNull").OverrideReadOnly(False)
        End If
        If Me.m_tb.Columns("RequiresValue") Then
          Me.Properties("RequiresValue").Value = Me.m_tb.GetValue("RequiresValue")
        Else
          Me.Properties("RequiresValue").Value = False
        End If
        If Me.m_tb.Columns("RecommendedValue") Then
          Me.Properties("RecommendedValue").Value = Me.m_tb.GetValue("RecommendedValue")
        Else
          Me.Properties("RecommendedValue").Value = False
        End If

        ' UpdateParentProperty

        Dim listItems As New Tools.ListItems(False)
        listItems.Add("", "")
        '      1. die Items füllen
        For iProp = 0 To Me.m_tb.RowCount - 1
          If CStr(Me.m_tb.GetValue(iProp, "BrowseGUID")) <> "" AndAlso
          CStr(Me.m_tb.GetValue(iProp, "BrowseGUID")) <> Me.Parent.GUID Then
            Dim iParentUpdat As Integer
            iParentUpdat = Me.CountParentUpdateProperties(CStr(Me.m_tb.GetValue(iProp, "BrowseGUID")))
            If iParentUpdat > 0 Then
              listItems.Add(CStr(Me.m_tb.GetValue(iProp, "PropertyName")), CStr(Me.m_tb.GetValue(iProp, "PropertyName")))
            ElseIf iParentUpdat < 0 Then
              Try
                Me.Portal.Trace.Log("Browse relation wrong on: " & CStr(Me.m_tb.GetValue(iProp, "PropertyName")), Me)
              Catch
              End Try
            End If
          End If
        Next
        Dim pUpdatePar As BusinessProperty
        pUpdatePar = Me.Properties("UpdateParentBOProperty")
        pUpdatePar.ListItems = listItems
        ' Strict list: only names from the rows collected above are accepted.
        pUpdatePar.SetListStrict(True)
        If Me.m_tb.Columns("UpdateParentBOProperty") Then
          pUpdatePar.Value = CStr(Me.m_tb.GetValue("UpdateParentBOProperty"))
        Else
          pUpdatePar.Value = ""
        End If
        pUpdatePar = Nothing

        ' Loaded after UpdateParentBOProperty. CheckParentUpdate, which runs on a change of that
        ' property, blanks this one, so loading in the other order would lose the stored value
        ' whenever that handler fires.
        Dim pUpdatePropPar As BusinessProperty
        pUpdatePropPar = Me.Properties("UpdateParentUpdateProperty")
        If Me.m_tb.Columns("UpdateParentUpdateProperty") Then
          pUpdatePropPar.Value = CStr(Me.m_tb.GetValue("UpdateParentUpdateProperty"))
        Else
          pUpdatePropPar.Value = ""
        End If
        pUpdatePropPar = Nothing
        'ValidationRuleRecommendedSQL
        If Me.m_tb.Columns("ValidationRuleRecommendedSQL") Then
          Me.Properties("ValidationRuleRecommendedSQL").Value = Me.m_tb.GetValue("ValidationRuleRecommendedSQL")
        Else
          Me.Properties("ValidationRuleRecommendedSQL").Value = ""
        End If
        ' Mapped properties come from a column of the same name when one exists. Otherwise they
        ' get a default by type: 0 for integer, decimal and ID, "" for GUID and string, and False
        ' for boolean. Any other type receives Nothing.
        For iMapProp = 0 To MappedProperties.GetUpperBound(0)
          If Me.m_tb.Columns(MappedProperties(iMapProp)) Then
            Me.Properties(MappedProperties(iMapProp)).Value = Me.m_tb.GetValue(MappedProperties(iMapProp))
          Else
            Dim newValue As Object = Nothing
            Select Case Me.Properties(MappedProperties(iMapProp)).DataType
              Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, BusinessProperty.BusinessPropertyDataTypeEnum.tID
                newValue = 0
              Case BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, BusinessProperty.BusinessPropertyDataTypeEnum.tString
                newValue = ""
              Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                newValue = False
            End Select
            Me.Properties(MappedProperties(iMapProp)).Value = newValue
          End If

        Next
      Catch ex As Exception
        Me.Portal.m_Trace.BW2Trace(ex, Me)
      End Try
    End Set
  End Property


  ''' <summary>
  ''' Returns False and writes nothing when the name is empty or already used by another row
  ''' (compared ignoring case, so "Price" clashes with "price"). Otherwise it copies every property
  ''' into the table's current row and returns True. Columns the editor always needs are added on
  ''' demand; optional ones are written only if they already exist.
  ''' </summary>
  Private Function WriteValues() As Boolean
    Dim iProp As Integer
    Dim iMapProp As Integer
    ' A Nothing value also compares equal to "" here, so an unset name counts as empty.
    If Me.Properties("PropertyName").Value = "" Then
      Me.interactive.ShowInformation(New ShowInformationInfo With {.Message = "NameEmpty", .IsExclamation = True})
      Return False
    End If
    For iProp = 0 To Me.m_tb.RowCount - 1
      If iProp <> Me.m_tb.CurrentRowIndex Then
        If String.Equals(Me.m_tb.GetValueAsString(iProp, "PropertyName"), Me.Properties("PropertyName").ValueAsString, StringComparison.InvariantCultureIgnoreCase) Then
          Me.interactive.ShowInformation(New ShowInformationInfo With {.Message = "NameEmpty", .IsExclamation = True})
          Return False
        End If
      End If
    Next
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "SortHint", Me.Properties("SortHint").Value)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "PropertyName", Me.Properties("PropertyName").Value)
    If Me.m_tb.Columns("Field") Then
      Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "Field", Me.Properties("Field").Value)
    End If
    If Not Me.m_tb.Columns("ContentType") Then
      Me.m_tb.Columns.Add("ContentType", BW2Global.DataTypeEnum.tInteger)
    End If
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "ContentType", Me.Properties("ContentType").Value)
    If Me.m_tb.Columns("Datatype") Then
      Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "Datatype", Me.Properties("Datatype").Value)
    End If
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "Default", Me.Properties("Default").Value)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "Min", Me.Properties("Min").Value)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "Max", Me.Properties("Max").Value)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "BrowseGUID", Me.Properties("Browse_GUID").Value)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "ValidationRuleSQL", Me.Properties("ValidationRuleSQL").Value)


    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "Tag1", Me.Properties("Tag1").Value)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "Tag2", Me.Properties("Tag2").Value)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "Tag3", Me.Properties("Tag3").Value)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "Description", Me.Properties("Description").Value)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "UpdateParent", Me.Properties("UpdateParent").Value)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "Read", Me.Properties("Read").Value)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "Write", Me.Properties("Write").Value)
    ' Only the stream values row (see the setter) writes its source list back to the parent, as
    ' the normalised string built by GetPropDefSources.
    If Me.m_AdvancedVisible Then
      Me.Parent.Properties("PropertyDefinitionSources").Value = Me.GetPropDefSources()
    End If
    ' Always True after the setter has run, since it adds the column. An empty list is stored as a
    ' zero-length array rather than as a serialised empty table.
    If Me.m_tb.Columns("ListItems") Then
      Dim by() As Byte = New Byte() {}
      If Me.m_tbListItems.RowCount > 0 Then

        Dim ms As IO.MemoryStream
        Dim br As IO.BinaryWriter
        ms = New IO.MemoryStream
        br = New IO.BinaryWriter(ms)
        Me.m_tbListItems.WriteToBinaryWriter(br)
        by = ms.ToArray
        br.Close()
        ms.Close()
      End If
      Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "ListItems", by)
    End If
    If Me.m_tb.Columns("ListStrict") Then
      Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "ListStrict", Me.Properties("ListStrict").Value)
    End If
    If Not Me.m_tb.Columns("DeleteMethod") Then Me.m_tb.Columns.Add("DeleteMethod", BW2Global.DataTypeEnum.tInteger)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "DeleteMethod", Me.Properties("DeleteMethod").Value)

    If Not Me.m_tb.Columns("Editable") Then Me.m_tb.Columns.Add("Editable", BW2Global.DataTypeEnum.tInteger)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "Editable", Me.Properties("Editable").Value)
    If Not Me.m_tb.Columns("RegularExpression") Then Me.m_tb.Columns.Add("RegularExpression", BW2Global.DataTypeEnum.tString)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "RegularExpression", Me.Properties("RegularExpression").Value)
    If Not Me.m_tb.Columns("TriggerPrecondition") Then Me.m_tb.Columns.Add("TriggerPrecondition", BW2Global.DataTypeEnum.tString)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "TriggerPrecondition", Me.Properties("TriggerPrecondition").Value)
    If Not Me.m_tb.Columns("TriggerStatement") Then Me.m_tb.Columns.Add("TriggerStatement", BW2Global.DataTypeEnum.tString)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "TriggerStatement", Me.Properties("TriggerStatement").Value)
    If Not Me.m_tb.Columns("TriggerEveryTime") Then Me.m_tb.Columns.Add("TriggerEveryTime", BW2Global.DataTypeEnum.tInteger)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "TriggerEveryTime", Me.Properties("TriggerEveryTime").Value)

    If Me.m_tb.Columns("UniqueStatement") Then
      Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "UniqueStatement", Me.Properties("UniqueStatement").Value)
    End If

    If Me.m_tb.Columns("AutoNumber") Then
      Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "AutoNumber", Me.Properties("AutoNumber").Value)
    End If
    If Me.m_tb.Columns("AutoNumberKey") Then
      Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "AutoNumberKey", Me.Properties("AutoNumberKey").Value)
    End If

    If Me.m_tb.Columns("LookUp") Then
      Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "LookUp", Me.Properties("LookUp").Value)
    End If
    If Me.m_tb.Columns("LookUpKey") Then
      Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "LookUpKey", Me.Properties("LookUpKey").Value)
    End If
    If Me.m_tb.Columns("LookUpDestField") Then
      Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "LookUpDestField", Me.Properties("LookUpDestField").Value)
    End If

    If Me.m_tb.Columns("SQL_Calculation") Then
      Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "SQL_Calculation", Me.Properties("SQL_Calculation").Value)
    End If

    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "SynchronizeWithProperty", Me.Properties("SynchronizeWithProperty").Value)

    If Me.m_tb.Columns("AllowNull") Then
      Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "AllowNull", Me.Properties("AllowNull").Value)
    End If
    If Not Me.m_tb.Columns("RequiresValue") Then Me.m_tb.Columns.Add("RequiresValue", BW2Global.DataTypeEnum.tBoolean)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "RequiresValue", Me.Properties("RequiresValue").Value)
    If Not Me.m_tb.Columns("RecommendedValue") Then Me.m_tb.Columns.Add("RecommendedValue", BW2Global.DataTypeEnum.tBoolean)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "RecommendedValue", Me.Properties("RecommendedValue").Value)

    If Me.m_tb.Columns("UpdateParentBOProperty") Then
      Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "UpdateParentBOProperty", Me.Properties("UpdateParentBOProperty").Value)
    End If
    If Me.m_tb.Columns("UpdateParentUpdateProperty") Then
      Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "UpdateParentUpdateProperty", Me.Properties("UpdateParentUpdateProperty").Value)
    End If

    If Not Me.m_tb.Columns("ValidationRuleRecommendedSQL") Then Me.m_tb.Columns.Add("ValidationRuleRecommendedSQL", BW2Global.DataTypeEnum.tString)
    Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, "ValidationRuleRecommendedSQL", Me.Properties("ValidationRuleRecommendedSQL").Value)

    ' Unlike the setter, missing mapped columns are not added, so those values are dropped for
    ' tables that lack them.
    For iMapProp = 0 To MappedProperties.GetUpperBound(0)
      If Me.m_tb.Columns(MappedProperties(iMapProp)) Then
        Me.m_tb.SetValue(Me.m_tb.CurrentRowIndex, MappedProperties(iMapProp), Me.Properties(MappedProperties(iMapProp)).Value)
      End If
    Next
    Return True
  End Function

  ''' <summary>
  ''' Keeps the text before the first comma of each ";" entry and joins the results with "; ". For
  ''' example, "A;B,ItemPropertyStream_Definitions,ItemPropertyStream_Values" becomes "A; B", so the
  ''' output of GetPropDefSources reads back to the same display text. An empty input gives "".
  ''' </summary>
  Private Sub SetPropDefSources(ByVal s As String)
    Dim entries() As String = Split(s, ";")
    Dim sources(entries.GetUpperBound(0)) As String
    For i As Integer = 0 To entries.GetUpperBound(0)
      Dim entryParts() As String = Split(entries(i), ",")
      sources(i) = entryParts(0)
    Next
    Me.Properties("PropDefSource").Value = Join(sources, "; ")
  End Sub

  Private Function GetPropDefSources() As String
    ' Reverses SetPropDefSources' display form: commas become separators and all spaces are
    ' removed before the fixed suffix is added.
    Dim s As String = CStr(Me.Properties("PropDefSource").Value).Trim
    s = Replace(s, ",", ";")
    s = Replace(s, " ", "")
    ' The two stream names are appended on every call. Example: "A; B" returns
    ' "A;B,ItemPropertyStream_Definitions,ItemPropertyStream_Values".
    Return s & ",ItemPropertyStream_Definitions,ItemPropertyStream_Values"
  End Function

  Protected Overrides Sub OnFillToolBar()
    MyBase.OnFillToolBar()
    ' SaveAndClose arrives in OnMenuItemClickInternal and takes the same path as the OK button.
    Me.Host.ToolBar.Add("SaveAndClose", "SaveAndClose", "GenSaveClose", "TTTSaveAndClose", True)
  End Sub

  ''' <summary>
  ''' Applies layout rules that depend on state set before layout: data type browseability, stream
  ''' and calculated flags, auto-number locking and the SQL editors. Each block that touches
  ''' optional controls has its own Try, so a control missing from the form only skips that block.
  ''' </summary>
  Protected Overrides Sub OnLayout()
    Me.CheckBrowseable(Me.Properties("Datatype").Value)
    Me.Host("InputField").Enabled = Me.m_IsStreamProp
    If Me.m_IsCalcProp Then
      ' Calculated properties have no stored field, so Field is blanked even though it may be
      ' read-only.
      Me.Properties("Field").OverrideReadOnly("")
    End If
    Me.Host("InputDatatype").Enabled = Me.m_IsStreamProp Or Me.m_IsCalcProp
    Try
      Dim oContainerSettings As Container = CType(Me.Host.ControlContainer("ContainerSettings"), Container)
      'Diese Page ist zwar im Datamodel so vorhanden, soll aber nicht sichtbar sein.
      oContainerSettings.Pages("PageDefault").Visible = Not Me.m_IsCalcProp
      Try
        oContainerSettings.Pages("PageCalculatedProperties").Visible = Me.m_IsCalcProp
        If Me.m_IsCalcProp Then
          oContainerSettings.SetActivePage("PageCalculatedProperties")
        End If
      Catch
      End Try
      oContainerSettings.Pages("PageSpecialFunctions").Visible = Not Me.m_IsCalcProp
      oContainerSettings.Pages("PageValidationRules").Visible = Not Me.m_IsCalcProp
      Me.Host("InputDeleteMethod").Visible = Not Me.m_IsCalcProp
      Dim oContainerAutoNumber As Container = CType(Me.Host.ControlContainer("ContainerAutoNumber"), Container)
      oContainerAutoNumber.Visible = Not Me.m_IsCalcProp
    Catch
    End Try
    Try

      ' Auto-number off clears and locks the key; any non-zero mode unlocks it for editing.
      If CLng(Me.Properties("AutoNumber").Value) <> 0 Then
        Me.Properties("AutoNumberKey").ReadOnly = False
      Else
        Me.Properties("AutoNumberKey").OverrideReadOnly("")
        Me.Properties("AutoNumberKey").ReadOnly = True
      End If
    Catch
    End Try
    ' Marks these editors as holding SQL text.
    Me.Host("RTFBrowseRestriction").ContainsSQL = True
    Me.Host("RTFRecommendedBrowseRestriction").ContainsSQL = True
    Me.Host("RTFDefaultValue").ContainsSQL = True
    Try
      Me.Host("InputSQLCalculation").ContainsSQL = True
    Catch
    End Try
    Try
      ' Evaluated only at layout. A later Datatype change runs CheckBrowseable but does not update
      ' this input.
      Me.Host("InputRefreshRelatedItem").Visible = CInt(Me.Properties("Datatype").Value) = 5
    Catch
    End Try
  End Sub

  ''' <remarks>
  ''' Add Autonumber functionality
  ''' </remarks>
  Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
    ' Reacts to single property edits. Datatype re-runs the browse rules, and a sync target locks
    ' or unlocks the property container. UpdateParentBOProperty rebuilds the update-property list,
    ' and ContentType resets auto-number and clears the SQL calculation.
    Select Case sender.Name
      Case "Datatype"
        Me.CheckBrowseable(sender.Value)
      Case "SynchronizeWithProperty"
        Me.RefreshSynchronize(CStr(sender.Value))
      Case "AutoNumber"
        Try
          If CLng(sender.Value) = 0 Then
            Dim oTmp As String
            ' The key is captured before it is cleared. If clearing raises a change for
            ' AutoNumberKey, the handler below would store "" in m_AutoNumberLastValue, and
            ' assigning afterwards puts the saved key back.
            oTmp = CStr(Me.Properties("AutoNumberKey").Value)
            Me.Properties("AutoNumberKey").OverrideReadOnly("")
            Me.m_AutoNumberLastValue = oTmp
            Me.Properties("AutoNumberKey").ReadOnly = True
          Else
            Me.Properties("AutoNumberKey").ReadOnly = False
            ' Turning auto-number back on restores the last key and forces the normal content
            ' type, since the AutoNumber container is shown only for that type.
            Me.Properties("AutoNumberKey").OverrideReadOnly(Me.m_AutoNumberLastValue)
            Me.Properties("ContentType").Value = PropertyInfo.ContentType.ctNormal
          End If
        Catch
        End Try
      Case "AutoNumberKey"
        ' Remembers every key the user types, so switching auto-number off and on restores it.
        Me.m_AutoNumberLastValue = CStr(sender.Value) & ""
      Case "UpdateParentBOProperty"
        Me.CheckParentUpdate()
      Case "ContentType"
        Me.Properties("AutoNumber").Value = PropertyInfo.AutoNumberType.No
        Me.Properties("SQL_Calculation").Value = ""
    End Select
  End Sub

  ''' <summary>
  ''' The property container stays editable only while no sync target is chosen. A missing control
  ''' only writes the exception message to the console.
  ''' </summary>
  Private Sub RefreshSynchronize(ByVal PropertyValue As String)
    Dim Bool As Boolean = PropertyValue = ""
    Try
      Me.Host("ContainerProperty").Enabled = Bool
    Catch ex As Exception
      Console.WriteLine(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Does nothing without a host, for example when called before a form exists. Only ID and GUID
  ''' types can browse. Any other type enables none of the browse controls, hides the user interface
  ''' page and clears Browse_GUID, so even a loaded browse GUID is wiped at layout for such a type.
  ''' </summary>
  Private Sub CheckBrowseable(ByVal Value As BusinessProperty.BusinessPropertyDataTypeEnum)
    If Me.Host Is Nothing Then Exit Sub
    Select Case Value
      Case BusinessProperty.BusinessPropertyDataTypeEnum.tID, BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
        Me.Host("InputBrowseGUID").Enabled = True
        Me.Host("InputDeleteMethod").Enabled = True
        Me.Host("RTFBrowseRestriction").Enabled = True
        Me.Host("RTFRecommendedBrowseRestriction").Enabled = True
        CType(Me.Host.ControlContainer("ContainerSettings"), Container).Pages("PageUserInterface").Visible = True
      Case Else
        Me.Properties("Browse_GUID").Value = ""
        Me.Host("InputBrowseGUID").Enabled = False
        Me.Host("InputDeleteMethod").Enabled = False
        Me.Host("RTFBrowseRestriction").Enabled = False
        Me.Host("RTFRecommendedBrowseRestriction").Enabled = False
        CType(Me.Host.ControlContainer("ContainerSettings"), Container).Pages("PageUserInterface").Visible = False
    End Select
  End Sub

  ''' <summary>
  ''' Counts managed-value properties of the target, skipping names ending in "attachmentcount". For
  ''' a group, the members are taken from a comma list and a property is counted once per table.name
  ''' key; for example, two members sharing "tbx.total" add 1. A single business object is counted
  ''' without that de-duplication. An unknown GUID with item ID 0 gives -1; any other unknown GUID
  ''' gives 0.
  ''' </summary>
  Private Function CountParentUpdateProperties(ByVal BOGuid As String) As Integer
    Dim iCounter As Integer = 0
    Dim iProp As Integer
    If Me.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(BOGuid) Then
      Dim knGroupMembers As String
      knGroupMembers = Me.Portal.ConfigurationInfo.BusinessObjectGroupInfos(BOGuid).MembersGUID
      If knGroupMembers <> "" Then

        Dim tmp() As String = Split(knGroupMembers, ",")
        Dim i As Integer

        Dim propertyDictionary As New Hashtable
        Dim BOGuid2, PropertyGUID As String
        Dim bo As BusinessObjectInfo
        For i = 0 To tmp.GetUpperBound(0)
          BOGuid2 = tmp(i)
          ' Each member GUID must name a known business object. The comma list is split without
          ' trimming.
          bo = Me.Portal.ConfigurationInfo.BusinessObjectInfos(BOGuid2)
          For iProp = 0 To bo.PropertyInfos.Count - 1
            With bo.PropertyInfos(iProp)
              If .m_ContentType = PropertyInfo.ContentType.CtManagedValue AndAlso
          Not .m_Name.EndsWith("attachmentcount", StringComparison.InvariantCultureIgnoreCase) Then
                PropertyGUID = .m_Table & "." & .m_Name
                If Not propertyDictionary.ContainsKey(PropertyGUID) Then
                  iCounter += 1
                  propertyDictionary.Add(PropertyGUID, 1)
                End If
              End If
            End With
          Next
        Next
      End If
    ElseIf Me.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(BOGuid) Then
      Dim bo As BusinessObjectInfo
      bo = Me.Portal.ConfigurationInfo.BusinessObjectInfos(BOGuid)
      For iProp = 0 To bo.PropertyInfos.Count - 1
        With bo.PropertyInfos(iProp)
          If .m_ContentType = PropertyInfo.ContentType.CtManagedValue AndAlso
         Not .m_Name.EndsWith("attachmentcount", StringComparison.InvariantCultureIgnoreCase) Then
            iCounter += 1
          End If
        End With
      Next
    ElseIf Me.Portal.GetItemIDbyGUID(BOGuid) = 0 Then
      Return -1
    End If
    Return iCounter
  End Function

  ''' <summary>
  ''' Clears UpdateParentUpdateProperty and rebuilds its strict choice list from the business object
  ''' (or group members) that the selected row browses to, using the same managed-value rules as
  ''' CountParentUpdateProperties but listing table.name keys. With no row selected, the list stays
  ''' empty.
  ''' </summary>
  Private Sub CheckParentUpdate()

    Me.Properties("UpdateParentUpdateProperty").Value = ""
    Dim ListItemes As New Tools.ListItems(False)


    If CStr(Me.Properties("UpdateParentBOProperty").Value) <> "" Then
      ' Finds the selected row by PropertyName; the choice list guarantees the name came from
      ' m_tb.
      Dim row As Integer = Me.m_tb.GetRowIndex(CStr(Me.Properties("UpdateParentBOProperty").Value), "PropertyName")
      Dim BOGuid As String = CStr(Me.m_tb.GetValue(row, "BrowseGUID"))
      Dim iProp As Integer
      If Me.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(BOGuid) Then
        Dim knGroupMembers As String
        knGroupMembers = Me.Portal.ConfigurationInfo.BusinessObjectGroupInfos(BOGuid).MembersGUID
        If knGroupMembers <> "" Then

          Dim tmp() As String = Split(knGroupMembers, ",")
          Dim i As Integer

          Dim propertyDictionary As New Hashtable
          Dim BOGuid2, PropertyGUID As String
          Dim bo As BusinessObjectInfo
          For i = 0 To tmp.GetUpperBound(0)
            BOGuid2 = tmp(i)
            bo = Me.Portal.ConfigurationInfo.BusinessObjectInfos(BOGuid2)
            For iProp = 0 To bo.PropertyInfos.Count - 1
              With bo.PropertyInfos(iProp)
                If .m_ContentType = PropertyInfo.ContentType.CtManagedValue AndAlso
            Not .m_Name.EndsWith("attachmentcount", StringComparison.InvariantCultureIgnoreCase) Then
                  PropertyGUID = .m_Table & "." & .m_Name
                  If Not propertyDictionary.ContainsKey(PropertyGUID) Then
                    ListItemes.Add(PropertyGUID, PropertyGUID)
                    propertyDictionary.Add(PropertyGUID, 1)
                  End If
                End If
              End With
            Next
          Next
        End If
      Else
        ' Anything that is not a group is looked up directly as a business object.
        Dim bo As BusinessObjectInfo
        bo = Me.Portal.ConfigurationInfo.BusinessObjectInfos(BOGuid)
        For iProp = 0 To bo.PropertyInfos.Count - 1
          With bo.PropertyInfos(iProp)
            If .m_ContentType = PropertyInfo.ContentType.CtManagedValue AndAlso
           Not .m_Name.EndsWith("attachmentcount", StringComparison.InvariantCultureIgnoreCase) Then
              ListItemes.Add(.m_Table & "." & .m_Name, .m_Table & "." & .m_Name)
            End If
          End With
        Next
      End If
    End If
    Dim pUpdatePropPar As BusinessProperty
    pUpdatePropPar = Me.Properties("UpdateParentUpdateProperty")
    pUpdatePropPar.ListItems = ListItemes
    pUpdatePropPar.SetListStrict(True)
    ' A value is demanded only when at least one choice exists, so an empty list never blocks
    ' saving.
    pUpdatePropPar.RequiresValue = ListItemes.Count > 0


  End Sub

  ''' <summary>
  ''' Cancel closes without touching the table, and ReturnValue is False. OK closes only when
  ''' WriteValues accepts the input, so a True ReturnValue means the current row was updated.
  ''' </summary>
  Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
    If e.Name = "Click" Then
      Select Case sender.Name
        Case "ButtonCancel"
          Me.Properties("ReturnValue").Value = False
          Me.Close()
        Case "ButtonOK"
          If Me.WriteValues() Then
            Me.Properties("ReturnValue").Value = True
            Me.Close()
          End If
      End Select
    End If
  End Sub


  Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
    Select Case sender.Key
      Case "AddListItem"
        ' Appends one blank row to the list table and refreshes the grid so it appears.
        Me.m_tbListItems.Rows.Add(1)
        If Not Me.Host Is Nothing Then
          CType(Me.Host("TGListItems"), Controls.TreeGrid).RefreshData()
        End If
      Case "RemoveListItem"
        ' Deletes only when a row is selected and still in range. An index of -1 or an index past
        ' the last row does nothing.
        If Me.m_tbListItems.CurrentRowIndex >= 0 AndAlso Me.m_tbListItems.CurrentRowIndex < Me.m_tbListItems.RowCount Then
          Me.m_tbListItems.DeleteRow(Me.m_tbListItems.CurrentRowIndex)
          If Not Me.Host Is Nothing Then
            CType(Me.Host("TGListItems"), Controls.TreeGrid).RefreshData()
          End If
        End If
      Case "SaveAndClose"
        ' Same as the OK button: a failed validation keeps the editor open.
        If Me.WriteValues() Then
          Me.Properties("ReturnValue").Value = True
          Me.Close()
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Both SQL restriction editors get their suggestions from the parent's business object
  ''' definition, looked up by Parent.ID.
  ''' </summary>
  Public Overrides Sub OnCollectIntelliSenseItems(ByVal ispc As Forms.IntelliSensePropertyCollector)
    MyBase.OnCollectIntelliSenseItems(ispc)
    If ispc.Control.Name = "RTFBrowseRestriction" Then
      Me.Portal.ConfigurationInfo.BusinessObjectInfos(Parent.ID).OnCollectIntelliSenseItems(ispc)

    ElseIf ispc.Control.Name = "RTFRecommendedBrowseRestriction" Then
      Me.Portal.ConfigurationInfo.BusinessObjectInfos(Parent.ID).OnCollectIntelliSenseItems(ispc)
    End If
  End Sub

  Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessProperty)
    Try
      ' Nothing as the reason means a full sync. The managed-value container is shown only for
      ' managed content, and the auto-number container only for normal content. Errors from
      ' missing containers are ignored.
      If reason Is Nothing OrElse reason.Name = "ContentType" Then
        Me.Host.Container("ContainerManagedProperty").Visible = CInt(Me.Properties("ContentType").Value) = PropertyInfo.ContentType.CtManagedValue
        Me.Host.Container("ContainerAutoNumber").Visible = CInt(Me.Properties("ContentType").Value) = PropertyInfo.ContentType.ctNormal
      End If
    Catch
    End Try
  End Sub
#Region "DataMembers"


  ''' <summary>
  ''' The definition table supplied by the Table setter and updated in place by WriteValues. Because
  ''' the reference is kept, the caller sees the edits in the same object.
  ''' </summary>
  Private m_tb As OblaTec.BW2Browser.Tools.Table

  ''' <summary>
  ''' List entries of the edited property, with Key and CaptionKey, stored as bytes in the row's
  ''' ListItems column.
  ''' </summary>
  Private m_tbListItems As OblaTec.BW2Browser.Tools.Table
  ''' <summary>
  ''' Set only for the stream values row of the stream table; it makes WriteValues update the
  ''' parent's definition sources.
  ''' </summary>
  Private m_AdvancedVisible As Boolean
  Private m_IsStreamProp, m_IsCalcProp As Boolean
  ''' <summary>
  ''' The last auto-number key, restored when AutoNumber is switched back on.
  ''' </summary>
  Private m_AutoNumberLastValue As String
#End Region


End Class
End Namespace
