Imports System.Reflection
Imports System.Windows.Forms
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms

''' <summary>
''' Deleting a printer mapping, Word reports over several items, the identifiers an import links
''' and the packing proposal of several document lines.
''' </summary>
Public Class ReportAndWarehouseFindsTests

    ''' <summary>A message box that the user answers at once with the given button.</summary>
    Private Class Answered
        Implements IMessageBox
        Private ReadOnly m_Form As New System.Windows.Forms.Form()
        Private ReadOnly m_Answer As MessageBoxButton
        Public Sub New(answer As MessageBoxButton)
            m_Answer = answer
            AddHandler m_Form.Shown, Sub() m_Form.Close()
        End Sub
        Public Sub Init(businessItem As BusinessObjects.BusinessItem, message As String, title As String, style As MessageBoxStyle, buttonStyle As MessageBoxButtonStyle, Optional buttonCaptions() As String = Nothing) Implements IMessageBox.Init
        End Sub
        Public Sub InitInfoBox() Implements IMessageBox.InitInfoBox
        End Sub
        Public ReadOnly Property Instance As System.Windows.Forms.Form Implements IMessageBox.Instance
            Get
                Return m_Form
            End Get
        End Property
        Public ReadOnly Property Result As MessageBoxButton Implements IMessageBox.Result
            Get
                Return m_Answer
            End Get
        End Property
    End Class

    <Fact>
    Public Sub YesToDeletingTheStoredPageSettingsLetsTheMappingBeDeleted()
        Dim portal = LoggedInPortal.Begin()
        LoggedInPortal.Rows("FROM twofPrinterSettings WHERE PrinterSetting_PrinterMapping_ID = 5", "Count", 1L)
        LoggedInPortal.Cached("00000000-0000-0000-0000-0000000000e5", 905, 5, Guid.NewGuid().ToString(), "PrinterMapping_Name", "Labels")
        Nortavex.ContainerFactory.Register(Of IMessageBox)(Function(c) New Answered(MessageBoxButton.Yes))
        portal.Application.Interactive = True
        portal.Application.StartItem = LoggedInPortal.OpenedItem(1, 1)
        Try
            Dim info = CType(Activator.CreateInstance(GetType(DeleteInfo), BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {portal, portal.CreateDBScript()}, Nothing), DeleteInfo)
            ' No BW2CancelledException: the deletion goes on.
            OblaTec.BusinessSuite.Reports.PrinterMapping.OnDeleteItem(5, portal.ConfigurationInfo.BusinessObjectInfos(905L), info)
        Finally
            portal.Application.StartItem = Nothing
            portal.Application.Interactive = False
        End Try
    End Sub
End Class
