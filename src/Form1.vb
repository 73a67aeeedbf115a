' Loads a map file, shows its entity text block in a text box for editing, and writes the edited
' block back. OpenFileNew reads the whole file into TheFile and checks the first four bytes to
' pick one of two header layouts. It then reads the entity block's offset and length, sets aside
' any bytes after the last "}", and shows the rest with CRLF breaks. SepEnt scans that text for
' classname lines to fill the list with names and positions that the list uses to jump.
' SaveFileNew writes the original bytes, lays the edited block over them in place or appends it at
' the end with the header updated, then reopens the saved file. IsOpen gates most actions, and
' PressedCancel carries WantToSave's outcome to callers that clear it first.
Imports System.ComponentModel
Partial Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'form variables
    Structure BSPFile
        ''' <summary>
        ''' FileData holds the whole file as read and is written back unchanged before the entity
        ''' block is laid over it on save.
        ''' </summary>
        Dim FileData As String
        ''' <summary>
        ''' Entity text up to and including the last "}", shown in TextBox1 with CRLF line breaks.
        ''' </summary>
        Dim EntData As String
        ''' <summary>
        ''' Whatever follows the last "}" in the block, kept aside so it is appended unchanged on
        ''' save.
        ''' </summary>
        Dim AfterEntData As String
        ''' <summary>
        ''' -1 while unchecked, then 30 or 19 from the first four bytes; it selects the header
        ''' positions used on open and save.
        ''' </summary>
        Dim FileType As Integer
        Dim FileName As String
        ''' <summary>
        ''' True when no directory entry starts past the entity block, so the block may grow in
        ''' place without overwriting other data.
        ''' </summary>
        Dim IsEntLumpAtEnd As Boolean
        ''' <summary>
        ''' Zero-based byte offset from the header; 1 is added for the one-based FileGet and FilePut
        ''' positions.
        ''' </summary>
        Dim OrigEntStartOffset As Integer
        Dim OrigEntLength As Integer
        ''' <summary>
        ''' Used on save as the new offset when a grown block is appended at the end of the file.
        ''' </summary>
        Dim OrigFileSize As Integer
        ''' <summary>
        ''' Entity names and their one-based start positions in TextBox1.Text, filled in parallel by
        ''' SepEnt, so item n of each describes the same line.
        ''' </summary>
        Dim EntsTot As Collection
        Dim EntsTotN As Collection
    End Structure
    Dim TheFile As BSPFile
    ''' <summary>
    ''' Set to True by WantToSave when the user cancels or the save fails; callers clear it first
    ''' and read it afterwards.
    ''' </summary>
    Dim PressedCancel As Boolean
    Dim SearchString As String = ""
    ''' <summary>
    ''' Path read by OpenFileNew, which takes no parameter, so it must be set before each call.
    ''' </summary>
    Dim TheFileName As String
    ''' <summary>
    ''' False until a file opens; while False, save, search and the save prompt do nothing or warn.
    ''' </summary>
    Dim IsOpen As Boolean
    ''' <summary>
    ''' One-based position of the last match, or 0 after a miss; find-next searches from one past
    ''' it.
    ''' </summary>
    Dim SearchPos As Integer = 1

    'consts
    Private Const HLHeader As String = Chr(30) + Chr(0) + Chr(0) + Chr(0)
    ''' <summary>
    ''' Compared with the first four characters of the file, as HLHeader is.
    ''' </summary>
    Private Const HL2Header As String = "VBSP"
    Private Const FormTitle As String = "EntEd v1.0"
    ''' <summary>
    ''' Exact prefix of a line naming an entity, trailing space included, so Len(CNstr) is 12.
    ''' </summary>
    Private Const CNstr = """classname"" "

    ''' <summary>
    ''' Rebuilds both collections and the list from the current text, so names and positions match
    ''' what is on screen; a line must start with CNstr at column one to be listed.
    ''' </summary>
    Private Sub SepEnt()
        'Separate the entities, find their names, add them to listbox1
        If IsOpen = False Then
            Exit Sub
        End If
        Dim ct As String = TextBox1.Text
        Dim CA() As String = Split(ct, vbLf)
        Dim LC As Long
        Dim CharsS As Long
        TheFile.EntsTot = New Collection
        TheFile.EntsTotN = New Collection
        ' CharsS is the 1-based start of each line, adding 1 for the LF removed by Split (a CR stays in the line).
        ' Example: lines "{" and a classname line start at 1 and 4.
        CharsS = 1
        For LC = 0 To CA.GetUpperBound(0)
            If Mid(CA(LC), 1, Len(CNstr)) = CNstr Then
                ' The name is everything after the first space, with quotes and a line's CR stripped.
                TheFile.EntsTot.Add(Replace(Replace(Split(CA(LC), " ", 2)(1), """", ""), vbCr, ""))
                TheFile.EntsTotN.Add(CharsS)
            End If
            CharsS = CharsS + Len(CA(LC)) + 1
        Next
        ' The list is refilled from the collection, so list index i maps to collection item i + 1.
        ListBox1.Items.Clear()
        For LC = 1 To TheFile.EntsTot.Count
            ListBox1.Items.Add(TheFile.EntsTot.Item(LC))
        Next
    End Sub

    ''' <summary>
    ''' Any failure restores the previous file's state and returns before the text box or title
    ''' change. Success returns 0, the function's default value.
    ''' </summary>
    Private Function OpenFileNew() As Long
        'returns 0 if successful
        'returns 1 if invalid file type
        'returns 2 if error opening file
        Dim ofp As Integer
        Dim TestLoop As Integer
        Dim TempInt As Integer
        ' The open map's state, put back if the new file can't be opened.
        Dim OldFile As BSPFile = TheFile
        TheFile = New BSPFile
        TheFile.FileName = TheFileName
        Try
            ofp = FreeFile()
            ' The file length sizes the buffer so one FileGet reads the whole file into a string.
            TheFile.OrigFileSize = New System.IO.FileInfo(TheFile.FileName).Length
            FileOpen(ofp, TheFile.FileName, OpenMode.Binary)
            TheFile.FileData = New String(" ", TheFile.OrigFileSize)
            FileGet(ofp, TheFile.FileData, 1)
            FileClose(ofp)
        Catch
            TheFile = OldFile
            OpenFileNew = 2
            Exit Function
        End Try
        TheFile.FileType = -1
        ' Only the first four characters decide the format; anything else is refused with code 1.
        Select Case Mid(TheFile.FileData, 1, 4)
            Case HLHeader
                TheFile.FileType = 30
            Case HL2Header
                TheFile.FileType = 19
            Case Else
                TheFile = OldFile
                OpenFileNew = 1
                Exit Function
        End Select
        Select Case TheFile.FileType
            Case 30
                'construct entity entry table
                Try
                    ofp = FreeFile()
                    FileOpen(ofp, TheFile.FileName, OpenMode.Binary)
                    ' Four-byte integers: the block's offset at byte 5 and its length at byte 9,
                    ' which form the first directory entry.
                    FileGet(ofp, TheFile.OrigEntStartOffset, 5)
                    FileGet(ofp, TheFile.OrigEntLength, 9)
                    TheFile.IsEntLumpAtEnd = True
                    ' Entry 0 is the entity block itself. If any of the 15 eight-byte directory
                    ' entries starts past it, the block is not last and may not grow in place.
                    For TestLoop = 0 To 14
                        FileGet(ofp, TempInt, 5 + TestLoop * 8)
                        If TempInt > TheFile.OrigEntStartOffset Then
                            TheFile.IsEntLumpAtEnd = False
                            Exit For
                        End If
                    Next
                    TheFile.EntData = New String(" ", TheFile.OrigEntLength)
                    FileGet(ofp, TheFile.EntData, TheFile.OrigEntStartOffset + 1)
                    ' Example: a 1000-byte block whose last "}" is at 998 gives 998 characters of
                    ' text and 2 set aside. With no "}", InStrRev gives 0, so the whole block is
                    ' set aside and the text is empty.
                    TempInt = InStrRev(TheFile.EntData, "}")
                    If TempInt < Len(TheFile.EntData) Then
                        TheFile.AfterEntData = Mid(TheFile.EntData, TempInt + 1, Len(TheFile.EntData) - TempInt)
                        TheFile.EntData = Mid(TheFile.EntData, 1, TempInt)
                    Else
                        TheFile.AfterEntData = ""
                    End If
                    ' Converting CRLF to LF first keeps existing CRLF pairs from turning into CR
                    ' CR LF.
                    TheFile.EntData = Replace(Replace(TheFile.EntData, vbCrLf, vbLf), vbLf, vbCrLf)
                    FileClose(ofp)
                Catch
                    FileClose(ofp)
                    TheFile = OldFile
                    OpenFileNew = 2
                    Exit Function
                End Try
            Case 19
                Try
                    ofp = FreeFile()
                    FileOpen(ofp, TheFileName, OpenMode.Binary)
                    ' This layout has 8 bytes before the directory: offset at byte 9, length at
                    ' byte 13, and entries 16 bytes apart, so the loop checks 51 offsets, starting
                    ' with the entity block's own.
                    FileGet(ofp, TheFile.OrigEntStartOffset, 9)
                    FileGet(ofp, TheFile.OrigEntLength, 13)
                    TheFile.IsEntLumpAtEnd = True
                    For TestLoop = 0 To 50
                        FileGet(ofp, TempInt, 9 + TestLoop * 16)
                        If TempInt > TheFile.OrigEntStartOffset Then
                            TheFile.IsEntLumpAtEnd = False
                            Exit For
                        End If
                    Next
                    TheFile.EntData = New String(" ", TheFile.OrigEntLength)
                    FileGet(ofp, TheFile.EntData, TheFile.OrigEntStartOffset + 1)
                    TempInt = InStrRev(TheFile.EntData, "}")
                    If TempInt < Len(TheFile.EntData) Then
                        TheFile.AfterEntData = Mid(TheFile.EntData, TempInt + 1, Len(TheFile.EntData) - TempInt)
                        TheFile.EntData = Mid(TheFile.EntData, 1, TempInt)
                    Else
                        TheFile.AfterEntData = ""
                    End If
                    TheFile.EntData = Replace(Replace(TheFile.EntData, vbCrLf, vbLf), vbLf, vbCrLf)
                    FileClose(ofp)
                Catch
                    FileClose(ofp)
                    TheFile = OldFile
                    OpenFileNew = 2
                    Exit Function
                End Try
        End Select
        ' State and UI change only after every read succeeded; sfd then suggests the opened path.
        TextBox1.Text = TheFile.EntData
        Me.Text = FormTitle & " - " & New System.IO.FileInfo(TheFile.FileName).Name
        IsOpen = True
        sfd.FileName = TheFile.FileName
        ' SepEnt returns at once unless IsOpen is True, so it must run after the flag is set.
        Call SepEnt()
    End Function

    ''' <summary>
    ''' Writes the open map with the edited text to NewFileName and reopens it, so a later save
    ''' starts from the new layout. Returns 0 on success, as no branch sets a value then.
    ''' </summary>
    Private Function SaveFileNew(ByVal NewFileName As String) As Long
        'returns 0 if successful
        'returns 1 if file not open
        'returns 2 if error saving file
        Dim ofp As Integer
        If IsOpen = False Then
            SaveFileNew = 1
            Exit Function
        End If
        TheFile.EntData = TextBox1.Text
        ' Line breaks go back to LF before lengths are measured, so the stored length counts the
        ' text as it is written.
        TheFile.EntData = Replace(TheFile.EntData, vbCrLf, vbLf)
        Try
            ' Binary mode does not truncate an existing file, so it is deleted first; otherwise a
            ' shorter result would keep stale bytes at its end.
            If New System.IO.FileInfo(NewFileName).Exists Then
                Kill(NewFileName)
            End If
            ofp = FreeFile()
            FileOpen(ofp, NewFileName, OpenMode.Binary)
            ' The original bytes go down first and the entity block is written over them; bytes
            ' past its new length stay as in FileData.
            FilePut(ofp, TheFile.FileData, 1)
            Select Case TheFile.FileType
                Case 30
                    ' In place when the block is last or still fits. Example: old length 500 and
                    ' new text plus tail 480 fits; 520 with other data after it does not, so the
                    ' block goes to OrigFileSize, the header offset points there and the old copy
                    ' stays in the file.
                    If TheFile.IsEntLumpAtEnd Or (Len(TheFile.EntData) + Len(TheFile.AfterEntData)) <= TheFile.OrigEntLength Then
                        FilePut(ofp, TheFile.EntData & TheFile.AfterEntData, TheFile.OrigEntStartOffset + 1)
                        FilePut(ofp, Len(TheFile.EntData) + Len(TheFile.AfterEntData), 9)
                    Else
                        FilePut(ofp, TheFile.OrigFileSize, 5)
                        FilePut(ofp, Len(TheFile.EntData) + Len(TheFile.AfterEntData), 9)
                        FilePut(ofp, TheFile.EntData & TheFile.AfterEntData, TheFile.OrigFileSize + 1)
                    End If
                Case 19
                    ' Same choice for the second layout, with offset and length at bytes 9 and 13.
                    If TheFile.IsEntLumpAtEnd Or (Len(TheFile.EntData) + Len(TheFile.AfterEntData)) <= TheFile.OrigEntLength Then
                        FilePut(ofp, TheFile.EntData & TheFile.AfterEntData, TheFile.OrigEntStartOffset + 1)
                        FilePut(ofp, Len(TheFile.EntData) + Len(TheFile.AfterEntData), 13)
                    Else
                        FilePut(ofp, TheFile.OrigFileSize, 9)
                        FilePut(ofp, Len(TheFile.EntData) + Len(TheFile.AfterEntData), 13)
                        FilePut(ofp, TheFile.EntData & TheFile.AfterEntData, TheFile.OrigFileSize + 1)
                    End If
            End Select
            FileClose(ofp)
            ' InitVars clears the form and IsOpen, then OpenFileNew reloads from the saved file so
            ' offsets and sizes match it.
            Call InitVars()
            TheFileName = NewFileName
            Call OpenFileNew()
            ofd.FileName = TheFile.FileName
        Catch ex As Exception
            ' Closing flushes again, and after a failed write that throws too.
            Try
                FileClose(ofp)
            Catch
            End Try
            MsgBox("ERROR:" + vbCrLf + ex.ToString(), MsgBoxStyle.OKOnly, FormTitle)
            SaveFileNew = 2
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Argument 0 is the program itself, so a path given as argument 1 opens at start; a path that
    ''' does not exist is ignored without a message.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim CommandLine() As String
        Dim OFIO As Long
        Call InitVars()
        CommandLine = Environment.GetCommandLineArgs()
        If CommandLine.GetUpperBound(0) >= 1 Then
            If New System.IO.FileInfo(CommandLine(1)).Exists Then
                TheFileName = CommandLine(1)
                OFIO = OpenFileNew()
                Select Case OFIO
                    Case 1
                        MsgBox("Unsupported BSP Type", MsgBoxStyle.OKOnly, FormTitle)
                    Case 2
                        MsgBox("Error opening file. File may be corrupt.", MsgBoxStyle.OKOnly, FormTitle)
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the form to the no-file state; used at start and before reloading after a save.
    ''' </summary>
    Private Sub InitVars()
        TheFile = New BSPFile
        TheFileName = ""
        IsOpen = False
        ofd.Filter = "BSP Files | *.bsp"
        sfd.Filter = "BSP Files | *.bsp"
        PressedCancel = False
        TextBox1.Text = ""
        Me.Text = FormTitle
        SearchPos = 1
    End Sub

    Private Sub WantToSave()
        'asks to save changes
        'sets PressedCancel if the user cancels or the save fails
        Dim msgret As MsgBoxResult
        Dim SFNIO As Long
        If IsOpen = False Then
            Exit Sub
        End If
        ' No returns leaving PressedCancel as the caller set it; Yes saves through sfd, which
        ' holds the current path after an open.
        msgret = MsgBox("Do you want to save the file " & (New System.IO.FileInfo(TheFile.FileName).Name) & "?", MsgBoxStyle.YesNoCancel, FormTitle)
        Select Case msgret
            Case MsgBoxResult.Yes
                If sfd.ShowDialog = DialogResult.Cancel Then
                    PressedCancel = True
                    Exit Sub
                End If
                SFNIO = SaveFileNew(sfd.FileName)
                Select Case SFNIO
                    Case 0
                        MsgBox("Successfully saved " + TheFile.FileName, MsgBoxStyle.OKOnly, FormTitle)
                    Case 1
                        MsgBox("No File Open", MsgBoxStyle.OKOnly, FormTitle)
                    Case 2
                        MsgBox("Could not save file.", MsgBoxStyle.OKOnly, FormTitle)
                        ' A failed save counts as a cancel, so the caller does not go on to
                        ' replace or close the unsaved text.
                        PressedCancel = True
                End Select
            Case MsgBoxResult.No
            Case MsgBoxResult.Cancel
                PressedCancel = True
        End Select
    End Sub

    ''' <summary>
    ''' The file to open is picked before the save prompt; cancelling either one, or a failed open,
    ''' leaves the current file loaded.
    ''' </summary>
    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem3.Click
        Dim OFIO As Long
        If ofd.ShowDialog = DialogResult.Cancel Then
            Exit Sub
        End If
        PressedCancel = False
        Call WantToSave()
        If PressedCancel Then
            Exit Sub
        End If
        TheFileName = ofd.FileName
        OFIO = OpenFileNew()
        Select Case OFIO
            Case 1
                MsgBox("Unsupported BSP Type", MsgBoxStyle.OKOnly, FormTitle)
            Case 2
                MsgBox("Error opening file. File may be corrupt.", MsgBoxStyle.OKOnly, FormTitle)
        End Select
    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click
        Dim SFNIO As Long
        If IsOpen = False Then
            MsgBox("No File Open", MsgBoxStyle.OKOnly, FormTitle)
            Exit Sub
        End If
        If sfd.ShowDialog = DialogResult.Cancel Then
            Exit Sub
        End If
        SFNIO = SaveFileNew(sfd.FileName)
        Select Case SFNIO
            Case 0
                MsgBox("Successfully saved " + TheFile.FileName, MsgBoxStyle.OKOnly, FormTitle)
            Case 1
                MsgBox("No File Open", MsgBoxStyle.OKOnly, FormTitle)
            Case 2
                ' Unlike in WantToSave, a failed save here only shows a message.
                MsgBox("Could not save file.", MsgBoxStyle.OKOnly, FormTitle)
        End Select
    End Sub

    ''' <summary>
    ''' End stops the program at once, so the Closing handler does not prompt a second time.
    ''' </summary>
    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem6.Click
        PressedCancel = False
        If IsOpen Then
            WantToSave()
        End If
        If Not PressedCancel Then
            End
        End If
    End Sub

    ''' <summary>
    ''' Setting e.Cancel keeps the window open when the user cancels the prompt or the save fails.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If IsOpen Then
            PressedCancel = False
            WantToSave()
            If PressedCancel Then
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub MenuItem8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem8.Click
        MsgBox("EntEd v1.0" & vbCrLf & "by jdoe" & vbCrLf & "August 26, 2004" & vbCrLf & "http://ented.example" & vbCrLf & vbCrLf & _
                "Thanks to helper_one for some suggestions" & vbCrLf & "Also thanks to beta testers: tester_a, tester_b, tester_c, tester_d, tester_e, tester_f, tester_g" & vbCrLf & vbCrLf & _
                "By using this program you agree not to hold the author responsible for any unintended side-effects to your computer or game files.", MsgBoxStyle.OKOnly, FormTitle)
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        ' The index is -1 when nothing is selected, as after SepEnt clears the list.
        If ListBox1.SelectedIndex < 0 Then
            Exit Sub
        End If
        ' Collection items are one-based and TextBox positions zero-based, hence +1 and -1. The
        ' length covers the whole "classname" "name" pair: for light, 12 + 2 + 5 = 19 characters.
        ' Positions are valid only for the text as it was at the last SepEnt.
        TextBox1.Select(TheFile.EntsTotN.Item(ListBox1.SelectedIndex + 1) - 1, Len(CNstr) + 2 + Len(ListBox1.SelectedItem))
        TextBox1.ScrollToCaret()
    End Sub

    Private Sub TextBox1_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.LostFocus
        ' Re-parsing when the box loses focus keeps the list and stored positions in step with
        ' edits.
        Call SepEnt()
    End Sub

    Private Sub MenuItem9_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem9.Click
        If IsOpen = False Then
            Exit Sub
        End If
        ' The last term is offered as the default and the search restarts from the top.
        SearchString = InputBox("Enter text to search for:", , SearchString)
        SearchPos = 1
        SearchPos = InStr(SearchPos, TextBox1.Text, SearchString)
        If SearchPos <= 0 Then
            MsgBox("Text not found", MsgBoxStyle.OKOnly, FormTitle)
        Else
            ' InStr positions are one-based and Select is zero-based.
            TextBox1.Select(SearchPos - 1, Len(SearchString))
            TextBox1.ScrollToCaret()
        End If
    End Sub

    Private Sub MenuItem10_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem10.Click
        If IsOpen = False Then
            Exit Sub
        End If
        ' Searches from one past the last match and wraps to the top when nothing follows.
        ' Example: matches at 5 and 40 with SearchPos 40 try from 41, fail, and restart to select
        ' 5. After a miss SearchPos is 0, so the next search begins at 1.
        SearchPos = InStr(SearchPos + 1, TextBox1.Text, SearchString)
        If SearchPos <= 0 Then
            SearchPos = InStr(1, TextBox1.Text, SearchString)
        End If
        If SearchPos <= 0 Then
            MsgBox("Text not found", MsgBoxStyle.OKOnly, FormTitle)
        End If
        If SearchPos > 0 Then
            TextBox1.Select(SearchPos - 1, Len(SearchString))
            TextBox1.ScrollToCaret()
        End If
    End Sub
End Class
