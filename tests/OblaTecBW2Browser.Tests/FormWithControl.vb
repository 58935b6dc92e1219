Imports System.Reflection
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools

''' <summary>
''' A new item of a business object whose form layout holds one control of a given type, shown as
''' the client shows it behind the login (LoggedInPortal): the client's control registry knows the
''' controls of the assemblies beside the test, the layout is the one the portal's configuration
''' update sends.
''' </summary>
Friend Module FormWithControl

    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
    Private Const SolutionGuid As String = "b7e5a0c2-0017-4e11-9d1f-5a2f0e7c1d00"
    Private m_Count As Integer

    Friend Function Row(ParamArray nameValues As Object()) As Table
        Dim t As New Table()
        For i = 0 To nameValues.Length - 1 Step 2
            t.Columns.Add(CStr(nameValues(i)), If(TypeOf nameValues(i + 1) Is Integer, DataTypeEnum.tInteger,
                                                If(TypeOf nameValues(i + 1) Is Byte(), DataTypeEnum.tByteArray, DataTypeEnum.tString)))
        Next
        t.Rows.Add(1)
        For i = 0 To nameValues.Length - 1 Step 2
            t.SetValue(0, CStr(nameValues(i)), nameValues(i + 1))
        Next
        Return t
    End Function

    ''' <summary>A configuration record as the portal's configuration update sends it.</summary>
    Friend Sub Configure(infos As Object, id As Long, guid As String, values As Table, Optional files As Table = Nothing)
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        bw.Write(id) : bw.Write(guid) : bw.Write(1L)
        For Each t In {values, files, Nothing, Nothing, Nothing, Nothing}
            bw.Write(If(t Is Nothing, 0, 1))
            If t IsNot Nothing Then bw.Write(0) : t.WriteToBinaryWriter(bw)
        Next
        bw.Flush()
        ms.Position = 0
        infos.GetType().GetMethods(Flags).First(Function(m) m.Name = "Update" AndAlso m.GetParameters().Length = 1).Invoke(infos, {New BinaryReader(ms)})
    End Sub

    ''' <summary>
    ''' A form layout as the layout designer stores it (version 19: sizable, with tool bar, menu and
    ''' status bar): with a control type, one container holding one control named "Control1" of
    ''' the type, 600 x 400 (the control in its oldest stream version); with Nothing, no containers.
    ''' </summary>
    Friend Function Layout(controlType As String) As Byte()
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        bw.Write(19) : bw.Write(If(controlType Is Nothing, 0, 1))
        For Each b In {True, True, False, True, True, True, True, True, False}
            bw.Write(b)
        Next
        bw.Write(CByte(0)) : bw.Write("")
        For Each n In {800, 600, 400, 300}
            bw.Write(n)
        Next
        bw.Write("") : bw.Write("") : bw.Write("")
        bw.Write(False)
        If controlType IsNot Nothing Then
            ' The container (version 4: in the platform and the web, no pattern), its page (version 3:
            ' no caption, no roles) with one control: its type, then the control's own stream.
            bw.Write(4) : bw.Write(True) : bw.Write(True) : bw.Write(False)
            bw.Write(3) : bw.Write("") : bw.Write(CByte(0)) : bw.Write(0)
            bw.Write(1) : bw.Write(controlType)
            bw.Write(0) : bw.Write(0) : bw.Write("Control1") : bw.Write(True)
            For i = 1 To 4 : bw.Write(False) : Next
            For i = 1 To 4 : bw.Write(0) : Next
            For i = 1 To 4 : bw.Write(False) : Next
            For i = 1 To 4 : bw.Write(0.0) : Next
            For Each n In {0, 0, 600, 400, 0}
                bw.Write(n)
            Next
        End If
        For i = 1 To 5
            bw.Write(False)
        Next
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' What the client's start does after the login: a LoginItem as the start item, the assemblies of
    ''' its folder (here the parts beside the test) loaded with their Startups run, the skin, the
    ''' user's folders.
    ''' </summary>
    Friend Sub StartClient(p As Portal)
        Dim app = p.Application
        GetType(OblaTec.BW2Browser.Application).GetField("m_StartItem", Flags).SetValue(app, Activator.CreateInstance(GetType(BusinessObjects.LoginItem), Flags, Nothing, {app}, Nothing))
        For Each file In Directory.GetFiles(Path.GetDirectoryName(GetType(FormWithControl).Assembly.Location), "*.dll")
            If Path.GetFileName(file).StartsWith("xunit") OrElse file.EndsWith(".Tests.dll") Then Continue For
            GetType(BusinessObjects.BusinessItems).GetMethod("ExtractFile", Flags).Invoke(app.BusinessItems(), {file, 2, StreamWriter.Null})
            GetType(Forms.Controls).GetMethod("ExtractFile", Flags).Invoke(app.Controls, {file})
        Next
        OblaTec.BW2Browser.Skin.BW2Skin.Instance.InitComplete()
        Directory.CreateDirectory(p.UserPath & "Streams")
        Directory.CreateDirectory(p.TempPath)
    End Sub

    ''' <summary>The new item, shown in its form; its host holds the control as "Control1".</summary>
    Friend Function Show(controlType As String) As BusinessObjects.BusinessItem
        Dim p = LoggedInPortal.Begin()
        Dim app = p.Application
        If app.StartItem Is Nothing Then
            StartClient(p)
            Configure(p.ConfigurationInfo.BusinessSolutionInfos, 17000, SolutionGuid, Row("Type", 0, "ManagingPortalGUID", "", "Name", "Test"))
        End If
        ' The licence the login receives (no module of its own for the test's business object).
        Using ms As New MemoryStream()
            Call New LicenseInfo().Serialize(New BinaryWriter(ms), LicenseInfo.SerializationTag.ObjectMapping)
            ms.Position = 0
            ClientLicenseChecker.Initialize(New BinaryReader(ms))
        End Using
        ' The portal's filter business objects (full and compact filter toolbar), known at login.
        LoggedInPortal.Known("e8402f4b-5e39-41cc-b8a0-2884ba79238e", 9001)
        LoggedInPortal.Known("4c006c20-01a8-4682-91ca-6785475781e4", 9002)
        m_Count += 1
        Dim boid As Long = 17000 + m_Count
        Dim boGuid As String = "b7e5a0c2-0017-4e11-9d1f-" & boid.ToString("000000000000")
        Configure(p.ConfigurationInfo.BusinessObjectInfos, boid, boGuid,
                  Row("BusinessSolutionGUID", SolutionGuid, "BrowserClass", "", "CacheDefaultFormatShort", "",
                      "CacheDefaultFormatMedium", "", "CacheDefaultFormatLong", "", "CachedProperties", "", "CacheFilter", "", "Code", "Test" & boid, "ItemTables", ""),
                  Row("Layout", Layout(controlType)))
        Dim item = p.CreateItem(boGuid)
        item.Show()
        Return item
    End Function
End Module
