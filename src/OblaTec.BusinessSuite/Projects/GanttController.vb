Imports System.ComponentModel
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser

Namespace Projects
''' <summary>
''' Base class for a controller that performs the actions of its gantt chart
''' </summary>
Public MustInherit Class GanttController
    Implements IDisposable

    ''' <summary>
    ''' the owner businessitem
    ''' </summary>
    Protected m_biOwner As BusinessItem

    Protected m_TaskBoid As Int64
    Protected m_SubprojectBoid As Int64


    ''' <summary>
    ''' the name of the gantt chart that this controller serves
    ''' </summary>
    ''' <returns>name of control on BI</returns>
    Public MustOverride ReadOnly Property GanttControlName As String

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="biOwner">owner businessitem</param>
    Public Sub New(ByVal biOwner As BusinessItem)
        m_biOwner = biOwner
        m_TaskBoid = biOwner.Portal.GetItemIDbyGUID("35b92f66-a54c-4fc5-adc1-47789c0ad549")
        m_SubprojectBoid = biOwner.Portal.GetItemIDbyGUID("35d57a62-5a05-4d02-8e3d-84d21c016c66")
        ' TargetControl calls the overridden GanttControlName here, before the derived constructor
        ' has run, so an override must return its name without relying on derived fields. The
        ' owner must be open and hosted at this point, or TargetControl is Nothing.
        Me.TargetControl.DisplayMode = Nortavex.Controls.Gantt.DisplayMode.ProjectsAndSubprojects
    End Sub

    ''' <summary>
    ''' Gets the gantt chart control from the owner businessitem
    ''' </summary>
    Protected ReadOnly Property TargetControl As Nortavex.Controls.Gantt.GanttControl
        Get
            Dim gantt As Nortavex.Controls.Gantt.GanttControl = Nothing
            ' A closed or host-less owner yields Nothing, so every caller must check the result
            ' before use.
            If m_biOwner.IsClosed = False AndAlso m_biOwner.Host IsNot Nothing Then
                gantt = m_biOwner.Host.Control(Me.GanttControlName)
            End If
            Return gantt
        End Get
    End Property

    ''' <summary>
    ''' Reload the gantt contents and refresh the screen
    ''' </summary>
    Public Overridable Sub RefreshData()
        Dim gantt As Nortavex.Controls.Gantt.GanttControl = Me.TargetControl
        If gantt IsNot Nothing Then
            gantt.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Handler for events fired from the gantt chart control
    ''' </summary>
    ''' <param name="e">Informatie bij de event </param>
    Public Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, _
                              ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)

        ' Only the refresh request is marked handled here. The other handlers set Handled and
        ' Cancel themselves, and open and remove set Handled only when they succeed.
        If TypeOf (e) Is Nortavex.Controls.Gantt.GanttControl.RefreshingData Then
            LoadData(CType(e, Nortavex.Controls.Gantt.GanttControl.RefreshingData))
            e.Handled = True
        ElseIf TypeOf (e) Is Nortavex.Controls.Gantt.GanttControl.UpdateItem Then
            ProcessUpdateGanttItem(sender, CType(e, Nortavex.Controls.Gantt.GanttControl.UpdateItem))
        ElseIf TypeOf (e) Is Nortavex.Controls.Gantt.GanttControl.OpenItem Then
            ProcessOpenGanttItem(sender, CType(e, Nortavex.Controls.Gantt.GanttControl.OpenItem))
        ElseIf TypeOf (e) Is Nortavex.Controls.Gantt.GanttControl.RemoveItem Then
            ProcessRemoveGanttItem(sender, CType(e, Nortavex.Controls.Gantt.GanttControl.RemoveItem))
        ElseIf TypeOf (e) Is Nortavex.Controls.Gantt.GanttControl.OnFilterKeys Then
            GetFilterKeys(CType(e, Nortavex.Controls.Gantt.GanttControl.OnFilterKeys))
        ElseIf TypeOf (e) Is Nortavex.Controls.Gantt.GanttControl.OnFilterMatching Then
            FilterMatching(CType(e, Nortavex.Controls.Gantt.GanttControl.OnFilterMatching))
        ElseIf TypeOf (e) Is Nortavex.Controls.Gantt.GanttControl.OnFilterIDColumn Then
            GetFilterIDColumn(CType(e, Nortavex.Controls.Gantt.GanttControl.OnFilterIDColumn))
        End If
    End Sub
    ''' <summary>
    ''' Inladen van de data
    ''' </summary>
    Public Overridable Sub LoadData(ByVal refreshingData As Nortavex.Controls.Gantt.GanttControl.RefreshingData)
    End Sub
    ''' <summary>
    ''' Method for filtering the gantt chart
    ''' </summary>
    Public Overridable Sub GetFilterKeys(ByVal args As Nortavex.Controls.Gantt.GanttControl.OnFilterKeys)
    End Sub
    ''' <summary>
    ''' Method for filtering the gantt chart
    ''' </summary>
    Public Overridable Sub FilterMatching(ByVal args As Nortavex.Controls.Gantt.GanttControl.OnFilterMatching)
        ' An empty key never matches. Otherwise IsFilterMatching is left as the control set it,
        ' and the event is always marked handled.
        If (String.IsNullOrEmpty(args.Key)) Then
            args.IsFilterMatching = False
        End If
        args.Handled = True
    End Sub

    ''' <summary>
    ''' Method for filtering the gantt chart
    ''' </summary>
    Public Overridable Sub GetFilterIDColumn(ByVal args As Nortavex.Controls.Gantt.GanttControl.OnFilterIDColumn)
    End Sub

    ''' <summary>
    ''' Handles new start date/dates of a gantt item. within the database a change in start or dateend of an item.
    ''' </summary>
    ''' <param name="control">the gantt control</param>
    ''' <param name="updateItem">the update request</param>
    Protected Overridable Sub ProcessUpdateGanttItem(ByVal control As OblaTec.BW2Browser.Forms.Control, _
                                                     ByVal updateItem As Nortavex.Controls.Gantt.GanttControl.UpdateItem)
        ' Marked handled before the save so the control does not act on its own even when the save
        ' fails; Cancel then tells it whether the new dates were stored.
        updateItem.Handled = True

        Dim biObject As BusinessItem = control.Container.BusinessItem.OpenItem(updateItem.Id, BusinessItem.OpenStyle.Normal, Nothing)

        Try
            ' Writes ProjectTask_ properties, so only items opened as project tasks can be saved
            ' this way.
            biObject.Properties("ProjectTask_StartDate").Value = updateItem.NewStartDate
            biObject.Properties("ProjectTask_EndDate").Value = updateItem.NewEndDate

            biObject.SaveAndClose()
            updateItem.Cancel = False

        Catch ex As BW2SecurityException
            updateItem.Cancel = True
            ShowSecurityException(ex)
        Catch ex As Exception
            updateItem.Cancel = True
            ShowException(ex, "BW2CouldNotSaveItem")
        Finally
            ' SaveAndClose already closes on success; this closes the item only when saving failed
            ' part way.
            If biObject IsNot Nothing AndAlso Not biObject.IsClosed Then
                biObject.Close()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Handles the open action of an gantt item
    ''' </summary>
    Protected Overridable Sub ProcessOpenGanttItem(ByVal control As OblaTec.BW2Browser.Forms.Control, _
                                           ByVal openItem As Nortavex.Controls.Gantt.GanttControl.OpenItem)
        Dim biObject = control.Container.BusinessItem.OpenItem(openItem.Id, BusinessItem.OpenStyle.Normal, Nothing)

        Try
            biObject.Show()

            openItem.Handled = True
            openItem.Cancel = False

        Catch ex As BW2SecurityException
            openItem.Cancel = True
            ShowSecurityException(ex)
            If biObject IsNot Nothing AndAlso Not biObject.IsClosed Then biObject.Close()

        Catch ex As Exception
            openItem.Cancel = True
            ShowException(ex, "CalendarCouldNotOpenItem")
            If biObject IsNot Nothing AndAlso Not biObject.IsClosed Then biObject.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Handles the remove action of an activity
    ''' </summary>
    Protected Overridable Sub ProcessRemoveGanttItem(ByVal control As OblaTec.BW2Browser.Forms.Control, _
                                           ByVal removeItem As Nortavex.Controls.Gantt.GanttControl.RemoveItem)
        Dim biObject = control.Container.BusinessItem.OpenItem(removeItem.Id, BusinessItem.OpenStyle.Normal, Nothing)

        Try
            biObject.Delete()

            removeItem.Handled = True
            removeItem.Cancel = False

        Catch ex As BW2SecurityException
            removeItem.Cancel = True
            ShowSecurityException(ex)
            If biObject IsNot Nothing AndAlso Not biObject.IsClosed Then biObject.Close()

        Catch ex As Exception
            removeItem.Cancel = True
            ShowException(ex, "CalendarCouldNotDeleteItem")
            If biObject IsNot Nothing AndAlso Not biObject.IsClosed Then biObject.Close()
        End Try

    End Sub

    Protected Sub ShowSecurityException(ByVal ex As BW2SecurityException)
        m_biOwner.MsgBox(ex.Message, "SecurityException", OblaTec.BW2Browser.Forms.MessageBoxStyle.Critical, OblaTec.BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
    End Sub
    ''' <summary>
    ''' Toont een exception
    ''' </summary>
    Protected Sub ShowException(ByVal ex As Exception, ByVal promptKey As String)

        ' Solution developers see the raw exception text; everyone else gets only promptKey.
        If m_biOwner.Host.Container.App.Portal.User.IsSolutionDeveloper Then
            m_biOwner.MsgBox(ex.Message, "Prime", OblaTec.BW2Browser.Forms.MessageBoxStyle.Critical, OblaTec.BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
        Else
            m_biOwner.MsgBox(promptKey, "Prime", OblaTec.BW2Browser.Forms.MessageBoxStyle.Critical, OblaTec.BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
        End If
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

    End Sub
    ''' <summary>
    ''' No finalizer is declared here; SuppressFinalize keeps the standard pattern intact for
    ''' subclasses that add one.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

End Namespace
