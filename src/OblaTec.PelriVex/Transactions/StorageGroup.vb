' Contract for one database storage group: open and close it, wrap work in Begin, Commit or
' Rollback, run statements, procedures or prepared commands, and read results through data
' readers. WillExecute takes the same StorageRestriction type that several Execute overloads take.
' AffectedRowCount and CommandTimeout expose state that is kept across calls.
Imports System.Data

Namespace Transactions
	Public Interface StorageGroup
		ReadOnly Property ConnectString As String
		ReadOnly Property AffectedRowCount As Integer
		Sub Open()
		Sub Close()
		Sub Begin()
		Sub Rollback()
		Sub Commit()

		Function WillExecute(rest As BW2Global.StorageRestriction) As Boolean
		Sub Execute(Statement As String, rest As BW2Global.StorageRestriction)
		Sub Execute(Statement As String)
		Sub Execute(procedureName As String, params As List(Of KeyValuePair(Of String, Object)), rest As BW2Global.StorageRestriction)
		Sub Execute(sp As IDbCommand)

		''' <summary>
		''' With only a statement and restriction, Visual Basic picks the two-parameter overload,
		''' because it prefers the non-expanded form over ParamArray.
		''' </summary>
		Sub Execute(Statement As String, rest As BW2Global.StorageRestriction, ParamArray params() As Object)
		Function GetDataReader(Statement As String) As IDataReader
		Function GetDataReader(Statement As String, ParamArray params() As Object) As IDataReader
		''' <summary>
		''' Takes no reader argument, so the implementer decides which open reader gets closed.
		''' </summary>
		Sub CloseDataReader()

		Property CommandTimeout As Integer
		Function CreateDBCommand() As IDbCommand
	End Interface
End Namespace
