' Declares the contracts and enumerations that let the browser's parts reach application services
' without depending on their implementations. They cover the application context and main form,
' control data providers, background processes, text lookup, user settings, the ribbon, sessions
' and Windows Hello sign-in. Implementations are linked through these types:
' IControlDataProviderFactory hands out IControlDataProvider and IControlTableDataProvider, an
' IControlDataProvider exposes its IUserSetting, and IUserSettingsCacheManager returns
' IUserSetting instances chosen by UserSettingType. Flag enums here are combined with bitwise Or,
' while the plain enums carry explicit numeric values. No behaviour runs here; each method's work
' lives in the implementing classes.
Imports System.ComponentModel

''' <summary>
''' Bit flags for keeping a background process open; values combine with Or, and None (0) sets no
''' bit at all.
''' </summary>
<Flags> _
Public Enum BackgroundProcessKeepOpenOptions
    None = 0
    KeepOpenAfterCancel = 1
    KeepOpenCompletedSuccess = 2
    KeepOpenCompletedFailed = 4
    ''' <summary>
    ''' KeepOpenCompleted is 6, the Or of KeepOpenCompletedSuccess (2) and KeepOpenCompletedFailed
    ''' (4), so it covers both outcomes; HasFlag(KeepOpenCompleted) is true only when both bits are
    ''' set, e.g. a value of 2 fails that test while 6 or 7 passes.
    ''' </summary>
    KeepOpenCompleted = 6
End Enum

''' <summary>
''' Each product has an explicit number, so inserting or reordering members leaves the existing
''' numbers unchanged.
''' </summary>
Public Enum DBProduct
    SQLServer = 0
    Cache = 1
    Oracle = 2
    MySQL = 3
End Enum

Public Interface IApplicationContext
    ReadOnly Property MainForm As Form
End Interface

Public Interface IApplicationContextInitializer
    Sub Init(ByVal application As Application)
    Sub SetMainForm(ByVal mainForm As Form)
    Sub RunProtocolHandlingServices()
End Interface

Public Interface IAsyncGetTableConsumer
    Inherits IDisposable

    ''' <summary>
    ''' Both callbacks receive the provider and a customObject alongside the result or failure,
    ''' which lets one consumer serve several requests.
    ''' </summary>
    Sub DataAvailable(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal customObject As Object, ByVal t As Tools.Table)
    ''' <summary>
    ''' retry is ByRef, so the consumer can set it to ask the provider to try again after ex; what
    ''' follows depends on the provider's implementation.
    ''' </summary>
    Sub DataRequestFailed(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal customObject As Object, ByVal ex As Exception, ByRef retry As Boolean)

    ''' <summary>
    ''' The Disposed event, declared with its own delegate type, lets holders of a consumer react
    ''' when it is disposed, on top of what IDisposable offers.
    ''' </summary>
    Delegate Sub DisposedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Event Disposed As DisposedEventHandler
End Interface

Public Interface IBackgroundProcess
    ''' <summary>
    ''' The running work observes cancellation through this token, while the setters below report
    ''' title, texts, status and progress back.
    ''' </summary>
    ReadOnly Property CancellationToken As System.Threading.CancellationToken
    Sub SetTitle(ByVal title As String)
    Sub SetProgressText(ByVal text As String)
    Sub SetProgressPercent(ByVal value As Double)
    Sub SetStatusInfo(ByVal info As String)
    Sub SetInfoLine1(ByVal info As String)
    Sub SetInfoLine2(ByVal info As String)
    Sub SetFailed()
    Sub OnProgressChanged(ByVal args As Nortavex.ProgressEventArgs)
End Interface

Public Interface IBusinessItemTextService
    ''' <summary>
    ''' The first overload falls back to ItemCacheFormat.Medium when no format is given; the others
    ''' take a format string and/or an explicit languageNumber.
    ''' </summary>
    Function GetText(ByVal id As Long, Optional ByVal itemCacheFormat As ItemCacheFormat = ItemCacheFormat.Medium) As String
    Function GetText(ByVal id As Long, ByVal itemCacheFormat As ItemCacheFormat, ByVal languageNumber As Integer) As String
    Function GetText(ByVal id As Long, ByVal format As String) As String
    Function GetText(ByVal id As Long, ByVal format As String, ByVal languageNumber As Integer) As String
    ''' <summary>
    ''' Looks up many ids in one call and returns the texts in a dictionary keyed by id.
    ''' </summary>
    Function GetItemsText(ByVal ids As IEnumerable(Of Long), ByVal itemCacheFormat As ItemCacheFormat) As IDictionary(Of Long, String)
End Interface

Public Interface IBusinessItemsImporter
    Sub Import(ByVal script As Database.DBScript, ByVal reader As System.IO.BinaryReader, ByVal progressBarProvider As IProgressBarProvider, ByVal count As Integer, ByVal isNewSolution As Boolean)
End Interface

Public Interface IControlDataProvider
    ReadOnly Property ID As Long
    ReadOnly Property UniqueId As Nortavex.ObjectModel.ItemUniqueId
    ReadOnly Property Host As Forms.FormHost
    ReadOnly Property UserSettings As IUserSetting
    ReadOnly Property Menus As Tools.Menus
    ReadOnly Property IsClosed As Boolean
    ReadOnly Property IsNew As Boolean
    ReadOnly Property CurrentStyle As Forms.Style
    ReadOnly Property Portal As Portal
    Property ActionCallerInfo As BusinessObjects.ActionCallerInfo
    ''' <summary>
    ''' The name is bracketed because ReadOnly is a Visual Basic keyword.
    ''' </summary>
    ReadOnly Property [ReadOnly] As Boolean
    ReadOnly Property PictureKey As String
    ReadOnly Property Enabled As Boolean
    Sub ShowForm(ByVal restHidden As Boolean)
    Sub Hide()
    Sub OnHide()
    Sub InvokeAction(ByVal key As String)
    ''' <summary>
    ''' The optional flags default to False and FirstPlaceReplacements to Nothing, so a bare call
    ''' passes only the string to replace.
    ''' </summary>
    Function ReplaceSQL(ByVal s1 As String, Optional ByVal SQLConform As Boolean = False, Optional ByVal FirstPlaceReplacements As IDictionary = Nothing, Optional ByVal UnresolvedAsException As Boolean = False) As String
    Function GetSQLValues(ByVal ParamArray Statements As String()) As Object()
    Function ProvidesItemData(ByVal id As Long) As Boolean
    Sub UpdateStatusBar(ByVal host As Forms.FormHost)
    Sub WriteUserSettings()
    Function Close() As Boolean
    Function IconExists(ByVal name As String) As Boolean
    Function GetObjectActions() As IReadOnlyList(Of Infos.ActionInfo)
    Sub OnMenuItemClickInternal(ByVal sender As Tools.MenuItem, ByVal Button As MouseButtons)
    Function OnInvokeActionSetPropertyValue(ByVal propName As String, ByVal value As Object) As Boolean
    ''' <summary>
    ''' Try pattern: the Boolean result says whether a value was found, and the value itself comes
    ''' back through the ByRef parameter.
    ''' </summary>
    Function TryGetValueForSetPropertyValueAction(ByVal propName As String, ByRef value As Object, ByVal existRestriction As Boolean) As Boolean
    Function Save() As Task
    ''' <summary>
    ''' The generic constraint limits TInteractive to IInteractive implementations.
    ''' </summary>
    Function GetInteractive(Of TInteractive As IInteractive)() As TInteractive
    Function CreateDropDownForm(ByVal controlName As String, ByVal dropDown As Tools.DropDown) As Tools.DropDownForm
    Function GetValueForManageRelationAction(ByVal relationObjectGuid As String, ByVal ownerKeys As IEnumerable(Of Nortavex.ObjectModel.ItemUniqueId)) As Long()
    Function OnAddRelationAction(ByVal relationObjectGuid As String, ByVal values As Long()) As Task
    Function OnRemoveRelationAction(ByVal relationObjectGuid As String, ByVal values As Long()) As Task
End Interface

Public Interface IControlDataProviderFactory
    Function GetControlTableDataProvider(ByVal businessObjectGuid As String, ByVal controlName As String) As IControlTableDataProvider
    Function GetControlDataProvider(ByVal businessObjectGuid As String, ByVal id As Long) As IControlDataProvider
End Interface

Public Interface IControlTableDataProvider
    Function GetTable(ByVal filters As IReadOnlyList(Of BusinessObjects.SimpleSQLFilter), ByVal topCount As Integer, ByVal searchText As String) As Tools.Table
    Function GetObjectActions(ByVal itemRowValues As Dictionary(Of String, Object), ByVal objectActionsRequestContext As BusinessObjects.ObjectActions.ObjectActionsRequestContext) As IReadOnlyList(Of Infos.ActionInfo)
End Interface

Public Interface IController
    Function GetFormHost() As IFormHost
End Interface

Public Interface ICreateItemActionService
    Function InvokeAction(ByVal calledItem As BusinessObjects.BusinessItem, ByVal creatingObjectGuid As String, ByVal defaultValuesTable As Tools.Table, ByVal actionTextKey As String, Optional ByVal dbs As Database.DBScript = Nothing) As BusinessObjects.BusinessItem
End Interface

Public Interface IDatabaseImpl
    Function GetSchemaColumnSQL(ByVal tablename As String, ByVal columnname As String) As String
    Function SelectLastIdentity(ByVal tablename As String, ByVal fieldname As String, Optional ByVal additionalFields As String = "") As String
    Function SelectIdentCurrent(ByVal tablename As String) As String
End Interface

Public Interface IExcelExporter
    Sub Export()
    Property ExportOnlySelectedRows As Boolean
End Interface

Public Interface IFormHost
    Function GetHostForm() As Form
    Function GetHostFormWithSettings() As Form
End Interface

Public Interface IFullTextSearch
    Function GetDefinitionIdsForUpdate() As IEnumerable(Of String)
    Sub IndexDefinition(ByVal id As String)
    Function GetFulltextSearchSQL(ByVal Query As String, ByVal BOID As Long, ByVal IdColumn As String) As String
    Function UseLocalFilter(ByVal filterKey As String) As Boolean
    Function SuppressTop(ByVal filterKey As String, Optional ByVal IsPrefix As Boolean = False) As Boolean
End Interface

Public Interface IManageRelationService
    Sub ItemRelationActionInvoke(ByVal actionMenuItem As BusinessObjects.SharedActions.ActionMenuItem)
End Interface

Public Interface IMessageBox
    Sub Init(ByVal businessItem As BusinessObjects.BusinessItem, ByVal message As String, ByVal title As String, ByVal style As Forms.MessageBoxStyle, ByVal buttonStyle As Forms.MessageBoxButtonStyle, Optional ByVal buttonCaptions As String() = Nothing)
    Sub InitInfoBox()
    ReadOnly Property Instance As Form
    ReadOnly Property Result As Forms.MessageBoxButton
End Interface

Public Interface IProgressBarProvider
    ''' <summary>
    ''' Progress is described by visibility, a caption and a percentage held as Double.
    ''' </summary>
    Property ProgressBarVisible As Boolean
    Property ProgressBarText As String
    Property ProgressBarPercent As Double
End Interface

Public Interface IRegenerateMutationService
    Sub RegenerateMutations(ByVal progressChange As Action(Of Nortavex.ProgressEventArgs), ByVal cancellationToken As System.Threading.CancellationToken)
    Function ScanningDatabase() As MutatationScanningData
End Interface

Public Interface IReportActionService
    Sub AddReportAction(ByVal sharedActions As BusinessObjects.SharedActions)
    Sub InvokeReportAction(ByVal itemId As Long, ByVal boi As Infos.BusinessObjectInfo, ByVal actionMenuItem As BusinessObjects.SharedActions.ActionMenuItem)
    Function GetReportActionsData(ByVal boids As Long()) As IReadOnlyList(Of Infos.ChildActionInfo)
End Interface

Public Interface IRibbon
    Event OnRefresh As Action(Of IRibbon)
    ''' <summary>
    ''' Pages, groups and items come back as IComponent handles, which callers pass back to
    ''' RemovePage, RemovePageGroup, RemoveItem or SetBarCheckItemValue.
    ''' </summary>
    Function AddPage(ByVal text As String) As IComponent
    Sub RemovePage(ByVal page As IComponent)
    ''' <summary>
    ''' The optional Boolean? arguments default to Nothing, so an omitted option can be told apart
    ''' from an explicit False.
    ''' </summary>
    Function AddPageGroup(ByVal page As IComponent, ByVal text As String, Optional ByVal showCaptionButton As Boolean? = Nothing, Optional ByVal allowMinimize As Boolean? = Nothing) As IComponent
    Sub RemovePageGroup(ByVal group As IComponent)
    Function AddBarButtonItem() As IComponent
    Function AddBarEditItem() As IComponent
    ''' <summary>
    ''' The Action(Of Boolean) is the callback invoked with the item's Boolean check state; the
    ''' glyphs are optional images.
    ''' </summary>
    Function AddBarCheckItem(ByVal group As IComponent, ByVal caption As String, ByVal action As Action(Of Boolean), Optional ByVal glyph As Image = Nothing, Optional ByVal largeGlyph As Image = Nothing) As IComponent
    Sub SetBarCheckItemValue(ByVal item As IComponent, ByVal value As Boolean)
    Sub RemoveItem(ByVal item As IComponent)
    Function GetInnerControl() As Control
End Interface

Public Interface IRoleSecuritySettingsImporter
    Sub Execute(ByVal script As Database.DBScript, ByVal source As Tools.Table, ByVal bOId As Long, ByVal solutionGuid As String, ByVal sessionId As Long)
End Interface

Public Interface IServerEventService
    Sub PostEvent(ByVal context As ServerEventContext, ByVal info As ServerEventInfo)
End Interface

Public Interface ISessionService
    Sub CloseActiveSessions()
    Sub CloseSessionById(ByVal sessionGuid As String, ByVal sessionId As Long)
    Function IsSessionAlive(ByVal sessionGuid As String) As Boolean
End Interface

Public Interface ISetPropertyValueService
    Sub ChangePropertyAsBackgroundProcess(ByVal uniqueIds As IReadOnlyList(Of Nortavex.ObjectModel.ItemUniqueId), ByVal actionMenuItem As BusinessObjects.SharedActions.ActionMenuItem)
End Interface

Public Interface ITelephoneHandler
    Sub CreateOutgoingCall(ByVal number As String)
    Sub CreateOutgoingCall(ByVal number As String, ByVal item As BusinessObjects.BusinessItem)
    Function CanCall() As Boolean
End Interface

Public Interface IUserSetting
    Sub SetBrowseBusinessObjectGuid(ByVal BOGUID As String)
    Sub SetBusinessObjectGuid(ByVal BOGUID As String)
    Sub Read()
    Sub Write()
    Sub SuppressWrite()
    Sub Reset()
    Sub RemoveSettings()
    Sub RemoveValue(ByVal key As String)
    Sub RemoveAllValuesByPrefix(ByVal key As String)
    Sub CopyTo(ByVal settings As IUserSetting)
    Function KeyExists(ByVal Key As String) As Boolean
    Event OnReset()
    ''' <summary>
    ''' There is one SetValue overload per stored type, and the Get* functions read the values back
    ''' by key; GetIntegerOrDefault takes a DefaultValue for the fallback case.
    ''' </summary>
    Sub SetValue(ByVal key As String, ByVal Value As Byte())
    Sub SetValue(ByVal Key As String, ByVal Value As Char)
    Sub SetValue(ByVal key As String, ByVal Value As String)
    Sub SetValue(ByVal key As String, ByVal Value As Byte)
    Sub SetValue(ByVal key As String, ByVal Value As Short)
    Sub SetValue(ByVal key As String, ByVal Value As Integer)
    Sub SetValue(ByVal key As String, ByVal Value As Long)
    Sub SetValue(ByVal Key As String, ByVal Value As Single)
    Sub SetValue(ByVal key As String, ByVal Value As Double)
    Sub SetValue(ByVal key As String, ByVal Value As Date)
    Sub SetValue(ByVal key As String, ByVal Value As Boolean)
    Sub SetValue(ByVal Key As String, ByVal Value As Tools.Table)
    Function GetBytes(ByVal Key As String) As Byte()
    Function GetInteger(ByVal Key As String) As Integer
    Function GetString(ByVal Key As String) As String
    Function GetBoolean(ByVal Key As String) As Boolean
    Function GetLong(ByVal Key As String) As Long
    Function GetSingle(ByVal Key As String) As Single
    Function GetDouble(ByVal Key As String) As Double
    Function GetDate(ByVal Key As String) As Date
    Function GetTable(ByVal Key As String) As Tools.Table
    Function GetIntegerOrDefault(ByVal Key As String, ByVal DefaultValue As Integer) As Integer
End Interface

Public Interface IUserSettingsCacheManager
    Inherits IDisposable

    ''' <summary>
    ''' Returns the IUserSetting that belongs to the requested type: local, database or default
    ''' settings.
    ''' </summary>
    Function GetSetting(ByVal type As UserSettingType) As IUserSetting
    Sub ResetToDefaultSettings()
    Sub Flush()
End Interface

Public Interface IWindowsHelloAuthService
    Function RegisterWindowsHelloAsync() As Task
    Sub UnRegisterWindowsHello(ByVal userId As Long)
    Function GetWindowsHelloCredential(ByVal userName As String) As Task(Of WindowsHelloCredential)
    ''' <summary>
    ''' The nullable tuple lets an implementation return Nothing instead of a pair of creation and
    ''' last-used dates.
    ''' </summary>
    Function GetCreationAndLastUsedDates(ByVal userId As Long) As (Date, Date)?
End Interface

''' <summary>
''' Explicit values run from 0 to 4; Short and Long are bracketed because they are Visual Basic type
''' keywords.
''' </summary>
Public Enum ItemCacheFormat
    [Short] = 0
    Medium = 1
    [Long] = 2
    PictureKey = 3
    DropDown = 4
End Enum

''' <summary>
''' Values are powers of two so that columns combine, e.g. TABLE_NAME Or COLUMN_NAME = 3 and all
''' four together = 15.
''' </summary>
<Flags> _
Public Enum SchemaColumns
    TABLE_NAME = 1
    COLUMN_NAME = 2
    ORDINAL_POSITION = 4
    DATA_TYPE = 8
End Enum

''' <summary>
''' Each member carries an explicit value from 0 to 11, so reordering members leaves those values
''' unchanged.
''' </summary>
Public Enum UserDBQuotaTypes
    ActivitiesWithAttachments = 0
    Documents = 1
    FTIndex = 2
    Misc = 3
    Total = 4
    CrmDocuments = 5
    Emails = 6
    ArchivedDocuments = 7
    Attachments = 8
    Activities = 9
    EmailAttachments = 10
    ActivityAttachments = 11
End Enum

''' <summary>
''' The enum is backed by Byte, so every value fits in a single byte.
''' </summary>
Public Enum UserSettingType As Byte
    LocalUserSettings = 0
    DatabaseUserSettings = 1
    DefaultUserSettings = 2
End Enum
