''' <summary>
''' Impor Callbook dari teks CSV (seperti ditulis Excel): baris pertama menamai kolom
''' Callsign, Nama, Kota, Provinsi, Grid, Catatan dalam urutan apa pun, dipisah koma atau titik koma.
''' </summary>
Partial Module CallbookCsvIO
    Public Const URL_UPDATE_CALLBOOK As String = "https://app.qsolog.example/callbook/callbook.csv"
    Public Const URL_UPDATE_CADANGAN As String = "https://app.qsolog.example/callbook/cadangan.csv"

    ''' <summary>
    ''' Header names that are looked up, compared without regard to case. Every stored row gets
    ''' exactly these six keys, and a column missing from the header yields "" for every row.
    ''' </summary>
    Private ReadOnly KOLOM_CALLBOOK() As String = {"Callsign", "Nama", "Kota", "Provinsi", "Grid", "Catatan"}

    ''' <summary>
    ''' Reads the whole file as UTF-8 and hands the text to ImporDariTeksCsv, so the return value is
    ''' the number of rows passed to the database.
    ''' </summary>
    Public Function ImporCallbookCsv(path As String) As Integer
        Return ImporDariTeksCsv(System.IO.File.ReadAllText(path, System.Text.Encoding.UTF8))
    End Function

    Public Function ImporDariTeksCsv(teks As String) As Integer
        ' Strips a leading byte-order mark so the first header cell can still equal "Callsign".
        ' Nothing is treated as empty text.
        teks = If(teks, "").TrimStart(ChrW(&HFEFF))
        Dim barisPertama As String = teks.Split({vbLf(0)}, 2)(0)
        ' The delimiter is chosen by counting pieces on the header line. "Callsign;Nama;Kota"
        ' gives 3 pieces by ';' and 1 by ',', so ';' wins. A tie falls back to ','.
        Dim pemisah As String = If(barisPertama.Split(";"c).Length > barisPertama.Split(","c).Length, ";", ",")
        Dim daftar As New List(Of Dictionary(Of String, String))()
        Using parser As New FileIO.TextFieldParser(New System.IO.StringReader(teks))
            parser.SetDelimiters(pemisah)
            parser.HasFieldsEnclosedInQuotes = True
            parser.TrimWhiteSpace = True
            ' Empty input gives an empty header, so the Callsign check below throws.
            Dim judul As String() = If(parser.EndOfData, New String() {}, parser.ReadFields())
            Dim posisi As New Dictionary(Of String, Integer)()
            For Each kolom In KOLOM_CALLBOOK
                ' FindIndex gives -1 for a column that is absent. If a header name appears twice,
                ' the first one is used.
                posisi(kolom) = Array.FindIndex(judul, Function(j) String.Equals(j, kolom, StringComparison.OrdinalIgnoreCase))
            Next
            If posisi("Callsign") < 0 Then
                Throw New System.IO.InvalidDataException("File CSV tidak punya kolom Callsign pada baris judul.")
            End If
            While Not parser.EndOfData
                Dim isi As String() = parser.ReadFields()
                If isi Is Nothing Then Continue While
                Dim baris As New Dictionary(Of String, String)()
                For Each kolom In KOLOM_CALLBOOK
                    Dim i As Integer = posisi(kolom)
                    ' A row shorter than the header gets "" for the fields it lacks.
                    baris(kolom) = If(i >= 0 AndAlso i < isi.Length, isi(i).Trim(), "")
                Next
                ' Rows with an empty callsign are skipped and not counted.
                If baris("Callsign") = "" Then Continue While
                daftar.Add(baris)
            End While
        End Using
        ' The rows are stored in one call only after the whole text has parsed, so a parse
        ' exception stores nothing.
        Database.SimpanCallbookBanyak(daftar)
        Return daftar.Count
    End Function
End Module
