Namespace BusinessObjects
    ''' <summary>
    ''' How a business object is mapped to another one (BusinessObject_Type): not mapped, the master
    ''' of a mapping (mapped to detail objects) or its detail (mapped to a master object).
    ''' </summary>
    Public Enum BusinessObjectType As Long
        NonMappedDataObject = 0
        MasterMappedDataObject = 1
        DetailMappedDataObject = 2
    End Enum
End Namespace
