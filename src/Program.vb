' Checks and repairs the checksum byte at the end of each block in a ZX Spectrum TAP image, with
' help, confirmation prompts and report text in English or Greek. Main reads the switches into
' module-level flags, resolves one file name, loads the whole file and runs CheckDataBlock twice.
' The first pass only validates and collects findings. If the file is valid, the second pass shows
' the report and, unless /D was given, writes the corrected bytes back, with an optional backup or
' a confirmation prompt. The two passes share all state through the public fields below, so they
' must run in that order and each must start with NextDataBlockPosition reset to 0.
Module Program

    ''' <summary>
    ''' Holds "English" or "Greek" and selects every message. It is set only from the language
    ''' switches in Main.
    ''' </summary>
    Public Language = "English"
    Public HelpFlag As Boolean = False
    Public BackupFlag As Boolean = False
    Public InformationFlag As Boolean = False
    Public ShortInformationFlag As Boolean = False
    Public NumberOfDataBlocks As Integer = 0
    Public DataBlockNumber As Integer = 0
    ''' <summary>
    ''' Holds the path of the TAP file being processed. After Main resolves it, the same value is
    ''' used for reading, backup and writing.
    ''' </summary>
    Public TapFileName As String
    ''' <summary>
    ''' Holds the whole file as read. NewBytes is assigned the same array reference, so a checksum
    ''' written through NewBytes also changes AllBytes.
    ''' </summary>
    Public AllBytes As Byte()
    Public NewBytes As Byte()
    Public DataBlockLength As Integer
    Public DataBlockFlagByte As Integer
    Public DataBlockDataType As Integer
    ''' <summary>
    ''' Block kind codes used by CheckDataBlock: 1 to 4 are header blocks for program, numeric
    ''' array, character array and bytes; 5 is a block with a non-zero flag byte or a length other
    ''' than 19; 6 is a block shorter than two bytes with no checksum.
    ''' </summary>
    Public DataBlockType As Integer
    Public DontUpdateFlag As Boolean = False
    Public IsTapValid As Boolean = False
    Public OverwriteFlag As Boolean = False
    ''' <summary>
    ''' Read offset into AllBytes while blocks are walked. NextDataBlockPosition gives the offset
    ''' where each pass starts, and Main always sets it to 0.
    ''' </summary>
    Public CurrentPosition As Integer
    Public NextDataBlockPosition As Integer
    ''' <summary>
    ''' Report text built by CheckDataBlock. The first pass leaves it filled so the second pass can
    ''' show the first pass's findings.
    ''' </summary>
    Public TapInformation As String = ""
    ''' <summary>
    ''' Set when any checksum mismatch is found. It is never reset between passes, so a mismatch
    ''' seen in the first pass still triggers the write in the second. It is cleared only when the
    ''' user declines the prompt or the write fails.
    ''' </summary>
    Public UpdateFlag As Boolean = False

    Sub Main(args As String())
        ' UTF-8 output lets the Greek messages and the © sign print correctly.
        Console.OutputEncoding = System.Text.Encoding.UTF8
        Dim n As Integer
        Dim NewArgs(-1) As String

        'Get language
        For n = 0 To args.Length - 1
            ' The language switches are scanned first, so help and all error messages are already
            ' in the right language whatever the argument order.
            If LCase(args(n)) = "-el" Or LCase(args(n)) = "/el" Or LCase(args(n)) = "-ελ" Or LCase(args(n)) = "/ελ" Or LCase(args(n)) = "-έλ" Or LCase(args(n)) = "/έλ" Or LCase(args(n)) = "-greek" Or LCase(args(n)) = "/greek" Then
                Language = "Greek"
            End If
        Next
        ' And binds tighter than Or, so help is shown when there are no arguments, or when the
        ' only argument is a Greek switch.
        If args.Length = 0 Or args.Length = 1 And Language = "Greek" Then
            ReDim args(0)
            args(0) = "-h"
        End If

        'Get switches
        For n = 0 To args.Length - 1
            ' Help wins over every other switch: the End statement after the text stops the
            ' process at once.
            If LCase(args(n)) = "-h" Or LCase(args(n)) = "-help" Or LCase(args(n)) = "/h" Or LCase(args(n)) = "/help" Then
                HelpFlag = True
                Console.WriteLine("")
                Console.WriteLine(Reflection.Assembly.GetExecutingAssembly().GetName().Name & " v.1.0")
                Console.WriteLine("©2022 Example Software")
                Console.WriteLine("www.retro-tools.example")
                Console.WriteLine("")
                If Language = "Greek" Then
                    Console.WriteLine("Το πρόγραμμα " & Reflection.Assembly.GetExecutingAssembly().GetName().Name & ".exe επανυπολογίζει και ενημερώνει τα checksum bytes των data blocks των αρχείων ZX TAP.")
                    Console.WriteLine("")
                    Console.WriteLine("Χρήση: " & UCase(Reflection.Assembly.GetExecutingAssembly().GetName().Name) & " [δίσκος:][διαδρομή αρχείου][όνομα αρχείου] [/B] [/D] [/EL] [/H] [/I] [/O] [/S]")
                    Console.WriteLine("")
                    Console.WriteLine("Ορίσματα:")
                    Console.WriteLine("  /B          Δημιουργία αντιγράφου ασφαλείας              Συνώνυμα: /BACKUP, -B, -BACKUP")
                    Console.WriteLine("  /D          Χωρίς ενημέρωση αρχείου                      Συνώνυμα: /DONTUPDATE, -D, -DONTUPDATE")
                    Console.WriteLine("  /EL         Ελληνική γλώσσα.                             Συνώνυμα: /ΕΛ, -EL, -ΕΛ, /GREEK, -GREEK")
                    Console.WriteLine("  /H          Εμφάνιση βοήθειας.                           Συνώνυμα: /HELP, -H, -HELP")
                    Console.WriteLine("  /I          Εμφάνιση πληροφοριών.                        Συνώνυμα: /INFORMATION, -I, -INFORMATION")
                    Console.WriteLine("  /O          Αντικατάσταση αρχείου χωρίς επιβεβαίωση.     Συνώνυμα: /OVERWRITE, -O, -OVERWRITE")
                    Console.WriteLine("  /S          Εμφάνιση σύντομων πληροφοριών.               Συνώνυμα: /SHORTINFORMATION, -S, -SHORTINFORMATION")
                    Console.WriteLine("")
                    Console.WriteLine("Σημειώσεις:")
                    Console.WriteLine("Το όνομα αρχείου και τα ορίσματα μπορούν να είναι σε οποιαδήποτε σειρά.")
                    Console.WriteLine("Εάν το όρισμα /H συνδυαστεί με άλλα, το πρόγραμμα απλώς θα εμφανίσει την βοήθεια.")
                    Console.WriteLine("Εάν τα ορίσματα /I και /SI συνδυαστούν, θα εμφανιστούν οι σύντομες πληροφορίες.")
                    Console.WriteLine("Το όρισμα /B δημιουργεί αντίγραφο ασφαλείας τού αρχείου xxx.tap με όνομα xxx.tap.bak. Το αντίγραφο ασφαλείας αντικαθίσταται κάθε φορά.")
                    Console.WriteLine("Εάν τα ορίσματα /B και /D συνδυαστούν, το αρχείο δεν θα ενημερωθεί.")
                    Console.WriteLine("Εάν το όνομα αρχείου περιέχει κενά, θα πρέπει να το συμπεριλάβετε σε "" "".")
                    Console.WriteLine("Μπορείτε να παραλείψετε την κατάληξη αρχείου .tap.")
                Else
                    Console.WriteLine(Reflection.Assembly.GetExecutingAssembly().GetName().Name & ".exe recalculates and updates the checksum bytes in ZX TAP data blocks.")
                    Console.WriteLine("")
                    Console.WriteLine("Usage: " & UCase(Reflection.Assembly.GetExecutingAssembly().GetName().Name) & " [drive:][path][filename] [/B] [/D] [/EL] [/H] [/I] [/O] [/S]")
                    Console.WriteLine("")
                    Console.WriteLine("Switches:")
                    Console.WriteLine("  /B          Backup file.                                 Alias: /BACKUP, -B, -BACKUP")
                    Console.WriteLine("  /D          Do not update switch.                        Alias: /DONTUPDATE, -D, -DONTUPDATE")
                    Console.WriteLine("  /EL         Greek language.                              Alias: /ΕΛ, -EL, -ΕΛ, /GREEK, -GREEK")
                    Console.WriteLine("  /H          Show help.                                   Alias: /HELP, -H, -HELP")
                    Console.WriteLine("  /I          Show tap file detailed information.          Alias: /INFORMATION, -I, -INFORMATION")
                    Console.WriteLine("  /O          Overwrite file without confirmation.         Alias: /OVERWRITE, -O, -OVERWRITE")
                    Console.WriteLine("  /S          Show tap file short information.             Alias: /SHORTINFORMATION, -S, -SHORTINFORMATION")
                    Console.WriteLine("")
                    Console.WriteLine("Notes:")
                    Console.WriteLine("The filename argument and the switches can be typed in any order.")
                    Console.WriteLine("If you combine switch /H with any others, the program will just show help.")
                    Console.WriteLine("If you combine switches /I and /SI, short information will be displayed.")
                    Console.WriteLine("/B switch will backup the tap file xxx.tap to xxx.tap.bak. The backup file is overwritten every time.")
                    Console.WriteLine("If you combine switches /B and /D, the file will not be updated.")
                    Console.WriteLine("If the filename includes spaces, you must include it in "" "".")
                    Console.WriteLine("The .tap filename extension may be omitted.")
                End If

                End
            ElseIf LCase(args(n)) = "-b" Or LCase(args(n)) = "-backup" Or LCase(args(n)) = "/b" Or LCase(args(n)) = "/backup" Or LCase(args(n)) = "-β" Or LCase(args(n)) = "/β" Then
                    BackupFlag = True
            ElseIf LCase(args(n)) = "-d" Or LCase(args(n)) = "-dontupdate" Or LCase(args(n)) = "/d" Or LCase(args(n)) = "/dontupdate" Then
                    DontUpdateFlag = True
            ElseIf LCase(args(n)) = "-i" Or LCase(args(n)) = "-information" Or LCase(args(n)) = "/i" Or LCase(args(n)) = "/information" Or LCase(args(n)) = "-ι" Or LCase(args(n)) = "/ι" Then
                    InformationFlag = True
            ElseIf LCase(args(n)) = "-o" Or LCase(args(n)) = "-overwrite" Or LCase(args(n)) = "/o" Or LCase(args(n)) = "/overwrite" Or LCase(args(n)) = "-ο" Or LCase(args(n)) = "/ο" Then
                    OverwriteFlag = True
            ElseIf LCase(args(n)) = "-s" Or LCase(args(n)) = "-shortinformation" Or LCase(args(n)) = "/s" Or LCase(args(n)) = "/shortinformation" Then
                    ShortInformationFlag = True
                Else
                    ' Any argument that is not a recognised switch grows NewArgs by one and is
                    ' kept as a file name candidate. The Greek switches are not matched in this
                    ' chain, so they land here too, and a Greek switch alone means no file name.
                    ReDim Preserve NewArgs(NewArgs.Length)
                    NewArgs(NewArgs.Length - 1) = args(n)
            End If
        Next

        If NewArgs.Length = 0 Or NewArgs.Length = 1 And Language <> "English" Then
            If Language = "Greek" Then
                Console.WriteLine("Η εντολή θα πρέπει να συμπεριλαμβάνει ένα όνομα αρχείου .tap.")
                Exit Sub
            Else
                Console.WriteLine("The command must include a .tap filename as an argument.")
                Exit Sub
            End If
        ElseIf NewArgs.Length = 1 Or NewArgs.Length = 2 And Language <> "English" Then
            TapFileName = NewArgs(0)
            ' If the Greek switch is the first leftover, the file name is the second one.
            If LCase(TapFileName) = "-el" Or LCase(TapFileName) = "/el" Or LCase(TapFileName) = "-ελ" Or LCase(TapFileName) = "/ελ" Or LCase(TapFileName) = "-έλ" Or LCase(TapFileName) = "/έλ" Or LCase(TapFileName) = "-greek" Or LCase(TapFileName) = "/greek" Then TapFileName = NewArgs(1)
            ' The .tap extension is added only when the name as typed does not exist and does not
            ' already end in .tap, in any case. For example, "game" becomes "game.tap", while
            ' "GAME.TAP" is kept unchanged.
            If Not FileIO.FileSystem.FileExists(TapFileName) Then
                If Len(TapFileName) < 4 Then
                    TapFileName += ".tap"
                ElseIf LCase(Mid(TapFileName, Len(TapFileName) - 3)) <> ".tap" Then
                    TapFileName += ".tap"
                End If
            End If
            If FileIO.FileSystem.FileExists(TapFileName) Then
                ' A read-only file is refused unless /D is given, because the later write would
                ' fail.
                If FileIO.FileSystem.GetFileInfo(TapFileName).IsReadOnly And Not DontUpdateFlag Then
                    If Language = "Greek" Then
                        Console.WriteLine("Το αρχείο tap είναι μόνο για ανάγνωση. Εάν θέλετε μόνο να δείτε πληροφορίες γι αυτό και να μην το ενημερώσετε, μπορείτε να χρησιμοποιήσετε το όρισμα /d.")
                        Exit Sub
                    Else
                        Console.WriteLine("Tap file is read only. If you want to just check it and not update it, you can use the /d switch.")
                        Exit Sub
                    End If
                End If
                AllBytes = FileIO.FileSystem.ReadAllBytes(TapFileName)
                If AllBytes.Length = 0 Then
                    If Language = "Greek" Then
                        Console.WriteLine("Το αρχείο tap είναι κενό.")
                        Exit Sub
                    Else
                        Console.WriteLine("Tap file is empty.")
                        Exit Sub
                    End If
                End If
                ' This assignment shares one array rather than copying it, so corrections made
                ' during the first pass are already in AllBytes when the second pass runs.
                NewBytes = AllBytes
                NextDataBlockPosition = 0
                ' First pass: no output and no write, only validity, findings in TapInformation
                ' and UpdateFlag. It still stores corrected checksums into the shared array.
                CheckDataBlock()
                If IsTapValid Then
                    NextDataBlockPosition = 0
                    ' Second pass: the report is shown when /I or /S was given, and the file is
                    ' written unless /D was given. Because the first pass already corrected the
                    ' bytes, the text that gets printed is the one saved from the first pass.
                    CheckDataBlock(InformationFlag Or ShortInformationFlag, InvertBoolean(DontUpdateFlag))
                    ' This message is printed only when the write was made. A declined prompt or a
                    ' failed write clears UpdateFlag first.
                    If UpdateFlag And Not DontUpdateFlag Then
                        If Language = "Greek" Then
                            Console.WriteLine("Το αρχείο ενημερώθηκε.")
                            Exit Sub
                        Else
                            Console.WriteLine("File updated.")
                            Exit Sub
                        End If
                    End If
                Else
                    If Language = "Greek" Then
                        Console.WriteLine("Το αρχείο tap δεν είναι έγκυρο.")
                        Exit Sub
                    Else
                        Console.WriteLine("Tap file is not valid.")
                        Exit Sub
                    End If
                End If
            Else
                If Language = "Greek" Then
                    Console.WriteLine("Το αρχείο tap δεν υπάρχει.")
                    Exit Sub
                Else
                    Console.WriteLine("Tap file does not exist.")
                    Exit Sub
                End If
            End If
        Else
            If Language = "Greek" Then
                Console.WriteLine("Έχετε δώσει πολλά ορίσματα, πρέπει να υπάρχει μόνο ένα αρχείο .tap.")
                Exit Sub
            Else
                Console.WriteLine("Too many arguments, you must pass one .tap file.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the logical negation of its argument, used to turn the /D flag into the DoUpdate
    ''' argument.
    ''' </summary>
    Private Function InvertBoolean(InitialValue As Boolean) As Boolean
        'Invert the boolean value passed by the argument
        If InitialValue Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Formats a number as upper-case hex with an "0x" prefix, padding single digits to two. For
    ''' example, 10 gives "0x0A" and 6912 gives "0x1B00"; values of 16 or more get no padding.
    ''' </summary>
    Private Function DecToHex(Dec As Double) As String
        'Convert the decimal value passed by the argument to hexadecimal, adding a leading zero if less than 16
        If Dec < 16 Then
            DecToHex = "0x0" & UCase(Hex(Dec))
        Else
            DecToHex = "0x" & UCase(Hex(Dec))
        End If
    End Function

    ''' <summary>
    ''' Walks the TAP blocks from NextDataBlockPosition to the end of AllBytes. Each block is a
    ''' two-byte little-endian length followed by that many bytes: a flag byte, the body and a
    ''' closing checksum that is the XOR of the flag and body bytes. For each block it records a
    ''' description in TapInformation and writes the recomputed checksum into NewBytes on mismatch.
    ''' It stops early and leaves IsTapValid False when a header's type byte is above 3 or a block
    ''' runs past the end of the file. At the end it optionally prints the report and saves the file.
    ''' </summary>
    Public Sub CheckDataBlock(Optional ShowInformation As Boolean = False, Optional DoUpdate As Boolean = False)

        Dim i, BlockStart, ChecksumByteValue, BlockLength As Integer
        Dim DataLength As Integer = 0
        Dim ChecksumValue As Integer
        Dim DataBlockStartPosition As Integer
        Dim TempTapInformation, DataBlockNameString, ChecksumByteOffsetString As String
        Dim PreviousDataBlockType As Integer
        ' The previous pass's report is kept so that the display at the end can show it instead of
        ' this pass's text.
        Dim OldTapInformation = TapInformation
        TapInformation = ""
        CurrentPosition = NextDataBlockPosition
        NumberOfDataBlocks = 0

        ' IsTapValid stays False only if the loop never runs or a block is rejected. Each accepted
        ' block sets it True again.
        While CurrentPosition < AllBytes.Length

            IsTapValid = True
            NumberOfDataBlocks += 1
            DataBlockStartPosition = CurrentPosition
            DataBlockNameString = ""
            ' Low byte first. For example, the bytes 13 00 give 0 * 256 + 19 = 19. A length word or
            ' a block cut off by the end of the file makes the file invalid.
            If CurrentPosition + 2 > AllBytes.Length Then IsTapValid = False : Exit While
            DataBlockLength = AllBytes(CurrentPosition + 1) * 256 + AllBytes(CurrentPosition)
            CurrentPosition += 2
            If CurrentPosition + DataBlockLength > AllBytes.Length Then IsTapValid = False : Exit While
            ' Keeps the previous block's kind so that a following data block can be labelled by
            ' the header before it.
            PreviousDataBlockType = DataBlockType
            ' A block of 0 or 1 bytes has no room for both a flag and a checksum. It is skipped
            ' whole and marked with BlockLength 0 so that no checksum check is made.
            If DataBlockLength < 2 Then
                DataBlockType = 6
                CurrentPosition += DataBlockLength
                BlockLength = 0
                ChecksumByteOffsetString = ""
            Else
                DataBlockFlagByte = AllBytes(CurrentPosition)
                BlockStart = CurrentPosition
                CurrentPosition += 1

                If DataBlockFlagByte <> 0 Or DataBlockLength <> 19 Then
                    DataBlockType = 5
                    ' After the flag, the checksum lies DataBlockLength - 2 bytes further on. For
                    ' example, the bytes 03 00 FF 01 FE at offset 0 give a length of 3, a flag at
                    ' 2, a checksum at 4, and BlockLength 2 covering offsets 2 and 3, whose XOR is
                    ' FF xor 01 = FE.
                    CurrentPosition += DataBlockLength - 2
                    ChecksumByteValue = AllBytes(CurrentPosition)
                    ChecksumByteOffsetString = DecToHex(CurrentPosition)
                    CurrentPosition += 1
                    BlockLength = DataBlockLength - 1

                ElseIf DataBlockFlagByte = 0 Then

                    ' For a header, the byte after the flag picks kinds 1 to 4. Any other value
                    ' makes the whole file invalid and ends the walk.
                    DataBlockDataType = AllBytes(CurrentPosition)
                    CurrentPosition += 1
                    Select Case DataBlockDataType
                        Case 0 : DataBlockType = 1
                        Case 1 : DataBlockType = 2
                        Case 2 : DataBlockType = 3
                        Case 3 : DataBlockType = 4
                        Case Else : IsTapValid = False : Exit While
                    End Select
                    ' Ten bytes after the type byte are read as the name. If a byte can't be read,
                    ' any exception gives a space instead.
                    For i = 0 To 9
                        Try
                            DataBlockNameString += Chr(AllBytes(CurrentPosition + i))
                        Catch ex As Exception
                            DataBlockNameString += " "
                        End Try
                    Next
                    CurrentPosition += 10
                    ' Header data length, low byte first. It is kept in DataLength so that the
                    ' next data block can be labelled as a screen when it equals 6912.
                    DataLength = AllBytes(CurrentPosition + 1) * 256 + AllBytes(CurrentPosition)
                    CurrentPosition += 2
                    ' The four further header bytes are skipped without being read.
                    CurrentPosition += 4
                    ChecksumByteValue = AllBytes(CurrentPosition)
                    ChecksumByteOffsetString = DecToHex(CurrentPosition)
                    CurrentPosition += 1
                    ' Header positions follow the fixed layout, which the length 19 matches. The
                    ' checksum is at BlockStart + 18, so BlockLength is 18: flag, type, ten name
                    ' bytes, two length bytes and four more bytes.
                    BlockLength = CurrentPosition - BlockStart - 1

                Else

                    IsTapValid = False
                    Exit While

                End If

            End If

            If IsTapValid Then

                If Language = "Greek" Then
                    TempTapInformation = vbCrLf & "Τύπος block δεδομένων: "
                    TapInformation += TempTapInformation
                Else
                    TempTapInformation = vbCrLf & "Data block type: "
                    TapInformation += TempTapInformation
                End If

                Select Case DataBlockType
                    Case 1
                        If Language = "Greek" Then
                            TapInformation += "Header προγράμματος"
                        Else
                            TapInformation += "Program header"
                        End If
                    Case 2
                        If Language = "Greek" Then
                            TapInformation += "Header πίνακα αριθμητικών δεδομένων"
                        Else
                            TapInformation += "Numeric data array header"
                        End If
                    Case 3
                        If Language = "Greek" Then
                            TapInformation += "Header πίνακα αλφαριθμητικών δεδομένων"
                        Else
                            TapInformation += "Alphanumeric data array header"
                        End If
                    Case 4
                        If DataLength = 6912 Then
                            If Language = "Greek" Then
                                TapInformation += "Header οθόνης"
                            Else
                                TapInformation += "Screen header"
                            End If
                        Else
                            If Language = "Greek" Then
                                TapInformation += "Byte header"
                            Else
                                TapInformation += "Byte header"
                            End If
                        End If
                    Case 5
                        If DataBlockFlagByte = 255 Then
                            If Language = "Greek" Then
                                TapInformation += "Τυπικά δεδομένα"
                            Else
                                TapInformation += "Standard data"
                            End If
                        Else
                            If Language = "Greek" Then
                                TapInformation += "Προσαρμοσμένα δεδομένα"
                            Else
                                TapInformation += "Custom data"
                            End If
                        End If
                        Select Case PreviousDataBlockType
                            Case 1
                                If Language = "Greek" Then
                                    TapInformation += " (πρόγραμμα)"
                                Else
                                    TapInformation += " (program)"
                                End If
                            Case 2
                                If Language = "Greek" Then
                                    TapInformation += " (πίνακας αριθμητικών δεδομένων)"
                                Else
                                    TapInformation += " (numeric data array)"
                                End If
                            Case 3
                                If Language = "Greek" Then
                                    TapInformation += " (πίνακας αλφαριθμητικών δεδομένων)"
                                Else
                                    TapInformation += " (alphanumeric data array)"
                                End If
                            Case 4
                                If DataLength = 6912 Then
                                    If Language = "Greek" Then
                                        TapInformation += " (οθόνη)"
                                    Else
                                        TapInformation += " (screen)"
                                    End If
                                Else
                                    TapInformation += " (byte)"
                                End If
                        End Select
                    Case 6
                        If Not ShortInformationFlag Then
                            If Language = "Greek" Then
                                TapInformation += "Αποσπασματικά δεδομένα"
                            Else
                                TapInformation += "Fragment data"
                            End If
                        Else
                            ' In short mode, fragments are not listed: the "type:" prefix just
                            ' added is cut off again.
                            TapInformation = Mid(TapInformation, 1, Len(TapInformation) - Len(TempTapInformation))
                        End If

                End Select

                ' Offset, name, total size and checksum offset are added for every block except
                ' fragments in short mode.
                If Not ShortInformationFlag Or (ShortInformationFlag And DataBlockType <> 6) Then
                    If Trim(DataBlockNameString) = "" Then DataBlockNameString = "-"
                    ' A "-" marks a block with no checksum. The replace after the loop turns the
                    ' resulting line into a readable sentence.
                    If Trim(ChecksumByteOffsetString) = "" Then ChecksumByteOffsetString = "-"
                    If Language = "Greek" Then
                        TapInformation += vbCrLf & "Offset: " & DecToHex(DataBlockStartPosition) & vbCrLf & "Όνομα: " & Trim(DataBlockNameString) & vbCrLf & "Συνολικό μέγεθος: " & DecToHex(CurrentPosition - DataBlockStartPosition) & " (" & CurrentPosition - DataBlockStartPosition & ") bytes" & vbCrLf & "Checksum byte offset: " & ChecksumByteOffsetString & vbCrLf
                    Else
                        TapInformation += vbCrLf & "Offset: " & DecToHex(DataBlockStartPosition) & vbCrLf & "Name: " & Trim(DataBlockNameString) & vbCrLf & "Total length: " & DecToHex(CurrentPosition - DataBlockStartPosition) & " (" & CurrentPosition - DataBlockStartPosition & ") bytes" & vbCrLf & "Checksum byte offset: " & ChecksumByteOffsetString & vbCrLf
                    End If
                End If

                ' The checksum is the XOR of BlockLength bytes starting at the flag, and it is
                ' compared with the byte right after them. Since XOR of bytes stays within 0 to
                ' 255, the result fits back into one byte.
                If BlockLength > 0 Then
                    ChecksumValue = AllBytes(BlockStart)
                    For i = BlockStart + 1 To BlockStart + BlockLength - 1
                        ChecksumValue = ChecksumValue Xor AllBytes(i)
                    Next
                    If ChecksumValue <> ChecksumByteValue Then
                        UpdateFlag = True
                        ' The correction goes into the shared array at once, even in a pass that
                        ' does not save.
                        NewBytes(BlockStart + BlockLength) = ChecksumValue
                        If Language = "Greek" Then
                            TapInformation += "Το byte ελέγχου τού block δεδομένων ενημερώθηκε από " & DecToHex(ChecksumByteValue) & " (" & ChecksumByteValue & ") σε " & DecToHex(ChecksumValue) & " (" & ChecksumValue & ")"
                        Else
                            TapInformation += "Data block checksum byte was updated from " & DecToHex(ChecksumByteValue) & " (" & ChecksumByteValue & ") to " & DecToHex(ChecksumValue) & " (" & ChecksumValue & ")"
                        End If
                    Else
                        If Language = "Greek" Then
                            TapInformation += "Το byte ελέγχου τού block δεδομένων είναι " & DecToHex(ChecksumByteValue) & " (" & ChecksumByteValue & ") και δεν χρειάζεται ενημέρωση"
                        Else
                            TapInformation += "Data block checksum byte is " & DecToHex(ChecksumByteValue) & " (" & ChecksumByteValue & ") and it doesn't need to change"
                        End If
                    End If
                End If

                If Not ShortInformationFlag Or (ShortInformationFlag And DataBlockType <> 6) Then
                    TapInformation += vbCrLf
                End If

            End If

        End While

        If Language = "Greek" Then
            TapInformation = Replace(TapInformation, "Checksum byte offset: -", "Το block δεδομένων δεν περιέχει checksum byte")
        Else
            TapInformation = Replace(TapInformation, "Checksum byte offset: -", "The data block does not have a checksum byte")
        End If

        If IsTapValid Then
            If ShowInformation Then
                Console.WriteLine("")
                If NumberOfDataBlocks = 1 Then
                    If Language = "Greek" Then
                        Console.WriteLine("Το αρχείο TAP περιέχει ένα block δεδομένων:")
                    Else
                        Console.WriteLine("The TAP file contains one data block:")
                    End If
                Else
                    If Language = "Greek" Then
                        Console.WriteLine("Το αρχείο TAP περιέχει " & NumberOfDataBlocks & " blocks δεδομένων:")
                    Else
                        Console.WriteLine("The TAP file contains " & NumberOfDataBlocks & " data blocks:")
                    End If
                End If
                ' A non-empty saved report means this is the second pass. Its findings are printed
                ' instead, because the checksums have been corrected since then.
                If OldTapInformation <> "" Then TapInformation = OldTapInformation
                Console.WriteLine(TapInformation)
            End If
        End If

        If DoUpdate Then
            If UpdateFlag Then
                ' With /B, any old .bak is deleted and the original is renamed to the same name
                ' plus ".bak" in its own folder. A failed delete is ignored, but a failed rename
                ' leaves the file unwritten, with an error. /B also skips the overwrite prompt.
                If BackupFlag Then
                    Try
                        FileIO.FileSystem.DeleteFile(TapFileName & ".bak")
                    Catch ex As Exception
                    End Try
                    Try
                        FileIO.FileSystem.RenameFile(TapFileName, IO.Path.GetFileName(TapFileName) & ".bak")
                    Catch ex As Exception
                        UpdateFlag = False
                        If Language = "Greek" Then
                            Console.WriteLine("Σφάλμα: Δεν ήταν δυνατή η εγγραφή του αρχείου " & TapFileName & ".bak!")
                        Else
                            Console.WriteLine("Error: File " & TapFileName & ".bak could not be written!")
                        End If
                        Exit Sub
                    End Try
                Else
                    ' Without /B, /O sets the file aside as xxx.tap.tmp with no prompt. Otherwise the
                    ' user is asked first, and answering N clears UpdateFlag and leaves without
                    ' writing, so Main prints no update message.
                    If OverwriteFlag Then
                        Try
                            FileIO.FileSystem.MoveFile(TapFileName, TapFileName & ".tmp", True)
                        Catch ex As Exception
                        End Try
                    Else
                        If Language = "Greek" Then
                            TempTapInformation = "Είστε βέβαιοι ότι θέλετε να αντικαταστήσετε το αρχείο " & TapFileName & " [Y/N];"
                        Else
                            TempTapInformation = "Are you sure you want to overwrite file " & TapFileName & " [Y/N]?"
                        End If
                        If AskForConfirmation(TempTapInformation) Then
                            Try
                                FileIO.FileSystem.MoveFile(TapFileName, TapFileName & ".tmp", True)
                            Catch ex As Exception
                            End Try
                        Else
                            UpdateFlag = False
                            Exit Sub
                        End If
                    End If
                End If
                Try
                    ' Append False makes this replace any file that still exists. The file set aside
                    ' above is deleted once the write succeeds and put back if it fails. A failure
                    ' also clears UpdateFlag so that Main does not report an update.
                    FileIO.FileSystem.WriteAllBytes(TapFileName, NewBytes, False)
                    If Not BackupFlag And FileIO.FileSystem.FileExists(TapFileName & ".tmp") Then FileIO.FileSystem.DeleteFile(TapFileName & ".tmp")
                Catch ex As Exception
                    UpdateFlag = False
                    If Not BackupFlag And FileIO.FileSystem.FileExists(TapFileName & ".tmp") Then FileIO.FileSystem.MoveFile(TapFileName & ".tmp", TapFileName, True)
                    If Language = "Greek" Then
                        Console.WriteLine("Σφάλμα: Δεν ήταν δυνατή η εγγραφή του αρχείου " & TapFileName & "!")
                    Else
                        Console.WriteLine("Error: File " & TapFileName & " could not be written!")
                    End If
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Prints the question and waits for a Y or N key, without echoing it, and ignores any other
    ''' key. It then prints the answer in the current language and returns True for Y and False for
    ''' N.
    ''' </summary>
    Public Function AskForConfirmation(Confirmation As String) As Boolean
        Dim ConsoleKeyPressed As ConsoleKeyInfo
        Console.WriteLine(Confirmation)
        Do
            If Language = "Greek" Then
                ConsoleKeyPressed = Console.ReadKey(True)
                Select Case ConsoleKeyPressed.Key
                    Case ConsoleKey.Y
                        Console.WriteLine("Ναι")
                        Return True
                    Case ConsoleKey.N
                        Console.WriteLine("Όχι")
                        Return False
                End Select
            Else
                ConsoleKeyPressed = Console.ReadKey(True)
                Select Case ConsoleKeyPressed.Key
                    Case ConsoleKey.Y
                        Console.WriteLine("Yes")
                        Return True
                    Case ConsoleKey.N
                        Console.WriteLine("No")
                        Return False
                End Select
            End If
        Loop
    End Function

End Module
