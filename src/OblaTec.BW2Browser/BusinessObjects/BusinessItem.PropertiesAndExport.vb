' Gives BusinessItem its edit-mode switching, property accessors, Word printing and encrypted
' export. Entering edit mode opens a second copy of the item as a background edit item, disables
' the host toolbar and raises EnterEditmode; leaving edit mode closes that copy, re-enables the
' toolbar and raises LeaveEditmode. The three print actions share PrintInternal, which builds a
' Word document from an optional attached template and the OnPrint hook; they differ in what they
' do with the result and how they dispose of it. Export turns the item into a one-row table plus
' the bytes written by the OnExport hook, then compresses, encrypts and authenticates the whole
' buffer before writing a .BW2Item file.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Security
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Doc = OblaTec.BW2Browser.Tools.OfficeIntegration.Word

Namespace BusinessObjects
	Partial Public Class BusinessItem

#Region "members"
#End Region

		''' <summary>
		''' The name is lower-cased with the invariant culture and trimmed before matching, so "
		''' User_PasswordHash" is rejected too; every other name is accepted.
		''' </summary>
		Private Function IsLegalName(ByVal Name As String) As Boolean
			Name = Name.ToLower(Globalization.CultureInfo.InvariantCulture).Trim()
			Select Case Name
				Case "user_passwordhash"
					Return False
				Case Else
					Return True
			End Select
		End Function

#Region "Events  (Private)"

		''' <summary>
		''' Exceptions thrown by AfterSave handlers are traced and swallowed, so a failing
		''' subscriber cannot make the save itself appear to fail.
		''' </summary>
		Friend Overloads Sub RaiseAfterSave()
			Try
				RaiseEvent AfterSave(Me)
			Catch ex As Exception
				Portal.Trace.BW2Trace(ex, Me)
			End Try
		End Sub

		Friend Overloads Sub CallOnLeaveEditmode()
			OnLeaveEditmode()
		End Sub

		''' <summary>
		''' Undoes what SetBackGroundEditItem did, in the same order: closes the background copy,
		''' re-enables the host toolbar, then notifies listeners. Overrides should call this base to
		''' keep the toolbar from staying disabled.
		''' </summary>
		Protected Overridable Overloads Sub OnLeaveEditmode()
			If Not m_BackGroundEditItem Is Nothing Then
				m_BackGroundEditItem.Close()
				m_BackGroundEditItem = Nothing
			End If
			If Not Me.Host Is Nothing Then
				Me.Host.ToolBar.Enabled = True
			End If
			RaiseLeaveEditmode()
		End Sub

		Friend Overloads Sub RaiseLeaveEditmode()
			RaiseEvent LeaveEditmode(Me)
		End Sub

		''' <summary>
		''' True when the item has a meta parent or was opened with the edit-mode flag set.
		''' </summary>
		Public ReadOnly Property EnteringEditmode() As Boolean
			Get
				Return ((Not m_MetaParent Is Nothing) OrElse m_OpenInEditMode)
			End Get
		End Property

		Friend Sub InitMetaEditItem(ByVal Item As BusinessItem)
			' Only BrowseLayoutItem instances react; for any other item type this call does
			' nothing.
			If TypeOf Me Is BW2Browser.BusinessObjects.BrowseLayoutItem Then DirectCast(Me, BW2Browser.BusinessObjects.BrowseLayoutItem).OnInitMetaEditItem(Item)
		End Sub

		Friend Overloads Sub CallOnEnterEditmode()
			OnEnterEditmode()
		End Sub

		''' <summary>
		''' Opens a fresh copy of the same business object by its ID to hold the edit session; the
		''' current instance stays as it is.
		''' </summary>
		Protected Overridable Overloads Sub OnEnterEditmode()
			SetBackGroundEditItem(OpenItem(m_BusinessObjectInfo.ID, OpenStyle.Normal, boi:=Nothing))
		End Sub

		''' <summary>
		''' If the freshly opened copy reports Locked, it is closed and the field reset before
		''' throwing, so no half-open edit session remains and EnterEditmode is not raised.
		''' Otherwise the toolbar is disabled until OnLeaveEditmode turns it back on.
		''' </summary>
		Private Sub SetBackGroundEditItem(ByVal businessItem As BusinessItem)
			m_BackGroundEditItem = businessItem
			If m_BackGroundEditItem.Locked Then
				m_BackGroundEditItem.Close()
				m_BackGroundEditItem = Nothing
				Throw New BW2Exception("businessobject is locked !")
			Else
				If Not Me.Host Is Nothing Then
					Me.Host.ToolBar.Enabled = False
				End If
				RaiseEnterEditmode()
			End If
		End Sub

		Friend Overloads Sub RaiseEnterEditmode()
			RaiseEvent EnterEditmode(Me)
		End Sub

#End Region

		''' <summary>
		''' Provides a Flag that can be used to change icons to indicate that item settings are available
		''' </summary>
		Public Overridable ReadOnly Property HasSettings() As Boolean
			Get
				' False for exactly one fixed business object GUID, compared ignoring case; every
				' other business object reports that settings exist.
				Return Not String.Equals(BusinessObject.GUID, "32fe57cc-0674-46c2-bd90-b106723e7b21", StringComparison.InvariantCultureIgnoreCase)
			End Get
		End Property


#Region "Properties"

		Public ReadOnly Property Properties() As BusinessProperties
			<System.Diagnostics.DebuggerStepThrough()> Get
				Return m_Properties
			End Get
		End Property

		''' <summary>
		''' Both setters index the property collection by name and assign straight through, so any
		''' conversion or validation is left to BusinessProperty.
		''' </summary>
		Public Sub SetPropertyValue(ByVal name As String, ByVal value As Object)
			m_Properties(name).Value = value
		End Sub

		Public Sub SetPropertyManagedValue(ByVal name As String, ByVal value As Object)
			m_Properties(name).ManagedValue = value
		End Sub

		Public ReadOnly Property Host() As Forms.FormHost Implements IControlDataProvider.Host
			<System.Diagnostics.DebuggerStepThrough()> Get
				Return m_Host
			End Get
		End Property

		Public ReadOnly Property ID() As Int64 Implements IControlDataProvider.ID
			<System.Diagnostics.DebuggerStepThrough()> Get
				Return m_ID
			End Get
		End Property

		Public ReadOnly Property GUID() As String
			<System.Diagnostics.DebuggerStepThrough()> Get
				Return m_GUID
			End Get
		End Property

		Public ReadOnly Property BusinessObject() As BusinessObjectInfo
			<System.Diagnostics.DebuggerStepThrough()> Get
				Return m_BusinessObjectInfo
			End Get
		End Property

		Public ReadOnly Property BusinessSolution() As BusinessSolutionInfo
			<System.Diagnostics.DebuggerStepThrough()> Get
				Return m_BusinessSolutionInfo
			End Get
		End Property

		Public ReadOnly Property Application() As Application
			<System.Diagnostics.DebuggerStepThrough()> Get
				Return m_App
			End Get
		End Property

		Public Property Parent() As BusinessItem
			<System.Diagnostics.DebuggerStepThrough()> Get
				Return m_Parent
			End Get
			Set(ByVal Value As BusinessItem)
				' Assigns only when a different reference is passed; setting the same parent again
				' has no effect.
				If Not (m_Parent Is Value) Then
					m_Parent = Value
				End If
			End Set
		End Property

		Public Overridable ReadOnly Property Visible() As Boolean
			<System.Diagnostics.DebuggerStepThrough()> Get
				' False when there is no host or the host is hidden; true only when a host exists
				' and is visible.
				Return Not ((m_Host Is Nothing) OrElse (Not m_Host.Visible))
			End Get
		End Property

#End Region

		Public ReadOnly Property Menus() As Tools.Menus Implements IControlDataProvider.Menus
			<System.Diagnostics.DebuggerStepThrough()> Get
				Return m_Menus
			End Get
		End Property

		Public ReadOnly Property Portal() As Portal Implements IControlDataProvider.Portal
			<System.Diagnostics.DebuggerStepThrough()> Get
				Return m_Portal
			End Get
		End Property

		Protected ReadOnly Property Enabled() As Boolean Implements IControlDataProvider.Enabled
			<System.Diagnostics.DebuggerStepThrough()> Get
				' Disabled exactly when the item's definition is marked invalid.
				Return Not InvalidDefinition
			End Get
		End Property

		Public Function ProvidesItemData(ByVal id As Int64) As Boolean Implements IControlDataProvider.ProvidesItemData
			Return (Me.ID = id)
		End Function

		Public ReadOnly Property CurrentStyle() As Forms.Style Implements IControlDataProvider.CurrentStyle
			Get
				Return Me.Application.CurrentStyle
			End Get
		End Property

		Public ReadOnly Property UserSettings() As IUserSetting Implements IControlDataProvider.UserSettings
			<System.Diagnostics.DebuggerStepThrough()> Get
				' For one fixed business object GUID whose parent is a BrowseItem, the parent's
				' layout user setting is returned instead of the item's own. This GUID comparison
				' is case-sensitive, unlike the one in HasSettings.
				If (Not Me.Parent Is Nothing) AndAlso (Not BusinessObject Is Nothing) AndAlso (BusinessObject.GUID = "32524489-9748-40bd-a5f6-bf53585b8cc2") AndAlso TypeOf Me.Parent Is BrowseItem Then
					Return (DirectCast(Parent, BrowseItem).m_LayoutUserSetting)
				Else
					Return m_UserSettings
				End If
			End Get
		End Property

		Public ReadOnly Property Attachments() As Attachments
			<System.Diagnostics.DebuggerStepThrough()> Get
				Return m_AttachmentsColl
			End Get
		End Property

		Public ReadOnly Property Actions() As ObjectActions
			<System.Diagnostics.DebuggerStepThrough()> Get
				Return m_Actions
			End Get
		End Property

		Public Property AutoFillAttachments() As Boolean
			Get
				Return m_AutoFillAttachments
			End Get
			Set(ByVal Value As Boolean)
				m_AutoFillAttachments = Value
			End Set
		End Property

		'Printing
		Protected Overridable Sub OnPrint(ByVal wd As Doc.Document)
		End Sub

		''' <summary>
		''' Returns Nothing when Word is not installed (after logging a caption) or when any step
		''' fails; callers must check for Nothing before using the document.
		''' </summary>
		Private Function PrintInternal() As Doc.Document
			If Not OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Application.WordInstalled Then
				Portal.Trace.Log(OblaTec.BW2Browser.Tools.OfficeIntegration.Utilities.GetApplicationNotInstalledCaption(Portal, "Word"), Me)
				Return Nothing
			End If

			Dim wd As OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document = Nothing
			Try
				' A "PrintTemplateStandard.dot" attachment on the business object is used as the
				' template when present; a copy of its file is opened and the attachment's item is
				' closed once that copy exists. Without it a blank document is created.
				Dim a As AttachmentItem = Application.FileManager.AttachmentManager.GetAttachment(Me.BusinessObject.ID, "PrintTemplateStandard.dot")
				If Not a Is Nothing Then
					Dim Filename As String = ""
					Filename = a.GetDocumentCopy()
					a.BusinessItem.Close()
					wd = New OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document(Portal, Filename)
				Else
					wd = New OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document(Portal)
				End If
				' Placeholders are filled from this item before OnPrint runs, so overrides see the
				' already-substituted document.
				wd.ReplaceBW2PlaceHolders(Me, "", Nothing, Nothing)
				OnPrint(wd)
				wd.Application.Reset()
				Return wd
			Catch ex As Exception
				Portal.Trace.BW2Trace(ex, Me)

				' On failure the partly built document is closed, and the function falls through
				' returning Nothing.
				If Not (wd Is Nothing) Then
					wd.Close(False)
					wd = Nothing
				End If
			End Try
		End Function


		''' <summary>Starts Word and displays a printpreview</summary>
		<CallableAction(CallableActionMode.Interactive)>
		Public Overridable Sub PrintPreview()
			' Unlike Print and PrintToFile, the document is only released here, not closed,
			' because Word has just been shown to the user with it.
			Dim wd As Doc.Document = Nothing
			Try
				wd = PrintInternal()
				If Not wd Is Nothing Then wd.Application.Show()
			Catch ex As Exception
				Portal.Trace.BW2Trace(ex, Me)
			Finally
				If Not wd Is Nothing Then
					wd.Release()
					wd = Nothing
				End If
			End Try
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Overridable Sub Print()
			Dim wd As Doc.Document = Nothing
			Try
				wd = PrintInternal()
				' Prints the whole document and then closes it in the Finally block.
				If Not wd Is Nothing Then wd.Print(Doc.Document.PrintRange.Document, "", "", "")
			Catch ex As Exception
				Portal.Trace.BW2Trace(ex, Me)
			Finally
				If Not wd Is Nothing Then
					wd.Close(False)
					wd = Nothing
				End If
			End Try
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Overridable Sub PrintToFile(Optional ByVal FileName As String = "")
			Dim Wd As Doc.Document = Nothing
			Try
				Wd = PrintInternal()
				If Not Wd Is Nothing Then
					' With no name given the file is named after the item's GUID with a .doc
					' extension, without any directory.
					If FileName = "" Then FileName = GUID & ".doc"
					Wd.SaveAs(FileName, Doc.Document.SaveFormat.Document)
				End If
			Catch ex As Exception
				Portal.Trace.BW2Trace(ex, Me)
			Finally
				If Not Wd Is Nothing Then
					Wd.Close(False)
					Wd = Nothing
				End If
			End Try
		End Sub
#Region "Import/Export"

		''' <summary>
		''' Without a filename the item is written to an Exports folder under the startup path,
		''' created on demand, named by the item's GUID.
		''' </summary>
		Sub Export(Optional ByVal Filename As String = "", Optional ByVal header As String = "")
			If String.IsNullOrEmpty(Filename) Then
				If Not System.IO.Directory.Exists(Application.StartupPath & "\" & "Exports\") Then
					System.IO.Directory.CreateDirectory(Application.StartupPath & "\" & "Exports\")
				End If
				Filename = Application.StartupPath & "\" & "Exports\" & GUID
			End If
			' Any other extension is replaced: for "data.txt" the FileInfo extension ".txt" has
			' length 4, so "data" remains and "data.BW2Item" is written. A name already ending in
			' .bw2item in any case is kept as is.
			If Not Filename.EndsWith(".bw2item", System.StringComparison.InvariantCultureIgnoreCase) Then
				Dim S As New System.IO.FileInfo(Filename)
				Dim LengthOfExtension As Integer = S.Extension.Length
				If LengthOfExtension > 0 Then Filename = Filename.Substring(0, Filename.Length - LengthOfExtension)
				Filename &= "." & "BW2Item"
			End If

			Dim fs As System.IO.FileStream
			' An existing file is deleted first; a failure to create the stream is rethrown as a
			' plain exception carrying the original message.
			If System.IO.File.Exists(Filename) Then System.IO.File.Delete(Filename)
			Try
				fs = New System.IO.FileStream(Filename, System.IO.FileMode.Create, System.IO.FileAccess.Write)
			Catch ex As Exception
				Try
					fs.Close()
				Catch
				End Try
				Throw New Exception("unable to export: " + ex.Message)
			End Try
			Try
			Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream
			Dim bw As System.IO.BinaryWriter = New System.IO.BinaryWriter(ms)

			' The header slot holds either an Int32 zero or a length-prefixed string, so a reader
			' has to tell these two forms apart.
			If String.IsNullOrEmpty(header) Then
				bw.Write(0)
			Else
				bw.Write(header)
			End If
			Export(bw)
			Dim d As Byte() = ms.ToArray()
			bw.Close()
			ms.Close()
			' The whole plain buffer is compressed with Deflate, encrypted with AES-128 and given
			' an HMAC-SHA256 tag via CryptoProvider before it reaches disk; the file holds only
			' these bytes.
			d = (New CryptoProvider()).Encrypt(d, "Export/Import", EncryptionMethod.AES128, CompressionMethod.DeflateCompression, MessageAuthenticationMethod.HmacSha256)

			fs.Write(d, 0, d.Length)
			Finally
			fs.Close()
			End Try
		End Sub

		''' <summary>
		''' Layout written: Int32 zero, the business object GUID string, the one-row property table,
		''' then an Int32 length followed by the bytes produced by OnExport.
		''' </summary>
		Public Sub Export(ByVal bw As System.IO.BinaryWriter)
			bw.Write(0)
			bw.Write(m_BusinessObjectInfo.GUID)
			WriteToTable().m_T.WriteToBinaryWriter(bw)

			Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream
			Dim Writer As System.IO.BinaryWriter = New System.IO.BinaryWriter(ms)
			Dim d() As Byte
			Try
				' OnExport writes into a separate memory buffer so its length can be prefixed; if
				' it throws, the error is traced and whatever it wrote before failing is still
				' exported.
				Me.OnExport(Writer)
			Catch ex As Exception
				m_Portal.m_Trace.BW2Trace(ex, Me)
			End Try
			d = ms.ToArray()
			Writer.Close()
			ms.Close()
			If d Is Nothing Then d = New Byte() {}
			bw.Write(d.Length)
			bw.Write(d)
		End Sub

		Protected Overridable Sub OnExport(ByVal bw As System.IO.BinaryWriter)

		End Sub


		''' <summary>
		''' Builds one row with a column per property. Color values are stored as "A,R,G,B" text,
		''' e.g. opaque red becomes "255,255,0,0". ID properties get a long column whose cell is
		''' later set to the referenced item's GUID.
		''' </summary>
		Private Function WriteToTable() As OblaTec.BW2Browser.Tools.Table
			Dim Tbl As OblaTec.BW2Browser.Tools.Table = New OblaTec.BW2Browser.Tools.Table
			Tbl.Rows.Add(1)
			Dim IDProps As New Hashtable
			Dim et As DictionaryEntry
			Dim prop As BusinessProperty
			For Each et In m_Properties
				prop = DirectCast(et.Value, BusinessProperty)
				Select Case prop.DataType
					Case BusinessProperty.BusinessPropertyDataTypeEnum.tID
						Tbl.Columns.Add(prop.Name, DataTypeEnum.tLong)
						IDProps.Add(prop.Name, prop)
					Case Else
						Tbl.Columns.Add(prop.Name, DatatypeFromPropertyType(prop.DataType))
						If prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tColor Then
							Dim c As Color = CType(prop.Value, Color)
							Dim s As String = c.A & "," & c.R & "," & c.G & "," & c.B
							Tbl.SetValue(0, prop.Name, s)
						Else
							Tbl.SetValue(0, prop.Name, prop.Value)
						End If
				End Select
			Next et
			Dim IDs As Hashtable = New Hashtable
			Dim NewGUIDs As String = ""

			Dim ValueIDGUIDs As New System.Collections.Hashtable 'As ID /-> GUID Hashtable
			Dim IDEn As IDictionaryEnumerator = IDProps.GetEnumerator()
			Dim itemId As Int64

			' Each distinct non-zero ID is resolved once: first through Portal.TryGetItemGUIDbyID,
			' and the ones it cannot resolve are collected into a comma list, e.g. IDs 12 and 40
			' give "12, 40".
			Do While IDEn.MoveNext
				prop = DirectCast(DirectCast(IDEn.Current, DictionaryEntry).Value, BusinessProperty)
				itemId = CLng(prop.Value)
				If itemId <> 0 Then
					If Not IDs.ContainsKey(itemId) Then
						IDs.Add(itemId, itemId)
						Dim s As String = Portal.TryGetItemGUIDbyID(itemId)
						If s = "" Then
							If NewGUIDs = "" Then
								NewGUIDs = CStr(prop.Value)
							Else
								NewGUIDs &= ", " & itemId
							End If
						Else
							ValueIDGUIDs.Add(itemId, s)
						End If
					End If
				End If
			Loop
			If NewGUIDs <> "" Then
				' All IDs the portal could not resolve are looked up in a single query against the
				' items table.
				Dim SQL As String = "SELECT Item_ID, Item_Guid FROM tbw2Items WHERE Item_ID IN ( " & NewGUIDs & " )"
				Dim tblGUIDFromIDs As Table = GetTable(SQL)
				For i As Int32 = 0 To tblGUIDFromIDs.RowCount - 1
					ValueIDGUIDs.Add(CLng(tblGUIDFromIDs.GetValue(i, "Item_ID")), CStr(tblGUIDFromIDs.GetValue(i, "Item_Guid")))
				Next i

			End If

			' Second pass writes the results: a zero ID becomes an empty string, a resolved ID
			' becomes its GUID, and an ID found by neither lookup leaves the cell unset.
			IDEn = IDProps.GetEnumerator
			Do While IDEn.MoveNext
				prop = DirectCast(DirectCast(IDEn.Current, DictionaryEntry).Value, BusinessProperty)
				If CLng(prop.Value) = 0 Then
					Tbl.SetValue(0, prop.Name, "")
				Else
					If ValueIDGUIDs.ContainsKey(CLng(prop.Value)) Then
						Tbl.SetValue(0, prop.Name, CStr(ValueIDGUIDs.Item(CLng(prop.Value))))
					End If
				End If
			Loop
			Return Tbl
		End Function

		''' <summary>
		''' Unlike WriteToTable, ID properties keep their raw numeric value. Properties named
		''' "Item_…", added by code, typed as ID or BOID, or flagged by the configuration as
		''' database-managed columns are left out.
		''' </summary>
		Private Function WriteStraightToTable() As OblaTec.BW2Browser.Tools.Table
			Dim Tbl As OblaTec.BW2Browser.Tools.Table = New OblaTec.BW2Browser.Tools.Table
			Tbl.Rows.Add(1)
			Dim et As DictionaryEntry
			Dim prop As BusinessProperty
			For Each et In m_Properties
				prop = DirectCast(et.Value, BusinessProperty)
				If Not prop.Name.StartsWith("Item_") AndAlso Not prop.AddedByCode AndAlso Not prop.m_Info.PropertyType = PropertyInfo.PropertyTypeEnum.ID AndAlso Not prop.m_Info.PropertyType = PropertyInfo.PropertyTypeEnum.BOID Then
					Select Case prop.DataType
						Case BusinessProperty.BusinessPropertyDataTypeEnum.tID
							Tbl.Columns.Add(prop.Name, DataTypeEnum.tInteger)
							Tbl.SetValue(0, prop.Name, prop.Value)
						Case Else
							If Not Portal.ConfigurationInfo.IsDBManagedColumn(prop.Name) Then
								Tbl.Columns.Add(prop.Name, DatatypeFromPropertyType(prop.DataType))
								If prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tColor Then
									Dim c As Color = CType(prop.Value, Color)
									Dim s As String = c.A & "," & c.R & "," & c.G & "," & c.B
									Tbl.SetValue(0, prop.Name, s)
								Else
									Tbl.SetValue(0, prop.Name, prop.Value)
								End If
							End If
					End Select
				End If
			Next et
			Return Tbl
		End Function

		''' <summary>
		''' Decimal maps to double, and ID shares the integer type with Integer. Every type not
		''' listed, color included, falls back to string, which matches the "A,R,G,B" text written
		''' for colors.
		''' </summary>
		Public Shared Function DatatypeFromPropertyType(ByVal d As BusinessProperty.BusinessPropertyDataTypeEnum) As DataTypeEnum
			Select Case d
				Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
					Return (DataTypeEnum.tBoolean)
				Case BusinessProperty.BusinessPropertyDataTypeEnum.tBytes, BusinessProperty.BusinessPropertyDataTypeEnum.tBinary
					Return (DataTypeEnum.tByteArray)
				Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
					Return (DataTypeEnum.tDate)
				Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
					Return (DataTypeEnum.tDouble)
				Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tID
					Return (DataTypeEnum.tInteger)
				Case Else
					Return (DataTypeEnum.tString)
			End Select
		End Function


		''' <summary>
		''' Lets code in the same assembly call the protected OnImport hook; the default
		''' implementation reads nothing from the reader.
		''' </summary>
		Friend Overloads Sub CallOnImport(ByVal br As System.IO.BinaryReader)
			Me.OnImport(br)
		End Sub


		Protected Overridable Overloads Sub OnImport(ByVal br As System.IO.BinaryReader)
		End Sub
#End Region

	End Class

End Namespace
