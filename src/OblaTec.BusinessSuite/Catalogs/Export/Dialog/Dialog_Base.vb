' Holds the settings of the catalog export dialogs as business properties and carries them from
' one session to the next through portal registry entries. Init fills the language flags, range,
' paths and from-directory flag from those entries, or from defaults built on a base path.
' OnDispose writes them back, and ShowDialog re-shows the form until the required paths are valid
' or the user leaves. The range lives in a field and is mirrored into a GUID property for the
' form, while control visibility is recorded and applied in OnLayout. Print, web and CD variants
' add their own flags, and a separate journal dialog saves a note item from its fields.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports System.IO
Imports OblaTec.BW2Global

Namespace Catalogs.Export.Dialog
    ''' <summary>
    ''' Base for the export dialogs. Callers are expected to run Init after creation so that
    ''' properties and the range hold values before ShowDialog.
    ''' </summary>
    Public MustInherit Class DialogBase
        Inherits BW2Browser.BusinessObjects.BusinessItem

        Public Enum Language
            All
            English
            German
            French
            Spanish
            Italian
        End Enum

        ''' <summary>
        ''' All is -1, so FromCurrent is 0 and OnlyCurrent is 1. An unassigned Range variable
        ''' therefore equals FromCurrent, not All.
        ''' </summary>
        Public Enum Range
            All = -1
            FromCurrent
            OnlyCurrent
        End Enum

        ''' <summary>
        ''' Authoritative range. It starts at All, so the first ExportRange assignment of
        ''' FromCurrent or OnlyCurrent counts as a change and writes the GUID property.
        ''' </summary>
        Private m_Range As Range = Range.All
        ''' <summary>
        ''' Maps control names to the visibility requested through SetControlVisibility. It is
        ''' applied in OnLayout, because controls can only be reached while a host is present.
        ''' </summary>
        Private m_ControlsVisibility As Hashtable = New Hashtable

        ''' <summary>
        ''' Tells ShowDialog whether the files path must be set and created. Subclasses return False
        ''' when their chosen options write no files there.
        ''' </summary>
        Protected Overridable Function CheckFilesPath() As Boolean
            Return True
        End Function


        ''' <summary>
        ''' Registers the runtime properties that every export dialog binds to. The accessors below
        ''' read them by name, so they must exist before Init or any property is used.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' Selected range as a GUID string, which OnPropertyChanged and GetRange translate back
            ' into the Range enum.
            Me.Properties.Add("Runtime_ExportRangeGUID", BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties("Runtime_ExportRangeGUID").RequiresValue = True
            Me.Properties("Runtime_ExportRangeGUID").BrowseGUID = "a7568f71-d6cc-4b0e-b9e7-dfb213d482f0"

            ' Five language flags, numbered 01 to 05. ExportLanguages and Init address them by
            ' that two-digit suffix.
            Me.Properties.Add("Runtime_ExportLanguage01", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("Runtime_ExportLanguage02", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("Runtime_ExportLanguage03", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("Runtime_ExportLanguage04", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("Runtime_ExportLanguage05", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)

            Me.Properties.Add("Runtime_ExportPicturesPath", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("Runtime_ExportFilesPath", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("Runtime_ExportFromDirectory", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)

            Me.Properties.Add("Runtime_ExportExactDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("Runtime_ExportModifiedItems", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
        End Sub

        ''' <summary>
        ''' Loads the saved or default settings. A caller that passes Range.All keeps All and has
        ''' the range input hidden; any other range may be replaced by the saved one.
        ''' </summary>
        Public Overridable Overloads Sub Init(Range As Range, DefaultBasePath As String)
            ' This key holds the comma list written by ExportLanguages in OnDispose. If it is
            ' empty, all five flags are switched on.
            Dim defaultLanguages As String = Portal.RegistryEntry("694d2e4a-0f49-414e-8f39-773363bc7b52")
            If defaultLanguages = "" Then
                Me.Properties("Runtime_ExportLanguage01").Value = True
                Me.Properties("Runtime_ExportLanguage02").Value = True
                Me.Properties("Runtime_ExportLanguage03").Value = True
                Me.Properties("Runtime_ExportLanguage04").Value = True
                Me.Properties("Runtime_ExportLanguage05").Value = True
            Else
                Dim langs() As String = Split(defaultLanguages, ",")
                For Langcnt As Integer = 0 To langs.GetUpperBound(0)
                    Try
                        ' A saved list such as "01,03" turns on Runtime_ExportLanguage01 and
                        ' Runtime_ExportLanguage03. Any code whose property lookup throws is
                        ' ignored, so an unknown code does not stop the rest.
                        Me.Properties("Runtime_ExportLanguage" & langs(Langcnt)).Value = True
                    Catch
                    End Try
                Next
            End If

            ' The saved range only replaces a specific range. GetRange maps an unrecognised GUID
            ' to FromCurrent (0).
            If Range <> DialogBase.Range.All Then
                Dim tmpDefaultRange As String = Portal.RegistryEntry("eb70159c-1300-4bc8-be28-7d0abf305075")
                If tmpDefaultRange <> "" Then
                    Range = GetRange(tmpDefaultRange)
                End If
            End If

            ' Each empty path entry falls back to a subfolder of the base path. For example, base
            ' "C:\Export" gives "C:\Export\Files" and "C:\Export\Pictures".
            Dim DefaultFilesPath As String = Portal.RegistryEntry("1717f6aa-2697-4145-869f-4d406e01f8f2")
            If DefaultFilesPath = "" Then
                DefaultFilesPath = DefaultBasePath & "\Files"
            End If

            Dim DefaultPicturesPath As String = Portal.RegistryEntry("35681524-9086-4992-813c-ceb85df7fc9a")
            If DefaultPicturesPath = "" Then
                DefaultPicturesPath = DefaultBasePath & "\Pictures"
            End If

            ExportFromDirectory = Portal.RegistryEntryBoolean("4bf4f64d-edd2-4eb7-91cb-664118a1d2d0")

            ' Goes through the ExportRange setter, so for FromCurrent or OnlyCurrent the GUID
            ' property is set as well.
            ExportRange = Range
            ExportPicturesPath = DefaultPicturesPath
            ExportFilesPath = DefaultFilesPath

            ' With no range choice the range input is hidden. The request takes effect at the next
            ' OnLayout.
            If Range = DialogBase.Range.All Then
                SetControlVisibility("InputExportRange", False)
            End If
        End Sub

        ''' <summary>
        ''' Saves the current settings under the same keys Init reads, so the next dialog opens with
        ''' them.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            ' Each write is independent: a failing one is skipped and the remaining writes and the
            ' cleanup still run.
            On Error Resume Next

            Portal.RegistryEntry("35681524-9086-4992-813c-ceb85df7fc9a") = CStr(Me.Properties("Runtime_ExportPicturesPath").Value)
            Portal.RegistryEntry("1717f6aa-2697-4145-869f-4d406e01f8f2") = CStr(Me.Properties("Runtime_ExportFilesPath").Value)
            Portal.RegistryEntry("694d2e4a-0f49-414e-8f39-773363bc7b52") = ExportLanguages
            Portal.RegistryEntry("eb70159c-1300-4bc8-be28-7d0abf305075") = CStr(Me.Properties("Runtime_ExportRangeGUID").Value)
            ' Stored as the text of a Boolean and read back by RegistryEntryBoolean in Init.
            Portal.RegistryEntry("4bf4f64d-edd2-4eb7-91cb-664118a1d2d0") = CStr(CBool(Me.Properties("Runtime_ExportFromDirectory").Value))

            m_ControlsVisibility.Clear()
            m_ControlsVisibility = Nothing
        End Sub

        ''' <summary>
        ''' Keeps m_Range in step when the GUID property is edited in the form. It assigns the field
        ''' directly, bypassing the ExportRange setter, so no GUID is written back.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            If sender.Name = "Runtime_ExportRangeGUID" Then
                Dim R As Range = GetRange(CType(sender.Value, String))

                If R <> m_Range Then
                    m_Range = R
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs only when visible and hosted. Every queued visibility is reapplied on each layout,
        ''' and each name in the table is looked up through Host.Control.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            If Me.Visible = True AndAlso Not Host Is Nothing Then
                For Each controlName As String In m_ControlsVisibility.Keys
                    Dim ctl As OblaTec.BW2Browser.Forms.Control = Host.Control(controlName)
                    ctl.Visible = CType(m_ControlsVisibility(controlName), Boolean)
                Next

                ' The print settings page is shown only for FromCurrent or OnlyCurrent. The
                ' container and page are optional, so the lookup is guarded.
                Dim cont As Container = Me.Host.Container("Container2")

                If cont IsNot Nothing Then
                    If cont.Pages.Exists("PagePrintSettings") Then
                        cont.Pages.Item("PagePrintSettings").Visible = (Me.ExportRange <> DialogBase.Range.All)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Opens a folder chooser for the path field of the clicked browse button. Only the files
        ''' path is created if it does not yet exist.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
            If e.Name = "Click" Then
                Select Case sender.Name
                    Case "ButtonFiles"
                        Me.BrowseFolder("Runtime_ExportFilesPath", True)
                    Case "ButtonPictures"
                        Me.BrowseFolder("Runtime_ExportPicturesPath", False)
                End Select
            End If
        End Sub

        Public Property ExportExactDate() As DateTime
            Get
                Return CType(Me.Properties("Runtime_ExportExactDate").Value, DateTime)
            End Get
            Set(Value As DateTime)
                Me.Properties("Runtime_ExportExactDate").Value = Value
            End Set
        End Property

        Public Property ExportModifiedItems() As Boolean
            Get
                Return CType(Me.Properties("Runtime_ExportModifiedItems").Value, Boolean)
            End Get
            Set(Value As Boolean)
                Me.Properties("Runtime_ExportModifiedItems").Value = Value
            End Set
        End Property

        ''' <summary>
        ''' Reads the field, not the GUID property. Setting All or an unchanged value leaves the
        ''' GUID property as it is.
        ''' </summary>
        Public Property ExportRange() As Range
            Get
                Return m_Range
            End Get
            Set(Value As Range)
                If m_Range <> Value Then
                    m_Range = Value

                    Select Case m_Range
                        Case Range.FromCurrent, Range.OnlyCurrent
                            Me.Properties("Runtime_ExportRangeGUID").Value = GetRangeGUID(m_Range)
                    End Select
                End If
            End Set
        End Property

        ''' <summary>
        ''' Comma-joined two-digit codes of the checked languages, for example "01,03" when only
        ''' flags 01 and 03 are on. The result is empty when none is checked, the same text the
        ''' setter treats as "all".
        ''' </summary>
        Public Property ExportLanguages() As String
            Get
                Dim res As String = ""

                If CType(Me.Properties("Runtime_ExportLanguage01").Value, Boolean) = True Then
                    If res <> "" Then
                        res &= ","
                    End If
                    res &= "01"
                End If

                If CType(Me.Properties("Runtime_ExportLanguage02").Value, Boolean) = True Then
                    If res <> "" Then
                        res &= ","
                    End If
                    res &= "02"
                End If

                If CType(Me.Properties("Runtime_ExportLanguage03").Value, Boolean) = True Then
                    If res <> "" Then
                        res &= ","
                    End If
                    res &= "03"
                End If

                If CType(Me.Properties("Runtime_ExportLanguage05").Value, Boolean) = True Then
                    If res <> "" Then
                        res &= ","
                    End If
                    res &= "05"
                End If

                If CType(Me.Properties("Runtime_ExportLanguage04").Value, Boolean) = True Then
                    If res <> "" Then
                        res &= ","
                    End If
                    res &= "04"
                End If

                Return res
            End Get
            Set(Value As String)
                ' An empty value checks every language. Otherwise all flags are cleared first and
                ' only the listed codes are set; unknown codes are ignored, so "02,99" checks only
                ' 02.
                Dim blnAll As Boolean = (Value = "")

                Me.Properties("Runtime_ExportLanguage01").Value = blnAll
                Me.Properties("Runtime_ExportLanguage02").Value = blnAll
                Me.Properties("Runtime_ExportLanguage03").Value = blnAll
                Me.Properties("Runtime_ExportLanguage04").Value = blnAll
                Me.Properties("Runtime_ExportLanguage05").Value = blnAll

                If blnAll = False Then
                    Dim langs() As String = Split(Value, ",")

                    For Each lang As String In langs
                        Select Case lang
                            Case "01"
                                Me.Properties("Runtime_ExportLanguage01").Value = True
                            Case "02"
                                Me.Properties("Runtime_ExportLanguage02").Value = True
                            Case "03"
                                Me.Properties("Runtime_ExportLanguage03").Value = True
                            Case "04"
                                Me.Properties("Runtime_ExportLanguage04").Value = True
                            Case "05"
                                Me.Properties("Runtime_ExportLanguage05").Value = True
                        End Select
                    Next
                End If
            End Set
        End Property

        Public Property ExportFilesPath() As String
            Get
                Return CType(Me.Properties("Runtime_ExportFilesPath").Value, String)
            End Get
            Set(Value As String)
                Me.Properties("Runtime_ExportFilesPath").Value = Value
            End Set
        End Property

        Public Property ExportPicturesPath() As String
            Get
                Return CType(Me.Properties("Runtime_ExportPicturesPath").Value, String)
            End Get
            Set(Value As String)
                Me.Properties("Runtime_ExportPicturesPath").Value = Value
            End Set
        End Property

        Public Property ExportFromDirectory() As Boolean
            Get
                Return CType(Me.Properties("Runtime_ExportFromDirectory").Value, Boolean)
            End Get
            Set(Value As Boolean)
                Me.Properties("Runtime_ExportFromDirectory").Value = Value
            End Set
        End Property

        ''' <summary>
        ''' Turns a stored range GUID into the enum. Any other string, including empty, leaves R at
        ''' its default 0, which is FromCurrent.
        ''' </summary>
        Private Function GetRange(GUID As String) As Range
            Dim R As Range

            Select Case GUID
                Case "7a4bba35-49a8-4862-b225-cb84486dbf18"
                    R = Range.FromCurrent
                Case "fd980a68-e5c4-491b-a583-733fbd34d837"
                    R = Range.OnlyCurrent
            End Select

            Return R
        End Function

        ''' <summary>
        ''' Inverse of GetRange for the two specific ranges. All has no GUID and yields Nothing,
        ''' which is why the ExportRange setter only calls this for the other two.
        ''' </summary>
        Private Function GetRangeGUID(Range As Range) As String
            Dim GUID As String

            Select Case Range
                Case DialogBase.Range.FromCurrent
                    GUID = "7a4bba35-49a8-4862-b225-cb84486dbf18"
                Case DialogBase.Range.OnlyCurrent
                    GUID = "fd980a68-e5c4-491b-a583-733fbd34d837"
            End Select

            Return GUID
        End Function

        ''' <summary>
        ''' Records the visibility only. The control is changed at the next OnLayout while the
        ''' dialog is visible.
        ''' </summary>
        Public Sub SetControlVisibility(Name As String, IsVisible As Boolean)
            m_ControlsVisibility(Name) = IsVisible
        End Sub

        ''' <summary>
        ''' Starts the folder chooser at the current value of the named property and stores the
        ''' chosen folder back into it.
        ''' </summary>
        Private Sub BrowseFolder(PropName As String, CreateNotExisting As Boolean)
            Dim strPath As String = CType(Me.Properties(PropName).Value, String)

            ' When creating is allowed, a missing folder is created so the chooser can open on it.
            ' If creation fails, the chooser starts with an empty path instead.
            If CreateNotExisting = True AndAlso strPath <> "" AndAlso Not Directory.Exists(strPath) Then
                Try
                    Call Directory.CreateDirectory(strPath)
                Catch ex As Exception
                    strPath = ""
                End Try
            End If

            strPath = BW2Browser.Tools.FileDialog.ChooseFolder(strPath, "", Environment.SpecialFolder.Desktop, True)

            ' An empty result leaves the property unchanged.
            If strPath <> "" Then
                Me.Properties(PropName).Value = strPath
            End If
        End Sub

        ''' <summary>
        ''' Shows the dialog and, after OK, checks the paths. On each problem it shows a message and
        ''' the form again, and it returns the last dialog result.
        ''' </summary>
        Public Overloads Function ShowDialog() As BW2DialogResult
            Dim res As BW2DialogResult
            Dim dlgRes As BW2DialogResult

            dlgRes = MyBase.ShowDialog()

            ' Cancel, or a dialog already closed, skips every check and is returned as is.
            If dlgRes = BW2DialogResult.Cancel OrElse Me.IsClosed Then
                res = dlgRes
            Else
                ' Evaluated once, from the options chosen before the first OK. Later re-shows do
                ' not re-read it.
                Dim blnCheckFilesPath As Boolean = CheckFilesPath()
                Dim blnDone As Boolean = False

                ' Repeats until the files path, the pictures path and the pictures folder pass
                ' their checks, or the user ends the dialog with anything but OK. The files path
                ' is checked first, then the pictures path only when exporting from a directory.
                Do While blnDone = False
                    If blnCheckFilesPath AndAlso Me.ExportFilesPath = "" Then
                        Me.MsgBox("ChooseExportFilesPath", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                        dlgRes = MyBase.ShowDialog()
                    Else
                        If ExportFromDirectory = True AndAlso Me.ExportPicturesPath = "" Then
                            Me.MsgBox("ChoosePicturesPath", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                            dlgRes = MyBase.ShowDialog()
                        ElseIf ExportFromDirectory = True AndAlso IO.Directory.Exists(Me.ExportPicturesPath) = False Then
                            Me.MsgBox("ChooseExistingPicturesPath", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                            dlgRes = MyBase.ShowDialog()
                        Else
                            blnDone = True
                        End If
                    End If

                    If dlgRes <> BW2DialogResult.OK Then
                        Exit Do
                    End If
                Loop

                ' Only the path assertion is retried here. The checks of the first loop are not
                ' repeated after a re-show in this loop.
                If dlgRes = BW2DialogResult.OK Then
                    Dim errOccured As Boolean = True

                    Do While errOccured = True
                        Try
                            If blnCheckFilesPath Then
                                ' An exception from the assertion counts as failure to create the
                                ' path. The user then gets a message and the form again to pick
                                ' another path.
                                FileTools.AssertPathExists(Me.ExportFilesPath, False)
                            End If

                            errOccured = False
                        Catch ex As Exception
                            Me.MsgBox("CouldNotCreatePath", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                            errOccured = True
                            dlgRes = MyBase.ShowDialog()
                        End Try

                        If dlgRes <> BW2DialogResult.OK Then
                            Exit Do
                        End If
                    Loop
                End If

                ' OK only when every required check passed; otherwise the result that ended a
                ' loop.
                res = dlgRes
            End If

            Return res
        End Function
    End Class

    ''' <summary>
    ''' Print export dialog that ties the read-only state of the date and pictures inputs to their
    ''' controlling flags.
    ''' </summary>
    Public Class PrintDialog
        Inherits DialogBase

        ''' <summary>
        ''' After the base layout has applied visibility, refreshes both dependent states, so they
        ''' match the loaded values when the form first appears.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            Me.QueryCatalogVersionDateFiltering()
            Me.QueryPicturesReadOnly()
        End Sub

        ''' <summary>
        ''' Recomputes only the state that depends on the property that changed. A Nothing reason
        ''' changes nothing here.
        ''' </summary>
        Protected Overrides Sub OnSyncUIState(Reason As BusinessProperty)
            MyBase.OnSyncUIState(Reason)

            If Reason IsNot Nothing Then
                If Reason.Name = "Runtime_ExportFromDirectory" Then
                    Me.QueryPicturesReadOnly()
                ElseIf Reason.Name = "Runtime_ExportModifiedItems" Then
                    Me.QueryCatalogVersionDateFiltering()
                End If
            End If
        End Sub

        ''' <summary>
        ''' When only modified items are exported, the exact date input is locked.
        ''' </summary>
        Private Sub QueryCatalogVersionDateFiltering()
            Me.Properties("Runtime_ExportExactDate").ReadOnly = CType(Me.Properties("Runtime_ExportModifiedItems").Value, Boolean)
        End Sub

        ''' <summary>
        ''' The pictures path is editable and its browse button enabled only when exporting from a
        ''' directory. The button exists only while the form is visible and hosted, hence the guard.
        ''' </summary>
        Private Sub QueryPicturesReadOnly()
            Dim blnFromDir As Boolean = CType(Me.Properties("Runtime_ExportFromDirectory").Value, Boolean)

            Me.Properties("Runtime_ExportPicturesPath").ReadOnly = Not blnFromDir

            If Me.Visible AndAlso Me.Host IsNot Nothing Then
                Me.Host.Control("ButtonPictures").Enabled = blnFromDir
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Web export dialog with three export flags, all on by default.
    ''' </summary>
    Public Class WebDialog
        Inherits DialogBase

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Me.Properties.Add("Runtime_ExportStructure", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties("Runtime_ExportStructure").Value = True
            Me.Properties.Add("Runtime_ExportTranslations", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties("Runtime_ExportTranslations").Value = True
            Me.Properties.Add("Runtime_ExportPictures", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties("Runtime_ExportPictures").Value = True
        End Sub

        Public Property ExportStructure() As Boolean
            Get
                Return CType(Me.Properties("Runtime_ExportStructure").Value, Boolean)
            End Get
            Set(Value As Boolean)
                Me.Properties("Runtime_ExportStructure").Value = Value
            End Set
        End Property

        Public Property ExportTranslations() As Boolean
            Get
                Return CType(Me.Properties("Runtime_ExportTranslations").Value, Boolean)
            End Get
            Set(Value As Boolean)
                Me.Properties("Runtime_ExportTranslations").Value = Value
            End Set
        End Property

        Public Property ExportPictures() As Boolean
            Get
                Return CType(Me.Properties("Runtime_ExportPictures").Value, Boolean)
            End Get
            Set(Value As Boolean)
                Me.Properties("Runtime_ExportPictures").Value = Value
            End Set
        End Property

        ''' <summary>
        ''' The files path is needed only for structure or translations. With only pictures
        ''' selected, ShowDialog skips the files path checks and their creation.
        ''' </summary>
        Protected Overrides Function CheckFilesPath() As Boolean
            Return (Me.ExportStructure OrElse Me.ExportTranslations)
        End Function
    End Class

    ''' <summary>
    ''' CD export dialog with four extra flags, all on by default. It keeps the base rule that the
    ''' files path is always required.
    ''' </summary>
    Public Class CDDialog
        Inherits DialogBase

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Me.Properties.Add("Runtime_ExportStructure", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties("Runtime_ExportStructure").Value = True
            Me.Properties.Add("Runtime_ExportDefaultSettings", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties("Runtime_ExportDefaultSettings").Value = True

            Me.Properties.Add("Runtime_ExportData", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties("Runtime_ExportData").Value = True
            Me.Properties.Add("Runtime_ExportAdditionalPictures", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties("Runtime_ExportAdditionalPictures").Value = True
        End Sub

        Public Property ExportStructure() As Boolean
            Get
                Return CType(Me.Properties("Runtime_ExportStructure").Value, Boolean)
            End Get
            Set(Value As Boolean)
                Me.Properties("Runtime_ExportStructure").Value = Value
            End Set
        End Property

        Public Property ExportDefaultSettings() As Boolean
            Get
                Return CType(Me.Properties("Runtime_ExportDefaultSettings").Value, Boolean)
            End Get
            Set(Value As Boolean)
                Me.Properties("Runtime_ExportDefaultSettings").Value = Value
            End Set
        End Property

        Public Property ExportData() As Boolean
            Get
                Return CType(Me.Properties("Runtime_ExportData").Value, Boolean)
            End Get
            Set(Value As Boolean)
                Me.Properties("Runtime_ExportData").Value = Value
            End Set
        End Property

        Public Property ExportAdditionalPictures() As Boolean
            Get
                Return CType(Me.Properties("Runtime_ExportAdditionalPictures").Value, Boolean)
            End Get
            Set(Value As Boolean)
                Me.Properties("Runtime_ExportAdditionalPictures").Value = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Collects the fields of a journal note and saves them as a new item when OK is clicked.
    ''' </summary>
    Public Class JournalDialog
        Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Me.Properties.Add("Runtime_JournalItem_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("Runtime_JournalTopic_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("Runtime_JournalPersonnel_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("Runtime_JournalCreationDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("Runtime_JournalSubject", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("Runtime_JournalText", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
        End Sub

        ''' <summary>
        ''' Takes over the OK button, so the dialog closes only after a successful save.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            Select Case sender.Name
                Case "ButtonOK"
                    If e.Name = "Click" Then
                        Dim strSubject As String
                        Dim dlgItm As BW2Browser.BusinessObjects.BusinessItem

                        ' Marks the click as handled before validation, so even an empty subject
                        ' does not let the default OK behaviour close the dialog.
                        e.Handled = True

                        strSubject = CType(Me.Properties("Runtime_JournalSubject").Value, String)

                        If strSubject = "" Then
                            Me.MsgBox("JournalSubjectNeeded", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                        Else
                            ' A new item of the note type is created and filled from the runtime
                            ' fields, one note field per runtime property.
                            dlgItm = Me.CreateItem("f3570f5b-b39c-416c-a160-aa9b67623cf1", False)

                            Try
                                dlgItm.Properties("Note_Item_ID").Value = Me.Properties("Runtime_JournalItem_ID").Value
                                dlgItm.Properties("Note_Topic_Dimension_ID").Value = Me.Properties("Runtime_JournalTopic_Dimension_ID").Value
                                dlgItm.Properties("Note_Personnel_ID").Value = Me.Properties("Runtime_JournalPersonnel_ID").Value
                                dlgItm.Properties("Note_Date").Value = Me.Properties("Runtime_JournalCreationDate").Value
                                dlgItm.Properties("Note_Subject").Value = strSubject
                                dlgItm.Properties("Note_Text").Value = Me.Properties("Runtime_JournalText").Value
                                dlgItm.SaveAndClose()
                            Finally
                                If dlgItm IsNot Nothing Then
                                    dlgItm.Close()
                                    dlgItm = Nothing
                                End If
                            End Try

                            ' Reached only after a successful save.
                            Me.DialogResult = BW2DialogResult.OK
                            Me.Close()
                        End If
                    End If
            End Select
        End Sub
    End Class
End Namespace
