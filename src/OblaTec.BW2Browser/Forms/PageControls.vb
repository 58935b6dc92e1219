Namespace Forms
    ''' <summary>
    ''' The controls placed on one page, by position.
    ''' </summary>
    Public Class PageControls
        ''' <summary>
        ''' Only the page is stored. Count and items are read from it on every access, so they
        ''' always reflect what the page currently holds.
        ''' </summary>
        Private ReadOnly m_Page As Page

        Friend Sub New(ByVal page As Page)
            m_Page = page
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Page.ControlCount
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Control
            Get
                Return m_Page(index)
            End Get
        End Property
    End Class
End Namespace
