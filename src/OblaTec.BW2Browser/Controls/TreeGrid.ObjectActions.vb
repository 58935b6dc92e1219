Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace Controls

    Partial Public Class TreeGrid

        ''' <summary>
        ''' The built-in actions a grid can offer in the ribbon. The first segment of
        ''' RibbonMenuKeys is a Byte made of these flags.
        ''' </summary>
        <Flags>
        Public Enum BuiltInActionFlags As Byte
            None = 0
            NewItem = 1
            DeleteItem = 2
            ReadUnread = 4
            ObjectActions = 8
        End Enum

        ''' <summary>
        ''' Builds the actions of the item in table row Row (-1: the current row) under the menu
        ''' "ContextObjectActions" (for the context menu) or "ObjectActions" (for the ribbon).
        ''' Returns True when the row holds an item whose business object is known, so actions
        ''' could be built; the menu may still be empty.
        ''' </summary>
        Friend Function FillObjectActions(Optional ByVal Row As Integer = -1, Optional ByVal ContextMenu As Boolean = False) As Boolean
            Dim key As String = If(ContextMenu, "ContextObjectActions", "ObjectActions")
            Dim root As MenuItem
            If MenuItem.KeyExists(key) Then
                root = MenuItem.Item(key)
                root.Clear()
            Else
                root = MenuItem.Add(key, key)
            End If

            If m_Table Is Nothing OrElse Not m_Table.Columns(m_IDColumn) Then Return False
            If Row < 0 Then Row = m_Table.CurrentRowIndex
            If Row < 0 OrElse Row >= m_Table.RowCount Then Return False

            Dim ID As Long = CLng(m_Table.GetValue(Row, m_IDColumn))
            If ID = 0 Then Return False
            Dim BOID As Long = GetBOID(ID)
            If BOID = 0 Then BOID = m_Portal.GetItemBOID(ID)
            If BOID = 0 OrElse Not m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(BOID) Then Return False
            Dim boi As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(BOID)

            Dim provider As IControlDataProvider = Container?.ControlDataProvider
            If provider Is Nothing Then Return False

            ' The row's values in SQL form, for the actions' SQL restrictions.
            Dim dict As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
            For c As Integer = 0 To m_Table.Columns.Count - 1
                Dim name As String = m_Table.Columns.Column(c).Name
                If String.IsNullOrEmpty(name) Then Continue For
                dict(name) = ToSqlLiteral(m_Table.GetValue(Row, c))
            Next

            Dim selectedCount As Integer = GetSelectedIDs().Length
            Dim context As New ObjectActions.ObjectActionsRequestContext(False, selectedCount > 1, ContextMenu)
            ObjectActions.AddObjectActions(provider, boi, ID, root, dict, context, Me)
            Return True
        End Function

        ''' <summary>
        ''' A value as an SQL literal: NULL, a number, 1/0 for Booleans, an ISO date in quotes,
        ''' or text in quotes with quotes doubled.
        ''' </summary>
        Friend Shared Function ToSqlLiteral(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return "NULL"
            Select Case True
                Case TypeOf value Is Boolean
                    Return If(CBool(value), "1", "0")
                Case TypeOf value Is Date
                    Return "'" & CDate(value).ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
                Case TypeOf value Is Byte, TypeOf value Is Short, TypeOf value Is Integer, TypeOf value Is Long,
                     TypeOf value Is Single, TypeOf value Is Double, TypeOf value Is Decimal
                    Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
                Case Else
                    Return "'" & Convert.ToString(value, Globalization.CultureInfo.InvariantCulture).Replace("'", "''") & "'"
            End Select
        End Function

    End Class

End Namespace
