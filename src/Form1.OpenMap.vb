' Loads a map file chosen by the user into the form's shared state and then fills the tag tree and
' type pickers. Header fields go into map, the tag index and name table into my, the per-chunk
' structure and raw blocks into bsp, and item names into item. Everything is read in one pass over
' the main file. Fixed header fields give offsets and two magic values, which turn stored pointers
' into file positions that lead to the tag index, the chunk table and nested block lists. The main
' file is closed before raw blocks are read, each from the main file or a sibling file chosen by
' two flag bits in the block's stored offset. CheckedCount vets counts read from the file before
' they size arrays, and ReadBlock clamps each raw read to the bytes left.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the whole load on one click. With no map open the user picks a file, and Cancel leaves
    ''' everything untouched. With map.Open set the dialog is skipped and the previous
    ''' OpenFileDialog1.FileName is read again.
    ''' </summary>
    Private Sub Open_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Open.Click

        If map.Open = False Then
            If OpenFileDialog1.ShowDialog = DialogResult.OK Then

            Else
                Exit Sub
            End If
        Else

        End If

        Dim bw As BinaryReader 'Binary Reader
        Dim fs As FileStream

        Dim i, j, k, h, n, PC
        Dim p, p2, p4, pL
        Dim Cmd, Cmd2, Cmd4, CmdL

        ' Each per-tag array is reset to indices 0..10000, discarding the previous map's entries;
        ' the name table and tag index loops grow them further when a map needs more.
        ReDim my.Name(10000)
        ReDim my.NameMaxLength(10000)
        ReDim my.Ident(10000)
        ReDim my.Size(10000)
        ReDim my.Offset(10000)
        ReDim my.TagType(10000)
        ReDim my.NameOffset(10000)

        ' The main file stays open through the header, tag index and chunk table reads and is
        ' closed before raw blocks are loaded.
        fs = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
        bw = New BinaryReader(fs)

        ' -1 clears any selection left over from the previous map.
        map.SelectedTag = -1

        'Version
        bw.BaseStream.Seek(&H4, SeekOrigin.Begin)
        ' From offset 4 the header is read as consecutive 32-bit fields: version, file size, one
        ' skipped value at 12, index offset at 16, then meta start, meta size and combined size.
        map.Version = bw.ReadInt32

        map.FileSize = bw.ReadInt32

        bw.ReadInt32()

        'Tag Info Offset
        map.IndexOffset = bw.ReadInt32

        map.MetaStart = bw.ReadInt32
        map.MetaSize = bw.ReadInt32
        map.CombinedSize = bw.ReadInt32

        'SRNameIndex and Item Counts
        bw.BaseStream.Seek(&H160, SeekOrigin.Begin) '352
        map.SRNameIndex = bw.ReadInt32
        ' Each item entry is a 4-byte offset read later, so the count is checked against 4 bytes
        ' per entry.
        map.ItemCount = CheckedCount(bw.ReadInt32(), 4, bw.BaseStream)
        map.SizeofItemStrings = bw.ReadInt32()
        map.ItemsOffset = bw.ReadInt32()
        map.ItemsStringsOffset = bw.ReadInt32()

        'Map Name
        bw.BaseStream.Seek(&H198, SeekOrigin.Begin)
        ' The 36 characters are kept as read, padding included, and shown in the window title.
        map.MapName = New String(bw.ReadChars(36))

        Me.Text = "h2x - " + map.MapName

        'Scenario Name
        bw.BaseStream.Seek(444, SeekOrigin.Begin)
        ' Trim removes spaces only, so any zero padding remains; the prefix tests below still work
        ' because they compare only the leading characters.
        map.ScenarioName = Trim(New String(bw.ReadChars(64)))

        ' Reset first so a value from the previous map cannot carry over when no prefix matches.
        map.ExternalMap = 0

        Dim mainmenuscenario As String = "scenarios\ui\mainmenu\mainmenu"
        Dim sharedscenario As String = "scenarios\shared\shared"
        Dim spsharedscenario As String = "scenarios\shared\single_player_shared"

        ' Mid with the prefix length compares only the start of the scenario name; the three
        ' prefixes cannot all match, so ExternalMap ends as 1, 2 or 3 for a match and 0 otherwise.
        If Mid(map.ScenarioName, 1, Len(mainmenuscenario)) = mainmenuscenario Then
            map.ExternalMap = 1
        End If
        If Mid(map.ScenarioName, 1, Len(sharedscenario)) = sharedscenario Then
            map.ExternalMap = 2
        End If

        If Mid(map.ScenarioName, 1, Len(spsharedscenario)) = spsharedscenario Then
            map.ExternalMap = 3
        End If

        'File Offsets and Sizes
        bw.BaseStream.Seek(&H2C0, SeekOrigin.Begin) '704
        ' FileTableOffset and FileTableSize bound the name table read further down.
        map.FileCount = bw.ReadInt32

        map.FileTableOffset = bw.ReadInt32

        map.FileTableSize = bw.ReadInt32

        map.FilesIndex = bw.ReadInt32

        map.Signature = bw.ReadInt32

        ' Hex drops leading zeros, so shorter strings are left-padded to eight digits: &H00ABCDEF
        ' gives "ABCDEF", shown as "00ABCDEF".
        If Len(Hex(map.Signature)) <> 8 Then
            signature.Text = Hex(map.Signature)

            Do While Len(signature.Text) < 8
                signature.Text = "0" + signature.Text   'Puts back a leading zero
            Loop
        Else
            signature.Text = Hex(map.Signature)
        End If

        'Primary Magic, Tag Index Address
        bw.BaseStream.Seek(map.IndexOffset, SeekOrigin.Begin)
        ' The first stored value at the index, minus its own file position IndexOffset + 32, gives
        ' the magic for index pointers: with IndexOffset 1000 and a stored 5032, PrimaryMagic is
        ' 4000.
        map.PrimaryMagic = bw.ReadInt32 - (map.IndexOffset + 32)
        primarymagic.Text = Mid(Hex(map.PrimaryMagic), 9, 8)

        'Tag Type count
        map.TagTypeCount = bw.ReadInt32

        'Get Tags Start
        map.TagsStart = bw.ReadInt32()
        ' Subtracting the magic turns the stored pointer into a file position: continuing the
        ' example, a TagsStart of 5100 gives TagsOffset 1100.
        map.TagsOffset = map.TagsStart - map.PrimaryMagic
        bw.BaseStream.Seek(map.TagsOffset + 8, SeekOrigin.Begin)

        ' The first tag entry's data pointer, 8 bytes in, is taken to land at IndexOffset +
        ' MetaStart; the difference is the magic subtracted from every tag offset below.
        map.SecondaryMagic = bw.ReadInt32 - (map.IndexOffset + map.MetaStart)
        secondarymagic.Text = Mid(Hex(map.SecondaryMagic), 9, 8)

        'Tag Count
        bw.BaseStream.Seek(map.IndexOffset + 24, SeekOrigin.Begin)
        ' Tag entries are 16 bytes each: type, ident, data pointer and size.
        map.MetaCount = CheckedCount(bw.ReadInt32, 16, bw.BaseStream)

        'Get Tag Names
        Dim namepos As Object = 0
        Dim namenum As Object = 0
        bw.BaseStream.Seek(map.FileTableOffset, SeekOrigin.Begin)

        Do While namepos < map.FileTableSize  'read each file name into an array once we hit 0x0, we increase the array by 1 and include needed sub-info instead.
            Dim namestr As Object
            Dim namebyte As Object
            namestr = ""
            ' Arrays grow to twice the current index plus one, so a map with more than 10001 names
            ' keeps all of them: at namenum 10001 both become 0..20003.
            If namenum > UBound(my.Name) OrElse namenum > UBound(my.NameOffset) Then
                ReDim Preserve my.Name(CInt(namenum) * 2 + 1)
                ReDim Preserve my.NameOffset(CInt(namenum) * 2 + 1)
            End If
            ' Names are zero-terminated and packed; NameOffset keeps each name's start position in
            ' the file.
            my.NameOffset(namenum) = map.FileTableOffset + namepos
            Do
                namebyte = bw.ReadByte
                namepos = namepos + 1

                If namebyte = 0 Then '00. The end of a filename
                    my.Name(namenum) = namestr
                    namenum = namenum + 1 'Next name in the array.
                    ' Runs of extra zero bytes between names are skipped until a non-zero byte,
                    ' which is stepped back to and re-read as the next name's first character.
                    Do
                        namebyte = bw.ReadByte
                        namepos = namepos + 1

                        If namebyte <> 0 Then
                            namepos = namepos - 1 '<- fix, otherwise it reads one char of the next filename
                            bw.BaseStream.Seek(map.FileTableOffset + namepos, SeekOrigin.Begin)
                            Exit Do
                        End If

                    Loop

                    Exit Do

                End If

                ' Each non-zero byte is appended as one character.
                namestr = (namestr + Chr(namebyte))

            Loop

        Loop

        ReDim map.TagTypes(10000)

        'Load Tags Start
        bw.BaseStream.Seek(map.TagsOffset, SeekOrigin.Begin)

        ' Tag arrays grow past their default only when the index holds more tags; Name is extended
        ' too so every tag index has a name slot even when the name table is shorter.
        If map.MetaCount - 1 > UBound(my.TagType) Then
            ReDim Preserve my.TagType(map.MetaCount - 1)
            ReDim Preserve my.Ident(map.MetaCount - 1)
            ReDim Preserve my.Offset(map.MetaCount - 1)
            ReDim Preserve my.Size(map.MetaCount - 1)
        End If
        If map.MetaCount - 1 > UBound(my.Name) Then
            ReDim Preserve my.Name(map.MetaCount - 1)
        End If

        For i = 0 To (map.MetaCount - 1)

            ' Type codes are stored with their four characters reversed, so StrReverse restores
            ' the order that is compared against values like "sbsp".
            my.TagType(i) = StrReverse(New String(bw.ReadChars(4)))  'Read Tag Type
            my.Ident(i) = bw.ReadInt32 'Read Ident
            ' Subtracting SecondaryMagic turns the stored pointer into a file position.
            my.Offset(i) = bw.ReadInt32 - (map.SecondaryMagic)  'Read Data Offset
            my.Size(i) = bw.ReadInt32

        Next

        'Check to see if we can load the sbsp magics
        bw.BaseStream.Seek(my.Offset(3) + 528, SeekOrigin.Begin)
        ' The fourth tag's data holds, at +528, a count and pointer for 68-byte chunk entries.
        ' Each entry gives the chunk's file offset, its size, a third value whose difference from
        ' the offset is that chunk's own magic, and at +20 an ID that FindByID turns into the
        ' value later matched against tag indices.
        Dim bsp_chunk As Object
        bsp_chunk = CheckedCount(bw.ReadInt32, 68, bw.BaseStream)
        Dim bsp_chunki As Object
        bsp_chunki = bw.ReadInt32 - (map.SecondaryMagic)

        ' Every per-chunk array is sized from the same count, so index i refers to one chunk
        ' across all of them; a zero count yields empty arrays and skips the loops.
        ReDim bsp.Magic(bsp_chunk - 1)
        ReDim bsp.Name(bsp_chunk - 1)
        ReDim bsp.Size(bsp_chunk - 1)
        ReDim bsp.Offset(bsp_chunk - 1)
        ReDim bsp.Tag(bsp_chunk - 1)
        ReDim bsp.BSPModel1Offset(bsp_chunk - 1)
        ReDim bsp.BSPModel1Size(bsp_chunk - 1)
        ReDim bsp.BSPModel1Raw(bsp_chunk - 1)
        ReDim bsp.BSPModel1Map(bsp_chunk - 1)
        ReDim bsp.BSPModel2Offset(bsp_chunk - 1)
        ReDim bsp.BSPModel2Size(bsp_chunk - 1)
        ReDim bsp.BSPModel2Raw(bsp_chunk - 1)
        ReDim bsp.BSPModel2Map(bsp_chunk - 1)
        ReDim bsp.LightMapModelOffset(bsp_chunk - 1)
        ReDim bsp.LightMapModelSize(bsp_chunk - 1)
        ReDim bsp.LightMapModelRaw(bsp_chunk - 1)
        ReDim bsp.LightMapModelMap(bsp_chunk - 1)
        ReDim bsp.BSPModel4Offset(bsp_chunk - 1)
        ReDim bsp.BSPModel4Size(bsp_chunk - 1)
        ReDim bsp.BSPModel4Raw(bsp_chunk - 1)
        ReDim bsp.BSPModel4Map(bsp_chunk - 1)

        For i = 0 To (bsp_chunk - 1)
            bw.BaseStream.Seek(bsp_chunki + i * 68, SeekOrigin.Begin)
            bsp.Offset(i) = bw.ReadInt32
            bsp.Size(i) = bw.ReadInt32
            bsp.Magic(i) = bw.ReadInt32 - bsp.Offset(i)
            bw.BaseStream.Seek(bsp_chunki + (i * 68) + 20, SeekOrigin.Begin)
            bsp.Tag(i) = FindByID(bw.ReadInt32)

            ' Pointers inside a chunk are converted with that chunk's Magic, not SecondaryMagic.
            ' At +172 lie a count and pointer for 176-byte entries, each with offset and size 40
            ' bytes in.
            bw.BaseStream.Seek(bsp.Offset(i) + 172, SeekOrigin.Begin)
            j = CheckedCount(bw.ReadInt32, 176, bw.BaseStream)
            k = bw.ReadInt32 - bsp.Magic(i)
            bsp.BSPModel1Offset(i) = New Integer(j - 1) {}
            bsp.BSPModel1Size(i) = New Integer(j - 1) {}
            bsp.BSPModel1Raw(i) = New Byte(j - 1)() {}
            bsp.BSPModel1Map(i) = New Integer(j - 1) {}

            For PC = 0 To (j - 1)
                bw.BaseStream.Seek(k + (PC * 176) + 40, SeekOrigin.Begin)
                bsp.BSPModel1Offset(i)(PC) = bw.ReadInt32
                bsp.BSPModel1Size(i)(PC) = bw.ReadInt32

                ' The top two bits of the stored offset pick the file holding the block, and the
                ' mask below clears them. An 8-digit hex string means the top nibble is non-zero,
                ' so its first digit is used; otherwise Mid past the end gives an empty string. If
                ' none of the four patterns match, the map stays 0 from the array allocation.
                p = Hex(bsp.BSPModel1Offset(i)(PC))
                If Len(p) <> 8 Then
                    p = Mid(p, 9, 1)
                Else
                    p = Mid(p, 1, 1)
                End If
                Cmd2 = Mid(HEX_2_BIN(p), 1, 2)

                If Cmd2 = "00" Then bsp.BSPModel1Map(i)(PC) = 0
                If Cmd2 = "01" Then bsp.BSPModel1Map(i)(PC) = 1
                If Cmd2 = "10" Then bsp.BSPModel1Map(i)(PC) = 2
                If Cmd2 = "11" Then bsp.BSPModel1Map(i)(PC) = 3

                ' Example: &HC0001000 And &H3FFFFFFF gives &H00001000.
                bsp.BSPModel1Offset(i)(PC) = (bsp.BSPModel1Offset(i)(PC) And &H3FFFFFFF)

            Next PC

            ' Second list: count and pointer at +328, 200-byte entries with offset and size at
            ' +40, decoded the same way.
            bw.BaseStream.Seek(bsp.Offset(i) + 328, SeekOrigin.Begin)
            j = CheckedCount(bw.ReadInt32, 200, bw.BaseStream)
            k = bw.ReadInt32 - bsp.Magic(i)
            bsp.BSPModel2Offset(i) = New Integer(j - 1) {}
            bsp.BSPModel2Size(i) = New Integer(j - 1) {}
            bsp.BSPModel2Raw(i) = New Byte(j - 1)() {}
            bsp.BSPModel2Map(i) = New Integer(j - 1) {}

            For PC = 0 To (j - 1)
                bw.BaseStream.Seek(k + (PC * 200) + 40, SeekOrigin.Begin)
                bsp.BSPModel2Offset(i)(PC) = bw.ReadInt32
                bsp.BSPModel2Size(i)(PC) = bw.ReadInt32

                p2 = Hex(bsp.BSPModel2Offset(i)(PC))
                If Len(p2) <> 8 Then
                    p2 = Mid(p2, 9, 1)
                Else
                    p2 = Mid(p2, 1, 1)
                End If
                Cmd4 = Mid(HEX_2_BIN(p2), 1, 2)

                If Cmd4 = "00" Then bsp.BSPModel2Map(i)(PC) = 0
                If Cmd4 = "01" Then bsp.BSPModel2Map(i)(PC) = 1
                If Cmd4 = "10" Then bsp.BSPModel2Map(i)(PC) = 2
                If Cmd4 = "11" Then bsp.BSPModel2Map(i)(PC) = 3

                bsp.BSPModel2Offset(i)(PC) = (bsp.BSPModel2Offset(i)(PC) And &H3FFFFFFF)

            Next PC

            bw.BaseStream.Seek(bsp.Offset(i) + 580, SeekOrigin.Begin)
            j = bw.ReadInt32 'Count for these
            k = bw.ReadInt32 - bsp.Magic(i)

            ' The block at +580 is followed to its first element, whose own count at +16 lists
            ' 44-byte entries with offset and size at the start. An empty block lists none.
            If j <> 0 Then
                bw.BaseStream.Seek(k + 16, SeekOrigin.Begin)
                j = CheckedCount(bw.ReadInt32, 44, bw.BaseStream)
                k = bw.ReadInt32 - bsp.Magic(i)
            End If

            ' When j is 0 these arrays are empty and the loop does not run.
            bsp.BSPModel4Offset(i) = New Integer(j - 1) {}
            bsp.BSPModel4Size(i) = New Integer(j - 1) {}
            bsp.BSPModel4Raw(i) = New Byte(j - 1)() {}
            bsp.BSPModel4Map(i) = New Integer(j - 1) {}

            For PC = 0 To (j - 1)
                ' These entries carry offset and size at their very start, unlike the +40 lists
                ' above.
                bw.BaseStream.Seek(k + (PC * 44), SeekOrigin.Begin)
                bsp.BSPModel4Offset(i)(PC) = bw.ReadInt32
                bsp.BSPModel4Size(i)(PC) = bw.ReadInt32

                p4 = Hex(bsp.BSPModel4Offset(i)(PC))
                If Len(p4) <> 8 Then
                    p4 = Mid(p4, 9, 1)
                Else
                    p4 = Mid(p4, 1, 1)
                End If
                Cmd = Mid(HEX_2_BIN(p4), 1, 2)

                If Cmd = "00" Then bsp.BSPModel4Map(i)(PC) = 0
                If Cmd = "01" Then bsp.BSPModel4Map(i)(PC) = 1
                If Cmd = "10" Then bsp.BSPModel4Map(i)(PC) = 2
                If Cmd = "11" Then bsp.BSPModel4Map(i)(PC) = 3

                bsp.BSPModel4Offset(i)(PC) = bsp.BSPModel4Offset(i)(PC) And &H3FFFFFFF

            Next PC

            bw.BaseStream.Seek(bsp.Offset(i) + 8, SeekOrigin.Begin)
            k = bw.ReadInt32 'Offset

            ' A zero pointer at +8 means this chunk has no lightmap blocks. Otherwise the chain
            ' runs to +128 of the pointed-to block, then to +64 of the next one, which gives a
            ' count and pointer of 56-byte entries with offset and size 12 bytes in.
            If k <> &H0 Then
                k = k - bsp.Magic(i)
                bw.BaseStream.Seek(k + 128, SeekOrigin.Begin)
                j = bw.ReadInt32 'Count for these
                k = bw.ReadInt32 - bsp.Magic(i)
                bw.BaseStream.Seek(k + 64, SeekOrigin.Begin)
                j = CheckedCount(bw.ReadInt32, 56, bw.BaseStream)
                k = bw.ReadInt32 - bsp.Magic(i)
            Else
                j = &H0
            End If

            bsp.LightMapModelOffset(i) = New Integer(j - 1) {}
            bsp.LightMapModelSize(i) = New Integer(j - 1) {}
            bsp.LightMapModelRaw(i) = New Byte(j - 1)() {}
            bsp.LightMapModelMap(i) = New Integer(j - 1) {}

            For PC = 0 To (j - 1)
                bw.BaseStream.Seek(k + (PC * 56) + 12, SeekOrigin.Begin)
                bsp.LightMapModelOffset(i)(PC) = bw.ReadInt32
                bsp.LightMapModelSize(i)(PC) = bw.ReadInt32

                pL = Hex(bsp.LightMapModelOffset(i)(PC))
                If Len(pL) <> 8 Then
                    pL = Mid(pL, 9, 1)
                Else
                    pL = Mid(pL, 1, 1)
                End If
                CmdL = Mid(HEX_2_BIN(pL), 1, 2)

                If CmdL = "00" Then bsp.LightMapModelMap(i)(PC) = 0
                If CmdL = "01" Then bsp.LightMapModelMap(i)(PC) = 1
                If CmdL = "10" Then bsp.LightMapModelMap(i)(PC) = 2
                If CmdL = "11" Then bsp.LightMapModelMap(i)(PC) = 3

                bsp.LightMapModelOffset(i)(PC) = bsp.LightMapModelOffset(i)(PC) And &H3FFFFFFF

            Next PC
        Next

        ' A FileStream opened with only FileMode.Open requests read-write access and shares read
        ' only, so this file must be closed before the loops below open it again.
        bw.Close()
        fs.Close()

        'Load BSP Raw Data
        For i = 0 To UBound(bsp.Offset, 1)

            ' Map 0 reads the opened file; 1, 2 and 3 read mainmenu.map, shared.map or
            ' single_player_shared.map from the same folder, with the path cut after its last
            ' separator. Each block opens and closes its own file.
            For h = 0 To UBound(bsp.BSPModel1Map(i), 1)
                Dim bspmodel1_strfilename As String
                bspmodel1_strfilename = ""
                If (bsp.BSPModel1Map(i)(h) = 0) Then
                    bspmodel1_strfilename = OpenFileDialog1.FileName
                ElseIf (bsp.BSPModel1Map(i)(h) = 1) Then
                    bspmodel1_strfilename = Mid$(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) + "mainmenu.map"
                ElseIf (bsp.BSPModel1Map(i)(h) = 2) Then
                    bspmodel1_strfilename = Mid$(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) + "shared.map"
                ElseIf (bsp.BSPModel1Map(i)(h) = 3) Then
                    bspmodel1_strfilename = Mid$(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) + "single_player_shared.map"
                End If

                fs = New FileStream(bspmodel1_strfilename, FileMode.Open)
                bw = New BinaryReader(fs)

                bw.BaseStream.Seek(bsp.BSPModel1Offset(i)(h), SeekOrigin.Begin)
                ' Because ReadBlock clamps the size, a block that runs past the end of its file
                ' comes back short instead of throwing.
                bsp.BSPModel1Raw(i)(h) = ReadBlock(bw, bsp.BSPModel1Size(i)(h))
                bw.Close()
                fs.Close()
            Next

            ' Same file choice and clamped read as the first list.
            For h = 0 To UBound(bsp.BSPModel2Map(i), 1)

                Dim bspmodel2_strfilename As String
                bspmodel2_strfilename = ""
                If (bsp.BSPModel2Map(i)(h) = 0) Then
                    bspmodel2_strfilename = OpenFileDialog1.FileName
                ElseIf (bsp.BSPModel2Map(i)(h) = 1) Then
                    bspmodel2_strfilename = Mid$(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) + "mainmenu.map"
                ElseIf (bsp.BSPModel2Map(i)(h) = 2) Then
                    bspmodel2_strfilename = Mid$(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) + "shared.map"
                ElseIf (bsp.BSPModel2Map(i)(h) = 3) Then
                    bspmodel2_strfilename = Mid$(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) + "single_player_shared.map"
                End If

                fs = New FileStream(bspmodel2_strfilename, FileMode.Open)
                bw = New BinaryReader(fs)

                bw.BaseStream.Seek(bsp.BSPModel2Offset(i)(h), SeekOrigin.Begin)
                bsp.BSPModel2Raw(i)(h) = ReadBlock(bw, bsp.BSPModel2Size(i)(h))

                bw.Close()
                fs.Close()
            Next

            ' Same file choice and clamped read, for the +580 list.
            For h = 0 To UBound(bsp.BSPModel4Map(i), 1)

                Dim bspmodel4_strfilename As String
                bspmodel4_strfilename = ""

                If (bsp.BSPModel4Map(i)(h) = 0) Then
                    bspmodel4_strfilename = OpenFileDialog1.FileName
                ElseIf (bsp.BSPModel4Map(i)(h) = 1) Then
                    bspmodel4_strfilename = Mid$(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) + "mainmenu.map"
                ElseIf (bsp.BSPModel4Map(i)(h) = 2) Then
                    bspmodel4_strfilename = Mid$(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) + "shared.map"
                ElseIf (bsp.BSPModel4Map(i)(h) = 3) Then
                    bspmodel4_strfilename = Mid$(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) + "single_player_shared.map"
                End If

                fs = New FileStream(bspmodel4_strfilename, FileMode.Open)
                bw = New BinaryReader(fs)

                bw.BaseStream.Seek(bsp.BSPModel4Offset(i)(h), SeekOrigin.Begin)
                bsp.BSPModel4Raw(i)(h) = ReadBlock(bw, bsp.BSPModel4Size(i)(h))

                bw.Close()
                fs.Close()
            Next

            ' Same file choice and clamped read, for the lightmap list.
            For h = 0 To UBound(bsp.LightMapModelMap(i), 1)

                Dim lightmap_strfilename As String
                lightmap_strfilename = ""
                If bsp.LightMapModelMap(i)(h) = 0 Then
                    lightmap_strfilename = OpenFileDialog1.FileName
                ElseIf bsp.LightMapModelMap(i)(h) = 1 Then
                    lightmap_strfilename = Mid$(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) + "mainmenu.map"
                ElseIf bsp.LightMapModelMap(i)(h) = 2 Then
                    lightmap_strfilename = Mid$(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) + "shared.map"
                ElseIf bsp.LightMapModelMap(i)(h) = 3 Then
                    lightmap_strfilename = Mid$(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) + "single_player_shared.map"
                End If

                fs = New FileStream(lightmap_strfilename, FileMode.Open)
                bw = New BinaryReader(fs)

                bw.BaseStream.Seek(bsp.LightMapModelOffset(i)(h), SeekOrigin.Begin)
                bsp.LightMapModelRaw(i)(h) = ReadBlock(bw, bsp.LightMapModelSize(i)(h))

                bw.Close()
                fs.Close()
            Next h
        Next i

        'Load BSP Tag Regs
        For i = 0 To map.MetaCount - 1

            ' For each sbsp tag, the chunk whose resolved tag equals i replaces the offset and
            ' size from the index, so the tag points at the chunk's file position and length; if
            ' several chunks match, the last one wins.
            If my.TagType(i) = "sbsp" Then
                For n = 0 To bsp_chunk - 1
                    If bsp.Tag(n) = i Then
                        my.Offset(i) = bsp.Offset(n)
                        my.Size(i) = bsp.Size(n)
                    End If
                Next n
            End If

        Next i

        '''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Initialize TreeView and Tag Picker

        fs = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
        bw = New BinaryReader(fs)

        Dim itemfoundatpos

        ' Sorting is off while filling because the index IndexOf returns in tagtypes is used as
        ' the TreeView node index, which only holds while both grow in the same order. Sorting is
        ' switched on after every tag is added.
        TreeView1.Nodes.Clear()
        tagtypes.Items.Clear()
        tagtypes2.Items.Clear()
        TreeView1.Sorted = False
        tagtypes.Sorted = False
        tagtypes2.Sorted = False

        For i = 0 To map.MetaCount - 1

            itemfoundatpos = tagtypes.Items.IndexOf(my.TagType(i))

            If itemfoundatpos = -1 Then

                tagtypes.Items.Add(my.TagType(i))
                tagtypes2.Items.Add(my.TagType(i))
                TreeView1.Nodes.Add((my.TagType(i) & " - " & DefineTagType(my.TagType(i))))

                itemfoundatpos = tagtypes.Items.IndexOf(my.TagType(i))
            Else

            End If

            ' Name i is paired with tag i purely by position.
            TreeView1.Nodes.Item(itemfoundatpos).Nodes.Add(my.Name(i))

        Next
        tagtypes.Sorted = True
        tagtypes2.Sorted = True
        TreeView1.Sorted = True


        '''''''''''''''''''''''''''''''''''''''''''''
        'Load the item names from the strings table.

        Dim itemnum
        Dim idx
        Dim itemstr
        Dim bt

        ' With ItemCount 0 both arrays become empty and neither loop runs.
        ReDim item.itemname(map.ItemCount - 1)
        ReDim item.itemnameoffset(map.ItemCount - 1)

        For itemnum = 0 To map.ItemCount - 1
            bw.BaseStream.Seek(map.ItemsOffset + (itemnum * 4), SeekOrigin.Begin)

            ' These offsets are stored, but the names below are read in sequence rather than
            ' through them.
            item.itemnameoffset(itemnum) = bw.ReadInt32

        Next itemnum

        bw.BaseStream.Seek(map.ItemsStringsOffset + 0, SeekOrigin.Begin)
        idx = 0
        itemstr = ""
        ' Item names are zero-terminated and packed: each zero byte ends one name, two zeros in a
        ' row give an empty name, and reading stops after ItemCount names.
        Do While idx < map.ItemCount
            bt = bw.ReadByte
            If bt = 0 Then
                item.itemname(idx) = itemstr
                itemstr = ""
                idx += 1
            Else
                itemstr += Chr(bt)
            End If
        Loop

        bw.Close()
        fs.Close()


    End Sub

    ''' <summary>
    ''' Rejects negative counts and counts whose entries would need more bytes than the whole file
    ''' holds. The product is taken as Long so large counts cannot overflow. Example: 100000 entries
    ''' of 68 bytes need 6,800,000 bytes, so a smaller file throws InvalidDataException, which ends
    ''' Open_Click at that point.
    ''' </summary>
    Private Shared Function CheckedCount(ByVal count As Integer, ByVal entrySize As Integer, ByVal stream As Stream) As Integer
        If count < 0 OrElse CLng(count) * entrySize > stream.Length Then
            Throw New InvalidDataException("Invalid entry count in map file.")
        End If
        Return count
    End Function

    ''' <summary>
    ''' Reads at most the bytes left after the current position and never a negative length: with a
    ''' 1000-byte stream at position 900, size 500 returns 100 bytes, and a negative size returns an
    ''' empty array.
    ''' </summary>
    Private Shared Function ReadBlock(ByVal reader As BinaryReader, ByVal size As Integer) As Byte()
        Dim remaining As Long = reader.BaseStream.Length - reader.BaseStream.Position
        Return reader.ReadBytes(CInt(Math.Max(0L, Math.Min(CLng(size), remaining))))
    End Function
End Class
