' Holds the ordered list of action definitions for one business object, plus a case-insensitive
' index from action key to array position. Items are loaded either from a serialized table by
' ReadFromBytes, which sorts on Action_Order and fills defaults when optional columns are absent,
' or from a binary stream in the layout that WriteToStream produces. Both loaders replace the
' array and rebuild the key index together, so the two stay aligned. ExportActionInfos writes the
' items as XML and uses the export context to tell each item how many nested elements to close.
' Callers look items up by key or by zero-based position.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Xml
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools

Namespace Infos

	Public Class ActionInfos

#Region "Variables"

		''' <summary>
		''' Starts as a zero-length array with an upper bound of -1, so Count is 0 and the loops
		''' over GetUpperBound do nothing until something is read.
		''' </summary>
		Private m_Items() As ActionInfo = New ActionInfo(-1) {}
		''' <summary>
		''' Maps each action key to its position in m_Items, ignoring case under the invariant
		''' culture. It must be rebuilt whenever m_Items is replaced.
		''' </summary>
		Private m_Keys As IDictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)

		''' <summary>
		''' The owning business object info, which is passed to every ActionInfo created here.
		''' </summary>
		Friend m_BOInfo As BusinessObjectInfo

#End Region

		Friend Sub New(ByVal BOInfo As BusinessObjectInfo)
			MyBase.New()
			Me.m_BOInfo = BOInfo
		End Sub

#Region "Read/Write/Import/Export stments"

		''' <summary>
		''' Null or empty input leaves the current items untouched. Keys that differ only in case
		''' make Dictionary.Add throw, which leaves m_Items partly filled.
		''' </summary>
		Friend Sub ReadFromBytes(ByVal b() As Byte)
			If Not b Is Nothing AndAlso b.Length > 0 Then

				Dim tb As New Tools.Table
				tb.SetBytes(b)

				ReDim m_Items(tb.RowCount - 1)
				m_Keys = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)

				tb.SortIndexes.Add(tb.Columns.Column("Action_Order").Index, False, SortAsDataTypes.asNormal)
				Call tb.SortIndexes.Sort()

				Dim i As Integer
				For i = 0 To tb.RowCount - 1
					m_Items(i) = New ActionInfo(m_BOInfo)
					With m_Items(i)

						' A Type value that is missing or cannot be converted falls back to
						' Method.
						Try
							.m_Type = CType(tb.GetValue(i, "Type"), ActionInfo.ActionType)
						Catch
							.m_Type = ActionInfo.ActionType.Method
						End Try

						.m_Key = CType(tb.GetValue(i, "Key"), String)

						.m_PictureID = CType(tb.GetValue(i, "PictureID"), String)

						.m_Parameters = CType(tb.GetValue(i, "Parameters"), String)

						' The Columns lookup is used as a presence test. When one of these
						' optional text columns is absent, the field is set to an empty string
						' rather than Nothing.
						If tb.Columns("CaptionKey") Then
							.m_CaptionKey = CType(tb.GetValue(i, "CaptionKey"), String)
						Else
							.m_CaptionKey = ""
						End If

						If tb.Columns("ToolTipTextKey") Then
							.m_ToolTipTextKey = CType(tb.GetValue(i, "ToolTipTextKey"), String)
						Else
							.m_ToolTipTextKey = ""
						End If

						If tb.Columns("ActionTextKey") Then
							.m_ActionTextKey = CType(tb.GetValue(i, "ActionTextKey"), String)
						Else
							.m_ActionTextKey = ""
						End If

						' Only CreateItem actions get a default-values table, and only
						' PropertyChange actions get a property-values table. The Table is created
						' even when its column is missing or empty, so it is never Nothing for
						' these types.
						If .m_Type = ActionInfo.ActionType.CreateItem Then
							.m_tbDefaultValues = New Table
							If tb.Columns("TableDefaultValues") Then
								Dim t() As Byte = Nothing
								Try
									t = CType(tb.GetValue(i, "TableDefaultValues"), Byte())
								Catch
								End Try

								If Not t Is Nothing AndAlso t.Length > 0 Then
									.m_tbDefaultValues.SetBytes(t)
								End If
							End If
						ElseIf .m_Type = ActionInfo.ActionType.PropertyChange Then
							.m_tbPropertyValues = New Table
							If tb.Columns("TablePropertyValues") Then
								Dim t() As Byte = Nothing
								Try
									t = CType(tb.GetValue(i, "TablePropertyValues"), Byte())
								Catch
								End Try

								If Not t Is Nothing AndAlso t.Length > 0 Then
									.m_tbPropertyValues.SetBytes(t)
								End If
							End If
						End If


						' The role data is itself a serialized table. It is loaded into the item's
						' role protector only when non-empty bytes are present; otherwise the
						' protector keeps its initial state.
						If tb.Columns("Roles") Then
							Dim t() As Byte = Nothing
							Try
								t = DirectCast(tb.GetValue(i, "Roles"), Byte())
							Catch
							End Try

							If Not t Is Nothing AndAlso t.Length > 0 Then
								Dim tb2 As New Tools.Table
								tb2.SetBytes(t)
								Call .m_RoleProtector.SetTable(tb2)
							End If
						End If


						If tb.Columns("SecurityEnabled") Then
							.m_RoleProtector.Active = CType(tb.GetValue(i, "SecurityEnabled"), Boolean)
						End If

						Try
							.m_ShowInToolbar = CType(tb.GetValue(i, "ShowInToolbar"), ActionInfo.ActionShowInToolbar)
						Catch
							.m_ShowInToolbar = ActionInfo.ActionShowInToolbar.No
						End Try

						If tb.Columns("RibbonProperties") Then
							.m_RibbonProperties = CType(tb.GetValue(i, "RibbonProperties"), String)
						End If

						If tb.Columns("SQLRestriction") Then
							.m_SQLRestriction = CType(tb.GetValue(i, "SQLRestriction"), String)
						End If

						Try
							.m_RestrictionStyle = CType(tb.GetValue(i, "RestrictionStyle"), ActionInfo.ActionRestrictionStyle)
						Catch
							.m_RestrictionStyle = ActionInfo.ActionRestrictionStyle.Hide
						End Try

						' Level and order have no fallback, unlike the fields above, so a failed
						' conversion here propagates out of the load.
						.m_Level = CType(tb.GetValue(i, "Action_Level"), Integer)
						.m_Order = CType(tb.GetValue(i, "Action_Order"), Integer)

						If tb.Columns("GroupStructureType") Then
							.m_GroupStructureType = CType(tb.GetValue(i, "GroupStructureType"), ActionInfo.GroupStructureType)
						Else
							.m_GroupStructureType = ActionInfo.GroupStructureType.SubStructureOrInline3
						End If

						' Without an ItemOpenStyle column, the default depends on the action type:
						' PropertyChange opens for write, CreateItem opens read-only, and every
						' other type opens Normal.
						If tb.Columns("ItemOpenStyle") Then
							.m_ItemOpenStyle = CType(tb.GetValue(i, "ItemOpenStyle"), BusinessItem.OpenStyle)
						ElseIf .m_Type = ActionInfo.ActionType.PropertyChange Then
							.m_ItemOpenStyle = BusinessItem.OpenStyle.OpenForWrite
						ElseIf .m_Type = ActionInfo.ActionType.CreateItem Then
							.m_ItemOpenStyle = BusinessItem.OpenStyle.OpenReadOnly
						Else
							.m_ItemOpenStyle = BusinessItem.OpenStyle.Normal
						End If

						' Without the column, Method and PropertyChange actions default to
						' multiple selection and all other types to single selection.
						If tb.Columns("ControlActionAvailability") Then
							.m_ControlActionStyle = CType(tb.GetValue(i, "ControlActionAvailability"), ActionInfo.ControlActionAvailability)
						ElseIf .m_Type = ActionInfo.ActionType.Method OrElse .m_Type = ActionInfo.ActionType.PropertyChange Then
							.m_ControlActionStyle = ActionInfo.ControlActionAvailability.MultipleSelect
						Else
							.m_ControlActionStyle = ActionInfo.ControlActionAvailability.SingleSelect
						End If

						If tb.Columns("CustomString") Then
							.m_CustomString = CType(tb.GetValue(i, "CustomString"), String)
						Else
							.m_CustomString = ""
						End If

						m_Keys.Add(.m_Key, i)
					End With
				Next
			End If
		End Sub

		''' <summary>
		''' Writes the item count and then each item's own serialization; ReadFromStream expects
		''' exactly this layout.
		''' </summary>
		Friend Sub WriteToStream(ByVal bw As System.IO.BinaryWriter)
			Call bw.Write(m_Items.Length)
			Dim i As Integer
			For i = 0 To m_Items.GetUpperBound(0)
				Call m_Items(i).WriteToStream(bw)
			Next
		End Sub

		''' <summary>
		''' Reads the count and then the items in the same order, rebuilding the key index. A count
		''' of 0 yields an empty array.
		''' </summary>
		Friend Sub ReadFromStream(ByVal br As System.IO.BinaryReader)
			Dim l As Integer = br.ReadInt32()
			ReDim m_Items(l - 1)
			m_Keys = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
			Dim i As Integer
			For i = 0 To l - 1
				m_Items(i) = New ActionInfo(m_BOInfo)
				Call m_Items(i).ReadFromStream(br)
				Call m_Keys.Add(m_Items(i).m_Key, i)
			Next
		End Sub

		''' <summary>
		''' Nothing at all is written when Context is Nothing.
		''' </summary>
		Public Overridable Sub ExportActionInfos(ByVal tw As XmlTextWriter, ByVal Context As ExportContext)
			If Not Context Is Nothing Then
				Call tw.WriteStartElement("ActionInfos")

				Dim iMax As Integer = m_Items.GetUpperBound(0)
				Dim i As Integer
				For i = 0 To iMax
					Dim ai As ActionInfo = m_Items(i)
					' closeinfo is derived from the next item's level. Level 1 followed by level 2
					' gives 0, which leaves the element open for its children. Equal levels give
					' 1. Level 3 followed by level 1 gives 1+3-1=3. The last item uses its own
					' level, so a final level-2 item gives 2.
					If i + 1 <= iMax Then
						Dim lLevel_NEXT As Integer = m_Items(i + 1).Level
						If ai.Level < lLevel_NEXT Then
							Context.CustomData("closeinfo") = 0
						ElseIf ai.Level > lLevel_NEXT Then
							Context.CustomData("closeinfo") = 1 + ai.Level - lLevel_NEXT
						Else
							Context.CustomData("closeinfo") = 1
						End If
					Else
						Context.CustomData("closeinfo") = ai.Level
					End If

					Call ai.ExportActionInfo(tw, Context)
				Next

				Call tw.WriteEndElement()
			End If
		End Sub

#End Region

#Region "Public stments"

		Public ReadOnly Property Count() As Integer
			Get
				Return m_Items.Length
			End Get
		End Property

		''' <summary>
		''' A null or empty key returns False without consulting the index.
		''' </summary>
		Public Function KeyExists(ByVal Key As String) As Boolean
			KeyExists = False
			If Not String.IsNullOrEmpty(Key) Then
				KeyExists = m_Keys.ContainsKey(Key)
			End If
		End Function

		''' <summary>
		''' Returns Nothing for a null, empty or unknown key instead of throwing.
		''' </summary>
		Default Public ReadOnly Property Item(ByVal Key As String) As ActionInfo
			Get
				If String.IsNullOrEmpty(Key) Then
					Return Nothing
				Else
					Try
						If m_Keys.ContainsKey(Key) Then
							Return m_Items(m_Keys.Item(Key))
						End If
					Catch
					End Try
					Return Nothing
				End If
			End Get
		End Property

		''' <summary>
		''' Positions are zero-based and follow load order. An out-of-range index raises
		''' ArgumentException.
		''' </summary>
		Default Public ReadOnly Property Item(ByVal Index As Integer) As ActionInfo
			Get
				If Index < 0 OrElse Index > m_Items.GetUpperBound(0) Then
					Throw New ArgumentException("index out of range")
				Else
					Return m_Items(Index)
				End If
			End Get
		End Property

#End Region

	End Class

End Namespace
