' Keeps a stream-cached collection of assembly entries on top of StreamBasedInfos. The collection
' supplies the cache file path, the required cache version and a factory for items, and its typed
' accessors cast results from the base class to AssemblyInfo. Each AssemblyInfo stores only a name
' and a description, written and read as two strings in the same order, while ReadValues and the
' insert hooks do nothing.
Imports System.IO
Imports OblaTec.BW2Browser.Tools

Namespace Infos

  Public Class AssemblyInfos
    Inherits StreamBasedInfos

    ''' <summary>
    ''' Returned to the base class through CacheVersionRequired.
    ''' </summary>
    Private Shared CacheVersion As Int64 = 3

    Friend Sub New(Portal As Portal)
      MyBase.New(Portal)
    End Sub

    Protected Overrides ReadOnly Property CacheVersionRequired As Long
      Get
        Return CacheVersion
      End Get
    End Property

    Default Public Overloads ReadOnly Property Item(ID As Long) As AssemblyInfo
      Get
        Return CType(MyBase.Item(ID), AssemblyInfo)
      End Get
    End Property

    Default Public Overloads ReadOnly Property Item(GUID As String) As AssemblyInfo
      Get
        Return CType(MyBase.Item(GUID), AssemblyInfo)
      End Get
    End Property

    Public Overloads Function GetItem(Index As Integer) As AssemblyInfo
      Return CType(MyBase.GetItem(Index), AssemblyInfo)
    End Function

    ''' <summary>
    ''' Path comes from the base class; the cache file is "Cache\Assemblies" below it.
    ''' </summary>
    Protected Overrides ReadOnly Property Filename As String
      Get
        Return Path & "\Cache\Assemblies"
      End Get
    End Property

    Protected Overrides Function CreateItem(ID As Long, GUID As String, Version As Long) As StreamBasedInfo
      Return New AssemblyInfo(Me, ID, GUID, Version)
    End Function

    Protected Overrides Sub OnAdd(SBI As StreamBasedInfo)

    End Sub

    Protected Overrides Sub BeforeInsert(SBI As StreamBasedInfo)

    End Sub

    Protected Overrides Sub AfterInsert(SBI As StreamBasedInfo)

    End Sub

  End Class

  Public Class AssemblyInfo
    Inherits StreamBasedInfo

    Private m_Description As String
    Private m_Name As String

    Friend Sub New(Infos As AssemblyInfos, ID As Long, GUID As String, Version As Long)
      MyBase.New(Infos, ID, GUID, Version)
    End Sub

    Friend Sub New(Infos As AssemblyInfos)
      MyBase.New(Infos)
    End Sub

    Protected Overrides Sub ReadValues(tb() As Table)

    End Sub

    ''' <summary>
    ''' Nothing values are written as "" so that OnReadFromStream always finds two strings, name
    ''' first.
    ''' </summary>
    Protected Overrides Sub OnWriteToStream(bw As BinaryWriter)
      If m_Name Is Nothing Then
        bw.Write("")
      Else
        bw.Write(m_Name)
      End If
      If m_Description Is Nothing Then
        bw.Write("")
      Else
        bw.Write(m_Description)
      End If
    End Sub

    Protected Overrides Sub OnReadFromStream(br As BinaryReader)
      m_Name = br.ReadString
      m_Description = br.ReadString
    End Sub

  End Class

End Namespace
