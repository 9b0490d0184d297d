' Runs the built program as a child process, the way a user runs it, on .tap files that each test
' writes into a folder of its own. The program keeps its switches in module-level flags and /H ends
' the process, so Main is never called in the test process itself.
Public Class ProgramTests
    Implements IDisposable

    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("tap").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' A bytes header body: flag 0, type, the ten name bytes "game" and the data length word,
    ''' followed by two parameter words left at 0.
    ''' </summary>
    Private Shared Function Header(DataType As Byte, DataLength As Integer) As Byte()
        Dim Body(17) As Byte
        Body(1) = DataType
        Text.Encoding.ASCII.GetBytes("game      ").CopyTo(Body, 2)
        Body(12) = DataLength Mod 256
        Body(13) = DataLength \ 256
        Return Body
    End Function

    ''' <summary>
    ''' Puts the length word before the flag and body, and their XOR checksum after them.
    ''' </summary>
    Private Shared Function Block(Body As Byte()) As Byte()
        Dim Checksum As Byte = 0
        For Each BodyByte In Body
            Checksum = Checksum Xor BodyByte
        Next
        Return New Byte() {(Body.Length + 1) Mod 256, (Body.Length + 1) \ 256}.Concat(Body).Concat({Checksum}).ToArray()
    End Function

    Private Shared ReadOnly GoodTap As Byte() = Block(Header(3, 4)).Concat(Block(New Byte() {255, 1, 2, 3, 4})).ToArray()

    ''' <summary>
    ''' Writes game.tap with both checksums changed: the header's from 0x09 to 0x08 and the data
    ''' block's from 0xFB to 0xFA. Returns the bytes written.
    ''' </summary>
    Private Function WriteBrokenTap() As Byte()
        Dim Bytes = GoodTap.ToArray()
        Bytes(20) = Bytes(20) Xor 1
        Bytes(Bytes.Length - 1) = Bytes(Bytes.Length - 1) Xor 1
        File.WriteAllBytes(Path.Combine(Folder, "game.tap"), Bytes)
        Return Bytes
    End Function

    ''' <summary>
    ''' Runs the program in the test's folder and returns what it printed. A key is typed under
    ''' script, which gives the confirmation prompt the terminal that Console.ReadKey needs. Prefix
    ''' is shell text put before the command, such as a limit on the size of written files.
    ''' </summary>
    Private Function Run(Arguments As String, Optional Key As String = "", Optional Prefix As String = "") As String
        Dim Command = Prefix & "dotnet " & Path.Combine(AppContext.BaseDirectory, "UpdateTapChecksums.dll") & " " & Arguments
        Dim StartInfo = New ProcessStartInfo(If(Key = "", "bash", "script"), If(Key = "", {"-c", Command}, {"-qec", Command, "/dev/null"})) With {
            .WorkingDirectory = Folder, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using Child = Process.Start(StartInfo)
            Child.StandardInput.Write(Key)
            Child.StandardInput.Close()
            Run = Child.StandardOutput.ReadToEnd()
            Child.WaitForExit()
        End Using
    End Function

    Private Function TapBytes(Name As String) As Byte()
        Return File.ReadAllBytes(Path.Combine(Folder, Name))
    End Function

    <Fact>
    Public Sub HelpIsShownInEnglishAndInGreek()
        Assert.Contains("Usage: UPDATETAPCHECKSUMS [drive:][path][filename]", Run("/H"))
        Assert.Contains("Χρήση: UPDATETAPCHECKSUMS", Run("/EL"))
    End Sub

    <Fact>
    Public Sub DontUpdateReportsEachBlockAndLeavesTheFile()
        Dim Broken = WriteBrokenTap()
        Dim Output = Run("/D /I game.tap")
        Assert.Contains("The TAP file contains 2 data blocks:", Output)
        Assert.Contains("Data block type: Byte header" & vbCrLf & "Offset: 0x00" & vbCrLf & "Name: game", Output)
        Assert.Contains("Data block checksum byte was updated from 0x08 (8) to 0x09 (9)", Output)
        Assert.Contains("Data block type: Standard data (byte)" & vbCrLf & "Offset: 0x15", Output)
        Assert.Contains("Data block checksum byte was updated from 0xFA (250) to 0xFB (251)", Output)
        Assert.DoesNotContain("File updated.", Output)
        Assert.Equal(Broken, TapBytes("game.tap"))
    End Sub

    <Fact>
    Public Sub ShortInformationLeavesOutFragments()
        File.WriteAllBytes(Path.Combine(Folder, "game.tap"), GoodTap.Concat(New Byte() {1, 0, 7}).ToArray())
        Dim ShortOutput = Run("/D /S game.tap")
        Assert.Contains("Data block checksum byte is 0xFB (251) and it doesn't need to change", ShortOutput)
        Assert.DoesNotContain("Fragment data", ShortOutput)
        Assert.Contains("Fragment data" & vbCrLf & "Offset: 0x1D" & vbCrLf & "Name: -" & vbCrLf & "Total length: 0x03 (3) bytes" & vbCrLf & "The data block does not have a checksum byte", Run("/D /I game.tap"))
    End Sub

    <Fact>
    Public Sub OverwriteWritesTheRepairedChecksums()
        WriteBrokenTap()
        Assert.Contains("File updated.", Run("/O game.tap"))
        Assert.Equal(GoodTap, TapBytes("game.tap"))
        ' A block with flag 0 that is not 19 bytes long is custom data, checked by its length.
        Dim Custom = Block(New Byte() {0, 1, 2, 3})
        Custom(Custom.Length - 1) = 64
        File.WriteAllBytes(Path.Combine(Folder, "custom.tap"), Custom.Concat(GoodTap).ToArray())
        Run("/O custom.tap")
        Assert.Equal(Block(New Byte() {0, 1, 2, 3}).Concat(GoodTap), TapBytes("custom.tap"))
        ' A write that fails part way, here at a 1 KB file size limit, leaves the original file.
        Dim Big = Block(Enumerable.Repeat(CByte(255), 3001).ToArray())
        Big(Big.Length - 1) = 0
        File.WriteAllBytes(Path.Combine(Folder, "big.tap"), Big)
        Assert.Contains("Error: File big.tap could not be written!", Run("/O big.tap", , "trap '' XFSZ; ulimit -f 1; DOTNET_EnableWriteXorExecute=0 "))
        Assert.Equal(Big, TapBytes("big.tap"))
    End Sub

    <Fact>
    Public Sub BackupKeepsTheOriginalBytes()
        Dim Broken = WriteBrokenTap()
        Assert.Contains("File updated.", Run("/B game.tap"))
        Assert.Equal(Broken, TapBytes("game.tap.bak"))
        Assert.Equal(GoodTap, TapBytes("game.tap"))
    End Sub

    <Fact>
    Public Sub ConfirmationWritesOnYesOnly()
        Dim Broken = WriteBrokenTap()
        Dim Output = Run("game.tap", "n")
        Assert.Contains("Are you sure you want to overwrite file game.tap [Y/N]?" & vbCrLf & "No", Output)
        Assert.DoesNotContain("File updated.", Output)
        Assert.Equal(Broken, TapBytes("game.tap"))
        Assert.Contains("Yes" & vbCrLf & "File updated.", Run("game.tap", "y"))
        Assert.Equal(GoodTap, TapBytes("game.tap"))
    End Sub

    <Fact>
    Public Sub GreekMessagesAreShown()
        WriteBrokenTap()
        Assert.Contains("Το αρχείο ενημερώθηκε.", Run("/EL /O game.tap"))
    End Sub

    <Fact>
    Public Sub ErrorPathsAreReported()
        Assert.Contains("The command must include a .tap filename as an argument.", Run("/D"))
        Assert.Contains("Η εντολή θα πρέπει να συμπεριλαμβάνει ένα όνομα αρχείου .tap.", Run("/EL /D"))
        Assert.Contains("Tap file does not exist.", Run("missing.tap"))
        File.WriteAllBytes(Path.Combine(Folder, "empty.tap"), Array.Empty(Of Byte)())
        Assert.Contains("Tap file is empty.", Run("empty.tap"))
        File.WriteAllBytes(Path.Combine(Folder, "type4.tap"), Block(Header(4, 4)))
        Assert.Contains("Tap file is not valid.", Run("/O type4.tap"))
        ' A cut off last block, or a lone byte where a length word should be, is not valid either.
        File.WriteAllBytes(Path.Combine(Folder, "cut.tap"), GoodTap.Take(GoodTap.Length - 1).ToArray())
        Assert.Contains("Tap file is not valid.", Run("/O cut.tap"))
        File.WriteAllBytes(Path.Combine(Folder, "odd.tap"), GoodTap.Concat({CByte(5)}).ToArray())
        Assert.Contains("Tap file is not valid.", Run("/O odd.tap"))
        Dim Broken = WriteBrokenTap()
        Assert.Contains("Too many arguments, you must pass one .tap file.", Run("game.tap other.tap"))
        File.SetAttributes(Path.Combine(Folder, "game.tap"), FileAttributes.ReadOnly)
        Assert.Contains("Tap file is read only.", Run("/O game.tap"))
        ' The name is typed without .tap, and /D lets the read-only file be reported.
        Assert.Contains("The TAP file contains 2 data blocks:", Run("/D /I game"))
        Assert.Equal(Broken, TapBytes("game.tap"))
    End Sub

End Class
