''' <summary>
''' Loads the map of the running "halo" process and prints its classes and tags.
''' </summary>
Module Program

    Sub Main()
        Dim Map As New HaloMemoryMap
        Map.LoadMap()
        If Map.MapName Is Nothing Then
            Console.WriteLine("No process named halo is running.")
            Exit Sub
        End If
        Console.WriteLine("Map " & Map.MapName & ": " & Map.TagCount & " tags, " & Map.MetaSize & " bytes of metadata")
        For Each ClassName As String In Map.Classess
            Console.WriteLine(ClassName & ": " & String.Join(", ", CType(Map.TagsByClass(ClassName), String())))
        Next
        For Each Tag As MemoryTag In Map.TagCache
            Console.WriteLine(Tag.class1 & " " & Hex(Tag.ident) & " " & Hex(Tag.TagOffset) & " " & Tag.TagSize & " " & Tag.TagName)
        Next
    End Sub

End Module
