''' <summary>
''' One 32-byte entry of the tag index as LoadMap reads it: the three class codes, ident, the
''' addresses of the tag's name and data, the two trailing Integers, the name read from NameOffset
''' and the size measured up to the next tag's data. Fields, not properties: LoadMap hands them
''' ByRef to ReadProcessMemory.
''' </summary>
Public Class MemoryTag
    Public class1 As String
    Public class2 As String
    Public class3 As String
    Public ident As Integer
    Public NameOffset As Integer
    Public TagOffset As Integer
    Public TagSize As Integer
    Public Zeros(1) As Integer
    Public TagName As String
End Class
