''' <summary>Tampilan bersama dialog-dialog kecil: tombol biru datar seperti jendela lain.</summary>
Friend Module GayaDialog
    ''' <summary>
    ''' Accent color used for button borders and the fill of the primary button.
    ''' </summary>
    Private ReadOnly WarnaAksenDialog As Color = Color.FromArgb(41, 128, 185)

    ''' <summary>
    ''' A primary button gets the accent fill with white text. Any other button gets a light fill
    ''' with dark text.
    ''' </summary>
    Friend Sub TombolDialog(b As Button, utama As Boolean)
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderColor = WarnaAksenDialog
        b.Cursor = Cursors.Hand
        b.BackColor = If(utama, WarnaAksenDialog, Color.FromArgb(174, 214, 241))
        b.ForeColor = If(utama, Color.White, Color.FromArgb(21, 67, 96))
        b.FlatAppearance.MouseOverBackColor = If(utama, Color.FromArgb(31, 97, 141), Color.FromArgb(133, 193, 233))
    End Sub

    ''' <summary>Siapkan form sebagai dialog tetap dengan tombol OK/Batal di kanan bawah.</summary>
    Friend Sub SiapkanDialog(f As Form, judul As String, lebar As Integer, tinggi As Integer, btnOk As Button, teksOk As String,
                             Optional denganBatal As Boolean = True)
        f.Text = judul
        ' Turning auto-scaling off keeps the fixed pixel positions that callers use from being
        ' rescaled.
        f.AutoScaleMode = AutoScaleMode.None
        f.ClientSize = New Size(lebar, tinggi)
        f.FormBorderStyle = FormBorderStyle.FixedDialog
        f.MaximizeBox = False
        f.MinimizeBox = False
        f.StartPosition = FormStartPosition.CenterParent
        f.Font = New Font("Segoe UI", 9.0F)
        f.BackColor = Color.FromArgb(235, 244, 253)
        IkonSyrenix.Pasang(f)
        btnOk.Text = teksOk
        btnOk.Size = New Size(100, 32)
        ' OK sits 14 px from the right and 46 px from the bottom, so in a dialog 470 wide its left
        ' edge is 356.
        btnOk.Location = New Point(lebar - 14 - 100, tinggi - 46)
        TombolDialog(btnOk, True)
        f.Controls.Add(btnOk)
        If Not denganBatal Then Return
        ' With Batal, OK moves left by Batal's width plus an 8 px gap: its left edge goes from 356
        ' to 258, and Batal sits at 366.
        btnOk.Left -= 90 + 8
        Dim btnBatal As New Button() With {.Text = "Batal", .Size = New Size(90, 32),
            .Location = New Point(lebar - 14 - 90, tinggi - 46), .DialogResult = DialogResult.Cancel}
        TombolDialog(btnBatal, False)
        ' Being the CancelButton lets Esc close the dialog with Cancel.
        f.CancelButton = btnBatal
        f.Controls.Add(btnBatal)
    End Sub

    ''' <summary>Label judul di kiri dan kontrol isian di kanannya; mengembalikan y baris berikut.</summary>
    Friend Function BarisIsian(f As Control, judul As String, c As Control, y As Integer, lebarIsian As Integer) As Integer
        ' The label is placed 3 px lower than the input so its text lines up. Inputs start at x
        ' 190, just past the 176 px label.
        f.Controls.Add(New Label() With {.Text = judul, .Location = New Point(14, y + 3), .Size = New Size(176, 20)})
        c.Location = New Point(190, y)
        c.Width = lebarIsian
        f.Controls.Add(c)
        ' Rows are 30 px apart.
        Return y + 30
    End Function
End Module
