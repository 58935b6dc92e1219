' Bundles the inputs and results of a browse or selection: source table or list items, search
' text, filters, restriction SQL and format going in, and the pressed button and selected IDs
' coming out. Two filter-suppression flags fall back to a registry setting until set explicitly.
' The same file holds event arguments that name a property with an inline-export flag, and an
' action-invocation exception that stores its details in translation entries.
Imports OblaTec.BW2Browser.Application
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms

Namespace BusinessObjects
Public Class BrowseContext
    Public AllowMultiSelect As Boolean = False
    Public BrowseGuid As String = ""
    Public CurrentCaptionAddition As String = ""
    Public InTable As Table = Nothing
    Public InListItems As ListItems = Nothing
    Public Button As MessageBoxButton = MessageBoxButton.Cancel
    Public SearchText As String = ""
    Public Format As String = ""
    ''' <summary>
    ''' Public and replaceable with Nothing, which is why HasRecommendedFilter checks for Nothing
    ''' before Count.
    ''' </summary>
    Public RecommendedFilter As New List(Of SimpleSQLFilter)
    Public RestrictionSQL As String = ""
    Public ValidationRuleTable As String = ""
    Public Show As ShowItemMode = ShowItemMode.Show
    Public GetAllIDs As Boolean = False

#Region " Properties "
    Public ReadOnly Property HasRecommendedFilter() As Boolean
        Get
            Return RecommendedFilter IsNot Nothing AndAlso RecommendedFilter.Count > 0
        End Get
    End Property

#Region " TEMP "
    ''' <summary>
    ''' Nullable so that "never set" differs from False. Until a setter runs, both getters read the
    ''' same registry boolean through Portal.CurrentInstance.
    ''' </summary>
    Private m_SuppressSavedFilters As Boolean?
    Private m_SuppressRecommendedFilters As Boolean?

    Public Property SuppressSavedFilters() As Boolean
        Get
            If m_SuppressSavedFilters.HasValue Then
                Return m_SuppressSavedFilters.Value
            Else
                Return Portal.CurrentInstance.RegistryEntryBoolean("b62e9795-0a2d-430f-b7d7-6bdf614aad4e")
            End If
        End Get
        Set(ByVal value As Boolean)
            m_SuppressSavedFilters = value
        End Set
    End Property
    Public Property SuppressRecommendedFilters() As Boolean
        Get
            If m_SuppressRecommendedFilters.HasValue Then
                Return m_SuppressRecommendedFilters.Value
            Else
                Return Portal.CurrentInstance.RegistryEntryBoolean("b62e9795-0a2d-430f-b7d7-6bdf614aad4e")
            End If
        End Get
        Set(ByVal value As Boolean)
            m_SuppressRecommendedFilters = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' SelectedID and SelectedIDs share storage, and a non-empty array wins. Example: after
    ''' SelectedIDs = {4, 8}, SelectedID reads 4; after SelectedID = 5, the array is cleared and
    ''' SelectedIDs returns {5}. An empty array makes SelectedID fall back to m_selectedID.
    ''' </summary>
    Private m_selectedIDs() As Long
    Public Property SelectedID() As Long
        Get
            If m_selectedIDs IsNot Nothing AndAlso m_selectedIDs.Length > 0 Then
                Return m_selectedIDs(0)
            Else
                Return m_selectedID
            End If
        End Get
        Set(ByVal value As Long)
            m_selectedIDs = Nothing
            m_selectedID = value
        End Set
    End Property
    Private m_selectedID As Long
    Public Property SelectedIDs() As Long()
        Get
            ' For a Long, Nothing means 0, so an ID of 0 counts as no selection and the getter
            ' returns Nothing. Otherwise the one-element array is stored and returned on later
            ' calls.
            If m_selectedIDs Is Nothing AndAlso m_selectedID <> Nothing Then
                ReDim m_selectedIDs(0)
                m_selectedIDs(0) = m_selectedID
            End If
            Return m_selectedIDs
        End Get
        Set(ByVal value() As Long)
            m_selectedIDs = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Left as Nothing unless a caller supplies keys for those buttons' captions.
    ''' </summary>
    Public OkButtonCaptionKey As String = Nothing
    Public CancelButtonCaptionKey As String = Nothing
    Public NoneButtonCaptionKey As String = Nothing
End Class

''' <summary>
''' Immutable once built; the one-argument constructor sets ExportInline to False.
''' </summary>
Public Class RichContentEventArgs
    Inherits System.EventArgs

    Private ReadOnly m_PropertyName As String
    Private ReadOnly m_ExportInline As Boolean

    Public ReadOnly Property PropertyName() As String
        Get
            Return m_PropertyName
        End Get
    End Property
    Public ReadOnly Property ExportInline() As Boolean
        Get
            Return m_ExportInline
        End Get
    End Property

    Public Sub New(ByVal name As String)
        m_PropertyName = name
        m_ExportInline = False
    End Sub
    Public Sub New(ByVal name As String, ByVal inline As Boolean)
        m_PropertyName = name
        m_ExportInline = inline
    End Sub
End Class

''' <summary>
''' The constructor writes the three names into the base class's TranslationItem under fixed keys,
''' and the properties read back the same keys; the base also receives the key
''' "BW2ActionInvocationException" and the inner exception.
''' </summary>
Public Class BW2ActionInvocationException
    Inherits BW2Global.BW2Exception

    Public ReadOnly Property ActionName() As String
        Get
            Return TranslationItem("ActionName")
        End Get
    End Property

    Public ReadOnly Property MethodName() As String
        Get
            Return TranslationItem("MethodName")
        End Get
    End Property

    Public ReadOnly Property ClassName() As String
        Get
            Return TranslationItem("ClassName")
        End Get
    End Property

    Public Sub New(ByVal ActionName As String, ByVal MethodName As String, ByVal ClassName As String, ByVal ex As Exception)
        MyBase.New("BW2ActionInvocationException", ex)
        TranslationItem("ActionName") = ActionName
        TranslationItem("MethodName") = MethodName
        TranslationItem("ClassName") = ClassName
    End Sub
End Class

End Namespace
