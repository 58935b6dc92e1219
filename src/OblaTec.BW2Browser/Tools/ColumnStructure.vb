' Holds everything the table keeps per column: its metadata, its link to a parent column, the
' indexes of its child columns, and its cell values in Storage. The default Value property and
' SetCapacity both pick the one typed array in Storage that matches DataType. DataType must
' therefore be set before either is used, and the other arrays of Storage stay unused for that
' column.
Imports OblaTec.BW2Global

Namespace Tools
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
		''' <summary>
		''' Index of the parent column in the table's column array, set for related columns.
		''' </summary>
		Public Parent As Integer
		Public RelationType As RelationTypeEnum
		''' <summary>
		''' May be longer than ChildCount because it is grown ahead; only entries 0 to ChildCount -
		''' 1 are valid.
		''' </summary>
		Public Children() As Integer
		Public ChildCount As Integer
		Public Asynchronous As Boolean
		Public Storage As StorageStructure

        Default Public Property Value(ByVal rowix As Integer) As Object
            Get
                ' tString and tUniqueID share the Strings array; a DataType that no case matches
                ' leaves the getter returning Nothing.
                Select Case DataType
                    Case DataTypeEnum.tString, DataTypeEnum.tUniqueID
                        Return Storage.Strings(rowix)
                    Case DataTypeEnum.tLong
                        Return Storage.Longs(rowix)
                    Case DataTypeEnum.tInteger
                        Return Storage.Integers(rowix)
                    Case DataTypeEnum.tShort
                        Return Storage.Shorts(rowix)
                    Case DataTypeEnum.tByte
                        Return Storage.Bytes(rowix)
                    Case DataTypeEnum.tBoolean
                        Return Storage.Booleans(rowix)
                    Case DataTypeEnum.tDouble
                        Return Storage.Doubles(rowix)
                    Case DataTypeEnum.tDecimal
                        Return Storage.Decimals(rowix)
                    Case DataTypeEnum.tDate
                        Return Storage.Dates(rowix)
                    Case DataTypeEnum.tByteArray
                        Return Storage.ByteArrays(rowix)
                End Select
            End Get
            Set(ByVal value As Object)
                ' Assignment converts the Object to the array's element type with Visual Basic's
                ' runtime conversion. For example, the string "12" stored in a tInteger column
                ' becomes 12, and a value that cannot convert raises InvalidCastException.
                Select Case Me.DataType
                    Case DataTypeEnum.tString, DataTypeEnum.tUniqueID
                        Storage.Strings(rowix) = value
                    Case DataTypeEnum.tLong
                        Storage.Longs(rowix) = value
                    Case DataTypeEnum.tInteger
                        Storage.Integers(rowix) = value
                    Case DataTypeEnum.tShort
                        Storage.Shorts(rowix) = value
                    Case DataTypeEnum.tByte
                        Storage.Bytes(rowix) = value
                    Case DataTypeEnum.tBoolean
                        Storage.Booleans(rowix) = value
                    Case DataTypeEnum.tDouble
                        Storage.Doubles(rowix) = value
                    Case DataTypeEnum.tDecimal
                        Storage.Decimals(rowix) = value
                    Case DataTypeEnum.tDate
                        Storage.Dates(rowix) = value
                    Case DataTypeEnum.tByteArray
                        Storage.ByteArrays(rowix) = value
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Resizes only the array for the current DataType to Value elements while keeping existing
        ''' rows. A smaller Value drops trailing rows, and Value 0 gives an empty array. For
        ''' example, 100 rows resized with Value 120 keeps rows 0 to 99 and adds 20 default entries.
        ''' </summary>
        Public Sub SetCapacity(ByVal Value As Integer)
            Select Case Me.DataType

                Case DataTypeEnum.tString, DataTypeEnum.tUniqueID
                    ReDim Preserve Storage.Strings(Value - 1)
                Case DataTypeEnum.tLong
                    ReDim Preserve Storage.Longs(Value - 1)
                Case DataTypeEnum.tInteger
                    ReDim Preserve Storage.Integers(Value - 1)
                Case DataTypeEnum.tShort
                    ReDim Preserve Storage.Shorts(Value - 1)
                Case DataTypeEnum.tByte
                    ReDim Preserve Storage.Bytes(Value - 1)
                Case DataTypeEnum.tBoolean
                    ReDim Preserve Storage.Booleans(Value - 1)
                Case DataTypeEnum.tDouble
                    ReDim Preserve Storage.Doubles(Value - 1)
                Case DataTypeEnum.tDecimal
                    ReDim Preserve Storage.Decimals(Value - 1)
                Case DataTypeEnum.tDate
                    ReDim Preserve Storage.Dates(Value - 1)
                Case DataTypeEnum.tByteArray
                    ReDim Preserve Storage.ByteArrays(Value - 1)
            End Select

        End Sub

    End Structure

End Namespace
