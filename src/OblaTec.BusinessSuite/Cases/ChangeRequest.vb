' Defines the change-request case. On creation it fills the remarks, either as plain text from an
' open parent email activity or through a default-value lookup. It also keeps the close date in
' step with the status. The shared menu hook rebuilds the property-change submenu: a
' multi-selection gets a smaller property list, and administrators get extra personnel fields. The
' completed-status GUID comes from the same closed-status constant whose Id the change handler
' tests, so the two agree.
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
  Public Class ChangeRequest
    Inherits OblaTec.BusinessSuite.Cases.CaseBase


    ''' <summary>
    ''' The base creation runs first. Remarks are then filled only while ID is 0, so an object with
    ''' a nonzero ID keeps the remarks it already holds.
    ''' </summary>
    Protected Overrides Sub OnCreate()

      MyBase.OnCreate()

      If (Me.ID = 0) Then
        ' AndAlso short-circuits, so IsClosed and BusinessObject are read only once Parent is
        ' known to be non-null. A closed parent, or a parent of any other object type, goes to the
        ' TrySetDefaultValue branch instead.
        If (Me.Parent IsNot Nothing) AndAlso (Me.Parent.IsClosed = False) AndAlso (Me.Parent.BusinessObject.ID = Nortavex.Business.Constants.Activities.Objects.Email.Id) Then
          ' The parent's Activity_Remarks pass through the HTML-to-plain-text converter before
          ' being copied, so markup does not reach Case_Remarks.
          Dim ParentRemarks = Nortavex.Controls.FormattedTextConverter.ConvertHtmlToPlainText(CStr(Me.Parent.Properties("Activity_Remarks").Value))
          Me.Properties("Case_Remarks").Value = ParentRemarks
        Else
          Me.TrySetDefaultValue("Activity_Remarks;Discussion_Text", Me.Properties("Case_Remarks"))
        End If
      End If

    End Sub

    ''' <summary>
    ''' The base handler runs before this class reacts, and only the status property is acted on
    ''' here.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
      MyBase.OnPropertyChanged(sender, OldValue)

      Select Case sender.Name
        Case "Case_Status_Dimension_ID"
          ' Moving to the closed status stamps the current time. Any other status clears
          ' Case_CloseDate, for example reopening from closed to in process. Choosing closed again
          ' stamps a fresh time. These writes target Case_CloseDate, which this Select does not
          ' match, so any notification they raise passes through without further action.
          If sender.ValueAsInt64 = Nortavex.Business.Constants.CustomerServices.Dimensions.ChangeRequestStatusClosed.Id Then
            Me.Properties("Case_CloseDate").Value = Date.Now
          Else
            Me.Properties("Case_CloseDate").Value = Nothing
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Shadows hides the base class's shared method of the same name, so this version is reached
    ''' through this type. It acts only when the menu has no RestoreFromRecycleBin item and does
    ''' have a propertychange entry; otherwise the menu is left unchanged.
    ''' </summary>
    Public Shared Shadows Sub OnAddActionsMenu(ByVal sharedactions As OblaTec.BW2Browser.BusinessObjects.SharedActions, ItemID As Int64, boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
      If (sharedactions.MenuItem.FindMenuItem("RestoreFromRecycleBin") Is Nothing) AndAlso (sharedactions.MenuItem.KeyExists("propertychange")) Then
        ' The custom-data flag is set to False before anything is added. The propertychange
        ' children are then cleared, so only the lists built below appear in the submenu.
        sharedactions.MenuItem.CustomData("CYRIVO@AddPropertyChangeActions") = False

        Dim propertyChangeItem = sharedactions.MenuItem.Item("propertychange")
        propertyChangeItem.Clear()
        ' A selection of more than one object gets eight properties: account and contact, project
        ' and task, product and variant, priority and flag. Status, type, release and personnel
        ' fields are left out of bulk changes. Parameterless entries sit between these groups.
        If sharedactions.GetSelectedBusinessObjectInfos().Length > 1 Then
          Dim multiSelectionInfos As OblaTec.BW2Browser.Tools.PropertyChangeActionInfo() = {
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Account_ID"),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_AccountContact_ID", True),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Project_ID"),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_ProjectTask_ID"),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Product_ID"),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_ProductVariant_ID"),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Priority_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Flag_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache)
      }
          sharedactions.AddPropertyChangeActions(propertyChangeItem, ItemID, boi, multiSelectionInfos)
        Else
          Dim singleSelectionInfos As OblaTec.BW2Browser.Tools.PropertyChangeActionInfo()
          ' A single selection by an administrator gets fourteen properties. These add
          ' Case_Personnel_ID and Case_AssignedTo_Personnel_ID to the twelve that every other
          ' single selection receives. Dimension properties use ExpansionMode.LoadFromCache, while
          ' the ID references use the default mode.
          If boi.Portal.User.IsAdmin Then
            singleSelectionInfos = {
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Account_ID"),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_AccountContact_ID", True),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Project_ID"),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_ProjectTask_ID"),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Product_ID"),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_ProductVariant_ID"),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
            New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Personnel_ID"),
            New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_AssignedTo_Personnel_ID"),
            New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
            New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Type_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
            New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Reported_Release_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
            New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Fixed_Release_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Status_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Priority_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Flag_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache)
      }
          Else
            singleSelectionInfos = {
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Account_ID"),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_AccountContact_ID", True),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Project_ID"),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_ProjectTask_ID"),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Product_ID"),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_ProductVariant_ID"),
              New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
            New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Type_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
            New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Reported_Release_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
            New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Fixed_Release_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Status_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Priority_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
          New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Case_Flag_Dimension_ID", , OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache)
      }
          End If

          sharedactions.AddPropertyChangeActions(propertyChangeItem, ItemID, boi, singleSelectionInfos)
        End If
      End If
    End Sub

    ''' <summary>
    ''' This returns the GUID of the same closed-status dimension whose Id OnPropertyChanged
    ''' compares against to stamp the close date.
    ''' </summary>
    Public Overrides Function GetStatusCompletedGUID() As String
      Return Constants.CustomerServices.Dimensions.ChangeRequestStatusClosed.Guid
    End Function

    Public Overrides Function GetStatusInProgressGUID() As String
      Return Constants.CustomerServices.Dimensions.ChangeRequestStatusInProcess.Guid
    End Function

  End Class
End Namespace
