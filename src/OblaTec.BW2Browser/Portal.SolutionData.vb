Imports System.IO
Imports System.Collections.Specialized
Imports OblaTec
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports System.Collections.Generic
Imports OblaTec.BW2Browser.ChangeDetection
Imports OblaTec.BW2Browser.Filters


Partial Public Class Portal
    Implements IDisposable

#Region " ImportTableSkip "
    ''' <summary>
    ''' Reads one table block and discards it, leaving the reader just past the block. Every
    ''' read must match the writer's order, or the data that follows is misaligned.
    ''' </summary>
    Public Sub ImportTableSkip(ByVal br As System.IO.BinaryReader)
        Dim iBlock, iCount As Integer

        'Version of the file format
        Dim iVersion As Integer = br.ReadInt32   'Version 1 was without solution Guid
        ' Versions above 3 are rejected before any header string is consumed.
        If iVersion > 3 Then Throw New BW2SecurityException("Version not yet supported")
        br.ReadString()  'Description
        br.ReadString()  'Created By
        br.ReadString()  'Created Date
        br.ReadString()  'Business Object GUID
        Dim sBAGUID As String = If(iVersion > 1, br.ReadString(), "")   'Solution GUID

        Dim objFields As New Table
        Dim objValues As New Table
        Dim htCreateInstances As Hashtable = CollectionsUtil.CreateCaseInsensitiveHashtable
        Dim htClassGuids As New Hashtable


        'Create defined fileds in the BO
        objFields.CreateFromBinaryReader(br)


        'Create all BOValues
        objValues.CreateFromBinaryReader(br)

        'Fill the Hashtable with all instances and after that read all ClassGuids
        '(so classes are in the same sequence as the instances)
        iCount = br.ReadInt32 - 1
        ' A count of 0 gives iCount = -1, so the loop never runs. A repeated instance GUID,
        ' compared case-insensitively, overwrites the earlier class GUID.
        For iBlock = 0 To iCount
            Dim sInstanceGUID As String = br.ReadString
            Dim sClassGUID As String = br.ReadString
            htCreateInstances(sInstanceGUID) = sClassGUID
        Next

        'Read the checkpointGuid
        If iVersion > 2 Then
            Dim htCheckpointGuids As Hashtable = CollectionsUtil.CreateCaseInsensitiveHashtable
            Dim sInstanceGUID As String
            Dim sCheckPointGUID As String
            ' Only version 3 files carry this checkpoint section, so it must be read to reach
            ' the end of the block.
            iCount = br.ReadInt32
            For iBlock = 1 To iCount
                sInstanceGUID = br.ReadString
                sCheckPointGUID = br.ReadString
                htCheckpointGuids(sInstanceGUID) = sCheckPointGUID
            Next
        End If

    End Sub

    ''' <summary>
    ''' Writes the BO count, then each BO's GUID followed by its instances. BOs whose ID is a
    ''' key in DontExportHT are left out.
    ''' </summary>
    Private Sub ExportAllSolutionData(ByVal bw As System.IO.BinaryWriter, ByVal SolutionGuid As String, DontExportHT As Hashtable)
        Dim I As IEnumerator
        Dim objBO As BusinessObjectInfo
        Dim BOList As ArrayList = New ArrayList() 'Holds all BO infos to be exported

        'We only export (BO that are in the current solution), but we also export the BO that contain BOValues or Instances in this solution
        I = ConfigurationInfo.BusinessObjectInfos.GetEnumerator
        While I.MoveNext()
            objBO = CType(I.Current, BusinessObjectInfo)

            'We don't export deleted BO
            If DontExportHT.ContainsKey(objBO.ID) = False Then

                'We don't export BO if the given solutionGuid is the NoBusinessSolutionGuid
                If SolutionGuid <> "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7" OrElse
                                        objBO.BusinessSolutionGUID = SolutionGuid Then

                    If objBO.m_ExportDataStyle <> BusinessObjectInfo.ExportDataStyle.None Then
                        'To be exported is the current BO (in the BABW2).
                        'or the solution data of it is present and the Solutions is given (On import)
                        If objBO.BusinessSolutionGUID = SolutionGuid OrElse objBO.m_ExportSQLWhere <> "" OrElse objBO.GetSolutionGuidPropertyName <> "" Then
                            ' A BO is included if it belongs to the solution, has an export
                            ' SQL filter, or has a solution-GUID property.
                            BOList.Add(objBO)
                        End If
                    End If
                End If
            End If
        End While

        'Write the number of BO to be exported
        bw.Write(BOList.Count)
        ' The entries follow the enumeration order of BusinessObjectInfos and match the count
        ' just written.
        For Each objBO In BOList

            'Write the BO guid of the class to be exported
            bw.Write(objBO.GUID)

            'Write the Instances of this BO
            ExportAllItems(objBO, bw, "", SolutionGuid, Nothing)
        Next

    End Sub
#End Region


End Class
