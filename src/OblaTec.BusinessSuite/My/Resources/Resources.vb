Namespace My.Resources

    ''' <summary>
    ''' The part's resource table (OblaTec.BusinessSuite.Resources, built from Resources.resx beside
    ''' this file). The tree holds none of the part's images, so the table is empty and every lookup
    ''' by name answers Nothing.
    ''' </summary>
    Friend Module Resources

        Private m_ResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If m_ResourceManager Is Nothing Then
                    m_ResourceManager = New Global.System.Resources.ResourceManager("OblaTec.BusinessSuite.Resources", GetType(Resources).Assembly)
                End If
                Return m_ResourceManager
            End Get
        End Property

        ''' <summary>The culture lookups use; Nothing means the current UI culture.</summary>
        Friend Property Culture As Global.System.Globalization.CultureInfo

    End Module

End Namespace
