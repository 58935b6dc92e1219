' Keeps a solution GUID property in step with its business object ID property. When a property
' whose name ends in _BusinessObject_ID changes to a non-empty value, the matching
' _BusinessSolution_Guid property, if it exists, receives the solution GUID of the configured
' business object group or business object with that ID.
Option Compare Text
#Region "Imports directives"
Imports OblaTec.BW2Browser.BusinessObjects
#End Region

Namespace PublicObjects

#Region "SolutionExportableItem"
Public Class SolutionExportableItem
    Inherits OverridableBusinessItem

#Region "OnPropertyChanged"
    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        If sender.Name.EndsWith("_BusinessObject_ID", StringComparison.InvariantCultureIgnoreCase) Then
            ' For example, Target_BusinessObject_ID maps to Target_BusinessSolution_Guid.
            Dim BusinessSolutionGUIDPropName As String = Replace(sender.Name, "_BusinessObject_ID", "_BusinessSolution_Guid")
            If Properties.Exists(BusinessSolutionGUIDPropName) Then
                'Check if we are in change mode by checking if the new value was not empty
                If Not sender.IsEmpty Then
                    ' Groups are checked before business objects, so an ID present in both takes
                    ' the group's solution GUID. An ID found in neither, or an empty value, leaves
                    ' the GUID unchanged.
                    If Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(sender.Value) Then
                        Properties(BusinessSolutionGUIDPropName).ManagedValue = Portal.ConfigurationInfo.BusinessObjectGroupInfos(sender.Value).BusinessSolutionGUID
                    ElseIf Portal.ConfigurationInfo.BusinessObjectInfos.Exists(sender.Value) Then
                        Properties(BusinessSolutionGUIDPropName).ManagedValue = Portal.ConfigurationInfo.BusinessObjectInfos(sender.Value).BusinessSolutionGUID
                    End If
                End If
            End If
        End If
    End Sub
#End Region

End Class

#End Region


End Namespace
