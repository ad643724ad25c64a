''' <summary>
''' StringResource SOURCE TARGET: writes TARGET as a .res file whose one entry, of type 0xEBB and name
''' 101, holds SOURCE's bytes, as the page compiler keeps a page's static text.
''' </summary>
Module StringResource

    Sub Main(arguments As String())
        Dim text = IO.File.ReadAllBytes(arguments(0))
        Using writer As New IO.BinaryWriter(IO.File.Create(arguments(1)))
            ' The empty entry that opens every .res file, then the entry's header: data size, header
            ' size, type and name as ordinals, and zeros for version, flags, language and characteristics.
            For Each value In {0, 32, &HFFFF, &HFFFF, 0, 0, 0, 0, text.Length, 32, &HEBBFFFF, &H65FFFF, 0, 0, 0, 0}
                writer.Write(value)
            Next
            writer.Write(text)
            writer.Write(New Byte((4 - text.Length Mod 4) Mod 4 - 1) {})
        End Using
    End Sub

End Module
