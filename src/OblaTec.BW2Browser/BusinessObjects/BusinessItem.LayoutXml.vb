' Lets a business item call same-named methods on its extenders through reflection, show its lock
' state in the host's history, export layouts and property values as XML strings, and rewrite
' captions by trailing caption numbers after layout. CallOnLayout runs OnLayout, which sets
' m_MyOnShow and refreshes the lock entry, then the extenders' OnLayout, then
' ConvertToMultiLanguage. CallOnLayoutComplete follows the same hook-then-extenders order and then
' syncs the UI, recomputes container heights and raises VisibleChanged. Each exporter creates and
' shows a temporary item, writes through an XmlTextWriter into a StringWriter, and closes writers
' and item in Finally blocks. The caption helpers map names through
' Portal.Translation.CaptionNumbers.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports System.ComponentModel
Imports System.windows.Forms
Imports System.IO
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Xml
Imports System.ServiceProcess
Imports OblaTec.BW2Global

Namespace BusinessObjects


  Partial Public Class BusinessItem
    Implements IDisposable
    Implements IntelliSensePropertyProvider
    Implements IProgressBarProvider
    Implements IControlDataProvider

    ''' <summary>
    ''' Plain wrapper around m_Silent.
    ''' </summary>
    Public Property Silent As Boolean
      Get
        Return m_Silent
      End Get
      Set(ByVal Value As Boolean)
        m_Silent = Value
      End Set
    End Property

    ''' <summary>
    ''' Raised with True as the last step of CallOnLayoutComplete.
    ''' </summary>
    Friend Event VisibleChanged As VisibleChangedEventHandler

#Region "ItemExtenders"


    ''' <summary>
    ''' Invokes the ItemExtenders
    ''' </summary>
    ''' <param name="methodname">Methodname</param>
    ''' <param name="args">arguments</param>
    ''' <returns>all return values from invoked methods as array</returns>
    Public Function InvokeItemExtenderMethod(ByVal methodname As String, ByVal ParamArray args() As Object) As Object()
      If m_Extenders Is Nothing Then
        Return Nothing
      Else
        Return InvokeItemExtenderMethodInternal(methodname, args)
      End If
    End Function

    ''' <summary>
    ''' Extenders run in list order, and args go straight to Invoke, so their count and types must
    ''' suit each extender's method. An extender whose call throws is skipped and the loop
    ''' continues. A BW2CancelledException is the one exception both handlers let through to the
    ''' caller.
    ''' </summary>
    Private Function InvokeItemExtenderMethodInternal(ByVal methodname As String, ByVal args() As Object) As Object()

      If m_Extenders Is Nothing Then
        Return Nothing
      End If

      ' Stays Nothing until the first successful call, so callers get Nothing rather than an empty
      ' array when no extender had the method.
      Dim returnValues As ArrayList

      Try

        Dim Result As Object
        Dim Method As MethodInfo
        For Each Extender As BusinessItemExtender In m_Extenders

          Method = Nothing
          ' GetMethod matches by name only, so an extender with overloads of that name throws
          ' here; that extender is skipped and the loop goes on with the next one.
          Try
            ' Public and non-public instance methods are both matched, so an extender may
            ' implement the hook as a Private or Protected method.
            Method = Extender.GetType.GetMethod(methodname, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.FlattenHierarchy Or BindingFlags.Instance Or BindingFlags.InvokeMethod)
          Catch ex As AmbiguousMatchException
            Method = Nothing
          End Try

          If Method IsNot Nothing Then
            Try
              Result = Method.Invoke(Extender, args)

              ' ReturnType of a Sub is System.Void rather than Nothing, so a Sub also adds an
              ' entry here, holding Nothing. Two extenders with Sub OnLayout therefore yield a
              ' two-element array of Nothing.
              If Method.ReturnType IsNot Nothing Then
                If returnValues Is Nothing Then
                  returnValues = New ArrayList
                End If
                returnValues.Add(Result)
              End If
            Catch ex As Exception When Not TypeOf ex Is BW2CancelledException
            End Try
          End If
        Next

        ' If the outer handler swallows an exception, the function falls through without a Return
        ' and yields Nothing.
        If returnValues IsNot Nothing Then
          Return returnValues.ToArray

        Else
          Return Nothing
        End If
      Catch ex As Exception When Not TypeOf ex Is BW2CancelledException
      End Try


    End Function


    ''' <summary>
    ''' Invokes the static Method in the current BusinessItem
    ''' </summary>
    ''' <param name="boi">Business Object to get extenders</param>
    Public Shared Function InvokeItemExtenderSharedMethod(ByVal boi As BusinessObjectInfo, ByVal methodname As String, ByVal ParamArray args() As Object)
      ' Works on extender types rather than instances, so no BusinessItem is needed. Each type is
      ' wrapped in a ReflectionInfo bound to the current portal. Any exception for one type is
      ' swallowed, so a failing extender never stops the rest. The function has no Return and
      ' gives the caller Nothing.
      Dim extenders As List(Of Type) = BusinessItems.GetItemExtenderTypes(boi)
      If extenders IsNot Nothing Then
        Dim currentPortal As OblaTec.BW2Browser.Portal = OblaTec.BW2Browser.Portal.CurrentInstance
        Dim ri As ReflectionInfo
        For Each e As Type In extenders
          Try
            ri = New ReflectionInfo(e, currentPortal, methodname, args)
            ri.CallRecursive()
          Catch ex As Exception
          End Try
        Next
      End If
    End Function


    ''' <summary>
    ''' Invokes the static Method in the current BusinessItem
    ''' </summary>
    ''' <param name="boi">Business Object to get extenders</param>
    Public Shared Function InvokeItemExtenderSharedMethodInvokeAll(ByVal boi As BusinessObjectInfo, ByVal callOrderInverse As Boolean, ByVal methodname As String, ByVal ParamArray args() As Object)
      ' Same loop as InvokeItemExtenderSharedMethod, but it calls ForceInvokeAll and passes
      ' callOrderInverse through unchanged to ReflectionInfo.
      Dim extenders As List(Of Type) = BusinessItems.GetItemExtenderTypes(boi)
      If extenders IsNot Nothing Then
        Dim currentPortal As OblaTec.BW2Browser.Portal = OblaTec.BW2Browser.Portal.CurrentInstance
        Dim ri As ReflectionInfo
        For Each e As Type In extenders
          Try
            ri = New ReflectionInfo(e, currentPortal, methodname, args)
            ri.ForceInvokeAll(callOrderInverse)
          Catch ex As Exception
          End Try
        Next
      End If
    End Function

#End Region

#Region "Layout XML"

    ''' <summary>
    ''' m_MyOnShow is set before the lock state is refreshed, and the global "OnLayout" event is
    ''' raised after it. CallOnLayout calls this before the extenders get their own OnLayout.
    ''' </summary>
    Protected Overridable Sub OnLayout()
      m_MyOnShow = True
      UpdateLockState()
      RaiseBW2GlobalEvent("OnLayout")
    End Sub

    ''' <summary>
    ''' Only forwards the hide notification as the global "OnHide" event.
    ''' </summary>
    Protected Overridable Sub OnHide() Implements IControlDataProvider.OnHide
      RaiseBW2GlobalEvent("OnHide")
    End Sub

    ''' <summary>
    ''' Marshals the work onto the WinForms UI thread when called from another thread, because the
    ''' internal routine writes entries into the Host's history.
    ''' </summary>
    Friend Sub UpdateLockState()
      If Not Application.OnWinFormsUIThread Then
        Application.Invoke(New MethodInvoker(AddressOf UpdateLockStateInternal), Nothing)
      Else
        UpdateLockStateInternal()
      End If
    End Sub

    Private Sub UpdateLockStateInternal()

      ' The lock entry is shown only for a visible item that is locked and not reserved. In every
      ' other case a released entry is posted, and only if a lock entry was shown earlier.
      If Visible AndAlso Not m_Reserved AndAlso m_Locked Then


        ' Lock details are queried once and cached in m_itemlockedby_ht. A failed query leaves the
        ' cache Nothing, so the next call queries again, and this call falls back to the generic
        ' ItemLocked caption.
        If m_itemlockedby_ht Is Nothing Then
          Try
            ' Only row 0 of the joined session and lock rows is read.
            Dim locks As OblaTec.BW2Browser.Tools.Table = GetTable("SELECT * FROM tbw2Sessions INNER JOIN tbw2ItemsLocks ON Session_Guid = ItemLock_Session_Guid WHERE ItemLock_Item_ID=" & ID)
            ' Keys compare case-insensitively. Dictionary.Add throws on a duplicate column name,
            ' and the catch then drops the whole table.
            Dim ht As IDictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)

            Dim value As Object
            Dim CacheText As String
            With locks.Columns
              For i As Integer = 0 To .Count - 1
                value = locks.GetValue(0, i)
                ht.Add(.Column(i).Name, value)
                ' A string value that is also a cache key is replaced by its medium cache text.
                ' The raw value stays available under "Original." plus the column name. For a
                ' column Session_X holding a cached key k, ht("Session_X") becomes the cache text
                ' and ht("Original.Session_X") keeps k.
                If .Column(i).DataType = DataTypeEnum.tString OrElse .Column(i).DataType = DataTypeEnum.tString Then
                  If Portal.Cache.CacheExists(value) Then
                    CacheText = Portal.Cache.GetItemTextMedium(value)
                    ht(.Column(i).Name) = CacheText
                  End If
                End If
                ht.Add("Original." & .Column(i).Name, value)

              Next
            End With
            m_itemlockedby_ht = ht
          Catch ex As Exception
            m_itemlockedby_ht = Nothing
          End Try
        End If

        If m_itemlockedby_ht IsNot Nothing Then
          ' ReplaceSQL fills the ItemLockedByText caption with values from the cached table. Every
          ' branch here uses the same history key "BW2Locked".
          Host.AddHistoryEntry("BW2Locked", ReplaceSQL(GetCaptionByKey("ItemLockedByText"), False, m_itemlockedby_ht))
        Else
          Host.AddHistoryEntry("BW2Locked", GetCaptionByKey("ItemLocked"))
        End If

      Else
        ' Only this branch checks Host for Nothing; the locked branch above expects a Host to
        ' exist.
        If Host IsNot Nothing AndAlso Host.HasHistoryEntry("BW2Locked") Then
          Host.AddHistoryEntry("BW2Locked", GetCaptionByKey("ItemReleased"), "actioninfo")
        End If
      End If

    End Sub

    ''' <summary>
    ''' Builds a temporary browse item for the business object, shows it, and exports the FormHost
    ''' controls found on the first page of its first control container, under a BW2BrowseLayout
    ''' root. Writers and the browse item are closed in Finally, after the return string has already
    ''' been taken.
    ''' </summary>
    Protected Shared Function ExportBrowseLayoutToXML(ByVal ActionMenuItem As SharedActions.ActionMenuItem, ByVal ItemID As Long, ByVal BOInfo As BusinessObjectInfo) As String

      Dim sw As New System.IO.StringWriter
      Dim tw As New XmlTextWriter(sw)

      Dim bi As BrowseItem = Nothing

      Try


        Dim itemGuid As String = BOInfo.GUID
        ' When the BOInfo setting under this fixed key is True, the GUID is taken from the
        ' specific item ID instead of the business object's own GUID. The same choice is repeated
        ' in the other exporters below.
        If (BOInfo("7bab845a-7270-4a6e-8b33-0b16bb2a8482") = True) Then
          itemGuid = BOInfo.Portal.GetItemGUIDbyID(ItemID)
        End If

        bi = BOInfo.Portal.Application.StartItem.CreateBrowseItem

        bi.SetBrowseGUID(itemGuid)

        ' The item is shown before its Host and page controls are read.
        bi.Show(True)

        'We export everything
        tw.Indentation = 2
        tw.IndentChar = CChar(" ")
        tw.Formatting = Formatting.Indented

        ' WriteRaw emits the declaration text exactly as written, instead of a declaration
        ' produced by the writer.
        tw.WriteRaw("<?xml version=""1.0"" encoding=""UTF-8"" ?>")

        tw.WriteStartElement("BW2BrowseLayout")
        ' A fixed attribute value written on every browse export.
        tw.WriteAttributeString("Buttons", "7")


        ' ExportLayout implementations receive this one context, set for Web output with page
        ' numbering starting at 1.
        Dim ec As New ExportContext
        ec.Type = ExportContext.ExportType.Web
        ec.PageUniqueNumber = 1

        ' Any control on that page that is not a FormHost is skipped.
        Dim Controls As PageControls = bi.Host.ControlContainers(0).Page.Controls
        For i As Integer = 0 To Controls.Count - 1
          If TypeOf Controls(i) Is FormHost Then
            Controls(i).ExportLayout(tw, ec)
          End If

        Next

        tw.WriteEndElement()

        Return sw.ToString

      Finally
        ' The XML writer is closed before the StringWriter it writes into.
        If tw IsNot Nothing Then
          tw.Close()
        End If
        If sw IsNot Nothing Then
          sw.Close()
        End If
        If bi IsNot Nothing Then
          bi.Close()
          bi = Nothing
        End If
      End Try

    End Function

    ''' <summary>
    ''' Creates the item from the chosen GUID, shows it, and delegates to ExportItemLayoutToXML. The
    ''' item is closed in Finally even when the export throws.
    ''' </summary>
    Protected Shared Function ExportLayoutToXML(ByVal ActionMenuItem As SharedActions.ActionMenuItem, ByVal ItemID As Long, ByVal BOInfo As BusinessObjectInfo) As String
      Dim bi As BusinessItem = Nothing
      Try


        Dim itemGuid As String = BOInfo.GUID
        If (BOInfo("7bab845a-7270-4a6e-8b33-0b16bb2a8482") = True) Then
          itemGuid = BOInfo.Portal.GetItemGUIDbyID(ItemID)
        End If

        bi = BOInfo.Portal.CreateItem(itemGuid, True)

        bi.Show(True)

        Return ExportItemLayoutToXML(ActionMenuItem, bi)
      Finally
        If bi IsNot Nothing Then
          bi.Close()
          bi = Nothing
        End If
      End Try
    End Function

    ''' <summary>
    ''' Wraps whatever OnExportLayout writes in a BW2Layout root. Subclasses that override
    ''' OnExportLayout change the content without changing this wrapper.
    ''' </summary>
    Private Shared Function ExportItemLayoutToXML(ByVal ActionMenuItem As SharedActions.ActionMenuItem, ByVal BItem As BusinessItem) As String




      Dim sw As New System.IO.StringWriter
      Dim tw As New XmlTextWriter(sw)
      Try
        'We export everything
        tw.Indentation = 2
        tw.IndentChar = CChar(" ")
        tw.Formatting = Formatting.Indented

        tw.WriteRaw("<?xml version=""1.0"" encoding=""UTF-8"" ?>")

        tw.WriteStartElement("BW2Layout")

        Dim ec As New ExportContext
        ec.Type = ExportContext.ExportType.Web
        ec.PageUniqueNumber = 1

        BItem.OnExportLayout(tw, ec)
        tw.WriteEndElement()

        Return sw.ToString

      Finally
        If tw IsNot Nothing Then
          tw.Close()
        End If
        If sw IsNot Nothing Then
          sw.Close()
        End If
      End Try

    End Function
    ''' <summary>
    ''' Takes its layout from Host.GetLayoutXML on an item of the current portal, so its output has
    ''' no BW2Layout root from this file.
    ''' </summary>
    Public Shared Function ExportLayoutToXML(ByVal BOGUID As String) As String
      Dim bi As BusinessItem = Nothing
      Try
        bi = OblaTec.BW2Browser.Portal.CurrentInstance.CreateItem(BOGUID, True)
        bi.Show(True)
        Return bi.Host.GetLayoutXML

      Finally
        If bi IsNot Nothing Then
          bi.Close()
          bi = Nothing
        End If
      End Try

    End Function


    ''' <summary>
    ''' A BrowseContext carrying the GUID is attached before Show. It is cleared again before Close
    ''' in the Finally block.
    ''' </summary>
    Public Shared Function ExportBrowseLayoutToXML(ByVal BOGUID As String) As String
      Dim bi As BrowseItem = Nothing
      Try
        Dim bc As New BrowseContext
        bc.BrowseGuid = BOGUID
        bi = OblaTec.BW2Browser.Application.CurrentInstance.StartItem.CreateBrowseItem()
        bi.SetBrowseGUID(bc.BrowseGuid)
        bi.BrowseContext = bc
        bi.Show(True)
        Dim fh As FormHost = bi.Host
        ' Prefers the FormHost registered as "FormHostMain" and falls back to the item's Host when
        ' no such name exists.
        If bi.Host.ControlNames.ContainsKey("FormHostMain") Then
          fh = DirectCast(bi.Host("FormHostMain"), FormHost)
        End If
        Return fh.GetBrowseLayoutXML

      Finally
        If bi IsNot Nothing Then
          bi.BrowseContext = Nothing
          bi.Close()
          bi = Nothing
        End If
      End Try

    End Function

    ''' <summary>
    ''' Default export writes the Host's layout; subclasses may override it to add or replace
    ''' content.
    ''' </summary>
    Public Overridable Sub OnExportLayout(ByVal tw As XmlTextWriter, ByVal Context As ExportContext)
      Host.ExportLayout(tw, Context)
    End Sub

    ''' <summary>
    ''' Default per-control export delegates to the control itself.
    ''' </summary>
    Public Overridable Sub OnExportControlLayout(ByVal tw As XmlTextWriter, ByVal Control As OblaTec.BW2Browser.Forms.Control, ByVal Context As ExportContext)
      Control.ExportLayout(tw, Context)
    End Sub

    ''' <summary>
    ''' Writes only metadata: one Property element per BOInfo.PropertyInfos entry, with Name and
    ''' DataType and no values, under BusinessItem/Properties. No item is opened.
    ''' </summary>
    Protected Shared Function ExportBOInfoToXML(ByVal ActionMenuItem As SharedActions.ActionMenuItem, ByVal ItemID As Long, ByVal BOInfo As BusinessObjectInfo) As String

      Dim itemGuid As String = BOInfo.GUID
      If (BOInfo("7bab845a-7270-4a6e-8b33-0b16bb2a8482") = True) Then
        itemGuid = BOInfo.Portal.GetItemGUIDbyID(ItemID)
      End If

      Dim sw As New System.IO.StringWriter
      Dim tw As New XmlTextWriter(sw)
      Try
        'We export everything
        tw.Indentation = 2
        tw.IndentChar = CChar(" ")
        tw.Formatting = Formatting.Indented

        tw.WriteRaw("<?xml version=""1.0"" encoding=""UTF-8"" ?>")

        tw.WriteStartElement("BusinessItem")
        tw.WriteStartElement("Properties")
        For i As Integer = 0 To BOInfo.PropertyInfos.Count - 1
          Dim pdi As Infos.PropertyInfo = BOInfo.PropertyInfos(i)
          tw.WriteStartElement("Property")
          tw.WriteAttributeString("Name", pdi.Name)
          tw.WriteAttributeString("DataType", pdi.DataType)
          tw.WriteEndElement()
        Next
        tw.WriteEndElement()


        tw.WriteEndElement()

        Return sw.ToString
      Finally
        If tw IsNot Nothing Then
          tw.Close()
        End If
        If sw IsNot Nothing Then
          sw.Close()
        End If
      End Try

    End Function

    ''' <summary>
    ''' Opens the real item by ID and exports its current property values. Properties whose names
    ''' start with "Item_" come first, then all others. For properties Name, Item_ID and Item_Title,
    ''' the output order is Item_ID, Item_Title, Name; within each group the order of GetProperties
    ''' is kept.
    ''' </summary>
    Protected Shared Function ExportBItemToXML(ByVal ActionMenuItem As SharedActions.ActionMenuItem, ByVal ItemID As Long, ByVal BOInfo As BusinessObjectInfo) As String
      Dim bi As BusinessItem = Nothing
      Try

        Dim itemGuid As String = BOInfo.GUID
        If (BOInfo("7bab845a-7270-4a6e-8b33-0b16bb2a8482") = True) Then
          itemGuid = BOInfo.Portal.GetItemGUIDbyID(ItemID)
        End If

        bi = BOInfo.Portal.OpenItem(ItemID, BOInfo.ID)

        Dim sw As New System.IO.StringWriter
        Dim tw As New XmlTextWriter(sw)
        Try
          'We export everything
          tw.Indentation = 2
          tw.IndentChar = CChar(" ")
          tw.Formatting = Formatting.Indented

          tw.WriteRaw("<?xml version=""1.0"" encoding=""UTF-8"" ?>")

          tw.WriteStartElement("BusinessItem")
          tw.WriteStartElement("Properties")

          Dim Props() As BusinessProperty = bi.Properties.GetProperties
          For Each p As BusinessProperty In Props
            If p.Name.StartsWith("Item_") = True Then

              tw.WriteStartElement("Property")
              tw.WriteAttributeString("Name", p.Name)
              tw.WriteAttributeString("DataType", p.DataType)
              ' Nothing becomes an empty Value attribute. tBinary and tBytes get no Value
              ' attribute at all.
              If p.Value Is Nothing Then
                tw.WriteAttributeString("Value", "")
              Else
                Select Case p.DataType
                  Case BusinessProperty.BusinessPropertyDataTypeEnum.tBinary : Exit Select
                  Case BusinessProperty.BusinessPropertyDataTypeEnum.tBytes : Exit Select
                  ' CInt converts True to -1 and False to 0, so booleans export as "-1" and "0".
                  Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean : tw.WriteAttributeString("Value", CInt(p.Value)) : Exit Select
                  ' Dates use a 24-hour clock with no fractional seconds.
                  Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate : tw.WriteAttributeString("Value", Format(CDate(p.Value), "yyyy-MM-dd HH:mm:ss")) : Exit Select
                  Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal : tw.WriteAttributeString("Value", CDec(p.Value)) : Exit Select
                  ' CLng rounds a fractional value half to even, so 2.5 exports as "2" and 3.5 as
                  ' "4".
                  Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tID, BusinessProperty.BusinessPropertyDataTypeEnum.tColor : tw.WriteAttributeString("Value", CLng(p.Value)) : Exit Select
                  Case Else : tw.WriteAttributeString("Value", p.Value) : Exit Select
                End Select
              End If
              tw.WriteEndElement()
            End If
          Next
          ' A second GetProperties call feeds the pass with the inverted prefix test; the value
          ' conversion repeats the first pass exactly.
          Dim Props2() As BusinessProperty = bi.Properties.GetProperties
          For Each p As BusinessProperty In Props2 'Props2 = zweimaliger Aufruf von getProperties
            If p.Name.StartsWith("Item_") = False Then

              tw.WriteStartElement("Property")
              tw.WriteAttributeString("Name", p.Name)
              tw.WriteAttributeString("DataType", p.DataType)
              If p.Value Is Nothing Then
                tw.WriteAttributeString("Value", "")
              Else
                Select Case p.DataType
                  Case BusinessProperty.BusinessPropertyDataTypeEnum.tBinary : Exit Select
                  Case BusinessProperty.BusinessPropertyDataTypeEnum.tBytes : Exit Select
                  Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean : tw.WriteAttributeString("Value", CInt(p.Value)) : Exit Select
                  Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate : tw.WriteAttributeString("Value", Format(CDate(p.Value), "yyyy-MM-dd HH:mm:ss")) : Exit Select
                  Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal : tw.WriteAttributeString("Value", CDec(p.Value)) : Exit Select
                  Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tID, BusinessProperty.BusinessPropertyDataTypeEnum.tColor : tw.WriteAttributeString("Value", CLng(p.Value)) : Exit Select
                  Case Else : tw.WriteAttributeString("Value", p.Value) : Exit Select
                End Select
              End If
              tw.WriteEndElement()
            End If
          Next
          ' Closes Properties, then the BusinessItem root.
          tw.WriteEndElement()
          tw.WriteEndElement()

          Return sw.ToString
        Finally
          If tw IsNot Nothing Then
            tw.Close()
          End If
          If sw IsNot Nothing Then
            sw.Close()
          End If
        End Try

      Finally
        ' Runs after the inner Finally has closed both writers, so the opened item outlives the
        ' XML writing.
        If bi IsNot Nothing Then
          bi.Close()
          bi = Nothing
        End If
      End Try
    End Function

    ''' <summary>
    ''' If OnLayout throws, the extenders' OnLayout is skipped and the exception is traced.
    ''' ConvertToMultiLanguage still runs either way.
    ''' </summary>
    Friend Sub CallOnLayout()

      Try

        OnLayout()
        InvokeItemExtenderMethod("OnLayout")

      Catch ex As Exception
        Portal.Trace.BW2Trace(ex, Me)

      End Try

      ConvertToMultiLanguage()

    End Sub

    ''' <summary>
    ''' This routine sets the correct multilanguage captions after the layout has been set from BusinessObjektInfo.BrowseLayout resp.. InputLayout.
    ''' </summary>
    Private Sub ConvertToMultiLanguage()
      ' The whole pass sits in one catch that swallows errors, so a failure in the container part
      ' stops the remaining containers. Single controls have their own inner catch.
      Try
        If Me.Host Is Nothing Then
          Return
        End If
        For Each c As OblaTec.BW2Browser.Forms.Control In Me.Host.GetControls()

          ' A property control inside a CaptionControl is skipped here.
          If TypeOf c Is OblaTec.BW2Browser.Forms.IPropertyControl AndAlso TypeOf c.Parent Is Controls.CaptionControl Then
            Continue For
          End If

          If TypeOf c Is OblaTec.BW2Browser.Forms.IPropertyControl Then
            Try

              Dim captionControl As OblaTec.BW2Browser.Forms.IPropertyControl = CType(c, OblaTec.BW2Browser.Forms.IPropertyControl)
              Dim configuredPropertyName As String = captionControl.ConfiguredPropertyName
              ' Names ending in "[{currentlanguage}]" and controls without a configured name are
              ' left unchanged.
              If configuredPropertyName Is Nothing OrElse configuredPropertyName.EndsWith("[{currentlanguage}]", StringComparison.InvariantCultureIgnoreCase) Then
                Continue For
              End If

              ' Tag(2) holds "CaptionControl:" plus the original key once a control has been
              ' converted, so a repeated pass starts from the original key. An empty tag means the
              ' current PropertyName is used. Any other tag leaves the key "", which
              ' GetCustomizedCaptionName answers with Nothing, so the control is left alone.
              Dim OldCaptionControlLayoutTag As String = c.Tag(2)
              Dim Old_PropertyName_or_CaptionKey As String = ""

              If OldCaptionControlLayoutTag.StartsWith("CaptionControl:") Then
                Old_PropertyName_or_CaptionKey = OldCaptionControlLayoutTag.Substring("CaptionControl:".Length)
              ElseIf OldCaptionControlLayoutTag = "" Then
                Old_PropertyName_or_CaptionKey = captionControl.PropertyName
              End If

              ' Three outcomes: a name renames the control, "" hides it, and Nothing leaves it
              ' unchanged.
              Dim New_PropertyName As String = Me.GetCustomizedCaptionName(Old_PropertyName_or_CaptionKey)

              If New_PropertyName <> "" Then

                captionControl.PropertyName = New_PropertyName

                'Macht die CurrentCaption anhand des Spaltennamens: ist die Spalte gecustomized, muss die Captionkey, nicht die Property zur Captionbildung herangezogen werden

                Dim New_CaptionKey As String = New_PropertyName
                ' Read through reflection; a control without a public CaptionKey property keeps
                ' New_PropertyName as its caption key.
                Dim pi As System.Reflection.PropertyInfo = c.GetType().GetProperty("CaptionKey")

                If pi IsNot Nothing Then
                  New_CaptionKey = CStr(pi.GetValue(c, Nothing))
                  If New_CaptionKey <> "" Then
                    ' GetCustomizedCaptionKey may return "" or Nothing. Both compare equal to ""
                    ' in VB, so the caption below is then left unchanged.
                    New_CaptionKey = GetCustomizedCaptionKey(New_CaptionKey)
                  Else
                    New_CaptionKey = New_PropertyName
                  End If
                End If


                If New_CaptionKey <> "" Then
                  captionControl.CurrentCaption = Me.GetCustomizedCaptionByKey(New_CaptionKey)


                End If

                'neu die captioncontrol layout tag fuer export setzen.
                If configuredPropertyName.EndsWith("[{currentlanguage}]", StringComparison.InvariantCultureIgnoreCase) Then
                  c.LayoutTag(2) = "CaptionControl:"
                Else
                  ' Stores the original key, not the new one, which keeps repeated conversions
                  ' starting from the same source.
                  c.LayoutTag(2) = "CaptionControl:" & Old_PropertyName_or_CaptionKey
                End If

              ElseIf New_PropertyName IsNot Nothing Then
                ' The caption number is not among CaptionNumbers, so the control is hidden and the
                ' controls below it are moved up.
                c.HideWithRearrangeControlsBelow()
              End If
            Catch ex As Exception
            End Try
          End If
        Next

        '''''''''''''''''''''''''''''''''''''
        'Container-Title
        '''''''''''''''''''''''''''''''''''''
        Dim containers() As Forms.ControlContainer = Host.GetContainers()
        ' Only Forms.Container instances are handled: first their page captions, then their
        ' collapsed caption.
        For Each cc As Forms.ControlContainer In containers
          If TypeOf cc Is Forms.Container Then
            Dim c As Forms.Container = CType(cc, Forms.Container)

            For i As Integer = 0 To c.Pages.Count - 1
              Dim p As Page = c.Pages(i)
              ' Pages use the same three-way result. A name sets CurrentCaption and leaves
              ' CaptionKey unchanged. "" hides the page and marks it with m_SetByCode. Nothing
              ' leaves the page untouched.
              Dim Name As String = GetCustomizedCaptionName(p.CaptionKey)
              If Name <> "" Then
                Name = GetCustomizedCaptionByKey(Name)
                If Name <> "" Then
                  p.CurrentCaption = Name
                End If
              ElseIf Name IsNot Nothing Then
                p.Visible = False
                p.m_SetByCode = True
              End If
            Next

            Dim ctrlLayoutTag As String, New_PropertyName As String
            ' Containers use the same "CaptionControl:" tag scheme as the controls above.
            Dim Old_PropertyName_or_CaptionKey As String = c.m_Tags(2)
            If Old_PropertyName_or_CaptionKey Is Nothing Then Old_PropertyName_or_CaptionKey = ""

            New_PropertyName = ""
            If Old_PropertyName_or_CaptionKey.StartsWith("CaptionControl:") Then
              Old_PropertyName_or_CaptionKey = Old_PropertyName_or_CaptionKey.Substring("CaptionControl:".Length)
              New_PropertyName = GetCustomizedCaptionName(Old_PropertyName_or_CaptionKey)

            ElseIf Old_PropertyName_or_CaptionKey = "" Then
              Old_PropertyName_or_CaptionKey = c.CollapsedCaptionKey  'propertyname als captionkey
              ctrlLayoutTag = ""
              New_PropertyName = GetCustomizedCaptionName(Old_PropertyName_or_CaptionKey)

            End If

            ' The collapsed caption key is renamed and its text resolved, and the original key is
            ' saved in the tag for later passes.
            If New_PropertyName <> "" Then
              c.CollapsedCaptionKey = New_PropertyName
              New_PropertyName = GetCustomizedCaptionByKey(New_PropertyName)

              If New_PropertyName <> "" Then
                c.m_CurrentCollapsedCaption = New_PropertyName
              End If
              c.m_Tags(2) = "CaptionControl:" & Old_PropertyName_or_CaptionKey


            ElseIf New_PropertyName IsNot Nothing Then
              c.Visible = False
            End If

          End If
        Next
      Catch ex As Exception
      End Try
    End Sub

    ''' <summary>
    ''' Returns the caption text when the key exists. Otherwise, a key ending in two digits falls
    ''' back to the base key plus "00", followed by a space and the upper-cased culture code for
    ''' that language number. Example: "Caption07" is missing and "Caption00" has text T, so the
    ''' result is T, a space, and the culture code of language 7. Any other key comes back
    ''' unchanged.
    ''' </summary>
    Public Function GetCustomizedCaptionByKey(ByVal key As String) As String
      Dim currentLanguage As Integer = 0
      If CaptionExists(key) Then
        key = GetCaptionByKey(key)
      Else
        ' Length above 2 ensures at least one character remains before the two digits.
        If key.Length > 2 AndAlso Integer.TryParse(key.Substring(key.Length - 2, 2), currentLanguage) Then
          Dim k1 As String = key.Substring(0, key.Length - 2)
          If CaptionExists(k1 & "00") Then
            Dim LanguageCultureCode As String = Portal.User.GetLanguageCultureCode(currentLanguage)
            key = String.Concat(GetCaptionByKey(k1 & "00"), " ", LanguageCultureCode.ToUpper(System.Globalization.CultureInfo.InvariantCulture))
          End If

        End If

      End If

      Return key

    End Function

    ''' <summary>
    ''' Maps a trailing caption number through CaptionNumbers. "Description03" gives nr 3; if
    ''' CaptionNumbers(2) is 5, the result is "Description05", and if it is 3 the name is returned
    ''' as is. Zero or a number past the array's end gives "". A name with no trailing digits gives
    ''' Nothing.
    ''' </summary>
    Public Function GetCustomizedCaptionKey(ByVal name As String) As String
      If name = "" Then Return Nothing
      ' The lazy prefix lets the greedy group take every trailing digit: "Cap12" splits into "Cap"
      ' and "12".
      Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(name, "(.*?)(\d+)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
      If m.Success Then
        Dim p1 As String = m.Groups(1).Value
        Dim p2 As String = m.Groups(2).Value
        If IsNumeric(p2) Then
          Dim nr As Integer = CInt(p2)
          If nr > 0 AndAlso nr <= Portal.Translation.CaptionNumbers.Length Then
            Dim newNumber As Integer = Portal.Translation.CaptionNumbers(nr - 1)
            If newNumber = nr Then
              Return name
            Else
              ' "00" pads a one-digit number to two digits; larger numbers keep all their digits.
              Return p1 & Format(newNumber, "00")
            End If

          End If
        End If
        Return ""
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Unlike GetCustomizedCaptionKey, this one requires Caption, Description or
    ''' TranslationPending_ (any case) right before the digits. It checks only that the number is in
    ''' CaptionNumbers and never renumbers. "Item_Caption02" is returned unchanged when 2 is listed,
    ''' and "Item_Title" gives Nothing.
    ''' </summary>
    Public Function GetCustomizedCaptionName(ByVal name As String) As String
      'returns empty string, if Portal is to be changed
      'returns nothing, if item is no suitable captionitem
      If name = "" Then Return Nothing
      Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(name, "(.*?(Caption|Description|TranslationPending_))(\d+)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
      If m.Success Then
        Dim p1 As String = m.Groups(1).Value
        Dim p2 As String = m.Groups(3).Value
        If IsNumeric(p2) Then
          Dim nr As Integer = CInt(p2)
          If Portal.Translation.CaptionNumbers.Contains(nr) Then
            Return name
          End If

        End If
        Return ""
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' SyncUIState and UpdateToolBar run even when OnLayoutComplete or an extender throws. Heights
    ''' are recomputed only once the containers exist, and VisibleChanged is raised last.
    ''' </summary>
    Friend Sub CallOnLayoutComplete()
      Try
        OnLayoutComplete()
        InvokeItemExtenderMethod("OnLayoutComplete")
      Catch ex As Exception
        Portal.Trace.BW2Trace(ex, Me)
      End Try
      SyncUIState(Nothing)
      UpdateToolBar()

      ' After all containers have been added and the layout has been set
      ' we need to compute the heights of containers for default layout
      ' and impose all constraints.
      If m_Host IsNot Nothing AndAlso m_Host.Containers IsNot Nothing Then
        m_Host.Containers.RecomputeHeights()
      End If

      RaiseEvent VisibleChanged(True)

    End Sub

#End Region

    ''' <summary>
    ''' Controls named with a leading "_" skip the page-count update but still reach the extenders
    ''' and OnControlEvent.
    ''' </summary>
    Friend Sub CallOnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal cea As OblaTec.BW2Browser.Forms.ControlEventArg)

      If Not sender.Name.StartsWith("_") Then
        ' The page count is refreshed after a TreeGrid refresh that has an inner table, or after
        ' an ImageControl event named "AfterRefreshingData".
        If (TypeOf sender Is OblaTec.BW2Browser.Controls.TreeGrid AndAlso TypeOf cea Is OblaTec.BW2Browser.Controls.TreeGrid.AfterRefreshingData _
          AndAlso DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid).InnerTable IsNot Nothing) _
          OrElse (TypeOf sender Is OblaTec.BW2Browser.Controls.ImageControl AndAlso cea.Name = "AfterRefreshingData") Then

          'Data were refreshed. May be the page number has to be updated.
          Me.Host.UpdatePageCountIfPageContainsOneControl(sender, cea)
        End If

      End If

      ' Developer uses only CallOnControlEvent (in new projects) but not
      ' OnControlEvent directly in BusinessItems.
      ' But in older versions it was overwritten in BusinessItems without
      ' calling the base OnControlEvent (which does not do anything but 
      ' must be clean)
      ' 1) We invoke the CallOnControlEvent on ItemExtenders
      ' 2) Afterwards we call OnControlEvent on the BusinessItem
      InvokeItemExtenderMethod("OnControlEvent", sender, cea)
      ' Extenders see the event first. If one sets Handled, the item's own OnControlEvent is
      ' skipped, but the menu item controller check below still runs.
      If Not cea.Handled Then
        OnControlEvent(sender, cea)
      End If
      MenuItemControllerCheckControlEvent(sender, cea)

    End Sub
  End Class


End Namespace
