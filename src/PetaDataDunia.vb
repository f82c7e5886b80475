Friend Module PetaDataDunia
    Public ReadOnly Data As String() = {}
End Module
