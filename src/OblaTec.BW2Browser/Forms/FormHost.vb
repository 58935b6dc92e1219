' Holds the state of a scrollable control that hosts toolbars, a status bar, an action history
' bar, splitters, picture boxes and arrays of control containers. The per-instance fields describe
' one host's layout, buttons and the business items it is bound to. The Shared fields keep one
' copy for every FormHost, so edit mode, the selected and focused controls and the byte clipboard
' are common to all hosts. Many controls are declared WithEvents, so handlers marked with Handles
' follow whatever object is currently assigned.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Comm
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Comm.Sockets
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Tools.Converters
Imports OblaTec.BW2Browser.Controls.Design
Imports OblaTec.BW2Global.Extensions
Imports OblaTec.BW2Browser.Skin
Imports Nortavex.Shared
Imports Newtonsoft.Json
Imports OblaTec.BW2Browser.Forms.Pattern
Imports OblaTec.BW2Global.Abstract
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Runtime.CompilerServices

Namespace Forms
    <System.ComponentModel.DesignerCategory("HostControls")>
    Partial Public Class FormHost
        Inherits Control
        Implements IScrollable

        Public Event ControlEvent As ControlEventEventHandler

        ''' <summary>
        ''' WithEvents means that assigning a new scrollbar unhooks the Handles methods from the old
        ''' one and hooks them to the new one; assigning Nothing only unhooks them.
        ''' </summary>
        Friend WithEvents m_ScrollV As BW2Browser.Controls.ScrollBar
        Friend WithEvents m_Toolbar As BW2Browser.Controls.ToolBar
        Friend WithEvents m_StartBar As BW2Browser.Controls.StartBar
        Friend WithEvents m_StatusBar As BW2Browser.Controls.ToolBar

        Friend WithEvents m_ActionHistoryBar As ActionHistoryBar
        ''' <summary>
        ''' This is a plain Boolean kept apart from the bar, and it is False until code sets it.
        ''' </summary>
        Friend m_ActionHistoryBarVisible As Boolean

        Friend WithEvents m_Outer As BW2PictureBox
        Friend WithEvents m_Inner As BW2PictureBox

        Private m_PictureBoxDraw As Drawing

        Friend m_Closing As Boolean

        ''' <summary>
        ''' This array stays Nothing until something assigns it, so code that reads it before then
        ''' has to check for Nothing.
        ''' </summary>
        Private m_Boxes() As BW2PictureBox

        Protected m_Containers() As ControlContainer

        Private WithEvents m_CenterSplitter As BW2PictureBox
        Private WithEvents m_HorizontalSplitter As BW2PictureBox
        Private WithEvents m_VerticalSplitter As BW2PictureBox
        Private m_Draw As Drawing
        Private m_HorizontalSplitterArea As SplitterArea
        Private m_HorizontalSplitterRestorePosX As Integer
        Private m_VerticalSplitterArea As SplitterArea
        Private m_VerticalSplitterRestorePosY As Integer
        Private m_SplitterPosX As Integer
        Private m_SplitterPosY As Integer

        Private m_WarningLevel As Integer

        Private WithEvents m_ChainContainers As Containers
        Private WithEvents m_BusinessItem As BusinessObjects.BusinessItem
        Private m_controlDataProvider As IControlDataProvider
        Protected m_Editmode As Boolean
        Private WithEvents m_MetaEditItem As BusinessObjects.BusinessItem
        ''' <summary>
        ''' The TraceSwitch is shared and registered as "BW2Formhost", so a switch with that name in
        ''' the application configuration sets the trace level for every host.
        ''' </summary>
        Private Shared ts As TraceSwitch = New TraceSwitch("BW2Formhost", "BW2Formhost")
        Private Shared m_HostInEditMode As Boolean = False
        ''' <summary>
        ''' This non-generic Hashtable is created once when the type initializes and is shared by
        ''' every instance, so entries added by one host stay visible to all the others.
        ''' </summary>
        Protected Shared m_HostsToEdit As Hashtable = New Hashtable
        Private Shared m_Pasting As Boolean
        Private Shared m_WasCopied As Boolean = False

        Protected WithEvents m_Pattern As PatternInfo

        Private WithEvents m_IDSourceControl As Control
        Private m_IDSourceGUID As String
        Private WithEvents m_ButtonOK As IButton
        Private WithEvents m_ButtonCancel As IButton
        Private WithEvents m_ButtonNone As IButton
        Private m_CaptionKey As String
        Friend m_StaticItemGUID As String
        Friend m_SetSize As Boolean
        Private m_LayoutVersion As Integer

        Private m_SurfaceColor As System.Drawing.Color
        Friend WithEvents m_MyMenu As Tools.MenuItem
        Friend WithEvents m_MyDevMenu As Tools.MenuItem
        ''' <summary>
        ''' The field is typed Object, so it can hold any kind of selection, and because it is
        ''' Shared only one selection exists across all hosts.
        ''' </summary>
        Friend Shared m_SelectedControl As Object
        Friend Shared m_MultiSelectContainer As ControlContainer
        Private Shared m_ControlToAdd As String
        Friend Shared WithEvents m_EditItem As EditLayoutBusinessItem

        Private Shared m_NoPropertyRefresh As Boolean
        ''' <summary>
        ''' The data and its Clipboardtype are Shared and kept apart from the system clipboard, so
        ''' content copied in one host can be pasted into another host in the same process.
        ''' </summary>
        Private Shared m_Clipboard() As Byte
        Private Shared m_ClipboardType As Clipboardtype
        Friend Shared m_FocusControl As Control
        Friend Shared m_MouseOverControl As Control
        Private m_ActiveControl As Control
        Private m_NextActiveControl As Control
        Private Shared m_ActiveContainer As ControlContainer

        Private m_Preview As FormHost
        Private Const PreviewPageWidth As Integer = 835

        Private m_MouseDownOnNavigatorSplitter As Boolean
        Private m_MouseDownOffsetX As Integer
        Private m_raisingEvent As Boolean

        ' Declared in FormHost.ConstructorsAndStatusBar.vb (with its instance); this repeat is left
        ' out of the build.
#If FORMHOST_FIELDS_REPEATED Then
        Private WithEvents m_AsyncPageControlCount As AsyncGetTableConsumer
#End If

    End Class
End Namespace
