' Holds a script's named result tables and whether the script reported a check failure. SetTables
' replaces the whole table map and recomputes Status from it. The GetValue overloads, GetRowCount
' and HasData all look up a table by key first, and treat a missing table as "no data" instead of
' failing. GetResolvedData hands the whole set to an IResolver.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools

Namespace Database


    ''' <summary>
    ''' Stores the output parameters for a script 
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ResultSet

        ''' <summary>
        ''' Maps a result name to its Tools.Table; entries that are not Table objects fail the CType
        ''' in GetTable.
        ''' </summary>
        Private tables As New Hashtable
        Private retcode As ReturnCode = ReturnCode.OK

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Clears the current map before taking ht as the new one. Status becomes CheckFailed only
        ''' when ht has a non-null "DBScript.Check" entry, and OK otherwise.
        ''' </summary>
        Friend Sub SetTables(ByVal ht As Hashtable)
            tables.Clear()
            tables = ht
            If tables.Item("DBScript.Check") IsNot Nothing Then
                Me.retcode = ReturnCode.CheckFailed
            Else
                Me.retcode = ReturnCode.OK
            End If
        End Sub

        Public Function GetTable(ByVal key As String) As Table
            Return CType(tables.Item(key), Table)
        End Function

        ''' <summary>
        ''' A missing or zero-row table gives Nothing. Otherwise the row index goes straight to
        ''' Table.GetValue and is not range-checked here.
        ''' </summary>
        Public Function GetValue(ByVal key As String, ByVal field As String, ByVal row As Integer) As Object
            Dim t As Table = GetTable(key)
            If t Is Nothing OrElse t.RowCount = 0 Then Return Nothing
            Return t.GetValue(row, field)
        End Function

        Public Function GetValue(ByVal key As String, ByVal field As String) As Object
            Dim t As Table = GetTable(key)
            If t Is Nothing OrElse t.RowCount = 0 Then Return Nothing
            Return t.GetValue(0, field)
        End Function

        ''' <summary>
        ''' Returns the first column of the first row, for single-value results.
        ''' </summary>
        Public Function GetValue(ByVal key As String) As Object
            Dim t As Table = GetTable(key)
            If t Is Nothing OrElse t.RowCount = 0 Then Return Nothing
            Return t.GetValue(0, 0)
        End Function

        Public Function GetValue(ByVal key As String, ByVal fieldix As Integer, ByVal row As Integer) As Object
            Dim t As Table = GetTable(key)
            If t Is Nothing OrElse t.RowCount = 0 Then Return Nothing
            Return t.GetValue(row, fieldix)
        End Function

        ''' <summary>
        ''' Gives 0 both for a missing table and for an empty one.
        ''' </summary>
        Public Function GetRowCount(ByVal key As String) As Integer
            Dim t As Table = GetTable(key)
            If t Is Nothing Then Return 0
            Return t.RowCount
        End Function

        Public Function HasData(ByVal key As String) As Boolean
            Dim t As Table = GetTable(key)
            If t Is Nothing Then Return False
            Return t.RowCount > 0
        End Function

        Public ReadOnly Property Status() As ReturnCode
            Get
                Return Me.retcode
            End Get
        End Property

        ''' <summary>
        ''' Passes this result set to the resolver and returns whatever the resolver builds from it.
        ''' </summary>
        Public Function GetResolvedData(ByVal res As IResolver) As Object
            Return res.GetResolvedData(Me)
        End Function

        Public Enum ReturnCode

            OK = 0
            CheckFailed = 1

        End Enum
    End Class
End Namespace
