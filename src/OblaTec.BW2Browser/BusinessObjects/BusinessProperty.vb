' Holds one field value of a business item and handles its reads and writes. The Value setter
' converts incoming objects to the declared data type, enforces the read-only rules and keeps list
' selections in step. It then runs the custom Validate handlers and the built-in checks in
' DoValidate, and raises Changed. A PropertyInfo supplies the static field definition, while
' per-instance fields override the browse GUID, the limits, and the read-only and required flags.
' The owning BusinessProperties collection gives access to the business item, receives Synchronize
' calls on changes and counts nested Changed events. Other methods turn the value into SQL
' literals, display text or browse lists through the portal's configuration, cache and translation
' services, and setting m_OnFill marks an assignment as a load, which skips validation, change
' flags and the read-only check.
Imports System.Globalization
Imports System.IO
Imports OblaTec.BW2Global
Imports System.Text.RegularExpressions
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Exceptions
Imports OblaTec.BW2Browser.TimeZoneConversion

Namespace BusinessObjects

    ''' <summary>
    ''' A property (represents a field in table)
    ''' </summary>
    ''' <remarks></remarks>
    Public Class BusinessProperty
        Implements IDisposable
        Implements IComparable

        ''' <summary>
        ''' Storage kinds that the Value setter converts to and that GetValueSQL and DisplayValue
        ''' format. Characteristic and CompositeItem reuse the numeric value 6 of tGUID, so any
        ''' comparison or Select Case against tGUID also matches them. They therefore have no
        ''' conversion path of their own in this class.
        ''' </summary>
        Public Enum BusinessPropertyDataTypeEnum
            tNone = 0
            tString = 1
            tInteger = 2
            tDecimal = 3
            tBoolean = 4
            tID = 5
            tGUID = 6
            tDate = 7
            tColor = 8
            tBytes = 9
            tBinary = 10
            tArrayOfLong = 11
            ' Attribute kinds that OblaTec.BusinessSuite tells apart from tID (a characteristic, a person of one dimension):
            ' both are the stored attribute data type 6 (characteristic/custom dimension) that its readers test.
            Characteristic = 6
            CompositeItem = 6
        End Enum


        ''' <summary>
        ''' indicates change of property value
        ''' </summary>
        ''' <param name="sender">the property itself</param>
        ''' <param name="OldValue">the previous value</param>
        ''' <remarks></remarks>
        Public Event Changed(ByVal sender As BusinessProperty, ByVal OldValue As Object)

        ''' <summary>
        ''' allows custom validation of data
        ''' </summary>
        ''' <param name="sender">the Property itself</param>
        ''' <param name="NewValue">the Value to be set</param>
        ''' <param name="cancel">to cancel the change, set this to true</param>
        ''' <remarks></remarks>
        Public Event Validate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)

        ''' <summary>
        ''' indicates change of list
        ''' </summary>
        ''' <param name="sender">the property itself</param>
        ''' <param name="NewList">the new list</param>
        ''' <remarks></remarks>
        Public Event ListChanged(ByVal sender As BusinessProperty, ByVal NewList As ListItems)

        ''' <summary>
        ''' indicates change of ReadOnly flag
        ''' </summary>
        ''' <remarks></remarks>
        Public Event ReadOnlyChanged()

        ''' <summary>
        ''' Indicates that the fallback default value has been changed.
        ''' </summary>
        Public Event FallbackDefaultValueChanged(sender As BusinessProperty)

        ''' <summary>
        ''' Static definition of the field (name, table, data type, limits, list items, rules).
        ''' Dispose sets it to Nothing. Only some getters guard against that; most members
        ''' dereference it directly.
        ''' </summary>
        Friend m_Info As PropertyInfo         '' info structure
        ''' <summary>
        ''' Set by the Value setter when a real change happens outside a fill, and by multiselect
        ''' selection changes. The OriginalValue setter clears it. HasChanged consults it only for
        ''' managed values or for items that have no ID yet.
        ''' </summary>
        Friend m_Changed As Boolean           '' changed flag
        Private m_ForceSave As Boolean
        ''' <summary>
        ''' The converted content. For multiselect lists it is kept Nothing, because the getter
        ''' rebuilds the value from the list selection.
        ''' </summary>
        Friend m_Value As Object              '' content
        ''' <summary>
        ''' The value before the most recent assignment. It is passed to Changed handlers and
        ''' refreshed at the end of each assignment, so the next event again receives the preceding
        ''' value.
        ''' </summary>
        Friend m_OldValue As Object           '' old content
        ''' <summary>
        ''' The baseline that HasChanged compares against. InitDataType sets it to the type default
        ''' and the OriginalValue setter replaces it.
        ''' </summary>
        Friend m_OriginalValue As Object      '' original content
        ''' <summary>
        ''' Combined with m_CustomReadOnly in the ReadOnly getter. Neither flag can clear the
        ''' conditions checked in RealReadOnly, and the Value setter checks only RealReadOnly.
        ''' </summary>
        Friend m_ReadOnly As Boolean
        Private m_CustomReadOnly As Boolean
        Private m_CustomRequiresValue As Boolean
        ''' <summary>
        ''' Raised by ManagedValue and OverrideReadOnly for the duration of one assignment and reset
        ''' in a Finally block, so an exception cannot leave the property writable.
        ''' </summary>
        Friend m_OverrideReadOnly As Boolean  '' for overriding readonly flag
        ''' <summary>
        ''' While true, the Value setter skips the read-only check, the Validate event, DoValidate
        ''' and the Changed event. The list selection handler also skips its change notification.
        ''' </summary>
        Friend m_OnFill As Boolean            '' filling parameters from db
        Friend m_Filled As Boolean            '' has been filled
        ''' <summary>
        ''' Defaults to True. A property added by code may raise its MaxLength above the info
        ''' length, and RealReadOnly skips the item-level read-only check for it while the item is
        ''' initializing.
        ''' </summary>
        Friend m_AddedByCode As Boolean = True    '' if set, indicates that this property has been added by code e.g. alternative content
        ''' <summary>
        ''' Defaults to True, and InitDataType also forces it for managed-value content.
        ''' </summary>
        Friend m_MustNotSave As Boolean = True    '' indicates that this property shall not saved back to the db.
        Friend m_DefaultSet As Boolean = False    '' indicates that the property has been set to default content

        ''' <summary>
        ''' Declared WithEvents, so the CountChange and SelectionChange handlers below follow
        ''' whichever ListItems instance is assigned to this field, including the one created in
        ''' LoadListItems.
        ''' </summary>
        Private WithEvents m_List As ListItems '' list of items (restrict property to some values )

        ''' <summary>
        ''' Separator used to join and split multiselect keys in Value, GetValueSQL and the setter.
        ''' GetBrowseListItems also uses it to split the CachedProperties list of a business object.
        ''' </summary>
        Private Const m_ListValueSeparator As String = ";"
        Private Const m_ListDisplayValueSeparator As String = ";" 'not allowed in properties for now due to LQ table data -> each property for Listitem

        Private m_Portal As Portal
        ''' <summary>
        ''' May be Nothing. BusinessItem then returns Nothing, and most paths that reach the item or
        ''' call Synchronize check it first.
        ''' </summary>
        Private m_Properties As BusinessProperties

        ''' <summary>
        ''' User-level additions that GetValidationRuleSQL, GetValidationRuleRecommendedSQL and
        ''' GetRegularExpression combine with, or prefer over, the info values.
        ''' </summary>
        Private m_UserValidationRuleSQL As String
        Private m_UserRegularExpression As String

        Private m_UserValidationRuleRecommendedSQL As String
        Private m_UserValidationRuleRecommendedFilter As List(Of SimpleSQLFilter)
        Private m_AllowManagedUpdate As Boolean = False

        ''' <summary>
        ''' Compared by IsFallbackDefaultValue. While the current value equals it, the property is
        ''' treated as not explicitly set, and a new fallback clears the value.
        ''' </summary>
        Private m_FallbackDefaultValue As Object = Nothing
        ''' <summary>
        ''' Per-instance overrides. The getters treat 0 or "" as "no override" and fall back to
        ''' m_Info, so an override cannot blank out a limit that the info defines.
        ''' </summary>
        Private m_maxLength As Integer = 0
        Private m_browseGuid As String = ""
        Private m_minValue As String = ""

        Private m_maxValue As String = ""

        ''' <summary>
        ''' initialize a new property
        ''' </summary>
        ''' <param name="Name">the name of the property</param>
        ''' <param name="DataType">the type of the data</param>
        ''' <param name="BItem">the Owner</param>
        ''' <param name="Properties">the properties collection to which this property belongs</param>
        ''' <param name="ContentType">the contenttype i.e. normal or encrypted</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal Name As String, ByVal DataType As BusinessPropertyDataTypeEnum, ByVal BItem As BusinessItem, Properties As BusinessProperties, Optional ContentType As PropertyInfo.ContentType = PropertyInfo.ContentType.ctNormal)
            MyBase.New()
            m_Info = New PropertyInfo
            m_Info.m_Name = Name
            m_Info.m_DataType = DataType
            m_Info.m_ContentType = ContentType
            ' The item is read only for its portal. The link back to the item comes from
            ' Properties, which may point to a different collection.
            m_Portal = BItem.Portal
            m_Properties = Properties
            ' Must run after the info fields are filled, because it reads the name, content type
            ' and data type to choose the default value and the baselines.
            InitDataType()
        End Sub

        Friend Sub New(ByVal Name As String, ByVal DataType As BusinessPropertyDataTypeEnum, ByVal Portal As Portal, Properties As BusinessProperties)
            MyBase.New()
            m_Info = New PropertyInfo
            m_Info.m_Name = Name
            m_Info.m_DataType = DataType
            m_Portal = Portal
            m_Properties = Properties
            ' Marks the collection's object-id column. "Person_boid" splits into two parts and
            ' becomes BOID; "Order_Person_boid" splits into three parts and stays a plain integer.
            ' Only this constructor applies the rule.
            If DataType = BusinessPropertyDataTypeEnum.tInteger AndAlso Name.EndsWith("_boid", StringComparison.InvariantCultureIgnoreCase) AndAlso Split(Name, "_").Length = 2 Then
                m_Info.m_PropertyType = PropertyInfo.PropertyTypeEnum.BOID
            End If
            InitDataType()

        End Sub

        ''' <summary>
        ''' creates a new property
        ''' </summary>
        ''' <param name="p">the propertyinfo structure</param>
        ''' <param name="Portal">the applicationportal</param>
        ''' <param name="Properties">the properties collection to which this property belongs</param>
        ''' <remarks></remarks>
        Friend Sub New(ByVal p As PropertyInfo, ByVal Portal As Portal, Properties As BusinessProperties)
            MyBase.New()
            m_Info = p
            m_Portal = Portal
            m_Properties = Properties
            ' The list is built before InitDataType so the value defaults are set last. A
            ' malformed list definition is traced and ignored, leaving the property without a list
            ' instead of failing construction.
            If m_Info.m_ListItems.Length > 0 Then
                Try
                    LoadListItems()
                Catch ex As Exception
                    m_Portal.Trace.BW2Trace(ex, Me)
                End Try
            End If
            InitDataType()
        End Sub

        ''' <summary>
        ''' Drops the references only. After this, guarded getters such as Name, BrowseGUID, IsEmpty
        ''' and Tags return empty results, while members that read m_Info without a check fail.
        ''' </summary>
        Friend Sub Dispose() Implements IDisposable.Dispose
            m_Info = Nothing
            m_List = Nothing
            m_Portal = Nothing
            m_Properties = Nothing
            m_Value = Nothing
            m_OldValue = Nothing
            m_OriginalValue = Nothing
        End Sub

        ''' <summary>
        ''' the name of the property
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property Name() As String
            <DebuggerStepThrough>
            Get
                ' Without info the getter ends without an assignment and yields Nothing.
                If Not m_Info Is Nothing Then Name = m_Info.m_Name
            End Get
        End Property

        ''' <summary>
        ''' the name of the stream property (which is differnt from the datatbase column - sic!)
        ''' </summary>
        Public ReadOnly Property StreamPropertyFullName As String
            Get
                ' Without a field the name is used as is. Otherwise the last underscore segment of
                ' the field is prefixed: field "A_B_C" with name "X" gives "C_X".
                If m_Info.m_Field = "" Then
                    Return m_Info.m_Name
                Else
                    Dim lSplit As String() = Split(m_Info.m_Field, "_")

                    Return lSplit(lSplit.GetUpperBound(0)) & "_" & m_Info.m_Name
                End If
            End Get
        End Property

        ''' <summary>
        ''' the businessitem the property belogs to
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property BusinessItem() As BusinessItem
            <DebuggerStepThrough>
            Get
                If m_Properties Is Nothing Then Return Nothing
                Return m_Properties.m_BusinessItem
            End Get
        End Property

        Public Property RelationBusinessObject As BusinessObjectInfo
            <DebuggerStepThrough()>
            Get
                ' Looks the browse GUID up among business object definitions and yields Nothing
                ' when it is not one, for example when it names a group.
                Return If(m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(Me.BrowseGUID), m_Portal.ConfigurationInfo.BusinessObjectInfos(Me.BrowseGUID), Nothing)
            End Get
            Set(value As BusinessObjectInfo)
                Me.BrowseGUID = value.GUID
            End Set
        End Property

        Public ReadOnly Property RelationBusinessObjectGroup As BusinessObjectGroupInfo
            <DebuggerStepThrough>
            Get
                ' Same lookup among business object groups, so a GUID that belongs to a single
                ' object yields Nothing here.
                Return If(m_Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(Me.BrowseGUID), m_Portal.ConfigurationInfo.BusinessObjectGroupInfos(Me.BrowseGUID), Nothing)
            End Get
        End Property

        ''' <summary>
        ''' get/set the guid for browse fields
        ''' </summary>
        Public Property BrowseGUID() As String
            <DebuggerStepThrough>
            Get
                ' The per-instance override wins. Setting it back to "" returns to the info value.
                If m_browseGuid <> "" Then Return m_browseGuid
                If m_Info Is Nothing Then Return ""
                Return m_Info.m_BrowseGUID
            End Get
            Set(ByVal Value As String)
                m_browseGuid = Value
                ' Raises ReadOnlyChanged on every assignment, even an unchanged one. MinValue,
                ' MaxValue and RequiresValue do the same, so ReadOnlyChanged listeners hear about
                ' all of these settings.
                RaiseReadOnlyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether Update as Managed Value is allowed
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property AllowManagedUpdate() As Boolean
            Get
                Return m_AllowManagedUpdate
            End Get
            Set(ByVal Value As Boolean)
                m_AllowManagedUpdate = Value
            End Set
        End Property

        Public Property OriginalValue() As Object
            <DebuggerStepThrough>
            Get
                Return m_OriginalValue
            End Get
            <DebuggerStepThrough>
            Set(ByVal Value As Object)
                ' Assigning a baseline declares the property unchanged. m_Value is left as it is,
                ' so HasChanged may still report a difference through the value comparison.
                m_OriginalValue = Value
                m_Changed = False ' original content and value are the unchanged
            End Set
        End Property

        ''' <summary>
        ''' the value of the property
        ''' being a value type ( boolean, integer, datetime etc. ) DBnull is translated to the default content :
        ''' integer type DBnull content will result in 0, boolean content will result in false, datetime in 00:00:00 01.01.0001 etc.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property Value() As Object
            Get
                ' An object-id column reports the owning business object's ID, whatever m_Value
                ' holds, and needs a BusinessItem to be present.
                If m_Info.m_PropertyType = PropertyInfo.PropertyTypeEnum.BOID Then Return Me.BusinessItem.BusinessObject.ID

                If Not m_List Is Nothing Then
                    ' Multiselect values are rebuilt from the selection on each read. With keys 1
                    ' to 4 and items 1 and 3 selected, the result is "1;3".
                    If m_List.Type = ListItems.ListItemsType.MultiSelect Then
                        Dim ValuesArray As String() = Nothing
                        Dim SelectedItemDetectedCount As Integer = 0
                        ReDim ValuesArray(m_List.Count - 1)
                        For i As Integer = 0 To m_List.Count - 1
                            If m_List(i).Selected Then
                                ValuesArray(SelectedItemDetectedCount) = CStr(m_List(i).Key)
                                SelectedItemDetectedCount = SelectedItemDetectedCount + 1
                            End If
                        Next
                        If SelectedItemDetectedCount = 0 Then
                            ' No selection yields the empty string, not Nothing, so callers
                            ' comparing against Nothing see a difference.
                            Return ""
                        End If
                        ' The array was sized for every item; this trims it to the selected count
                        ' before joining.
                        ReDim Preserve ValuesArray(SelectedItemDetectedCount - 1)
                        Return Join(ValuesArray, m_ListValueSeparator)
                    Else
                        Return m_Value
                    End If
                Else
                    Return m_Value
                End If
            End Get
            Set(ByVal Value As Object)
                Dim lCancel As Boolean
                Try
                    ' Assigning another property copies its current value, so list-derived values
                    ' of the source are taken as their joined string form.
                    If TypeOf Value Is BusinessProperty Then Value = DirectCast(Value, BusinessProperty).Value

                    ' it is allowed to load a readonly property with value
                    ' other times a readonly property may never be changed
                    If Not m_OverrideReadOnly AndAlso Not m_OnFill AndAlso RealReadOnly Then
                        ' allow a custom description for every property preceded by multiple fallbacks
                        If Not m_Portal.Translation.ContainsTranslation("PropertyNameIsReadOnly", "") Then
                            ' The message is chosen in three steps: a fixed English text when no
                            ' "PropertyNameIsReadOnly" translation exists, otherwise that template
                            ' formatted with the raw name, or with the translated field caption
                            ' when the name itself has a translation.
                            Throw New BW2SecurityException("Property '" & Name & "' is read only")
                        End If
                        Dim str1 As String = m_Portal.Translation.GetFieldCurrentCaption("PropertyNameIsReadOnly", "")
                        If Not m_Portal.Translation.ContainsTranslation(Name, "") Then
                            Throw New BW2SecurityException(String.Format(str1, Name))
                        End If
                        Dim str2 As String = m_Portal.Translation.GetFieldCurrentCaption(Name, "")
                        Throw New BW2SecurityException(String.Format(str1, str2))
                    End If
                    ' Starts as the raw input. A strict list may replace it with the matching key,
                    ' or with Nothing, before type conversion.
                    Dim DestinationValue As Object = Value

                    ''
                    '' prepare custom dataitems
                    ''
                    If Not m_List Is Nothing Then
                        If m_List.Type = ListItems.ListItemsType.MultiSelect Then
                            '' set the stringvalue
                            m_OnFill = True
                            ' m_OnFill stops the selection handler from raising Changed for each
                            ' toggled item. The change flag is saved, cleared and restored, so
                            ' loading a multiselect value leaves it as it was before.
                            Dim lWasChanged As Boolean = Me.m_Changed
                            m_Changed = False
                            If TypeOf Value Is String Then
                                ' A string is split on ";". Each existing key is selected and
                                ' unknown keys are ignored: "1;9" on a list holding only 1 selects
                                ' 1 alone.
                                Dim lKeys() As String = Split(DirectCast(Value, String), m_ListValueSeparator)
                                m_List.ClearSelection()
                                For i As Integer = 0 To lKeys.GetUpperBound(0)
                                    If m_List.KeyExists(lKeys(i)) Then m_List.GetItem(lKeys(i)).Selected = True
                                Next
                            ElseIf TypeOf Value Is Object() Then
                                ' An object array selects items by typed key. Other input types
                                ' leave the selection cleared only when they are strings or
                                ' arrays; anything else leaves it untouched.
                                Dim lValues As Object() = DirectCast(Value, Object())
                                m_List.ClearSelection()
                                For i As Integer = 0 To lValues.GetUpperBound(0)
                                    If m_List.KeyExists(lValues(i)) Then m_List.GetItem(lValues(i)).Selected = True
                                Next
                            End If
                            m_OnFill = False
                            m_Changed = lWasChanged OrElse m_Changed
                            ' The stored value stays Nothing because the getter derives it from
                            ' the selection. Exit Property skips type conversion, validation,
                            ' Synchronize and the Changed event.
                            m_Value = Nothing
                            m_OldValue = Nothing
                            Exit Property
                        End If

                        ' A strict list accepts only its keys. Non-strict lists keep the raw input
                        ' and leave the selection alone.
                        If m_Info.m_ListStrict Then
                            '' set the listvalue

                            If m_List.KeyExists(Value) Then
                                ' first check if key exists 
                                DestinationValue = Value
                                ' An exact key match wins over a caption match, so a caption that
                                ' equals another item's key selects that other item.
                                m_List.GetItem(Value).Selected = True
                            ElseIf m_List.CaptionExists(CStr(Value)) Then
                                ' then check if caption exists
                                DestinationValue = m_List.GetKeyFromCaption(CStr(Value))
                                ' A caption is mapped back to its key. With an item keyed 2 and
                                ' captioned "Two", assigning "Two" stores 2.
                                m_List.GetItem(DestinationValue).Selected = True
                            ElseIf m_List.Count = 0 OrElse CStr(Value) = "" OrElse Value Is Nothing Then
                                ' 26.10.2011 if list is empty or if key = "" --> do not select anything
                                If m_List.KeyExists("") Then
                                    ' An empty input on a strict list selects an item keyed ""
                                    ' when one exists; otherwise the value becomes Nothing with no
                                    ' selection.
                                    DestinationValue = ""
                                    m_List.GetItem("").Selected = True
                                Else
                                    DestinationValue = Nothing
                                    m_List.ClearSelection()
                                End If
                            Else
                                ' An unknown value on a strict list silently becomes Nothing
                                ' instead of raising an error.
                                DestinationValue = Nothing
                                m_List.ClearSelection()
                            End If
                        End If

                    End If

                    Dim NewValue As Object
                    ''
                    '' now store the Value in the desired format
                    ''
                    If TypeOf (DestinationValue) Is IResolver Then
                        ' don't mess with RegVariable or ResolveID 
                        ' the checkings above are only needed for listfields
                        NewValue = DestinationValue
                    Else
                        ' Converts the value into the single runtime type each data type stores
                        ' (Boolean, String, Long, Decimal, Color, Date, Byte(), Long()). That
                        ' keeps the Equals comparison below consistent.
                        Select Case m_Info.m_DataType
                            Case BusinessPropertyDataTypeEnum.tBoolean
                                ' Tri-state booleans keep Nothing for empty input. Plain booleans
                                ' turn Nothing or "" into False.
                                If m_Info.m_ContentType = PropertyInfo.ContentType.ctTriState AndAlso (DestinationValue Is Nothing OrElse (TypeOf DestinationValue Is String AndAlso CStr(DestinationValue) = "")) Then
                                    NewValue = Nothing
                                ElseIf DestinationValue Is Nothing OrElse (TypeOf DestinationValue Is String AndAlso CStr(DestinationValue) = "") Then
                                    NewValue = False
                                Else
                                    Try
                                        NewValue = CBool(DestinationValue)
                                    Catch
                                        Throw New InvalidCastException("wrong Datatype !")
                                    End Try
                                End If
                            Case BusinessPropertyDataTypeEnum.tString
                                Try
                                    ' CStr of Nothing gives "", so the Nothing check only guards
                                    ' other conversions; strings are never stored as Nothing.
                                    NewValue = CStr(DestinationValue)
                                    If NewValue Is Nothing Then NewValue = ""
                                Catch ex As Exception
                                    Throw New InvalidCastException("wrong Datatype !")
                                End Try

                                ' Checks the info length, not the MaxLength property override.
                                ' With an info length of 5, "abcdef" raises an ArgumentException
                                ' naming the field.
                                If m_Info.m_MaxLength > 0 AndAlso CStr(NewValue).Length > m_Info.m_MaxLength Then
                                    Throw New ArgumentException("value exceeds fieldlength (" & CStr(m_Info.m_MaxLength) & ") for " & m_Info.Name)
                                End If

                            Case BusinessPropertyDataTypeEnum.tInteger
                                ' "" becomes Nothing when the column allows null, or 0L otherwise.
                                ' Nothing stays Nothing. Other input goes through CLng, so 3.7 is
                                ' stored as 4L.
                                If TypeOf DestinationValue Is String AndAlso CStr(DestinationValue) = "" Then
                                    If m_Info.m_AllowNull Then ' in case some foreignkey is not initialized
                                        NewValue = Nothing
                                    Else
                                        NewValue = 0L
                                    End If
                                ElseIf DestinationValue Is Nothing Then
                                Else
                                    Try
                                        NewValue = CLng(DestinationValue)
                                    Catch
                                        Throw New InvalidCastException("wrong Datatype !")
                                    End Try
                                End If
                            Case BusinessPropertyDataTypeEnum.tColor
                                Try
                                    ' String input is parsed in order: "Transparent" or "Empty"
                                    ' give Color.Empty, a leading letter tries a named color, "#"
                                    ' tries an HTML color, and "A=" tries four comma-separated
                                    ' parts. Parse failures are swallowed and leave Nothing.
                                    If TypeOf Value Is String Then
                                        Dim ColorString As String = CStr(Value)
                                        NewValue = Nothing
                                        If ColorString.Length > &H0 Then
                                            ' check for special .net color 
                                            If (ColorString = "Transparent") OrElse (ColorString = "Empty") Then NewValue = Color.Empty
                                            ' first check for color name e.g Green etc
                                            If NewValue Is Nothing AndAlso Char.IsLetter(ColorString.Chars(0)) Then
                                                Try
                                                    NewValue = Color.FromName(ColorString)
                                                Catch
                                                End Try
                                            End If
                                            ' then check for HTML color 
                                            If NewValue Is Nothing AndAlso ColorString.Chars(0) = "#"c Then
                                                Try
                                                    NewValue = ColorTranslator.FromHtml(ColorString)
                                                Catch
                                                End Try
                                            End If
                                            'check for other known string
                                            If NewValue Is Nothing AndAlso ColorString.StartsWith("A=") Then
                                                Try
                                                    Dim lParts() As String = Split(ColorString, ",")
                                                    If lParts.Length = 4 Then
                                                        NewValue = Color.FromArgb(CInt(lParts(0).Trim), CInt(lParts(1).Trim), CInt(lParts(2).Trim), CInt(lParts(3).Trim))
                                                    End If
                                                Catch
                                                End Try
                                            End If
                                        End If
                                    Else
                                        ' Non-string input must already be a Color; anything else
                                        ' ends in the InvalidCastException below.
                                        NewValue = CType(DestinationValue, Color)
                                    End If
                                Catch
                                    Throw New InvalidCastException("wrong Datatype !")
                                End Try
                            Case BusinessPropertyDataTypeEnum.tID
                                ' test if destination value is of type resolveid

                                If TypeOf DestinationValue Is ResolveID Then
                                    NewValue = DestinationValue
                                ElseIf TypeOf DestinationValue Is String AndAlso Not IsNumeric(DestinationValue) Then
                                    Try
                                        ' A non-numeric string is treated as a GUID and mapped to
                                        ' its item ID, with "" becoming Nothing or 0L. A lookup
                                        ' failure raises "invalid Guid !".
                                        If CStr(DestinationValue) = "" Then
                                            If m_Info.m_AllowNull Then
                                                NewValue = Nothing
                                            Else
                                                NewValue = 0L
                                            End If
                                        Else
                                            NewValue = m_Portal.ConfigurationInfo.GetIDFromGUID(CStr(DestinationValue))
                                        End If
                                    Catch
                                        Throw New InvalidCastException("invalid Guid !")
                                    End Try
                                Else
                                    Try
                                        ' Numbers and numeric strings go through CLng. With
                                        ' AllowNull a zero ID is stored as Nothing, so 0 and
                                        ' Nothing count as the same empty reference.
                                        NewValue = CLng(DestinationValue)
                                    Catch
                                        Throw New InvalidCastException("wrong Datatype !")
                                    End Try
                                    If m_Info.m_AllowNull AndAlso CLng(NewValue) = 0 Then NewValue = Nothing
                                End If
                            Case BusinessPropertyDataTypeEnum.tDecimal
                                ' Same empty handling as integers, using 0D. Other input goes
                                ' through CDec.
                                If TypeOf DestinationValue Is String AndAlso CStr(DestinationValue) = "" Then
                                    If m_Info.m_AllowNull Then ' in case some foreignkey is not initialized
                                        NewValue = Nothing
                                    Else
                                        NewValue = 0D
                                    End If
                                ElseIf DestinationValue Is Nothing Then

                                Else
                                    Try
                                        NewValue = CDec(DestinationValue)
                                    Catch
                                        Throw New InvalidCastException("wrong Datatype !")
                                    End Try
                                End If
                            ' Numeric input is taken as an item ID and replaced by that item's
                            ' GUID when the lookup succeeds. GUID text is then lower-cased,
                            ' trimmed and stripped of braces: " {AB-CD} " becomes "ab-cd".
                            Case BusinessPropertyDataTypeEnum.tGUID
                                Try
                                    If TypeOf DestinationValue Is String Then
                                        Dim dummy As Long = 0
                                        If Long.TryParse(CStr(DestinationValue), dummy) Then
                                            Try
                                                DestinationValue = m_Portal.ConfigurationInfo.GetGUIDFromID(dummy)
                                            Catch
                                            End Try
                                        End If
                                    Else
                                        If IsNumeric(DestinationValue) Then
                                            Try
                                                DestinationValue = m_Portal.ConfigurationInfo.GetGUIDFromID(CLng(DestinationValue))
                                            Catch
                                            End Try
                                        End If
                                    End If
                                    If CStr(DestinationValue) <> "" Then
                                        DestinationValue = CStr(DestinationValue).ToLower(CultureInfo.InvariantCulture).Trim
                                        DestinationValue = CStr(DestinationValue).TrimEnd("}".ToCharArray)
                                        DestinationValue = CStr(DestinationValue).TrimStart("{".ToCharArray)
                                    End If
                                    NewValue = DestinationValue
                                Catch
                                    Throw New InvalidCastException("wrong Datatype !")
                                End Try
                            Case BusinessPropertyDataTypeEnum.tDate
                                Try
                                    ' Nothing is kept as Nothing. With AllowNull, "" and a Date of
                                    ' zero ticks also become Nothing; otherwise zero-tick dates
                                    ' are stored as they are.
                                    If DestinationValue Is Nothing OrElse (m_Info.m_AllowNull AndAlso ((TypeOf DestinationValue Is String AndAlso CStr(DestinationValue) = "") OrElse (TypeOf DestinationValue Is Date AndAlso CDate(DestinationValue).Ticks = 0L))) Then
                                        NewValue = Nothing
                                    Else
                                        NewValue = CDate(DestinationValue)
                                    End If
                                Catch
                                    Throw New InvalidCastException("wrong Datatype !")
                                End Try
                            Case BusinessPropertyDataTypeEnum.tBytes
                                Try
                                    If TypeOf DestinationValue Is MemoryStream Then
                                        ' A MemoryStream is copied into an array; any other value
                                        ' must already be a Byte() or Nothing.
                                        NewValue = DirectCast(DestinationValue, MemoryStream).ToArray
                                    Else
                                        NewValue = DirectCast(DestinationValue, Byte())
                                    End If
                                Catch
                                    Throw New InvalidCastException("wrong Datatype !")
                                End Try
                            Case BusinessPropertyDataTypeEnum.tBinary
                                Try
                                    If TypeOf DestinationValue Is MemoryStream Then
                                        NewValue = DirectCast(DestinationValue, MemoryStream).ToArray
                                    ElseIf TypeOf DestinationValue Is String Then
                                        Dim MyDestinationvalueAsstring As String = DirectCast(DestinationValue, String)
                                        ' Accepts the text DisplayValue produces for binaries: a
                                        ' leading "[len = n]" is cut off at the first "]" before
                                        ' the rest is converted back to bytes.
                                        If MyDestinationvalueAsstring.StartsWith("[") AndAlso MyDestinationvalueAsstring.IndexOf("]") >= 0 Then
                                            ' strip off implicite length
                                            MyDestinationvalueAsstring = MyDestinationvalueAsstring.Substring(MyDestinationvalueAsstring.IndexOf("]") + 1)
                                        End If
                                        NewValue = TextConverter.TextToByteArray(MyDestinationvalueAsstring)
                                    Else
                                        NewValue = DirectCast(DestinationValue, Byte())
                                    End If
                                Catch
                                    Throw New InvalidCastException("wrong Datatype !")
                                End Try

                            Case BusinessPropertyDataTypeEnum.tArrayOfLong
                                ' Only arrays are accepted. Other input leaves NewValue Nothing,
                                ' so the property is cleared.
                                If TypeOf DestinationValue Is Array Then
                                    Try
                                        NewValue = DirectCast(DestinationValue, Long())
                                    Catch
                                        Throw New InvalidCastException("wrong Datatype !")
                                    End Try
                                End If
                            Case BusinessPropertyDataTypeEnum.tNone
                                ' Untyped properties store the input unchanged.
                                NewValue = DestinationValue
                        End Select
                    End If

                    ' While the item suppresses sub-requests, a resolver value is stored directly
                    ' without validation or Changed event, and m_OldValue is aligned so the next
                    ' assignment compares against it.
                    If TypeOf (NewValue) Is ResolveID OrElse TypeOf NewValue Is IResolver Then
                        If Me.BusinessItem IsNot Nothing AndAlso Me.BusinessItem.SuppressSubRequests() Then
                            '' if guid is not initialized, set the original value first
                            m_Value = NewValue
                            If Not m_Properties Is Nothing Then m_Properties.Synchronize(Me)
                            m_OldValue = m_Value
                            Exit Property
                        End If
                    End If
                    Dim lChanged As Boolean = False

                    ' Values differ when exactly one side is Nothing or Equals fails on the stored
                    ' boxed value. Because the conversions above produce matching types, 5L
                    ' against 5L counts as unchanged.
                    If (m_Value Is Nothing AndAlso Not NewValue Is Nothing) OrElse _
                       (NewValue Is Nothing AndAlso Not m_Value Is Nothing) OrElse _
                       (Not m_Value Is Nothing AndAlso Not m_Value.Equals(NewValue)) Then
                        ''
                        '' values differ, there is a change
                        ''
                        If Not m_OnFill Then
                            Try
                                ' Handlers receive NewValue by reference and may replace it or set
                                ' the cancel flag. A BW2DataException is rethrown as is; other
                                ' exceptions are wrapped in BW2InvalidDataException with the bound
                                ' control. Both cases record the message on the item first.
                                RaiseEvent Validate(Me, NewValue, lCancel)
                            Catch ex As BW2DataException
                                ' only set manually/custom validation errors on businessitem
                                ' system validation errors shall not be overwritten
                                If Me.BusinessItem IsNot Nothing Then
                                    Me.BusinessItem.InvalidProperty(Me) = ex.DisplayText
                                End If
                                Throw
                            Catch ex As Exception
                                ' only set manually/custom validation errors on businessitem
                                ' system validation errors shall not be overwritten
                                If Me.BusinessItem IsNot Nothing Then
                                    Me.BusinessItem.InvalidProperty(Me) = ex.Message
                                End If
                                Throw New BW2InvalidDataException(Me, Me.FindControl(), ex, "")
                            End Try

                            ' Cancelling leaves the stored value, flags and m_OldValue untouched.
                            If lCancel Then Exit Property

                            ' Runs after the handlers, so the built-in min, max, uniqueness and
                            ' pattern checks see any replacement a handler made.
                            DoValidate(NewValue)
                        End If
                        m_Value = NewValue
                        lChanged = True
                    Else
                        ''
                        '' no change
                        ''
                        If Me.BusinessItem IsNot Nothing Then Me.BusinessItem.InvalidProperty(Me) = ""
                    End If

                    If lChanged Then
                        ' Synchronize is called for real changes even during a fill, so linked
                        ' properties follow loaded values as well.
                        If Not m_Properties Is Nothing Then m_Properties.Synchronize(Me)
                    End If

                    If Not m_OnFill Then
                        '' if value differs, indicate change
                        If lChanged Then
                            m_Changed = True
                            If Not m_Properties Is Nothing Then
                                ' The depth counter lets the collection detect nested Changed
                                ' handling. The Finally block restores it even when a handler
                                ' throws.
                                m_Properties.m_ChangingDepth += 1
                            End If
                            Try
                                ' m_OldValue still holds the previous value here because it is
                                ' refreshed only after the event.
                                RaiseEvent Changed(Me, m_OldValue)
                            Finally
                                If Not m_Properties Is Nothing Then
                                    m_Properties.m_ChangingDepth -= 1
                                End If
                            End Try
                        End If
                    End If

                    '' this is also needed for internal
                    '' use, e.g. to be able to reset to the original value
                    m_OldValue = m_Value
                Catch ex As Exception
                    Throw
                End Try
            End Set
        End Property

        Public Property ManagedValue() As Object
            Get
                ' Reads the same value as Value; only writing differs.
                Return Value
            End Get
            Set(ByVal Value As Object)
                ' Lets code write a read-only property once, for example when a new fallback
                ' clears a value. The flag is reset in Finally.
                m_OverrideReadOnly = True
                Try
                    Me.Value = Value
                Finally
                    m_OverrideReadOnly = False
                End Try
            End Set
        End Property
        Public ReadOnly Property ValueAsInt64() As Long
            Get
                ' An empty or not-yet-resolved ID reads as 0, so callers do not have to handle
                ' Nothing or a ResolveID.
                If Value Is Nothing Then
                    Return 0&
                ElseIf TypeOf Value Is ResolveID Then
                    Return 0&
                End If
                Return CLng(Value)
            End Get
        End Property
        Public ReadOnly Property ValueAsInt32() As Integer
            Get
                Return CInt(Value)
            End Get
        End Property
        Public ReadOnly Property ValueAsDateTime() As DateTime
            Get
                Return CType(Value, DateTime)
            End Get
        End Property

        Public ReadOnly Property ValueAsNullableDateTime() As DateTime?
            Get
                ' The single-argument IsEmpty already covers Nothing, zero-tick dates and
                ' resolvers. The comparison below also maps a default Date to Nothing.
                If IsEmpty Then Return Nothing

                Dim dateValue As DateTime = CDate(Value)

                ' Comparing with Nothing compares with the default Date (zero ticks), so an unset
                ' date without AllowNull also reads as Nothing.
                If dateValue = Nothing Then
                    Return Nothing
                End If

                Return dateValue
            End Get
        End Property

        Public ReadOnly Property ValueAsBoolean() As Boolean
            Get
                Return CBool(Value)
            End Get
        End Property
        Public ReadOnly Property ValueAsString() As String
            Get
                Return CStr(Value)
            End Get
        End Property
        Public ReadOnly Property ValueAsDecimal() As Decimal
            Get
                Return CDec(Value)
            End Get
        End Property
        Public ReadOnly Property ValueAsBinary() As Byte()
            Get
                Return DirectCast(Value, Byte())
            End Get
        End Property
        ''' <summary>
        ''' truncates a string in regard to temporary fieldlength, embeds an elipsis and returns true if truncated (only if field is a string of cause)
        ''' else assigns and returns false
        ''' </summary>
        ''' <param name="s">the string to be truncated</param>
        ''' <param name="trunc">the string to be assigned at the end ( default is '...' )</param>
        ''' <returns>true if truncated</returns>
        ''' <remarks></remarks>
        Public Function TruncateAndAssign(ByVal s As String, Optional ByVal trunc As String = "...") As Boolean
            ' With a max length of 10 and the default "...", a 15-character string becomes its
            ' first 7 characters plus "...". When the limit is not longer than the ellipsis, the
            ' text is cut without one. The result is assigned through the Value setter, so
            ' validation and Changed still apply.
            Dim lTruncated As Boolean = False
            If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tString Then
                If m_Info.MaxLength > 0 AndAlso Len(s) > m_Info.MaxLength Then
                    If m_Info.MaxLength > Len(trunc) Then
                        s = Left(s, m_Info.MaxLength - Len(trunc)) & trunc
                    Else
                        s = Left(s, m_Info.MaxLength)
                    End If
                    lTruncated = True
                End If
            End If
            Value = s
            Return lTruncated
        End Function

        Public ReadOnly Property IsDataMissing() As Boolean
            <DebuggerStepThrough>
            Get
                ' Managed values are filled by the database and never count as missing. Otherwise
                ' a required value is missing when it is Nothing, a zero ID, an empty string or
                ' GUID, or a zero-tick date. Resolvers count as present.
                If m_Info Is Nothing Then Return False
                If m_Info.IsManaged Then Return False
                If RequiresValue Then
                    If m_Value Is Nothing Then Return True
                    If TypeOf m_Value Is IResolver Then Return False
                    If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tID AndAlso TypeOf m_Value Is ResolveID Then Return False
                    If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tID AndAlso CLng(m_Value) = 0L Then Return True
                    If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tString AndAlso CStr(m_Value) = "" Then Return True
                    If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tGUID AndAlso CStr(m_Value) = "" Then Return True
                    If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tDate AndAlso CDate(m_Value).Ticks = 0L Then Return True
                End If
                Return False
            End Get
        End Property

        Public ReadOnly Property HasChanged() As Boolean
            <DebuggerStepThrough>
            Get
                ' For managed values, or on an item without ID, the change flag alone can report a
                ' change. This covers values set before the first save that happen to equal the
                ' baseline.
                If m_Info.m_ContentType = PropertyInfo.ContentType.ctManagedValue OrElse Me.BusinessItem.ID = 0 Then ' a first call of Post is done when original data in code have been read but not yet posted.
                    If m_Changed Then Return True
                End If
                ' Reference identity catches both-Nothing and same-instance cases. Otherwise
                ' Equals decides, so two equal boxed Longs count as unchanged.
                If m_Value Is m_OriginalValue Then
                    Return False
                ElseIf m_Value Is Nothing AndAlso Not m_OriginalValue Is Nothing Then
                    Return True
                Else
                    Return Not m_Value.Equals(m_OriginalValue)
                End If
            End Get
        End Property

        Public Property ForceSave() As Boolean
            Get
                Return m_ForceSave
            End Get
            Set(ByVal Value As Boolean)
                m_ForceSave = Value
            End Set
        End Property

        ''' <summary>defines naughty property values</summary>
        ''' <remarks></remarks>
        Public ReadOnly Property IsEmpty() As Boolean
            <DebuggerStepThrough>
            Get
                ' A ResolveID or resolver is never empty even though no concrete ID is known yet.
                ' A color is empty only for Color.Empty, not for black.
                If m_Info Is Nothing Then Return False
                If m_Value Is Nothing Then Return True
                If TypeOf m_Value Is ResolveID Then Return False
                If TypeOf m_Value Is IResolver Then Return False
                If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tID AndAlso CLng(m_Value) = 0L Then Return True
                If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tString AndAlso CStr(m_Value) = "" Then Return True
                If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tGUID AndAlso CStr(m_Value) = "" Then Return True
                If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tDate AndAlso CDate(m_Value).Ticks = 0L Then Return True
                If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tColor Then Return CType(m_Value, Color).IsEmpty
                Return False
            End Get
        End Property

        ''' <summary>
        ''' defines naughty property values
        ''' </summary>
        ''' <param name="NewValue">the value for which true shall be returned if it means "empty"</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsEmpty(ByVal NewValue As Object) As Boolean
            Get
                ' Same rules applied to a candidate value. DoValidate uses it to skip the
                ' uniqueness query for empty input.
                If m_Info Is Nothing Then Return False
                If NewValue Is Nothing Then Return True
                If TypeOf (NewValue) Is IResolver Then Return False
                If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tID AndAlso CLng(NewValue) = 0L Then Return True
                If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tString AndAlso CStr(NewValue) = "" Then Return True
                If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tGUID AndAlso CStr(NewValue) = "" Then Return True
                If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tDate AndAlso CDate(NewValue).Ticks = 0L Then Return True
                If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tColor Then Return CType(NewValue, Color).IsEmpty
                Return False
            End Get
        End Property


        Public Property MinValue As String
            <DebuggerStepThrough>
            Get
                ' The override wins when non-empty. DoValidate reads the limit through this
                ' property for numbers and strings.
                If m_minValue <> "" Then Return m_minValue
                If m_Info Is Nothing Then Return ""
                Return m_Info.m_Min
            End Get
            Set(value As String)
                m_minValue = value
                RaiseReadOnlyChanged()
            End Set
        End Property

        Public Property MaxValue As String
            <DebuggerStepThrough>
            Get
                If m_maxValue <> "" Then Return m_maxValue
                If m_Info Is Nothing Then Return ""
                Return m_Info.m_Max
            End Get
            Set(value As String)
                m_maxValue = value
                RaiseReadOnlyChanged()
            End Set
        End Property

        ''' <summary>the database table the property belongs to</summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Table() As String
            <DebuggerStepThrough>
            Get
                Return m_Info.m_Table
            End Get
        End Property

        ''' <summary>the datatype of the property</summary>
        ''' <remarks></remarks>
        Public ReadOnly Property DataType() As BusinessPropertyDataTypeEnum
            <DebuggerStepThrough>
            Get
                Return m_Info.m_DataType
            End Get
        End Property

        ''' <summary>the Autonumbertype</summary>
        ''' <remarks></remarks>
        Public ReadOnly Property AutoNumberType() As PropertyInfo.AutoNumberType
            <DebuggerStepThrough>
            Get
                Return m_Info.m_AutoNumber
            End Get
        End Property

        ''' <summary>the contenttype i.e. normal or encrypted</summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ContentType() As PropertyInfo.ContentType
            <DebuggerStepThrough>
            Get
                If m_Info Is Nothing Then Return PropertyInfo.ContentType.ctNormal
                Return m_Info.m_ContentType
            End Get
        End Property

        ''' <summary>indicates a Phonenumber</summary>
        ''' <remarks></remarks>
        Public ReadOnly Property IsPhoneNumber() As Boolean
            <DebuggerStepThrough>
            Get
                Select Case m_Info.m_ContentType
                    Case PropertyInfo.ContentType.ctPhoneNumber, PropertyInfo.ContentType.ctCellPhone
                        Return True
                End Select
                Return False
            End Get
        End Property

        Public ReadOnly Property IsCellPhone() As Boolean
            <DebuggerStepThrough>
            Get
                Select Case m_Info.m_ContentType
                    Case PropertyInfo.ContentType.ctCellPhone
                        Return True
                End Select
                Return False
            End Get
        End Property


        ''' <summary>indicates an Emailaddress</summary>
        ''' <remarks></remarks>
        Public ReadOnly Property IsEmailAddress() As Boolean
            <DebuggerStepThrough>
            Get
                Return m_Info.m_ContentType = PropertyInfo.ContentType.ctEmailAddress
            End Get
        End Property

        ''' <summary>
        ''' get/set a temporary maxlength for a property content
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property MaxLength() As Integer
            <DebuggerStepThrough>
            Get
                If m_maxLength > 0 Then Return m_maxLength
                Return m_Info.m_MaxLength
            End Get
            Set(ByVal Value As Integer)
                ' Properties backed by a column may only narrow the length; properties added by
                ' code may also widen it. Setting 0 clears the override.
                If Not AddedByCode AndAlso Value > m_Info.m_MaxLength Then Throw New BW2SecurityException("Content Length cannot be set to a larger value.")
                m_maxLength = Value
            End Set
        End Property

        Public ReadOnly Property Tags As String()
            Get
                If m_Info Is Nothing Then Return Nothing
                ' Returns a copy so callers cannot modify the tag array held by the info.
                Return DirectCast(m_Info.m_Tags.Clone(), String())
            End Get
        End Property

        ''' <summary>Is readonly property calculated by database?</summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property IsManaged() As Boolean
            <DebuggerStepThrough>
            Get
                Return m_Info.IsManaged
            End Get
        End Property

        ''' <summary>Is property a system property?</summary>
        Public ReadOnly Property IsSystem As Boolean
            <DebuggerStepThrough()>
            Get
                ' Object-id and row-id columns count as system properties and are also forced
                ' read-only in RealReadOnly.
                Return m_Info.PropertyType = PropertyInfo.PropertyTypeEnum.BOID OrElse m_Info.PropertyType = PropertyInfo.PropertyTypeEnum.ID
            End Get
        End Property

        ''' <summary>Is property is object_id specific property (e.g. Item_ID, Address_ID)?</summary>
        Public ReadOnly Property IsID As Boolean
            <DebuggerStepThrough()>
            Get
                Return m_Info.PropertyType = PropertyInfo.PropertyTypeEnum.ID
            End Get
        End Property

        ''' <summary>Is property a BOID/ (e.g. Item_boid, Address_boid)?</summary>
        Public ReadOnly Property IsBOID As Boolean
            <DebuggerStepThrough()>
            Get
                Return m_Info.PropertyType = PropertyInfo.PropertyTypeEnum.BOID
            End Get
        End Property

        ''' <summary>get/set the displayvalue for properties</summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <param name="Translation"></param>
        ''' <remarks></remarks>
        Public Overloads ReadOnly Property DisplayValue(Optional ByVal Translation As String = "", Optional ByVal TranslateFormat As String = "") As String
            Get
                ''
                '' if is listitem, display the listvalue
                ''
                If Not m_List Is Nothing Then
                    ' Multiselect lists show the selected captions joined with ";". With no
                    ' selection the array is trimmed to zero length and the result is "".
                    If m_List.Type = ListItems.ListItemsType.MultiSelect Then
                        Dim ValuesArray As String() = Nothing
                        Dim SelectedItemDetectedCount As Integer = 0
                        ReDim ValuesArray(m_List.Count - 1)
                        For i As Integer = 0 To m_List.Count - 1
                            If m_List(i).Selected Then
                                ValuesArray(SelectedItemDetectedCount) = m_List(i).m_CurrentCaption
                                SelectedItemDetectedCount = SelectedItemDetectedCount + 1
                            End If
                        Next
                        ReDim Preserve ValuesArray(SelectedItemDetectedCount - 1)
                        Return String.Join(m_ListDisplayValueSeparator, ValuesArray)
                    End If
                    ' A strict list shows the selected caption, or "" when nothing is selected,
                    ' whatever m_Value holds.
                    If m_Info.m_ListStrict Then
                        If Not m_List.SelectedItem Is Nothing Then
                            Return m_List.SelectedItem.m_CurrentCaption
                        Else
                            Return ""
                        End If
                    End If
                End If

                Select Case m_Info.m_DataType
                    Case BusinessPropertyDataTypeEnum.tID, BusinessPropertyDataTypeEnum.tGUID
                        Dim lID As Long = 0

                        If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tGUID Then
                            ' A GUID without a browse target is shown raw. Otherwise it is mapped
                            ' to an item ID and shown like an ID reference.
                            If BrowseGUID = "" Then Return CStr(m_Value)
                            If CStr(m_Value) <> "" Then lID = m_Properties.m_BusinessItem.Portal.ConfigurationInfo.GetIDFromGUID(CStr(m_Value))
                        Else
                            lID = CLng(m_Value)
                        End If

                        If lID <> 0 Then
                            ''
                            ''=============================================================================================================
                            ''    
                            '' display name of referrered item
                            ''
                            ''=============================================================================================================
                            ''
                            If m_Portal.m_Cache.CacheExists(lID) Then
                                Try
                                    ' A translation tree other than the property's own name first
                                    ' maps the ID to a related item, whose cached text is then
                                    ' shown in the requested format.
                                    If Translation <> "" AndAlso Not String.Equals(Translation, m_Info.m_Name, StringComparison.InvariantCultureIgnoreCase) Then
                                        lID = m_Properties.m_BusinessItem.Portal.Cache.GetTranslationTree(Translation).Translate(lID)
                                    End If
                                    Return m_Portal.m_Cache.GetItemText(lID, TranslateFormat)
                                Catch ex As Exception
                                End Try
                            Else
                                ' Items not in the cache show the raw stored value instead of a
                                ' name.
                                Return CStr(m_Value)
                            End If
                        Else
                            Return ""
                        End If

                    Case BusinessPropertyDataTypeEnum.tBytes
                        If m_Value Is Nothing Then
                            Return ""
                        Else
                            Try
                                Dim lBytes() As Byte = DirectCast(m_Value, Byte())
                                ' Byte arrays are summarized by length only, for example "[len =
                                ' 3]".
                                Return "[len = " & CStr(lBytes.Length) & "]"
                            Catch
                                Return CStr(m_Value)
                            End Try
                        End If
                    Case BusinessPropertyDataTypeEnum.tBinary
                        If m_Value Is Nothing Then
                            Return ""
                        Else
                            Try
                                Dim lBytes() As Byte = CType(m_Value, Byte())
                                ' Binaries show their length prefix followed by the text form. The
                                ' tBinary branch of the setter strips that prefix again, so this
                                ' text can be assigned back.
                                Return ("[len = " & CStr(lBytes.Length) & "]") & TextConverter.ByteArrayToText(lBytes)
                            Catch
                                Return CStr(m_Value)
                            End Try
                        End If
                    Case BusinessPropertyDataTypeEnum.tColor
                        Try
                            Dim lColor As Color = CType(m_Value, Color)
                            ' Named colors give their name and opaque colors an HTML code.
                            ' Color.Empty gives "Transparent", which the setter reads back as
                            ' Color.Empty. A half-transparent red gives "A=128, R=255, G=0, B=0".
                            If lColor.IsNamedColor Then
                                Return lColor.Name
                            ElseIf lColor.A = 255 Then
                                Return ColorTranslator.ToHtml(lColor)
                            ElseIf lColor.IsEmpty Then
                                Return "Transparent"
                            Else
                                Return "A=" & CStr(lColor.A) & ", R=" & CStr(lColor.R) & ", G=" & CStr(lColor.G) & ", B=" & CStr(lColor.B)
                            End If
                        Catch
                            If m_Value Is Nothing Then Return "" Else Return CType(m_Value, Color).ToString
                        End Try
                    Case Else
                        If m_Value Is Nothing Then
                            Return ""
                        Else
                            Return m_Value.ToString
                        End If
                End Select
            End Get
        End Property

        Public ReadOnly Property RealReadOnly() As Boolean
            Get
                If Not m_Properties Is Nothing Then
                    ' The item's read-only state applies unless the property was added by code and
                    ' the item is still initializing, which lets code-added properties be filled
                    ' during setup. A missing item also counts as read-only.
                    If Not m_AddedByCode OrElse Not m_Properties.m_BusinessItem.m_Initializing Then
                        If m_Properties.m_BusinessItem Is Nothing OrElse m_Properties.m_BusinessItem.ReadOnly Then Return True
                    End If
                End If
                '' most readonly flags are given by infos
                ''hard coded below are other cases
                If m_Info.m_PropertyType = PropertyInfo.PropertyTypeEnum.BOID OrElse m_Info.m_PropertyType = PropertyInfo.PropertyTypeEnum.ID Then Return True
                ' item_ key is not updated
                If m_Info.m_Name.StartsWith("item_", StringComparison.InvariantCultureIgnoreCase) Then Return True
                ' Managed values, columns of the tbw2items table and properties synchronized from
                ' another property are always read-only, because their content comes from
                ' elsewhere.
                If m_Info.IsManaged Then Return True
                If Not m_Info.m_Table Is Nothing AndAlso String.Equals(m_Info.m_Table, "tbw2items", StringComparison.InvariantCultureIgnoreCase) Then Return True
                If m_Info.m_SynchronizeWithProperty <> "" Then Return True
                Return False
            End Get
        End Property

        ''' <summary>
        ''' indicates a readonly property or property value
        ''' </summary>
        Public Property [ReadOnly]() As Boolean
            Get
                ' The effective flag stacks, in order: hard rules, the info flag, the editability
                ' setting, then the custom and internal flags. The setter can only add to it.
                If RealReadOnly Then Return True
                If m_Info.IsReadOnly Then Return True

                If m_Info.m_Editable = PropertyInfo.Editable.ReadOnly Then Return True

                If m_Info.m_Editable = PropertyInfo.Editable.OnCreate Then
                    ' Fields editable only on creation lock once the item has a database ID.
                    If Me.m_Properties.m_BusinessItem.m_ID <> 0 Then Return True
                End If

                Return Me.m_ReadOnly OrElse Me.m_CustomReadOnly
            End Get
            Set(ByVal Value As Boolean)
                ' Compares the effective flag before and after, so ReadOnlyChanged fires only when
                ' the visible state flips, not when an already locked property is set again.
                Dim LastReadOnly As Boolean = [ReadOnly]
                m_CustomReadOnly = Value
                If LastReadOnly <> [ReadOnly] Then
                    RaiseReadOnlyChanged()
                End If
            End Set
        End Property

        Public Sub SetReadOnlyAndResetValue(isReadOnly As Boolean, Optional defaultValue As Object = Nothing)
            If isReadOnly Then
                ' A non-empty value that differs from the default is reset through the Value
                ' setter, with validation and Changed, before the lock is applied. Empty values
                ' are kept even if the default differs.
                If Not Me.IsEmpty AndAlso Not Object.Equals(Me.Value, defaultValue) Then
                    Me.Value = defaultValue
                End If
                Me.ReadOnly = True
            Else
                Me.ReadOnly = False
            End If
        End Sub

        Public Property RequiresValue() As Boolean
            <DebuggerStepThrough>
            Get
                ' Either the info or the per-instance flag makes the value required, so the setter
                ' cannot relax an info requirement.
                Return Me.m_CustomRequiresValue OrElse m_Info.m_RequiresValue
            End Get
            <DebuggerStepThrough>
            Set(value As Boolean)
                Me.m_CustomRequiresValue = value
                Me.RaiseReadOnlyChanged()
            End Set
        End Property

        ''' <summary>indicates a recommended value</summary>
        ''' <remarks></remarks>
        Public ReadOnly Property RecommendedValue() As Boolean
            <DebuggerStepThrough>
            Get
                Return m_Info.m_RecommendedValue
            End Get
        End Property

        Public ReadOnly Property IsContentProtected() As Boolean
            Get
                Return ContentType = PropertyInfo.ContentType.ctContentProtected
            End Get
        End Property

        ''' <summary>
        ''' indicates that this property shall not be saved back to the database
        ''' </summary>
        Public Property MustNotSave() As Boolean
            Get
                Return m_MustNotSave
            End Get
            Set(Value As Boolean)
                m_MustNotSave = Value
            End Set
        End Property

        ''' <summary>
        ''' the propertie has been added by code e.g. to hold alternative content and does not exist in Database and is not saved back to the database automatically.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property AddedByCode() As Boolean
            <DebuggerStepThrough>
            Get
                Return m_AddedByCode
            End Get
        End Property

        ''' <summary>provides a lookup command</summary>
        ''' <remarks></remarks>
        Public ReadOnly Property LookUp() As PropertyInfo.LookUpType
            Get
                Return m_Info.m_LookUp
            End Get
        End Property

        ''' <summary>provides a lookup command</summary>
        ''' <remarks></remarks>
        Public ReadOnly Property LookUpKey() As String
            Get
                Return m_Info.m_LookUpKey
            End Get
        End Property

        ''' <summary>provides a lookupdestinationfield</summary>
        ''' <remarks></remarks>
        Public ReadOnly Property LookUpDestField() As String
            Get
                Return m_Info.m_LookUpDestinationField
            End Get
        End Property

        ''' <summary>if a list is assigned, changing the value results in changing the list selection and changing the selection changes the value</summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property ListItems() As ListItems
            <DebuggerStepThrough>
            Get
                Return m_List
            End Get
            Set
                ' Byte arrays cannot be shown as list choices, so assigning a list to such a
                ' property is refused.
                If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tBytes Then
                    Throw New ArgumentException("byte-type cannot have listitems !")
                End If

                ' An empty list counts as no list, so an item-less list removes list behaviour
                ' entirely.
                If Not (Value Is Nothing) AndAlso Value.Count = 0 Then
                    Value = Nothing
                End If
                Dim lOldContent As Object = Nothing
                Dim lOldList As ListItems = m_List
                If Not Value Is Nothing AndAlso Value.Type = ListItems.ListItemsType.MultiSelect Then
                    ' For a new multiselect list, the current value is read through the old list
                    ' first so it can be reapplied as a selection in the new one.
                    lOldContent = Me.Value
                End If
                m_List = Value
                If Not m_List Is Nothing Then
                    If m_List.Type = ListItems.ListItemsType.MultiSelect Then
                        '' set the stringvalue
                        m_OnFill = True
                        ' Reapplied as a fill, so no validation or per-item change events run. A
                        ' single Changed event is raised below if the joined result differs.
                        Me.Value = lOldContent
                        m_OnFill = False
                        If lOldContent Is Nothing Then lOldContent = ""
                        Dim lNewContent As Object = Me.Value
                        ' The old content counts as "" when it was Nothing. With "1;3" before and
                        ' only item 1 existing in the new list, the new content is "1", so Changed
                        ' fires.
                        If lNewContent Is Nothing AndAlso Not lOldContent Is Nothing OrElse Not lNewContent Is Nothing AndAlso Not lNewContent.Equals(lOldContent) Then
                            RaiseEvent Changed(Me, m_OldValue)
                        End If
                        m_OldValue = lNewContent
                    Else
                        ' Single-select lists reuse the count-change logic to reselect or clear
                        ' the current value.
                        m_List_CountChange()
                    End If
                End If
                ' ListChanged fires only when a different instance is assigned, including a change
                ' to or from no list.
                If Not m_List Is lOldList Then RaiseEvent ListChanged(Me, m_List)
            End Set
        End Property

        ''' <summary>
        ''' Applies an enumeration type as the list items
        ''' </summary>
        ''' <param name="enumType">type of the enumeration</param>
        Public Sub SetListItemsFromEnum(enumType As Type)
            ' The default caption prefix is the enum type name plus "_": enum Status with member
            ' Open looks up the caption key "Status_Open".
            SetListItemsFromEnum(enumType, enumType.Name + "_")
        End Sub

        Public Sub SetListItemsFromEnum(enumType As Type, translationPrefix As String)
            If Not enumType.IsEnum Then
                Throw New ArgumentException("enumType")
            End If

            Dim lItems As ListItems

            ' Without a prefix the member names are used as captions; otherwise each caption comes
            ' from the translation service.
            If String.IsNullOrEmpty(translationPrefix) Then
                lItems = New ListItems(True)

                For Each enumValue As Object In [Enum].GetValues(enumType)
                    lItems.Add(CLng(enumValue), enumValue.ToString())
                Next
            Else
                lItems = New ListItems(False)
                For Each enumValue As Object In [Enum].GetValues(enumType)
                    Dim valueName As String = enumValue.ToString()
                    lItems.Add(CLng(enumValue), Me.BusinessItem.Portal.Translation.GetFieldCurrentCaption(translationPrefix + valueName, "").ToString())
                Next
            End If

            Me.ListItems = lItems
            ' Enum lists are strict, so only member values or their captions can be assigned.
            Me.ListStrict = True

            ' An empty property is set to the first member's key so the list always starts with a
            ' selection.
            If Me.IsEmpty Then
                Me.Value = lItems.Item(0).Key
            End If
        End Sub

        Private Sub LoadListItems()
            ' keys are typed objects to speed up and clean up item requests
            m_List = New ListItems(True)
            Dim lValue As Object
            ' Converts each raw key to the type the setter produces, so list keys compare equal to
            ' stored values. Decimal keys are stored as Double.
            For i As Integer = 0 To m_Info.m_ListItems.GetUpperBound(0)
                Try
                    Select Case m_Info.m_DataType
                        ' Boolean, color and binary types get no list entries, since their keys
                        ' are set to Nothing and skipped below.
                        Case BusinessPropertyDataTypeEnum.tBoolean, BusinessPropertyDataTypeEnum.tColor, BusinessPropertyDataTypeEnum.tBytes, BusinessPropertyDataTypeEnum.tBinary
                            lValue = Nothing
                        Case BusinessPropertyDataTypeEnum.tDate
                            lValue = CDate(m_Info.m_ListItems(i).Key)
                        Case BusinessPropertyDataTypeEnum.tDecimal
                            lValue = CDbl(m_Info.m_ListItems(i).Key)
                        Case BusinessPropertyDataTypeEnum.tInteger, BusinessPropertyDataTypeEnum.tID
                            lValue = CLng(m_Info.m_ListItems(i).Key)
                        Case Else
                            lValue = m_Info.m_ListItems(i).Key
                    End Select
                Catch ex As Exception
                    ' A key that cannot be converted, such as "abc" for an integer field, is
                    ' dropped instead of failing the whole list.
                    lValue = Nothing
                End Try
                If Not lValue Is Nothing Then
                    Dim lCaption As String
                    ' Without a caption key the key text is shown; 42 is shown as "42".
                    If m_Info.m_ListItems(i).CaptionKey = "" Then
                        lCaption = CStr(lValue)
                    Else
                        lCaption = m_Info.m_ListItems(i).CaptionKey
                    End If
                    ' Duplicate keys keep their first entry.
                    If Not m_List.KeyExists(lValue) Then m_List.Add(lValue, lCaption)
                End If
            Next
        End Sub

        Public Function GetBrowseListItems(Optional ByVal DropDownDisplayFormat As String = "Medium", Optional Translation As String = "*") As ListItems

            Dim lList As New ListItems(False)

            ' Nullable, non-required references get a leading entry with key 0 and the
            ' "BW2BrowseSelectNone" caption, which the setter stores as Nothing for AllowNull IDs.
            If m_Info.m_AllowNull AndAlso Not RequiresValue Then
                Dim lZerolistitemcaption As String = Me.BusinessItem.GetCaptionByKey("BW2BrowseSelectNone")
                lList.Add(0L, lZerolistitemcaption)
            End If

            Dim lSortKeyword As String = "#sort#"

            Dim lGroupObject As Boolean
            With Me.BusinessItem.Portal
                Dim lObj() As Long
                Dim lDisplayFormat As String
                lDisplayFormat = DropDownDisplayFormat
                ' The candidate IDs are restricted by this property's combined validation rule, so
                ' the dropdown offers only values that the rule allows.
                lObj = Me.BusinessItem.BrowseGetIDs(Me.BrowseGUID, "", lDisplayFormat, Me.GetValidationRuleSQL(), "")

                lGroupObject = .ConfigurationInfo.BusinessObjectGroupInfos.Exists(Me.BrowseGUID)

                For i As Integer = 0 To lObj.GetUpperBound(0)
                    Dim Obj As Long = lObj(i)

                    ' Without a display format the numeric ID is shown as the caption.
                    If lDisplayFormat = "" Then
                        lList.Add(Obj, CStr(Obj))
                    Else
                        Dim lCaption As String = ""

                        ' A format like "P#sort#Q" builds the caption as the text for P, then
                        ' "#sort#", then the text for Q. The list is sorted by that combined
                        ' caption, and the loop at the end removes everything up to the keyword.
                        Dim lSortStringPosition As Integer = lDisplayFormat.IndexOf(lSortKeyword, StringComparison.InvariantCultureIgnoreCase)
                        If lSortStringPosition = -1 Then
                            lCaption = .Cache.GetItemText(Obj, lDisplayFormat)
                            If lCaption Is Nothing Then
                                lCaption = ""
                            End If
                        Else
                            Dim l1st As String = lDisplayFormat.Substring(0, lSortStringPosition)
                            Dim lCaption1st As String = .Cache.GetItemText(Obj, l1st)
                            Dim l2nd As String = lDisplayFormat.Substring(lSortStringPosition + lSortKeyword.Length)
                            Dim lCaption2nd As String = .Cache.GetItemText(Obj, l2nd)
                            lCaption = lCaption1st & lSortKeyword & lCaption2nd
                        End If

                        ' Browse targets that are groups prefix each caption with the caption of
                        ' the item's own business object, so entries from different objects can be
                        ' told apart.
                        If lGroupObject Then
                            If .Cache.CacheExists(Obj) Then
                                lCaption = .ConfigurationInfo.BusinessObjectInfos(.Cache.GetItemBOID(Obj)).CurrentCaption & ": " & lCaption
                            End If
                        End If

                        lList.Add(Obj, lCaption)


                        '===========================================================================

                        If .Cache.CacheExists(Obj) Then
                            Dim lPictureKeyIndex As Integer = -1
                            ' Finds the first cached property ending in _picturekey or
                            ' _picturename and takes the cached value at the same position as the
                            ' entry's picture. This relies on the cache values following the
                            ' CachedProperties order.
                            Dim lCachedProperties() As String = Split(.ConfigurationInfo.BusinessObjectInfos(.Cache.GetItemBOID(Obj)).CachedProperties.ToLower(CultureInfo.InvariantCulture), m_ListValueSeparator)
                            For lPictureKeyIndex = 0 To lCachedProperties.GetUpperBound(0)
                                If lCachedProperties(lPictureKeyIndex).EndsWith("_picturekey") OrElse lCachedProperties(lPictureKeyIndex).EndsWith("_picturename") Then
                                    lList.GetItem(Obj).m_PictureID = .Cache.GetCacheItem(Obj).Values(lPictureKeyIndex)
                                    Exit For
                                End If
                            Next
                        End If
                        '===========================================================================

                    End If
                Next
            End With

            '' sort
            lList.Sort()

            '' remove sort keywords

            For i As Integer = 0 To lList.Count - 1
                ' Runs after sorting, so the part before "#sort#" decided the order but only the
                ' part after it is shown.
                Dim lCaptionText As String = lList(i).m_CurrentCaption
                Dim i2 As Integer = lCaptionText.IndexOf(lSortKeyword, StringComparison.InvariantCultureIgnoreCase)
                If i2 <> -1 Then
                    lList(i).m_CurrentCaption = lCaptionText.Substring(i2 + lSortKeyword.Length)
                End If
                lCaptionText = Nothing
            Next

            Return lList

        End Function

        ''' <summary>listitems shall be strictly applied (dropdownonly)</summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property ListStrict() As Boolean
            <DebuggerStepThrough>
            Get
                ' Unlike the other overrides, this writes into m_Info itself rather than a
                ' per-instance field.
                Return m_Info.m_ListStrict
            End Get
            Set(ByVal Value As Boolean)
                m_Info.m_ListStrict = Value
            End Set
        End Property

        Friend Sub SetListStrict(ByVal Value As Boolean)
            m_Info.m_ListStrict = Value
        End Sub

        Private Sub m_List_CountChange() Handles m_List.CountChange
            ' Changing a single-select list's items drops its selection, so the current value is
            ' matched again. The key is tried first, then a caption equal to the value's text; a
            ' strict list with no match clears the value.
            If m_List.Type <> ListItems.ListItemsType.MultiSelect Then
                ''
                '' setting listitems
                '' removes a selection !!!!!!!
                '' but not always, for autoselection of first
                ''
                m_List.ClearSelection()

                Dim lOldValue As Object = m_Value
                Dim m_StringValue As String = ""
                ' Only value types are turned into caption text, so a string value is matched by
                ' key alone.
                If TypeOf (m_Value) Is ValueType Then
                    Try
                        m_StringValue = CStr(m_Value)
                    Catch
                        m_StringValue = ""
                    End Try
                End If
                If m_List.KeyExists(m_Value) Then
                    ''
                    '' reselect
                    ''
                    m_List.GetItem(m_Value).Selected = True
                ElseIf m_StringValue <> "" AndAlso m_List.CaptionExists(m_StringValue) Then
                    ''
                    '' reselect by captions based on idarray
                    ''
                    m_Value = m_List.GetItem(m_List.GetKeyFromCaption(m_StringValue)).Key
                    ' A caption match replaces the value with that item's key. Value 5 matching
                    ' the caption "5" of an item keyed "A" stores "A".
                    m_List.GetItem(m_Value).Selected = True
                ElseIf ListStrict Then
                    m_Value = Nothing
                End If

                ' Changed is raised here without setting m_Changed, so a list rebuild is reported
                ' to listeners but not counted by HasChanged.
                If (lOldValue Is Nothing AndAlso Not m_Value Is Nothing) OrElse _
                   (Not lOldValue Is Nothing AndAlso m_Value Is Nothing) OrElse _
                   (Not lOldValue Is Nothing AndAlso Not lOldValue.Equals(m_Value)) Then
                    RaiseValueChange()
                End If
                m_OldValue = m_Value
            End If
        End Sub

        Private Sub m_List_SelectionChange() Handles m_List.SelectionChange
            ' Multiselect values live in the selection, so each selection change outside a fill
            ' raises Changed, marks the property changed and records the new joined value as
            ' m_OldValue.
            If m_List.Type = ListItems.ListItemsType.MultiSelect Then
                If Not m_OnFill Then
                    RaiseValueChange()
                    m_Changed = True
                    m_OldValue = Value
                End If
            End If
        End Sub

        Friend Sub RaiseReadOnlyChanged()
            RaiseEvent ReadOnlyChanged()
        End Sub

        Friend Sub RaiseValueChange()
            RaiseEvent [Changed](Me, m_OldValue)
        End Sub

        ''' <summary>
        ''' initialises the datatype
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InitDataType()
            ' for attachmentcount there is a special class to handle the insert and retrieval of the BWFile_Attachment_ContentOfAttachment_ displayname
            If m_Info.m_Name.EndsWith("_attachmentcount", StringComparison.InvariantCultureIgnoreCase) Then
                ' Attachment counts are managed values, which also makes them unsaved and
                ' read-only.
                m_Info.m_ContentType = PropertyInfo.ContentType.ctManagedValue
            End If
            If m_Info.m_ContentType = PropertyInfo.ContentType.ctManagedValue Then
                m_MustNotSave = True
            End If
            Select Case m_Info.m_DataType
                Case BusinessPropertyDataTypeEnum.tBoolean
                    '' default
                    Dim lDefault As Boolean
                    ' Booleans default to False and strings to "".
                    m_Value = lDefault
                Case BusinessPropertyDataTypeEnum.tInteger
                    '' default
                    m_Value = Nothing
                Case BusinessPropertyDataTypeEnum.tString
                    '' default
                    Dim lDefault As String = ""
                    m_Value = lDefault
                Case BusinessPropertyDataTypeEnum.tColor
                    '' default
                    m_Value = Color.Black
                Case BusinessPropertyDataTypeEnum.tID
                    '' default
                    m_Value = Nothing
                Case BusinessPropertyDataTypeEnum.tDecimal
                    '' default
                    m_Value = Nothing
                Case BusinessPropertyDataTypeEnum.tDate
                    '' default
                    m_Value = Nothing
                Case BusinessPropertyDataTypeEnum.tBinary
                    m_Value = Nothing
                Case BusinessPropertyDataTypeEnum.tBytes
                    Dim lBytes() As Byte = Nothing
                    ' Byte arrays default to a zero-length array instead of Nothing, so a fresh
                    ' byte property is not Nothing but still has no content.
                    ReDim lBytes(-1)
                    m_Value = lBytes
            End Select

            ''
            '' mark unchanged
            ''
            m_OriginalValue = m_Value
            ' Aligning the baseline and the previous value with the default keeps a fresh property
            ' from reporting changes.
            m_OldValue = m_Value
        End Sub

        ''' <summary>
        ''' a userdefined validationrulesql (in sameform)
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property UserValidationRuleSQL() As String
            Get
                Return m_UserValidationRuleSQL
            End Get
            Set(ByVal Value As String)
                m_UserValidationRuleSQL = Value
            End Set
        End Property

        ''' <summary>
        ''' a userdefined regular expression (in sameform)
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property UserRegularExpression() As String
            Get
                Return m_UserRegularExpression
            End Get
            Set(ByVal Value As String)
                m_UserRegularExpression = Value
            End Set
        End Property

        Public Property UserValidationRuleRecommendedSQL() As String
            <DebuggerStepThrough>
            Get
                Return m_UserValidationRuleRecommendedSQL
            End Get
            <DebuggerStepThrough>
            Set(value As String)
                m_UserValidationRuleRecommendedSQL = value
                ' Setting recommended SQL also replaces the filter list with one temporary custom
                ' filter carrying that SQL, which the user can change while entering data. This
                ' requires a BusinessItem for the caption.
                Dim lFilter As New SimpleSQLFilter
                lFilter.Caption = Me.BusinessItem.GetCaptionByKey("RecommendedFilter")
                lFilter.PictureKey = "filter_recommended"
                lFilter.SQLRestriction = m_UserValidationRuleRecommendedSQL
                lFilter.FilterType = FilterType.Custom
                lFilter.ExtKey = "RecommendedFilter"
                lFilter.TemporaryFilterWithoutHistory = True
                Dim lFilters As New List(Of SimpleSQLFilter)
                lFilters.Add(lFilter)
                Me.UserValidationRuleRecommendedFilters = lFilters
            End Set
        End Property

        ''' <summary>
        ''' a userdefined recommended validationrule (in sameform)
        ''' recommended filter can be changed upon data entry by the end user.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property UserValidationRuleRecommendedFilters() As List(Of SimpleSQLFilter)
            Get
                Return m_UserValidationRuleRecommendedFilter
            End Get
            Set(ByVal Value As List(Of SimpleSQLFilter))
                m_UserValidationRuleRecommendedFilter = Value
            End Set
        End Property

        ''' <summary>
        ''' When both rules exist they are joined: info rule "A" and user rule "B" give "( A ) AND (
        ''' B )". Otherwise the non-empty one is used, or "".
        ''' </summary>
        Public Function GetValidationRuleSQL() As String
            Dim lValidationRuleSQL As String
            lValidationRuleSQL = m_Info.m_ValidationRuleSQL
            If lValidationRuleSQL = "" Then
                lValidationRuleSQL = m_UserValidationRuleSQL
                If lValidationRuleSQL Is Nothing Then lValidationRuleSQL = ""
            Else
                If m_UserValidationRuleSQL <> "" Then lValidationRuleSQL = "( " & lValidationRuleSQL & " ) AND ( " & m_UserValidationRuleSQL & " )"
            End If

            If Not Me.BusinessItem Is Nothing Then
                ' When a visible item browses an object that has a Dimension_ID column and the
                ' rule does not already mention Dimension_Active, "Dimension_Active = 1" is
                ' appended.
                If Me.BusinessItem.Visible AndAlso Me.BrowseGUID <> "" AndAlso Me.BusinessItem.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(Me.BrowseGUID) AndAlso
                        Me.BusinessItem.Portal.ConfigurationInfo.BusinessObjectInfos(Me.BrowseGUID).m_PropertyInfos.KeyExists("Dimension_ID") AndAlso
                        Not lValidationRuleSQL.Contains("Dimension_Active") Then
                    If lValidationRuleSQL <> "" Then lValidationRuleSQL = lValidationRuleSQL & " AND "
                    lValidationRuleSQL = lValidationRuleSQL & "Dimension_Active = 1"
                End If

                ' Only for this one fixed browse GUID and only when the rule does not already test
                ' FinancialAccount_ItemSecurityActive, a security filter is appended. It is keyed
                ' on the first property named Prefix_Company_ID.
                If Me.BrowseGUID = "87aeda5d-8bc8-4eeb-aa12-5c2e18f9ba2b" AndAlso Not lValidationRuleSQL.Contains("FinancialAccount_ItemSecurityActive") Then
                    Dim companyProperty As String = Nothing
                    For Each propertyName As String In m_Properties.GetNames()
                        Dim companyIDIndex = propertyName.IndexOf("_Company_ID", StringComparison.InvariantCultureIgnoreCase)
                        ' The first underscore must be the one starting "_Company_ID":
                        ' "Order_Company_ID" qualifies, "Order_Line_Company_ID" does not.
                        If companyIDIndex > 0 AndAlso propertyName.EndsWith("_Company_ID", StringComparison.InvariantCultureIgnoreCase) AndAlso propertyName.IndexOf("_"c) = companyIDIndex Then
                            companyProperty = propertyName
                            Exit For
                        End If
                    Next

                    If companyProperty IsNot Nothing Then
                        Dim FilterAppend As String = " ("
                        FilterAppend &= " FinancialAccount_ItemSecurityActive = 0  "
                        FilterAppend &= " OR FinancialAccount_ID IN "
                        FilterAppend &= " (SELECT ItemSecuritySetting_Item_ID  FROM terpItemsSecuritySettings  "
                        ' The company property is written as a [{...}] placeholder, which
                        ' ReplaceSQL below replaces with its value.
                        FilterAppend &= " WHERE ItemSecuritySetting_Item_ID = FinancialAccount_ID AND ItemSecuritySetting_Related_Item_ID = [{" & companyProperty & "}] )"
                        FilterAppend &= " )"

                        If lValidationRuleSQL <> "" Then lValidationRuleSQL = lValidationRuleSQL & " AND "
                        lValidationRuleSQL = lValidationRuleSQL & FilterAppend
                    End If
                End If
            End If

            If lValidationRuleSQL = "" Then
                Return ""
            Else
                If Not Me.BusinessItem Is Nothing Then
                    ' Placeholders are resolved by the item only after all parts are combined, so
                    ' the added filters are resolved too.
                    lValidationRuleSQL = Me.BusinessItem.ReplaceSQL(lValidationRuleSQL, False, Nothing, False)
                End If

                Return lValidationRuleSQL
            End If
        End Function

        ''' <summary>
        ''' Combines the info and user recommended rules with the same "( A ) AND ( B )" rule,
        ''' without the dimension and security additions, and resolves placeholders when an item
        ''' exists.
        ''' </summary>
        Public Function GetValidationRuleRecommendedSQL() As String
            Dim lValidationRuleRecommendedSQL As String = ""
            lValidationRuleRecommendedSQL = m_Info.m_ValidationRuleRecommendedSQL
            If lValidationRuleRecommendedSQL = "" Then
                lValidationRuleRecommendedSQL = m_UserValidationRuleRecommendedSQL
                If lValidationRuleRecommendedSQL Is Nothing Then lValidationRuleRecommendedSQL = ""
            Else
                If m_UserValidationRuleRecommendedSQL <> "" Then lValidationRuleRecommendedSQL = "( " & lValidationRuleRecommendedSQL & " ) AND ( " & m_UserValidationRuleRecommendedSQL & " )"
            End If

            If lValidationRuleRecommendedSQL = "" Then
                Return ""
            Else
                If Not Me.BusinessItem Is Nothing Then
                    lValidationRuleRecommendedSQL = Me.BusinessItem.ReplaceSQL(lValidationRuleRecommendedSQL, False, Nothing, False)
                End If

                Return lValidationRuleRecommendedSQL
            End If
        End Function

        Public Function GetRegularExpression() As String
            ' The user pattern replaces the info pattern instead of being combined with it.
            ' Nothing means no pattern check.
            If m_UserRegularExpression <> "" Then
                Return m_UserRegularExpression
            ElseIf m_Info.m_RegularExpression <> "" Then
                Return m_Info.m_RegularExpression
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns the Guid of the current id
        ''' </summary>
        ''' <returns>a string containing the guid</returns>
        ''' <remarks></remarks>
        Public Function GetGUID() As String
            If m_Info.m_DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                ' Only ID properties have a GUID. A Nothing value is passed on as ID 0.
                Return m_Portal.ConfigurationInfo.GetGUIDFromID(CLng(Me.m_Value))
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' gets the tables ID column
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetIDColumn() As String
            Try
                ' Any failure while finding the table, including an unknown table, yields Nothing.
                Return m_Portal.ConfigurationInfo.GetTableInfo(Table).IDColumn
            Catch
            End Try
            Return Nothing
        End Function

        Public Function GetContenTypeIconName() As String
            Return PropertyInfo.GetContenTypeIconName(ContentType)
        End Function

        ''' <summary>
        ''' Same effect as ManagedValue but reachable only inside the assembly.
        ''' </summary>
        Friend Sub OverrideReadOnly(ByVal Value As Object)
            m_OverrideReadOnly = True
            Try
                Me.Value = Value
            Finally
                m_OverrideReadOnly = False
            End Try
        End Sub

        ''' <summary>
        ''' Records the code on the item so its display can show the violation, stores the detail
        ''' under "Reason" and throws it wrapped with the bound control.
        ''' </summary>
        Private Sub ProcessWithValidationException(ByVal Code As String, ByVal Reason As String)
            If Not Me.BusinessItem Is Nothing Then
                Me.BusinessItem.InvalidProperty(Me) = Code
            End If
            Dim ex As New ArgumentException(Code)
            ex.Data.Add("Reason", Reason)
            Throw New BW2InvalidDataException(Me, Me.FindControl(), ex, "")
        End Sub

        ''' <summary>
        ''' checks several validation rules
        ''' </summary>
        ''' <param name="NewValue">the new value to be checked</param>
        ''' <remarks></remarks>
        Private Sub DoValidate(ByVal NewValue As Object)
            ''
            '' at this point, old property errors for currentproperty have to be erased
            '' note that control errors are handled by businessitem
            ''
            If Not Me.BusinessItem Is Nothing Then
                ' Clears this property's earlier error first, so a value that now passes leaves no
                ' stale message.
                Me.BusinessItem.InvalidProperty(Me) = String.Empty
            End If

            ' Properties without a collection, of a login item, or given a resolver value skip all
            ' built-in checks.
            If m_Properties Is Nothing Then Exit Sub

            If TypeOf m_Properties.m_BusinessItem Is LoginItem Then Exit Sub

            If TypeOf NewValue Is IResolver Then Exit Sub
            ''
            '' do not validate if value is set when loading data ->  to avoid wrong validation when
            '' entering data for values from distant other tables
            ''
            Dim lValidateValue_Minusquotes_Newvalue As String
            Dim lValidateValue_minusquotes As String

            ''
            '' check min and max values
            ''
            If Not NewValue Is Nothing Then
                ' Numeric limits are read with Val, which stops at the first non-numeric
                ' character. With MinValue "10", assigning 5 throws BW2MinValueConstraintViolation
                ' with reason "10".
                If Me.MinValue <> "" Then
                    If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tDecimal OrElse m_Info.m_DataType = BusinessPropertyDataTypeEnum.tInteger Then
                        If CDec(NewValue) < CDec(Val(Me.MinValue)) Then
                            Me.ProcessWithValidationException("BW2MinValueConstraintViolation", Me.MinValue)
                        End If
                    ElseIf m_Info.m_DataType = BusinessPropertyDataTypeEnum.tString Then
                        ' Strings are compared with the VB string operator, so "b" passes a
                        ' minimum of "a" and "10" is below "9".
                        If CStr(NewValue) < Me.MinValue Then
                            Me.ProcessWithValidationException("BW2MinValueConstraintViolation", Me.MinValue)
                        End If
                    End If
                End If
                If Me.MaxValue <> "" Then
                    If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tDecimal OrElse m_Info.m_DataType = BusinessPropertyDataTypeEnum.tInteger Then
                        If CDec(NewValue) > CDec(Val(Me.MaxValue)) Then
                            Me.ProcessWithValidationException("BW2MaxValueConstraintViolation", Me.MaxValue)
                        End If
                    ElseIf m_Info.m_DataType = BusinessPropertyDataTypeEnum.tString Then
                        If CStr(NewValue) > Me.MaxValue Then
                            Me.ProcessWithValidationException("BW2MaxValueConstraintViolation", Me.MaxValue)
                        End If
                    End If
                End If
            End If
            ''
            '' create 2 values for testing:
            '' an SQL Predicate (value) and a simple non SQL string value_minusquotes
            ''
            Select Case m_Info.m_DataType
                ' Untyped, color and byte-array values skip the uniqueness and pattern checks.
                Case BusinessPropertyDataTypeEnum.tNone
                    Exit Sub
                Case BusinessPropertyDataTypeEnum.tColor
                    Exit Sub
                Case BusinessPropertyDataTypeEnum.tBytes
                    Exit Sub
                Case BusinessPropertyDataTypeEnum.tDate
                    ' Produces two forms: readable text for the pattern check and an SQL literal
                    ' for queries. A non-date or zero-tick value gives "" and NULL; other dates
                    ' give an ODBC timestamp literal "{ ts 'yyyy-MM-dd HH:mm:ss' }".
                    If IsDate(NewValue) Then
                        If CDate(NewValue).Ticks = 0 Then
                            lValidateValue_minusquotes = ""
                            lValidateValue_Minusquotes_Newvalue = "NULL"
                        Else
                            lValidateValue_minusquotes = CDate(NewValue).ToString
                            lValidateValue_Minusquotes_Newvalue = "{ ts '" & Format(CDate(NewValue), "yyyy-MM-dd HH:mm:ss") & "' } "
                        End If
                    Else
                        lValidateValue_minusquotes = ""
                        lValidateValue_Minusquotes_Newvalue = "NULL"
                    End If
                Case BusinessPropertyDataTypeEnum.tGUID, BusinessPropertyDataTypeEnum.tString
                    Try
                        lValidateValue_minusquotes = CStr(NewValue)
                    Catch
                        lValidateValue_minusquotes = ""
                    End Try
                    Try
                        ' Quotes are doubled for the SQL literal: "it's" becomes 'it''s'.
                        lValidateValue_Minusquotes_Newvalue = "'" & Replace(CStr(NewValue), "'", "''") & "'"
                    Catch
                        lValidateValue_Minusquotes_Newvalue = "''"
                    End Try

                Case BusinessPropertyDataTypeEnum.tBoolean
                    Try
                        lValidateValue_minusquotes = CStr(NewValue)
                    Catch
                        lValidateValue_minusquotes = ""
                    End Try
                    Try
                        ' CInt of True is -1 in VB, so the SQL form of a true boolean is "-1"
                        ' here, unlike GetValueSQL, which returns "1".
                        lValidateValue_Minusquotes_Newvalue = CInt(NewValue).ToString
                    Catch
                        lValidateValue_Minusquotes_Newvalue = ""
                    End Try
                Case Else
                    ' Any other Nothing value, for example an empty nullable ID, skips the
                    ' remaining checks.
                    If NewValue Is Nothing Then
                        Exit Sub
                    Else
                        Try
                            lValidateValue_Minusquotes_Newvalue = NewValue.ToString()
                        Catch
                            lValidateValue_Minusquotes_Newvalue = ""
                        End Try
                        lValidateValue_minusquotes = lValidateValue_Minusquotes_Newvalue
                    End If
            End Select

            ''
            '' run SQL query to chekc if uniquness is violated
            '' 
            If lValidateValue_Minusquotes_Newvalue <> "" Then
                ' Uniqueness checks need the property's own table.
                If m_Info.m_Table <> "" Then
                    Dim lTableINfo As DatabaseTableInfo = m_Properties.m_BusinessItem.Portal.ConfigurationInfo.GetTableInfo(m_Info.m_Table)

                    '' =================================================================
                    '' Unique Business Object
                    '' =================================================================

                    If m_Info.m_UniqueValue AndAlso Not Me.IsEmpty(NewValue) AndAlso Not Me.m_Properties.m_BusinessItem.SuppressSubRequests Then
                        Dim lSQLCmd As String

                        ' Looks for another row of the same business object with this value: a
                        ' column named like the property equal to the literal. Rows with the
                        ' current item's ID are excluded once the item has been saved.
                        lSQLCmd = "SELECT " & lTableINfo.IDColumn & " FROM " & m_Info.m_Table & " WHERE " & m_Info.m_Name & "=" & lValidateValue_Minusquotes_Newvalue

                        If m_Properties.m_BusinessItem.ID <> 0 Then
                            lSQLCmd &= " AND " & lTableINfo.IDColumn & "<>" & CStr(m_Properties.m_BusinessItem.ID)
                        End If
                        lSQLCmd &= " AND " & lTableINfo.BOIDColumn & "=" & CStr(m_Properties.m_BusinessItem.BusinessObject.ID)


                        ' Placeholders are resolved before "[{VALUE}]" is replaced, so the literal
                        ' of the new value is inserted into the finished command.
                        lSQLCmd = Me.m_Properties.m_BusinessItem.ReplaceSQL(lSQLCmd, False, Nothing, False)

                        lSQLCmd = Replace(lSQLCmd, "[{VALUE}]", lValidateValue_Minusquotes_Newvalue)

                        Dim lRecordID As Long

                        Dim lResult As Object

                        lResult = Me.m_Properties.m_BusinessItem.GetSQLValue(lSQLCmd)

                        ' The first matching row ID is read. A non-zero ID is reported as the
                        ' reason of BW2UniqueConstraintViolation.
                        lRecordID = CLng(lResult)

                        If lRecordID <> 0 Then
                            Me.ProcessWithValidationException("BW2UniqueConstraintViolation", lRecordID.ToString)
                        End If

                    End If
                    lTableINfo = Nothing


                    ' =================================================================
                    ' Unique Statement
                    ' =================================================================

                    If m_Info.m_UniqueStatement <> "" Then
                        ' A custom uniqueness query from the info runs whenever it is set, even
                        ' for empty values. Any returned row counts as a violation, and its first
                        ' cell becomes the reason.
                        Dim lUniqueSQL As String = m_Info.m_UniqueStatement
                        lUniqueSQL = Me.m_Properties.m_BusinessItem.ReplaceSQL(lUniqueSQL, False, Nothing, False)

                        lUniqueSQL = Replace(lUniqueSQL, "[{VALUE}]", lValidateValue_Minusquotes_Newvalue)

                        Dim content As Table = Me.m_Properties.m_BusinessItem.MapGetTable(lUniqueSQL)

                        If content.RowCount > 0 Then
                            Me.ProcessWithValidationException("BW2UniqueConstraintViolation", CStr(content.GetValue(0, 0)))
                        End If

                    End If
                End If

                ' ==================================================================================
                ' CHECK REGULAR EXPRESSION
                ' ==================================================================================
                If GetRegularExpression() <> "" AndAlso lValidateValue_minusquotes <> "" AndAlso Not Regex.IsMatch(lValidateValue_minusquotes, GetRegularExpression()) Then
                    ' The pattern is matched against the unquoted text form, and empty text is not
                    ' checked, so a non-required field may stay empty despite a pattern.
                    Me.ProcessWithValidationException("BW2RegularExpressionConstraintViolation", Me.GetRegularExpression())
                End If
            End If

        End Sub

        ''' <summary>
        ''' compares a content against Me.value
        ''' </summary>
        ''' <param name="Value">the value to be compared against</param>
        ''' <returns>true if equal else false</returns>
        ''' <remarks></remarks>
        Public Function IsValueEqual(ByVal Value As Object) As Boolean
            '' quick
            If m_Value Is Value Then Return True

            ' When one side is Nothing, the other side is tested against the converted Nothing.
            ' The stored Nothing compared with "" or 0L counts as equal, because CStr gives "" and
            ' CLng gives 0.
            If m_Value Is Nothing AndAlso Value Is Nothing Then Return True
            Dim lSourceValue As Object = If(m_Value, Value)
            Dim lDestinationValue As Object = If(m_Value IsNot Nothing, Value, m_Value)

            If lDestinationValue Is Nothing Then

                ' When the stored value is Nothing, the type checks use the argument. A stored
                ' non-Nothing value compared with Nothing only matches through the string test,
                ' for example "" against Nothing.
                If TypeOf (lSourceValue) Is String AndAlso CStr(lSourceValue) = CStr(lDestinationValue) Then
                    Return True
                ElseIf TypeOf (Value) Is Int64 AndAlso CLng(lSourceValue) = CLng(lDestinationValue) Then
                    Return True
                ElseIf TypeOf (Value) Is Int32 AndAlso CInt(lSourceValue) = CInt(lDestinationValue) Then
                    Return True
                ElseIf TypeOf (Value) Is [Byte] AndAlso CByte(lSourceValue) = CByte(lDestinationValue) Then
                    Return True
                ElseIf TypeOf (Value) Is Date AndAlso CDate(lSourceValue) = CDate(lDestinationValue) Then
                    Return True
                ElseIf TypeOf (Value) Is Decimal AndAlso CDec(lSourceValue) = CDec(lDestinationValue) Then
                    Return True
                ElseIf TypeOf (Value) Is [Double] AndAlso CDbl(lSourceValue) = CDbl(lDestinationValue) Then
                    Return True
                End If

                Return False
            End If
            ' Numeric values of different types are compared as Decimal, so 5L equals "5" and
            ' 5.0D. Values too large for Decimal fall through to Equals.
            If IsNumeric(lSourceValue) AndAlso IsNumeric(lDestinationValue) Then
                Try
                    ' add try because certain values can be defined as numeric with more than 18 leading digits before the comma which is the limitation.
                    Return CDec(lSourceValue) = CDec(lDestinationValue)
                Catch
                End Try
            End If
            Return lSourceValue.Equals(lDestinationValue)
        End Function

        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            If TypeOf (obj) Is BusinessProperty Then
                ' Orders properties by name without regard to case. Any object that is not a
                ' BusinessProperty yields 0.
                Return String.Compare(Me.Name, DirectCast(obj, BusinessProperty).Name, True)
            End If
            Return 0
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            ' Equality follows CompareTo, so two properties with the same name in any case are
            ' equal.
            Return CompareTo(obj) = 0
        End Function

        ''' <summary>
        ''' converts a date type to the expected sql string
        ''' </summary>
        ''' <param name="Date">the datevalue</param>
        ''' <param name="DateFormat">the dateformat e.g. GeneralDate or LongDate etc</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetTimeStamp(ByVal [Date] As Date, Optional ByVal DateFormat As DateFormat = DateFormat.GeneralDate) As String
            ' Year 1 and earlier, including an unset Date, becomes NULL. Dates before the SQL
            ' Server datetime minimum raise an ArgumentException. Everything else is formatted by
            ' the current portal's database helper.
            If [Date].Year <= 1 Then Return "NULL"
            If [Date] < SqlTypes.SqlDateTime.MinValue.Value Then
                Throw New ArgumentException("Date value can not be less than 01-01-1753")
            End If
            Return Portal.CurrentInstance.DBHelper.GetTimeStamp([Date], DateFormat)
        End Function

        Public Function GetValueSQL(Optional ByVal WithSingleQuotes As Boolean = True, Optional ByVal DateFormat As DateFormat = DateFormat.GeneralDate) As String
            ' Resolver values write their own resolver string in place of a literal.
            If TypeOf (Me.m_Value) Is IResolver Then Return DirectCast(Me.m_Value, IResolver).ToResolverString

            If Not m_List Is Nothing Then
                ' Multiselect values are written as the joined keys, for example '1;3', or 1;3
                ' without quotes.
                If m_List.Type = ListItems.ListItemsType.MultiSelect Then
                    Dim ValuesArray As String() = Nothing
                    Dim SelectedItemDetectedCount As Integer = 0
                    ReDim ValuesArray(m_List.Count - 1)
                    For i As Integer = 0 To m_List.Count - 1
                        If m_List(i).Selected Then
                            ValuesArray(SelectedItemDetectedCount) = CStr(m_List(i).Key)
                            SelectedItemDetectedCount = SelectedItemDetectedCount + 1
                        End If
                    Next
                    ReDim Preserve ValuesArray(SelectedItemDetectedCount - 1)
                    If WithSingleQuotes Then
                        Return "'" & String.Join(m_ListValueSeparator, ValuesArray) & "'"
                    Else
                        Return String.Join(m_ListValueSeparator, ValuesArray)
                    End If
                End If
            End If

            Select Case m_Info.m_DataType
                Case BusinessPropertyDataTypeEnum.tDate
                    If IsDate(Me.m_Value) Then
                        If CDate(Me.m_Value).Ticks = 0 Then
                            Return "NULL"
                        Else
                            ' Dates are shifted to server time either always or when the context
                            ' validator requires it for the current values, according to the
                            ' time-zone settings for this property name.
                            Dim lPropertyTimeZoneConversion As PropertyConversion = m_Portal.TimeZoneConversion.IsRequiredForProperty(Me.Name)

                            If lPropertyTimeZoneConversion = PropertyConversion.Always Then
                                Return GetTimeStamp(m_Portal.TimeZoneConversion.ToServerTime(Me.Name, CDate(Me.m_Value)), DateFormat)
                            ElseIf lPropertyTimeZoneConversion = PropertyConversion.ContextDependent AndAlso m_Portal.TimeZoneConversion.GetContextValidator(Me.Name).IsRequired(Me.m_Properties, ContextValidatorValueKind.Current) Then
                                Return GetTimeStamp(m_Portal.TimeZoneConversion.ToServerTime(Me.Name, CDate(Me.m_Value)), DateFormat)
                            Else
                                Return GetTimeStamp(CDate(Me.m_Value), DateFormat)
                            End If
                        End If
                    Else
                        Return "NULL"
                    End If
                Case BusinessPropertyDataTypeEnum.tString, BusinessPropertyDataTypeEnum.tColor
                    If WithSingleQuotes Then
                        Try
                            ' Strings and colors are quoted with inner quotes doubled. A failed
                            ' conversion gives '' or an empty string.
                            Return "'" & Replace(CStr(Me.m_Value), "'", "''") & "'"
                        Catch
                            Return "''"
                        End Try
                    Else
                        Try
                            Return Replace(CStr(Me.m_Value), "'", "''")
                        Catch
                            Return ""
                        End Try
                    End If
                Case BusinessPropertyDataTypeEnum.tBinary, BusinessPropertyDataTypeEnum.tBytes
                    Try
                        Dim lBytes() As Byte
                        Dim lText As String
                        ' Nothing with AllowNull gives NULL. Other arrays are converted to their
                        ' text form. Any failure in the block, such as a value that is not a byte
                        ' array, returns the literal 0x.
                        lBytes = DirectCast(Me.m_Value, Byte())
                        If lBytes Is Nothing AndAlso m_Info.m_AllowNull Then Return "NULL"
                        If lBytes.Length > 8000 Then Throw New ArgumentException("Binary field overflow for " & Me.Name)
                        lText = TextConverter.ByteArrayToText(lBytes)
                        Return lText
                    Catch
                        Return "0x"
                    End Try
                Case BusinessPropertyDataTypeEnum.tBoolean
                    Try
                        ' True is -1 in VB, so the absolute value is written: True gives "1",
                        ' False gives "0".
                        Return CStr(Math.Abs(CInt(Me.m_Value)))
                    Catch
                        Return ""
                    End Try
                Case BusinessPropertyDataTypeEnum.tGUID
                    ' An empty GUID becomes NULL when allowed, otherwise the string of a default
                    ' Guid, quoted if requested.
                    If CStr(Me.m_Value) = "" Then
                        If m_Info.m_AllowNull Then Return "NULL"
                        Dim lEmptyGuid As Guid
                        If WithSingleQuotes Then
                            Return "'" & lEmptyGuid.ToString() & "'"
                        End If
                        Return lEmptyGuid.ToString()
                    End If
                    If WithSingleQuotes Then
                        Try
                            Return "'" & Replace(CStr(Me.m_Value), "'", "''") & "'"
                        Catch
                            Return "''"
                        End Try
                    End If
                    Try
                        Return Replace(CStr(Me.m_Value), "'", "''")
                    Catch
                        Return ""
                    End Try

                Case BusinessPropertyDataTypeEnum.tArrayOfLong
                    Try
                        Return TextConverter.Join(CType(Me.m_Value, Long()), ",")
                    Catch
                        Return ""
                    End Try
            End Select

            ' A ResolveID that is neither a [{...}] placeholder nor numeric becomes a subselect on
            ' tbw2Items by GUID: "abc" gives (SELECT Item_ID FROM tbw2Items WHERE
            ' Item_Guid='abc').
            If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tID AndAlso TypeOf (Me.m_Value) Is ResolveID Then
                '' change perhaps for tID Guids into Subselects (they shall not contain numeric Guids)
                Dim m_GUID As String = CType(Me.m_Value, ResolveID).m_guid
                If Not m_GUID.StartsWith("[{") AndAlso Not Microsoft.VisualBasic.IsNumeric(m_GUID) Then
                    m_GUID = "(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & Replace(m_GUID, "'", "''") & "')"
                End If
                Return m_GUID
            End If

            ' Nullable browse references write a zero ID as NULL, so no row points to ID 0.
            If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tID AndAlso m_Info.m_BrowseGUID <> "" AndAlso m_Info.m_AllowNull Then
                If CDbl(Me.m_Value) = 0 Then
                    Return "NULL"
                Else
                    Try
                        Return CDBStr(Me.m_Value)
                    Catch
                        Return ""
                    End Try
                End If
            End If

            ' Nullable numbers write Nothing as NULL; non-nullable ones write it as 0 below.
            ' Conversion failures give "0".
            If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tID OrElse m_Info.m_DataType = BusinessPropertyDataTypeEnum.tInteger OrElse m_Info.m_DataType = BusinessPropertyDataTypeEnum.tDecimal Then
                If m_Info.m_AllowNull Then
                    If Me.m_Value Is Nothing Then
                        Return "NULL"
                    Else
                        Try
                            Return CDBStr(Me.m_Value)
                        Catch
                            Return "0"
                        End Try
                    End If
                End If
            End If

            If m_Info.m_DataType = BusinessPropertyDataTypeEnum.tID OrElse m_Info.m_DataType = BusinessPropertyDataTypeEnum.tInteger OrElse m_Info.m_DataType = BusinessPropertyDataTypeEnum.tDecimal Then
                If Not m_Info.m_AllowNull Then
                    If Me.m_Value Is Nothing Then
                        Return "0"
                    Else
                        Try
                            Return CDBStr(Me.m_Value)
                        Catch
                            Return "0"
                        End Try
                    End If
                End If
            End If

            ' Types with no branch above, such as tNone or a plain tID, are formatted by CDBStr,
            ' and Nothing gives "".
            If Not Me.m_Value Is Nothing Then
                Try
                    Return CDBStr(Me.m_Value)
                Catch
                    Return ""
                End Try
            Else
                Return ""
            End If

        End Function

        Public Function EvaluateExpression(ByVal Expression As String, Optional ByVal SQLConform As Boolean = False) As String
            ' Resolves the item's placeholders in the expression, optionally in SQL-conform form.
            ' A BusinessItem is required.
            Return Me.BusinessItem.ReplaceSQL(Expression, SQLConform, Nothing, False)
        End Function

        Public Sub SetEvaluatedValue(ByVal Expression As String)
            ' The resolved text goes through the normal setter, so it is converted, validated and
            ' reported like any assigned value.
            Me.Value = Me.BusinessItem.ReplaceSQL(Expression, False, Nothing, False)
        End Sub

        Public Overloads Function GetDisplayText(Optional ByVal DisplayFormat As String = "Medium", Optional ByVal Translation As String = "*") As String
            ' Formats the current value, so multiselect values arrive as their joined key string.
            Return Me.GetDisplayText(Me.Value, DisplayFormat, Translation)
        End Function

        Public Overloads Function GetDisplayText(ByVal value As Object, Optional ByVal DisplayFormat As String = "Medium", Optional ByVal Translation As String = "*") As String
            If value Is Nothing Then Return ""

            Dim lResult As String = ""

            If (TypeOf (value) Is IResolver) Then Return ""

            Try


                Dim ColumnsMapListText As String = ""
                Dim ColumnsMapListJoins As String = ""
                Dim ColumnsMapListKey As String = ""

                Dim columnsMapListLastTranslationTable As String = ""
                Dim columnsMapListLastColumnPrefix As String = ""

                Dim id As Long = 0
                ' "*" means this property's own translation tree; "" returns the raw value text
                ' without any lookup.
                If Translation = "*" Then
                    Translation = Me.Name
                End If

                If Translation = "" Then
                    Return CStr(value)
                End If

                ' Only ID and GUID values give an item ID. An unknown non-empty GUID is returned
                ' as is. Other types keep ID 0 before translation.
                If Me.DataType = BusinessPropertyDataTypeEnum.tID Then
                    id = CLng(value)
                ElseIf Me.DataType = BusinessPropertyDataTypeEnum.tGUID Then
                    id = Me.m_Portal.GetItemIDbyGUID(CStr(value))
                    If CStr(value) <> "" AndAlso id = 0 Then
                        Return CStr(value)
                    End If
                End If

                ' The translation tree maps the ID to the item whose text should be shown.
                id = m_Portal.Cache.GetTranslationTree(Translation).Translate(id)


                ' Uses the cache text when there is no item, when the item's object defines cached
                ' properties, or when the ID is cached. An uncached ID 0 gives "".
                If (Me.m_Properties.m_BusinessItem Is Nothing OrElse Me.m_Properties.m_BusinessItem.BusinessObject.CachedProperties <> "" OrElse m_Portal.Cache.CacheExists(id)) Then
                    lResult = m_Portal.Cache.GetItemText(id, DisplayFormat)
                ElseIf id = 0 Then
                    lResult = ""
                Else

                    ' Otherwise the named formats use the object's default templates. Picture
                    ' names become a [{...}] placeholder of the field. Other formats are used as
                    ' the template itself, or the raw value when the format is "".
                    Dim lLowerCaseDisplayFormat As String = DisplayFormat.ToLower(CultureInfo.InvariantCulture)
                    Select Case lLowerCaseDisplayFormat
                        Case "short"
                            lResult = m_Properties.m_BusinessItem.BusinessObject.CacheDefaultFormatShort
                        Case "medium"
                            lResult = m_Properties.m_BusinessItem.BusinessObject.CacheDefaultFormatMedium
                        Case "long"
                            lResult = m_Properties.m_BusinessItem.BusinessObject.CacheDefaultFormatLong
                        Case "picturename"
                            lResult = ""
                            If ContentType = PropertyInfo.ContentType.ctPictureName Then
                                ' this value is substituted by the bw2cache (related cached property)
                                If m_Info.m_Field <> "" Then
                                    lResult = "[{" & m_Info.m_Field & "_" & Name & "}]"
                                Else
                                    lResult = "[{" & Name & "}]"
                                End If
                            End If
                        Case Else
                            If DisplayFormat = "" Then
                                lResult = CStr(value)
                            Else
                                lResult = DisplayFormat
                            End If
                    End Select

                End If

                If lResult Is Nothing Then
                    lResult = ""
                End If

                ' ====================================================================================================================
                ' 10.01.2011 Currentlanguage
                ' ====================================================================================================================
                lResult = Replace(lResult, "[{CurrentLanguage}]", m_Portal.User.CurrentLanguage, , , CompareMethod.Text)


                ''
                ''=======================================================================
                ''
                '' Fields replacement with columns of a related table
                '' (does not work on the client server at default format level)
                ''
                ''=======================================================================
                ''
                Dim StartFieldPos As Integer = InStr(lResult, "[{")
                ' Each [{...}] placeholder left in the template is collected and lowercased, and
                ' placeholders are grouped by the text before their first underscore.
                ' "[{Person_Name}] [{Person_City}]" gives the group "Person_" with "Person_Name,
                ' Person_City".
                If StartFieldPos > 0 Then
                    Dim EndFieldPos As Integer = InStr(StartFieldPos, lResult, "}]")
                    If EndFieldPos > StartFieldPos Then

                        '' Build the query ======================================================

                        ' prepare creations of maps and pairs
                        Dim ColumnsMapListDict As Hashtable = New Hashtable
                        Dim totalHash As Hashtable = New Hashtable

                        While EndFieldPos >= StartFieldPos
                            ' InStr positions are 1-based and Substring is 0-based. For "[{ab}]",
                            ' StartFieldPos 1 and EndFieldPos 5 give Substring(2, 2), which is
                            ' "ab".
                            Dim FieldName As String = lResult.Substring(StartFieldPos + 1, EndFieldPos - StartFieldPos - 2)

                            If FieldName.Trim() <> "" Then
                                ' store all pairs for later use
                                Dim ColumnsMapListPair As String = Split(FieldName, "_")(0) & "_"

                                ' Repeated placeholders are collected only once.
                                If ColumnsMapListPair <> "" AndAlso Not totalHash.ContainsKey(FieldName.ToLower(CultureInfo.InvariantCulture)) Then
                                    totalHash.Add(FieldName.ToLower(CultureInfo.InvariantCulture), FieldName.ToLower(CultureInfo.InvariantCulture))
                                    If Not ColumnsMapListDict.ContainsKey(ColumnsMapListPair) Then
                                        ColumnsMapListDict.Add(ColumnsMapListPair, FieldName)
                                    Else
                                        ColumnsMapListDict(ColumnsMapListPair) = CStr(ColumnsMapListDict(ColumnsMapListPair)) & ", " & FieldName
                                    End If
                                End If

                            End If

                            'Here we replace the "[{my_field}]" - in its original casing - with a "[{my_field}]" - lowercase - so that it can be remplaced afterwards
                            lResult = Replace(lResult, "[{" & FieldName & "}]", "[{" & FieldName.ToLower(CultureInfo.InvariantCulture) & "}]")

                            ' The search resumes after the current closing marker. A missing next
                            ' "[{" sets the end position to -1, which ends the loop.
                            StartFieldPos = InStr(EndFieldPos, lResult, "[{")
                            If StartFieldPos > 0 Then
                                EndFieldPos = InStr(StartFieldPos, lResult, "}]")
                            Else
                                EndFieldPos = -1
                            End If

                        End While


                        ' Create maps
                        For Each item As DictionaryEntry In ColumnsMapListDict
                            Dim ColumnsMapListTable As String
                            Dim ColumnsMapListPair As String

                            ColumnsMapListPair = CStr(item.Key)

                            If ColumnsMapListText = "" Then
                                ' The first group supplies the key column, so the example selects
                                ' Person_ID, Person_Name and Person_City.
                                ColumnsMapListText = ColumnsMapListPair & "ID, " & CStr(item.Value)
                                ColumnsMapListKey = ColumnsMapListPair & "ID"
                            Else
                                ColumnsMapListText = ColumnsMapListText & ", " & CStr(item.Value)
                            End If
                            ' The table comes from the prefix. Each further group is joined to the
                            ' previous table by matching their prefix_ID columns.
                            ColumnsMapListTable = m_Portal.ConfigurationInfo.GetTableFromPrefix(ColumnsMapListPair)
                            If columnsMapListLastTranslationTable = "" Then
                                ColumnsMapListJoins = " FROM " & ColumnsMapListTable
                            Else
                                ColumnsMapListJoins = ColumnsMapListJoins & " INNER JOIN " & ColumnsMapListTable & " ON " & columnsMapListLastTranslationTable & "." & columnsMapListLastColumnPrefix & "ID = " & ColumnsMapListTable & "." & ColumnsMapListPair & "ID"
                            End If
                            columnsMapListLastTranslationTable = ColumnsMapListTable
                            columnsMapListLastColumnPrefix = ColumnsMapListPair

                        Next

                        ' Execute Query and replace values
                        If ColumnsMapListText <> "" AndAlso ColumnsMapListJoins <> "" Then
                            Dim totals As String

                            ' The query reads one row keyed by the item ID, for example "SELECT
                            ' Person_ID, Person_Name, Person_City FROM <table> WHERE Person_ID =
                            ' 42".
                            totals = "SELECT " & ColumnsMapListText & ColumnsMapListJoins
                            totals = totals & " WHERE " & ColumnsMapListKey & " = " & CStr(id)

                            Dim lTable As Table = m_Portal.GetTable(totals)
                            ' With exactly one row, each lowercased placeholder is replaced by its
                            ' column value. With no row, all collected placeholders are removed.
                            ' Several rows leave the text unchanged.
                            If lTable.RowCount = 1 Then
                                For l As Integer = 0 To lTable.Columns.Count - 1
                                    lResult = Replace(lResult, "[{" & (lTable.Columns.Column(l).Name.ToLower(CultureInfo.InvariantCulture)) & "}]", CStr(lTable.GetValue(0, l)))
                                Next l
                            ElseIf lTable.RowCount = 0 Then
                                For Each item As DictionaryEntry In ColumnsMapListDict
                                    totals = CStr(item.Value)
                                    lResult = Replace(lResult, "[{" & totals.ToLower(CultureInfo.InvariantCulture) & "}]", "")
                                Next
                            End If
                        End If

                    End If
                End If
            Catch
            End Try
            ' Any exception in the lookup is swallowed and whatever text was built so far is
            ' returned.
            Return lResult
        End Function

        Public Sub SetFocus()
            ' Hidden items skip focusing, and so does a property with no bound control.
            If Not Me.BusinessItem.Visible Then Exit Sub
            Dim lControl As Forms.Control
            lControl = Me.FindControl()
            If Not lControl Is Nothing Then lControl.SetFocus()


        End Sub
        ''' <summary>
        ''' get the control in the BusinessItem that is bound to to this property
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function FindControl() As Control
            ' Among controls bound to this property name, the best one is chosen by score. Date
            ' controls that include a date part get 1 point, names not starting with "_" get 2,
            ' active controls get 2 and controls on an active page get 1.
            Dim selectedControl As Control = Nothing
            Dim selectedQuality As Integer = -1

            ' Without a host form there are no controls to search.
            If Me.BusinessItem.Host Is Nothing Then
                Return Nothing
            End If

            Dim FindName As String = Me.Name

            For Each entry In Me.BusinessItem.Host.ControlNames
                If TypeOf entry.Value Is IPropertyControl Then
                    Dim ctrl As Control = CType(entry.Value, Control)
                    If CType(ctrl, IPropertyControl).PropertyName = Me.Name Then
                        ' find the best control
                        Dim quality As Integer = 0
                        If Me.DataType = BusinessPropertyDataTypeEnum.tDate Then
                            If TypeOf ctrl Is InputControl AndAlso CType(ctrl, InputControl).m_IncludeDate Then
                                quality += 1
                            End If
                        End If
                        If Not ctrl.Name.StartsWith("_") Then quality += 2
                        If ctrl.Active Then quality += 2
                        If Not ctrl.Page Is Nothing Then
                            If ctrl.Page.Active Then quality += 1
                        End If
                        ' Only a strictly higher score replaces the current choice, so ties keep
                        ' the first control found. An active "_x" on an active page (3) beats an
                        ' inactive "x" on an inactive page (2).
                        If quality > selectedQuality Then
                            selectedControl = ctrl
                            selectedQuality = quality
                        End If
                    End If
                End If
            Next

            Return selectedControl
        End Function

        Public Function GetControls() As Control()
            ''
            '' Fetch all controls related with the property
            ''
            If Not Me.BusinessItem.Host Is Nothing Then
                Dim Arr() As Control = Nothing
                ' The array is sized for every control on the host and trimmed to the number of
                ' matches afterwards; no host gives an empty array.
                ReDim Arr(Me.BusinessItem.Host.ControlNames.Count - 1)
                Dim WasControl As Integer = 0
                For Each i In Me.BusinessItem.Host.ControlNames
                    If TypeOf (i.Value) Is IPropertyControl Then
                        Dim ctl As Control = CType(i.Value, Control)
                        If CType(ctl, IPropertyControl).PropertyName = Me.Name Then
                            Arr(WasControl) = ctl
                            WasControl += 1
                        End If
                    End If
                Next
                ReDim Preserve Arr(WasControl - 1)
                Return Arr
            Else
                Dim Arr() As Control = Nothing
                ReDim Arr(-1)
                Return Arr
            End If
        End Function

        Private Function ValidatePhoneNumber(ByVal Number As String) As String
            If Not Number = "" Then

                ' With a "+" prefix, parenthesized parts are unwrapped and stripped of leading
                ' zeros: "+41 (0)44 123-45-67" becomes "+41 44 123 45 67" after the dash
                ' replacement below.
                If InStr(Number, "+", CompareMethod.Text) > 0 Then
                    Dim ParenthesisStart As Integer = Number.IndexOf("(")
                    While ParenthesisStart >= 0
                        Dim ParenthesisEnd As Integer = Number.IndexOf(")")
                        If ParenthesisEnd < 0 Then Exit While
                        Dim lLeftPart As String = Number.Substring(0, ParenthesisStart)
                        Dim lRightPart As String = Number.Substring(ParenthesisEnd + 1)
                        ' The literal "+41(" case adds a space where the parenthesis was, so
                        ' "+41(0)44" becomes "+41 44".
                        If InStr(Number, "+41(", CompareMethod.Binary) > 0 Then
                            Number = lLeftPart & " " & Number.Substring(ParenthesisStart + 1, ParenthesisEnd - ParenthesisStart - 1).TrimStart(New Char() {"0"c}) & lRightPart
                        Else
                            Number = lLeftPart & Number.Substring(ParenthesisStart + 1, ParenthesisEnd - ParenthesisStart - 1).TrimStart(New Char() {"0"c}) & lRightPart
                        End If
                        ParenthesisStart = Number.IndexOf("(")
                    End While
                Else
                    ' Without "+", parentheses turn into spaces: "(044) 123/45" ends as "044 123
                    ' 45".
                    Number = Replace(Number, "(", " ")
                    Number = Replace(Number, ")", " ")
                End If
                Number = Replace(Number, "/", " ")
                Number = Replace(Number, "-", " ")
                ' Collapses runs of four, three and two spaces in turn, which merges most runs
                ' into single spaces, and trims the ends.
                Number = Replace(Number, "    ", " ")
                Number = Replace(Number, "   ", " ")
                Number = Replace(Number, "  ", " ")
                Number = Trim(Number)
            End If
            Return Number
        End Function

        Friend Function CheckValue(ByVal NewValue As Object, ByRef Cancel As Boolean) As Object
            ' Phone, fax, cell and pager content is normalized, and Cancel is set when the
            ' normalized text equals the stored value, so reformatting alone is not reported as a
            ' change.
            Select Case ContentType
                Case PropertyInfo.ContentType.ctPhoneNumber, PropertyInfo.ContentType.ctFaxNumber, PropertyInfo.ContentType.ctCellPhone, PropertyInfo.ContentType.ctPagerNumber
                    ''
                    '' format the phonenumber content
                    ''
                    NewValue = ValidatePhoneNumber(CStr(NewValue))

                    ''
                    '' if current value equals cancel
                    ''
                    If (m_Value Is Nothing AndAlso NewValue Is Nothing) OrElse _
                       (Not m_Value Is Nothing AndAlso m_Value.Equals(NewValue)) Then
                        Cancel = True
                    End If

            End Select
            Return NewValue
        End Function


        ''' <summary>
        ''' Returns the Fallback Default Value
        ''' </summary>
        Public Property FallbackDefaultValue() As Object
            <DebuggerStepThrough>
            Get
                Return m_FallbackDefaultValue
            End Get
            Set(ByVal value As Object)
                ' Assigning a value equal to the current fallback does nothing.
                If Not Me.IsFallbackDefaultValue(value) Then
                    m_FallbackDefaultValue = value

                    ' A value still equal to the old fallback is cleared through ManagedValue,
                    ' which bypasses custom read-only flags but not RealReadOnly. The value then
                    ' reflects the new fallback instead of keeping the old one.
                    If Me.IsFallbackDefaultValue(Me.Value) AndAlso Not Me.RealReadOnly Then
                        Me.ManagedValue = Nothing
                    End If

                    RaiseEvent FallbackDefaultValueChanged(Me)
                End If
            End Set
        End Property

        Public Function IsFallbackDefaultValue(value As Object) As Boolean
            ' The same reference, including both Nothing, matches. Nothing never matches a
            ' non-Nothing fallback, and other values use Equals, so boxed 5L matches 5L but not 5.
            If value Is m_FallbackDefaultValue Then
                Return True
            End If

            If value Is Nothing AndAlso m_FallbackDefaultValue IsNot Nothing Then
                Return False
            End If

            If value Is Nothing Then
                Return False
            End If

            Return value.Equals(m_FallbackDefaultValue)
        End Function
    End Class

End Namespace
