''' <summary>
''' Drag and drop data for documents of the portal: the selected files with their IDs, so a drop
''' target of this program can take them from the portal, while the shell formats announce them
''' as virtual files.
''' </summary>
Public Class PortalDocumentDataObject
    Inherits System.Windows.Forms.DataObject

    ''' <summary>
    ''' One dragged document.
    ''' </summary>
    Public Class SelectedItem
        Public FileName As String
        Public FileSize As Long
        Public PortalFileId As Long
        Public PortalFileBoid As Long
        Public WriteTime As Date
    End Class

    Private ReadOnly m_SelectedItems As SelectedItem()
    Private ReadOnly m_PortalGuid As String

    Public Sub New(ByVal SelectedItems As SelectedItem(), ByVal PortalGuid As String)
        MyBase.New()
        m_SelectedItems = If(SelectedItems, New SelectedItem() {})
        m_PortalGuid = PortalGuid
        ' Drop targets recognise the data by this format, named after the type.
        Me.SetData(GetType(PortalDocumentDataObject).FullName, Me)
    End Sub

    Public ReadOnly Property SelectedItems As SelectedItem()
        Get
            Return m_SelectedItems
        End Get
    End Property

    ''' <summary>
    ''' The portal the documents come from.
    ''' </summary>
    Public ReadOnly Property PortalGuid As String
        Get
            Return m_PortalGuid
        End Get
    End Property
End Class
