Imports OblaTec.BW2Global

Namespace Tools
	''' <summary>
	''' Metadata and storage for one column. Only the Storage array that matches DataType is used,
	''' and UniqueIdentifier values are kept in Strings.
	''' </summary>
	Friend Structure ColumnStructure

		Public Name As String
		Public DataType As DataTypeEnum
		Public IDColumn As Boolean
		Public IsExtractedStream As Boolean
		Public ValueFormat As String
		Public Translation As String
		Public TranslateFormat As String
		Public FullTranslateStatement As String
		Public Portal As Portal
		Public Parent As Integer
		Public RelationType As RelationTypeEnum
		''' <summary>
		''' Can be longer than ChildCount, and only the first ChildCount entries are valid.
		''' </summary>
		Public Children() As Integer
		Public ChildCount As Integer
		Public Asynchronous As Boolean
		Public Storage As StorageStructure

        ''' <summary>
        ''' rowix must be below the capacity set by SetCapacity. An unlisted DataType reads as
        ''' Nothing and ignores writes. A write converts value to the array's element type and
        ''' throws InvalidCastException if that conversion fails.
        ''' </summary>
        Default Public Property Value(ByVal rowix As Integer) As Object
            Get
                Select Case DataType
                    Case DataTypeEnum.String, DataTypeEnum.UniqueIdentifier
                        Return Storage.Strings(rowix)
                    Case DataTypeEnum.[Long]
                        Return Storage.Longs(rowix)
                    Case DataTypeEnum.Integer
                        Return Storage.Integers(rowix)
                    Case DataTypeEnum.Short
                        Return Storage.Shorts(rowix)
                    Case DataTypeEnum.Byte
                        Return Storage.Bytes(rowix)
                    Case DataTypeEnum.Boolean
                        Return Storage.Booleans(rowix)
                    Case DataTypeEnum.Double
                        Return Storage.Doubles(rowix)
                    Case DataTypeEnum.Decimal
                        Return Storage.Decimals(rowix)
                    Case DataTypeEnum.DateTime
                        Return Storage.Dates(rowix)
                    Case DataTypeEnum.ByteArray
                        Return Storage.ByteArrays(rowix)
                End Select
            End Get
            Set(ByVal value As Object)
                Select Case Me.DataType
                    Case DataTypeEnum.String, DataTypeEnum.UniqueIdentifier
                        Storage.Strings(rowix) = value
                    Case DataTypeEnum.[Long]
                        Storage.Longs(rowix) = value
                    Case DataTypeEnum.Integer
                        Storage.Integers(rowix) = value
                    Case DataTypeEnum.Short
                        Storage.Shorts(rowix) = value
                    Case DataTypeEnum.Byte
                        Storage.Bytes(rowix) = value
                    Case DataTypeEnum.Boolean
                        Storage.Booleans(rowix) = value
                    Case DataTypeEnum.Double
                        Storage.Doubles(rowix) = value
                    Case DataTypeEnum.Decimal
                        Storage.Decimals(rowix) = value
                    Case DataTypeEnum.DateTime
                        Storage.Dates(rowix) = value
                    Case DataTypeEnum.ByteArray
                        Storage.ByteArrays(rowix) = value
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Value is an element count: 100 gives indexes 0 to 99. ReDim Preserve keeps existing
        ''' values up to the new length, drops values past it, and 0 leaves an empty array.
        ''' </summary>
        Public Sub SetCapacity(ByVal Value As Integer)
            Select Case Me.DataType

                Case DataTypeEnum.String, DataTypeEnum.UniqueIdentifier
                    ReDim Preserve Storage.Strings(Value - 1)
                Case DataTypeEnum.Long
                    ReDim Preserve Storage.Longs(Value - 1)
                Case DataTypeEnum.Integer
                    ReDim Preserve Storage.Integers(Value - 1)
                Case DataTypeEnum.Short
                    ReDim Preserve Storage.Shorts(Value - 1)
                Case DataTypeEnum.Byte
                    ReDim Preserve Storage.Bytes(Value - 1)
                Case DataTypeEnum.Boolean
                    ReDim Preserve Storage.Booleans(Value - 1)
                Case DataTypeEnum.Double
                    ReDim Preserve Storage.Doubles(Value - 1)
                Case DataTypeEnum.Decimal
                    ReDim Preserve Storage.Decimals(Value - 1)
                Case DataTypeEnum.DateTime
                    ReDim Preserve Storage.Dates(Value - 1)
                Case DataTypeEnum.ByteArray
                    ReDim Preserve Storage.ByteArrays(Value - 1)
            End Select

        End Sub

    End Structure

End Namespace
