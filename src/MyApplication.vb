Namespace My
    ''' <summary>Start program: Form1 sebagai jendela utama (model aplikasi VB).</summary>
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            MainForm = New Global.WindowsApplication1.Form1()
        End Sub
    End Class
End Namespace
