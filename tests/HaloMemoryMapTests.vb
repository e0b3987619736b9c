''' <summary>
''' LoadMap against stubs/bin/halo holding stubs/sample.map. One class, so that xunit runs the tests
''' one at a time and no two halo processes run at once.
''' </summary>
Public Class HaloMemoryMapTests

    Private Shared ReadOnly Stubs As String = IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "stubs"))

    <Fact>
    Public Sub LoadMapReadsTheSampleMap()
        ' The stub is started with the sample map as its argument, and its output is redirected so
        ' the test can wait on it.
        Dim Halo As Process = Process.Start(New ProcessStartInfo(IO.Path.Combine(Stubs, "bin", "halo"), IO.Path.Combine(Stubs, "sample.map")) With {.RedirectStandardOutput = True})
        Try
            ' ReadLine blocks until the stub prints its "halo:" line, so LoadMap runs only after
            ' the stub is up.
            Assert.StartsWith("halo:", Halo.StandardOutput.ReadLine())
            Dim Map As New HaloMemoryMap
            Map.LoadMap()
            Assert.Equal("sample", Map.MapName)
            Assert.Equal(5, Map.TagCount)
            Assert.Equal(576, Map.MetaSize)
            ' Fields are class1, class2, ident, TagOffset, TagSize and name; each size is the gap
            ' to the next tag's data, e.g. &H40440160 - &H40440100 = &H60.
            Dim Expected = {
                ("wrld", "ÿÿÿÿ", &HE1740000, &H40440100, &H60, "levels\sample"),
                ("bitm", "ÿÿÿÿ", &HE1750001, &H40440160, &H40, "ui\cursor"),
                ("snd!", "ÿÿÿÿ", &HE1760002, &H404401A0, &H20, "sound\click"),
                ("bitm", "ÿÿÿÿ", &HE1770003, &H404401C0, &H30, "ui\font"),
                ("lamp", "prop", &HE1780004, &H404401F0, &H50, "props\lamp")}
            Assert.Equal(Expected.Length, Map.TagCache.Length)
            For i = 0 To Expected.Length - 1
                Dim Tag As MemoryTag = Map.TagCache(i)
                Assert.Equal(Expected(i), (Tag.class1, Tag.class2, Tag.ident, Tag.TagOffset, Tag.TagSize, Tag.TagName))
                ' TagsByName keys join class1 and name with ";", such as "bitm;ui\cursor".
                Assert.Same(Tag, Map.TagsByName(Tag.class1 & ";" & Tag.TagName))
                Assert.Same(Tag, Map.TagsByIndent(Tag.ident))
            Next
            Assert.Equal("objt", Map.TagCache(4).class3)
            Assert.Equal({"ui\cursor", "ui\font"}, CType(Map.TagsByClass("bitm"), String()))
            ' Each class appears once, in sorted order, though "bitm" has two tags.
            Assert.Equal({"bitm", "lamp", "snd!", "wrld"}, Map.Classess)
        Finally
            ' Killing the stub in Finally keeps it from outliving a failed assertion and meeting
            ' the next test's halo process.
            Halo.Kill()
            Halo.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub LoadMapWithoutHaloLeavesTheTablesEmpty()
        Dim Map As New HaloMemoryMap
        Map.LoadMap()
        ' With no halo process, MapName stays Nothing and TagCache is an empty array.
        Assert.Null(Map.MapName)
        Assert.Equal(0, Map.TagCount)
        Assert.Empty(Map.TagCache)
    End Sub

End Class
