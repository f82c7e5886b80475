''' <summary>
''' Dialog setelan radio CAT: mengubah RadioSetting yang diberikan, menyimpannya dengan Simpan()
''' dan mengembalikan OK. Batal tidak mengubah apa pun.
''' </summary>
Public Class FormPengaturanRadio
    Inherits Form

    ''' <summary>
    ''' The RadioSetting being edited. Its fields change only after both checks in Simpan pass.
    ''' </summary>
    Private ReadOnly setting As RadioSetting
    Private ReadOnly cboProtokol As New ComboBox()
    Private ReadOnly cboPort As New ComboBox()
    Private ReadOnly cboBaud As New ComboBox()
    Private ReadOnly cboStopBit As New ComboBox()
    Private ReadOnly chkDtr As New CheckBox() With {.Text = "DTR", .AutoSize = True}
    Private ReadOnly chkRts As New CheckBox() With {.Text = "RTS", .AutoSize = True}
    Private ReadOnly txtAlamatRadio As New TextBox()
    Private ReadOnly txtAlamatPc As New TextBox()
    ''' <summary>
    ''' These limits matter because assigning Value outside Minimum..Maximum throws. That is why the
    ''' constructor clamps loaded values first.
    ''' </summary>
    Private ReadOnly numDigit As New NumericUpDown() With {.Minimum = 0, .Maximum = 12}
    Private ReadOnly numPolling As New NumericUpDown() With {.Minimum = 100, .Maximum = 5000, .Increment = 50}
    Private ReadOnly txtNama As New TextBox()
    Private ReadOnly chkAuto As New CheckBox() With {.Text = "Hubungkan otomatis saat program dibuka", .AutoSize = True}
    Private ReadOnly chkModeIkut As New CheckBox() With {.Text = "Mode di form mengikuti radio", .AutoSize = True}
    Private ReadOnly chkFormAtur As New CheckBox() With {.Text = "Form mengatur radio (band/mode/frekuensi)", .AutoSize = True}

    ''' <summary>
    ''' Order must match ProtokolRadio (0..3), since the selected index is converted to the enum and
    ''' back by number.
    ''' </summary>
    Private Shared ReadOnly NAMA_PROTOKOL As String() = {"Kenwood (teks)", "Icom CI-V", "Yaesu FT-817/747 (biner)", "Yaesu CAT (teks)"}

    Public Sub New(setting As RadioSetting)
        Me.setting = setting
        Dim btnOk As New Button()
        GayaDialog.SiapkanDialog(Me, "Pengaturan Radio (CAT)", 470, 520, btnOk, "Simpan")

        Dim y As Integer = 14
        y = GayaDialog.BarisIsian(Me, "Nama radio", txtNama, y, 200)
        cboProtokol.DropDownStyle = ComboBoxStyle.DropDownList
        cboProtokol.Items.AddRange(NAMA_PROTOKOL)
        y = GayaDialog.BarisIsian(Me, "Jenis radio (protokol)", cboProtokol, y, 240)
        ' Port boleh diketik: di Linux port serial adalah path (mis. /dev/ttyUSB0).
        cboPort.DropDownStyle = ComboBoxStyle.DropDown
        ' A failure to list ports is ignored. The list then stays empty, and a port can still be
        ' typed.
        Try
            cboPort.Items.AddRange(System.IO.Ports.SerialPort.GetPortNames())
        Catch
        End Try
        y = GayaDialog.BarisIsian(Me, "Port COM", cboPort, y, 200)
        cboBaud.DropDownStyle = ComboBoxStyle.DropDown
        cboBaud.Items.AddRange(New Object() {"1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200"})
        y = GayaDialog.BarisIsian(Me, "Baud rate", cboBaud, y, 100)
        cboStopBit.DropDownStyle = ComboBoxStyle.DropDownList
        cboStopBit.Items.AddRange(New Object() {"1", "2"})
        y = GayaDialog.BarisIsian(Me, "Stop bit", cboStopBit, y, 60)
        ' The DTR and RTS boxes share one row in the input column, below the stop-bit row.
        chkDtr.Location = New Point(190, y) : chkRts.Location = New Point(260, y)
        Controls.Add(chkDtr) : Controls.Add(chkRts)
        y += 30
        y = GayaDialog.BarisIsian(Me, "Alamat CI-V radio (hex)", txtAlamatRadio, y, 60)
        y = GayaDialog.BarisIsian(Me, "Alamat CI-V PC (hex)", txtAlamatPc, y, 60)
        y = GayaDialog.BarisIsian(Me, "Digit frekuensi (0 = bawaan)", numDigit, y, 60)
        y = GayaDialog.BarisIsian(Me, "Polling (ms)", numPolling, y, 80)
        For Each c In {chkAuto, chkModeIkut, chkFormAtur}
            c.Location = New Point(14, y)
            Controls.Add(c)
            y += 26
        Next

        txtNama.Text = setting.NamaRadio
        ' This relies on Protokol being one of the four defined values, which Muat ensures when it
        ' reads the file.
        cboProtokol.SelectedIndex = CInt(setting.Protokol)
        cboPort.Text = setting.PortName
        ' The baud rate is shown as text so that a rate missing from the list can still be typed.
        cboBaud.Text = CStr(setting.BaudRate)
        ' Any stored value other than 2 shows as "1".
        cboStopBit.SelectedIndex = If(setting.StopBit = 2, 1, 0)
        chkDtr.Checked = setting.Dtr
        chkRts.Checked = setting.Rts
        ' Addresses are shown as two hex digits: the default &H94 shows as "94" and &HE0 shows as
        ' "E0".
        txtAlamatRadio.Text = setting.AlamatRadio.ToString("X2")
        txtAlamatPc.Text = setting.AlamatPc.ToString("X2")
        ' Clamped before assignment, so a DigitFrek of 20 shows as 12 and a PollingMs of 9000
        ' shows as 5000.
        numDigit.Value = Math.Max(0, Math.Min(12, setting.DigitFrek))
        numPolling.Value = Math.Max(100, Math.Min(5000, setting.PollingMs))
        chkAuto.Checked = setting.AutoConnect
        chkModeIkut.Checked = setting.ModeIkutRadio
        chkFormAtur.Checked = setting.FormAturRadio

        ' Only the save button is handled here. The Batal button from SiapkanDialog closes with
        ' Cancel without touching the setting.
        AddHandler btnOk.Click, AddressOf Simpan
    End Sub

    ''' <summary>
    ''' Validates the input first. On bad input it warns and returns, leaving the dialog open and
    ''' the setting unchanged.
    ''' </summary>
    Private Sub Simpan(sender As Object, e As EventArgs)
        Dim baud As Integer
        Dim alamatRadio, alamatPc As Byte
        ' Text such as "abc", "0" or "-9600" is rejected.
        If Not Integer.TryParse(cboBaud.Text.Trim(), baud) OrElse baud <= 0 Then
            MessageBox.Show("Baud rate harus angka.", "Pengaturan Radio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Accepts hex such as "94" or "e0", with no "0x" prefix. Values above FF fail the byte
        ' range check.
        If Not Byte.TryParse(txtAlamatRadio.Text.Trim(), Globalization.NumberStyles.HexNumber, Nothing, alamatRadio) OrElse
           Not Byte.TryParse(txtAlamatPc.Text.Trim(), Globalization.NumberStyles.HexNumber, Nothing, alamatPc) Then
            MessageBox.Show("Alamat CI-V ditulis dalam hex, mis. 94 atau E0.", "Pengaturan Radio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        setting.NamaRadio = txtNama.Text.Trim()
        setting.Protokol = CType(cboProtokol.SelectedIndex, ProtokolRadio)
        setting.PortName = cboPort.Text.Trim()
        setting.BaudRate = baud
        ' Index 1 maps back to 2 stop bits, and anything else maps to 1.
        setting.StopBit = If(cboStopBit.SelectedIndex = 1, 2, 1)
        setting.Dtr = chkDtr.Checked
        setting.Rts = chkRts.Checked
        setting.AlamatRadio = alamatRadio
        setting.AlamatPc = alamatPc
        setting.DigitFrek = CInt(numDigit.Value)
        setting.PollingMs = CInt(numPolling.Value)
        setting.AutoConnect = chkAuto.Checked
        setting.ModeIkutRadio = chkModeIkut.Checked
        setting.FormAturRadio = chkFormAtur.Checked
        ' A failed file write is reported, but the dialog still returns OK because the in-memory
        ' setting has already been changed.
        Try
            setting.Simpan()
        Catch ex As Exception
            MessageBox.Show("Setelan dipakai, tetapi gagal disimpan: " & ex.Message, "Pengaturan Radio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
