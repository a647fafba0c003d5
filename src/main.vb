''' <summary>
''' Patches an extracted game folder so that it starts in a chosen zone with a chosen costume, by
''' rewriting bytes at fixed positions in SYSDIR\EBOOT.BIN and USRDIR\SH.ARC through the VB
''' file-number I/O functions. At load it fills the zone, costume and fingerprint tables and copies
''' the descriptions into the two combo boxes, whose indexes mirror the array indexes. Browsing
''' checks that the folder holds both files, then LoadCostume and LoadZone read the current values
''' to preselect the combos. Patching runs FixEBoot first, which verifies EBOOT.BIN by fingerprint
''' and may restore it from BOOT.BIN; only a non-negative result lets the zone ID and filter be
''' written, while the costume slots are rewritten whenever CheckSharc accepts SH.ARC. All file
''' paths are built from txtRootFolder.Text, which is set only after a folder passes validation.
''' </summary>
Public Class main

#Region "Members"

    ''' <summary>
    ''' Shown in the startup log only.
    ''' </summary>
    Const Version As String = "0.10"

    ''' <summary>
    ''' Fifteen entries, indexes 0 to 14, all filled by SetCostumeData; FillCombos keeps the same
    ''' order, so cmbCostume.SelectedIndex is used directly as an index into this array.
    ''' </summary>
    Private Costumes(14) As CostumeData            ' Holds our costume data
    ''' <summary>
    ''' Eighty-eight entries, indexes 0 to 87, all filled by SetZoneData; cmbZone.SelectedIndex
    ''' indexes this array directly, so the combo order must match it.
    ''' </summary>
    Private Zones(87) As ZoneData                  ' Holds our zone data
    ''' <summary>
    ''' FixEBoot treats a match with this as an unpatched file and then tries to replace it from
    ''' BOOT.BIN.
    ''' </summary>
    Private OriginalFP As Fingerprint      ' Holds original EBOOT.BIN check data
    ''' <summary>
    ''' FixEBoot accepts a file that matches this as ready for patching, and it tests both EBOOT.BIN
    ''' and BOOT.BIN against it.
    ''' </summary>
    Private NewFP As Fingerprint           ' Holds updated EBOOT.BIN check data
    ''' <summary>
    ''' CheckSharc requires a match before any costume slot is written.
    ''' </summary>
    Private SharcFP As Fingerprint         ' Holds SH.ARC check data

#End Region

#Region "Load"

    Private Sub main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Log("Welcome to PridaTro's SH0 Demo Autopatch utility")
        Log("Current version " & Version)
        Log("To get started, please browse to the PSP_GAME directory")

        ' Order matters: FillCombos reads Description from both arrays, so they must be filled
        ' before it runs.
        SetCostumeData()  ' Setup costume data constants
        SetZoneData()     ' Setup starting zone data constants
        SetFingerprints() ' Setup EBOOT.BIN and SH.ARC fingerprinting constants
        FillCombos()      ' Uses constant data to populate the comboboxes

        ' Load readme button if detected
        If System.IO.File.Exists("readme.txt") Then
            ' readme.txt is a relative path, so it is looked up in the current working directory;
            ' otherwise the button stays hidden.
            btnReadme.Visible = True
            btnReadme.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Positions are 1-based record numbers as used by FileGet in binary mode, so 1 to 4 are the
    ''' first four bytes of the file. NewFP and OriginalFP share the same positions but differ in
    ''' the byte at position 1, so a file can match at most one of them.
    ''' </summary>
    Private Sub SetFingerprints()
        ' Setup EBOOT.BIN fingerprints.
        ' -- Must match size with Position array!

        OriginalFP.Value = New Byte(5) {&H7E, &H50, &H53, &H50, &H38, &HA5}
        OriginalFP.Position = New Int64(5) {1, 2, 3, 4, 2694193, 5742721}

        NewFP.Value = New Byte(5) {127, 69, 76, 70, 228, 2}
        NewFP.Position = New Int64(5) {1, 2, 3, 4, 2694193, 5742721}

        ' Setup SH.ARC fingerprint
        SharcFP.Value = New Byte(5) {&H41, &H32, &H2E, &H30, &H9C, &H0}
        SharcFP.Position = New Int64(5) {1, 2, 3, 4, 97507633, 272063377}

        ' Alignment Error Checks
        If (OriginalFP.Value.Length <> OriginalFP.Position.Length) Or _
           (NewFP.Value.Length <> NewFP.Position.Length) Or _
           (SharcFP.Value.Length <> SharcFP.Position.Length) Then
            ' A mismatch is only logged and loading carries on.
            Log("ERROR: Fingerprint alignment error!")
        End If

    End Sub
    ''' <summary>
    ''' Result codes: 0 means EBOOT.BIN already matched NewFP. -1 means it matched OriginalFP, or it
    ''' could not be opened. -2 means it was unrecognised. In both failure cases the value turns
    ''' positive (1 or 2) only when BOOT.BIN matched NewFP and replaced it. Only the sign matters to
    ''' btnPatch_Click, and the size patch at the end runs just for non-negative values.
    ''' </summary>
    Private Function FixEBoot() As Integer
        ' Checks EBOOT.BIN and restores from BOOT.BIN if necessary
        Dim FileContents(1) As Byte
        ' Nine-byte buffer (indexes 0 to 8) copied from 1938993 to 1971137 during the size patch.
        Dim FileName(8) As Byte
        Dim iFile As Integer = 0
        Dim FpFlow As Integer = 0

        ' Start by checking EBOOT.BIN exists.  If not, this will throw exception
        FileContents(0) = 0
        FileContents(1) = 0

        ' First, check EBOOT.BIN to see if it passes the Fingerprint test
        ' -> If not... see if BOOT.BIN passes the test.  If so, replace EBOOT
        '    with its contents, and keep a backup
        ' -> Otherwise, check the file size fingerprint; if it's not yet patched,
        '    do so now.

        iFile = FreeFile()
        Try
            ' Opened read-only just for the fingerprint checks; on failure -1 makes the caller
            ' skip the zone patch.
            FileOpen(iFile, txtRootFolder.Text & "\SYSDIR\EBOOT.BIN", OpenMode.Binary, OpenAccess.Read)
        Catch exc As Exception
            Log("ERROR: Unable to open EBOOT.BIN for verification (" & exc.ToString & ")")
            Return -1
        End Try
        ' NewFP is tested first. Because CheckFingerprint reads at explicit positions, the same
        ' open file can be checked again against OriginalFP without reopening.
        If CheckFingerprint(iFile, NewFP) Then
            ' Valid EBOOT, return value that won't force a Root BOOT.BIN load
            FpFlow = 0
            ' Each branch closes this file number before FreeFile is called again further down.
            FileClose(iFile)
            Log("Valid EBOOT.BIN detected! No update required.")
        Else
            If CheckFingerprint(iFile, OriginalFP) Then
                ' Distinguish between standard unpatched eboot (mostly to provide
                ' reassurance to user that the EBOOT is RECOGNIZED!
                FpFlow = -1
                Log("WARNING: Original EBOOT.BIN detected - attempting to update...")
            Else
                ' Unrecognized file. Check BOOT.BIN for fingerprint, and load into EBOOT
                FpFlow = -2
                Log("WARNING: Unknown/Corrupted EBOOT.BIN detected - attempting to update...")
            End If
            ' EBOOT does not conform; check BOOT.BIN

            FileClose(iFile)
            ' Both the original and the unrecognised cases fall through to here, and the file name
            ' is rebuilt from txtRootFolder.Text each time.
            If System.IO.File.Exists(txtRootFolder.Text & "\SYSDIR\BOOT.BIN") Then
                ' Check our BOOT.BIN
                iFile = FreeFile()
                Try
                    FileOpen(iFile, txtRootFolder.Text & "\SYSDIR\BOOT.BIN", OpenMode.Binary, OpenAccess.Read)
                Catch exc As Exception
                    Log("ERROR: Unable to open BOOT.BIN for verification (" & exc.ToString & ")")
                    ' FpFlow is still -1 or -2 here, so the caller aborts the zone patch.
                    Return FpFlow
                End Try
                ' BOOT.BIN must itself already match NewFP; a BOOT.BIN that matches only
                ' OriginalFP is rejected.
                If CheckFingerprint(iFile, NewFP) Then
                    FileClose(iFile)
                    ' Both files are set to Normal attributes, clearing read-only among others,
                    ' before File.Replace touches them.
                    SetAttr(txtRootFolder.Text & "\SYSDIR\BOOT.BIN", FileAttribute.Normal)
                    SetAttr(txtRootFolder.Text & "\SYSDIR\EBOOT.BIN", FileAttribute.Normal)
                    ' File.Replace puts BOOT.BIN's contents in place of EBOOT.BIN, keeps the
                    ' previous EBOOT.BIN as EBOOT.BAK and removes BOOT.BIN, so a later run finds
                    ' no BOOT.BIN; the restored EBOOT.BIN then passes the NewFP check at the top
                    ' instead.
                    System.IO.File.Replace(txtRootFolder.Text & "\SYSDIR\BOOT.BIN", _
                                           txtRootFolder.Text & "\SYSDIR\EBOOT.BIN", _
                                           txtRootFolder.Text & "\SYSDIR\EBOOT.BAK")
                    Log("EBOOT.BIN has been successfully updated from BOOT.BIN!")
                    ' Flips the sign: -1 becomes 1 and -2 becomes 2, marking success while keeping
                    ' the original case.
                    FpFlow = FpFlow * -1
                Else
                    FileClose(iFile)
                    ' FpFlow stays negative, so the size patch below is skipped.
                    Log("ERROR: BOOT.BIN invalid - Unable to proceed!")
                End If
            Else
                Log("ERROR: BOOT.BIN does not exist - unable to update EBOOT.BIN!")
            End If
        End If
        ' Try to fix filter sizes

        If FpFlow >= 0 Then
            ' Reached for 0, 1 or 2: a file that already matched, or one freshly restored from
            ' BOOT.BIN.
            iFile = FreeFile()
            SetAttr(txtRootFolder.Text & "\SYSDIR\EBOOT.BIN", FileAttribute.Normal)
            Try
                FileOpen(iFile, txtRootFolder.Text & "\SYSDIR\EBOOT.BIN", OpenMode.Binary, OpenAccess.ReadWrite)
            Catch exc As Exception
                Log("ERROR: Unable to open EBOOT.BIN for filter location patch (" & exc.ToString & ")")
                Return -1
            End Try

            ' FileGet with ArrayIsDynamic False reads exactly two bytes at 837137. If they already
            ' equal 4C 13 nothing is written, so repeated runs leave the file as it is.
            FileGet(iFile, FileContents, 837137, False)
            If FileContents(0) = &H4C And FileContents(1) = &H13 Then
                ' File is already patched.  Don't waste effort patching
            Else
                ' Filter is not patched, so patch now
                FileContents(0) = &H4C
                FileContents(1) = &H13
                ' Read before either write. The nine bytes start 12 bytes past 1938981, where the
                ' zone ID lives, and are copied to 1971137, the filter position that
                ' btnPatch_Click later overwrites.
                FileGet(iFile, FileName, 1938993, False)
                FilePut(iFile, FileContents, 837137, False)
                FilePut(iFile, FileName, 1971137, False)
                Log("Level string sizes successfully patched!")
            End If
            FileClose(iFile)
        End If

        Return FpFlow  ' Value doesn't really matter here; we'll use sign to check success/failure


    End Function
    ''' <summary>
    ''' An open failure leaves via Exit Function, so the function returns False, the Boolean
    ''' default, and the costume patch is skipped.
    ''' </summary>
    Private Function CheckSharc() As Boolean
        Dim iFile As Integer = 0

        iFile = FreeFile()
        Try
            FileOpen(iFile, txtRootFolder.Text & "\USRDIR\SH.ARC", OpenMode.Binary, OpenAccess.Read)
        Catch exc As Exception
            Log("ERROR: Unable to open SH.ARC for verification (" & exc.ToString & ")")
            Exit Function
        End Try

        If CheckFingerprint(iFile, SharcFP) Then
            FileClose(iFile)
            Return True
        Else
            Log("ERROR: Unrecognized or corrupt SH.ARC file")
            FileClose(iFile)
            Return False
        End If
    End Function
    ''' <summary>
    ''' Reads one byte at each template position and compares it with the expected value; the first
    ''' mismatch or read error returns False. A template with no entries returns True. The template
    ''' is passed ByRef but only read.
    ''' </summary>
    Private Function CheckFingerprint(ByVal iFile As Integer, ByRef template As Fingerprint) As Boolean
        Dim tmpByte As Byte
        For i As Integer = 0 To template.Value.Length - 1
            Try
                FileGet(iFile, tmpByte, template.Position(i))
            Catch exc As Exception
                Log("ERROR: File Read Error - " & exc.ToString)
                Return False
            End Try
            If tmpByte <> template.Value(i) Then Return False
        Next

        Return True
    End Function
    ''' <summary>
    ''' Fills every slot from 0 to 87 in order, so a new entry needs Zones enlarged too. Some
    ''' ZoneIDs repeat and differ only by Filter: TH_1_Lobby, TH_1_Stage, TO_SA, TO_CA, TO_HO and
    ''' TO_TH. LoadZone takes the first match, so a later duplicate is never preselected. For
    ''' example, "Town - Sanitarium (post Sanitarium)" shows up as "Town - Sanitarium".
    ''' </summary>
    Private Sub SetZoneData()
        Dim i As Integer = 0
        ' Sets constants holding zone data

        Zones(i).Description = "Opening Sequence"
        Zones(i).ZoneID = "IntroRoad"
        ' An empty filter makes btnPatch_Click write only a zero byte at 1971137, which leaves an
        ' empty string there.
        Zones(i).Filter = ""
        i += 1
        Zones(i).Description = "Hospital (Level Start)"
        Zones(i).ZoneID = "HO_1_Lobby"
        Zones(i).Filter = "TO_HO"
        i += 1
        Zones(i).Description = "Sanitarium (Level Start)"
        Zones(i).ZoneID = "SA_1_Mezzanine"
        Zones(i).Filter = "TO_SA"
        i += 1
        Zones(i).Description = "Theatre (Level Start)"
        Zones(i).ZoneID = "TH_1_Lobby"
        Zones(i).Filter = "TO_TH"
        i += 1
        Zones(i).Description = "Motel (Level Start)"
        Zones(i).ZoneID = "MO_1_EmployeeBays"
        Zones(i).Filter = "Street"
        i += 1
        Zones(i).Description = "Hospital Basement Closet"
        Zones(i).ZoneID = "HO_B_Closet"
        Zones(i).Filter = "MO_1_Room500_D"
        i += 1
        Zones(i).Description = "Sanitarium Floor 1 - East Corridor"
        Zones(i).ZoneID = "SA_1_EastCorridor"
        Zones(i).Filter = "SA_1_Solarium2"
        i += 1
        Zones(i).Description = "Sanitarium Floor 1 - East Staircase"
        Zones(i).ZoneID = "SA_1_EastStairCase"
        Zones(i).Filter = "SA_1_EastCorridor"
        i += 1
        Zones(i).Description = "Sanitarium Floor 1 - Far East Staircase"
        Zones(i).ZoneID = "SA_1_FarEastStairCase"
        Zones(i).Filter = "SA_2_FemaleTrtmntCorridor"
        i += 1
        Zones(i).Description = "Sanitarium Floor 1 - Infrimary (Dark)"
        Zones(i).ZoneID = "SA_1_Infirmary_D"
        Zones(i).Filter = "SA_1_MaleDormCorridor_D"
        i += 1
        Zones(i).Description = "Sanitarium Floor 1 - Female Seclusion Room (Dark)"
        Zones(i).ZoneID = "SA_1_FemaleSeclusion_D"
        Zones(i).Filter = "SA_1_FemaleDormCorridor_D"
        i += 1
        Zones(i).Description = "Sanitarium Floor 1 - Mamma's Room (Dark)"
        Zones(i).ZoneID = "SA_1_MommasRoom_D"
        Zones(i).Filter = "SA_1_FemaleSeclusion_D"
        i += 1
        Zones(i).Description = "Sanitarium Floor 2 - Mezzanine"
        Zones(i).ZoneID = "SA_2_Mezzanine"
        Zones(i).Filter = "SA_2_TBWard"
        i += 1
        Zones(i).Description = "Sanitarium Floor 2 - East Corridor"
        Zones(i).ZoneID = "SA_2_EastCorridor"
        Zones(i).Filter = "SA_2_Mezzanine"
        i += 1
        Zones(i).Description = "Sanitarium Floor 2 - Female Hydrotherapy"
        Zones(i).ZoneID = "SA_2_FemaleHydrotherapy"
        Zones(i).Filter = "SA_2_FemaleTrtmntCorridor"
        i += 1
        Zones(i).Description = "Sanitarium Floor 2 - TB Ward"
        Zones(i).ZoneID = "SA_2_TBWard"
        Zones(i).Filter = "SA_2_Mezzanine"
        i += 1
        Zones(i).Description = "Sanitarium Basement - Storage Room 4"
        Zones(i).ZoneID = "SA_B_Storage4"
        Zones(i).Filter = "SA_B_Storage4_D"
        i += 1
        Zones(i).Description = "Sanitarium Basement - West Corridor"
        Zones(i).ZoneID = "SA_B_WestCorridor"
        Zones(i).Filter = "SA_1_WestStairCase"
        i += 1
        Zones(i).Description = "Sanitarium Basement - Central Corridor"
        Zones(i).ZoneID = "SA_B_CentralCorridor"
        Zones(i).Filter = "SA_B_EastCorridor"
        i += 1
        Zones(i).Description = "Sanitarium BAsement - East Corridor"
        Zones(i).ZoneID = "SA_B_EastCorridor"
        Zones(i).Filter = "SA_B_CentralCorridor"
        i += 1
        Zones(i).Description = "Sanitarium Basement - Charnel House (Dark)"
        Zones(i).ZoneID = "SA_B_CharnelHouse_D"
        Zones(i).Filter = "SA_B_EastCorridor_D"
        i += 1
        Zones(i).Description = "Sanitarium Basement - West Corridor (Dark)"
        Zones(i).ZoneID = "SA_B_WestCorridor_D"
        Zones(i).Filter = "SA_B_WestTunnel1_D"
        i += 1
        Zones(i).Description = "Sanitarium Basement - East Corridor (Dark)"
        Zones(i).ZoneID = "SA_B_EastCorridor_D"
        Zones(i).Filter = "SA_B_CharnelHouse_D"
        i += 1
        Zones(i).Description = "Theatre Floor 1 - Auditorium Closed"
        Zones(i).ZoneID = "TH_1_AuditoriumClosed"
        Zones(i).Filter = "TH_1_Lobby"
        i += 1
        Zones(i).Description = "Theatre Floor 1 - Auditorium Store"
        Zones(i).ZoneID = "TH_1_AuditoriumStore"
        Zones(i).Filter = "TH_1_Auditorium"
        i += 1
        Zones(i).Description = "Theatre Floor 1 - StageClosed"
        Zones(i).ZoneID = "TH_1_StageClosed"
        Zones(i).Filter = "TH_1_AuditoriumStore"
        i += 1
        Zones(i).Description = "Theatre Floor 1 - Stage"
        Zones(i).ZoneID = "TH_1_Stage"
        Zones(i).Filter = "TH_1_CurtainControl"
        i += 1
        Zones(i).Description = "Theatre Floor 1 - Stage (Operable)"
        ' Same ZoneID and Filter as the entry above, so patching either one writes identical
        ' bytes.
        Zones(i).ZoneID = "TH_1_Stage"
        Zones(i).Filter = "TH_1_CurtainControl"
        i += 1
        Zones(i).Description = "Theatre Floor 1 - East Lobby"
        Zones(i).ZoneID = "TH_1_Lobby"
        Zones(i).Filter = "TH_1_EastCorridor"
        i += 1
        Zones(i).Description = "Theatre Floor 1 - Backstage Corridor"
        Zones(i).ZoneID = "TH_1_BackstageCorridor"
        Zones(i).Filter = "TH_1_EastCorridor"
        i += 1
        Zones(i).Description = "Theatre Floor 2 - Balcony Corridor"
        Zones(i).ZoneID = "TH_2_BalconyCorridor"
        Zones(i).Filter = "TH_1_Lobby"
        i += 1
        Zones(i).Description = "Theatre Floor 2 - Stairwell"
        Zones(i).ZoneID = "TH_2_Stairwell"
        Zones(i).Filter = "TH_1_EastCorridor"
        i += 1
        Zones(i).Description = "Theatre Floor 2 - LightingBox"
        Zones(i).ZoneID = "TH_2_LightingBox"
        Zones(i).Filter = "TH_2_BalconyCorridor"
        i += 1
        Zones(i).Description = "Theatre Floor 2 - Upper Backstage"
        Zones(i).ZoneID = "TH_2_UpperBackstage"
        Zones(i).Filter = "TH_2_UpperEastCorridor"
        i += 1
        Zones(i).Description = "Theatre Floor 2 - CostumeStore"
        Zones(i).ZoneID = "TH_2_CostumeStore"
        Zones(i).Filter = "TH_2_UpperBackstage"
        i += 1
        Zones(i).Description = "Theatre Floor 2 - Orchestra Store"
        Zones(i).ZoneID = "TH_2_OrchestraStore"
        Zones(i).Filter = "TH_2_UpperBackstage"
        i += 1
        Zones(i).Description = "Theatre Floor 1 - East Corridor (Dark)"
        Zones(i).ZoneID = "TH_1_EastCorridor_D"
        Zones(i).Filter = "TH_2_Stairwell_D"
        i += 1
        Zones(i).Description = "Theatre Floor 1 - Backstage (Dark)"
        Zones(i).ZoneID = "TH_1_BackstageCorridor_D"
        Zones(i).Filter = "TH_1_EastCorridor_D"
        i += 1
        Zones(i).Description = "Theatre Floor 1 - Forest (Dark)"
        Zones(i).ZoneID = "TH_1_Forest_D"
        Zones(i).Filter = "TH_1_Stage"
        i += 1
        Zones(i).Description = "Theatre Floor 1 - Library (Dark)"
        Zones(i).ZoneID = "TH_1_Library_D"
        Zones(i).Filter = "TH_1_Stage"
        i += 1
        Zones(i).Description = "Theatre Floor 1 - Cave (Dark)"
        Zones(i).ZoneID = "TH_1_Cave_D"
        Zones(i).Filter = "TH_1_Stage"
        i += 1
        Zones(i).Description = "Theatre Floor 1 - East Lobby (Dark)"
        Zones(i).ZoneID = "TH_1_EastLobby_D"
        Zones(i).Filter = "TH_1_EastCorridor_D"
        i += 1
        Zones(i).Description = "Theatre Floor 2 - Stairwell (Dark)"
        Zones(i).ZoneID = "TH_2_Stairwell_D"
        Zones(i).Filter = "TH_1_EastLobby_D"
        i += 1
        Zones(i).Description = "Theatre Floor 2 - Upper East Lobby (Dark)"
        Zones(i).ZoneID = "TH_2_UpperEastLobby_D"
        Zones(i).Filter = "TH_2_Stairwell_D"
        i += 1
        Zones(i).Description = "Theatre Floor 2 - CostumeStore (Dark)"
        Zones(i).ZoneID = "TH_2_CostumeStore_D"
        Zones(i).Filter = "TH_2_UpperBackstage_D"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Courtyard"
        Zones(i).ZoneID = "MO_1_Courtyard"
        Zones(i).Filter = "MO_1_DoubleBays"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Pool Area"
        Zones(i).ZoneID = "MO_1_PoolArea"
        Zones(i).Filter = "MO_2_WalkwayPoolN"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Courtyard (Dark)"
        Zones(i).ZoneID = "MO_1_Courtyard_D"
        Zones(i).Filter = "MO_1_DoubleBays_D"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Pool Area (Dark)"
        Zones(i).ZoneID = "MO_1_PoolArea_D"
        Zones(i).Filter = "MO_1_ThemeRoom903_D"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Room 503"
        Zones(i).ZoneID = "MO_1_Room503"
        Zones(i).Filter = "MO_1_Alley2"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Room 503 (Dark)"
        Zones(i).ZoneID = "MO_1_Room503_D"
        Zones(i).Filter = "MO_1_Room503"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Daddy's Room 500 Stairs (Dark)"
        Zones(i).ZoneID = "MO_1_Room500Stairs_D"
        Zones(i).Filter = "MO_1_Alley1_D"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Daddy's Room 500 (Dark)"
        Zones(i).ZoneID = "MO_1_Room500_D"
        Zones(i).Filter = "MO_1_Room500Stairs_D"
        i += 1
        Zones(i).Description = "Motel Floor 2 - Theme Room 913"
        Zones(i).ZoneID = "MO_2_ThemeRoom913"
        Zones(i).Filter = "MO_2_WalkwayPool"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Theme Room 903"
        Zones(i).ZoneID = "MO_1_ThemeRoom903"
        Zones(i).Filter = "MO_2_ThemeRoom913"
        i += 1
        Zones(i).Description = "Motel Floor 2 - Theme Room 912 (Dark)"
        Zones(i).ZoneID = "MO_2_ThemeRoom912_D"
        Zones(i).Filter = "MO_2_WalkwayPool_D"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Theme Room 903 (Dark)"
        Zones(i).ZoneID = "MO_1_ThemeRoom903_D"
        Zones(i).Filter = "MO_1_ThemeRoom903"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Theme Room 902 (Dark)"
        Zones(i).ZoneID = "MO_1_ThemeRoom902_D"
        Zones(i).Filter = "MO_2_ThemeRoom912_D"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Diner"
        Zones(i).ZoneID = "MO_1_Diner"
        Zones(i).Filter = "MO_1_Kitchen"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Managers Office"
        Zones(i).ZoneID = "MO_1_ManagersOffice"
        Zones(i).Filter = "MO_1_Reception"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Maintenance Room"
        Zones(i).ZoneID = "MO_1_MaintenanceRoom"
        Zones(i).Filter = "MO_1_Alley2"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Kitchen"
        Zones(i).ZoneID = "MO_1_Kitchen"
        Zones(i).Filter = "MO_1_SingleBays"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Crawlspace"
        Zones(i).ZoneID = "MO_1_CrawlSpace"
        Zones(i).Filter = "MO_1_MaintenanceRoom"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Game Room"
        Zones(i).ZoneID = "MO_1_GameRoom"
        Zones(i).Filter = "MO_1_PoolArea"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Laundrymat"
        Zones(i).ZoneID = "MO_1_LaundryMat"
        Zones(i).Filter = "MO_1_SingleBays"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Reception"
        Zones(i).ZoneID = "MO_1_Reception"
        Zones(i).Filter = "MO_1_EmployeeBays"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Diner (Dark)"
        Zones(i).ZoneID = "MO_1_Diner_D"
        Zones(i).Filter = "MO_1_PoolArea_D"
        i += 1
        Zones(i).Description = "Motel Floor 1 - MaintenanceRoom (Dark)"
        Zones(i).ZoneID = "MO_1_MaintenanceRoom_D"
        Zones(i).Filter = "MO_1_CrawlSpace_D"
        i += 1
        Zones(i).Description = "Motel Floor 1 - Crawlspace"
        Zones(i).ZoneID = "MO_1_CrawlSpace_D"
        Zones(i).Filter = "MO_1_MaintenanceRoom_D"
        i += 1
        Zones(i).Description = "Town - Hospital"
        Zones(i).ZoneID = "TO_HO"
        Zones(i).Filter = "DH_1_Exterior"
        i += 1
        Zones(i).Description = "Town - Central"
        Zones(i).ZoneID = "TO_CA"
        Zones(i).Filter = "HO_E_Hallway2"
        i += 1
        Zones(i).Description = "Town - Central (Return)"
        Zones(i).ZoneID = "TO_CA_R"
        Zones(i).Filter = "TO_ButcherShopFront"
        i += 1
        Zones(i).Description = "Town - Sanitarium"
        Zones(i).ZoneID = "TO_SA"
        Zones(i).Filter = "TO_ButcherShopBack"
        i += 1
        Zones(i).Description = "Town - Sanitarium (post Sanitarium)"
        ' Same ZoneID as "Town - Sanitarium"; only the Filter written at 1971137 differs.
        Zones(i).ZoneID = "TO_SA"
        Zones(i).Filter = "SA_E_Mezzanine"
        i += 1
        Zones(i).Description = "Town - Central (post Sanitarium)"
        Zones(i).ZoneID = "TO_CA"
        Zones(i).Filter = "TO_ButcherShopFront"
        i += 1
        Zones(i).Description = "Town - Cemetery"
        Zones(i).ZoneID = "TO_CE"
        Zones(i).Filter = "TO_LumberYard"
        i += 1
        Zones(i).Description = "Town - Theatre"
        Zones(i).ZoneID = "TO_TH"
        Zones(i).Filter = "TO_ApartmentLobby"
        i += 1
        Zones(i).Description = "Town - Theatre (post Theatre)"
        Zones(i).ZoneID = "TO_TH"
        Zones(i).Filter = "TH_E_Lobby"
        i += 1
        Zones(i).Description = "Town - Hospital (post Theatre)"
        Zones(i).ZoneID = "TO_HO"
        Zones(i).Filter = "TO_BookStore"
        i += 1
        Zones(i).Description = "Town - Motel"
        Zones(i).ZoneID = "TO_MO"
        Zones(i).Filter = "TO_Store"
        i += 1
        Zones(i).Description = "Butcher Shop Front"
        Zones(i).ZoneID = "TO_ButcherShopFront"
        Zones(i).Filter = "TO_CA"
        i += 1
        Zones(i).Description = "Butcher Shop Back"
        Zones(i).ZoneID = "TO_ButcherShopBack"
        Zones(i).Filter = "TO_ButcherShopFront"
        i += 1
        Zones(i).Description = "Apartment"
        Zones(i).ZoneID = "TO_Apartment"
        Zones(i).Filter = "TO_CE"
        i += 1
        Zones(i).Description = "Apartment Lobby"
        Zones(i).ZoneID = "TO_ApartmentLobby"
        Zones(i).Filter = "TO_Apartment"
        i += 1
        Zones(i).Description = "Lumberyard"
        Zones(i).ZoneID = "TO_LumberYard"
        Zones(i).Filter = "TO_CA"
        i += 1
        Zones(i).Description = "Store"
        Zones(i).ZoneID = "TO_Store"
        Zones(i).Filter = "TO_HO"
        i += 1
        Zones(i).Description = "Book Store"
        Zones(i).ZoneID = "TO_BookStore"
        Zones(i).Filter = "TO_TH"
        i += 1
        Zones(i).Description = "Records Office"
        Zones(i).ZoneID = "TO_RecordsOffice"
        Zones(i).Filter = "TO_TH"

    End Sub
    ''' <summary>
    ''' Fills all 15 slots. Each NameReference is the 1-based SH.ARC position of a four-byte
    ''' little-endian slot, and the values step by 16 from 3493 to 3717. NamePosition is the value
    ''' that slot holds unpatched. Entry 0's slot is the one LoadCostume reads and btnPatch_Click
    ''' swaps into.
    ''' </summary>
    Private Sub SetCostumeData()
        Dim i As Integer = 0
        ' Sets constants holding costume data, including name, folder, and address

        Costumes(i).Description = "Travis"
        Costumes(i).NameReference = 3493
        Costumes(i).NamePosition = 6271
        i += 1
        Costumes(i).Description = "Ambassador"
        Costumes(i).NameReference = 3509
        Costumes(i).NamePosition = 6295
        i += 1
        Costumes(i).Description = "Brawler"
        Costumes(i).NameReference = 3525
        Costumes(i).NamePosition = 6329
        i += 1
        Costumes(i).Description = "Butcher"
        Costumes(i).NameReference = 3541
        Costumes(i).NamePosition = 6360
        i += 1
        Costumes(i).Description = "Cartographer"
        Costumes(i).NameReference = 3557
        Costumes(i).NamePosition = 6391
        i += 1
        Costumes(i).Description = "Collector"
        Costumes(i).NameReference = 3573
        Costumes(i).NamePosition = 6427
        i += 1
        Costumes(i).Description = "Dog"
        Costumes(i).NameReference = 3589
        Costumes(i).NamePosition = 6460
        i += 1
        Costumes(i).Description = "Explorer"
        Costumes(i).NameReference = 3605
        Costumes(i).NamePosition = 6487
        i += 1
        Costumes(i).Description = "Fireman"
        Costumes(i).NameReference = 3621
        Costumes(i).NamePosition = 6519
        i += 1
        Costumes(i).Description = "Lonely Moon"
        Costumes(i).NameReference = 3637
        Costumes(i).NamePosition = 6550
        i += 1
        Costumes(i).Description = "Shooter"
        Costumes(i).NameReference = 3653
        Costumes(i).NamePosition = 6584
        i += 1
        Costumes(i).Description = "Sprinter"
        Costumes(i).NameReference = 3669
        Costumes(i).NamePosition = 6615
        i += 1
        Costumes(i).Description = "Stalker"
        Costumes(i).NameReference = 3685
        Costumes(i).NamePosition = 6647
        i += 1
        Costumes(i).Description = "Vincent"
        Costumes(i).NameReference = 3701
        Costumes(i).NamePosition = 6678
        i += 1
        Costumes(i).Description = "Weapons"
        Costumes(i).NameReference = 3717
        Costumes(i).NamePosition = 6709
    End Sub

#End Region

#Region "Utilities"

    ''' <summary>
    ''' Splits the value into four bytes, least significant first. Example: 6360 gives 6360 Mod 256
    ''' = 216 (D8), then (6360 - 216) / 256 = 24 (18), then 0 and 0, so D8 18 00 00 is written at
    ''' Pos to Pos + 3.
    ''' </summary>
    Private Sub PutLittleEndian(ByVal iFile As Integer, ByVal BigEndian As UInteger, ByVal Pos As Long)
        Dim LittleEndian(3) As Byte

        For i = 0 To 3
            LittleEndian(i) = CByte(BigEndian Mod 256)
            ' Subtracting the remainder first makes the division exact, so the Double result
            ' converts back to UInteger without rounding.
            BigEndian = CUInt((BigEndian - LittleEndian(i)) / 256)
        Next

        For i = 0 To 3
            ' Written one byte at a time at consecutive 1-based record positions.
            FilePut(iFile, LittleEndian(i), Pos + i)
        Next
    End Sub
    ''' <summary>
    ''' Walks from the highest position down to pos and multiplies the accumulator by 256 before
    ''' adding each byte. Example: the bytes D8 18 00 00 at 3493 to 3496 give 0, 0, 24, then 24 *
    ''' 256 + 216 = 6360. The accumulator is a Double and is converted to Long at the end.
    ''' </summary>
    Private Function GetLittleEndian(ByVal iInput As Integer, ByVal pos As Long, ByVal len As Int16) As Long
        Dim tmpByte As Byte = 0
        Dim tmpInt As Double = 0
        For i As Int16 = pos + len - 1 To pos Step -1
            tmpInt *= 256
            FileGet(iInput, tmpByte, i)
            tmpInt += tmpByte
        Next
        Return CLng(tmpInt)
    End Function
    ''' <summary>
    ''' Items are appended, so after the one call made at load each combo index equals its array
    ''' index.
    ''' </summary>
    Private Sub FillCombos()
        ' Adds loaded character and zone descriptions to combos, in the order
        ' that they are stored in the constants.

        For i As Integer = 0 To Costumes.Length - 1
            Me.cmbCostume.Items.Add(Costumes(i).Description)
        Next
        For i As Integer = 0 To Zones.Length - 1
            Me.cmbZone.Items.Add(Zones(i).Description)
        Next
    End Sub
    ''' <summary>
    ''' Opens SH.ARC read-only, reads the value in entry 0's slot and selects the costume whose
    ''' NamePosition equals it.
    ''' </summary>
    Private Sub LoadCostume()
        ' Locates the costume as referenced in the SH.ARC
        Dim tmpLong As Long
        Dim iFile As Integer = 0

        ' Index 0 stays selected when the file is missing, cannot be opened, or no NamePosition
        ' matches; a failed match logs nothing.
        cmbCostume.SelectedIndex = 0  ' Default if file not found
        If Not (System.IO.File.Exists(txtRootFolder.Text & "\USRDIR\SH.ARC")) Then
            Log("ERROR: Unable to find SH.ARC file for costume load!")
            Exit Sub
        End If
        iFile = FreeFile()
        Try
            FileOpen(iFile, txtRootFolder.Text & "\USRDIR\SH.ARC", OpenMode.Binary, OpenAccess.Read)
        Catch exc As Exception
            Log("ERROR: File open error while loading costume data (" & exc.ToString & ")")
            Exit Sub
        End Try
        ' Only entry 0's slot is read, because btnPatch_Click writes the chosen costume's
        ' NamePosition there. A slot holding 6360 selects index 3.
        tmpLong = GetLittleEndian(iFile, Costumes(0).NameReference, 4)
        For i As Integer = 0 To Costumes.Length - 1
            If Costumes(i).NamePosition = tmpLong Then
                Me.cmbCostume.SelectedIndex = i
                Log("Current costume set to " & Costumes(i).Description)
                Exit For
            End If
        Next
        FileClose(iFile)
    End Sub
    ''' <summary>
    ''' Reads 24 bytes at 1938981, the same position btnPatch_Click writes the zone ID to, and cuts
    ''' them at the first zero byte. It then selects the first zone whose ZoneID equals the result,
    ''' defaulting to index 0.
    ''' </summary>
    Private Sub LoadZone()
        ' Locates the zone as referenced in the EBOOT
        Dim tmpByte(23) As Byte
        Dim tmpString As String
        Dim iFile As Integer = 0

        cmbZone.SelectedIndex = 0  ' Default if file not found
        If Not (System.IO.File.Exists(txtRootFolder.Text & "\SYSDIR\EBOOT.BIN")) Then
            Log("ERROR: Unable to find EBOOT.BIN file for location load!")
            Exit Sub
        End If
        iFile = FreeFile()
        Try
            FileOpen(iFile, txtRootFolder.Text & "\SYSDIR\EBOOT.BIN", OpenMode.Binary, OpenAccess.Read)
        Catch exc As Exception
            Log("ERROR: File open error while loading zone data (" & exc.ToString & ")")
            Exit Sub
        End Try
        FileGet(iFile, tmpByte, 1938981, False)
        tmpString = Byte2String(tmpByte)
        For i As Integer = 0 To Zones.Length - 1
            ' The first match wins, which settles which entry is chosen when ZoneIDs repeat.
            If Zones(i).ZoneID = tmpString Then
                Me.cmbZone.SelectedIndex = i
                Log("Current location set to " & Zones(i).Description)
                Exit For
            End If
        Next
        FileClose(iFile)

    End Sub
    ''' <summary>
    ''' Builds the string one character per byte with Chr, stopping at the first zero byte. When the
    ''' first byte is zero, myString is never assigned and the function returns Nothing. The array
    ''' is passed ByRef but only read.
    ''' </summary>
    Private Function Byte2String(ByRef bytes() As Byte) As String
        Dim myString As String
        For i As Integer = 0 To bytes.Length - 1
            If bytes(i) = 0 Then
                Exit For
            Else
                myString += Chr(bytes(i))
            End If
        Next
        Return myString
    End Function
    ''' <summary>
    ''' All status and errors reach the user only through this text box.
    ''' </summary>
    Private Sub Log(ByVal text As String)
        Me.txtLog.AppendText(text & vbCrLf)
    End Sub

#End Region

#Region "Buttons"

    ''' <summary>
    ''' The folder is accepted only when both SYSDIR\EBOOT.BIN and USRDIR\SH.ARC exist; only then is
    ''' txtRootFolder.Text replaced. On cancel or failure the combos and the patch button are
    ''' disabled, while the previous folder text is kept.
    ''' </summary>
    Private Sub btnBrowseRoot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseRoot.Click
        Dim DlgResult As DialogResult
        Dim EnableButtons As Boolean
        Me.fbdFolderBrowse.Description = "Location of PSP_GAME Folder (Extracted from demo cso)"
        Me.fbdFolderBrowse.ShowNewFolderButton = False
        Me.fbdFolderBrowse.RootFolder = Environment.SpecialFolder.Desktop
        DlgResult = Me.fbdFolderBrowse.ShowDialog()
        EnableButtons = False
        If DlgResult = System.Windows.Forms.DialogResult.OK Then
            If Not System.IO.File.Exists(Me.fbdFolderBrowse.SelectedPath & "\SYSDIR\EBOOT.BIN") Then
                MsgBox("ERROR: Required File EBOOT.BIN Not Found", MsgBoxStyle.Critical)
                Log("Unable to find file " & Me.fbdFolderBrowse.SelectedPath & "\SYSDIR\EBOOT.BIN")
            ElseIf Not System.IO.File.Exists(Me.fbdFolderBrowse.SelectedPath & "\USRDIR\SH.ARC") Then
                MsgBox("ERROR: Required File SH.ARC Not Found", MsgBoxStyle.Critical)
                Log("Unable to find file " & Me.fbdFolderBrowse.SelectedPath & "\USRDIR\SH.ARC")
            Else
                Me.txtRootFolder.Text = Me.fbdFolderBrowse.SelectedPath
                EnableButtons = True
            End If
        End If

        Me.cmbZone.Enabled = EnableButtons
        Me.cmbCostume.Enabled = EnableButtons
        Me.btnPatch.Enabled = EnableButtons

        If Not EnableButtons Then
            Log("Unable to open PSP_GAME Folder")
            Log("This folder can be extracted from the original demo cso/iso file")
        Else
            ' Each loader opens and closes its own file and sets its combo's selection from what
            ' it finds.
            LoadCostume()
            LoadZone()
        End If

    End Sub

    ''' <summary>
    ''' The zone patch runs only when FixEBoot returns a non-negative value. The costume patch after
    ''' it is independent and runs even if the zone step failed.
    ''' </summary>
    Private Sub btnPatch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPatch.Click
        Dim tmpByte As Byte = 0
        Dim iFile As Integer = 0
        Dim i As Integer

        If (FixEBoot() < 0) Then
            ' Eboot.bin not fixed; abort
            Log("ERROR: Unable to apply location patch!")
        Else
            iFile = FreeFile()
            Try
                SetAttr(txtRootFolder.Text & "\SYSDIR\EBOOT.BIN", FileAttribute.Normal)
                FileOpen(iFile, txtRootFolder.Text & "\SYSDIR\EBOOT.BIN", OpenMode.Binary, OpenAccess.ReadWrite)

                ' With StringIsFixedLength True, FilePut writes the raw characters with no length
                ' prefix, and a zero byte is placed right after them. For "HO_1_Lobby" (10
                ' characters) that covers 1938981 to 1938990, with the zero at 1938991, so readers
                ' such as LoadZone stop there even if a longer old name follows.
                FilePut(iFile, Zones(cmbZone.SelectedIndex).ZoneID, 1938981, True)
                FilePut(iFile, tmpByte, 1938981 + Zones(cmbZone.SelectedIndex).ZoneID.Length)
                ' Same scheme for the filter at 1971137; an empty filter produces just the zero
                ' byte.
                FilePut(iFile, Zones(cmbZone.SelectedIndex).Filter, 1971137, True)
                FilePut(iFile, tmpByte, 1971137 + Zones(cmbZone.SelectedIndex).Filter.Length)
                FileClose(iFile)
                Log("New starting zone and filter patched successfully!")
            Catch exc As Exception
                Log("ERROR: File error while patching zone (" & exc.ToString & ")")
            End Try

        End If

        If CheckSharc() = True Then
            iFile = FreeFile()
            Try
                SetAttr(txtRootFolder.Text & "\USRDIR\SH.ARC", FileAttribute.Normal)
                FileOpen(iFile, txtRootFolder.Text & "\USRDIR\SH.ARC", OpenMode.Binary, OpenAccess.ReadWrite)
                ' All 15 slots are rewritten on every run, so a costume swapped in earlier is put
                ' back before the new swap. Selecting index 3 writes 6360 at 3493 and 6271 at
                ' 3541, and every other slot gets its own value.
                For i = 0 To Costumes.Length - 1
                    ' The i = 0 test comes first, so choosing index 0 writes each slot's own
                    ' NamePosition and restores the defaults.
                    If i = 0 Then
                        PutLittleEndian(iFile, Costumes(cmbCostume.SelectedIndex).NamePosition, Costumes(i).NameReference)
                    ElseIf i = cmbCostume.SelectedIndex Then
                        PutLittleEndian(iFile, Costumes(0).NamePosition, Costumes(i).NameReference)
                    Else
                        PutLittleEndian(iFile, Costumes(i).NamePosition, Costumes(i).NameReference)
                    End If
                Next
                FileClose(iFile)
                Log("SH.ARC successfully patched with new costume data!")
            Catch exc As Exception
                Log("ERROR: File error while patching costume (" & exc.ToString & ")")
            End Try
        Else
            Log("ERROR: Unable to apply costume patch!")
        End If
    End Sub

    Private Sub btnReadme_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadme.Click
        Dim tmpString As String
        Try
            ' Copies readme.txt into the log line by line; ReadLine returns Nothing at end of
            ' file, which ends the loop.
            Dim oStream As New System.IO.StreamReader("readme.txt")
            Do
                tmpString = oStream.ReadLine
                Log(tmpString)
            Loop Until tmpString Is Nothing
            oStream.Close()
        Catch exc As Exception
            Log("ERROR: Unable to load readme.txt (" & exc.ToString & ")")
        End Try

    End Sub

#End Region

#Region "Types"

    Private Structure CostumeData
        ' Stores costume data
        Dim Description As String    ' Costume name shown in the list
        ''' <summary>
        ''' 1-based position in SH.ARC of the four-byte little-endian slot, read by LoadCostume and
        ''' written by btnPatch_Click.
        ''' </summary>
        Dim NameReference As Int64   ' Start of costume Name Reference
        ''' <summary>
        ''' The value that slot holds unpatched; it is swapped into entry 0's slot when this costume
        ''' is chosen.
        ''' </summary>
        Dim NamePosition As UInt32   ' Start of costume Name
    End Structure

    Private Structure Fingerprint
        ' Bytes that identify a known file version
        ' Both arrays must be the same length
        Dim Value() As Byte     ' Expected byte values
        ''' <summary>
        ''' 1-based record positions as taken by FileGet; every index must have a matching entry in
        ''' Value.
        ''' </summary>
        Dim Position() As Long   ' Location of each value in the file
    End Structure

    Private Structure ZoneData
        ' Stores zone data
        Dim Description As String    ' Zone name shown in the list
        ''' <summary>
        ''' Written at 1938981 by btnPatch_Click and compared by LoadZone with the string read
        ''' there.
        ''' </summary>
        Dim ZoneID As String         ' Actual reference to zone
        ''' <summary>
        ''' Written at 1971137 by btnPatch_Click; it may be empty.
        ''' </summary>
        Dim Filter As String         ' Cheat filter to apply
    End Structure

#End Region

End Class
