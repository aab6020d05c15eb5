Imports System.IO
Imports VelveTra.Support
Imports Xunit

' BASE-03, BASE-04, BASE-05: the support jobs that need no database.
Public Class SupportTests

    ''' <summary>
    ''' Round-trips text first, then a DataSet, through the same Compression pair. The string mixes
    ''' an attribute, a non-ASCII character and an escaped entity, so the text path must return it
    ''' character for character.
    ''' </summary>
    <Fact>
    Public Sub BASE03_CompressionKeepsTextAndDataSets()
        Dim xml As String = "<root><a x=""1"">é&amp;</a></root>"
        Assert.Equal(xml, Compression.DeCompressToString(Compression.Compress(xml)))

        Dim ds As New DataSet("Set")
        Dim t As DataTable = ds.Tables.Add("Grade")
        t.Columns.Add("GradeID", GetType(Integer))
        t.Columns.Add("Name", GetType(String))
        t.Rows.Add(7, "S355")
        ' The second table has a typed column but no rows. Its Double type can only survive if the
        ' DataSet path carries schema as well as data.
        ds.Tables.Add("Empty").Columns.Add("Value", GetType(Double))
        Dim back As DataSet = Compression.DeCompressToDataSet(Compression.Compress(ds))
        Assert.Equal(2, back.Tables.Count)
        Assert.Equal(GetType(Integer), back.Tables("Grade").Columns("GradeID").DataType)
        Assert.Equal("S355", back.Tables("Grade").Rows(0)("Name"))
        Assert.Equal(GetType(Double), back.Tables("Empty").Columns("Value").DataType)
    End Sub

    <Fact>
    Public Sub BASE04_DocumentCompressionGzipsAFileAndBack()
        ' Each run gets a fresh folder, and AppPath points into it with a trailing separator. The
        ' final assertion can then check that the temporary stream file was removed from this
        ' exact folder.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        DocumentCompresssion.AppPath = folder & Path.DirectorySeparatorChar
        ' original(70000) sets an upper bound, so the array holds 70001 bytes. The fixed seed 3
        ' gives the same content on every run.
        Dim original(70000) As Byte
        Call New Random(3).NextBytes(original)
        Dim file As String = Path.Combine(folder, "drawing.dwg")
        IO.File.WriteAllBytes(file, original)

        Dim packed As Byte() = DocumentCompresssion.CompressStream(file)
        ' Bytes 1F 8B are the gzip magic number, so CompressStream must return gzip-framed output.
        Assert.Equal(New Byte() {&H1F, &H8B}, packed.Take(2).ToArray())
        Assert.Equal(original, DocumentCompresssion.DecompressStream(packed))
        Assert.False(IO.File.Exists(Path.Combine(folder, "tempstream_data.bin")))
    End Sub

    <Fact>
    Public Sub BASE05_RegistryReadsBackWhatWasSet()
        ' A new GUID in the key path keeps values written by earlier runs from being read back.
        Dim reg As New Registry()
        Dim key As String = "Software\VelveTraTests\" & Guid.NewGuid().ToString("N")
        ' Before anything is set, the key does not exist, and the read is expected to give an
        ' empty string.
        Assert.Equal("", reg.GetRegistryKey(key, "Layout"))
        reg.SetRegistryKey(key, "Layout", "Grid;Wide")
        Assert.Equal("Grid;Wide", reg.GetRegistryKey(key, "Layout"))
        ' Once the key exists, a value name never written reads back as Nothing. This differs from
        ' the empty string returned earlier, when the key itself was absent.
        Assert.Null(reg.GetRegistryKey(key, "Missing"))
    End Sub

End Class
