''' <summary>
''' Ikon jendela dari orari.ico di folder program (atau hingga tiga folder di atasnya).
''' Tanpa file, atau file tak terbaca, form memakai ikon bawaannya.
''' </summary>
Public Module IkonSyrenix
    Private ikon As Icon
    Private sudahDicari As Boolean

    Public Sub Pasang(f As Form)
        If Not sudahDicari Then
            sudahDicari = True
            Dim dir As String = Application.StartupPath
            For n As Integer = 0 To 3
                If String.IsNullOrEmpty(dir) Then Exit For
                Dim p As String = System.IO.Path.Combine(dir, "orari.ico")
                If System.IO.File.Exists(p) Then
                    Try
                        ikon = New Icon(p)
                    Catch
                    End Try
                    Exit For
                End If
                dir = System.IO.Path.GetDirectoryName(dir)
            Next
        End If
        If ikon IsNot Nothing AndAlso f IsNot Nothing Then f.Icon = ikon
    End Sub
End Module
