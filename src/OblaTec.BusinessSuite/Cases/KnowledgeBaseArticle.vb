' Defines the knowledge-base article case. At creation it fills its remarks exactly as the change
' request does. It adds property-change actions to the existing propertychange submenu. Unlike the
' change request, it neither clears that submenu nor checks for a recycle-bin item, and it returns
' a fixed GUID literal for its completed status. This class defines no close-date handling.
Imports System
Imports System.Runtime
Imports System.Windows.Forms

Imports OblaTec.BW2Browser.Extensions
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business
Imports OblaTec.BW2Browser.BusinessObjects

Imports Nortavex.Controls

Namespace Cases
  Public Class KnowledgeBaseArticle
    Inherits OblaTec.BusinessSuite.Cases.CaseBase

    ''' <summary>
    ''' Entries are appended to the propertychange submenu without clearing it first, so any items
    ''' already there remain alongside these.
    ''' </summary>
    Public Shared Shadows Sub OnAddActionsMenu(ByVal sharedactions As OblaTec.BW2Browser.BusinessObjects.SharedActions, ItemID As Int64, boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
      If sharedactions.MenuItem.KeyExists("propertychange") Then
        ' A multi-selection gets nine properties, including assigned-to personnel, type and
        ' status. A single selection gets only six: project and task, product and variant,
        ' priority and flag. Through this menu, type and status can therefore be changed only when
        ' several articles are selected.
        If sharedactions.GetSelectedBusinessObjectInfos().Length > 1 Then
          Dim multiSelectionInfos As OblaTec.BW2Browser.Tools.PropertyChangeActionInfo() = {
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Project_ID"),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_ProjectTask_ID"),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Product_ID"),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_ProductVariant_ID"),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_AssignedTo_Personnel_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Type_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Status_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Priority_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Flag_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache)
      }
          sharedactions.AddPropertyChangeActions(sharedactions.MenuItem.Item("propertychange"), ItemID, boi, multiSelectionInfos)
        Else
          Dim singleSelectionInfos As OblaTec.BW2Browser.Tools.PropertyChangeActionInfo() = {
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Project_ID"),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_ProjectTask_ID"),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Product_ID"),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_ProductVariant_ID"),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Priority_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Flag_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache)
      }
          sharedactions.AddPropertyChangeActions(sharedactions.MenuItem.Item("propertychange"), ItemID, boi, singleSelectionInfos)

        End If
      End If
    End Sub

    ''' <summary>
    ''' The completed status is given as a fixed GUID literal here rather than as a named constant
    ''' like the one ChangeRequest uses.
    ''' </summary>
    Public Overrides Function GetStatusCompletedGUID() As String
      Return "f8cd24b8-bf71-4e9a-b7f1-342828d6a99f"
    End Function

    Public Overrides Function GetStatusInProgressGUID() As String
      Return ""
    End Function

    ''' <summary>
    ''' This is the same filling as ChangeRequest.OnCreate. While ID is 0, an open parent of the
    ''' email activity type supplies its remarks as plain text. Every other case falls back to
    ''' TrySetDefaultValue with the semicolon-separated source names.
    ''' </summary>
    Protected Overrides Sub OnCreate()

      MyBase.OnCreate()

      If (Me.ID = 0) Then
        If (Me.Parent IsNot Nothing) AndAlso (Me.Parent.IsClosed = False) AndAlso (Me.Parent.BusinessObject.ID = Nortavex.Business.Constants.Activities.Objects.Email.Id) Then
          Dim ParentRemarks = Nortavex.Controls.FormattedTextConverter.ConvertHtmlToPlainText(CStr(Me.Parent.Properties("Activity_Remarks").Value))
          Me.Properties("Case_Remarks").Value = ParentRemarks
        Else
          Me.TrySetDefaultValue("Activity_Remarks;Discussion_Text", Me.Properties("Case_Remarks"))
        End If
      End If

    End Sub

  End Class
End Namespace
