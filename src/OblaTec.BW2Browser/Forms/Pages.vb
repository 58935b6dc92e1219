Namespace Forms
    ''' <summary>
    ''' The pages of a container, by position or by key (keys compare case-insensitively).
    ''' </summary>
    Public Class Pages
        ''' <summary>
        ''' No copy is kept. The container's page array, count and key table are read on each call.
        ''' </summary>
        Private ReadOnly m_Container As Container

        Friend Sub New(ByVal container As Container)
            m_Container = container
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Container.m_PageCount
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Page
            Get
                Return m_Container.m_Pages(index)
            End Get
        End Property

        ''' <summary>
        ''' Nothing when no page has the key.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal key As String) As Page
            Get
                If Not Exists(key) Then Return Nothing
                ' Keys are lower-cased with the invariant culture, so "Main" and "MAIN" find the
                ' same page. The stored value is that page's index into m_Pages.
                Return m_Container.m_Pages(CInt(m_Container.m_PageKeys(key.ToLower(Globalization.CultureInfo.InvariantCulture))))
            End Get
        End Property

        Public Function Exists(ByVal key As String) As Boolean
            ' A Nothing key returns False instead of failing in ToLower, so Item(Nothing) also
            ' returns Nothing.
            If key Is Nothing Then Return False
            Return m_Container.m_PageKeys.ContainsKey(key.ToLower(Globalization.CultureInfo.InvariantCulture))
        End Function
    End Class
End Namespace
