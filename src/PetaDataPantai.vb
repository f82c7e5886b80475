Friend Module PetaDataPantai
    Public ReadOnly Data As String() = {}
End Module
