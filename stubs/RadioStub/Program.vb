' Stand-in for a radio with a Kenwood CAT port. It keeps a frequency and a mode and answers the
' Kenwood text commands on the far end of a pty pair (the program opens the other end): "FA;" gives
' "FA" + 11 digits + ";", "FA<digits>;" tunes, "MD;" gives "MD<n>;", "MD<n>;" sets the mode, and
' anything else gives "?;". A line typed on standard input turns the dial: a frequency in Hz, or a
' single mode digit (1 LSB, 2 USB, 3 CW, 4 FM, 5 AM, 6 FSK, 7 CW-R, 9 FSK-R). Started by
' stubs/mulai-radio.sh.
Imports System.IO
Imports System.Text

Module Program
    Private frekuensi As Long = 7074000
    Private mode As Char = "2"c
    Private ReadOnly kunci As New Object()

    Sub Main(args As String())
        If args.Length < 1 Then
            Console.Error.WriteLine("pakai: RadioStub.exe <port pty>")
            Environment.Exit(2)
        End If
        Using port As New FileStream(args(0), FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
            Dim pembaca As New Threading.Thread(Sub() Dengar(port)) With {.IsBackground = True}
            pembaca.Start()
            Console.WriteLine("RadioStub (Kenwood) di " & args(0) & ": " & Keadaan())
            Do
                Dim baris = Console.ReadLine()
                If baris Is Nothing Then
                    Threading.Thread.Sleep(Threading.Timeout.Infinite)
                End If
                baris = baris.Trim()
                Dim hz As Long
                SyncLock kunci
                    If baris.Length = 1 AndAlso "12345679".Contains(baris) Then
                        mode = baris(0)
                    ElseIf Long.TryParse(baris, hz) AndAlso hz > 0 AndAlso hz < 100000000000L Then
                        frekuensi = hz
                    ElseIf baris <> "" Then
                        Console.WriteLine("? ketik frekuensi dalam Hz atau satu digit mode")
                        Continue Do
                    End If
                End SyncLock
                Console.WriteLine(Keadaan())
            Loop
        End Using
    End Sub

    Private Function Keadaan() As String
        Return "frekuensi " & frekuensi & " Hz, mode " & mode
    End Function

    Private Sub Dengar(port As FileStream)
        Dim perintah As New StringBuilder()
        Do
            Dim b = port.ReadByte()
            If b < 0 Then
                Threading.Thread.Sleep(20)
                Continue Do
            End If
            If b <> AscW(";"c) Then
                perintah.Append(ChrW(b))
                Continue Do
            End If
            Dim jawab = Proses(perintah.ToString().Trim().ToUpperInvariant())
            perintah.Clear()
            If jawab <> "" Then
                Dim data = Encoding.ASCII.GetBytes(jawab)
                port.Write(data, 0, data.Length)
                port.Flush()
            End If
        Loop
    End Sub

    Private Function Proses(p As String) As String
        SyncLock kunci
            If p = "FA" Then Return "FA" & frekuensi.ToString("00000000000") & ";"
            If p = "MD" Then Return "MD" & mode & ";"
            Dim hz As Long
            If p.StartsWith("FA") AndAlso Long.TryParse(p.Substring(2), hz) AndAlso hz > 0 Then
                frekuensi = hz
                Console.WriteLine("program: " & Keadaan())
                Return ""
            End If
            If p.Length = 3 AndAlso p.StartsWith("MD") AndAlso "12345679".Contains(p(2)) Then
                mode = p(2)
                Console.WriteLine("program: " & Keadaan())
                Return ""
            End If
        End SyncLock
        Return "?;"
    End Function
End Module
