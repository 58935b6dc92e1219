' Keeps the named property set of one business record and passes each property's events outward.
' Each Add overload builds a BusinessProperty, hooks its Changed and Validate events to private
' handlers that re-raise them as PropertyChanged and PropertyValidate, stores it under its
' invariant-lowercased name and records any SynchronizeWithProperty link. The stream overloads
' also register an alias and put the property in the owning item's stream group. Item and Exists
' try names, then aliases, then m_HT3. Dispose unhooks and disposes every named property and sets
' all tables to Nothing, so lookups and Adds cannot be used afterwards.
Namespace BusinessObjects
	''' <summary>
	''' Holds one record's properties. m_PropertiesByName maps lowercased names to properties;
	''' m_PropertiesByAlias adds an alias for each stream property (see the stream Add); m_HT3 is
	''' only read and cleared here.
	''' </summary>
	Public Class BusinessProperties
		Implements IEnumerable, IDisposable
		Friend m_PropertiesByName As New Hashtable
		Friend m_PropertiesByAlias As New Hashtable
		Friend m_HT3 As New Hashtable
		''' <summary>
		''' Exposed read-only through ChangingDepth; nothing in this class changes it.
		''' </summary>
		Friend m_ChangingDepth As Integer = 0
		''' <summary>
		''' Maps a SynchronizeWithProperty value to a String() of the lowercased names of every
		''' property that registered that value, built by RegisterSynchronisationInfo and read by
		''' Synchronize.
		''' </summary>
		Private m_SynchronizedProperties As New Hashtable
		''' <summary>
		''' Blocks only the forwarding of Changed; Validate is always forwarded.
		''' </summary>
		Private m_SuppressPropertyChanged As Boolean = False
		''' <summary>
		''' Yields DictionaryEntry items from m_PropertiesByName in hash order, not BusinessProperty
		''' objects, and never the m_PropertiesByAlias aliases.
		''' </summary>
		Public Overloads Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
			Return CType(m_PropertiesByName.GetEnumerator, System.Collections.IEnumerator)
		End Function
		Public Function GetProperties() As BusinessProperty()
			' The upper bound is Count - 1, so an empty set gives a zero-length array and the sort
			' does nothing.
			Dim BusinessProperties(m_PropertiesByName.Count - 1) As BusinessProperty
			m_PropertiesByName.Values.CopyTo(BusinessProperties, 0)
			' With no comparer, Array.Sort uses the elements' own IComparable ordering. Aliases
			' are not in m_PropertiesByName, so each property appears once.
			System.Array.Sort(BusinessProperties)
			Return BusinessProperties
		End Function
		Public Property SuppressPropertyChanged() As Boolean
			Get
				Return Me.m_SuppressPropertyChanged
			End Get
			Set(ByVal value As Boolean)
				Me.m_SuppressPropertyChanged = value
			End Set
		End Property
		Public Event PropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
		''' <summary>
		''' NewValue and cancel are ByRef so a handler can replace the incoming value or veto it,
		''' and the property raising Validate sees the result.
		''' </summary>
		Public Event PropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
		''' <summary>
		''' Passed into every new BusinessProperty and used by Synchronize to trace exceptions.
		''' </summary>
		Private m_Portal As Portal
		Friend m_BusinessItem As BusinessItem
		''' <summary>
		''' The owning BusinessItem is needed by the stream Add overloads, which register stream
		''' properties in its m_StreamProps.
		''' </summary>
		Friend Sub New(ByVal Portal As Portal, ByVal BusinessItem As BusinessItem)
			MyBase.New()
			Me.m_Portal = Portal
			Me.m_BusinessItem = BusinessItem
		End Sub
		Friend Sub Dispose() Implements IDisposable.Dispose
			Me.m_Portal = Nothing
			Me.m_BusinessItem = Nothing
			Me.m_SynchronizedProperties.Clear()
			Me.m_SynchronizedProperties = Nothing

			Dim DE As DictionaryEntry
			For Each DE In Me.m_PropertiesByName
				Dim P As BusinessProperty = CType(DE.Value, BusinessProperty)
				' Handlers are removed before P.Dispose so a disposed property can no longer raise
				' events into this object.
				RemoveHandler P.Changed, AddressOf Me.OnPropertyChanged
				RemoveHandler P.Validate, AddressOf Me.OnPropertyValidate
				P.Dispose()
			Next
			' The tables are set to Nothing after clearing, so any later Add, Item, Exists, Count
			' or GetNames call raises NullReferenceException.
			Me.m_PropertiesByName.Clear() : Me.m_PropertiesByName = Nothing
			Me.m_PropertiesByAlias.Clear() : Me.m_PropertiesByAlias = Nothing
			Me.m_HT3.Clear() : Me.m_HT3 = Nothing

		End Sub
		Public ReadOnly Property ChangingDepth() As Integer
			Get
				Return Me.m_ChangingDepth
			End Get
		End Property
		''' <summary>
		''' The key is the SynchronizeWithProperty text exactly as registered, and Hashtable is
		''' case-sensitive here, so sender.Name must match it in case. The listed names are
		''' lowercased and so match m_PropertiesByName.
		''' </summary>
		Friend Sub Synchronize(ByVal sender As BusinessProperty)
			If Me.m_SynchronizedProperties.ContainsKey(sender.Name) Then
				Dim SynchronizedPropertyNames As String() = CType(Me.m_SynchronizedProperties.Item(sender.Name), String())
				Dim i As Integer
				For i = 0 To SynchronizedPropertyNames.Length - 1
					If Me.m_PropertiesByName.ContainsKey(SynchronizedPropertyNames(i)) Then
						Dim p As BusinessProperty = CType(Me.m_PropertiesByName.Item(SynchronizedPropertyNames(i)), BusinessProperty)
						' A failure on one dependent property is traced and the loop moves on to
						' the remaining names.
						Try
							' OverrideReadOnly is used because a dependent property may be
							' read-only. Each dependent receives the sender's raw m_Value.
							p.OverrideReadOnly(sender.m_Value)
						Catch ex As Exception
							Me.m_Portal.Trace.BW2Trace(ex, Me)
						End Try
					End If
				Next
			End If
		End Sub
		Private Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
			If Not Me.m_SuppressPropertyChanged Then
				RaiseEvent PropertyChanged(sender, OldValue)
			End If
		End Sub
		Private Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
			' Forwarded regardless of SuppressPropertyChanged, so validation still runs while
			' change notifications are muted.
			RaiseEvent PropertyValidate(sender, NewValue, cancel)
		End Sub
		Friend Function Add(ByVal p As Infos.PropertyInfo) As BusinessProperty
			' Names are unique ignoring case: with "Price" already added, adding "PRICE" throws
			' because both lowercase to "price".
			If Me.m_PropertiesByName.ContainsKey(p.m_Name.ToLower(Globalization.CultureInfo.InvariantCulture)) Then Throw New ArgumentException("a property with this name already exists")

			' Unlike the public overloads, this one takes the PropertyInfo as given and sets no
			' AllowNull, ListStrict or MaxLength defaults.
			Dim BusinessProperty As BusinessProperty = New BusinessProperty(p, Me.m_Portal, Me)
			AddHandler BusinessProperty.Changed, AddressOf Me.OnPropertyChanged
			AddHandler BusinessProperty.Validate, AddressOf Me.OnPropertyValidate
			Me.m_PropertiesByName.Add(p.m_Name.ToLower(Globalization.CultureInfo.InvariantCulture), BusinessProperty)
			Me.RegisterSynchronisationInfo(BusinessProperty)
			Return BusinessProperty
		End Function
		Public Function Add(ByVal Name As String, ByVal DataType As BusinessProperty.BusinessPropertyDataTypeEnum, Optional ByVal ListStrict As Boolean = True, Optional ByVal ContentType As Infos.PropertyInfo.ContentType = Infos.PropertyInfo.ContentType.ctNormal, Optional ByVal MaxLength As Integer = 0) As BusinessProperty
			If Me.m_PropertiesByName.ContainsKey(Name.ToLower(Globalization.CultureInfo.InvariantCulture)) Then Throw New ArgumentException("property already exists")
			Dim BusinessProperty As BusinessProperty = New BusinessProperty(Name, DataType, Me.m_Portal, Me)
			AddHandler BusinessProperty.Changed, AddressOf Me.OnPropertyChanged
			AddHandler BusinessProperty.Validate, AddressOf Me.OnPropertyValidate
			' These settings are written after the constructor, so they override whatever defaults
			' the constructor gave m_Info.
			BusinessProperty.m_Info.m_ListStrict = ListStrict
			BusinessProperty.m_Info.m_ContentType = ContentType
			BusinessProperty.m_Info.m_MaxLength = MaxLength
			' ID, GUID and date properties are made nullable here. The stream overloads never set
			' AllowNull.
			If DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID OrElse DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID OrElse DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
				BusinessProperty.m_Info.m_AllowNull = True
			End If
			Me.m_PropertiesByName.Add(Name.ToLower(Globalization.CultureInfo.InvariantCulture), BusinessProperty)
			Me.RegisterSynchronisationInfo(BusinessProperty)
			Return BusinessProperty
		End Function
		Public Function Add(ByVal Name As String, ByVal DataType As BusinessProperty.BusinessPropertyDataTypeEnum, ByVal BrowseGUID As String, Optional ByVal ValidationRuleSQL As String = "", Optional ByVal MaxLength As Integer = 0) As BusinessProperty
			' Delegates to the overload above, passing 0 for ContentType and MaxLength. The
			' caller's MaxLength is applied next only for tID and tGUID; for other types
			' BrowseGUID, ValidationRuleSQL and MaxLength are ignored.
			Dim BusinessProperty As BusinessProperty = Me.Add(Name, DataType, True, 0, 0)
			If BusinessProperty.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID OrElse BusinessProperty.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
				BusinessProperty.m_Info.m_BrowseGUID = BrowseGUID
				BusinessProperty.m_Info.m_ValidationRuleSQL = ValidationRuleSQL
				BusinessProperty.m_Info.m_MaxLength = MaxLength
				BusinessProperty.m_Info.m_AllowNull = True
			ElseIf DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
				BusinessProperty.m_Info.m_AllowNull = True
			End If
			Return BusinessProperty
		End Function
		''' <summary>
		''' A member's name becomes the property's m_Field through ToString, such as
		''' "Stream_Stream3". The text after the last underscore forms the alias prefix.
		''' </summary>
		Public Enum StreamTableField
			Stream_Stream0
			Stream_Stream1
			Stream_Stream2
			Stream_Stream3
			Stream_Stream4
			Stream_Stream5
		End Enum
		Public Function Add(ByVal Name As String, ByVal StreamField As StreamTableField, ByVal DataType As BusinessProperty.BusinessPropertyDataTypeEnum, Optional ByVal ListStrict As Boolean = True, Optional ByVal MaxLength As Integer = 0) As BusinessProperty
			If Me.m_PropertiesByName.ContainsKey(Name.ToLower(Globalization.CultureInfo.InvariantCulture)) Then Throw New ArgumentException("property already exists")
			Dim BusinessProperty As BusinessProperty = New BusinessProperty(Name, DataType, Me.m_Portal, Me)
			AddHandler BusinessProperty.Changed, AddressOf Me.OnPropertyChanged
			AddHandler BusinessProperty.Validate, AddressOf Me.OnPropertyValidate
			BusinessProperty.m_Info.m_ListStrict = ListStrict
			BusinessProperty.m_Info.m_MaxLength = MaxLength
			Me.m_PropertiesByName.Add(Name.ToLower(Globalization.CultureInfo.InvariantCulture), BusinessProperty)
			' The name entry is already stored at this point; the alias and stream group are added
			' next.
			BusinessProperty.m_Info.m_Field = StreamField.ToString

			' Worked example: Name "Color" with Stream_Stream2 gives m_Field "Stream_Stream2",
			' which splits into "Stream" and "Stream2", so the alias key is "stream2_color".
			Dim t() As String = Split(BusinessProperty.m_Info.m_Field, "_")
			Dim u As String = t(t.GetUpperBound(0)) & "_" & BusinessProperty.Name
			Me.m_PropertiesByAlias.Add(u.ToLower(Globalization.CultureInfo.InvariantCulture), BusinessProperty)

			Dim Props As BusinessStreamProperties
			' One BusinessStreamProperties group exists per stream field in the owning item. The
			' first property for a field creates the group, and later ones reuse it.
			If Not Me.m_BusinessItem.m_StreamProps.ContainsKey(BusinessProperty.m_Info.m_Field) Then
				Props = New BusinessStreamProperties(BusinessProperty.m_Info.m_Field)
				Me.m_BusinessItem.m_StreamProps.Add(BusinessProperty.m_Info.m_Field, Props)
			Else
				Props = CType(Me.m_BusinessItem.m_StreamProps.Item(BusinessProperty.m_Info.m_Field), BusinessStreamProperties)
			End If
			Props.Add(BusinessProperty)
			Me.RegisterSynchronisationInfo(BusinessProperty)
			Return BusinessProperty
		End Function
		Private Sub RegisterSynchronisationInfo(ByVal p As BusinessProperty)
			If p.m_Info.m_SynchronizeWithProperty <> "" Then
				Dim val1 As String = p.m_Info.m_SynchronizeWithProperty
				' Example: if properties "A" and "B" both name "Total", the first call stores
				' {"a"}. The second call grows the array by one slot with ReDim Preserve, giving
				' {"a","b"}.
				Dim lst(0) As String
				' The key is stored exactly as written, without lowercasing, while the listed
				' names are lowercased.
				If Me.m_SynchronizedProperties.Contains(val1) Then
					lst = CType(Me.m_SynchronizedProperties(val1), String())
					ReDim Preserve lst(lst.Length)
					lst(lst.Length - 1) = p.Name.ToLower(Globalization.CultureInfo.InvariantCulture)
					Me.m_SynchronizedProperties(val1) = lst
				Else
					lst(0) = p.Name.ToLower(Globalization.CultureInfo.InvariantCulture)
					Me.m_SynchronizedProperties.Add(val1, lst)
				End If
			End If
		End Sub
		Public Function Add(ByVal Name As String, ByVal StreamField As StreamTableField, ByVal DataType As BusinessProperty.BusinessPropertyDataTypeEnum, ByVal BrowseGUID As String, Optional ByVal ValidationRuleSQL As String = "", Optional ByVal MaxLength As Integer = 0) As BusinessProperty
			' Passes MaxLength 0 to the stream Add. The caller's MaxLength, BrowseGUID and
			' ValidationRuleSQL are applied only to tID and tGUID properties.
			Dim BusinessProperty As BusinessProperty = Me.Add(Name, StreamField, DataType, True, 0)
			If BusinessProperty.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID OrElse BusinessProperty.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
				BusinessProperty.m_Info.m_BrowseGUID = BrowseGUID
				BusinessProperty.m_Info.m_ValidationRuleSQL = ValidationRuleSQL
				BusinessProperty.m_Info.m_MaxLength = MaxLength
			End If
			Return BusinessProperty
		End Function
		Public Sub Remove(ByVal Name As String)
			' A name match wins over an alias match. An alias is only looked up when no property
			' has that name.
			If Me.m_PropertiesByName.ContainsKey(Name.ToLower(Globalization.CultureInfo.InvariantCulture)) Then
				Dim p As BusinessProperty = CType(Me.m_PropertiesByName.Item(Name.ToLower(Globalization.CultureInfo.InvariantCulture)), BusinessProperty)
				RemoveHandler p.Changed, AddressOf Me.OnPropertyChanged
				RemoveHandler p.Validate, AddressOf Me.OnPropertyValidate
				Me.m_PropertiesByName.Remove(Name.ToLower(Globalization.CultureInfo.InvariantCulture))
				' A stream property's alias (the key the stream Add made) goes with it.
				Dim t() As String = Split(p.m_Info.m_Field, "_")
				' For a property without a stream field, m_Field gives a single part, so u becomes
				' "_" plus the name. That key was never added, so Item returns Nothing and nothing
				' is removed.
				Dim u As String = (t(t.GetUpperBound(0)) & "_" & p.Name).ToLower(Globalization.CultureInfo.InvariantCulture)
				' The identity check stops removal of an alias that belongs to a different
				' property.
				If Me.m_PropertiesByAlias.Item(u) Is p Then Me.m_PropertiesByAlias.Remove(u)
			ElseIf Me.m_PropertiesByAlias.ContainsKey(Name.ToLower(Globalization.CultureInfo.InvariantCulture)) Then
				Dim p As BusinessProperty = CType(Me.m_PropertiesByAlias.Item(Name.ToLower(Globalization.CultureInfo.InvariantCulture)), BusinessProperty)
				Me.m_PropertiesByAlias.Remove(Name.ToLower(Globalization.CultureInfo.InvariantCulture))
				' The alias is removed first, so the recursive call finds its alias lookup empty
				' and only drops the name entry and the handlers.
				Me.Remove(p.Name)
			Else
				' A name found in m_HT3 alone is not removable and lands here.
				Throw New ArgumentException("name doesn't exist: " & Name)
			End If
		End Sub
		''' <summary>
		''' Lookup order is m_PropertiesByName, m_PropertiesByAlias, then m_HT3; the first match
		''' wins. Matching is case-insensitive through invariant lowercasing.
		''' </summary>
		Default Public ReadOnly Property Item(ByVal Name As String) As BusinessProperty
			<System.Diagnostics.DebuggerStepThrough()>
			Get
				If Me.m_PropertiesByName.ContainsKey(Name.ToLower(Globalization.CultureInfo.InvariantCulture)) Then
					Return CType(Me.m_PropertiesByName.Item(Name.ToLower(Globalization.CultureInfo.InvariantCulture)), BusinessProperty)
				ElseIf Me.m_PropertiesByAlias.ContainsKey(Name.ToLower(Globalization.CultureInfo.InvariantCulture)) Then
					Return CType(Me.m_PropertiesByAlias.Item(Name.ToLower(Globalization.CultureInfo.InvariantCulture)), BusinessProperty)
				ElseIf Me.m_HT3.ContainsKey(Name.ToLower(Globalization.CultureInfo.InvariantCulture)) Then
					Return CType(Me.m_HT3.Item(Name.ToLower(Globalization.CultureInfo.InvariantCulture)), BusinessProperty)
				Else
					' A Name of Nothing fails earlier, on ToLower, with NullReferenceException
					' instead of this exception.
					Throw New ArgumentException("invalid property name: " & Name)
				End If
			End Get
		End Property
		<System.Diagnostics.DebuggerStepThrough()>
		Public Function Exists(ByVal Name As String) As Boolean
			' In Visual Basic, comparing Nothing with "" is True, so Nothing returns False here
			' instead of failing on ToLower.
			If Name = "" Then Return False
			Return (Me.m_PropertiesByName.ContainsKey(Name.ToLower(Globalization.CultureInfo.InvariantCulture)) OrElse Me.m_PropertiesByAlias.ContainsKey(Name.ToLower(Globalization.CultureInfo.InvariantCulture)) OrElse Me.m_HT3.ContainsKey(Name.ToLower(Globalization.CultureInfo.InvariantCulture)))
		End Function
		<System.Diagnostics.DebuggerStepThrough()>
		Public Function Count() As Integer
			' Counts distinct properties only. Aliases and m_HT3 entries are not counted, even
			' though Item and Exists resolve them.
			Return Me.m_PropertiesByName.Count
		End Function
		<System.Diagnostics.DebuggerStepThrough()>
		Public Function GetNames() As String()
			' The length is names plus aliases plus m_HT3 entries. Names fill the first slots and
			' alias texts follow.
			Dim t(Me.m_PropertiesByName.Count - 1 + Me.m_PropertiesByAlias.Count + Me.m_HT3.Count) As String
			Dim DE As DictionaryEntry
			Dim p As BusinessProperty
			Dim i As Integer
			For Each DE In Me.m_PropertiesByName
				t(i) = CType(DE.Value, BusinessProperty).Name
				i = i + 1
			Next
			For Each DE In Me.m_PropertiesByAlias
				p = CType(DE.Value, BusinessProperty)
				Dim X() As String = Split(p.m_Info.m_Field, "_")
				' Rebuilds the alias text from m_Field and the property's current Name in its
				' original case, instead of returning the lowercased key.
				t(i) = X(X.GetUpperBound(0)) & "_" & p.Name
				i = i + 1
			Next
			Return t
		End Function
		''' <summary>
		''' Collapses the storage types: byte, short, integer and long all map to tInteger, and
		''' double and decimal map to tDecimal. Any other input returns the default value of the
		''' result enum.
		''' </summary>
		Public Shared Function GetPropertyDatatype(ByVal d As BW2Global.DataTypeEnum) As BusinessProperty.BusinessPropertyDataTypeEnum
			Select Case d
				Case BW2Global.DataTypeEnum.tBoolean
					Return BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
				Case BW2Global.DataTypeEnum.tByte, BW2Global.DataTypeEnum.tShort, BW2Global.DataTypeEnum.tInteger, BW2Global.DataTypeEnum.tLong
					Return BusinessProperty.BusinessPropertyDataTypeEnum.tInteger
				Case BW2Global.DataTypeEnum.tDate
					Return BusinessProperty.BusinessPropertyDataTypeEnum.tDate
				Case BW2Global.DataTypeEnum.tDouble, BW2Global.DataTypeEnum.tDecimal
					Return BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
				Case BW2Global.DataTypeEnum.tString
					Return BusinessProperty.BusinessPropertyDataTypeEnum.tString
				Case BW2Global.DataTypeEnum.tUniqueID
					Return BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
				Case BW2Global.DataTypeEnum.tByteArray
					Return BusinessProperty.BusinessPropertyDataTypeEnum.tBytes
			End Select
		End Function
	End Class
	''' <summary>
	''' Compares BusinessProperty objects and plain strings by name in any mix, so a bare name
	''' string can be the search key against a property array.
	''' </summary>
	Public Class BusinessPropertyCompareByName
		Implements IComparer
		Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
			If TypeOf x Is BusinessProperty Then
				If TypeOf y Is BusinessProperty Then
					' String.CompareTo uses the current culture, so this order can differ from the
					' invariant-lowercased keys that BusinessProperties uses.
					Return CType(x, BusinessProperty).Name.CompareTo(CType(y, BusinessProperty).Name)
				Else
					Return CType(x, BusinessProperty).Name.CompareTo(CStr(y))
				End If
			Else
				If TypeOf y Is BusinessProperty Then
					Return CStr(x).CompareTo(CType(y, BusinessProperty).Name)
				Else
					Return CStr(x).CompareTo(CStr(y))
				End If
			End If
		End Function
	End Class
End Namespace
