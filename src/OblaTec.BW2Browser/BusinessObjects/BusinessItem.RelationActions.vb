Imports Nortavex.ObjectModel

Namespace BusinessObjects
    Partial Public Class BusinessItem

        ''' <summary>
        ''' The items to relate to the given owners through the relation object; Nothing when this
        ''' item offers no choice. Items that manage relations override it.
        ''' </summary>
        Public Overridable Function GetValueForManageRelationAction(ByVal relationObjectGuid As String, ByVal ownerKeys As IEnumerable(Of ItemUniqueId)) As Long() Implements IControlDataProvider.GetValueForManageRelationAction
            Return Nothing
        End Function

        ''' <summary>
        ''' Called after items were related through the relation object. Items that manage
        ''' relations override it; the base item has nothing to do.
        ''' </summary>
        Public Overridable Function OnAddRelationAction(ByVal relationObjectGuid As String, ByVal values As Long()) As Task Implements IControlDataProvider.OnAddRelationAction
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Called after relations through the relation object were removed. Items that manage
        ''' relations override it; the base item has nothing to do.
        ''' </summary>
        Public Overridable Function OnRemoveRelationAction(ByVal relationObjectGuid As String, ByVal values As Long()) As Task Implements IControlDataProvider.OnRemoveRelationAction
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Adds to the script one relation item of relationItemGuid per id in tagIds, linking this
        ''' item and the id through the two relation properties. Items that manage relations
        ''' override it; the base item manages none.
        ''' </summary>
        Public Overridable Sub AddRelationToDBScipt(ByVal dbs As Database.DBScript, ByVal firstRelationPropertyName As String, ByVal secondRelationPropertyName As String, ByVal relationItemGuid As String, ByVal tagIds() As Long, ByVal propertiesWithValues As Dictionary(Of String, Object))
            Throw New NotSupportedException("This item does not manage relations.")
        End Sub

        ''' <summary>
        ''' Deletes the relation items in tableName that link this item to the ids in tagIds. Items
        ''' that manage relations override it; the base item manages none.
        ''' </summary>
        Public Overridable Sub RemoveRelation(ByVal firstRelationPropertyName As String, ByVal secondRelationPropertyName As String, ByVal tableName As String, ByVal tagIds() As Long)
            Throw New NotSupportedException("This item does not manage relations.")
        End Sub

    End Class
End Namespace
