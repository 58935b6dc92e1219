Imports OblaTec.BW2Global

Namespace Tools
	''' <summary>
	''' Metadata and storage of one column. Only the Storage array that matches DataType is used;
	''' unique identifiers are kept in Strings.
	''' </summary>
	Friend Structure ColumnStructure

		Public Name As String
		Public DataType As DataTypeEnum
		Public IDColumn As Boolean
		Public IsExtractedStream As Boolean
		Public ValueFormat As String
		Public RelationType As RelationTypeEnum
		''' <summary>
		''' Only the first ChildCount entries are valid.
		''' </summary>
		Public Children() As Integer
		Public ChildCount As Integer
		Public Asynchronous As Boolean
		Public Storage As StorageStructure

		''' <summary>
		''' Sizes the storage of the column's type to Value rows, keeping the values that fit.
		''' </summary>
		Public Sub SetCapacity(ByVal Value As Integer)
			Select Case DataType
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
				Case Else
					ReDim Preserve Storage.Strings(Value - 1)
			End Select
		End Sub

	End Structure

End Namespace
