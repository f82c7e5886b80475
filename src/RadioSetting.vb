''' <summary>Protokol CAT yang dipakai RadioCat.</summary>
Public Enum ProtokolRadio
    ''' <summary>
    ''' Muat and Simpan store these values as the numbers 0..3, and the radio dialog uses them as
    ''' list indexes in this same order.
    ''' </summary>
    Kenwood
    IcomCiv
    Yaesu747
    YaesuCat
End Enum

''' <summary>
''' Setelan radio CAT. Disimpan sebagai file NAMA=NILAI (UTF-8) di folder ApplicationData
''' SYRENIXLogger, seperti AkunDx.
''' </summary>
Public Class RadioSetting
    Public PortName As String = ""
    Public BaudRate As Integer = 9600
    Public StopBit As Integer = 1
    Public Dtr As Boolean
    Public Rts As Boolean
    Public Protokol As ProtokolRadio = ProtokolRadio.Kenwood
    ''' <summary>
    ''' Default CI-V addresses. Simpan writes them as decimal numbers, not hex.
    ''' </summary>
    Public AlamatRadio As Byte = &H94
    Public AlamatPc As Byte = &HE0
    ''' <summary>0 = bawaan RadioCat (11 untuk Kenwood, 8 untuk lainnya).</summary>
    Public DigitFrek As Integer = 0
    Public PollingMs As Integer = 250
    Public AutoConnect As Boolean
    Public ModeIkutRadio As Boolean = True
    Public FormAturRadio As Boolean = True
    Public NamaRadio As String = "Radio"

    ''' <summary>
    ''' Builds the settings path under ApplicationData and creates the folder on each call, so
    ''' Simpan can write.
    ''' </summary>
    Private Shared Function FileSetting() As String
        Dim folder As String = System.IO.Path.Combine(
            System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "SYRENIXLogger")
        System.IO.Directory.CreateDirectory(folder)
        Return System.IO.Path.Combine(folder, "radio.txt")
    End Function

    ''' <summary>
    ''' Starts from the defaults and applies each recognized line. Any read error returns the object
    ''' as filled so far instead of throwing.
    ''' </summary>
    Public Shared Function Muat() As RadioSetting
        Dim s As New RadioSetting()
        Try
            If Not System.IO.File.Exists(FileSetting()) Then Return s
            For Each baris As String In System.IO.File.ReadAllLines(FileSetting(), System.Text.Encoding.UTF8)
                Dim sama As Integer = baris.IndexOf("="c)
                ' Lines without '=' or starting with '=' are skipped. Only the first '=' splits,
                ' so a value may contain '='.
                If sama <= 0 Then Continue For
                Dim nilai As String = baris.Substring(sama + 1)
                Dim angka As Integer = 0
                ' A non-numeric value leaves angka at 0, and each case below decides what 0 means.
                Integer.TryParse(nilai, angka)
                Select Case baris.Substring(0, sama)
                    Case "PortName" : s.PortName = nilai
                    ' A value of 0 or below keeps the default 9600.
                    Case "BaudRate" : If angka > 0 Then s.BaudRate = angka
                    ' Any value other than 2 gives 1 stop bit.
                    Case "StopBit" : s.StopBit = If(angka = 2, 2, 1)
                    ' Only the exact text "1" means on, so "true" reads as off.
                    Case "Dtr" : s.Dtr = (nilai = "1")
                    Case "Rts" : s.Rts = (nilai = "1")
                    ' An unknown protocol number keeps the default Kenwood.
                    Case "Protokol" : If [Enum].IsDefined(GetType(ProtokolRadio), angka) Then s.Protokol = CType(angka, ProtokolRadio)
                    ' Simpan writes the address in decimal, so "148" reads back as &H94. The mask
                    ' keeps only the low byte: 404 gives 148.
                    Case "AlamatRadio" : s.AlamatRadio = CByte(angka And &HFF)
                    Case "AlamatPc" : s.AlamatPc = CByte(angka And &HFF)
                    ' No range check is done here. The radio dialog clamps this value to 0..12
                    ' when it shows it.
                    Case "DigitFrek" : s.DigitFrek = angka
                    Case "PollingMs" : If angka > 0 Then s.PollingMs = angka
                    Case "AutoConnect" : s.AutoConnect = (nilai = "1")
                    Case "ModeIkutRadio" : s.ModeIkutRadio = (nilai = "1")
                    Case "FormAturRadio" : s.FormAturRadio = (nilai = "1")
                    ' Unknown keys are ignored, and a repeated key keeps its last value.
                    Case "NamaRadio" : s.NamaRadio = nilai
                End Select
            Next
        Catch
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Rewrites every field, one NAME=VALUE line each, as UTF-8 without a byte-order mark. Write
    ''' errors are not caught here and reach the caller.
    ''' </summary>
    Public Sub Simpan()
        System.IO.File.WriteAllLines(FileSetting(), {
            "PortName=" & If(PortName, "").Trim(),
            "BaudRate=" & BaudRate,
            "StopBit=" & StopBit,
            "Dtr=" & If(Dtr, "1", "0"),
            "Rts=" & If(Rts, "1", "0"),
            "Protokol=" & CInt(Protokol),
            "AlamatRadio=" & AlamatRadio,
            "AlamatPc=" & AlamatPc,
            "DigitFrek=" & DigitFrek,
            "PollingMs=" & PollingMs,
            "AutoConnect=" & If(AutoConnect, "1", "0"),
            "ModeIkutRadio=" & If(ModeIkutRadio, "1", "0"),
            "FormAturRadio=" & If(FormAturRadio, "1", "0"),
            "NamaRadio=" & If(NamaRadio, "").Trim()}, New System.Text.UTF8Encoding(False))
    End Sub
End Class
