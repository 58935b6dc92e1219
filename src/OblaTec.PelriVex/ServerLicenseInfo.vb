Imports OblaTec.BW2Global

''' <summary>
''' Extends the <see cref="BW2Global.LicenseInfo"></see> to add server specific validations.
''' </summary>
Public Class ServerLicenseInfo
    Inherits BW2Global.LicenseInfo

    Private m_loadTime As Date
    ''' <summary>
    ''' Until this is set to Valid, GetLincenseState returns it unchanged and skips the date
    ''' checks.
    ''' </summary>
    Private m_permanentErrorState As LicenseState = LicenseState.Unknown

    ''' <summary>
    ''' Creates a new instance of the object.
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Gets the date when this license info was loaded. 
    ''' </summary>
    Public ReadOnly Property LoadTime() As Date
        Get
            Return m_loadTime
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets a permanent error state e.g. after checking macAddresses or application GUID
    ''' </summary>
    Public Property PermanentErrorState() As LicenseState
        Get
            Return m_permanentErrorState
        End Get
        Set(ByVal value As LicenseState)
            m_permanentErrorState = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the license state of the current license.
    ''' It depends on the current date and the license information in m_validFrom, m_validTo and m_gracePeriodDays
    ''' </summary>
    ''' <returns>expired, developement grace, or valid</returns>
    Public Function GetLincenseState() As LicenseState
        ' Any value other than Valid, including the initial Unknown, wins over the dates.
        If m_permanentErrorState <> LicenseState.Valid Then Return m_permanentErrorState

        Dim today As Date = Date.Today

        ' Date-only comparison, inclusive at both ends.
        If today >= m_validFrom.Date AndAlso today <= m_validTo.Date Then
            Return LicenseState.Valid
        ElseIf m_validFrom <= today AndAlso today < m_validTo.AddDays(1 + m_gracePeriodDays) Then
            Return LicenseState.InGracePeriod
        End If

        Return LicenseState.InvalidPeriod
    End Function

    Friend Sub SetGracePeriodDays(ByVal value As Integer)
        m_gracePeriodDays = value
    End Sub

    Friend Sub SetValidFrom(ByVal value As Date)
        m_validFrom = value
    End Sub

    Friend Sub SetValidTo(ByVal value As Date)
        m_validTo = value
    End Sub

    Friend Sub SetLicenseMacAddress(ByVal value As String)
        m_licenseMacAddress = value
    End Sub

    Friend Sub SetServerMacAddress(ByVal value As String)
        m_serverMacAddress = value
    End Sub

    Friend Sub SetLicensePortalGuid(ByVal value As Guid)
        m_licensePortalGuid = value
    End Sub

    Friend Sub SetDevelopmentAllowed(ByVal value As Boolean)
        m_developmentAllowed = value
    End Sub

    Friend Sub SetDatabaseGraceQuota(ByVal value As Integer)
        m_dbGraceQuota = value
    End Sub

    Friend Sub SetDatabaseQuota(ByVal value As Integer)
        m_dbQuota = value
    End Sub

    Public Overrides Sub Serialize(ByVal bw As System.IO.BinaryWriter, ByVal tag As LicenseInfo.SerializationTag)
        ' The state is recomputed on each call, so serialized data reflects today's date.
        m_state = GetLincenseState()
        MyBase.Serialize(bw, tag)
    End Sub
End Class
