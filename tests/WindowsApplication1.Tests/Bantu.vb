<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Shared set-up: a fresh database file beside the test host for each test that asks.</summary>
Friend Module Bantu
    Friend Sub DatabaseBaru()
        If File.Exists(Database.DbPath) Then File.Delete(Database.DbPath)
        Database.InitializeDatabase()
    End Sub
End Module
