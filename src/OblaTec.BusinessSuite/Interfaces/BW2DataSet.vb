' Extends DataSet with typed getters that each read one cell, either from the first table or from
' a named table. Any failure returns a default value instead of throwing.
Namespace Interfaces

	Public Class BW2DataSet
		Inherits DataSet

#Region " Constructors "

#End Region

#Region " Public functions "

		''' <summary>
		''' The bare Catch covers a missing table, a row index out of range, an unknown column and a
		''' DBNull cell, which CStr cannot convert. All of these give "".
		''' </summary>
		Public Function GetString(ByVal Row As Integer, Column As String) As String
			Try
				Return CStr(Tables(0).Rows(Row)(Column))
			Catch
				Return ""
			End Try
		End Function
		''' <summary>
		''' Same lookup as above, but from the table with the given name instead of the first one.
		''' </summary>
		Public Function GetString(ByVal TableName As String, ByVal Row As Integer, Column As String) As String
			Try
				Return CStr(Tables(TableName).Rows(Row)(Column))
			Catch
				Return ""
			End Try
		End Function

		''' <summary>
		''' A failed or overflowing conversion returns 0, so a stored 0 looks the same as a missing
		''' value.
		''' </summary>
		Public Function GetLong(ByVal Row As Integer, Column As String) As Long
			Try
				Return CLng(Tables(0).Rows(Row)(Column))
			Catch
				Return 0
			End Try
		End Function
		Public Function GetLong(ByVal TableName As String, ByVal Row As Integer, Column As String) As Long
			Try
				Return CLng(Tables(TableName).Rows(Row)(Column))
			Catch
				Return 0
			End Try
		End Function

		''' <summary>
		''' CInt rounds fractional values and fails on values outside Integer range, which then come
		''' back as 0.
		''' </summary>
		Public Function GetInteger(ByVal Row As Integer, Column As String) As Integer
			Try
				Return CInt(Tables(0).Rows(Row)(Column))
			Catch
				Return 0
			End Try
		End Function
		Public Function GetInteger(ByVal TableName As String, ByVal Row As Integer, Column As String) As Integer
			Try
				Return CInt(Tables(TableName).Rows(Row)(Column))
			Catch
				Return 0
			End Try
		End Function

		''' <summary>
		''' On failure, Nothing gives the default Date value (Date.MinValue), not a null.
		''' </summary>
		Public Function GetDate(ByVal Row As Integer, Column As String) As Date
			Try
				Return CDate(Tables(0).Rows(Row)(Column))
			Catch
				Return Nothing
			End Try
		End Function
		Public Function GetDate(ByVal TableName As String, ByVal Row As Integer, Column As String) As Date
			Try
				Return CDate(Tables(TableName).Rows(Row)(Column))
			Catch
				Return Nothing
			End Try
		End Function

		''' <summary>
		''' A failed read returns False, so callers cannot tell it apart from a stored False.
		''' </summary>
		Public Function GetBoolean(ByVal Row As Integer, Column As String) As Boolean
			Try
				Return CBool(Tables(0).Rows(Row)(Column))
			Catch
				Return False
			End Try
		End Function
		Public Function GetBoolean(ByVal TableName As String, ByVal Row As Integer, Column As String) As Boolean
			Try
				Return CBool(Tables(TableName).Rows(Row)(Column))
			Catch
				Return False
			End Try
		End Function

		''' <summary>
		''' CDec accepts numeric text and numbers. A DBNull or text that is not numeric returns 0.
		''' </summary>
		Public Function GetDecimal(ByVal Row As Integer, Column As String) As Decimal
			Try
				Return CDec(Tables(0).Rows(Row)(Column))
			Catch
				Return 0
			End Try
		End Function
		Public Function GetDecimal(ByVal TableName As String, ByVal Row As Integer, Column As String) As Decimal
			Try
				Return CDec(Tables(TableName).Rows(Row)(Column))
			Catch
				Return 0
			End Try
		End Function

#End Region

	End Class

End Namespace
