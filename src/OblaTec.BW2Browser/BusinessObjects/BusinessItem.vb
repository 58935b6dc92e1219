' Holds a BusinessItem's state fields and events, a diagnostic ToString, caption resolution and a
' set of dialog helpers. Each Ask, AskForMany and ShowInformation overload resolves an interactive
' component through GetInteractive, which binds it to this item. The overload then packs its
' arguments into an info object and hands that to the component, which supplies the answer.
' Overloads without a type argument forward to their IInteractive form. The caption is the value
' stored by SetCurrentCaption when one is set; otherwise it is built from the business object's
' caption and the item text held in the portal cache.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects.Rules
Imports OblaTec.BW2Browser.Objects.Rules
Imports OblaTec.BW2Browser.Interfaces
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects.Extenders
Imports Nortavex
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.ObjectModel

Namespace BusinessObjects
    Partial Public Class BusinessItem
        Implements IDisposable
        Implements Forms.IntelliSensePropertyProvider
        Implements IProgressBarProvider
        Implements IControlDataProvider

        ''' <summary>
        ''' The id of no item, e.g. a grid's selected item id when no row is selected.
        ''' </summary>
        Public Const NULL_ID As Long = 0

        ''' <summary>
        ''' Shared, so one provider serves every BusinessItem instance; assigning it from any item
        ''' replaces it for all of them.
        ''' </summary>
        Public Shared DimensionDataProvider As IDimensionDataProvider

        Private m_Replacement As TagReplacer
        Private m_ActionMenuButtonCellIndex As Integer

        Friend m_ClassGUID As String

        ''' <summary>
        ''' Starts as True, so each new item counts as initializing until other code clears the
        ''' flag.
        ''' </summary>
        Friend m_Initializing As Boolean = True
        Friend WithEvents m_BusinessObjectInfo As BusinessObjectInfo
        Friend m_BusinessSolutionInfo As BusinessSolutionInfo
        Friend m_AssignedBusinessSolutionInfo As BusinessSolutionInfo
        ''' <summary>
        ''' Nullable, so the item can have no unique id at all, which differs from having an id of
        ''' any value.
        ''' </summary>
        Private m_UniqueId As ItemUniqueId?

        Friend m_ID As Long

        Friend m_GUID As String
        Friend m_NoDispose As Boolean
        Friend m_Locked As Boolean
        Friend m_Reserved As Boolean
        Friend m_InvalidDefinition As Boolean
        Friend m_ReadOnly As Boolean
        Friend m_RealReadOnly As Boolean
        Friend m_AutomationMode As Boolean
        Friend m_WrongClass As Boolean
        ''' <summary>
        ''' Created together with the item, so code that reads it never finds it Nothing.
        ''' </summary>
        Friend m_InvalidProperties As New Hashtable
        Friend m_CreatingWithoutSubrequests As Boolean
        Friend m_Parent As BusinessItem
        Friend WithEvents m_Properties As BusinessProperties

        Friend WithEvents m_Host As FormHost

        Friend m_StreamProps As New Hashtable

        Friend m_BackGroundEditItem As BusinessItem

        Friend m_Attachments() As AttachmentStruct
        ''' <summary>
        ''' Field initializers run before the constructor body, so the collection receives an item
        ''' whose constructor has not run yet.
        ''' </summary>
        Friend m_AttachmentsColl As New Attachments(Me)
        Private m_Actions As ObjectActions
        Private m_Triggers As Triggers
        Private m_Menus As Tools.Menus
        Private m_UserSettings As IUserSetting

        Friend m_CloseAfterHide As Boolean

        Private m_DialogResult As BW2DialogResult
        Private m_MyOnShow As Boolean
        Friend m_Hiding As Boolean
        Friend m_LayoutSaved As Boolean
        Private m_NotToSave As Boolean

        Private m_Deleted As Boolean

        Friend m_MetaParent As FormHost

        Private m_LastReadOnly As Boolean

        Private m_IsJustCreated As Boolean

        Private WithEvents m_App As Application
        Friend WithEvents m_Portal As Portal
        Private m_OnSaveDBScripts As New ArrayList
        Friend m_UserSettingsWritten As Boolean
        Friend m_SqlReplacements As IReadOnlyDictionary(Of String, String)

        Private m_Silent As Boolean
        Private m_InvalidProperyList As New ArrayList
        Private m_AutoFillAttachments As Boolean

        Private m_StatusBarVisibility As Boolean
        Private m_StatusProgressBar As ProgressMenuItem
        Private m_Closing As Boolean

        Public Event ControlEvent As ControlEventEventHandler
        Public Event PropertyChanged As PropertyChangedEventHandler
        Public Event Closed As ClosedEventHandler
        Public Event Closing As ClosingEventHandler
        Public Event LeaveEditmode As LeaveEditmodeEventHandler
        Public Event EnterEditmode As EnterEditmodeEventHandler
        Public Event AfterSave As AfterSaveEventHandler
        Public Event ReadOnlyChanged As ReadOnlyChangedEventHandler
        Protected m_OpenStyle As OpenStyle

        Private currentCaption As String

        Friend m_Extenders As List(Of BusinessItemExtender)
        ''' <summary>
        ''' Defers the container lookup until Value is first read. Lazy's default mode lets the
        ''' factory run at most once even under concurrent first access, and every later read
        ''' returns that same service.
        ''' </summary>
        Private ReadOnly serverEventServiceLazy As New Lazy(Of IServerEventService)(Function() ContainerFactory.GetItem(Of IServerEventService)(Nothing))
        Private m_ActionCallerInfo As ActionCallerInfo
        Private m_PostingServerEvent As Boolean
        Friend m_OpenInEditMode As Boolean
        Friend m_itemlockedby_ht As IDictionary(Of String, Object)
        Private m_regEntID As Long
        Private m_regUserEntID As Long
        Private m_pictureKey As String
        Private m_BrowseContext As BrowseContext
        ''' <summary>
        ''' Starts empty per item.
        ''' </summary>
        Private m_migc As New List(Of MenuItemController)

        Public Overrides Function ToString() As String
            ' Any exception in the body is skipped and the next statement runs, so ToString
            ' returns whatever text it has built so far. For example, if the cache lookup fails,
            ' details stays at "Item_ID=5".
            On Error Resume Next
            Dim baseText As String = MyBase.ToString()
            Dim details As String = ""
            ' An ID of 0 equals NULL_ID, so an item without an id shows no id part.
            If ID <> 0 Then
                details = "Item_ID=" & CStr(ID)
                If Me.Portal IsNot Nothing Then
                    ' The text is read only for items already in the cache.
                    If Me.Portal.Cache.IsCached(ID) Then
                        details = details & " '" & Me.Portal.Cache.GetItemTextMedium(ID) & "'"
                    End If
                End If
            End If
            If BusinessObject IsNot Nothing Then
                ' Both cases replace details entirely. A cached overview with ID 42 shows
                ' "(overview)" rather than its id, while a databound item with ID 0 shows "(new)".
                If ID = 0 AndAlso BusinessObject.Type = BusinessObjectInfo.ObjectType.Databound Then
                    details = "(new)"
                ElseIf BusinessObject.Type = BusinessObjectInfo.ObjectType.Overview Then
                    details = "(overview)"
                End If
                ' The caption is appended in every case where a business object exists, e.g.
                ' "Item_ID=42 'Smith' [Customer] (visible) (editmode)".
                details = details & " [" & BusinessObject.CurrentCaption & "]"
            End If
            If InvalidDefinition Then
                details &= " (invalid def)"
            End If
            If IsClosed Then
                details &= " (closed)"
            End If
            If Visible Then
                details &= " (visible)"
                ' Edit mode is reported only for visible items with a host.
                If Host IsNot Nothing AndAlso Host.Editmode Then
                    details &= " (editmode)"
                End If
            End If
            If Locked Then
                details &= " (locked)"
            End If
            If Reserved Then
                details &= " (reserved)"
            End If
            ' When no flag or id applies, the base type name is returned on its own, without a
            ' colon.
            If details <> "" Then
                Return baseText & ": " & details
            End If
            Return baseText
        End Function

        ''' <summary>
        ''' Passing Nothing brings back the computed caption in GetCurrentCaption. An empty string
        ''' is not Nothing, so it is returned as the caption.
        ''' </summary>
        Public Sub SetCurrentCaption(ByVal value As String)
            currentCaption = value
        End Sub

        Public Overridable Function GetCurrentCaption() As String
            Dim result As String
            If currentCaption IsNot Nothing Then
                result = currentCaption
            Else
                ' Portal and BusinessObject must both be set on this path, because neither is
                ' checked for Nothing here. The cached text is trimmed first, so text made only of
                ' whitespace counts as empty.
                Dim itemText As String = Trim(Me.Portal.Cache.GetItemTextMedium(Me))
                If itemText <> "" Then
                    ' The prefix test ignores case and uses the current culture, so formatted text
                    ' is turned into plain text before it goes into the caption.
                    If itemText.StartsWith("<bw2html", True, Nothing) Then
                        itemText = FormattedTextConverter.Html2Text(itemText)
                    End If
                    ' The separator is added only when there is text. A caption "Order" with text
                    ' "4711" gives "Order: 4711", and the same caption with empty text gives just
                    ' "Order".
                    itemText = ": " & itemText
                End If
                Dim caption As String = BusinessObject.CurrentCaption & itemText
                ' When both the business object caption and the item text are empty, the business
                ' object's code is the last fallback.
                If Not String.IsNullOrEmpty(caption) Then
                    result = caption
                Else
                    result = BusinessObject.Code
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Each call resolves TInteractive from the container and calls Init(Me) before returning
        ''' it, so the component is bound to this item before any request reaches it. Every dialog
        ''' helper below goes through this method on each call.
        ''' </summary>
        Public Function GetInteractive(Of TInteractive As IInteractive)() As TInteractive Implements IControlDataProvider.GetInteractive
            Dim result = Nortavex.ContainerFactory.GetItem(Of TInteractive)(Nothing)
            result.Init(Me)
            Return result
        End Function
        Public Sub ExecuteAsInteractive(Of TInteractive As IInteractive)(action As Action(Of TInteractive), Optional component As Object = Nothing)
            ' When no component is given, the item itself is passed to the helper as the
            ' component.
            IInteractiveHelper.ExecuteAsInteractive(Me.GetInteractive(Of TInteractive)(), action, If(component, Me))
        End Sub
        ''' <summary>The same on the interactive registered for IInteractive (callers that name no type).</summary>
        Public Sub ExecuteAsInteractive(action As Action(Of IInteractive), Optional component As Object = Nothing)
            ExecuteAsInteractive(Of IInteractive)(action, component)
        End Sub
        ''' <summary>Ask(Of IInteractive), for callers that name no interactive type.</summary>
        Public Function Ask(defaultResult As YesNoResult, message As String, Optional title As String = "Prime", Optional isExclamation As Boolean = False, Optional replaceTable As IDictionary = Nothing, Optional buttonCaptions As IEnumerable(Of String) = Nothing) As YesNoResult
            Return Ask(Of IInteractive)(defaultResult, message, title, isExclamation, replaceTable, buttonCaptions)
        End Function
        Public Function Ask(defaultResult As OkCancelResult, message As String, Optional title As String = "Prime", Optional isExclamation As Boolean = False, Optional replaceTable As IDictionary = Nothing, Optional buttonCaptions As IEnumerable(Of String) = Nothing) As OkCancelResult
            Return Ask(Of IInteractive)(defaultResult, message, title, isExclamation, replaceTable, buttonCaptions)
        End Function
        ''' <summary>
        ''' The default answer travels in the info object along with the message and options. The
        ''' value returned is whatever the interactive's Ask produces. The title defaults to "Prime"
        ''' in every overload.
        ''' </summary>
        Public Function Ask(Of TInteractive As IInteractive)(defaultResult As YesNoResult, message As String, Optional title As String = "Prime", Optional isExclamation As Boolean = False, Optional replaceTable As IDictionary = Nothing, Optional buttonCaptions As IEnumerable(Of String) = Nothing) As YesNoResult
            Dim interactive = Me.GetInteractive(Of TInteractive)()
            Dim info As New AskInformationInfo(Of YesNoResult)() With {
                .Default = defaultResult,
                .Message = message,
                .Title = title,
                .IsExclamation = isExclamation,
                .ReplaceTable = replaceTable,
                .ButtonCaptions = buttonCaptions
            }

            Return interactive.Ask(info)
        End Function
        ''' <summary>
        ''' Only a typed form exists for yes/no/cancel questions; a caller naming no interactive
        ''' type passes IInteractive explicitly.
        ''' </summary>
        Public Function Ask(Of TInteractive As IInteractive)(defaultResult As YesNoCancelResult, message As String, Optional title As String = "Prime", Optional isExclamation As Boolean = False, Optional replaceTable As IDictionary = Nothing, Optional buttonCaptions As IEnumerable(Of String) = Nothing) As YesNoCancelResult
            Dim interactive = Me.GetInteractive(Of TInteractive)()
            Dim info As New AskInformationInfo(Of YesNoCancelResult)() With {
                .Default = defaultResult,
                .Message = message,
                .Title = title,
                .IsExclamation = isExclamation,
                .ReplaceTable = replaceTable,
                .ButtonCaptions = buttonCaptions
            }

            Return interactive.Ask(info)
        End Function
        ''' <summary>
        ''' The untyped OkCancelResult overload above forwards here with IInteractive.
        ''' </summary>
        Public Function Ask(Of TInteractive As IInteractive)(defaultResult As OkCancelResult, message As String, Optional title As String = "Prime", Optional isExclamation As Boolean = False, Optional replaceTable As IDictionary = Nothing, Optional buttonCaptions As IEnumerable(Of String) = Nothing) As OkCancelResult
            Dim interactive = Me.GetInteractive(Of TInteractive)()
            Dim info As New AskInformationInfo(Of OkCancelResult)() With {
                .Default = defaultResult,
                .Message = message,
                .Title = title,
                .IsExclamation = isExclamation,
                .ReplaceTable = replaceTable,
                .ButtonCaptions = buttonCaptions
            }

            Return interactive.Ask(info)
        End Function
        ''' <summary>
        ''' The default is a whole AskForManyResult rather than a single answer, and the
        ''' interactive's AskForMany returns the same shape. No untyped overload exists, so callers
        ''' must name the interactive type.
        ''' </summary>
        Public Function AskForMany(Of TInteractive As IInteractive)(defaultResult As AskForManyResult(Of YesNoCancelResult), message As String, Optional title As String = "Prime", Optional isExclamation As Boolean = False, Optional replaceTable As IDictionary = Nothing, Optional buttonCaptions As IEnumerable(Of String) = Nothing) As AskForManyResult(Of YesNoCancelResult)
            Dim interactive = Me.GetInteractive(Of TInteractive)()
            Dim info As New AskForManyInformationInfo(Of YesNoCancelResult)() With {
                .Default = defaultResult,
                .Message = message,
                .Title = title,
                .IsExclamation = isExclamation,
                .ReplaceTable = replaceTable,
                .ButtonCaptions = buttonCaptions
            }

            Return interactive.AskForMany(info)
        End Function
        ''' <summary>
        ''' This works the same as the yes/no/cancel form, but for OK/cancel answers.
        ''' </summary>
        Public Function AskForMany(Of TInteractive As IInteractive)(defaultResult As AskForManyResult(Of OkCancelResult), message As String, Optional title As String = "Prime", Optional isExclamation As Boolean = False, Optional replaceTable As IDictionary = Nothing, Optional buttonCaptions As IEnumerable(Of String) = Nothing) As AskForManyResult(Of OkCancelResult)
            Dim interactive = Me.GetInteractive(Of TInteractive)()
            Dim info As New AskForManyInformationInfo(Of OkCancelResult)() With {
                .Default = defaultResult,
                .Message = message,
                .Title = title,
                .IsExclamation = isExclamation,
                .ReplaceTable = replaceTable,
                .ButtonCaptions = buttonCaptions
            }

            Return interactive.AskForMany(info)
        End Function
        ''' <summary>
        ''' Carries no default and returns nothing, so only the message, title, exclamation flag and
        ''' replace table reach the interactive.
        ''' </summary>
        Public Sub ShowInformation(Of TInteractive As IInteractive)(message As String, Optional title As String = "Prime", Optional isExclamation As Boolean = False, Optional replaceTable As System.Collections.IDictionary = Nothing)
            Dim interactive = Me.GetInteractive(Of TInteractive)()
            Dim info As New ShowInformationInfo() With {
                .Message = message,
                .Title = title,
                .IsExclamation = isExclamation,
                .ReplaceTable = replaceTable
            }

            interactive.ShowInformation(info)
        End Sub

        ''' <summary>
        ''' ShowInformation through the item's IInteractive component.
        ''' </summary>
        Public Sub ShowInformation(message As String, Optional title As String = "Prime", Optional isExclamation As Boolean = False, Optional replaceTable As System.Collections.IDictionary = Nothing)
            ' The optional arguments are passed through unchanged, so the default title "Prime"
            ' reaches the typed overload.
            ShowInformation(Of IInteractive)(message, title, isExclamation, replaceTable)
        End Sub

    End Class
End Namespace
