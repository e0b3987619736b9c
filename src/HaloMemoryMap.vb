Imports System.Runtime.InteropServices

''' <summary>
''' Attaches to the first running process named "halo", reads the loaded map's name and its tag
''' index out of that process's memory, and fills the public tables below in one pass over the
''' index. Each 32-byte index entry becomes a MemoryTag that is stored in four places at once: by
''' class and name, by ident, by class as a list of names, and in the flat TagCache array. The
''' tables are never cleared, so LoadMap is meant to run once per instance; a second call hits
''' existing keys and Hashtable.Add throws. Only reads are made, although write and protect imports
''' are declared alongside.
''' </summary>
Public Class HaloMemoryMap

    ''' <summary>
    ''' Every tag in index order; grows by one element per entry read.
    ''' </summary>
    Public TagCache() As MemoryTag = New MemoryTag() {}
    Public MapName As String
    Public TagCount As Integer
    ''' <summary>
    ''' Keyed by the tag's ident Integer, value is the MemoryTag.
    ''' </summary>
    Public TagsByIndent As New Hashtable
    ''' <summary>
    ''' Keyed by class1 &amp; ";" &amp; TagName, so equal names in different classes stay distinct.
    ''' </summary>
    Public TagsByName As New Hashtable
    Public MetaSize As Integer
    Public IndexAddress As Integer = &H40440000
    Public HeaderAddress As Integer = &H6A807C
    ''' <summary>
    ''' Read from the first four bytes at IndexAddress; start of the array of 32-byte tag entries.
    ''' </summary>
    Public TagsAddress As Integer
    ''' <summary>
    ''' Keyed by class1, value is a String array of the tag names in that class, in index order.
    ''' </summary>
    Public TagsByClass As New Hashtable
    ''' <summary>
    ''' One entry per distinct class1, sorted at the end of LoadMap.
    ''' </summary>
    Public Classess() As String = New String() {}
    Public TagNames() As String = New String() {}

    <DllImport("User32", EntryPoint:="GetWindowThreadProcessId", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
    Public Shared Function GetWindowThreadProcessId(ByVal hwnd As Int32, ByRef lpdwProcessId As Int32) As Int32
    End Function

    '/* OpenProcess() constants */
    Private Const PROCESS_ALL_ACCESS = &H1F0FFF
    Private Const PAGE_NOACCESS As Long = &H1
    Private Const PAGE_READONLY As Long = &H2
    Private Const PAGE_READWRITE As Long = &H4
    Private Const PAGE_WRITECOPY As Long = &H8
    Private Const PAGE_EXECUTE As Long = &H10
    Private Const PAGE_EXECUTE_READ As Long = &H20
    Private Const PAGE_EXECUTE_READWRITE As Long = &H40
    Private Const PAGE_EXECUTE_WRITECOPY As Long = &H80
    Private Const PAGE_GUARD As Long = &H100
    Private Const PAGE_NOCACHE As Long = &H200

    '/* Win API */
    <DllImport("kernel32", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
    Public Shared Function OpenProcess( _
    ByVal dwDesiredAccess As Integer, _
    ByVal bInheritHandle As Integer, _
    ByVal dwProcessId As Integer) As Integer
    End Function
    <DllImport("kernel32", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
    Public Shared Function CloseHandle(ByVal hObject As Integer) As Integer
    End Function
    Public Declare Function FindWindow Lib "User32" Alias "FindWindowA" ( _
    ByVal Classname As String, _
    ByVal WindowName As String) As Integer
    <DllImport("kernel32", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
    Public Shared Function WriteProcessMemory(ByVal hProcess As Integer, ByVal lpBaseAddress As Integer, ByRef lpBuffer As Integer, ByVal nSize As Integer, ByRef lpNumberOfBytesWritten As Integer) As Integer
    End Function
    <DllImport("kernel32", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
    Public Shared Function ReadProcessMemory(ByVal hProcess As Integer, ByVal lpBaseAddress As Integer, ByRef lpBuffer As Integer, ByVal nSize As Integer, ByRef lpNumberOfBytesWritten As Integer) As Integer
    End Function
    <DllImport("kernel32", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
    Public Shared Function VirtualProtectEx(ByVal hProcess As Integer, ByRef lpAddress As Object, ByVal dwSize As Integer, ByVal flNewProtect As Integer, ByRef lpflOldProtect As Integer) As Integer
    End Function

    ''' <summary>
    ''' Chr maps bytes of 128 and up through the ANSI code page, which .NET only has once the
    ''' code-page encodings are registered.
    ''' </summary>
    Shared Sub New()
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' Exits silently, leaving the fields untouched, when no "halo" process exists or OpenProcess
    ''' returns a zero handle.
    ''' </summary>
    Public Sub LoadMap()
        Dim hProc, MapNameByte, TagIndex, EntryAddress, TagSize As Integer, temp() As Byte
        Dim x, b, y As Integer, name As String, NewTagList(), CurrentTagList() As String
        Dim Processes() As Process = System.Diagnostics.Process.GetProcessesByName("halo")
        If Processes.Length = 0 Then Exit Sub
        hProc = OpenProcess(PROCESS_ALL_ACCESS, 0, Processes(0).Id)
        If hProc = 0 Then Exit Sub
        ' MetaSize is needed later to size the last tag, which has no following entry to measure
        ' against.
        ReadProcessMemory(hProc, &H6A8090, MetaSize, 4, 0)
        ' Nonzero seed so the loop runs at least once; each pass reads one byte of the name at
        ' HeaderAddress + 32 and stops after a zero byte is read, which is not appended.
        MapNameByte = 1
        MapName = ""
        y = 0
        While MapNameByte <> 0
            ReadProcessMemory(hProc, HeaderAddress + 32 + y, MapNameByte, 1, 0)
            If MapNameByte <> 0 Then MapName &= Chr(MapNameByte)
            y += 1
        End While
        ReadProcessMemory(hProc, IndexAddress, TagsAddress, 4, 0)
        ' The tag count sits 12 bytes after the tags pointer in the index header.
        ReadProcessMemory(hProc, IndexAddress + 12, TagCount, 4, 0)
        For TagIndex = 0 To TagCount - 1
            ReDim temp(4)
            ' Entries are 32 bytes apart, so entry 3 starts at TagsAddress + 96.
            EntryAddress = TagsAddress + (TagIndex * 32)
            Dim ThisDisplayTag As New MemoryTag
            ' Class codes are stored byte-reversed; bytes "a","b","c","d" at +0..+3 become the
            ' string "dcba".
            ReadProcessMemory(hProc, EntryAddress + 0, temp(0), 1, 0)
            ReadProcessMemory(hProc, EntryAddress + 1, temp(1), 1, 0)
            ReadProcessMemory(hProc, EntryAddress + 2, temp(2), 1, 0)
            ReadProcessMemory(hProc, EntryAddress + 3, temp(3), 1, 0)
            ThisDisplayTag.class1 = Chr(temp(3)) & Chr(temp(2)) & Chr(temp(1)) & Chr(temp(0))
            ReadProcessMemory(hProc, EntryAddress + 4, temp(0), 1, 0)
            ReadProcessMemory(hProc, EntryAddress + 5, temp(1), 1, 0)
            ReadProcessMemory(hProc, EntryAddress + 6, temp(2), 1, 0)
            ReadProcessMemory(hProc, EntryAddress + 7, temp(3), 1, 0)
            ThisDisplayTag.class2 = Chr(temp(3)) & Chr(temp(2)) & Chr(temp(1)) & Chr(temp(0))
            ReadProcessMemory(hProc, EntryAddress + 8, temp(0), 1, 0)
            ReadProcessMemory(hProc, EntryAddress + 9, temp(1), 1, 0)
            ReadProcessMemory(hProc, EntryAddress + 10, temp(2), 1, 0)
            ReadProcessMemory(hProc, EntryAddress + 11, temp(3), 1, 0)
            ThisDisplayTag.class3 = Chr(temp(3)) & Chr(temp(2)) & Chr(temp(1)) & Chr(temp(0))
            ' Remaining fields at +12..+28: ident, name pointer, tag data pointer and two Integers
            ' kept in Zeros.
            ReadProcessMemory(hProc, EntryAddress + 12, ThisDisplayTag.ident, 4, 0)
            ReadProcessMemory(hProc, EntryAddress + 16, ThisDisplayTag.NameOffset, 4, 0)
            ReadProcessMemory(hProc, EntryAddress + 20, ThisDisplayTag.TagOffset, 4, 0)
            ReadProcessMemory(hProc, EntryAddress + 24, ThisDisplayTag.Zeros(0), 4, 0)
            ReadProcessMemory(hProc, EntryAddress + 28, ThisDisplayTag.Zeros(1), 4, 0)
            name = ""
            x = 0
            ' NameOffset holds an address in the game's memory, not an offset into the entry, so
            ' the name is read byte by byte from there.
            ReadProcessMemory(hProc, ThisDisplayTag.NameOffset, b, 1, 0)
            While b <> 0
                ReadProcessMemory(hProc, ThisDisplayTag.NameOffset + x, b, 1, 0)
                If b <> 0 Then name &= Chr(b)
                x += 1
            End While
            ThisDisplayTag.TagName = name
            ' A tag's size is measured up to the next entry's TagOffset, read 20 bytes into the
            ' following entry (EntryAddress + 52).
            If TagIndex < TagCount - 1 Then
                ReadProcessMemory(hProc, EntryAddress + 20 + 32, TagSize, 4, 0)
            Else
                ' The last tag instead runs to IndexAddress + MetaSize, the end of the metadata
                ' block.
                TagSize = MetaSize + IndexAddress
            End If
            ' Example: TagOffset &H1000 with the next entry's TagOffset at &H1400 gives a TagSize
            ' of &H400.
            ThisDisplayTag.TagSize = TagSize - ThisDisplayTag.TagOffset
            ' Hashtable.Add throws ArgumentException on a duplicate key, which aborts the load
            ' partway through.
            TagsByName.Add(ThisDisplayTag.class1 & ";" & ThisDisplayTag.TagName, ThisDisplayTag)
            TagsByIndent.Add(ThisDisplayTag.ident, ThisDisplayTag)
            If TagsByClass.ContainsKey(ThisDisplayTag.class1) Then
                CurrentTagList = TagsByClass.Item(ThisDisplayTag.class1)
                ' Grows the array by one and writes the name into the new last slot; the grown
                ' array is stored back under the class key.
                ReDim Preserve CurrentTagList(CurrentTagList.Length)
                CurrentTagList(CurrentTagList.Length - 1) = ThisDisplayTag.TagName
                TagsByClass(ThisDisplayTag.class1) = CurrentTagList
            Else
                ReDim NewTagList(0)
                NewTagList(0) = ThisDisplayTag.TagName
                TagsByClass.Add(ThisDisplayTag.class1, NewTagList)
                ' A class enters Classess only the first time it is seen, so the list holds no
                ' duplicates.
                ReDim Preserve Classess(Classess.Length)
                Classess(Classess.Length - 1) = ThisDisplayTag.class1
            End If
            ReDim Preserve TagCache(TagCache.Length)
            TagCache(TagCache.Length - 1) = ThisDisplayTag
        Next
        ' Sorted once after all classes are collected; TagsByClass lists keep index order.
        Array.Sort(Classess)
        CloseHandle(hProc)
    End Sub

End Class
