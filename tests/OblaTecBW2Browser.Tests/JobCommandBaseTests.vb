Imports System.Collections.Specialized
Imports OblaTec.BW2Browser.JobEngine

Public Class JobCommandBaseTests

    <Fact>
    Public Sub ConfigParams_ParamWithoutName_FailsOnEveryRead()
        Dim portal = LoggedInPortal.Begin()
        ' The job and job command business objects, which Init looks up.
        LoggedInPortal.Known("5cf47ac8-af95-444e-a1d5-f4a0a47a9e19", 92L)
        LoggedInPortal.Known("10509df5-f1d5-493a-bc52-c3dc88eb8e35", 93L)
        Dim job As New JobCommandBase()
        job.Init(portal, 1, 1, "", False, "<Config><Param>5</Param></Config>", New NameValueCollection)
        Assert.Throws(Of BW2Exception)(Function() job.ConfigParams)
        ' A second read must not give an empty collection, which would make callers use defaults.
        Assert.Throws(Of BW2Exception)(Function() job.GetConfigValue("RunEvery", "1"))
    End Sub

End Class
