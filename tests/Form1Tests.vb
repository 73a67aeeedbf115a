Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Tests for Form1 that drive its non-public members by reflection and check the files it writes
''' byte for byte. MakeMap writes a small version-30 or VBSP map to a temp file, and Open loads it
''' through InitVars and then OpenFileNew. Each test then edits the text box, fires a handler or
''' clicks a menu item, and reads back the list, selection, title or saved bytes. OpenFileNew and
''' SaveFileNew return a status code: 0 on success, 1 or 2 when refused. The save tests compare
''' header entries and file lengths to show whether the entity text was rewritten in place or
''' appended.
''' </summary>
Public Class Form1Tests
    ' The entity text as a map holds it: LF line ends, and bytes after the last "}".
    Private Const EntText As String = "{" & vbLf & """classname"" ""worldspawn""" & vbLf & "}" & vbLf &
        "{" & vbLf & """origin"" ""0 0 0""" & vbLf & """classname"" ""info_player_start""" & vbLf & "}"
    ''' <summary>
    ''' The exact 83-byte block the file stores. The text box shows only EntText with CRLF line
    ''' ends, so a save must turn them back into LF and restore the LF and NUL after the last "}".
    ''' </summary>
    Private Const Ents As String = EntText & vbLf & Chr(0)
    ' An entity added in the text box.
    Private Const Light As String = vbCrLf & "{" & vbCrLf & """classname"" ""light""" & vbCrLf & "}"
    ''' <summary>
    ''' Holds every byte value 0 to 255, so any save that moves or alters this block fails the byte
    ''' comparisons.
    ''' </summary>
    Private Shared ReadOnly Binary As Byte() = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray()

    ' A version-30 map is the version and 15 entries (offset, length); a VBSP map is "VBSP", a
    ' version, 64 entries (offset, length, version, four-cc) and a revision. Entry 0 is the entity
    ' text, entry 1 a block of every byte value, placed after the text or, with entLast, before it.
    Private Shared Function MakeMap(vbsp As Boolean, Optional entLast As Boolean = False) As String
        Dim path = IO.Path.GetTempFileName()
        Dim text = Encoding.ASCII.GetBytes(Ents)
        Dim entrySize = If(vbsp, 16, 8)
        ' Sets the header size: 4 + 120 = 124 bytes for version 30, and 4 + 4 + 1024 + 4 = 1036
        ' for VBSP. For version 30 without entLast, the text sits at 124, the block at 207, and
        ' the file is 463 bytes.
        Dim headerSize = If(vbsp, 8 + 64 * 16 + 4, 4 + 15 * 8)
        Dim entOffset = If(entLast, headerSize + 256, headerSize)
        Dim binOffset = If(entLast, headerSize, headerSize + text.Length)
        Using w As New BinaryWriter(File.Create(path))
            w.Write(If(vbsp, Encoding.ASCII.GetBytes("VBSP"), BitConverter.GetBytes(30)))
            If vbsp Then w.Write(19)
            w.Write(entOffset) : w.Write(text.Length)
            ' Skips a VBSP entry's version and four-cc (8 bytes) and skips nothing for version 30,
            ' so entry 1 starts right after entry 0.
            w.Seek(entrySize - 8, SeekOrigin.Current)
            w.Write(binOffset) : w.Write(256)
            w.Seek(entOffset, SeekOrigin.Begin) : w.Write(text)
            w.Seek(binOffset, SeekOrigin.Begin) : w.Write(Binary)
        End Using
        Return path
    End Function

    ''' <summary>
    ''' Invokes a non-public instance method by name and returns its boxed result. The tests compare
    ''' that result with Long values, which match only a boxed Long.
    ''' </summary>
    Private Shared Function Run(form As Form1, name As String, ParamArray args() As Object) As Object
        Return GetType(Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, args)
    End Function

    Private Shared Sub SetField(form As Form1, name As String, value As Object)
        GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, value)
    End Sub

    ' As the program does it: InitVars on load, then OpenFileNew on the chosen name.
    Private Shared Function Open(path As String) As Form1
        Dim form As New Form1
        Run(form, "InitVars")
        SetField(form, "TheFileName", path)
        ' Opening the map must succeed with status 0; the refusal codes are checked separately.
        Assert.Equal(0L, Run(form, "OpenFileNew"))
        Return form
    End Function

    Private Shared Function Text(form As Form1) As TextBox
        Return form.Controls("TextBox1")
    End Function

    Private Shared Function List(form As Form1) As String()
        Return CType(form.Controls("ListBox1"), ListBox).Items.Cast(Of String)().ToArray()
    End Function

    Private Shared Function Entry(data As Byte(), position As Integer) As Integer
        Return BitConverter.ToInt32(data, position)
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub OpenShowsTextListAndTitle(vbsp As Boolean)
        Dim path = MakeMap(vbsp)
        Dim form = Open(path)
        ' The text box holds the entity text with CRLF line ends, and the trailing LF and NUL are
        ' not shown.
        Assert.Equal(Replace(EntText, vbLf, vbCrLf), Text(form).Text)
        Assert.Equal({"worldspawn", "info_player_start"}, List(form))
        Assert.Equal("EntEd v1.0 - " & IO.Path.GetFileName(path), form.Text)
    End Sub

    <Fact>
    Public Sub OpenRefusesMissingFileAndOtherHeaderAndKeepsTheOpenMap()
        Dim map = MakeMap(False)
        Dim form = Open(map)
        Dim path = IO.Path.GetTempFileName()
        ' Long enough to hold a header, but it starts with neither version 30 nor "VBSP".
        File.WriteAllBytes(path, Encoding.ASCII.GetBytes("IBSP" & New String("x"c, 200)))
        SetField(form, "TheFileName", path & ".none")
        ' A missing file returns 2 and an unknown header returns 1.
        Assert.Equal(2L, Run(form, "OpenFileNew"))
        SetField(form, "TheFileName", path)
        Assert.Equal(1L, Run(form, "OpenFileNew"))
        ' The map still open saves as it was, not as the refused file.
        Assert.Equal(0L, Run(form, "SaveFileNew", path & ".saved"))
        ' The unchanged text is saved byte-identical to the map file, which shows that neither
        ' refused open replaced the loaded data.
        Assert.Equal(File.ReadAllBytes(map), File.ReadAllBytes(path & ".saved"))
    End Sub

    <Fact>
    Public Sub PickingAnEntrySelectsItsClassnameLine()
        Dim form = Open(MakeMap(False))
        CType(form.Controls("ListBox1"), ListBox).SelectedIndex = 1
        ' The selection covers the classname line of the entity at that list index, without its
        ' line end.
        Assert.Equal("""classname"" ""info_player_start""", Text(form).SelectedText)
    End Sub

    <Fact>
    Public Sub LosingFocusRebuildsTheList()
        Dim form = Open(MakeMap(False))
        Text(form).Text = Replace(Text(form).Text, "worldspawn", "world") & Light
        ' Called directly with the text box as sender, because no real focus change happens in a
        ' test.
        Run(form, "TextBox1_LostFocus", Text(form), EventArgs.Empty)
        Assert.Equal({"world", "info_player_start", "light"}, List(form))
    End Sub

    <Fact>
    Public Sub LinesEndedByLfAloneAreListedAndPicked()
        Dim form = Open(MakeMap(False))
        ' The new entity is joined with CRLF but uses LF alone inside, so the parser must accept
        ' both line ends.
        Text(form).Text = Text(form).Text & vbCrLf & "{" & vbLf & """classname"" ""monster_x""" & vbLf & "}"
        Run(form, "TextBox1_LostFocus", Text(form), EventArgs.Empty)
        Assert.Equal({"worldspawn", "info_player_start", "monster_x"}, List(form))
        CType(form.Controls("ListBox1"), ListBox).SelectedIndex = 2
        Assert.Equal("""classname"" ""monster_x""", Text(form).SelectedText)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub SaveAsPatchesTheMap(vbsp As Boolean)
        Dim path = MakeMap(vbsp)
        Dim original = File.ReadAllBytes(path)
        ' Byte position of entry 0's offset: after the 4-byte version, or after "VBSP" and the
        ' version. The entry's length follows 4 bytes later.
        Dim field = If(vbsp, 8, 4)
        Dim offset = Entry(original, field)
        Dim form = Open(path)

        ' Shorter: written in place, every byte past it as it was.
        Text(form).Text = Replace(Text(form).Text, "worldspawn", "w")
        Dim shorter = path & ".short"
        Assert.Equal(0L, Run(form, "SaveFileNew", shorter))
        Dim saved = File.ReadAllBytes(shorter)
        ' The text is 83 - 9 = 74 bytes, with LF line ends and the LF and NUL trailer restored.
        Dim written = Replace(Ents, "worldspawn", "w")
        Assert.Equal(written.Length, Entry(saved, field + 4))
        Assert.Equal(offset, Entry(saved, field))
        Assert.Equal(written, Encoding.ASCII.GetString(saved, offset, written.Length))
        ' The last 9 bytes of the old text and the whole block after it stay as they were, and
        ' both byte sequences must have equal length, so the file size is unchanged.
        Assert.Equal(original.Skip(offset + written.Length), saved.Skip(offset + written.Length))
        Assert.Equal("EntEd v1.0 - " & IO.Path.GetFileName(shorter), form.Text)

        ' Longer, and the block is not last: appended at the old end, the offset pointed there.
        Text(form).Text = Replace(Text(form).Text, "info_player_start", "info_player_deathmatch")
        Dim longer = path & ".long"
        Assert.Equal(0L, Run(form, "SaveFileNew", longer))
        ' The text is now 79 bytes, more than the 74 the entry records, so it is appended even
        ' though the first text took 83.
        written = Replace(written, "info_player_start", "info_player_deathmatch")
        Dim before = saved
        saved = File.ReadAllBytes(longer)
        ' The new offset is the length of the file saved before, where the appended text begins.
        Assert.Equal(before.Length, Entry(saved, field))
        Assert.Equal(written.Length, Entry(saved, field + 4))
        Assert.Equal(written, Encoding.ASCII.GetString(saved, before.Length, written.Length))
        Assert.Equal(before.Length + written.Length, saved.Length)
        ' Every byte from entry 1 through the old end is unchanged, including the 74-byte text
        ' left at its old place.
        Assert.Equal(before.Skip(field + 8), saved.Skip(field + 8).Take(before.Length - field - 8))
    End Sub

    <Fact>
    Public Sub SaveAsWithNoMapOpenReturns1()
        Dim form As New Form1
        Run(form, "InitVars")
        ' Returns 1 when no map has been opened.
        Assert.Equal(1L, Run(form, "SaveFileNew", IO.Path.GetTempFileName()))
    End Sub

    <Fact>
    Public Sub LastBlockGrowsInPlace()
        Dim path = MakeMap(False, entLast:=True)
        Dim original = File.ReadAllBytes(path)
        Dim form = Open(path)
        Text(form).Text = Text(form).Text & Light
        Dim grown = path & ".grown"
        Assert.Equal(0L, Run(form, "SaveFileNew", grown))
        Dim saved = File.ReadAllBytes(grown)
        ' Light is 27 characters with CRLF and 24 with LF, so the text grows by 24 bytes.
        Dim growth = Len(Replace(Light, vbCrLf, vbLf))
        ' With nothing after the text, its offset at byte 4 stays the same, while its length at
        ' byte 8 and the file size both grow by 24.
        Assert.Equal(Entry(original, 4), Entry(saved, 4))
        Assert.Equal(Entry(original, 8) + growth, Entry(saved, 8))
        Assert.Equal(original.Length + growth, saved.Length)
    End Sub

    <Fact>
    Public Sub FindNextSelectsNextMatchAndWraps()
        Dim form = Open(MakeMap(False))
        SetField(form, "SearchString", "classname")
        Dim findNext = form.Menu.MenuItems(1).MenuItems(1)
        Dim first = InStr(Text(form).Text, "classname") - 1
        ' InStr is 1-based, so first + 1 is the 1-based start of the first match; starting one
        ' character later finds the second match.
        Dim second = InStr(first + 2, Text(form).Text, "classname") - 1
        ' The text holds "classname" only twice, so the third click wraps back to the first match;
        ' 9 is the length of "classname".
        For Each expected In {first, second, first}
            findNext.PerformClick()
            Assert.Equal(expected, Text(form).SelectionStart)
            Assert.Equal(9, Text(form).SelectionLength)
        Next
    End Sub
End Class
