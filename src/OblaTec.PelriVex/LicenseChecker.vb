Imports OblaTec.BW2Global
Imports OblaTec.PelriVex.Transactions

Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml.Linq
Imports System.Reflection

''' <summary>
''' The class being used for initialization, checking and retrieval of the license.
''' </summary>
Public NotInheritable Class LicenseChecker

    Private Shared m_instance As LicenseChecker

    ''' <summary>
    ''' Initializes the license check instance and verifies the license.
    ''' </summary>
    ''' <remarks>To be called once on server startup.</remarks>
    Public Shared Sub Initialize(app As Application, sg As StorageGroup)
        ' Same lock as ReplaceLicense and RemoveLicense, so instance swaps never interleave. Once
        ' an instance exists, later calls do nothing.
        SyncLock GetType(LicenseChecker)
            If m_instance Is Nothing Then
                Try
                    m_instance = New LicenseChecker()
                    ' Licence problems are mostly caught inside LoadFromXml and recorded as a
                    ' state. This catch handles exceptions that escape it, such as database read
                    ' failures.
                    m_instance.LoadFromXml(app, sg)
                Catch ex As Exception
                    BW2Global.Application.logError("Failed to initialize license checker: " & ex.Message)
                    ' Resetting to Nothing makes Instance throw and lets a later Initialize retry.
                    m_instance = Nothing
                End Try
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Gets the instance of the license checker.
    ''' </summary>
    Public Shared ReadOnly Property Instance As LicenseChecker
        Get
            ' Also reached after a failed Initialize.
            If m_instance Is Nothing Then
                Throw New InvalidOperationException("Attempt to access license checker instance before it has been initialized.")
            End If

            Return m_instance
        End Get
    End Property

    Private Sub New()
        licInfo = New ServerLicenseInfo()
    End Sub

    Public ReadOnly Property LicenseInfo As ServerLicenseInfo
        Get
            Return licInfo
        End Get
    End Property

    Private licInfo As ServerLicenseInfo

    ''' <summary>
    ''' Returns whether a valid license is currently in place.
    ''' </summary>
    Public Function IsLicenseValid() As Boolean
        ' A licence in its grace period still counts as valid.
        Select Case licInfo.GetLincenseState()
            Case LicenseState.Valid, LicenseState.InGracePeriod
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Returns true if the current license state has a permanent error (e.g. bad portal or invalid signature)
    ''' which could not have happened after a valid license was supplied. This is used for example to reject
    ''' 'Add Object' requests on such portals.
    ''' </summary>
    Public Function HasPermanentError() As Boolean
        Return licInfo.PermanentErrorState <> LicenseState.Valid
    End Function

    ''' <summary>
    ''' Let's the specified session 'lease' a module, i.e. start using it. If the lease is successful, it marks the module
    ''' as inuse, which prevents it from being configured and deleted until the session releases the module.
    ''' </summary>
    ''' <param name="app">The application.</param>
    ''' <param name="sess">The session which wants to lease the module.</param>
    ''' <param name="moduleId">The module id of the module being leased.</param>
    ''' <returns>LicenseLeaseStatus.Granted on success, an error based status otherwise.</returns>
    Public Function LeaseModule(app As Application, sess As Session, moduleId As Integer) As LicenseLeaseStatus
        ' The storage group is closed even if the lease throws.
        Dim sg As StorageGroup = app.GetSystemStorageGroup(sess, True)
        Try
            Return LeaseModule(sg, sess, moduleId)
        Finally
            sg.Close()
        End Try
    End Function

    ''' <summary>
    ''' Let's the specified session 'lease' a module, i.e. start using it. If the lease is successful, it marks the module
    ''' as inuse, which prevents it from being configured and deleted until the session releases the module.
    ''' </summary>
    ''' <param name="sg">The storage group.</param>
    ''' <param name="sess">The session which wants to lease the module.</param>
    ''' <param name="moduleId">The module id of the module being leased.</param>
    ''' <returns>LicenseLeaseStatus.Granted on success, an error based status otherwise.</returns>
    Public Function LeaseModule(sg As StorageGroup, sess As Session, moduleId As Integer) As LicenseLeaseStatus
        Dim rv As LicenseLeaseStatus = LicenseLeaseStatus.Unknown

        ' A permanent licence error returns Unknown rather than Denied, so callers can tell a
        ' broken licence from an exhausted or ungranted module.
        If HasPermanentError() Then
            Return rv
        End If

        ' Modules without a Grant in the licence fail here, before any database access.
        If Not licInfo.PurchasedModuleCals.ContainsKey(moduleId) Then
            Return LicenseLeaseStatus.Denied
        End If

        ' If this session already holds the module, no second row is inserted and AlreadyLeased
        ' is returned, so repeated leases by one session take only one seat.
        Dim dr As IDataReader = sg.GetDataReader("SELECT LicenseLease_Date FROM tbw2LicensesLeases WHERE " & "LicenseLease_Module_Number = @1 AND LicenseLease_Session_Guid = @2", moduleId, sess.GUID)
        If dr.Read() Then
            rv = LicenseLeaseStatus.AlreadyLeased
            Dim associatedWithSessionDate = dr.GetDateTime(0)
            BW2Global.Application.logError(String.Format("Session {0} leased module {1} that is already leased to the session. Existing lease: {2}, new lease: {3}", sess.m_UserName, moduleId, associatedWithSessionDate.ToString("yyyy-MM-dd HH:mm:ss"), Date.Now.ToString("yyyy-MM-dd HH:mm:ss")))
        End If

        sg.CloseDataReader()

        If rv = LicenseLeaseStatus.Unknown Then
            ' Seat check and insert go to the database as one batch, capped by the purchased count
            ' from the licence (an integer, concatenated into the SQL). With 5 seats and 5
            ' existing leases no row is inserted, AffectedRowCount is 0 and the result is Denied.
            Dim leaseIfUnderCalCmd = "IF (SELECT COUNT(*) FROM tbw2LicensesLeases WHERE LicenseLease_Module_Number = @1) < " & licInfo.PurchasedModuleCals(moduleId) & vbCrLf & "BEGIN" & vbCrLf & "  INSERT INTO tbw2LicensesLeases (LicenseLease_Module_Number, LicenseLease_Session_Guid) VALUES (@1, @2)" & vbCrLf & "END"

            sg.Execute(leaseIfUnderCalCmd, StorageRestriction.Unrestricted, moduleId, sess.GUID)
            If sg.AffectedRowCount > 0 Then
                rv = LicenseLeaseStatus.Granted
            Else
                rv = LicenseLeaseStatus.Denied
            End If
        End If

        Return rv
    End Function

    ''' <summary>
    ''' Let's the specified session 'release' a module, i.e. give it back so that other sessions can use it.
    ''' If the release is successful, it marks the module as no longer inuse.
    ''' </summary>
    ''' <param name="app">The application.</param>
    ''' <param name="sess">The session which wants to release the module.</param>
    ''' <param name="moduleId">The module id of the module being released.</param>
    ''' <returns>LicenseLeaseStatus.Released on success, an error based status otherwise.</returns>
    Public Function ReleaseModule(app As Application, sess As Session, moduleId As Integer) As LicenseLeaseStatus
        Dim rv As LicenseLeaseStatus = LicenseLeaseStatus.Unknown

        If HasPermanentError() Then
            Return rv
        End If

        Dim sg As StorageGroup = app.GetSystemStorageGroup(sess, True)
        Try
            ' Zero deleted rows means the session held no lease. That is logged and reported as
            ' AlreadyReleased, not thrown.
            sg.Execute("DELETE FROM tbw2LicensesLeases WHERE LicenseLease_Module_Number = @1 AND LicenseLease_Session_Guid = @2", StorageRestriction.Unrestricted, moduleId, sess.GUID)
            If sg.AffectedRowCount > 0 Then
                rv = LicenseLeaseStatus.Released
            Else
                BW2Global.Application.logError(String.Format("Session {0} released module {1} that has not beed leased to it.", sess.m_UserName, moduleId))
                rv = LicenseLeaseStatus.AlreadyReleased
            End If
        Finally
            sg.Close()
        End Try

        Return rv
    End Function

    ''' <summary>
    ''' Replaces the current license with a new one.
    ''' </summary>
    ''' <param name="app">The application.</param>
    ''' <param name="sess">The session which wants to replace the license.</param>
    ''' <param name="licXml">The new license file as XML string.</param>
    ''' <returns>LicenseState.Invalid on failure, the new license state of the server otherwise.</returns>
    Public Function ReplaceLicense(app As Application, sess As Session, licXml As String) As LicenseState
        Dim rv As LicenseState

        Dim sg = app.GetSystemStorageGroup(sess, True)
        Try
            ' The candidate licence is fully loaded and validated before anything changes. An
            ' invalid licence leaves the current instance and the stored XML untouched, but its
            ' state is still returned.
            SyncLock GetType(LicenseChecker)
                Dim newLicChecker = New LicenseChecker()
                newLicChecker.LoadFromXml(app, sg, licXml)
                If newLicChecker.IsLicenseValid() Then
                    ' Stored as UTF-8 bytes, the same encoding LoadFromXml decodes on startup. The
                    ' update has no WHERE clause, so every row gets the licence.
                    sg.Execute("UPDATE tbw2PortalInfo SET PortalInfo_Stream = @1", StorageRestriction.Unrestricted, Encoding.UTF8.GetBytes(licXml))
                    m_instance = newLicChecker
                End If

                rv = newLicChecker.LicenseInfo.GetLincenseState()
            End SyncLock
        Finally
            sg.Close()
        End Try

        Return rv
    End Function

    ''' <summary>
    ''' Removes the currently installed license.
    ''' </summary>
    ''' <param name="app">The application.</param>
    ''' <param name="sess">The session which wants to remove the license.</param>
    Public Sub RemoveLicense(app As Application, sess As Session)
        Dim sg = app.GetSystemStorageGroup(sess, True)
        Try
            SyncLock GetType(LicenseChecker)
                Dim newLicChecker = New LicenseChecker()
                ' Clearing the stream makes the next startup take the empty-licence path and load
                ' as Invalid. The running instance is replaced by one that never loaded a licence.
                sg.Execute("UPDATE tbw2PortalInfo SET PortalInfo_Stream = NULL")
                m_instance = newLicChecker
            End SyncLock
        Finally
            sg.Close()
        End Try
    End Sub

    Private Sub LoadFromXml(app As Application, sg As StorageGroup)
        Dim licXml As String = Nothing
        Dim dr As IDataReader = sg.GetDataReader("SELECT PortalInfo_Stream FROM tbw2PortalInfo")
        Try
            ' No row or a NULL column leaves licXml Nothing, which is treated as no licence.
            If dr.Read() AndAlso Not dr.IsDBNull(0) Then
                licXml = Encoding.UTF8.GetString(CType(dr.GetValue(0), Byte()))
            End If
        Catch ex As Exception
            BW2Global.Application.log(ex.Message)
        Finally
            sg.CloseDataReader()
        End Try

        If String.IsNullOrEmpty(licXml) Then
            BW2Global.Application.log("Failed to load license from the database. License string is null.")
            ' The server MAC is recorded even when no licence is stored.
            Me.LicenseInfo.PermanentErrorState = LicenseState.Invalid
            Me.LicenseInfo.SetServerMacAddress(GetServerMacAddress())
        Else
            LoadFromXml(app, sg, licXml)
        End If
    End Sub

    Private Sub LoadFromXml(app As Application, sg As StorageGroup, licXml As String)
        ' Starts as Unknown. Any exception below sets Invalid, and only the final MAC and portal
        ' checks can set Valid.
        Me.LicenseInfo.PermanentErrorState = LicenseState.Unknown

        Try
            Me.LicenseInfo.SetServerMacAddress(GetServerMacAddress())

            ' Load license file.
            Dim doc As XDocument = XDocument.Parse(licXml)
            ' Only a Properties element whose parent is License is accepted.
            Dim licProperties As XElement = doc.Descendants("Properties").FirstOrDefault(Function(p) p.Parent IsNot Nothing AndAlso p.Parent.Name = "License")
            If licProperties Is Nothing Then
                Throw New InvalidDataException("Properties element is missing in the license")
            End If

            ' Verify signature.
            Try
                Dim licSignature As XElement = doc.Descendants("Signature").FirstOrDefault()
                If licSignature Is Nothing Then
                    Throw New InvalidDataException("Signature element is missing in the license")
                End If

                If String.IsNullOrEmpty(licSignature.Value) Then
                    Throw New InvalidDataException("Signature element is empty in the license")
                End If

                ' The signature is stored as hex, e.g. "0AFF" becomes {&H0A, &HFF}.
                Dim signedHash As Byte() = Hex2Bytes(licSignature.Value)

                Dim cert As X509Certificate2 = Nothing
                ' The verification key comes from a certificate embedded as an assembly resource.
                Using resStream = Assembly.GetExecutingAssembly().GetManifestResourceStream("OblaTec.PelriVex.NortavexPrimeLicensePublicKey.cer")
                    Dim certData = New Byte(resStream.Length) {}
                    resStream.Read(certData, 0, certData.Length)
                    cert = New X509Certificate2(certData)
                End Using

                ' We need to use our own serializer here - .NET serializer encodes characters like > and it mangles them during parsing and validation
                ' (passing a character into the constructor of XmlTextWriter works, but it's internal).
                Dim rsa = CType(cert.PublicKey.Key, RSACryptoServiceProvider)
                Dim xpathdoc As Xml.XPath.XPathDocument = New Xml.XPath.XPathDocument(New StringReader(licXml))
                ' The signature covers only the inner XML of License/Properties, as ASCII bytes
                ' with a SHA-1 hash. Any change inside Properties, whitespace included, breaks
                ' verification, while content outside Properties is not covered.
                Dim licPropertiesXml As String = xpathdoc.CreateNavigator().SelectSingleNode("//License/Properties").InnerXml
                Dim result As Boolean = rsa.VerifyData(Encoding.ASCII.GetBytes(licPropertiesXml), New System.Security.Cryptography.SHA1CryptoServiceProvider(), signedHash)
                If Not result Then
                    Throw New InvalidDataException("The signature doesn't match.")
                End If
            Catch ex As Exception
                ' Inner errors are rewrapped with a signature prefix and reach the outer catch,
                ' which sets Invalid.
                Throw New IO.InvalidDataException("Signature validation failed: " & ex.Message)
            End Try
            ' Validate the license.
            Me.LicenseInfo.SetLicensePortalGuid(New Guid(AssertAndRetrieveElement(licProperties, "Portal-GUID")))
            Me.LicenseInfo.SetLicenseMacAddress(AssertAndRetrieveElement(licProperties, "MAC-Address"))
            ' Invariant culture keeps date parsing independent of the server's locale.
            Me.LicenseInfo.SetValidFrom(DateTime.Parse(AssertAndRetrieveElement(licProperties, "ValidFrom"), System.Globalization.CultureInfo.InvariantCulture))
            Me.LicenseInfo.SetValidTo(DateTime.Parse(AssertAndRetrieveElement(licProperties, "ValidTo"), System.Globalization.CultureInfo.InvariantCulture))
            ' Required elements throw when missing. Values use VB conversion, so "True" or "true"
            ' both convert.
            Me.LicenseInfo.SetGracePeriodDays(CType(AssertAndRetrieveElement(licProperties, "WaitingPeriod"), Integer))
            Me.LicenseInfo.SetDevelopmentAllowed(CType(AssertAndRetrieveElement(licProperties, "DevelopmentAllowed"), Boolean))

            Dim stringRes As String = Nothing
            ' Quota elements are optional. A missing one is stored as 0.
            If TryRetrieveElement(licProperties, "DatabaseQuotaMb", stringRes) Then
                Me.LicenseInfo.SetDatabaseQuota(CType(stringRes, Integer))
            Else
                Me.LicenseInfo.SetDatabaseQuota(0)
            End If

            If TryRetrieveElement(licProperties, "DatabaseGraceQuotaMb", stringRes) Then
                Me.LicenseInfo.SetDatabaseGraceQuota(CType(stringRes, Integer))
            Else
                Me.LicenseInfo.SetDatabaseGraceQuota(0)
            End If

            ' Establish a module <-> random generated string in the object database.
            ' This information is stored both in the database and as an XML attribute in the license file so that we can verify it.
            Dim moduleConfigToModuleIdMap As Dictionary(Of String, Int32) = (From o In licProperties.Descendants("Object") Select New With {Key .Guid = o.Value, Key .ModuleId = CType(o.Parent.Parent.Attribute("id"), Int32)}).ToDictionary(Function(x) x.Guid, Function(x) x.ModuleId)

            Dim guidKeys As Object() = moduleConfigToModuleIdMap.Keys.ToArray()
            Dim paramNames As New List(Of String)()
            ' One parameter per GUID, e.g. 3 GUIDs give "IN (@1,@2,@3)".
            For paramIdx As Integer = 1 To guidKeys.Length
                paramNames.Add("@" & paramIdx)
            Next

            Dim query As String = "SELECT Item_ID, Item_Guid FROM tbw2Items WHERE Item_Guid IN ("
            query += Join(paramNames.ToArray(), ",")
            query += ")"

            Me.LicenseInfo.ObjectToModuleMapping.Clear()
            Dim dr = sg.GetDataReader(query, guidKeys)
            Try
                While dr.Read()
                    Dim objectId As Int64 = dr.GetInt32(0)
                    Dim randomId As Guid = dr.GetGuid(1)
                    ' Lookup uses Guid.ToString(), the lowercase hyphenated form, so Object text
                    ' in the licence must match that exact form or a KeyNotFoundException turns
                    ' the load into Invalid.
                    Dim randomIdGuid As String = randomId.ToString()

                    ' Verify with the configuration information in the XML file.
                    Dim moduleId As Int32 = moduleConfigToModuleIdMap(randomIdGuid)
                    ' Add throws if two licence GUIDs resolve to the same item id.
                    Me.LicenseInfo.ObjectToModuleMapping.Add(objectId, moduleId)
                End While
            Finally
                sg.CloseDataReader()
            End Try

            ' Load purchased modules.
            Me.LicenseInfo.RoleToModuleMapping.Clear()
            Me.LicenseInfo.PurchasedModuleCals.Clear()
            ' A module granted twice, or a Grant missing either attribute, throws and the licence
            ' loads as Invalid.
            Dim purchasedMCals = (From g In licProperties.Descendants("Grant") Select New With {Key .ModuleId = CType(g.Attribute("module").Value, Integer), Key .ConcurrentUsers = CType(g.Attribute("concurrentUsers").Value, Integer)}).ToDictionary(Function(x) x.ModuleId, Function(x) x.ConcurrentUsers)
            For Each md In purchasedMCals
                Me.LicenseInfo.PurchasedModuleCals.Add(md.Key, md.Value)
            Next

            ' Verify portal guid.
            Dim storedPortalGuid As Guid = Guid.Empty

            query = "SELECT Item_Guid FROM tbw2PortalInfo JOIN tbw2Items ON Item_ID = PortalInfo_ID"
            dr = sg.GetDataReader(query)
            Try
                ' Only the first row's GUID is used as the stored portal GUID.
                While dr.Read()
                    Dim storedGuid As Guid = dr.GetGuid(0)
                    If storedPortalGuid <> Guid.Empty Then
                        BW2Global.Application.logError(String.Format("License validation failed. Licensed portal: {0}, effective: {1}", storedGuid))
                    Else
                        storedPortalGuid = storedGuid
                    End If
                End While
            Finally
                sg.CloseDataReader()
            End Try

            ' MAC is checked before the portal, so only the first mismatch is reported. Valid
            ' needs both to match.
            If Not IsMatchingMacAddress(Me.LicenseInfo.LicenseMacAddress) Then
                BW2Global.Application.logError(String.Format("License validation failed. Licensed mac: {0}, effective: {1}", Me.LicenseInfo.LicenseMacAddress, Me.LicenseInfo.ServerMacAddress))
                Me.LicenseInfo.PermanentErrorState = LicenseState.InvalidMacAddress
            ElseIf Me.LicenseInfo.LicensePortalGuid <> storedPortalGuid Then
                BW2Global.Application.logError(String.Format("License validation failed. Licensed portal: {0}, effective: {1}", Me.LicenseInfo.LicensePortalGuid, storedPortalGuid))
                Me.LicenseInfo.PermanentErrorState = LicenseState.InvalidPortalGuid
            Else
                BW2Global.Application.log("License validation successful. No permanent errors.")
                Me.LicenseInfo.PermanentErrorState = LicenseState.Valid
            End If
        Catch ex As Exception
            Me.LicenseInfo.PermanentErrorState = LicenseState.Invalid

            BW2Global.Application.logError("Failed to load license: " & ex.Message)
            BW2Global.Application.logError(ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Throws InvalidDataException so a missing required element ends the load as Invalid.
    ''' </summary>
    Private Shared Function AssertAndRetrieveElement(licProperties As XElement, name As String) As String
        Dim element As XElement = licProperties.Element(name)
        If element Is Nothing Then
            Throw New InvalidDataException(String.Format("Missing element in the license file: {0}", name))
        End If

        Return element.Value
    End Function

    Private Shared Function TryRetrieveElement(licProperties As XElement, name As String, ByRef result As String) As Boolean
        Dim element As XElement = licProperties.Element(name)
        If element Is Nothing Then
            result = Nothing
            Return False
        Else
            result = element.Value
            Return True
        End If
    End Function

    ''' <summary>
    ''' Two uppercase hex digits per byte, e.g. {&amp;H0A, &amp;HFF} gives "0AFF".
    ''' </summary>
    Private Shared Function Bytes2Hex(data As Byte()) As String
        Dim hexBuilder As New StringBuilder()
        For strIdx As Integer = 0 To data.Length - 1
            hexBuilder.Append(data(strIdx).ToString("X2"))
        Next strIdx

        Return hexBuilder.ToString()
    End Function

    Private Shared Function Hex2Bytes(hex As String) As Byte()
        ' Odd lengths are rejected because every byte needs two digits.
        If (hex.Length Mod 2) <> 0 Then
            Throw New ArgumentException("The length of the hex string must be even.")
        End If

        Dim len As Integer = hex.Length / 2
        Dim raw As Byte() = New Byte(len - 1) {}
        Dim byteIdx As Integer

        For byteIdx = 0 To len - 1
            raw(byteIdx) = Convert.ToByte(hex.Substring(byteIdx * 2, 2), 16)
        Next byteIdx

        Return raw
    End Function

    Private Function IsMatchingMacAddress(macAddress As String) As Boolean
        ' A licence with no MAC address matches any server.
        If String.IsNullOrEmpty(macAddress) Then
            ' Empty mac address means any license is valid.
            Return True
        End If

        Dim NIC As NetworkInterface
        For Each NIC In NetworkInterface.GetAllNetworkInterfaces()
            ' Only Ethernet-type adapters are compared. Wireless, loopback and other types are
            ' ignored.
            If NIC.NetworkInterfaceType = NetworkInterfaceType.Ethernet OrElse NIC.NetworkInterfaceType = NetworkInterfaceType.Ethernet3Megabit OrElse NIC.NetworkInterfaceType = NetworkInterfaceType.FastEthernetFx OrElse NIC.NetworkInterfaceType = NetworkInterfaceType.FastEthernetT OrElse NIC.NetworkInterfaceType = NetworkInterfaceType.GigabitEthernet Then
                ' Both sides are normalised and compared case-insensitively, so
                ' "00-1A-2B-3C-4D-5E" matches "001a2b3c4d5e".
                If String.Compare(NormalizeMacAddress(NIC.GetPhysicalAddress().ToString()), NormalizeMacAddress(macAddress), True) = 0 Then
                    Return True
                End If
            End If
        Next NIC

        Return False
    End Function

    ''' <summary>
    ''' Returns an empty string when no Ethernet-type adapter exists. Matching uses all adapters,
    ''' not only this value.
    ''' </summary>
    Private Shared Function GetServerMacAddress() As String
        Dim rv As String = String.Empty

        Dim macs As New List(Of String)()
        Dim NIC As NetworkInterface
        For Each NIC In NetworkInterface.GetAllNetworkInterfaces()
            If NIC.NetworkInterfaceType = NetworkInterfaceType.Ethernet OrElse NIC.NetworkInterfaceType = NetworkInterfaceType.Ethernet3Megabit OrElse NIC.NetworkInterfaceType = NetworkInterfaceType.FastEthernetFx OrElse NIC.NetworkInterfaceType = NetworkInterfaceType.FastEthernetT OrElse NIC.NetworkInterfaceType = NetworkInterfaceType.GigabitEthernet Then
                macs.Add(NIC.GetPhysicalAddress().ToString())
            End If
        Next NIC

        If macs.Count > 0 Then
            ' Sorting makes the reported address independent of adapter enumeration order: the
            ' lowest string wins.
            macs.Sort()

            rv = macs(0)
        End If

        Return rv
    End Function

    Private Shared Function NormalizeMacAddress(macAddress As String) As String
        ' Strips the separators that common MAC notations use, leaving plain uppercase hex digits.
        macAddress = macAddress.ToUpperInvariant()
        macAddress = macAddress.Replace(" ", "")
        macAddress = macAddress.Replace("-", "")
        macAddress = macAddress.Replace(":", "")

        Return macAddress
    End Function
End Class
