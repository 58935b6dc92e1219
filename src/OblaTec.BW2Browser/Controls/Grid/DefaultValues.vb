' Keeps default grid values for each business object of the tree grid's current type, plus one
' shared set stored under a fixed key whose names cover the properties of every object involved.
' Setting Type prunes the table to the entries still relevant. It then adds entries for the new
' type's objects and rebuilds the shared set's names through FillUnionKeys and AddUnion. Each
' ObjectDefaultValues holds a name set that limits what is saved and a value table that reading
' replaces. ReadFromStream routes saved sets onto existing entries according to the current Type,
' so Type should be set before reading.
#Region "Imports"
Imports System.IO
Imports OblaTec.BW2Browser.Infos

#End Region

Namespace Controls.Grid

  Friend Class DefaultValues


    Private m_TG As TreeGrid
    Private m_Type As IBrowseable
    ''' <summary>
    ''' Maps a business-object GUID, or the union key, to its ObjectDefaultValues; a type change
    ''' that keeps nothing replaces it with an empty table.
    ''' </summary>
    Friend m_Objects As New Hashtable
    ''' <summary>
    ''' Key of the shared set whose names are the union of the property names of every object of the
    ''' current type.
    ''' </summary>
    Private m_DefValsUnionKey As String = "BW2UnionDefaultValues"

#Region "    Constructeur"
    Friend Sub New(ByVal TG As TreeGrid)
      m_TG = TG
    End Sub
#End Region

    Public ReadOnly Property DefaultValuesUnionKey() As String
      Get
        Return m_DefValsUnionKey
      End Get
    End Property

    Public Property Type() As IBrowseable
      Get
        Return m_Type
      End Get
      Set(ByVal value As IBrowseable)
        ' Setting the same instance again leaves the table untouched.
        If m_Type Is value Then Exit Property

        Dim OldType As IBrowseable = m_Type
        m_Type = value
        ' ObjToKeep collects the keys that survive the change; if it stays empty, the whole table
        ' is reset below.
        Dim ObjToKeep As New Hashtable
        If m_Type Is Nothing = False AndAlso m_Objects Is Nothing = False AndAlso m_Objects.Count > 0 Then
          If TypeOf m_Type Is BusinessObjectInfo Then
            Dim Type As BusinessObjectInfo = m_Type

            ' For a single object only the shared set is kept, but values already saved under the
            ' object's own GUID are first copied into it, overwriting shared values with the same
            ' name, so they survive the pruning.
            ObjToKeep(m_DefValsUnionKey) = m_DefValsUnionKey
            If m_Objects.ContainsKey(Type.GUID) Then
              Dim UnionValues As ObjectDefaultValues = m_Objects(m_DefValsUnionKey)
              Dim ValuesInType As ObjectDefaultValues = m_Objects(Type.GUID)
              For Each ValueKey As Object In ValuesInType.m_Values.Keys
                UnionValues.m_Values(ValueKey) = ValuesInType.m_Values.Item(ValueKey)
              Next
            End If
          ElseIf TypeOf m_Type Is BusinessObjectGroupInfo Then
            ' Going from a single object to a group keeps the old object's entry, along with the
            ' shared set, only when a shared set already exists.
            If TypeOf OldType Is BusinessObjectInfo Then
              'Old was BOInfo, new is BOGroupInfo
              If m_Objects.ContainsKey(m_DefValsUnionKey) Then
                ObjToKeep(OldType.GUID) = OldType.GUID
              End If
            Else
              'Old Was BOGroupInfo, new
              For Each BOGUID As String In Split(CType(m_Type, BusinessObjectGroupInfo).MembersGUID, ",")
                If m_Objects.ContainsKey(BOGUID) Then
                  ObjToKeep(BOGUID) = BOGUID
                End If
              Next
            End If

            ' Keeping any member entry also keeps the shared set.
            If ObjToKeep.Count > 0 Then
              ObjToKeep(m_DefValsUnionKey) = m_DefValsUnionKey
            End If
          End If 'If TypeOf m_Type Is BusinessObjectInfo
        End If
        'Suppression des objets inutiles
        If ObjToKeep.Count > 0 Then
          Dim Enum0 As IEnumerator
          ' Keys are gathered first and removed afterwards because a Hashtable cannot be changed
          ' while its keys are being enumerated.
          Dim KeysToRemove As New ArrayList
          Enum0 = m_Objects.Keys.GetEnumerator
          Do While Enum0.MoveNext
            Dim Key As String = Enum0.Current
            If ObjToKeep.ContainsKey(Key) = False Then
              KeysToRemove.Add(Key)
            End If
          Loop
          For i As Integer = 0 To KeysToRemove.Count - 1
            m_Objects.Remove(CStr(KeysToRemove(i)))
          Next
        Else
          m_Objects = New Hashtable
        End If

        If m_Type Is Nothing = False Then
          'On a maintenant éventuellement gardé les objets en commun avec m_Type.
          If TypeOf m_Type Is BusinessObjectInfo Then
            Dim Type As BusinessObjectInfo = m_Type
            ' For one object the union names are exactly its property names.
            Dim Union As Hashtable = FillUnionKeys(Type, Nothing)
            AddUnion(Union)
          ElseIf TypeOf m_Type Is BusinessObjectGroupInfo Then
            Dim Union As Hashtable = Nothing
            ' Members missing from the configuration are skipped and get neither an entry nor
            ' union names. Each present member has its entry created or its names extended by Add,
            ' and its property names are merged into the union; members with {X,Y} and {Y,Z} give
            ' {X,Y,Z}.
            For Each BOGUID As String In Split(CType(m_Type, BusinessObjectGroupInfo).MembersGUID, ",")
              If m_TG.Container.ControlDataProvider.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(BOGUID) Then
                Dim BO As BusinessObjectInfo = m_TG.Container.ControlDataProvider.Portal.ConfigurationInfo.BusinessObjectInfos(BOGUID)
                If ObjToKeep.ContainsKey(BO.GUID) Then
                  If m_Objects.ContainsKey(BO.GUID) = False Then
                    Add(BO)
                  End If
                Else
                  Add(BO)
                End If
                Union = FillUnionKeys(BO, Union)
              End If
            Next
            ' Union is still Nothing when no member exists, and AddUnion then does nothing.
            AddUnion(Union)
          End If
        End If
      End Set
    End Property
    'On ajoute l'objet dans la hashtable s'il n'existe pas déjà.
    Private Sub Add(ByVal BOInfo As BusinessObjectInfo)
      ' An existing entry only gains the names it lacks and keeps its values; a new entry starts
      ' with every property name and no values.
      Dim Names() As String = BOInfo.GetPropertyNames
      If m_Objects.ContainsKey(BOInfo.GUID) Then
        Dim Obj As ObjectDefaultValues = CType(m_Objects(BOInfo.GUID), ObjectDefaultValues)
        For i As Integer = 0 To Names.GetUpperBound(0)
          Dim Name As String = Names(i)
          With Obj.m_Names
            If Not .ContainsKey(Name) Then
              .Add(Name, Name)
            End If
          End With
        Next
      Else
        Dim Obj As New ObjectDefaultValues
        For i As Integer = 0 To Names.GetUpperBound(0)
          Dim Name As String = Names(i)
          Obj.m_Names.Add(Name, Name)
        Next
        m_Objects.Add(BOInfo.GUID, Obj)
      End If
    End Sub
    ''' <summary>
    ''' Starts a new table when Union is Nothing and otherwise adds to the one passed in, so calls
    ''' can be chained across several objects; each name is stored as both key and value.
    ''' </summary>
    Private Function FillUnionKeys(ByVal BOInfo As BusinessObjectInfo, ByVal Union As Hashtable) As Hashtable
      If Union Is Nothing Then
        Union = New Hashtable
      End If
      For Each Key As String In BOInfo.GetPropertyNames
        If Union.ContainsKey(Key) = False Then
          Union.Add(Key, Key)
        End If
      Next
      Return Union
    End Function
    ''' <summary>
    ''' Brings the shared set's names in line with Union by adding missing names and dropping
    ''' outside names together with their values; names {Y,Z} with a value for Z and a union {X,Y}
    ''' end as names {X,Y} with Z's value gone.
    ''' </summary>
    Private Sub AddUnion(ByVal Union As Hashtable)
      If Union Is Nothing = False Then
        If m_Objects.ContainsKey(m_DefValsUnionKey) Then
          Dim Obj As ObjectDefaultValues = CType(m_Objects(m_DefValsUnionKey), ObjectDefaultValues)
          For Each Key As Object In Union.Keys
            Dim Name As String = Union(Key)
            If Obj.m_Names.ContainsKey(Name) = False Then
              Obj.m_Names.Add(Name, Name)
            End If
          Next
          ' Removals are collected first since m_Names is being enumerated.
          Dim Supprs As New ArrayList
          For Each Name As String In Obj.m_Names.Keys
            Dim Value As String = Obj.m_Names(Name)
            If Union.ContainsKey(Value) = False Then
              Supprs.Add(Value)
            End If
          Next
          For i As Integer = 0 To Supprs.Count - 1
            Dim Value As String = Supprs.Item(i)
            Obj.m_Names.Remove(Value)
            If Obj.m_Values.ContainsKey(Value) Then
              Obj.m_Values.Remove(Value)
            End If
          Next
        Else
          ' Without a shared set yet, one is created holding the union names and no values.
          Dim Obj As New ObjectDefaultValues
          For Each Name As String In Union.Keys
            Dim Value As String = Union(Name)
            Obj.m_Names.Add(Value, Value)
          Next
          m_Objects.Add(m_DefValsUnionKey, Obj)
        End If
      End If
    End Sub

#Region "Stream"
    Friend Sub WriteToStream(ByVal bw As BinaryWriter)
      ' Layout: an Int32 version of 1, an Int32 entry count, then for each entry its key string
      ' followed by that entry's values.
      bw.Write(1)
      bw.Write(m_Objects.Count)
      For Each Entry As DictionaryEntry In m_Objects
        Dim KeyGUID As String = Entry.Key
        Dim OV As ObjectDefaultValues = Entry.Value
        bw.Write(KeyGUID)
        OV.WriteToStream(bw)
      Next
    End Sub
    Friend Sub ReadFromStream(ByVal br As BinaryReader)
      Dim Version As Integer = br.ReadInt32
      ' A version below 1 goes to the last branch, which expects a single value set with no key in
      ' front.
      If Version >= 1 Then
        Dim Nb As Integer = br.ReadInt32
        If TypeOf m_Type Is BusinessObjectInfo Then
          ' For a single object, a count of 1 means one keyed set and 2 means the shared set plus
          ' one object's set; any other count falls to the generic loop below.
          If Nb = 1 OrElse Nb = 2 Then
            Dim Key As String
            If Nb = 1 Then
              'lu un defaultgridvalues d'un objet : on affecte à l'union
              Key = br.ReadString
              ' A set saved under this object's GUID goes to the shared set when no entry exists
              ' under that GUID.
              If Key = m_Type.GUID AndAlso Not m_Objects.ContainsKey(Key) Then
                Key = Me.m_DefValsUnionKey
              End If
              ' Reading into an existing entry replaces its values, while a key with no entry is
              ' read into a new object that is not added to the table, which still moves the
              ' reader to the next entry.
              If m_Objects.ContainsKey(Key) Then
                Dim Old As ObjectDefaultValues = m_Objects(Key)
                ' An entry stored as Nothing is read into a new object that is not put back in the
                ' table.
                If Old Is Nothing Then
                  'on vire ce qu'il y avait avant
                  Old = New ObjectDefaultValues
                  Old.ReadFromStream(br, Version)
                Else
                  Old.ReadFromStream(br, Version)
                End If
              Else
                Dim Obj As New ObjectDefaultValues
                Obj.ReadFromStream(br, Version)
              End If
            Else
              'Nb=2 'Lu union & object : on met le union dans les valeurs par défaut
              '    et le Object dans les valeurs propres. 
              Dim CommonDefVals As ObjectDefaultValues = Nothing
              Dim UnionDefVals As ObjectDefaultValues = Nothing
              For i As Integer = 0 To Nb - 1
                'Problème : on doit faire attention à n'ajouter que les clés propres
                Dim KeyObject As String = br.ReadString
                ' The shared set is read into its existing entry when there is one; any other key
                ' is read apart into CommonDefVals.
                If KeyObject = m_DefValsUnionKey Then
                  If m_Objects.ContainsKey(KeyObject) Then
                    Dim Old As ObjectDefaultValues = m_Objects(KeyObject)
                    If Old Is Nothing Then
                      'on vire ce qu'il y avait avant
                      Old = New ObjectDefaultValues
                      Old.ReadFromStream(br, Version)
                    Else
                      Old.ReadFromStream(br, Version)
                    End If
                    UnionDefVals = Old
                  Else
                    Dim Obj As New ObjectDefaultValues
                    Obj.ReadFromStream(br, Version)
                    UnionDefVals = Obj
                  End If
                Else
                  'Ici : on ne met pas la clé dans valeurs par défaut communes mais à part : 
                  CommonDefVals = New ObjectDefaultValues 'pour utilisation ensuite à double-fin globale
                  CommonDefVals.ReadFromStream(br, Version)
                End If
              Next
              ' With both sets read, the object's values overwrite or extend the shared ones:
              ' shared {X=1} and object {X=2,Y=3} give {X=2,Y=3}.
              If CommonDefVals Is Nothing = False AndAlso UnionDefVals Is Nothing = False Then
                'on peut transférer CommonDefVals dans les valeurs de l'union : 
                Dim Enum0 As IEnumerator = CommonDefVals.m_Values.Keys.GetEnumerator
                While Enum0.MoveNext
                  Dim ValueKey As Object = Enum0.Current
                  If UnionDefVals.m_Values.ContainsKey(ValueKey) Then
                    UnionDefVals.m_Values(ValueKey) = CommonDefVals.m_Values(ValueKey)
                  Else
                    UnionDefVals.m_Values.Add(ValueKey, CommonDefVals.m_Values(ValueKey))
                  End If
                End While
              End If
            End If
          Else
            'Lecture de l'union de plusieurs objets ou bien de rien du tout.
            For i2 As Integer = 0 To Nb - 1
              ' Each saved set fills the entry with the same key; unknown keys are only read past.
              Dim KeyObject As String = br.ReadString
              If m_Objects.ContainsKey(KeyObject) Then
                Dim Old As ObjectDefaultValues = m_Objects(KeyObject)
                If Old Is Nothing Then
                  'on vire ce qu'il y avait avant
                  Old = New ObjectDefaultValues
                  Old.ReadFromStream(br, Version)
                Else
                  Old.ReadFromStream(br, Version)
                End If
              Else
                Dim Obj As New ObjectDefaultValues
                Obj.ReadFromStream(br, Version)
              End If
            Next
          End If
        Else
          'lecture du type union ou d'un objet non sélectionné par rapport au Type
          For i As Integer = 0 To Nb - 1
            ' When Type is a group or Nothing, each saved set fills the entry with the same key,
            ' and unknown keys are only read past.
            Dim KeyObject As String = br.ReadString
            If m_Objects.ContainsKey(KeyObject) Then
              Dim Old As ObjectDefaultValues = m_Objects(KeyObject)
              If Old Is Nothing Then
                'on vire ce qu'il y avait avant
                Old = New ObjectDefaultValues
                Old.ReadFromStream(br, Version)
              Else
                Old.ReadFromStream(br, Version)
              End If
            Else
              Dim Obj As New ObjectDefaultValues
              Obj.ReadFromStream(br, Version)
            End If
          Next
        End If
      Else
        'lecture d'une ancienne version
        Dim Obj As ObjectDefaultValues
        If TypeOf m_Type Is BusinessObjectInfo Then
          ' Item returns Nothing for a missing key. The shared set is then used, and a fresh
          ' object is read into only when neither exists.
          Obj = m_Objects.Item(m_Type.GUID)
          If Obj Is Nothing Then Obj = m_Objects.Item(m_DefValsUnionKey)
          If Obj Is Nothing Then
            Obj = New ObjectDefaultValues
            Obj.ReadFromStream(br, Version)
          Else
            Obj.ReadFromStream(br, Version)
          End If
        Else
          ' For any other Type the old single set is read into a new object that is not stored.
          Obj = New ObjectDefaultValues
          Obj.ReadFromStream(br, Version)
        End If
      End If
    End Sub
#End Region

  End Class

  ''' <summary>
  ''' Holds one set of defaults: m_Names lists the property names that may be saved, and m_Values
  ''' maps a name to its default text.
  ''' </summary>
  Friend Class ObjectDefaultValues

    Private m_Type As BusinessObjectInfo
    Friend m_Names As New Hashtable
    Friend m_Values As New Hashtable

    Public Sub New()
    End Sub

    Public Property Type() As BusinessObjectInfo
      Get
        Return m_Type
      End Get
      Set(ByVal value As BusinessObjectInfo)
        ' A new type rebuilds m_Names from the type's property names but leaves m_Values as it
        ' was.
        If m_Type Is value Then Exit Property
        m_Type = value
        m_Names = New Hashtable
        If m_Type Is Nothing = False Then
          Dim AllPropNames() As String = m_Type.GetPropertyNames
          For i As Integer = 0 To AllPropNames.GetUpperBound(0)
            m_Names.Add(AllPropNames(i), AllPropNames(i))
          Next
        End If
      End Set
    End Property

    Public Sub WriteToStream(ByVal bw As BinaryWriter)
      ' Only values whose name is in m_Names and whose text is not empty are written, so values
      ' for names dropped by AddUnion are not saved.
      Dim ValuesCopy As New Hashtable
      For Each Entry As DictionaryEntry In m_Names
        Dim Key As String = Entry.Key
        If m_Values.ContainsKey(Key) Then
          Dim Value As String = m_Values(Key)
          If Value <> "" Then
            ValuesCopy.Add(Key, Value)
          End If
        End If
      Next
      ' Layout: an Int32 pair count, then a key string and a value string for each pair.
      bw.Write(ValuesCopy.Count)
      For Each Entry As DictionaryEntry In ValuesCopy
        bw.Write(CStr(Entry.Key))
        bw.Write(CStr(Entry.Value))
      Next
    End Sub
    Public Sub ReadFromStream(ByVal br As BinaryReader, ByVal Version As Integer)
      ' Reading replaces all values but leaves m_Names unchanged; the count is read once, as the
      ' loop bound.
      m_Values = New Hashtable
      For i As Integer = 0 To br.ReadInt32 - 1
        Dim Key As String = br.ReadString
        Dim Value As String = br.ReadString
        m_Values.Add(Key, Value)
      Next
    End Sub
  End Class

End Namespace
