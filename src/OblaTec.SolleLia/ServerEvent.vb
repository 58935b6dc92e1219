Imports System.IO
Namespace Global.OblaTec.BW2Global

''' <summary>
''' A fixed binary layout for one server event: WriteToStream and ReadFromStream must keep the same
''' field order and types, because the stream carries no field names, only each string's own length
''' prefix.
''' </summary>
Public Structure ServerEvent
    Public ServerEvent_ID As Long
    Public ServerEvent_Type_ID As Integer
    Public ServerEvent_Item_ID As Long
    Public ServerEvent_Item_BOID As Long
    Public ServerEvent_Source_ID As Long
    Public ServerEvent_Destination_ID As Long
    Public ServerEvent_Date As DateTime
    Public ServerEvent_Filter_Text As String
    Public ServerEvent_Session_ID As Long
    Public ServerEvent_Data As String

    ''' <summary>
    ''' The index order is not the stream order: index 1 is Item_ID while Type_ID is index 5, and
    ''' any index outside 0 to 9 returns the Integer 0 instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property Fields(ByVal index As Integer) As Object
        Get
            Select Case index
                Case 0
                    Return Me.ServerEvent_ID
                Case 1
                    Return Me.ServerEvent_Item_ID
                Case 2
                    Return Me.ServerEvent_Item_BOID
                Case 3
                    Return Me.ServerEvent_Source_ID
                Case 4
                    Return Me.ServerEvent_Destination_ID
                Case 5
                    Return Me.ServerEvent_Type_ID
                Case 6
                    Return Me.ServerEvent_Date
                Case 7
                    Return Me.ServerEvent_Filter_Text
                Case 8
                    Return Me.ServerEvent_Session_ID
                Case 9
                    Return Me.ServerEvent_Data
                Case Else
                    Return 0
            End Select
        End Get
    End Property

    Public Sub WriteToStream(ByVal w As BinaryWriter)
        w.Write(ServerEvent_ID)
        w.Write(ServerEvent_Type_ID)
        w.Write(ServerEvent_Item_ID)
        w.Write(ServerEvent_Item_BOID)
        w.Write(ServerEvent_Source_ID)
        w.Write(ServerEvent_Destination_ID)
        ' Only the Ticks are written, so the DateTime Kind is lost and the date comes back from
        ' ReadFromStream with Kind Unspecified.
        w.Write(ServerEvent_Date.Ticks)
        ' BinaryWriter.Write(String) throws on Nothing, so a missing text is written as an empty
        ' string; after a round trip, Nothing reads back as "".
        w.Write(If(ServerEvent_Filter_Text, [String].Empty))
        w.Write(ServerEvent_Session_ID)
        If ServerEvent_Data Is Nothing Then
            w.Write([String].Empty)
        Else
            w.Write(ServerEvent_Data)
        End If
    End Sub

    ''' <summary>
    ''' Reads in exactly the order written: an Int64 ID, an Int32 type, four Int64 ids, the date
    ''' ticks, a string, an Int64 session and a string.
    ''' </summary>
    Public Sub ReadFromStream(ByVal r As BinaryReader)
        ServerEvent_ID = r.ReadInt64()
        ServerEvent_Type_ID = r.ReadInt32()
        ServerEvent_Item_ID = r.ReadInt64()
        ServerEvent_Item_BOID = r.ReadInt64()
        ServerEvent_Source_ID = r.ReadInt64()
        ServerEvent_Destination_ID = r.ReadInt64()
        ServerEvent_Date = New DateTime(r.ReadInt64())
        ServerEvent_Filter_Text = r.ReadString()
        ServerEvent_Session_ID = r.ReadInt64()
        ServerEvent_Data = r.ReadString()
    End Sub
End Structure
End Namespace
