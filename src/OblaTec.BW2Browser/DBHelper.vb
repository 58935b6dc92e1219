Imports OblaTec.BW2Global

''' <summary>
''' Builds the SQL pieces whose form depends on the database behind the portal: date literals,
''' the key of the row just inserted, the schema columns and the text element column to use.
''' </summary>
Public Class DBHelper

    ''' <summary>
    ''' The database product of the portal; SQL Server unless set otherwise.
    ''' </summary>
    Public Property DBProduct As DBProduct = DBProduct.SQLServer

    ''' <summary>
    ''' The number of the TextElement_TextNN column that holds the SQL templates for this product
    ''' (1 to 3).
    ''' </summary>
    Public ReadOnly Property SQLTemplateIndex As Integer
        Get
            Select Case DBProduct
                Case DBProduct.Cache
                    Return 2
                Case DBProduct.Oracle, DBProduct.MySQL
                    Return 3
                Case Else
                    Return 1
            End Select
        End Get
    End Property

    ''' <summary>
    ''' A date as an ODBC date, time or timestamp literal, which every supported product reads:
    ''' ShortDate and LongDate give the date, ShortTime and LongTime the time, GeneralDate both.
    ''' </summary>
    Public Function GetTimeStamp(ByVal value As Date, Optional ByVal format As DateFormat = DateFormat.GeneralDate) As String
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Select Case format
            Case DateFormat.ShortDate, DateFormat.LongDate
                Return "{d '" & value.ToString("yyyy-MM-dd", inv) & "'}"
            Case DateFormat.ShortTime, DateFormat.LongTime
                Return "{t '" & value.ToString("HH:mm:ss", inv) & "'}"
            Case Else
                Return "{ts '" & value.ToString("yyyy-MM-dd HH:mm:ss.fff", inv) & "'}"
        End Select
    End Function

    ''' <summary>
    ''' Selects the key (and, when given, the date column) of the row the script inserted last
    ''' into the table.
    ''' </summary>
    Public Function SelectLastIdentity(ByVal table As String, ByVal idColumn As String, Optional ByVal dateColumn As String = "") As String
        Dim columns As String = idColumn
        If Not String.IsNullOrEmpty(dateColumn) Then columns &= ", " & dateColumn
        Return "SELECT " & columns & " FROM " & table & " WHERE " & idColumn & " = @@IDENTITY"
    End Function

    ''' <summary>
    ''' Selects the last key handed out for the table.
    ''' </summary>
    Public Function SelectIdentCurrent(ByVal table As String) As String
        Return "SELECT IDENT_CURRENT(" & CDBStr(table) & ")"
    End Function

    ''' <summary>
    ''' Selects the chosen columns of the schema's column list, restricted by table name, column
    ''' name and data type where these are given (LIKE patterns).
    ''' </summary>
    Public Function SelectSchemaColumns(ByVal columns As SchemaColumns, ByVal tableName As String, ByVal columnName As String, ByVal dataType As String) As String
        Dim names As New List(Of String)
        For Each c As SchemaColumns In New SchemaColumns() {SchemaColumns.TABLE_NAME, SchemaColumns.COLUMN_NAME, SchemaColumns.ORDINAL_POSITION, SchemaColumns.DATA_TYPE}
            If (columns And c) = c Then names.Add(c.ToString())
        Next
        Dim conditions As New List(Of String)
        If Not String.IsNullOrEmpty(tableName) Then conditions.Add("TABLE_NAME LIKE " & CDBStr(tableName))
        If Not String.IsNullOrEmpty(columnName) Then conditions.Add("COLUMN_NAME LIKE " & CDBStr(columnName))
        If Not String.IsNullOrEmpty(dataType) Then conditions.Add("DATA_TYPE LIKE " & CDBStr(dataType))
        Dim sql As String = "SELECT " & String.Join(", ", names) & " FROM INFORMATION_SCHEMA.COLUMNS"
        If conditions.Count > 0 Then sql &= " WHERE " & String.Join(" AND ", conditions)
        Return sql
    End Function

End Class
