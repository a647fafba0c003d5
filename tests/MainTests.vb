''' <summary>
''' Drives the real main form and Mono's real dialogs. Positions are 1-based, as in main.vb.
''' </summary>
Public Class MainTests
    Implements IDisposable

    ''' <summary>
    ''' Each positions array pairs index by index with a byte array of the same length. MakeFile
    ''' writes values(i) at positions(i), and the last position also sets the file length, so the
    ''' final byte is the file's last byte: an EBOOT is 5742721 bytes long.
    ''' </summary>
    Private Shared ReadOnly EbootPositions As Long() = {1, 2, 3, 4, 2694193, 5742721}
    ''' <summary>
    ''' The two fingerprints differ at all six positions, so EbootFingerprint can tell which one a
    ''' file carries; a restore from BOOT.BIN turns an OriginalEboot file into a PatchedEboot one.
    ''' </summary>
    Private Shared ReadOnly PatchedEboot As Byte() = {127, 69, 76, 70, 228, 2}
    Private Shared ReadOnly OriginalEboot As Byte() = {&H7E, &H50, &H53, &H50, &H38, &HA5}
    Private Shared ReadOnly SharcPositions As Long() = {1, 2, 3, 4, 97507633, 272063377}
    Private Shared ReadOnly SharcBytes As Byte() = {&H41, &H32, &H2E, &H30, &H9C, &H0}
    ''' <summary>
    ''' These are 1-based offsets: the zone and filter strings in EBOOT.BIN, and costume slot 0 in
    ''' SH.ARC, whose later slots follow every 16 bytes.
    ''' </summary>
    Private Const ZoneSlot As Long = 1938981
    Private Const FilterSlot As Long = 1971137
    Private Const CostumeSlot0 As Long = 3493

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty folder under the
    ''' temp path, named with a fresh GUID, and Dispose removes it afterwards.
    ''' </summary>
    Private ReadOnly Game As String = Path.Combine(Path.GetTempPath(), "sh0test-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Eboot As String = Path.Combine(Game, "SYSDIR", "EBOOT.BIN")
    Private ReadOnly Boot As String = Path.Combine(Game, "SYSDIR", "BOOT.BIN")
    Private ReadOnly Sharc As String = Path.Combine(Game, "USRDIR", "SH.ARC")

    ''' <summary>
    ''' Only the folders are made, so each test creates just the files it needs and a file it leaves
    ''' out, like SH.ARC below, is missing.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Game, "SYSDIR"))
        Directory.CreateDirectory(Path.Combine(Game, "USRDIR"))
    End Sub

    ''' <summary>
    ''' Recursive delete takes every file the test made; the tests close their streams with Using
    ''' blocks before this runs.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Game, True)
    End Sub

#Region "Start, Browse, Patch and Readme"

    <Fact>
    Public Sub Start_ListsEveryCostumeAndZone_AndWaitsForAFolder()
        Using form As New main()
            form.Show()
            Assert.Equal("SH0 Demo Autopatcher", form.Text)
            Assert.StartsWith("Welcome to ", form.txtLog.Lines(0))
            Assert.Equal("Current version 0.10", form.txtLog.Lines(1))
            ' Indexes run 0 to 14 for costumes and 0 to 87 for zones; later tests pick entries by
            ' these indexes.
            Assert.Equal(15, form.cmbCostume.Items.Count)
            Assert.Equal("Travis", form.cmbCostume.Items(0))
            Assert.Equal("Weapons", form.cmbCostume.Items(14))
            Assert.Equal(88, form.cmbZone.Items.Count)
            Assert.Equal("Opening Sequence", form.cmbZone.Items(0))
            Assert.Equal("Records Office", form.cmbZone.Items(87))
            Assert.False(form.cmbCostume.Enabled)
            Assert.False(form.cmbZone.Enabled)
            Assert.False(form.btnPatch.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Browse_PreselectsWhatTheFilesHold()
        MakeEboot(Eboot, PatchedEboot)
        MakeSharc()
        ' The zone name is written null-terminated and costume slot 0 gets 6427 as four bytes, so
        ' Browse must read both back and preselect the matching entries.
        Poke(Eboot, ZoneSlot, Text.Encoding.ASCII.GetBytes("MO_1_Kitchen" & vbNullChar))
        Poke(Sharc, CostumeSlot0, BitConverter.GetBytes(6427UI))  ' Collector
        Using form As main = Browse()
            Assert.Equal(Game, form.txtRootFolder.Text)
            Assert.True(form.cmbCostume.Enabled AndAlso form.cmbZone.Enabled AndAlso form.btnPatch.Enabled)
            Assert.Equal("Collector", form.cmbCostume.SelectedItem)
            Assert.Equal("Motel Floor 1 - Kitchen", form.cmbZone.SelectedItem)
        End Using
    End Sub

    <Fact>
    Public Sub Browse_FolderWithoutSharc_ShowsTheErrorAndKeepsControlsDisabled()
        MakeEboot(Eboot, PatchedEboot)
        ' Two answers are needed: the folder dialog, then the error message box.
        Using form As main = Browse(2)
            Assert.Contains("Unable to find file " & Game & "\USRDIR\SH.ARC", form.txtLog.Text)
            Assert.Equal("", form.txtRootFolder.Text)
            Assert.False(form.cmbCostume.Enabled OrElse form.cmbZone.Enabled OrElse form.btnPatch.Enabled)
        End Using
        ' Zero means the timer answered exactly the expected number of dialogs; a dialog that
        ' never appeared leaves it positive.
        Assert.Equal(0, Unanswered)
    End Sub

    <Fact>
    Public Sub Patch_ValidFiles_WritesZoneFilterSizeAndCostumeTable()
        MakeEboot(Eboot, PatchedEboot)
        MakeSharc()
        ' Filling 21 non-null bytes first shows that the patch writes the 10-byte name plus its
        ' null terminator.
        Poke(Eboot, ZoneSlot, Text.Encoding.ASCII.GetBytes("XXXXXXXXXXXX123456789"))
        ' Slot 3 starts at 1, not 0, so the expected 6360 proves the patch rewrites the slot
        ' instead of only filling an empty one.
        Poke(Sharc, CostumeSlot0 + 3 * 16, BitConverter.GetBytes(1UI))
        Using form As main = Browse()
            ' Setting SelectedIndex after Browse overrides the preselection, and the files are
            ' read only after the form has been disposed.
            form.cmbZone.SelectedIndex = 1     ' HO_1_Lobby, filter TO_HO
            form.cmbCostume.SelectedIndex = 9  ' Lonely Moon
            form.btnPatch.PerformClick()
        End Using
        Assert.Equal(Text.Encoding.ASCII.GetBytes("HO_1_Lobby" & vbNullChar), Peek(Eboot, ZoneSlot, 11))
        ' After the patch, the two bytes at position 837137 must read 4C 13.
        Assert.Equal(New Byte() {&H4C, &H13}, Peek(Eboot, 837137, 2))
        Assert.Equal(Text.Encoding.ASCII.GetBytes("TO_HO" & vbNullChar & "789" & vbNullChar), Peek(Eboot, FilterSlot, 10))
        AssertCostume(0, 6550)
        AssertCostume(3, 6360)
        AssertCostume(9, 6271)
    End Sub

    <Fact>
    Public Sub Patch_OriginalEbootWithValidBoot_RestoresKeepsBackupAndPatches()
        MakeEboot(Eboot, OriginalEboot)
        MakeEboot(Boot, PatchedEboot)
        MakeSharc()
        Using form As main = Browse()
            form.cmbZone.SelectedIndex = 87  ' TO_RecordsOffice
            form.btnPatch.PerformClick()
        End Using
        ' The EBOOT.BAK backup must carry the original fingerprint, while EBOOT.BIN now matches
        ' BOOT.BIN's fingerprint and also holds the patched zone and filter.
        Assert.Equal(OriginalEboot, EbootFingerprint(Path.Combine(Game, "SYSDIR", "EBOOT.BAK")))
        Assert.Equal(PatchedEboot, EbootFingerprint(Eboot))
        Assert.Equal(Text.Encoding.ASCII.GetBytes("TO_RecordsOffice" & vbNullChar), Peek(Eboot, ZoneSlot, 17))
        Assert.Equal(Text.Encoding.ASCII.GetBytes("TO_TH" & vbNullChar), Peek(Eboot, FilterSlot, 6))
    End Sub

    <Fact>
    Public Sub Patch_OriginalEbootWithoutUsableBoot_RefusesLocationButPatchesCostume()
        MakeEboot(Eboot, OriginalEboot)
        MakeSharc()
        ' A full snapshot proves that the refused location patch leaves EBOOT.BIN unchanged byte
        ' for byte, while the costume patch still writes SH.ARC.
        Dim before As Byte() = File.ReadAllBytes(Eboot)
        Using form As main = Browse()
            form.cmbCostume.SelectedIndex = 2  ' Brawler
            form.btnPatch.PerformClick()
            Assert.Contains("ERROR: Unable to apply location patch!", form.txtLog.Text)
        End Using
        Assert.Equal(before, File.ReadAllBytes(Eboot))
        AssertCostume(0, 6329)
        AssertCostume(2, 6271)

        ' A BOOT.BIN that another program holds locked cannot be opened.
        MakeEboot(Boot, PatchedEboot)
        ' FileShare.None keeps BOOT.BIN exclusively open for the whole block, so the form's own
        ' open fails during the click.
        Using form As main = Browse(), locked As New FileStream(Boot, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            form.btnPatch.PerformClick()
            Assert.Contains("ERROR: Unable to open BOOT.BIN for verification", form.txtLog.Text)
            Assert.Contains("ERROR: Unable to apply location patch!", form.txtLog.Text)
        End Using
        Assert.Equal(before, File.ReadAllBytes(Eboot))
    End Sub

    <Fact>
    Public Sub Patch_UnrecognisedSharc_RefusesCostume()
        MakeEboot(Eboot, PatchedEboot)
        ' An SH.ARC of 8192 zero bytes carries none of the expected bytes, and the last check
        ' shows that nothing was written to it.
        Using stream As New FileStream(Sharc, FileMode.Create)
            stream.SetLength(8192)
        End Using
        Using form As main = Browse()
            form.cmbCostume.SelectedIndex = 4
            form.btnPatch.PerformClick()
            Assert.Contains("ERROR: Unable to apply costume patch!", form.txtLog.Text)
        End Using
        Assert.Equal(New Byte(8191) {}, File.ReadAllBytes(Sharc))
    End Sub

    <Fact>
    Public Sub Readme_ShownAndPrintedOnlyWhenReadmeTxtIsInTheCurrentFolder()
        ' The readme is taken from beside the test assembly, but the form looks only in the
        ' process's current folder, which Finally restores for other tests.
        Dim shipped As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "readme.txt")
        Dim folder As String = Environment.CurrentDirectory
        Try
            Environment.CurrentDirectory = Game
            Using form As New main()
                form.Show()
                Assert.False(form.btnReadme.Visible)
            End Using
            File.Copy(shipped, Path.Combine(Game, "readme.txt"))
            Using form As New main()
                form.Show()
                Assert.True(form.btnReadme.Visible AndAlso form.btnReadme.Enabled)
                form.btnReadme.PerformClick()
                ' The log must end with the file's lines joined by CRLF, followed by two more
                ' CRLFs.
                Assert.EndsWith(String.Join(vbCrLf, File.ReadAllLines(shipped)) & vbCrLf & vbCrLf, form.txtLog.Text)
            End Using
        Finally
            Environment.CurrentDirectory = folder
        End Try
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Browse sets this, the timer's Tick handler counts it down and tests read it after Browse
    ''' returns.
    ''' </summary>
    Private Unanswered As Integer

    ''' <summary>
    ''' Shows a main form and clicks Browse, answering the folder dialog with Game and then any
    ''' message boxes up to dialogs in all, each through its AcceptButton.
    ''' </summary>
    Private Function Browse(Optional ByVal dialogs As Integer = 1) As main
        ' PerformClick on Browse blocks while the dialog is modal, so a Windows Forms timer is
        ' used: its Tick still runs on the UI thread's message loop that the dialog pumps.
        Dim form As New main()
        Dim answeredForms As New List(Of Form)
        Dim timer As New Timer With {.Interval = 100}
        form.Show()
        form.fbdFolderBrowse.SelectedPath = Game
        Unanswered = dialogs
        AddHandler timer.Tick,
            Sub()
                For Each open As Form In Application.OpenForms
                    ' answeredForms stops a dialog that is still closing from being clicked again
                    ' on the next tick, and Exit For answers at most one form per tick, because
                    ' the click can change OpenForms during the loop.
                    If open.AcceptButton IsNot Nothing AndAlso Not answeredForms.Contains(open) Then
                        answeredForms.Add(open)
                        Unanswered -= 1
                        ' The count is final and the timer stopped before the click lets the modal
                        ' call return.
                        If Unanswered = 0 Then timer.Stop()
                        open.AcceptButton.PerformClick()
                        Exit For
                    End If
                Next
            End Sub
        timer.Start()
        form.btnBrowseRoot.PerformClick()
        ' If fewer dialogs appeared than expected, the timer is only disposed here and Unanswered
        ' stays above zero.
        timer.Dispose()
        Return form
    End Function

    Private Shared Sub MakeEboot(ByVal file As String, ByVal fingerprint As Byte())
        MakeFile(file, EbootPositions, fingerprint)
    End Sub

    Private Sub MakeSharc()
        MakeFile(Sharc, SharcPositions, SharcBytes)
    End Sub

    Private Shared Sub MakeFile(ByVal file As String, ByVal positions As Long(), ByVal values As Byte())
        Using stream As New FileStream(file, FileMode.Create)
            ' SetLength on a new file makes it zero-filled up to the last position.
            stream.SetLength(positions(positions.Length - 1))
        End Using
        For i As Integer = 0 To positions.Length - 1
            Poke(file, positions(i), New Byte() {values(i)})
        Next
    End Sub

    Private Shared Sub Poke(ByVal file As String, ByVal position As Long, ByVal bytes As Byte())
        Using stream As New FileStream(file, FileMode.Open)
            ' Positions are 1-based, so position 1 is stream offset 0.
            stream.Position = position - 1
            stream.Write(bytes, 0, bytes.Length)
        End Using
    End Sub

    Private Shared Function Peek(ByVal file As String, ByVal position As Long, ByVal count As Integer) As Byte()
        Dim bytes(count - 1) As Byte
        Using stream As New FileStream(file, FileMode.Open, FileAccess.Read)
            stream.Position = position - 1
            stream.Read(bytes, 0, count)
        End Using
        Return bytes
    End Function

    Private Shared Function EbootFingerprint(ByVal file As String) As Byte()
        ' The bytes are read in EbootPositions order, so the result compares directly with the
        ' fingerprint arrays.
        Return EbootPositions.Select(Function(p) Peek(file, p, 1)(0)).ToArray()
    End Function

    ''' <summary>
    ''' The costume slots' little-endian words step by 16 bytes from slot 0.
    ''' </summary>
    Private Sub AssertCostume(ByVal slot As Integer, ByVal word As UInteger)
        ' For slot 3 this reads 4 bytes at 3493 + 48 = 3541; BitConverter uses the machine's byte
        ' order, as GetBytes did when Poke wrote the slots.
        Assert.Equal(word, BitConverter.ToUInt32(Peek(Sharc, CostumeSlot0 + slot * 16, 4), 0))
    End Sub

#End Region

End Class
