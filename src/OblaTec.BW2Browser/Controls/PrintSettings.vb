' Edits the page setup of a PagePreview and stores it per previewed control type. OnCreate
' registers the editable properties, and OnLayout calls FillProperties, which loads stored values
' from UserSettings under keys of the form "<inner control type name>.<setting>". CreateColumnList
' then builds the paper-size and printer pick lists. When the SaveIt toolbar item is clicked, the
' values are copied into the public fields and the preview's margins. The paper index and printer
' name are resolved, the preview is refreshed with this object, and every value is written back to
' UserSettings before the item closes. Preview must be assigned before layout; otherwise nothing
' is loaded.
Imports System.Drawing.Printing
Namespace Controls
Friend Class PrintSettings
    Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem
    ''' <summary>
    ''' The public m_ fields below are filled only on save and are handed to the preview together
    ''' with Me through RefreshViewer.
    ''' </summary>
    Public m_Landscape As Boolean
    Public m_MarginTop As Double
    Public m_MarginBottom As Double
    Public m_MarginLeft As Double
    Public m_MarginRight As Double
    Public m_Scale As Single
    ''' <summary>
    ''' Index into the preview document's PrinterSettings.PaperSizes collection, set by PaperFormat;
    ''' it keeps its previous value when no paper name matches.
    ''' </summary>
    Public m_PageFormat As Integer
    Public m_StartPage As Integer
    Public m_HeaderLeft As String
    Public m_HeaderMiddle As String
    Public m_HeaderRight As String
    Public m_FooterLeft As String
    Public m_FooterMiddle As String
    Public m_FooterRight As String
    ''' <summary>
    ''' Printer name resolved by DefaultPrinter from the PrinterList selection.
    ''' </summary>
    Public m_DefaultPrinter As String
    Public m_HeaderActive As Boolean
    Public m_FooterActive As Boolean
    Public m_Name As String
    Private m_Preview As PagePreview
    '-----------------------------------------------------------------------------
    'OnCreate
    '-----------------------------------------------------------------------------
    Protected Overrides Sub OnCreate()
        ' Some property keys differ from the UserSettings keys they map to: MarginsTop is stored
        ' as MarginTop, and PrinterList is stored as PrinterName. StartPage is copied to
        ' m_StartPage on save but is never read from or written to UserSettings.
        Properties.Add("Landscape", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
        Properties.Add("Scale", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
        Properties.Add("PaperFormat", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("StartPage", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
        Properties.Add("MarginsTop", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
        Properties.Add("MarginsBottom", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
        Properties.Add("MarginsLeft", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
        Properties.Add("MarginsRight", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
        Properties.Add("PrintEmptyPage", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
        Properties.Add("HeaderLeft", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("HeaderMiddle", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("HeaderRight", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("FooterLeft", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("FooterMiddle", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("FooterRight", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("PrinterList", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("FooterActivated", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
        Properties.Add("HeaderActivated", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
    End Sub
    '-----------------------------------------------------------------------------
    'FillProperties
    '-----------------------------------------------------------------------------
    Friend Sub FillProperties()
        ' With no Preview there is no control type to build setting keys from, so the properties
        ' stay unfilled.
        If m_Preview Is Nothing = False Then
            ' Booleans and strings take whatever the store returns, with no fallback, unlike the
            ' numeric values below.
            Properties("Landscape").Value = UserSettings.GetBoolean(Preview.InnerControl.[GetType]().Name & ".Landscape")
            ' A stored zero is treated as "not set" and replaced by a default. For example, a
            ' saved MarginTop of 0 reloads as 1.2, so a zero margin or zero scale cannot survive a
            ' reload.
            If Not UserSettings.GetSingle(Preview.InnerControl.[GetType]().Name & ".Scale") = 0 Then
                Properties("Scale").Value = UserSettings.GetSingle(Preview.InnerControl.[GetType]().Name & ".Scale")
            Else
                Properties("Scale").Value = 100
            End If
            If Not UserSettings.GetDouble(Preview.InnerControl.[GetType]().Name & ".MarginTop") = 0 Then
                Properties("MarginsTop").Value = UserSettings.GetDouble(Preview.InnerControl.[GetType]().Name & ".MarginTop")
            Else
                Properties("MarginsTop").Value = 1.2
            End If
            If Not UserSettings.GetDouble(Preview.InnerControl.[GetType]().Name & ".MarginBottom") = 0 Then
                Properties("MarginsBottom").Value = UserSettings.GetDouble(Preview.InnerControl.[GetType]().Name & ".MarginBottom")
            Else
                Properties("MarginsBottom").Value = 1.2
            End If
            If Not UserSettings.GetDouble(Preview.InnerControl.[GetType]().Name & ".MarginLeft") = 0 Then
                Properties("MarginsLeft").Value = UserSettings.GetDouble(Preview.InnerControl.[GetType]().Name & ".MarginLeft")
            Else
                Properties("MarginsLeft").Value = 1.2
            End If
            If Not UserSettings.GetDouble(Preview.InnerControl.[GetType]().Name & ".MarginRight") = 0 Then
                Properties("MarginsRight").Value = UserSettings.GetDouble(Preview.InnerControl.[GetType]().Name & ".MarginRight")
            Else
                Properties("MarginsRight").Value = 1.2
            End If
            Properties("HeaderActivated").Value = UserSettings.GetBoolean(Preview.InnerControl.[GetType]().Name & ".HeaderActivated")
            Properties("FooterActivated").Value = UserSettings.GetBoolean(Preview.InnerControl.[GetType]().Name & ".FooterActivated")
            Properties("HeaderLeft").Value = UserSettings.GetString(Preview.InnerControl.[GetType]().Name & ".HeaderLeft")
            Properties("HeaderMiddle").Value = UserSettings.GetString(Preview.InnerControl.[GetType]().Name & ".HeaderMiddle")
            Properties("HeaderRight").Value = UserSettings.GetString(Preview.InnerControl.[GetType]().Name & ".HeaderRight")
            Properties("FooterLeft").Value = UserSettings.GetString(Preview.InnerControl.[GetType]().Name & ".FooterLeft")
            Properties("FooterMiddle").Value = UserSettings.GetString(Preview.InnerControl.[GetType]().Name & ".FooterMiddle")
            Properties("FooterRight").Value = UserSettings.GetString(Preview.InnerControl.[GetType]().Name & ".FooterRight")
            ' Runs after the scalar values, so the pick lists are built against the preview's
            ' current document.
            CreateColumnList()
        End If
    End Sub
    Private Sub CreateColumnList()
        ' Wraps the list building in ExecuteAsInteractive with no second argument.
        Me.ExecuteAsInteractive(Of IInteractive)(
            Sub(interactive As IInteractive)
                Dim theName As String
                Try
                    Dim ListItem As Tools.ListItems = New Tools.ListItems(False)
                    Dim ListItem2 As Tools.ListItems = New Tools.ListItems(False)
                    ListItem.Type = Tools.ListItems.ListItemsType.SingleSelect
                    ListItem2.Type = Tools.ListItems.ListItemsType.SingleSelect
                    ' Set for Enumeration a Paper Format that user using for Print
                    Dim psc As PrinterSettings.PaperSizeCollection = Preview.m_Document.PrinterSettings.PaperSizes
                    ' The paper name is both key and caption, so when a driver reports the same
                    ' name twice only the first entry is kept.
                    For i As Integer = 0 To psc.Count - 1
                        theName = psc(i).PaperName
                        If ListItem.KeyExists(theName) = False Then
                            ListItem.Add(theName, theName)
                        End If
                    Next
                    ListItem.Sort()
                    ' Set for Enumeration a Printer Name
                    Dim psr As PrinterSettings.StringCollection = PrinterSettings.InstalledPrinters
                    ' InstalledPrinters is machine-wide, not tied to the preview document, so the
                    ' printer list is built from it rather than from the document's settings.
                    For i As Integer = 0 To psr.Count - 1
                        theName = psr.Item(i)
                        If ListItem2.KeyExists(theName) = False Then
                            ListItem2.Add(theName, theName)
                        End If
                    Next
                    ListItem2.Sort()
                    ' The placeholder entry stands for the system default printer. With no
                    ' installed printers it is the only entry; otherwise it is inserted before the
                    ' first sorted name so it stays at the top.
                    If ListItem2.Count = 0 Then
                        ListItem2.Add("Windows Standard Printer", "Windows Standard Printer")
                    Else
                        ListItem2.AddBefore("Windows Standard Printer", "Windows Standard Printer", ListItem2.Item(0), "")
                    End If
                    ' Selections are stored by name, not by index, and are applied to the freshly
                    ' built lists; a name that is no longer present is still passed as the value.
                    Properties("PaperFormat").ListItems = ListItem
                    Properties("PaperFormat").Value = UserSettings.GetString(Preview.InnerControl.[GetType]().Name & ".PaperFormat")
                    Properties("PrinterList").ListItems = ListItem2
                    Properties("PrinterList").Value = UserSettings.GetString(Preview.InnerControl.[GetType]().Name & ".PrinterName")
                Finally
                    theName = ""
                End Try
            End Sub, Nothing)
    End Sub
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        ' Any later layout pass reloads the stored values, replacing edits that have not been
        ' saved.
        FillProperties()
    End Sub
    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()
        ' Both existence checks keep a refilled toolbar from getting a second SaveIt item. The
        ' menu item is created once and then placed at position 0.
        If Me.Menus.KeyExists("SaveIt") = False Then
            Me.Menus.Add("SaveIt", "SaveAndClose", "GenSaveClose")
        End If
        If Host.ToolBar.Exists("SaveIt") = False Then
            Host.ToolBar.Add(Menus("SaveIt"), True, 0)
        End If
        Host.ToolBar.Visible = True
    End Sub
    '-----------------------------------------------------------------------------
    'OnMenuItemClick
    '-----------------------------------------------------------------------------
    Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
        Select Case sender.Key
            Case "SaveIt"
                With Me.Application
                    Try
                        .Hourglass()
                        ' Fields and preview margins are set first. PaperFormat and DefaultPrinter
                        ' then resolve m_PageFormat and m_DefaultPrinter, so RefreshViewer sees
                        ' the updated state.
                        If m_Preview Is Nothing = False Then
                            Me.m_Landscape = CType(Me.Properties("Landscape").Value, Boolean)
                            ' The Scale property is registered as decimal but is narrowed to
                            ' Single here and when it is persisted.
                            Me.m_Scale = CType(Me.Properties("Scale").Value, Single)
                            Me.m_MarginTop = CType(Me.Properties("MarginsTop").Value, Double)
                            Me.m_MarginBottom = CType(Me.Properties("MarginsBottom").Value, Double)
                            Me.m_MarginLeft = CType(Me.Properties("MarginsLeft").Value, Double)
                            Me.m_MarginRight = CType(Me.Properties("MarginsRight").Value, Double)
                            Me.m_StartPage = CType(Me.Properties("StartPage").Value, Integer)
                            Me.m_Preview.m_MarginTop = Me.m_MarginTop
                            Me.m_Preview.m_MarginBottom = Me.m_MarginBottom
                            Me.m_Preview.m_MarginLeft = Me.m_MarginLeft
                            Me.m_Preview.m_MarginRight = Me.m_MarginRight
                            Me.m_HeaderActive = CType(Me.Properties("HeaderActivated").Value, Boolean)
                            Me.m_FooterActive = CType(Me.Properties("FooterActivated").Value, Boolean)
                            Me.m_HeaderLeft = CType(Me.Properties("HeaderLeft").Value, String)
                            Me.m_HeaderMiddle = CType(Me.Properties("HeaderMiddle").Value, String)
                            Me.m_HeaderRight = CType(Me.Properties("HeaderRight").Value, String)
                            Me.m_FooterLeft = CType(Me.Properties("FooterLeft").Value, String)
                            Me.m_FooterMiddle = CType(Me.Properties("FooterMiddle").Value, String)
                            Me.m_FooterRight = CType(Me.Properties("FooterRight").Value, String)
                            PaperFormat()
                            DefaultPrinter()
                            m_Preview.RefreshViewer(Me)
                        End If
                        ' The values are persisted from the properties, not the fields, under the
                        ' same keys FillProperties reads.
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".Landscape", CType(Me.Properties("Landscape").Value, Boolean))
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".MarginTop", CType(Me.Properties("MarginsTop").Value, Double))
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".MarginBottom", CType(Me.Properties("MarginsBottom").Value, Double))
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".MarginLeft", CType(Me.Properties("MarginsLeft").Value, Double))
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".MarginRight", CType(Me.Properties("MarginsRight").Value, Double))
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".Scale", CType(Me.Properties("Scale").Value, Single))
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".PrinterName", CType(Me.Properties("PrinterList").Value, String))
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".PaperFormat", CType(Me.Properties("PaperFormat").Value, String))
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".HeaderActivated", CType(Me.Properties("HeaderActivated").Value, Boolean))
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".FooterActivated", CType(Me.Properties("FooterActivated").Value, Boolean))
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".HeaderLeft", CType(Me.Properties("HeaderLeft").Value, String))
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".HeaderMiddle", CType(Me.Properties("HeaderMiddle").Value, String))
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".HeaderRight", CType(Me.Properties("HeaderRight").Value, String))
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".FooterLeft", CType(Me.Properties("FooterLeft").Value, String))
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".FooterMiddle", CType(Me.Properties("FooterMiddle").Value, String))
                        UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".FooterRight", CType(Me.Properties("FooterRight").Value, String))
                        ' Close is reached only when every step succeeds. On an exception the
                        ' error is traced, the item stays open, and the hourglass is still cleared
                        ' in Finally.
                        Me.Close()
                    Catch ex As Exception
                        .Portal.Trace.BW2Trace(ex, Me)
                    Finally
                        .EndHourglass()
                    End Try
                End With
        End Select
    End Sub
    ''' <summary>
    ''' Does a linear search for the first paper size whose name equals the selection. For example,
    ''' with sizes [A4, Letter] and "Letter" selected, m_PageFormat becomes 1 and 1 is saved as
    ''' PaperFormat_ID. With no match, neither the field nor the setting changes.
    ''' </summary>
    Private Sub PaperFormat()
        Dim PF As String = Properties("PaperFormat").Value
        For i As Integer = 0 To m_Preview.m_Document.PrinterSettings.PaperSizes.Count - 1
            If m_Preview.m_Document.PrinterSettings.PaperSizes(i).PaperName = PF Then
                Me.m_PageFormat = i
                UserSettings.SetValue(Me.Preview.InnerControl.[GetType]().Name & ".PaperFormat_ID", i)
                Exit Sub
            End If
        Next
    End Sub
    Private Sub DefaultPrinter()
        Dim PF As String = Properties("PrinterList").Value
        ' A new PrinterSettings instance is initialised to the system default printer, so the
        ' placeholder resolves to that printer's real name.
        If PF = "Windows Standard Printer" Then
            Dim PDefault As New PrinterSettings
            m_DefaultPrinter = PDefault.PrinterName
        Else
            ' A selected name is accepted only if it is still installed; otherwise
            ' m_DefaultPrinter keeps its previous value.
            For i As Integer = 0 To PrinterSettings.InstalledPrinters.Count - 1
                If PrinterSettings.InstalledPrinters(i).ToString = PF Then
                    Me.m_DefaultPrinter = PF
                End If
            Next
        End If
    End Sub

    Public Property Preview() As PagePreview
        Get
            Return m_Preview
        End Get
        Set
            m_Preview = Value
        End Set
    End Property
End Class
End Namespace
