' Holds the stored settings for one business property and saves and restores them in a fixed
' binary layout. These cover its table and field, data type, content kind, edit, delete and copy
' behaviour, validation, triggers, autonumbering and lookup. WriteToStream always writes the
' complete layout. ReadFromStream reads a fixed leading block and then only the trailing fields
' that the caller's version number covers, so both methods must change together, with new fields
' appended at the end behind a higher version check. Code outside this assembly reads most values
' through read-only properties and can change a few only through the IUpdatablePropertyInfo
' interface. IsReadOnly and IsManaged are worked out from the content type, autonumber mode and
' property type.
Imports OblaTec.BW2Browser.BusinessObjects


Namespace Infos

    Public Class PropertyInfo
        Implements IUpdatablePropertyInfo

        Friend m_Name As String
        Friend m_Table As String
        Friend m_Field As String
        Friend m_DataType As BusinessProperty.BusinessPropertyDataTypeEnum
        ''' <summary>
        ''' These field initializers are the values a property keeps when ReadFromStream is given a
        ''' version too low to contain the matching field.
        ''' </summary>
        Friend m_PropertyType As PropertyTypeEnum = PropertyTypeEnum.Normal
        ''' <summary>
        ''' None (3) is separate from NoDelete (0); when read back, both leave m_CopyType at
        ''' CopyTypeEnum.None.
        ''' </summary>
        Friend m_DeleteType As DeleteTypeEnum = DeleteTypeEnum.None
        Friend m_ContentType As ContentType = ContentType.ctNormal
        Friend m_Editable As Editable = Editable.Always
        ''' <summary>
        ''' Not written to the stream; ReadFromStream rebuilds it from m_DeleteType.
        ''' </summary>
        Friend m_CopyType As CopyTypeEnum = CopyTypeEnum.None
        ''' <summary>
        ''' Not serialized; IsReadOnly combines it with IsManaged.
        ''' </summary>
        Private m_ReadOnly As Boolean
        Friend m_Default As String
        Friend m_Min As String
        Friend m_Max As String
        Friend m_BrowseGUID As String
        Friend m_ValidationRuleSQL As String
        Friend m_ValidationRuleRecommendedSQL As String
        Friend m_UpdateParentStatement As String
        Friend m_MaxLength As Integer
        Friend m_AllowNull As Boolean
        ''' <summary>
        ''' Declared with upper bound 2, so there are three slots, and exactly three strings are
        ''' always written and read.
        ''' </summary>
        Friend m_Tags(2) As String
        Friend m_Description As String
        Friend m_Read As String
        Friend m_Write As String
        ''' <summary>
        ''' Starts as an empty array rather than Nothing, so WriteToStream can take Length and loop
        ''' over it without a null check.
        ''' </summary>
        Friend m_ListItems() As ListItemsInfo = New ListItemsInfo() {}
        Friend m_ListStrict As Boolean = True
        Friend m_TriggerPrecondition As String
        Friend m_TriggerStatement As String
        Friend m_TriggerEverytime As TriggerOccurence = TriggerOccurence.once
        Friend m_UniqueStatement As String
        Friend m_AutoNumber As AutoNumberType = AutoNumberType.No
        Friend m_AutoNumberKey As String
        Friend m_LookUp As LookUpType = LookUpType.No
        Friend m_LookUpKey As String
        Friend m_LookUpDestinationField As String
        Friend m_RegularExpression As String
        Friend m_SQLCalculation As String
        ''' <summary>
        ''' This and the following initialized fields belong to the version-gated tail of the
        ''' stream, so older data leaves these defaults in place.
        ''' </summary>
        Friend m_SynchronizeWithProperty As String = ""
        Friend m_RequiresValue As Boolean = False
        Friend m_RecommendedValue As Boolean = False
        Friend m_SecurityGroup As String = ""
        Friend m_UpdateParentBOProperty As String = ""
        Friend m_UpdateParentUpdateProperty As String = ""
        Friend m_RefreshRelatedItem As Boolean = False
        Friend m_UniqueValue As Boolean = False

        ''' <summary>
        ''' Friend, so only code in this assembly creates instances and fills the fields, for
        ''' example through ReadFromStream.
        ''' </summary>
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' The enums are Byte-based because each is stored as a single byte; the numeric values are
        ''' the stored codes, so renumbering them changes how existing streams are read.
        ''' </summary>
        Enum PropertyTypeEnum As Byte
            Normal = 0
            ID = 1
            BOID = 2
            Relation_ID = 3
        End Enum

        Enum LookUpType As Byte
            No = 0
            KeyField = 1
            ValueField = 2
        End Enum

        Enum AutoNumberType As Byte
            No = 0
            OnCreate = 1
            OnSave = 2
        End Enum

        Enum CopyTypeEnum As Byte
            None = 0
            CopyReference = 1
            CopyItem = 2
        End Enum

        Enum DeleteTypeEnum As Byte
            NoDelete = 0
            KillReference = 1
            KillItem = 2
            None = 3
        End Enum

        Enum Editable As Byte
            Always = 0
            OnCreate = 1
            [ReadOnly] = 2
        End Enum

        Public ReadOnly Property MaxLength() As Integer
            Get
                Return m_MaxLength
            End Get
        End Property

        ''' <summary>
        ''' Also true for every managed property, even if m_ReadOnly is False; for example, an
        ''' OnSave autonumber property reports read-only.
        ''' </summary>
        Public ReadOnly Property IsReadOnly() As Boolean
            Get
                Return (m_ReadOnly OrElse Me.IsManaged)
            End Get
        End Property

        Public ReadOnly Property IsContentProtected() As Boolean
            Get
                Return (m_ContentType = ContentType.ctContentProtected)
            End Get
        End Property

        Public ReadOnly Property PropertyContentType() As ContentType
            Get
                Return m_ContentType
            End Get
        End Property

        Public ReadOnly Property ValidationRuleSQL() As String
            Get
                Return Me.m_ValidationRuleSQL
            End Get
        End Property

        ''' <summary>
        ''' Private explicit implementation: outside the assembly the rule can be set only through
        ''' IUpdatablePropertyInfo, while the public property above stays read-only.
        ''' </summary>
        Private Property IUpdatablePropertyInfo_ValidationRuleSQL() As String Implements IUpdatablePropertyInfo.ValidationRuleSQL
            Get
                Return Me.m_ValidationRuleSQL
            End Get
            Set(ByVal Value As String)
                Me.m_ValidationRuleSQL = Value
            End Set
        End Property

        Public ReadOnly Property ValidationRuleRecommendedSQL() As String
            Get
                Return Me.m_ValidationRuleRecommendedSQL
            End Get
        End Property

        Private Property IUpdatablePropertyInfo_ValidationRuleRecommendedSQL() As String Implements IUpdatablePropertyInfo.ValidationRuleRecommendedSQL
            Get
                Return Me.m_ValidationRuleRecommendedSQL
            End Get
            Set(ByVal Value As String)
                Me.m_ValidationRuleRecommendedSQL = Value
            End Set
        End Property

        Public ReadOnly Property RegularExpression() As String
            Get
                Return m_RegularExpression
            End Get
        End Property

        Public ReadOnly Property DescriptionKey() As String
            Get
                Return m_Description
            End Get
        End Property

        ''' <summary>
        ''' True when the content type is ctManagedValue, when any autonumber mode is set, or when
        ''' the property type is ID or BOID; Normal and Relation_ID count only through the first two
        ''' conditions.
        ''' </summary>
        Public ReadOnly Property IsManaged() As Boolean
            Get
                Return (m_ContentType = ContentType.ctManagedValue OrElse m_AutoNumber <> AutoNumberType.No OrElse m_PropertyType = PropertyTypeEnum.BOID OrElse m_PropertyType = PropertyTypeEnum.ID)
            End Get
        End Property

        Public ReadOnly Property DataType() As BusinessProperty.BusinessPropertyDataTypeEnum Implements IUpdatablePropertyInfo.DataType
            Get
                Return m_DataType
            End Get
        End Property

        Enum ContentType As Byte
            ctNormal = 0
            ctPhoneNumber = 1
            ctFaxNumber = 2
            ctEmailAddress = 3
            ctWebsite = 4
            ctCellPhone = 5
            ctPagerNumber = 6
            ctPictureName = 7
            ctTriState = 8
            ctManagedValue = 9
            ctCaptionKey = 10
            ctContentProtected = 11
        End Enum

        ''' <summary>
        ''' Returns "" for every content type not listed, so callers can treat an empty name as "no
        ''' icon"; ctCellPhone and ctPagerNumber both map to "cellphone".
        ''' </summary>
        Public Shared Function GetContenTypeIconName(ByVal ContentType As PropertyInfo.ContentType) As String
            Dim Result As String = ""

            Select Case ContentType
                Case PropertyInfo.ContentType.ctPhoneNumber
                    Result = "phone"
                Case PropertyInfo.ContentType.ctFaxNumber
                    Result = "fax"
                Case PropertyInfo.ContentType.ctEmailAddress
                    Result = "mail"
                Case PropertyInfo.ContentType.ctWebsite
                    Result = "website"
                Case PropertyInfo.ContentType.ctCellPhone
                    Result = "cellphone"
                Case PropertyInfo.ContentType.ctPagerNumber
                    Result = "cellphone"
            End Select

            Return Result
        End Function

        Private Property IUpdatablePropertyInfo_ContentType() As ContentType Implements IUpdatablePropertyInfo.ContentType
            Get
                Return Me.m_ContentType
            End Get
            Set(ByVal Value As ContentType)
                Me.m_ContentType = Value
            End Set
        End Property

        Public ReadOnly Property Name() As String Implements IUpdatablePropertyInfo.Name
            Get
                Return m_Name
            End Get
        End Property

        Public ReadOnly Property PropertyType() As PropertyTypeEnum
            Get
                Return m_PropertyType
            End Get
        End Property

        Public ReadOnly Property Table() As String
            Get
                Return m_Table
            End Get
        End Property

        ''' <summary>
        ''' Looks up the table's configuration through the current portal instance; it returns ""
        ''' when m_Table is empty and also when the lookup throws, because the exception is
        ''' swallowed.
        ''' </summary>
        Public Function GetIDColumn() As String
            Try
                If m_Table <> "" Then
                    Return Portal.CurrentInstance.ConfigurationInfo.GetTableInfo(m_Table).IDColumn
                End If
            Catch
            End Try

            Return ""
        End Function

        Property BrowseGUID() As String Implements IUpdatablePropertyInfo.BrowseGUID
            Get
                Return Me.m_BrowseGUID
            End Get
            Set(ByVal Value As String)
                Me.m_BrowseGUID = Value
            End Set
        End Property

        Public ReadOnly Property AllowNull() As Boolean
            Get
                Return m_AllowNull
            End Get
        End Property

        Property RequiresValue() As Boolean Implements IUpdatablePropertyInfo.RequiresValue
            Get
                Return Me.m_RequiresValue
            End Get
            Set(ByVal Value As Boolean)
                Me.m_RequiresValue = Value
            End Set
        End Property

        Private Property IUpdatablePropertyInfo_AutoNumberType() As AutoNumberType Implements IUpdatablePropertyInfo.AutoNumberType
            Get
                Return Me.m_AutoNumber
            End Get
            Set(ByVal Value As AutoNumberType)
                Me.m_AutoNumber = Value
            End Set
        End Property

        Public ReadOnly Property AutoNumberKey() As String
            Get
                Return Me.m_AutoNumberKey
            End Get
        End Property

        Private Property IUpdatablePropertyInfo_AutoNumberKey() As String Implements IUpdatablePropertyInfo.AutoNumberKey
            Get
                Return Me.m_AutoNumberKey
            End Get
            Set(ByVal Value As String)
                Me.m_AutoNumberKey = Value
            End Set
        End Property

        Public Property DefaultValue() As String Implements IUpdatablePropertyInfo.DefaultValue
            Get
                Return Me.m_Default
            End Get
            Set(ByVal Value As String)
                Me.m_Default = Value
            End Set
        End Property

        Public Property MinValue() As String Implements IUpdatablePropertyInfo.MinValue
            Get
                Return Me.m_Min
            End Get
            Set(ByVal Value As String)
                Me.m_Min = Value
            End Set
        End Property

        Public Property MaxValue() As String Implements IUpdatablePropertyInfo.MaxValue
            Get
                Return Me.m_Max
            End Get
            Set(ByVal Value As String)
                Me.m_Max = Value
            End Set
        End Property

        ''' <summary>
        ''' Strings that are Nothing are written as "" because BinaryWriter.Write(String) rejects
        ''' null, so after a round trip Nothing comes back as "". Field order must match
        ''' ReadFromStream exactly, and no version number is written here.
        ''' </summary>
        Friend Sub WriteToStream(ByVal bw As System.IO.BinaryWriter)

            bw.Write(Me.m_Name)
            If Me.m_Table Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_Table)
            End If
            If Me.m_Field Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_Field)
            End If
            ' Enum values are narrowed to one byte each to match the ReadByte calls when reading.
            bw.Write(CType(Me.m_DataType, Byte))
            bw.Write(CType(Me.m_ContentType, Byte))
            bw.Write(CType(Me.m_Editable, Byte))
            If Me.m_Default Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_Default)
            End If
            If Me.m_Min Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_Min)
            End If
            If Me.m_Max Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_Max)
            End If
            If Me.m_BrowseGUID Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_BrowseGUID)
            End If
            If Me.m_ValidationRuleSQL Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_ValidationRuleSQL)
            End If
            If Me.m_UpdateParentStatement Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_UpdateParentStatement)
            End If
            bw.Write(Me.m_MaxLength)
            ' Stored as one byte through CByte; ReadFromStream reads it back with ReadByte, and
            ' any nonzero value becomes True.
            bw.Write(CByte(Me.m_AllowNull))
            For I As Integer = 0 To 2
                If Me.m_Tags(I) Is Nothing Then
                    bw.Write("")
                Else
                    bw.Write(Me.m_Tags(I))
                End If
            Next
            If Me.m_Description Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_Description)
            End If
            If Me.m_Read Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_Read)
            End If
            If Me.m_Write Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_Write)
            End If
            ' An Int32 count followed by Key and CaptionKey pairs; for an empty array the count is
            ' 0 and the loop runs zero times, since GetUpperBound(0) is -1.
            bw.Write(Me.m_ListItems.Length)
            For I As Integer = 0 To Me.m_ListItems.GetUpperBound(0)
                If Me.m_ListItems(I).Key Is Nothing Then
                    bw.Write("")
                Else
                    bw.Write(Me.m_ListItems(I).Key)
                End If
                If Me.m_ListItems(I).CaptionKey Is Nothing Then
                    bw.Write("")
                Else
                    bw.Write(Me.m_ListItems(I).CaptionKey)
                End If
            Next

            bw.Write(CByte(Me.m_ListStrict))
            If Me.m_TriggerPrecondition Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_TriggerPrecondition)
            End If
            If Me.m_TriggerStatement Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_TriggerStatement)
            End If
            bw.Write(CType(Me.m_TriggerEverytime, Byte))
            If Me.m_UniqueStatement Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_UniqueStatement)
            End If
            bw.Write(CType(Me.m_AutoNumber, Byte))
            If Me.m_AutoNumberKey Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_AutoNumberKey)
            End If
            bw.Write(CType(Me.m_LookUp, Byte))
            If Me.m_LookUpKey Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_LookUpKey)
            End If
            If Me.m_LookUpDestinationField Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_LookUpDestinationField)
            End If
            If Me.m_RegularExpression Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_RegularExpression)
            End If
            bw.Write(CType(Me.m_DeleteType, Byte))
            ' From here on the fields match the version-gated reads in ReadFromStream, in the same
            ' order.
            bw.Write(Me.m_SynchronizeWithProperty)
            If Me.m_SQLCalculation Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_SQLCalculation)
            End If

            ' Booleans in this tail use Write(Boolean), one byte each, and are read back with
            ' ReadBoolean.
            bw.Write(Me.m_RequiresValue)
            bw.Write(CType(Me.m_PropertyType, Byte))
            bw.Write(Me.m_RecommendedValue)

            If Me.m_SecurityGroup Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_SecurityGroup)
            End If

            If Me.m_UpdateParentBOProperty Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_UpdateParentBOProperty)
            End If

            If Me.m_UpdateParentUpdateProperty Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_UpdateParentUpdateProperty)
            End If

            bw.Write(Me.m_UniqueValue)
            bw.Write(Me.m_RefreshRelatedItem)
            ' Uses If(x, "") for the same Nothing-to-empty substitution as the blocks above.
            bw.Write(If(Me.m_ValidationRuleRecommendedSQL, ""))

        End Sub

        ''' <summary>
        ''' Version is supplied by the caller, not read from the stream, and it must describe the
        ''' layout the data was written with; otherwise every later read is misaligned.
        ''' </summary>
        Friend Sub ReadFromStream(ByVal br As System.IO.BinaryReader, ByVal Version As Integer)
            Dim ListItemCount As Integer

            Me.m_Name = br.ReadString
            Me.m_Table = br.ReadString
            Me.m_Field = br.ReadString
            Me.m_DataType = br.ReadByte
            Me.m_ContentType = br.ReadByte
            Me.m_Editable = br.ReadByte
            Me.m_Default = br.ReadString
            Me.m_Min = br.ReadString
            Me.m_Max = br.ReadString
            Me.m_BrowseGUID = br.ReadString
            Me.m_ValidationRuleSQL = br.ReadString
            Me.m_UpdateParentStatement = br.ReadString
            Me.m_MaxLength = br.ReadInt32
            Me.m_AllowNull = br.ReadByte
            For I As Integer = 0 To 2
                Me.m_Tags(I) = br.ReadString
            Next
            Me.m_Description = br.ReadString
            Me.m_Read = br.ReadString
            Me.m_Write = br.ReadString

            ListItemCount = br.ReadInt32
            ' ReDim to count - 1 gives an empty array when the count is 0. Because ListItemsInfo
            ' is a structure, the elements can be assigned straight away without New.
            ReDim Me.m_ListItems(ListItemCount - 1)
            For I As Integer = 0 To ListItemCount - 1
                Me.m_ListItems(I).Key = br.ReadString
                Me.m_ListItems(I).CaptionKey = br.ReadString
            Next

            Me.m_ListStrict = br.ReadByte
            Me.m_TriggerPrecondition = br.ReadString
            Me.m_TriggerStatement = br.ReadString
            Me.m_TriggerEverytime = br.ReadByte
            Me.m_UniqueStatement = br.ReadString
            Me.m_AutoNumber = br.ReadByte
            Me.m_AutoNumberKey = br.ReadString
            Me.m_LookUp = br.ReadByte
            Me.m_LookUpKey = br.ReadString
            Me.m_LookUpDestinationField = br.ReadString
            Me.m_RegularExpression = br.ReadString
            Me.m_DeleteType = br.ReadByte

            ' The copy mode is derived rather than stored: KillReference gives CopyReference,
            ' KillItem gives CopyItem, and NoDelete or None give None.
            Select Case Me.m_DeleteType
                Case DeleteTypeEnum.KillReference : Me.m_CopyType = CopyTypeEnum.CopyReference
                Case DeleteTypeEnum.KillItem : Me.m_CopyType = CopyTypeEnum.CopyItem
                Case Else : Me.m_CopyType = CopyTypeEnum.None
            End Select

            ' Each nested check adds the fields appended in that version. For example, Version 6
            ' reads SynchronizeWithProperty, SQLCalculation, RequiresValue, PropertyType,
            ' RecommendedValue and SecurityGroup, and leaves the UpdateParent fields at "",
            ' UniqueValue and RefreshRelatedItem at False, and ValidationRuleRecommendedSQL at
            ' Nothing.
            If Version >= 3 Then
                Me.m_SynchronizeWithProperty = br.ReadString
                If Version >= 4 Then
                    Me.m_SQLCalculation = br.ReadString
                    If Version >= 5 Then
                        Me.m_RequiresValue = br.ReadBoolean
                        If Version >= 6 Then
                            Me.m_PropertyType = br.ReadByte
                            Me.m_RecommendedValue = br.ReadBoolean
                            Me.m_SecurityGroup = br.ReadString
                            If Version >= 7 Then
                                Me.m_UpdateParentBOProperty = br.ReadString
                                Me.m_UpdateParentUpdateProperty = br.ReadString
                                If Version >= 8 Then
                                    Me.m_UniqueValue = br.ReadBoolean
                                    If Version >= 9 Then
                                        Me.m_RefreshRelatedItem = br.ReadBoolean
                                        If Version >= 10 Then
                                            Me.m_ValidationRuleRecommendedSQL = br.ReadString
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' A value type, so m_ListItems(I).Key = ... changes the array element in place.
        ''' </summary>
        Friend Structure ListItemsInfo
            Dim Key As String
            Dim CaptionKey As String
        End Structure

        Enum TriggerOccurence As Byte
            once = 0
            everytime = 1
        End Enum

        ''' <summary>
        ''' Returns the internal three-element array itself, so changes a caller makes to its
        ''' elements change this property's tags.
        ''' </summary>
        ReadOnly Property Tags() As String()
            Get
                Return Me.m_Tags
            End Get
        End Property

    End Class

End Namespace
