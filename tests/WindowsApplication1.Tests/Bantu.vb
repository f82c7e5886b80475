<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Shared set-up: a fresh database file beside the test host for each test that asks.</summary>
Friend Module Bantu
    Friend Sub DatabaseBaru()
        If File.Exists(Database.DbPath) Then File.Delete(Database.DbPath)
        Database.InitializeDatabase()
    End Sub
End Module

Friend Module Refleksi
    Private Const SEMUA As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance

    ''' <summary>Calls a private routine of a window, the job's own code.</summary>
    Friend Function Panggil(obj As Object, nama As String, ParamArray args As Object()) As Object
        Return obj.GetType().GetMethod(nama, SEMUA).Invoke(obj, args)
    End Function

    Friend Function Ambil(obj As Object, nama As String) As Object
        Return obj.GetType().GetField(nama, SEMUA).GetValue(obj)
    End Function

    Friend Sub Isi(obj As Object, nama As String, nilai As Object)
        obj.GetType().GetField(nama, SEMUA).SetValue(obj, nilai)
    End Sub
End Module
