' Connects InputControl to its property editor, its binary layout stream, its XML layout export
' and its resizing. OnFillEditProperties copies the control's fields into an edit BusinessItem and
' relies on SetTypeSpecificProperty and SetTypeSpecificFormat to build the pick lists that fit the
' bound property's data type. OnGetLayoutStream writes a version number of 10 followed by the
' fields in a fixed order. OnSetLayoutStream reads them back, gating each field either on that
' version or on CustomLayoutVersion, so the write order and the read order must stay aligned.
' OnExportLayout writes an InputControl element whose Type attribute is derived from the bound
' property, and OnResize places the inner input to the right of the caption.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Collections
Imports System.Globalization
Imports OblaTec.BW2Browser.Tools
Imports System.Text
Imports OblaTec.BW2Browser.Infos
Imports System.ComponentModel
Imports OblaTec.BW2Browser.Editors

Namespace Controls
  Partial Public Class InputControl
    Inherits OblaTec.BW2Browser.Forms.Control
    Implements OblaTec.BW2Browser.Forms.IPropertyControl

    'the value of m_CaptionWidth from the layout stream
    'this value is used by the autoadjust function to reset m_CaptionWidth 




    Protected Overrides Sub OnFillEditProperties(ByRef EditItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
      Dim p As OblaTec.BW2Browser.BusinessObjects.BusinessProperties
      p = EditItem.Properties
      ' The candidate property names come from the container's business item, so the list only
      ' offers fields that this item really has.
      Dim FieldList As String() = Container.BusinessItem.Properties.GetNames
      Dim Li As New Tools.ListItems(FieldList, False)

      Dim CaptionNone As String = GetCaptionByKey("BW2BrowseSelectNone")
      ' The empty key with the "none" caption lets the user clear the binding.
      Li.Add("", CaptionNone)
      For i As Integer = 0 To FieldList.GetUpperBound(0)
        Dim fld As String = FieldList(i)
        Dim SplitCaption() As String = Split(fld, "_")
        ' Only the last "_"-separated segment is tested, in lower case, so "Article_Description01"
        ' is checked as "description01".
        Dim PropName As String = SplitCaption(SplitCaption.GetUpperBound(0)).ToLower(CultureInfo.InvariantCulture)
        ' For example, "description01" has length 13 and Substring(11) is "01", which is numeric.
        ' "Article_Description01" then loses its last two characters and becomes
        ' "Article_Description[{CurrentLanguage}]". The CaptionExists check keeps Description02,
        ' 03 and so on from adding the same entry again.
        If PropName.StartsWith("description") AndAlso PropName.Length = 13 Then
          'It could be description01,02,... with current language
          If IsNumeric(PropName.Substring(11)) Then
            'add that caption
            PropName = fld.Substring(0, fld.Length - 2) & "[{CurrentLanguage}]"
            If Not Li.CaptionExists(PropName) Then
              Li.Add(PropName, PropName)
            End If
          End If
        ElseIf PropName.StartsWith("caption") AndAlso PropName.Length = 9 Then
          ' This works like the description case: "caption01" has length 9 and the two characters
          ' from index 7 must be numeric.
          If IsNumeric(PropName.Substring(7)) Then
            PropName = fld.Substring(0, fld.Length - 2) & "[{CurrentLanguage}]"
            If Not Li.CaptionExists(PropName) Then
              Li.Add(PropName, PropName)
            End If
          End If
        End If
      Next
      ' Sorting happens after the none entry and the language entries are added, so they are
      ' ordered together with the plain fields.
      Li.Sort()
      p("PropertyName").ListItems = Li
      ' m_PropFinder takes precedence because it holds a stream name that matched no existing
      ' property. That unresolved name is shown as it was stored instead of being lost.
      If m_PropFinder <> "" Then
        p("PropertyName").Value = m_PropFinder
      ElseIf m_Prop IsNot Nothing Then
        p("PropertyName").Value = m_Prop.Name
      Else
        p("PropertyName").Value = ""
      End If

      p("CaptionWidth").Value = m_CaptionWidth
      p("CaptionKey").Value = m_CaptionKey

      ' Both helpers read m_Prop and fill the ListItems before the values are assigned below.
      SetTypeSpecificProperty(EditItem)
      SetTypeSpecificFormat(EditItem)
      p("ValueFormat").Value = Me.m_ValueFormat
      p("ListAsDropDown").Value = Me.m_ListAsDropDown


      p("SpecialBrowseGUID").Value = Me.m_SpecialBrowseGUID
      p("SQLListItemsStatement").Value = Me.m_SQLListItemsStatement

      ' Mode is held as a Long in the edit item, although the layout stream stores it as a single
      ' byte.
      p("Mode").Value = CLng(m_Mode)
      p("PasswordChar").Value = m_PasswordChar
      ' These properties are optional in the edit item, so each one is assigned only when Exists
      ' finds it.
      If p.Exists("AutoTrackDefaults") Then
        p("AutoTrackDefaults").Value = AutoTrackDefaults
      End If
      If p.Exists("RequiresValue") Then
        p("RequiresValue").Value = Me.m_RequiresValue
      End If
      If p.Exists("EditOnce") Then
        p("EditOnce").Value = m_LayoutEditOnce
      End If

      p("RightAlign").Value = Me.m_RightAlign
      ' RightAlign can only be edited for Boolean properties. While it is on, CaptionWidth is
      ' locked; for any other type RightAlign is read-only but its value is still copied.
      If m_Prop IsNot Nothing AndAlso m_Prop.DataType = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
        p("RightAlign").ReadOnly = False
        If Me.m_RightAlign Then
          p("CaptionWidth").ReadOnly = True
        Else
          p("CaptionWidth").ReadOnly = False
        End If
      Else
        p("RightAlign").ReadOnly = True
        p("CaptionWidth").ReadOnly = False
      End If

    End Sub


    ''' <summary>
    ''' Builds the ValueFormat choices for the bound data type, always starting with an empty entry.
    ''' Data types other than the four handled here get only that empty entry, and with no bound
    ''' property the list is removed.
    ''' </summary>
    Private Sub SetTypeSpecificFormat(ByVal EditItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
      If m_Prop Is Nothing Then
        EditItem.Properties("ValueFormat").ListItems = Nothing
        Return
      End If
      Dim Items As New OblaTec.BW2Browser.Tools.ListItems(False)
      Items.Add("", "")
      Select Case m_Prop.DataType
        Case OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
          Items.Add("Yes/No", "Yes/No")
          Items.Add("True/False", "True/False")
          Items.Add("On/Off", "On/Off")
        Case OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate
          Items.Add("ddd dd.MM.yyyy", "ddd dd.MM.yyyy")
          Items.Add("ddd dd.MM.yyyy HH:mm", "ddd dd.MM.yyyy HH:mm")

          Items.Add("General Date", "General Date")
          Items.Add("Long Date", "Long Date")
          Items.Add("Medium Date", "Medium Date")

          Items.Add("Short Date", "Short Date")
          Items.Add("Long Time", "Long Time")
          Items.Add("Medium Time", "Medium Time")
          ' The current values of m_ShortTimeFormat and m_OptionalTime are offered as entries,
          ' with key and caption equal.
          Items.Add(m_ShortTimeFormat, m_ShortTimeFormat)
          Items.Add(m_OptionalTime, m_OptionalTime)
        Case OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
          Items.Add("#,##0.##", "#,##0.##")
          Items.Add("#,##0.00", "#,##0.00")
          Items.Add("Currency", "Currency")
          Items.Add("Fixed", "Fixed")
          Items.Add("Standard", "Standard")
          Items.Add("Percent", "Percent")
          Items.Add("Scientific", "Scientific")
        Case OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger
          Items.Add("#,##0.##", "#,##0.##")
          Items.Add("#,##0.00", "#,##0.00")
          Items.Add("Currency", "Currency")
          Items.Add("Fixed", "Fixed")
          Items.Add("Standard", "Standard")
          Items.Add("Percent", "Percent")
          ' Here the key is the format code and the caption is a readable description, unlike the
          ' other entries where the two are equal.
          Items.Add("D", "Dec (base10)")
          Items.Add("X", "Hex (base16)")
          Items.Add("Scientific", "Scientific")
      End Select
      EditItem.Properties("ValueFormat").ListItems = Items
    End Sub
    ''' <summary>
    ''' Fills the Translation, Format and DropDownFormat editors. They are enabled only for tID and
    ''' tGUID properties; with no property or any other type, all three are cleared, their lists are
    ''' removed and their hosts are disabled.
    ''' </summary>
    Private Sub SetTypeSpecificProperty(ByVal EditItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
      If m_Prop Is Nothing Then
        EditItem.Properties("Translation").Value = ""
        EditItem.Host("InputTranslation").Enabled = False
        EditItem.Properties("Format").Value = ""
        EditItem.Properties("Format").ListItems = Nothing
        EditItem.Host("InputTranslateFormat").Enabled = False
        If EditItem.Properties.Exists("DropDownFormat") Then
          EditItem.Properties("DropDownFormat").Value = ""
          EditItem.Properties("DropDownFormat").ListItems = Nothing
          ' Any exception from enabling or disabling the DropDownFormat host is ignored, so the
          ' rest of the fill still completes.
          Try
            EditItem.Host("InputDropDownFormat").Enabled = False
          Catch
          End Try
        End If
        Return
      End If

      If m_Prop.DataType = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID OrElse m_Prop.DataType = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
        'it is a translated field allow the user to set the translation
        Dim p As Portal = Container.ControlDataProvider.Portal

        Dim Li As ListItems = New ListItems(p.Cache.GetCacheFields(m_Prop.Name), False)
        ' When the cache knows no fields for this property, the property's own name becomes the
        ' single translation choice.
        If Li.Count = 0 Then
          Li.Add(m_Prop.Name, m_Prop.Name)
        End If
        Dim CaptionNone As String = GetCaptionByKey("BW2BrowseSelectNone")
        Li.Add("", CaptionNone)
        Li.Sort()

        'set the translation cache field
        EditItem.Properties("Translation").ListItems = Li

        EditItem.Properties("Translation").Value = m_Translation
        EditItem.Host("InputTranslation").Enabled = True

        'set the translation format
        Li = New ListItems(False)
        ' The format list starts with three fixed entries, and the cached fields of the browsed
        ' business object are appended after them.
        Li.Add("Short", "Short")
        Li.Add("Medium", "Medium")
        Li.Add("Long", "Long")

        'The translation format should support fields with format 
        'ADD fields from BusinessObjectinfo with pattern [field] or [field,x] where x is 1..10
        Dim bi As IBrowseable = Nothing
        ' The BrowseGUID is resolved first as a business object group and then as a business
        ' object. If it is neither, bi stays Nothing and only the fixed formats are offered.
        If m_Prop.BrowseGUID <> "" Then
          'check if this is a bo or bg
          If p.ConfigurationInfo.BusinessObjectGroupInfos.Exists(m_Prop.BrowseGUID) Then
            bi = p.ConfigurationInfo.BusinessObjectGroupInfos(m_Prop.BrowseGUID)
          ElseIf p.ConfigurationInfo.BusinessObjectInfos.Exists(m_Prop.BrowseGUID) Then
            bi = p.ConfigurationInfo.BusinessObjectInfos(m_Prop.BrowseGUID)
          End If
        End If
        If Not bi Is Nothing Then
          ' A translation without "\" is a single translation, and only a BusinessObjectInfo, not
          ' a group, contributes fields. With "\" the translation is a chain, and the fields come
          ' from every business object on the last level of the translation tree.
          If InStr(m_Translation, "\") <= 0 Then
            'We have a single translation only its one of the current formats 
            'add it to the translationformat for this field
            If TypeOf bi Is BusinessObjectInfo Then
              'One of the business object translations or a direct businessobject itself
              'the User can use field/field,x[i] from the view of the current 
              AddCachedFields(DirectCast(bi, BusinessObjectInfo), Li)

            End If
          Else
            '025.882  TRANSLATION CACHE FIELD IS A CHAIN
            Dim bos As Long() = p.Cache.GetTranslationTree(m_Translation).GetLastLevelBOIDs
            For i As Integer = 0 To bos.GetUpperBound(0)
              Dim bit As BusinessObjectInfo
              bit = Nothing
              ' An ID that cannot be resolved is swallowed and skipped, so one unknown object does
              ' not abort the list.
              Try
                bit = p.ConfigurationInfo.BusinessObjectInfos(bos(i))
              Catch
              End Try
              If Not bit Is Nothing Then
                AddCachedFields(bit, Li)
              End If

            Next


          End If
        End If

        'Fill format
        EditItem.Properties("Format").ListItems = Li
        EditItem.Properties("Format").Value = m_TranslateFormat

        EditItem.Host("InputTranslateFormat").Enabled = True

        If EditItem.Properties.Exists("DropDownFormat") Then
          ' DropDownFormat gets a Clone of the same choices as Format rather than the same
          ' ListItems instance.
          EditItem.Properties("DropDownFormat").ListItems = DirectCast(Li.Clone(), Tools.ListItems)
          EditItem.Properties("DropDownFormat").Value = m_DropDownFormat
          Try
            EditItem.Host("InputDropDownFormat").Enabled = True
          Catch
          End Try
        End If
      Else
        EditItem.Properties("Translation").Value = ""
        EditItem.Host("InputTranslation").Enabled = False
        EditItem.Properties("Format").Value = ""
        EditItem.Properties("Format").ListItems = Nothing
        EditItem.Host("InputTranslateFormat").Enabled = False
        If EditItem.Properties.Exists("DropDownFormat") Then
          EditItem.Properties("DropDownFormat").Value = ""
          EditItem.Properties("DropDownFormat").ListItems = Nothing
          Try
            EditItem.Host("InputDropDownFormat").Enabled = False
          Catch
          End Try
        End If
      End If
    End Sub

    ''' <summary>
    ''' Splits the semicolon-separated CachedProperties and adds each name as "[{name}]". Names
    ''' already present as a key or caption are skipped, as are names ending in "_id" in any case.
    ''' For example, "Name;Customer_ID;City" adds "[{Name}]" and "[{City}]".
    ''' </summary>
    Private Sub AddCachedFields(ByVal bi As BusinessObjectInfo, ByVal Li As ListItems)
      For Each CachedField As String In Split(bi.CachedProperties, ";")
        If Not Li.CaptionExists("[{" & CachedField & "}]") AndAlso Not Li.KeyExists("[{" & CachedField & "}]") AndAlso Not CachedField.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) Then
          Li.Add("[{" & CachedField & "}]", "[{" & CachedField & "}]")
        End If
      Next

    End Sub


    Protected Overrides Sub OnGetLayoutStream(ByRef Writer As System.IO.BinaryWriter)
      ' This Int32 becomes the Version that OnSetLayoutStream reads when CustomLayoutVersion is
      ' above 8. It must match the highest Version branch there.
      Writer.Write(10)
      If m_PropFinder <> "" Then
        Writer.Write(m_PropFinder)
      ElseIf m_Prop IsNot Nothing Then
        Writer.Write(m_Prop.StreamPropertyFullName)
      Else
        Writer.Write("")
      End If
      ' Nothing is written as an empty string because BinaryWriter.Write(String) rejects a null
      ' reference.
      If Me.m_CaptionKey Is Nothing Then
        Writer.Write("")
      Else
        Writer.Write(Me.m_CaptionKey)
      End If
      ' The stored layout width is written, not the live m_CaptionWidth.
      Writer.Write(Me.m_LayoutCaptionWidth)

      If m_TranslateFormat Is Nothing Then
        Writer.Write("")
      Else
        Writer.Write(Me.m_TranslateFormat)
      End If
      If m_Translation Is Nothing Then
        Writer.Write("")
      Else
        Writer.Write(Me.m_Translation)
      End If
      Writer.Write(Me.m_ListAsDropDown)

      If m_SpecialBrowseGUID Is Nothing Then
        Writer.Write("")
      Else
        Writer.Write(Me.m_SpecialBrowseGUID)
      End If

      If m_ValueFormat Is Nothing Then
        Writer.Write("")
      Else
        Writer.Write(Me.m_ValueFormat)
      End If

      If m_SQLListItemsStatement Is Nothing Then
        Writer.Write("")
      Else
        Writer.Write(Me.m_SQLListItemsStatement)
      End If

      ' Mode is written as one byte and read back with ReadByte when Version is above 3.
      Writer.Write(CByte(m_Mode))
      If m_PasswordChar Is Nothing Then
        Writer.Write("")
      Else
        Writer.Write(Me.m_PasswordChar)
      End If


      Writer.Write(Me.AutoTrackDefaults)

      Writer.Write(Me.m_DropDownFormat)
      Writer.Write(Me.m_RequiresValue)
      Writer.Write(Me.m_LayoutEditOnce)
      Writer.Write(Me.m_RightAlign)
    End Sub

    ''' <summary>
    ''' Two version numbers gate the reads. CustomLayoutVersion decides the older fields, and the
    ''' stream Version exists only when CustomLayoutVersion is above 8; otherwise it stays 0. For
    ''' example, with CustomLayoutVersion 5 the method reads PropStr, the width, 100 skipped
    ''' strings, TranslateFormat, Translation and ListAsDropDown, and nothing more.
    ''' </summary>
    Protected Overrides Sub OnSetLayoutStream(ByRef Reader As System.IO.BinaryReader)
      Dim Version As Integer
      If CustomLayoutVersion > 8 Then
        Version = Reader.ReadInt32

      End If
      Dim PropStr As String = Reader.ReadString
      If Version > 0 Then
        m_CaptionKey = Reader.ReadString
      Else
        m_CaptionKey = ""

      End If
      m_LayoutCaptionWidth = Reader.ReadInt32
      ' The live caption width is reset to the width from the layout.
      m_CaptionWidth = m_LayoutCaptionWidth
      If Version < 2 Then
        ' When Version is below 2, a block of 100 strings is read only to move the reader past it.
        Dim s As String() = New String(99) {}
        For i As Integer = 0 To 99
          s(i) = Reader.ReadString
        Next

      End If
      ' Only CustomLayoutVersion values 1 to 3 carry an Enabled flag. Values 2 and 3 also carry an
      ' Int32 that is read and discarded.
      If CustomLayoutVersion > 0 AndAlso CustomLayoutVersion < 4 Then
        Me.Enabled = Reader.ReadBoolean 'Enabled
        If CustomLayoutVersion > 1 Then
          Dim i As Integer = Reader.ReadInt32 'Objectbardp mode
        End If
      End If

      If CustomLayoutVersion > 2 Then
        m_TranslateFormat = Reader.ReadString
        m_Translation = Reader.ReadString
        ' A translation with no format defaults to "Medium".
        If m_Translation.Trim <> "" AndAlso m_TranslateFormat = "" Then
          m_TranslateFormat = "Medium"
        End If
        ' Older formats used "[Name]". The first two replacements turn "[Name] [City,2]" into
        ' "[{Name}] [{City,2}]". The third replacement repairs "[{CurrentLanguage}]", which the
        ' first two had turned into "[{{CurrentLanguage}}]".
        If Version < 3 Then
          'Add {} to every cachefield
          m_TranslateFormat = Replace(m_TranslateFormat, "[", "[{")
          m_TranslateFormat = Replace(m_TranslateFormat, "]", "}]")
          m_TranslateFormat = Replace(m_TranslateFormat, "[{{CurrentLanguage}}]", "[{CurrentLanguage}]")
        End If

      End If
      If CustomLayoutVersion > 4 Then
        m_ListAsDropDown = Reader.ReadBoolean
      End If
      If CustomLayoutVersion > 5 Then
        m_SpecialBrowseGUID = Reader.ReadString
      End If

      If CustomLayoutVersion > 6 Then
        m_ValueFormat = Reader.ReadString
      End If

      If CustomLayoutVersion > 7 Then
        m_SQLListItemsStatement = Reader.ReadString
      End If
      If Version > 3 Then
        m_Mode = CType(Reader.ReadByte, Mode)
      End If
      If Version > 4 Then
        m_PasswordChar = Reader.ReadString
      End If
      If Version > 5 Then
        AutoTrackDefaults = Reader.ReadBoolean
      End If
      If Version > 6 Then
        m_DropDownFormat = Reader.ReadString
      End If
      ' An exact property name binds directly. Otherwise the name is kept in m_PropFinder, which
      ' OnFillEditProperties and OnGetLayoutStream prefer, and FindProperty resolves it.
      If Container.BusinessItem.Properties.Exists(PropStr) Then
        PropertyName = PropStr
      Else
        m_PropFinder = PropStr
        FindProperty()

      End If
      ' The caption is set after the property is bound. The remaining fields are still read in the
      ' order OnGetLayoutStream writes them.
      SetCaption()


      If Version > 7 Then
        RequiresValue = Reader.ReadBoolean
      End If

      If Version > 8 Then
        m_LayoutEditOnce = Reader.ReadBoolean
        ' The layout value and the live EditOnce are kept in step.
        EditOnce = m_LayoutEditOnce
      End If

      If Version > 9 Then
        m_RightAlign = Reader.ReadBoolean
      End If
      ' After reading, the control is marked at version 10, which matches what OnGetLayoutStream
      ' writes next.
      CustomLayoutVersion = 10
      AddMenuItems()


    End Sub


    Private Sub WriteSearchTextToText(ByVal Buf As System.Text.StringBuilder, ByVal Name As String)
      If Name <> "" Then
        Buf.Append(Name)
        Buf.Append(vbNewLine)
      End If
    End Sub
    ''' <summary>
    ''' The hashtable suppresses duplicates, so each column name is appended once per table.
    ''' </summary>
    Private Sub WriteSearchTextToColumn(ByVal Buf As System.Text.StringBuilder, ByVal ColName As String, ByVal Cols As System.Collections.Hashtable)
      If ColName <> "" AndAlso Not Cols.ContainsKey(ColName) Then
        Cols.Add(ColName, ColName)
        Buf.Append(ColName)
        Buf.Append(vbNewLine)
      End If

    End Sub
    ''' <summary>
    ''' Gathers the bound property name, the translation and the format strings as column entries,
    ''' and appends the browse GUID and SQL statement as plain text lines. TranslateFormat and
    ''' DropDownFormat share colHashRef, so an identical value appears only once.
    ''' </summary>
    Private Sub WriteSearchText()
      'BusinessPropertySearchColumn not possible to refer to entire business objects (DD 330), DropdownFormat 6017 or specialBrowseGUID 1123 numbers. 
      'If the Business item itself, any of it's $names or one of it's BOs plus a field name
      Dim buf As New System.Text.StringBuilder(500)
      Dim colHash As New System.Collections.Hashtable
      Dim colHashRef As New System.Collections.Hashtable
      Dim BoHash As New System.Collections.Hashtable

      If m_PropFinder <> "" Then
        WriteSearchTextToColumn(buf, m_PropFinder, colHash)
      ElseIf m_Prop IsNot Nothing Then
        WriteSearchTextToColumn(buf, m_Prop.StreamPropertyFullName, colHash)
      End If

      WriteSearchTextToColumn(buf, m_Translation, BoHash)
      WriteSearchTextToColumn(buf, m_TranslateFormat, colHashRef)
      WriteSearchTextToColumn(buf, m_DropDownFormat, colHashRef)

      WriteSearchTextToText(buf, m_SpecialBrowseGUID)
      WriteSearchTextToText(buf, m_SQLListItemsStatement)

    End Sub
    Protected Overrides Sub OnExportLayout(ByVal tw As System.Xml.XmlTextWriter, ByVal Context As BusinessObjects.ExportContext)
      ' Without an export context, nothing at all is written, not even the element.
      If Context Is Nothing Then Return
      tw.WriteStartElement("InputControl")
      ' The first matching case sets Type: Boolean gives 10, list items give 5 when ListStrict and
      ' 6 otherwise, a browse GUID gives 5 when ListAsDropDown and 8 otherwise, a password
      ' character gives 4, and anything else gives 1.
      If m_Prop IsNot Nothing AndAlso m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
        'Checkbox
        tw.WriteAttributeString("Type", "10")
      ElseIf m_Prop IsNot Nothing AndAlso Not m_Prop.ListItems Is Nothing AndAlso m_Prop.ListItems.Count > 0 Then
        'Picklist
        If m_Prop.ListStrict Then
          tw.WriteAttributeString("Type", "5")
        Else
          tw.WriteAttributeString("Type", "6")
        End If
      ElseIf m_Prop IsNot Nothing AndAlso m_Prop.BrowseGUID <> "" Then
        If ListAsDropDown Then
          'Picklist 
          tw.WriteAttributeString("Type", "5")
        Else
          'Browsebutton
          tw.WriteAttributeString("Type", "8")
        End If
      ElseIf PasswordChar <> "" Then
        tw.WriteAttributeString("Type", "4")
      Else
        tw.WriteAttributeString("Type", "1") 'Input

      End If

      ' The base attributes are written after Type and inside the same element, so they must be
      ' written before WriteEndElement.
      MyBase.WriteControlAttributes(tw, Context)

      tw.WriteAttributeString("CaptionHAlign", CStr(ToWebHorizontalAlignment(Me.Alignment)))

      If ValueFormat <> "" Then
        tw.WriteAttributeString("Format", ValueFormat)
      End If
      Dim CName As String = ""
      If m_Prop IsNot Nothing Then
        ' The OpenImage attribute is written only when a bound property returns a non-empty icon
        ' name.
        CName = m_Prop.GetContenTypeIconName
      End If
      If CName <> "" Then
        tw.WriteAttributeString("OpenImage", CName)
      End If
      tw.WriteEndElement()
    End Sub
    Protected Overrides Sub OnResize(ByRef Position As System.Drawing.Point, ByRef NewSize As System.Drawing.Size)
      ' The requested height is replaced by the skin's base height, so the control cannot be
      ' resized vertically.
      NewSize.Height = Me.Skin.ControlSkin.ControlBaseHeight 'forces correct height
      If m_Input IsNot Nothing Then
        Dim r As Rectangle = Rect

        'Offset by CaptionWidth
        r.X += m_CaptionWidth + m_LeftOffset + 2
        r.Width -= (m_CaptionWidth + m_LeftOffset + 2 + m_RightOffset)
        r.Intersect(Container.GetRectangle)

        Dim um As Integer = m_UpperOffset
        ' Fonts of 8.25 points or smaller move the input down by one extra pixel.
        If Skin.ControlSkin.Font.SizeInPoints <= 8.25 Then
          um += 1
        End If
        ' The vertical position comes from PositionInContainer plus the page rows area, not from
        ' r.Y, while the height is shortened by the upper offset.
        m_Input.Location = New Point(r.X, PositionInContainer.Y + Container.PageRowsAreaHeight + um)
        m_Input.Size = New Size(r.Width, r.Height - m_UpperOffset)

      End If
      ' SetRightAlign runs even when there is no inner input.
      SetRightAlign()

    End Sub


  End Class
End Namespace
