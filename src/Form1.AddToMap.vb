' Adds every .meta file found under a chosen folder to the file named by OpenFileDialog1,
' rewriting that file in place one section at a time. A folder walk gathers the metas. savemeta is
' called for the "ugh!" tag, and its exported .meta is appended last so that it is written after
' the new metas. Each .meta and its .data text are then read into parallel arrays indexed by c,
' and the file grows in a fixed order: mode raw, jmad raw, item names, item index, item strings,
' file names, file index, bitm raw, the metas with their index entries, and finally pointer
' patches and header sizes. The raw and table steps each save the bytes past an aligned boundary,
' write the new data and padding, and write the saved bytes back; tagsize counts the bytes added
' and padsize the old padding they used up. Later positions are the old value plus metastringsize
' + (metac - 1) * 4 + tagsize - padsize, so the steps have to run in this order.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Opens its own FileStream on the target file for each step and closes it before the next one,
    ''' so each step reads what the previous step wrote. Every new position is derived from the map,
    ''' my and bsp values as they stood before this call.
    ''' </summary>
    Private Sub AddToMap_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddToMap.Click
        ' Cancelling returns before the target file is opened.
        If FolderBrowserDialog1.ShowDialog = DialogResult.Cancel Then
            Exit Sub
        End If

        Dim a, b As Int32
        Dim c As Object
        Dim bytf() As Byte
        Dim bin4, bin3, bin2, bin1 As IO.BinaryReader
        Dim bout4, bout3, bout2, bout1 As IO.BinaryWriter
        Dim fs4, fs3, fs2, fs As IO.FileStream
        Dim rawbase, bitmoff As Integer
        Dim ab, ab1 As Integer
        Dim modepos, jmadpos As Integer
        Dim metastringsize As Integer
        Dim a2 As Integer
        Dim pad3(), filepad(), pad4(), record(), tail(), bytarr() As Byte
        ' All of these arrays are indexed by the meta number c, in the order the folder walk found
        ' the files, so entry c of each one describes the same meta. Their bound allows 100001
        ' metas.
        Dim filenames(100000) As String
        Dim size(100000) As Integer
        Dim idents(100000) As String
        Dim tag(100000) As Integer
        Dim data(100000)() As Byte
        Dim StringOffsets(100000) As Integer
        Dim metadata(100000)() As String
        Dim h(100000) As Integer
        Dim offs(100000) As Integer
        Dim metas(100000) As String
        Dim metac, dirpath, fcount, counter As Object
        Dim files(), empty() As Object
        Dim filelist, dirlist As String()
        Dim filecount, NewOffset, rawoff As Object
        Dim uo, rest, itemcountorg, itemcount, beep, jmadoff As Object
        Dim padsize, tagsize As Object
        Dim blockend, blocks, blockalign, blockpad, taillen, newitems As Object
        Dim padstart, padblocks, padend, pad As Object
        Dim sharder, filelen, c1, tablepad, filesp As Object
        Dim pc, filespad, indexend, indexpad As Object
        Dim tagstart, a8, a9, se, metasstart As Object
        Dim growlen, growblocks, endpad, hdrstart, tcnt, bspoffs As Object

        metac = 0
        dirpath = FolderBrowserDialog1.SelectedPath
        ' files(d) is the index of the next subfolder to enter at depth d. empty(d) becomes 1 once
        ' the metas of the folder at depth d have been collected, so returning to that folder on
        ' the way back up doesn't add its files twice. The arrays have 1001 slots.
        ReDim files(1000)
        ReDim empty(1000)
        fcount = 0
        files(fcount) = 0
        empty(fcount) = 0
        rebuildinfo.Text = "Finding Metas"
        Application.DoEvents()
        ' Walks the tree depth first without recursion: dirpath is the current folder and fcount
        ' its depth. Example: a root with subfolders A and B, neither of which has subfolders. The
        ' root is read, A is entered at depth 1, files(1)=0 equals A's zero subfolders so the walk
        ' climbs and sets files(0)=1, B is entered and left the same way, and the loop exits when
        ' files(0)=2 at depth 0.
        Do
            filelist = Directory.GetFiles(dirpath, "*.meta")
            dirlist = Directory.GetDirectories(dirpath)
            If empty(fcount) = 0 Then
                For counter = 0 To filelist.Length - 1
                    ' Names containing "[snd!].meta" or "[lsnd].meta" are skipped. Both IndexOf
                    ' calls run every time because And does not short-circuit.
                    If filelist(counter).IndexOf("[snd!].meta") = -1 And filelist(counter).IndexOf("[lsnd].meta") = -1 Then
                        metas(metac) = filelist(counter)
                        metac = metac + 1
                    End If
                Next
                empty(fcount) = 1
            End If
            ' Once every subfolder at this depth has been entered, the walk climbs. At depth 0
            ' that means the whole tree has been walked.
            If files(fcount) = dirlist.Length Then
                If fcount = 0 Then
                    Exit Do
                End If
                Dim rem1 As String
                Dim sp As Object
                rem1 = dirpath
                sp = rem1.LastIndexOf(Path.DirectorySeparatorChar)
                ' LastIndexOf gives a 0-based index and Mid is 1-based, so taking sp characters
                ' gives the path up to, but not including, the last separator: the parent folder.
                dirpath = Mid(rem1, 1, sp)
                fcount = fcount - 1
                ' Moves on to the parent's next subfolder.
                files(fcount) += 1
            Else
                If dirlist.Length <> 0 Then
                    ' The next subfolder is taken in GetDirectories order. The child depth starts
                    ' at its subfolder 0, with its metas not yet collected.
                    dirpath = dirlist(files(fcount))
                    fcount = fcount + 1
                    files(fcount) = 0
                    empty(fcount) = 0
                End If
            End If
        Loop

        ' With no metas found, the method stops before savemeta is called and before anything is
        ' written.
        If metac = 0 Then
            MsgBox("No Files In Directory")
            Exit Sub
        End If
        ' filecount is the position of "ugh!" in my.TagType. The working directory is set to the
        ' chosen folder before savemeta runs, and the lines after it take the first "*[ugh!].meta"
        ' that GetFiles returns from that folder.
        filecount = Array.IndexOf(my.TagType, "ugh!")
        Directory.SetCurrentDirectory(FolderBrowserDialog1.SelectedPath)
        map.Scanned = False
        Call savemeta(filecount, False, False, False)
        filelist = Directory.GetFiles(FolderBrowserDialog1.SelectedPath, "*[ugh!].meta")
        ' The "ugh!" meta becomes index metac - 1. The new metas start in the slot of the last
        ' existing meta and this one ends the run, so names, index entries and offsets count only
        ' metac - 1 additions. Its exported files are deleted at the end.
        metas(metac) = filelist(0)
        metac = metac + 1
        NewOffset = 0
        ' FileMode.Open with no access argument opens the file for both reading and writing, which
        ' every later stream on this file depends on.
        fs = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
        bin1 = New IO.BinaryReader(fs)
        bout1 = New IO.BinaryWriter(fs)
        ' The new meta count is the old count plus metac - 1, because the first new meta reuses
        ' the old last slot. The same value is written at IndexOffset + 24 and at header offset
        ' 704.
        a = map.MetaCount + metac - 1
        bout1.BaseStream.Seek(map.IndexOffset + 24, IO.SeekOrigin.Begin)
        bout1.Write(a)
        b = map.MetaCount + metac - 1
        bout1.BaseStream.Seek(704, IO.SeekOrigin.Begin)
        bout1.Write(b)
        ' MetaStart is written back unchanged at header offset 20.
        a = map.MetaStart
        bout1.BaseStream.Seek(20, IO.SeekOrigin.Begin)
        bout1.Write(a)
        map.MetaStart = a
        bin1.Close()
        fs.Close()

        padsize = 0
        tagsize = 0
        fs2 = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
        bout2 = New IO.BinaryWriter(fs2)
        bin2 = New IO.BinaryReader(fs2)
        ' Everything from the first model raw offset of bsp entry 0 to the end of the file is
        ' saved in record (uo bytes). The mode raw is written over that position, and the saved
        ' bytes go back after it.
        uo = fs2.Length - bsp.BSPModel1Offset(0)(0)
        ReDim record(uo - 1)
        bin2.BaseStream.Seek(bsp.BSPModel1Offset(0)(0), IO.SeekOrigin.Begin)
        record = bin2.ReadBytes(uo)
        bin2.Close()
        fs2.Close()
        itemcountorg = 0
        ' itemcount starts at the existing item count and grows whenever a script name not yet in
        ' item.itemname turns up.
        itemcount = map.ItemCount

        rebuildinfo.Text = "Read Data Files"

        For c = 0 To metac - 1
            ' The percentage is c divided by one hundredth of metac - 1. With metac = 51, c = 25
            ' gives 25 / 0.5 = 50. metac is at least 2 here (one meta found plus the "ugh!" one),
            ' so the divisor is not zero.
            ProgressBar1.Value = (c / ((metac - 1) / 100))
            Application.DoEvents()

            '####################
            ' Getting Data Raw #
            '####################
            Dim fsm As IO.FileStream
            Dim binm As IO.BinaryReader
            fsm = New IO.FileStream(metas(c), IO.FileMode.Open)
            binm = New IO.BinaryReader(fsm)
            ' offs(c) is the total size of the earlier metas, which is where meta c starts
            ' relative to the first new meta. Sizes 100 and 250 give offs of 0 and 100, and
            ' itemcountorg ends at 350. The reflexive pass uses offs to point into new metas.
            size(c) = fsm.Length
            offs(c) = itemcountorg
            itemcountorg = itemcountorg + size(c)

            ReDim data(c)(fsm.Length - 1)
            binm.BaseStream.Seek(0, IO.SeekOrigin.Begin)
            ' The whole .meta file is kept in memory. It is written out later as it is, and
            ' references are then patched in place.
            data(c) = binm.ReadBytes(fsm.Length)

            binm.Close()
            fsm.Close()
            ' The .data companion is text. Its first line holds the file name from the tenth
            ' character on, and its second line holds the four-character tag type from the ninth
            ' character. The remaining lines are reference lines, up to a blank line or the end of
            ' the file.
            fsm = New IO.FileStream(metas(c) & ".data", IO.FileMode.Open)
            Dim x As IO.StreamReader 'text files
            x = New IO.StreamReader(fsm)

            Dim q, y As Object
            q = x.ReadLine
            y = Mid(q, 10, Len(q))
            filenames(c) = y
            q = x.ReadLine
            idents(c) = Mid(q, 9, 4)

            ' ########################
            ' Correcting Scenario ID #
            ' ########################
            Dim ident As Integer
            ' Each new meta gets the last existing ident plus c in both 16-bit halves, so c = 2
            ' adds &H20002. For c = 0 this equals the ident of the slot being taken over.
            ident = my.Ident(map.MetaCount - 1) + (c * &H10001)

            tag(c) = ident
            h(c) = 0

            ' import is reset for each meta and gets one entry per Reflexive line; import.Count
            ' counts them.
            import.Location = New Object(10000) {}
            import.Translation = New Object(10000) {}
            import.PacketCount = New Object(10000) {}
            import.TranslationMinusOffset = New Object(10000) {}
            import.Count = 0
            Dim i As Object
            While 1
                i = x.ReadLine
                ' Reading stops at the end of the file (ReadLine returns Nothing) or at the first
                ' blank line.
                If i = Nothing Or i = "" Then Exit While
                If Mid(i, 1, 9) = "Reflexive" Then
                    Dim ii As String
                    Dim g, trans, pcount, rname As Object
                    ' A Reflexive line is "Reflexive" plus one separator character, then fields
                    ' split by "|". For "Reflexive:12|40|3|abcd-xyz|..." the code takes g = "12"
                    ' as the location, trans = "40", pcount = "3", and the fourth field up to its
                    ' dash. InStr is 1-based, hence the - 1 and + 1 around each "|".
                    ii = Mid(i, 11, Len(i) - 10)
                    g = Mid(ii, 1, InStr(ii, "|") - 1)
                    trans = Mid(ii, InStr(ii, "|") + 1, Len(ii) - InStr(ii, "|") + 1)
                    pcount = Mid(trans, InStr(trans, "|") + 1, Len(trans) - InStr(trans, "|") + 1)
                    trans = Mid(trans, 1, InStr(trans, "|") - 1)
                    rname = Mid(pcount, InStr(pcount, "|") + 1, Len(pcount) - InStr(pcount, "|") + 1)
                    pcount = Mid(pcount, 1, InStr(pcount, "|") - 1)
                    rname = Mid(rname, 1, InStr(rname, "|") - 1)
                    rname = Mid(rname, 1, InStr(rname, "-") - 1)

                    ' Only the location, translation and packet count are stored here. The mode
                    ' raw read below takes its chunk count from the third entry.
                    import.Location(import.Count) = g
                    import.TranslationMinusOffset(import.Count) = trans
                    import.PacketCount(import.Count) = pcount
                    import.Count += 1
                End If
                If Mid(i, 1, 15) = "ScriptReference" Then
                    Dim sref, sname, soffs As String
                    Dim soff As Integer
                    Dim sfound As Object
                    ' A ScriptReference line is "ScriptReference" plus one separator character,
                    ' then "name|offset". The split uses the last "|", so a name may itself
                    ' contain "|". For "ScriptReference:a|b|48", sname is "a|b" and soffs is "48".
                    sref = Mid(i, 17, Len(i) - 16)
                    sname = Mid(sref, 1, sref.LastIndexOf("|"))
                    soffs = Mid(sref, sref.LastIndexOf("|") + 2, Len(sref) - sref.LastIndexOf("|") + 1)
                    soff = Convert.ToInt64(soffs)
                    sfound = Array.IndexOf(item.itemname, sname)
                    ' An unknown name is appended to the item list. Its string offset is the
                    ' previous name's offset plus that name's length plus its null terminator, so
                    ' a previous name "abc" at 200 puts the new one at 204. This needs at least
                    ' one existing item name.
                    If sfound = -1 Then
                        ReDim Preserve item.itemname(itemcount)
                        ReDim Preserve item.itemnameoffset(itemcount)
                        item.itemname(itemcount) = sname
                        item.itemnameoffset(itemcount) = item.itemnameoffset(itemcount - 1) + Len(item.itemname(itemcount - 1)) + 1
                        itemcount += 1
                    End If
                End If

                ' Every line, including the two kinds parsed above, is kept in metadata(c) so the
                ' writing pass can parse them again once final offsets are known. h(c) is the line
                ' count.
                ReDim Preserve metadata(c)(h(c))
                metadata(c)(h(c)) = i
                h(c) += 1
            End While
            x.Close()
            fsm.Close()

            '###############
            ' Restore File #
            '###############
            If idents(c) = "mode" Then
                Dim mod1(500) As Object, mod2(500) As Integer, mod3(500) As Object
                Dim fsr As IO.FileStream
                Dim x2 As IO.StreamReader 'text files
                Dim bu, bytr As Object
                Dim pn As String
                Dim shader1 As Object
                Dim realoffs, part, rn, rawpad As Object
                Dim fsraw As IO.FileStream
                Dim binraw As IO.BinaryReader
                Dim boutr As IO.BinaryWriter
                fsr = New IO.FileStream(metas(c) & ".rawd", IO.FileMode.Open)
                x2 = New IO.StreamReader(fsr)
                bu = 0
                ' The .rawd layout: the first line is skipped, the single digit at character 10 of
                ' the second line becomes bu, and then there is one "size|offset|flag" line per
                ' chunk up to a blank line. The jmad and bitm steps read the same chunk lines.
                x2.ReadLine()
                bytr = x2.ReadLine()
                bu = Val(Mid(bytr, 10, 1))
                pn = ""
                shader1 = 0
                realoffs = 0
                Do
                    pn = x2.ReadLine
                    If pn <> "" Then
                        ' IndexOf is 0-based, so taking that many characters from position 1 gives
                        ' the text before the first "|".
                        mod1(realoffs) = Mid(pn, 1, pn.IndexOf("|"))
                        shader1 = shader1 + mod1(realoffs)
                        mod2(realoffs) = Val(Mid(pn, pn.IndexOf("|") + 2, Len(pn) - pn.IndexOf("|") + 2))
                        part = Mid(pn, pn.IndexOf("|") + 2, Len(pn) - pn.IndexOf("|") + 2)
                        ' mod2 is assigned again from part, so the value kept is the middle field.
                        ' mod3 takes the flag after the second "|".
                        mod2(realoffs) = Val(Mid(part, 1, part.IndexOf("|")))
                        mod3(realoffs) = Val(Mid(part, part.IndexOf("|") + 2, Len(part) - part.IndexOf("|") + 2))
                        realoffs = realoffs + 1
                    End If
                Loop Until pn = ""
                x2.Close()
                fsr.Close()
                Dim dat1(realoffs - 1)() As Byte
                For rn = 0 To import.PacketCount(2) - 1
                    ' Chunk n is read from the meta path plus "(n).raw". Trim removes the leading
                    ' space that Str puts before non-negative numbers.
                    fsraw = New IO.FileStream(metas(c) & "(" & Trim(Str(rn)) & ").raw", IO.FileMode.Open)
                    binraw = New IO.BinaryReader(fsraw)
                    dat1(rn) = binraw.ReadBytes(mod1(rn))
                    binraw.Close()
                    fsraw.Close()
                Next
                fsr = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
                boutr = New IO.BinaryWriter(fsr)
                For rn = 0 To import.PacketCount(2) - 1
                    ' A chunk is copied into the file only when both its own flag and bu are 0,
                    ' and it is padded to a multiple of 512. A 1000-byte chunk gets 24 zero bytes
                    ' and advances NewOffset by 1024. A 512-byte chunk gets no padding, and pd is
                    ' then an empty array.
                    If Val(mod3(rn)) = 0 And Val(bu) = 0 Then
                        rawpad = Math.Ceiling(dat1(rn).Length / 512) * 512 - dat1(rn).Length
                        Dim pd(rawpad - 1) As Byte
                        boutr.BaseStream.Seek(bsp.BSPModel1Offset(0)(0) + NewOffset, IO.SeekOrigin.Begin)
                        boutr.BaseStream.Write(dat1(rn), 0, dat1(rn).Length)
                        boutr.BaseStream.Write(pd, 0, rawpad)
                        NewOffset = NewOffset + (rawpad + dat1(rn).Length)
                    End If
                Next
                boutr.Close()
                fsr.Close()
            End If
        Next

        fs4 = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
        bin4 = New IO.BinaryReader(fs4)
        bout4 = New IO.BinaryWriter(fs4)
        ' The saved bytes go back right after the inserted mode raw, so everything from that point
        ' on moved by NewOffset. tagsize starts counting with this amount.
        bout4.BaseStream.Seek(bsp.BSPModel1Offset(0)(0) + NewOffset, IO.SeekOrigin.Begin)
        bout4.BaseStream.Write(record, 0, uo)
        tagsize = tagsize + NewOffset
        ' beep is the offset of bsp entry 0 moved by NewOffset. The bytes from there to the end
        ' are saved in uo so the jmad raw can be inserted at beep.
        beep = bsp.Offset(0) + NewOffset
        rest = fs4.Length - beep
        uo = New Object(rest - 1) {}
        bin4.BaseStream.Seek(beep, IO.SeekOrigin.Begin)
        uo = bin4.ReadBytes(rest)
        bin4.Close()
        fs4.Close()
        jmadoff = 0
        For c = 0 To metac - 1
            If idents(c) = "jmad" Then
                Dim jm1(500) As Object, jm2(500) As Integer, jm3(500) As Object
                Dim fsr As IO.FileStream
                Dim x2 As IO.StreamReader 'text files
                Dim bu, bytr, pnum, pn2 As Object
                Dim pn As String
                Dim realoffs, part, rn, rawpad As Object
                Dim fsraw As IO.FileStream
                Dim binraw As IO.BinaryReader
                Dim bout7, bout8 As IO.BinaryWriter
                fsr = New IO.FileStream(metas(c) & ".rawd", IO.FileMode.Open)
                x2 = New IO.StreamReader(fsr)
                bu = 0
                bytr = x2.ReadLine()
                ' The first line of a jmad .rawd carries a number from character 17, and the
                ' second line carries the bu digit. The chunk lines that follow use the same
                ' "size|offset|flag" form.
                pnum = Val(Mid(bytr, 17, Len(bytr) - 17))
                pn2 = x2.ReadLine()
                bu = Val(Mid(pn2, 10, 1))
                pn = ""
                realoffs = 0
                Do
                    pn = x2.ReadLine
                    If pn <> "" Then
                        jm1(realoffs) = Mid(pn, 1, pn.IndexOf("|"))
                        part = Mid(pn, pn.IndexOf("|") + 2, Len(pn) - pn.IndexOf("|") + 2)
                        jm2(realoffs) = Val(Mid(part, 1, part.IndexOf("|")))
                        jm3(realoffs) = Val(Mid(part, part.IndexOf("|") + 2, Len(part) - part.IndexOf("|") + 2))
                        realoffs = realoffs + 1
                    End If
                Loop Until pn = ""
                x2.Close()
                fsr.Close()
                Dim dat1(realoffs - 1)() As Byte
                ' Every listed chunk file is read here, not a count taken from import.
                For rn = 0 To realoffs - 1
                    fsraw = New IO.FileStream(metas(c) & "(" & Trim(Str(rn)) & ").raw", IO.FileMode.Open)
                    binraw = New IO.BinaryReader(fsraw)
                    dat1(rn) = binraw.ReadBytes(jm1(rn))
                    binraw.Close()
                    fsraw.Close()
                Next
                fsr = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
                bout7 = New IO.BinaryWriter(fsr)
                bout8 = New IO.BinaryWriter(fsr)
                For rn = 0 To realoffs - 1
                    ' Uses the same padding rule as the mode step, with jmadoff as the running
                    ' total measured from beep. Chunks with a nonzero flag or bu are not placed.
                    If Val(jm3(rn)) = 0 And Val(bu) = 0 Then
                        rawpad = Math.Ceiling(dat1(rn).Length / 512) * 512 - dat1(rn).Length
                        Dim pd(rawpad - 1) As Byte
                        bout8.BaseStream.Seek(beep + jmadoff, IO.SeekOrigin.Begin)
                        bout8.BaseStream.Write(dat1(rn), 0, dat1(rn).Length)
                        bout8.BaseStream.Write(pd, 0, rawpad)
                        jmadoff = jmadoff + (rawpad + dat1(rn).Length)
                    End If
                Next
                x2.Close()
                bout8.Close()
                fsr.Close()
            End If
        Next

        fs4 = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
        bin4 = New IO.BinaryReader(fs4)
        bout4 = New IO.BinaryWriter(fs4)
        ' The saved bytes follow the jmad raw, and tagsize now includes both raw insertions.
        bout4.BaseStream.Seek(beep + jmadoff, IO.SeekOrigin.Begin)
        bout4.BaseStream.Write(uo, 0, uo.length)
        tagsize = tagsize + jmadoff
        bout4.BaseStream.Seek(352, IO.SeekOrigin.Begin)
        ' Header offset 352 receives SRNameIndex moved by all the bytes added so far. No padding
        ' has been used up yet, so padsize is still 0.
        ab1 = map.SRNameIndex + tagsize
        bout4.Write(ab1)
        map.SRNameIndex = map.SRNameIndex + tagsize
        ' The name table holds ItemCount entries of 128 bytes. With SRNameIndex 10000 and 50
        ' items, blockend is 16400, the next 512 boundary is 16896 and blockpad is 496. That
        ' padding is added to padsize because the new entries are written into it.
        blockend = map.SRNameIndex + map.ItemCount * 128
        blocks = Math.Ceiling(blockend / 512)
        blockalign = blocks * 512
        blockpad = blockalign - blockend
        padsize = padsize + blockpad
        newitems = itemcount - map.ItemCount
        ' Everything from the aligned end to the end of the file is saved in tail before new
        ' entries are written over the padding.
        taillen = fs4.Length - blockalign
        ReDim tail(taillen - 1)
        bin4.BaseStream.Seek(blockalign, IO.SeekOrigin.Begin)
        bin4.BaseStream.Read(tail, 0, taillen)
        ' Zeroing newitems * 128 bytes first leaves each new slot filled with zeros past the name
        ' written into it.
        ReDim bytf(newitems * 128 - 1)
        bout4.BaseStream.Seek(blockend, IO.SeekOrigin.Begin)
        bout4.BaseStream.Write(bytf, 0, bytf.Length)
        bin4.Close()
        fs4.Close()

        For c = 0 To newitems - 1
            Dim fsw As IO.FileStream
            Dim sout2 As IO.StreamWriter
            fsw = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
            sout2 = New IO.StreamWriter(fsw)
            ' Each new name goes at the start of its own 128-byte slot, counting from the first
            ' slot after the existing items.
            sout2.BaseStream.Seek(blockend + c * 128, IO.SeekOrigin.Begin)
            sout2.Write(item.itemname(map.ItemCount + c))
            sout2.Close()
            fsw.Close()
        Next
        ' The end of the table is padded to 512 again and tail is written back after it.
        ' Continuing the example with 3 new items: padstart is 16784, pad is 112, and tagsize
        ' grows by 384 + 112 = 496. That matches the 496 added to padsize, so tagsize - padsize
        ' doesn't change when the new entries fit inside the old padding.
        padstart = (map.SRNameIndex + map.ItemCount * 128) + newitems * 128
        padblocks = Math.Ceiling(padstart / 512)
        padend = padblocks * 512
        pad = padend - padstart
        ReDim bytf(pad - 1)
        fs4 = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
        bin4 = New IO.BinaryReader(fs4)
        bout4 = New IO.BinaryWriter(fs4)
        bout4.BaseStream.Seek(padstart, IO.SeekOrigin.Begin)
        bout4.BaseStream.Write(bytf, 0, bytf.Length)
        bout4.BaseStream.Seek(padstart + pad, IO.SeekOrigin.Begin)
        bout4.BaseStream.Write(tail, 0, tail.Length)
        tagsize = tagsize + (newitems * 128 + pad)
        bout4.BaseStream.Seek(364, IO.SeekOrigin.Begin)
        ' Header offset 364 receives ItemsOffset moved by the net shift, tagsize - padsize.
        ab = map.ItemsOffset + tagsize - padsize
        bout4.Write(ab)
        map.ItemsOffset = map.ItemsOffset + tagsize - padsize
        ' The same save, extend, pad and restore steps repeat for the item offset index, whose
        ' entries are 4 bytes each.
        blockend = map.ItemsOffset + map.ItemCount * 4
        blocks = Math.Ceiling(blockend / 512)
        blockalign = blocks * 512
        blockpad = blockalign - blockend
        padsize = padsize + blockpad
        taillen = fs4.Length - blockalign
        ReDim tail(taillen - 1)
        bin4.BaseStream.Seek(blockalign, IO.SeekOrigin.Begin)
        bin4.BaseStream.Read(tail, 0, taillen)

        For c = 0 To newitems - 1
            bout4.BaseStream.Seek(blockend + c * 4, IO.SeekOrigin.Begin)
            ' The new index entries are the string offsets computed while the names were
            ' collected.
            bout4.Write(item.itemnameoffset(map.ItemCount + c))
        Next

        padstart = (map.ItemsOffset + map.ItemCount * 4) + newitems * 4
        padblocks = Math.Ceiling(padstart / 512)
        padend = padblocks * 512
        pad = padend - padstart
        ReDim bytf(pad - 1)
        bout4.BaseStream.Seek(padstart, IO.SeekOrigin.Begin)
        bout4.BaseStream.Write(bytf, 0, bytf.Length)
        bout4.BaseStream.Seek(padstart + pad, IO.SeekOrigin.Begin)
        bout4.BaseStream.Write(tail, 0, tail.Length)
        tagsize = tagsize + (newitems * 4 + pad)
        bout4.BaseStream.Seek(368, IO.SeekOrigin.Begin)
        ' Header offset 368 receives the moved ItemsStringsOffset. The string block of
        ' SizeofItemStrings bytes gets the same treatment next.
        ab = map.ItemsStringsOffset + tagsize - padsize
        bout4.Write(ab)
        map.ItemsStringsOffset = map.ItemsStringsOffset + tagsize - padsize
        blockend = map.ItemsStringsOffset + map.SizeofItemStrings
        blocks = Math.Ceiling(blockend / 512)
        blockalign = blocks * 512
        blockpad = blockalign - blockend
        padsize = padsize + blockpad
        taillen = fs4.Length - blockalign
        ReDim tail(taillen - 1)
        bin4.BaseStream.Seek(blockalign, IO.SeekOrigin.Begin)
        bin4.BaseStream.Read(tail, 0, taillen)
        bin4.Close()
        fs4.Close()

        sharder = 0
        For c = 0 To newitems - 1
            Dim fsw2 As IO.FileStream
            Dim sout3 As IO.StreamWriter
            fsw2 = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
            sout3 = New IO.StreamWriter(fsw2)
            ' Each new name goes at ItemsStringsOffset plus its computed offset and ends with a
            ' null byte. sharder adds up the lengths plus one, which is how much the string block
            ' grows.
            sout3.BaseStream.Seek(map.ItemsStringsOffset + item.itemnameoffset(map.ItemCount + c), IO.SeekOrigin.Begin)
            sout3.Write(item.itemname(map.ItemCount + c) + Chr(0))
            sharder = sharder + (Len(item.itemname(map.ItemCount + c)) + 1)
            sout3.Close()
            fsw2.Close()
        Next
        fs4 = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
        bin4 = New IO.BinaryReader(fs4)
        bout4 = New IO.BinaryWriter(fs4)
        padstart = (map.ItemsStringsOffset + map.SizeofItemStrings) + sharder
        padblocks = Math.Ceiling(padstart / 512)
        padend = padblocks * 512
        pad = padend - padstart
        ReDim bytf(pad - 1)
        bout4.BaseStream.Seek(padstart, IO.SeekOrigin.Begin)
        bout4.BaseStream.Write(bytf, 0, bytf.Length)
        bout4.BaseStream.Seek(padstart + pad, IO.SeekOrigin.Begin)
        bout4.BaseStream.Write(tail, 0, tail.Length)
        tagsize = tagsize + (sharder + pad)
        ' Header offset 356 receives the new item count, and 360 receives the new string block
        ' size.
        bout4.BaseStream.Seek(356, IO.SeekOrigin.Begin)
        ab = itemcount
        bout4.Write(ab)
        bout4.BaseStream.Seek(360, IO.SeekOrigin.Begin)
        ab = map.SizeofItemStrings + sharder
        bout4.Write(ab)
        bin4.Close()
        fs4.Close()

        fs3 = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
        bin3 = New IO.BinaryReader(fs3)
        bout3 = New IO.BinaryWriter(fs3)
        ' Both file name table offsets move by the net shift. Everything from the file index to
        ' the end is saved in bytarr before the names are written.
        map.FilesIndex = map.FilesIndex + tagsize - padsize
        map.FileTableOffset = map.FileTableOffset + tagsize - padsize
        filelen = fs3.Length - map.FilesIndex
        ReDim bytarr(filelen - 1)
        bin3.BaseStream.Seek(map.FilesIndex, IO.SeekOrigin.Begin)
        bytarr = bin3.ReadBytes(filelen)
        bin3.Close()
        fs3.Close()

        '#########################################
        ' Write Meta Names Before New File Names #
        '#########################################
        metastringsize = 0
        rebuildinfo.Text = "Write Meta Names"
        For c = 0 To metac - 1
            Dim fsn As IO.FileStream
            Dim sout5 As IO.StreamWriter
            fsn = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
            sout5 = New IO.StreamWriter(fsn)
            ProgressBar1.Value = (c / ((metac - 1) / 100))
            Application.DoEvents()
            ' FileTableOffset already includes tagsize - padsize, so adding them here cancels out.
            ' StringOffsets(c) is therefore the old offset of the last existing name relative to
            ' the table, plus the lengths of the names written so far. The first new name
            ' overwrites that last name, and the others follow it.
            StringOffsets(c) = my.NameOffset(map.FileCount - 1) - map.FileTableOffset + metastringsize + tagsize - padsize
            sout5.BaseStream.Seek(map.FileTableOffset + StringOffsets(c), IO.SeekOrigin.Begin)
            Dim src As String
            src = filenames(c) & Chr(0)
            sout5.Write(src)
            ' The last name written is left out of metastringsize, which is used below as the
            ' growth of the table.
            If c <> metac - 1 Then metastringsize = metastringsize + Len(src)
            sout5.Close()
            fsn.Close()
        Next

        fs3 = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
        bout3 = New IO.BinaryWriter(fs3)
        bin3 = New IO.BinaryReader(fs3)
        ' The gap between the old end of the name table and FilesIndex was padding. It is added to
        ' padsize because the table is padded again below.
        padsize = padsize + (map.FilesIndex - (map.FileTableOffset + map.FileTableSize))

        '#########################################################################
        ' Relocate File Strings After Metas Are Done
        ' Recalculate The New File String Offsets
        '#########################################################################
        a = map.FileTableOffset
        ' Header offset 708 receives the table offset, and 712 receives the table size grown by
        ' metastringsize.
        bout3.BaseStream.Seek(708, IO.SeekOrigin.Begin)
        bout3.Write(a)
        a = map.FileTableSize + metastringsize
        bout3.BaseStream.Seek(712, IO.SeekOrigin.Begin)
        bout3.Write(a)
        map.FileTableSize = a

        ' The table is padded to a 512 boundary and the saved file index and everything after it
        ' are written right behind. FilesIndex becomes that boundary.
        c1 = Math.Ceiling((map.FileTableOffset + map.FileTableSize) / 512)
        tablepad = c1 * 512 - (map.FileTableOffset + map.FileTableSize)
        ReDim pad3(tablepad - 1)
        bout3.BaseStream.Seek(map.FileTableOffset + map.FileTableSize, IO.SeekOrigin.Begin)
        bout3.BaseStream.Write(pad3, 0, pad3.Length)
        bout3.BaseStream.Write(bytarr, 0, bytarr.Length)
        tagsize = tagsize + tablepad
        map.FilesIndex = (map.FileTableOffset + map.FileTableSize) + tablepad
        ' filesp counts the 512-byte blocks up to the end of the existing file index, and the
        ' bytes after that aligned end are saved. Writing starts at the last existing index entry,
        ' so the metac new offsets replace that entry and add metac - 1 more.
        filesp = Math.Ceiling((map.FilesIndex + map.FileCount * 4) / 512)
        filelen = fs3.Length - filesp * 512
        ReDim bytarr(filelen - 1)
        bin3.BaseStream.Seek(filesp * 512, IO.SeekOrigin.Begin)
        bytarr = bin3.ReadBytes(filelen)
        bout3.BaseStream.Seek(map.FilesIndex + (map.FileCount - 1) * 4, IO.SeekOrigin.Begin)

        For c = 0 To metac - 1
            ProgressBar1.Value = (c / ((metac - 1) / 100))
            Application.DoEvents()
            bout3.Write(StringOffsets(c))
        Next
        ' filespad is the padding after the old index, counted as used up. The new end of the
        ' index gets its own padding, and the saved bytes go back after it. With FilesIndex 20480
        ' and 100 files, pc is 20880 and filespad is 112. With metac = 4, indexend is 20892 and
        ' indexpad is 100.
        pc = map.FilesIndex + map.FileCount * 4
        filespad = Math.Ceiling(pc / 512) * 512 - pc
        indexend = (map.FilesIndex + map.FileCount * 4) + (metac - 1) * 4
        indexpad = Math.Ceiling(indexend / 512) * 512 - indexend
        ReDim pad4(indexpad - 1)
        bout3.BaseStream.Seek(indexend, IO.SeekOrigin.Begin)
        bout3.BaseStream.Write(pad4, 0, pad4.Length)
        bout3.BaseStream.Seek(indexend + indexpad, IO.SeekOrigin.Begin)
        bout3.BaseStream.Write(bytarr, 0, bytarr.Length)
        padsize = padsize + filespad
        tagsize = tagsize + indexpad
        ' IndexOffset moves by the growth of the name table, the metac - 1 extra index entries and
        ' the net shift. The same sum is used below as the amount by which each old meta moved.
        map.IndexOffset = map.IndexOffset + metastringsize + (metac - 1) * 4 + tagsize - padsize
        ' Everything from the new IndexOffset on is saved in uo. rawbase keeps that offset as the
        ' start of the bitm raw inserted there.
        rest = fs3.Length - map.IndexOffset
        uo = New Object(rest - 1) {}
        bin3.BaseStream.Seek(map.IndexOffset, IO.SeekOrigin.Begin)
        uo = bin3.ReadBytes(rest)
        bin3.Close()
        fs3.Close()
        rawoff = 0
        rawbase = Val(map.IndexOffset)
        For c = 0 To metac - 1
            If idents(c) = "bitm" Then
                Dim bare(500), shals(500), barhd(500) As Integer
                Dim fsb As IO.FileStream
                Dim x2 As IO.StreamReader 'text files
                Dim bu, bytr As Object
                Dim pn As String
                Dim shader1 As Object
                Dim realoffs, part, rn, rawpad As Object
                Dim fsraw As IO.FileStream
                Dim binraw As IO.BinaryReader
                Dim bin7 As IO.BinaryReader
                Dim bout7 As IO.BinaryWriter
                ' bitm metas use the same .rawd parsing, read every chunk, and place the chunks
                ' whose flags are 0 at IndexOffset + rawoff, padded to 512.
                fsb = New IO.FileStream(metas(c) & ".rawd", IO.FileMode.Open)
                x2 = New IO.StreamReader(fsb)
                bu = 0
                x2.ReadLine()
                bytr = x2.ReadLine()
                bu = Val(Mid(bytr, 10, 1))
                pn = ""
                shader1 = 0
                realoffs = 0
                Do
                    pn = x2.ReadLine
                    If pn <> "" Then
                        bare(realoffs) = Mid(pn, 1, pn.IndexOf("|"))
                        shals(realoffs) = Val(Mid(pn, pn.IndexOf("|") + 2, Len(pn) - pn.IndexOf("|") + 2))
                        part = Mid(pn, pn.IndexOf("|") + 2, Len(pn) - pn.IndexOf("|") + 2)
                        shals(realoffs) = Val(Mid(part, 1, part.IndexOf("|")))
                        barhd(realoffs) = Val(Mid(part, part.IndexOf("|") + 2, Len(part) - part.IndexOf("|") + 2))
                        realoffs = realoffs + 1
                    End If
                Loop Until pn = ""
                x2.Close()
                fsb.Close()
                Dim dat1(realoffs - 1)() As Byte
                For rn = 0 To realoffs - 1
                    fsraw = New IO.FileStream(metas(c) & "(" & Trim(Str(rn)) & ").raw", IO.FileMode.Open)
                    binraw = New IO.BinaryReader(fsraw)
                    dat1(rn) = binraw.ReadBytes(bare(rn))
                    binraw.Close()
                    fsraw.Close()
                Next
                fsb = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
                bout7 = New IO.BinaryWriter(fsb)
                bin7 = New IO.BinaryReader(fsb)
                For rn = 0 To realoffs - 1
                    If Val(barhd(rn)) = 0 And Val(bu) = 0 Then
                        rawpad = Math.Ceiling(dat1(rn).Length / 512) * 512 - dat1(rn).Length
                        Dim pd(rawpad - 1) As Byte
                        bout7.BaseStream.Seek(map.IndexOffset + rawoff, IO.SeekOrigin.Begin)
                        bout7.BaseStream.Write(dat1(rn), 0, dat1(rn).Length)
                        bout7.BaseStream.Write(pd, 0, rawpad)
                        rawoff = rawoff + (rawpad + dat1(rn).Length)
                    End If
                Next
                bin7.Close()
                bout7.Close()
            End If
        Next

        fs3 = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
        bin3 = New IO.BinaryReader(fs3)
        bout3 = New IO.BinaryWriter(fs3)
        ' The saved bytes follow the bitm raw, so IndexOffset moves by rawoff and is written at
        ' header offset 16.
        bout3.BaseStream.Seek(map.IndexOffset + rawoff, IO.SeekOrigin.Begin)
        bout3.BaseStream.Write(uo, 0, uo.length)
        tagsize = tagsize + rawoff
        map.IndexOffset = map.IndexOffset + rawoff
        a = map.IndexOffset
        bout3.BaseStream.Seek(16, IO.SeekOrigin.Begin)
        bout3.Write(a)
        ' TagsOffset moves with the metas. SecondaryMagic is the int32 at TagsOffset + 8 minus
        ' (IndexOffset + MetaStart). Adding it to a file offset gives the pointer value stored in
        ' index entries and reflexives, and subtracting it turns such a pointer back into a file
        ' offset.
        map.TagsOffset = map.TagsOffset + metastringsize + (metac - 1) * 4 + tagsize - padsize
        bin3.BaseStream.Seek(map.TagsOffset + 8, IO.SeekOrigin.Begin)
        map.SecondaryMagic = bin3.ReadInt32() - (map.IndexOffset + map.MetaStart)
        bout3.BaseStream.Seek(716, IO.SeekOrigin.Begin)
        ' Header offset 716 receives the new FilesIndex.
        bout3.Write(map.FilesIndex)

        ' Scans the first meta, at its moved position, one int32 at a time for the old last ident,
        ' and replaces each match with the ident given to the "ugh!" meta. The reader and the
        ' writer share fs3, so after a 4-byte write the position is already at the next int32 to
        ' read.
        tagstart = my.Offset(0) + metastringsize + (metac - 1) * 4 + tagsize - padsize
        bin3.BaseStream.Seek(tagstart, IO.SeekOrigin.Begin)
        a8 = my.Ident(map.MetaCount - 1)
        a9 = my.Size(0)
        For c = 0 To (a9 / 4) - 1
            a2 = bin3.ReadInt32()
            If a2 = a8 Then
                bout3.BaseStream.Seek(tagstart + (c * 4), IO.SeekOrigin.Begin)
                bout3.Write(tag(metac - 1))
            End If
        Next
        bin3.Close()
        fs3.Close()

        rebuildinfo.Text = "Writing Metas"
        ' import is cleared again because the writing pass fills it per meta from the stored
        ' lines.
        import.Location = New Object(10000) {}
        import.Translation = New Object(10000) {}
        import.PacketCount = New Object(10000) {}
        import.TranslationMinusOffset = New Object(10000) {}

        modepos = 0
        bitmoff = 0
        jmadpos = 0
        se = 0

        ' metasstart is the moved offset of the last existing meta, which is where the new metas
        ' begin. se adds the sizes of the metas already written.
        metasstart = my.Offset(map.MetaCount - 1) + metastringsize + (metac - 1) * 4 + tagsize - padsize
        For c = 0 To metac - 1
            ProgressBar1.Value = (c / ((metac - 1) / 100))
            Application.DoEvents()
            Dim metaoff As Object
            Dim fsm As IO.FileStream
            Dim boutm As IO.BinaryWriter
            Dim tb As Byte
            Dim gg, gh As Integer
            Dim ln, mline As Object
            metaoff = my.Offset(map.MetaCount - 1) + metastringsize + (metac - 1) * 4 + tagsize - padsize + se
            fsm = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
            boutm = New IO.BinaryWriter(fsm)
            boutm.BaseStream.Seek(metaoff, IO.SeekOrigin.Begin)
            boutm.BaseStream.Write(data(c), 0, size(c))
            ' Index entries are 16 bytes, counted from TagsOffset and starting at the old last
            ' entry. The four type characters are written in reverse, so "abcd" is stored as d, c,
            ' b, a. Then come the ident, the pointer (file offset plus SecondaryMagic, or 0 for
            ' ltmp and sbsp) and the size.
            boutm.BaseStream.Seek(map.TagsOffset + (map.MetaCount - 1) * 16 + c * 16, IO.SeekOrigin.Begin)
            tb = Val(Asc(Mid(idents(c), 4, 1)))
            boutm.Write(tb)
            tb = Val(Asc(Mid(idents(c), 3, 1)))
            boutm.Write(tb)
            tb = Val(Asc(Mid(idents(c), 2, 1)))
            boutm.Write(tb)
            tb = Val(Asc(Mid(idents(c), 1, 1)))
            boutm.Write(tb)
            boutm.Write(tag(c))
            gg = metaoff + map.SecondaryMagic
            If idents(c) = "ltmp" Or idents(c) = "sbsp" Then gg = 0
            boutm.Write(gg)
            gh = size(c)
            boutm.Write(gh)
            ' import.Count restarts so that this meta's Reflexive entries are recorded from 0 for
            ' the mode, jmad and bitm patches below.
            import.Count = 0
            For ln = 0 To h(c) - 1
                mline = metadata(c)(ln)
                If Mid(mline, 1, 12) = "TagReference" Then
                    Dim tr As String
                    Dim troff As Object
                    Dim trname, trtype As String
                    Dim tj, tfound As Object
                    ' A TagReference line is "TagReference" plus one separator character, then
                    ' "offset|name|type". The ident found is written at metaoff plus that offset.
                    tr = Mid(mline, 14, Len(mline) - 13)
                    troff = Mid(tr, 1, InStr(tr, "|") - 1)
                    trname = Mid(tr, InStr(tr, "|") + 1, Len(tr) - InStr(tr, "|") + 2)
                    trtype = Mid(trname, InStr(trname, "|") + 1, Len(trname) - InStr(trname, "|") + 2)
                    trname = Mid(trname, 1, InStr(trname, "|") - 1)
                    tj = 0
                    tfound = -1
                    ' A reference to the meta itself gets its own new ident.
                    If trname = filenames(c) And trtype = idents(c) Then
                        boutm.Seek(metaoff + troff, IO.SeekOrigin.Begin)
                        boutm.Write(tag(c))
                    Else
                        ' Among the old metas other than the last, a match on both type and name
                        ' is written and ends the search. tfound remembers the latest entry of the
                        ' same type, and that entry's ident is written when the loop reaches its
                        ' final index without a name match.
                        For tj = 0 To map.MetaCount - 2
                            If Trim(my.TagType(tj)) = Trim(trtype) Then
                                If Trim(trname) = Trim(my.Name(tj)) Then
                                    boutm.Seek(metaoff + troff, IO.SeekOrigin.Begin)
                                    boutm.Write(my.Ident(tj))
                                    Exit For
                                End If
                                tfound = tj
                            End If
                            If tj = map.MetaCount - 2 Then
                                If tfound <> -1 Then
                                    boutm.Seek(metaoff + troff, IO.SeekOrigin.Begin)
                                    boutm.Write(my.Ident(tfound))
                                End If
                            End If
                        Next
                        ' New metas are searched afterwards, so a match here overwrites what the
                        ' old-meta search wrote. With no match anywhere, the bytes from the .meta
                        ' file stay as they are.
                        For tj = 0 To metac - 1
                            If Trim(idents(tj)) = Trim(trtype) Then
                                If Trim(trname) = Trim(filenames(tj)) Then
                                    boutm.Seek(metaoff + troff, IO.SeekOrigin.Begin)
                                    boutm.Write(tag(tj))
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
                If Mid(mline, 1, 9) = "Reflexive" Then
                    Dim rl As String
                    Dim rloc, rtrans, rcount, rtype, rsize, rname As Object
                    Dim rcnt, rptr As Integer
                    Dim gx, gy, gz As Object
                    Dim found As Boolean
                    ' This parse takes five fields: "loc|trans|count|type-name|size" gives rloc,
                    ' rtrans, rcount, rtype from before the dash, rname from after it, and rsize.
                    rl = Mid(mline, 11, Len(mline) - 10)
                    rloc = Mid(rl, 1, InStr(rl, "|") - 1)
                    rtrans = Mid(rl, InStr(rl, "|") + 1, Len(rl) - InStr(rl, "|") + 1)
                    rcount = Mid(rtrans, InStr(rtrans, "|") + 1, Len(rtrans) - InStr(rtrans, "|") + 1)
                    rtrans = Mid(rtrans, 1, InStr(rtrans, "|") - 1)
                    rtype = Mid(rcount, InStr(rcount, "|") + 1, Len(rcount) - InStr(rcount, "|") + 1)
                    rcount = Mid(rcount, 1, InStr(rcount, "|") - 1)
                    rsize = Mid(rtype, InStr(rtype, "|") + 1, Len(rtype) - InStr(rtype, "|") + 1)
                    rtype = Mid(rtype, 1, InStr(rtype, "|") - 1)
                    rname = Mid(rtype, InStr(rtype, "-") + 1, Len(rtype) - InStr(rtype, "-") + 1)
                    rtype = Mid(rtype, 1, InStr(rtype, "-") - 1)
                    import.Location(import.Count) = rloc
                    import.TranslationMinusOffset(import.Count) = rtrans
                    import.PacketCount(import.Count) = rcount
                    import.Count += 1
                    rcnt = rcount
                    ' By default the reflexive points into this meta: its own file offset plus
                    ' rtrans, turned into a pointer with SecondaryMagic.
                    rptr = metaoff + rtrans + map.SecondaryMagic
                    ' A reflexive that names another meta points at the first old meta with the
                    ' same name, type and size, at its moved offset. Failing that, it points at
                    ' the first new meta matching all three, at metasstart + offs.
                    If Not (rname = filenames(c) And rtype = idents(c)) Then
                        found = False
                        For gx = 0 To map.MetaCount - 2
                            If rname = my.Name(gx) And rtype = my.TagType(gx) And rsize = my.Size(gx) Then
                                gy = my.Offset(gx) + metastringsize + (metac - 1) * 4 + tagsize - padsize
                                rptr = gy + rtrans + map.SecondaryMagic
                                found = True
                                Exit For
                            End If
                        Next
                        If Not found Then
                            For gx = 0 To metac - 1
                                If rname = filenames(gx) And rtype = idents(gx) And rsize = size(gx) Then
                                    gz = metasstart + offs(gx)
                                    rptr = gz + rtrans + map.SecondaryMagic
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    ' The count and the pointer are written as two consecutive int32s at the
                    ' reflexive's location.
                    boutm.Seek(metaoff + rloc, IO.SeekOrigin.Begin)
                    boutm.Write(rcnt)
                    boutm.Write(rptr)
                End If
                If Mid(mline, 1, 15) = "ScriptReference" Then
                    Dim sref, sname, soffs As String
                    Dim soff As Integer
                    Dim si As Object
                    Dim sindex, sdefault As Short
                    Dim slen, szero, sdeflen, sdefzero As Byte
                    ' Uses the same "name|offset" split as the first pass. The name's index in
                    ' item.itemname is written as a Short, followed by a zero byte and the name
                    ' length as a byte. A name at index 12 with 5 characters writes 0C 00 00 05,
                    ' little-endian.
                    sref = Mid(mline, 17, Len(mline) - 16)
                    sname = Mid(sref, 1, sref.LastIndexOf("|"))
                    soffs = Mid(sref, sref.LastIndexOf("|") + 2, Len(sref) - sref.LastIndexOf("|") + 1)
                    soff = soffs
                    For si = 0 To itemcount - 1
                        If sname = item.itemname(si) Then
                            sindex = si
                            boutm.Seek(metaoff + soff, IO.SeekOrigin.Begin)
                            boutm.Write(sindex)
                            slen = Len(item.itemname(si))
                            szero = 0
                            boutm.Write(szero)
                            boutm.Write(slen)
                            Exit For
                        End If
                        ' When no name has matched by the final index, index 1, a zero byte and
                        ' length 7 are written instead.
                        If si = itemcount - 1 Then
                            sdefault = 1
                            boutm.Seek(metaoff + soff, IO.SeekOrigin.Begin)
                            boutm.Write(sdefault)
                            sdeflen = 7
                            sdefzero = 0
                            boutm.Write(sdefzero)
                            boutm.Write(sdeflen)
                        End If
                    Next
                End If
            Next
            boutm.Close()
            fsm.Close()

            ' For mode metas, the .rawd list is read again and each chunk's pointer is patched in
            ' the third recorded reflexive, whose entries are 92 bytes long with the pointer at
            ' +56.
            If idents(c) = "mode" Then
                Dim mod1(500) As Object, mod2(500) As Integer, mod3(500) As Object
                Dim fsr As IO.FileStream
                Dim x2 As IO.StreamReader 'text files
                Dim bu, bytr As Object
                Dim pn As String
                Dim shader1 As Object
                Dim realoffs, part, rn As Object
                Dim boutr As IO.BinaryWriter
                Dim shadofs, shadoffs As Integer
                fsr = New IO.FileStream(metas(c) & ".rawd", IO.FileMode.Open)
                x2 = New IO.StreamReader(fsr)
                bu = 0
                x2.ReadLine()
                bytr = x2.ReadLine()
                bu = Val(Mid(bytr, 10, 1))
                pn = ""
                shader1 = 0
                realoffs = 0
                Do
                    pn = x2.ReadLine
                    If pn <> "" Then
                        mod1(realoffs) = Mid(pn, 1, pn.IndexOf("|"))
                        shader1 = shader1 + mod1(realoffs)
                        mod2(realoffs) = Val(Mid(pn, pn.IndexOf("|") + 2, Len(pn) - pn.IndexOf("|") + 2))
                        part = Mid(pn, pn.IndexOf("|") + 2, Len(pn) - pn.IndexOf("|") + 2)
                        mod2(realoffs) = Val(Mid(part, 1, part.IndexOf("|")))
                        mod3(realoffs) = Val(Mid(part, part.IndexOf("|") + 2, Len(part) - part.IndexOf("|") + 2))
                        realoffs = realoffs + 1
                    End If
                Loop Until pn = ""
                x2.Close()
                fsr.Close()
                fsr = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
                boutr = New IO.BinaryWriter(fsr)
                For rn = 0 To realoffs - 1
                    ' The translation is added to metaoff, which makes it the file offset of the
                    ' reflexive's entries.
                    boutr.Seek(metaoff + import.TranslationMinusOffset(2) + rn * 92 + 56, IO.SeekOrigin.Begin)
                    shadofs = mod2(rn)
                    shadoffs = shadofs
                    ' Flags 1 to 3 go into the top two bits of the stored offset. Flag 0 points to
                    ' the inserted model raw, advancing by padded size like the write pass. As
                    ' there, each chunk's own flag decides.
                    If mod3(rn) = 1 Then
                        ' With flag 2, for example, an offset of &H1000 is stored as &H80001000.
                        shadoffs = shadofs Or &H40000000
                    ElseIf mod3(rn) = 2 Then
                        shadoffs = shadofs Or &H80000000
                    ElseIf mod3(rn) = 3 Then
                        shadoffs = shadofs Or &HC0000000
                    ElseIf bu = 1 Then
                        shadoffs = shadofs Or &H40000000
                    ElseIf bu = 2 Then
                        shadoffs = shadofs Or &H80000000
                    ElseIf bu = 3 Then
                        shadoffs = shadofs Or &HC0000000
                    Else
                        ' modepos is set to 0 once, before the meta loop, so a second mode meta
                        ' continues where the first one's chunks ended. A 1000-byte chunk moves it
                        ' by 1024.
                        shadoffs = bsp.BSPModel1Offset(0)(0) + modepos
                        modepos = modepos + Math.Ceiling(mod1(rn) / 512) * 512
                    End If
                    boutr.Write(shadoffs)
                Next
                boutr.Close()
                fsr.Close()
            End If

            If idents(c) = "jmad" Then
                Dim jm1(500) As Object, jm2(500) As Integer, jm3(500) As Object
                Dim fsr As IO.FileStream
                Dim x2 As IO.StreamReader 'text files
                Dim bu, bytr, pnum, pn2 As Object
                Dim pn As String
                Dim realoffs, part, rn, cunt As Object
                Dim boutr As IO.BinaryWriter
                Dim shadoffs As Integer
                fsr = New IO.FileStream(metas(c) & ".rawd", IO.FileMode.Open)
                x2 = New IO.StreamReader(fsr)
                bu = 0
                bytr = x2.ReadLine()
                pnum = Val(Mid(bytr, 17, Len(bytr) - 17))
                pn2 = x2.ReadLine()
                bu = Val(Mid(pn2, 10, 1))
                pn = ""
                realoffs = 0
                Do
                    pn = x2.ReadLine
                    If pn <> "" Then
                        jm1(realoffs) = Mid(pn, 1, pn.IndexOf("|"))
                        part = Mid(pn, pn.IndexOf("|") + 2, Len(pn) - pn.IndexOf("|") + 2)
                        jm2(realoffs) = Val(Mid(part, 1, part.IndexOf("|")))
                        jm3(realoffs) = Val(Mid(part, part.IndexOf("|") + 2, Len(part) - part.IndexOf("|") + 2))
                        realoffs = realoffs + 1
                    End If
                Loop Until pn = ""
                x2.Close()
                fsr.Close()
                ' cunt stays 0 when no recorded reflexive sits at location 172, so the first one
                ' is used.
                cunt = 0
                '######################################################################
                ' Look for the translation offset of the model itself: 0x2C -> 172  #
                '######################################################################
                For rn = 0 To import.Count - 1
                    If import.Location(rn) = 172 Then
                        cunt = rn
                        Exit For
                    End If
                Next
                fsr = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
                boutr = New IO.BinaryWriter(fsr)
                For rn = 0 To import.PacketCount(cunt) - 1
                    ' Entries are 20 bytes with the pointer at +8. Chunks with flag 0 point to
                    ' beep + jmadpos, which advances in the same order and by the same padded
                    ' sizes as the jmad write.
                    boutr.Seek(metaoff + import.TranslationMinusOffset(cunt) + 8 + rn * 20, IO.SeekOrigin.Begin)
                    shadoffs = jm2(rn)
                    If jm3(rn) = 1 Then
                        shadoffs = shadoffs Or &H40000000
                    ElseIf jm3(rn) = 2 Then
                        shadoffs = shadoffs Or &H80000000
                    ElseIf jm3(rn) = 3 Then
                        shadoffs = shadoffs Or &HC0000000
                    ElseIf bu = 1 Then
                        shadoffs = shadoffs Or &H40000000
                    ElseIf bu = 2 Then
                        shadoffs = shadoffs Or &H80000000
                    ElseIf bu = 3 Then
                        shadoffs = shadoffs Or &HC0000000
                    Else
                        shadoffs = beep + jmadpos
                        jmadpos = jmadpos + Math.Ceiling(jm1(rn) / 512) * 512
                    End If
                    boutr.Write(shadoffs)
                Next
                boutr.Close()
                fsr.Close()
            End If

            If idents(c) = "bitm" Then
                Dim bare(500) As Object, shals(500) As Integer, barhd(500) As Object
                Dim fsb As IO.FileStream
                Dim x2 As IO.StreamReader 'text files
                Dim bu, bytr As Object
                Dim pn As String
                Dim shader1 As Object
                Dim realoffs, part, trax, yx, jx, p1 As Object
                Dim p2, shadofs, shadoffs As Integer
                Dim bin7 As IO.BinaryReader
                Dim bout7 As IO.BinaryWriter
                fsb = New IO.FileStream(metas(c) & ".rawd", IO.FileMode.Open)
                x2 = New IO.StreamReader(fsb)
                bu = 0
                x2.ReadLine()
                bytr = x2.ReadLine()
                bu = Val(Mid(bytr, 10, 1))
                pn = ""
                shader1 = 0
                realoffs = 0
                Do
                    pn = x2.ReadLine
                    If pn <> "" Then
                        bare(realoffs) = Mid(pn, 1, pn.IndexOf("|"))
                        shader1 = shader1 + bare(realoffs)
                        shals(realoffs) = Val(Mid(pn, pn.IndexOf("|") + 2, Len(pn) - pn.IndexOf("|") + 2))
                        part = Mid(pn, pn.IndexOf("|") + 2, Len(pn) - pn.IndexOf("|") + 2)
                        shals(realoffs) = Val(Mid(part, 1, part.IndexOf("|")))
                        barhd(realoffs) = Val(Mid(part, part.IndexOf("|") + 2, Len(part) - part.IndexOf("|") + 2))
                        realoffs = realoffs + 1
                    End If
                Loop Until pn = ""
                x2.Close()
                fsb.Close()
                fsb = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
                bin7 = New IO.BinaryReader(fsb)
                bout7 = New IO.BinaryWriter(fsb)
                ' trax walks the .rawd chunk list across all entries of the first reflexive. Each
                ' 116-byte entry has up to six int32 pointers from +28, and a -1 ends that entry's
                ' list early. Chunks with flag 0 point to rawbase + bitmoff.
                trax = 0
                For yx = 0 To import.PacketCount(0) - 1
                    For jx = 0 To 5
                        p1 = metaoff + import.TranslationMinusOffset(0) + 116 * yx + 28 + jx * 4
                        bin7.BaseStream.Seek(p1, IO.SeekOrigin.Begin)
                        p2 = bin7.ReadInt32()
                        If p2 = -1 Then
                            Exit For
                        End If
                        shadofs = shals(trax)
                        shadoffs = shals(trax)
                        If barhd(trax) = 1 Then
                            shadoffs = shadofs Or &H40000000
                        ElseIf barhd(trax) = 2 Then
                            shadoffs = shadofs Or &H80000000
                        ElseIf barhd(trax) = 3 Then
                            shadoffs = shadofs Or &HC0000000
                        ElseIf bu = 1 Then
                            shadoffs = shadofs Or &H40000000
                        ElseIf bu = 2 Then
                            shadoffs = shadofs Or &H80000000
                        ElseIf bu = 3 Then
                            shadoffs = shadofs Or &HC0000000
                        Else
                            shadoffs = rawbase + bitmoff
                            bitmoff = bitmoff + Math.Ceiling(bare(trax) / 512) * 512
                        End If
                        bout7.BaseStream.Seek(p1, IO.SeekOrigin.Begin)
                        bout7.Write(shadoffs)
                        trax = trax + 1
                    Next
                Next
                bout7.Close()
                fsb.Close()
            End If
            ' se only matters for the metas after c, and none follows the last one.
            If c <> metac - 1 Then se = se + size(c)
        Next

        ' The "ugh!" meta and its .data file exported at the start are removed from the folder.
        IO.File.Delete(metas(metac - 1))
        IO.File.Delete(metas(metac - 1) & ".data")

        fs3 = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
        bout3 = New IO.BinaryWriter(fs3)
        bin3 = New IO.BinaryReader(fs3)

        ' The growth since map.FileSize is padded at the end of the file to a multiple of 512, and
        ' the sizes at header offsets 8, 24 and 28 each grow by that rounded amount. Growth of
        ' 5000 bytes gives 10 blocks (5120) and appends 120 zero bytes.
        growlen = fs3.Length - map.FileSize
        growblocks = Math.Ceiling(growlen / 512)
        endpad = growblocks * 512 - growlen
        ReDim filepad(endpad - 1)
        bout3.BaseStream.Seek(fs3.Length, IO.SeekOrigin.Begin)
        bout3.BaseStream.Write(filepad, 0, filepad.Length)

        a = map.FileSize + growblocks * 512
        bout3.BaseStream.Seek(8, IO.SeekOrigin.Begin)
        bout3.Write(a)
        a = map.MetaSize + growblocks * 512
        bout3.BaseStream.Seek(24, IO.SeekOrigin.Begin)
        bout3.Write(a)
        a = map.CombinedSize + growblocks * 512
        bout3.BaseStream.Seek(28, IO.SeekOrigin.Begin)
        bout3.Write(a)

        bin3.BaseStream.Seek(344, IO.SeekOrigin.Begin)
        ' The int32 at header offset 344, and the nine pairs below, move by the meta shift minus
        ' rawoff.
        a = bin3.ReadInt32() + metastringsize + (metac - 1) * 4 + tagsize - padsize - rawoff
        bout3.BaseStream.Seek(344, IO.SeekOrigin.Begin)
        bout3.Write(a)

        ' Nine 28-byte records begin 392 bytes into the first meta's moved position. The int32s at
        ' +16 and +20 in each record get the same shift.
        hdrstart = my.Offset(0) + metastringsize + (metac - 1) * 4 + tagsize - padsize
        For c = 0 To 8
            bin3.BaseStream.Seek(hdrstart + 392 + c * 28 + 16, IO.SeekOrigin.Begin)
            a = bin3.ReadInt32() + metastringsize + (metac - 1) * 4 + tagsize - padsize - rawoff
            bout3.BaseStream.Seek(hdrstart + 392 + c * 28 + 16, IO.SeekOrigin.Begin)
            bout3.Write(a)
            bin3.BaseStream.Seek(hdrstart + 392 + c * 28 + 20, IO.SeekOrigin.Begin)
            a = bin3.ReadInt32() + metastringsize + (metac - 1) * 4 + tagsize - padsize - rawoff
            bout3.BaseStream.Seek(hdrstart + 392 + c * 28 + 20, IO.SeekOrigin.Begin)
            bout3.Write(a)
        Next

        ' The pair at &H210 inside the moved my.Offset(3) meta gives a count and a pointer.
        ' Subtracting SecondaryMagic turns the pointer into the file offset of a table of 68-byte
        ' entries, one per bsp index.
        bin3.BaseStream.Seek(my.Offset(3) + &H210 + metastringsize + (metac - 1) * 4 + tagsize - padsize, IO.SeekOrigin.Begin)
        tcnt = bin3.ReadInt32()
        bspoffs = bin3.ReadInt32() - map.SecondaryMagic

        '############################
        'Changing Shader Start Tags #
        '############################
        For c = 0 To tcnt - 1
            Dim privofset, bsp0, pp1, pp2, pp3 As Integer
            Dim yr, cd, bsph As Object
            ' Each entry's first int32 is set to the moved offset of bsp block c. The int32 at +8
            ' minus that offset gives bsp.Magic(c), which turns pointers inside that block into
            ' file offsets.
            privofset = bsp.Offset(c) + NewOffset + jmadoff
            bout3.BaseStream.Seek(bspoffs + c * 68, IO.SeekOrigin.Begin)
            bout3.Write(privofset)
            bin3.BaseStream.Seek(bspoffs + c * 68 + 8, IO.SeekOrigin.Begin)
            bsp.Magic(c) = bin3.ReadInt32() - (bsp.Offset(c) + NewOffset + jmadoff)

            ' The reflexive at +172 of the block is read as a count and a pointer. Each of its
            ' 176-byte entries gets its model raw offset plus NewOffset at +40. The reflexive at
            ' +328 follows the same pattern with 200-byte entries.
            bin3.BaseStream.Seek(bsp.Offset(c) + NewOffset + jmadoff + 172, IO.SeekOrigin.Begin)
            yr = bin3.ReadInt32()
            cd = bin3.ReadInt32() - bsp.Magic(c)
            For bsph = 0 To yr - 1
                bsp0 = bsp.BSPModel1Offset(c)(bsph) + NewOffset
                bout3.BaseStream.Seek(cd + bsph * 176 + 40, IO.SeekOrigin.Begin)
                bout3.Write(bsp0)
            Next
            bin3.BaseStream.Seek(bsp.Offset(c) + NewOffset + jmadoff + 328, IO.SeekOrigin.Begin)
            yr = bin3.ReadInt32()
            cd = bin3.ReadInt32() - bsp.Magic(c)
            For bsph = 0 To yr - 1
                pp1 = bsp.BSPModel2Offset(c)(bsph) + NewOffset
                bout3.BaseStream.Seek(cd + bsph * 200 + 40, IO.SeekOrigin.Begin)
                bout3.Write(pp1)
            Next
            ' The reflexive at +580 leads to a structure whose reflexive at +16 lists 44-byte
            ' entries, each starting with a raw offset moved by NewOffset.
            bin3.BaseStream.Seek(bsp.Offset(c) + NewOffset + jmadoff + 580, IO.SeekOrigin.Begin)
            yr = bin3.ReadInt32()
            cd = bin3.ReadInt32() - bsp.Magic(c)
            bin3.BaseStream.Seek(cd + 16, IO.SeekOrigin.Begin)
            yr = bin3.ReadInt32()
            cd = bin3.ReadInt32() - bsp.Magic(c)
            For bsph = 0 To yr - 1
                pp2 = bsp.BSPModel4Offset(c)(bsph) + NewOffset
                bout3.BaseStream.Seek(cd + bsph * 44, IO.SeekOrigin.Begin)
                bout3.Write(pp2)
            Next

            '###################################################
            ' Change Model Lightmap Resource IDs Based on Tags #
            '###################################################
            bin3.BaseStream.Seek(bsp.Offset(c) + NewOffset + jmadoff + 8, IO.SeekOrigin.Begin)
            ' The pointer at +8, followed by the reflexives at +128 and +64 of the structures it
            ' reaches, leads to 56-byte entries whose int32 at +12 is moved by NewOffset.
            cd = bin3.ReadInt32() - bsp.Magic(c)
            bin3.BaseStream.Seek(cd + 128, IO.SeekOrigin.Begin)
            yr = bin3.ReadInt32()
            cd = bin3.ReadInt32() - bsp.Magic(c)
            bin3.BaseStream.Seek(cd + 64, IO.SeekOrigin.Begin)
            yr = bin3.ReadInt32()
            cd = bin3.ReadInt32() - bsp.Magic(c)
            For bsph = 0 To yr - 1
                pp3 = bsp.LightMapModelOffset(c)(bsph) + NewOffset
                bout3.BaseStream.Seek(cd + bsph * 56 + 12, IO.SeekOrigin.Begin)
                bout3.Write(pp3)
            Next
        Next
        bout3.Close()
        fs3.Close()

        ' Old metas that hold raw pointers are patched by type. DECR has one at +56 and PRTM one
        ' at +160. jmad lists them 20 bytes apart from a reflexive at +172, and bitm keeps up to
        ' six per 116-byte entry from a reflexive at +68.
        For c = 0 To map.MetaCount - 1
            ProgressBar1.Value = (c / ((map.MetaCount - 1) / 100))
            Application.DoEvents()
            If my.TagType(c) = "DECR" Then
                Dim fsd As IO.FileStream
                Dim bind As IO.BinaryReader
                Dim boutd As IO.BinaryWriter
                Dim u1 As Integer
                Dim hx, zoo As Object
                fsd = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
                bind = New IO.BinaryReader(fsd)
                boutd = New IO.BinaryWriter(fsd)
                bind.BaseStream.Seek(my.Offset(c) + 56 + metastringsize + (metac - 1) * 4 + tagsize - padsize, IO.SeekOrigin.Begin)
                u1 = bind.ReadInt32()
                ' NewOffset is added because the raw from the first model offset onward moved by
                ' that amount.
                u1 = u1 + NewOffset
                boutd.BaseStream.Seek(my.Offset(c) + 56 + metastringsize + (metac - 1) * 4 + tagsize - padsize, IO.SeekOrigin.Begin)
                ' When Hex gives eight digits, the leading digit is what goes to HEX_2_BIN. That
                ' digit contains the top two bits where the &H40000000 to &HC0000000 flags are
                ' stored.
                hx = Hex(u1)
                If Len(hx) <> 8 Then
                    hx = Mid(hx, 9, 1)
                Else
                    hx = Mid(hx, 1, 1)
                End If
                zoo = Mid(HEX_2_BIN(hx), 1, 2)
                If Val(zoo) = 0 Then boutd.Write(u1) 'no file relation
                boutd.Close()
                fsd.Close()
            End If
            If my.TagType(c) = "PRTM" Then
                Dim fsd As IO.FileStream
                Dim bind As IO.BinaryReader
                Dim boutd As IO.BinaryWriter
                Dim u2 As Integer
                Dim hx, zoo As Object
                fsd = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
                bind = New IO.BinaryReader(fsd)
                boutd = New IO.BinaryWriter(fsd)
                bind.BaseStream.Seek(my.Offset(c) + 160 + metastringsize + (metac - 1) * 4 + tagsize - padsize, IO.SeekOrigin.Begin)
                u2 = bind.ReadInt32()
                u2 = u2 + NewOffset
                boutd.BaseStream.Seek(my.Offset(c) + 160 + metastringsize + (metac - 1) * 4 + tagsize - padsize, IO.SeekOrigin.Begin)
                hx = Hex(u2)
                If Len(hx) <> 8 Then
                    hx = Mid(hx, 9, 1)
                Else
                    hx = Mid(hx, 1, 1)
                End If
                zoo = Mid(HEX_2_BIN(hx), 1, 2)
                If Val(zoo) = 0 Then boutd.Write(u2) 'no file relation
                boutd.Close()
                fsd.Close()
            End If
            If my.TagType(c) = "jmad" Then
                Dim fsd As IO.FileStream
                Dim bind As IO.BinaryReader
                Dim boutd As IO.BinaryWriter
                Dim jcount, jstart, ia As Object
                Dim omo As Integer
                Dim hx, zoo As Object
                fsd = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
                bind = New IO.BinaryReader(fsd)
                boutd = New IO.BinaryWriter(fsd)
                bind.BaseStream.Seek(my.Offset(c) + 172 + metastringsize + (metac - 1) * 4 + tagsize - padsize, IO.SeekOrigin.Begin)
                jcount = bind.ReadInt32()
                ' Subtracting SecondaryMagic turns the reflexive pointer back into a file offset.
                jstart = bind.ReadInt32() - map.SecondaryMagic
                For ia = 0 To jcount - 1
                    bind.BaseStream.Seek(jstart + 8 + ia * 20, IO.SeekOrigin.Begin)
                    omo = bind.ReadInt32()
                    omo = omo + NewOffset
                    boutd.BaseStream.Seek(jstart + 8 + ia * 20, IO.SeekOrigin.Begin)
                    hx = Hex(omo)
                    If Len(hx) <> 8 Then
                        hx = Mid(hx, 9, 1)
                    Else
                        hx = Mid(hx, 1, 1)
                    End If
                    zoo = Mid(HEX_2_BIN(hx), 1, 2)
                    If Val(zoo) = 0 Then boutd.Write(omo) 'no file relation
                Next
                boutd.Close()
                fsd.Close()
            End If
            If my.TagType(c) = "bitm" Then
                Dim fsd As IO.FileStream
                Dim bind As IO.BinaryReader
                Dim boutd As IO.BinaryWriter
                Dim bcount, bstart, kw, kx As Object
                Dim la As Integer
                Dim hx, zoo As Object
                fsd = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
                bind = New IO.BinaryReader(fsd)
                boutd = New IO.BinaryWriter(fsd)
                bind.BaseStream.Seek(my.Offset(c) + 68 + metastringsize + (metac - 1) * 4 + tagsize - padsize, IO.SeekOrigin.Begin)
                bcount = bind.ReadInt32()
                bstart = bind.ReadInt32() - map.SecondaryMagic
                For kw = 0 To bcount - 1
                    For kx = 0 To 5
                        bind.BaseStream.Seek(bstart + 116 * kw + 28 + kx * 4, IO.SeekOrigin.Begin)
                        la = bind.ReadInt32()
                        If la = -1 Then
                            Exit For
                        End If
                        ' bitm raw pointers move by the meta shift minus rawoff, not by the
                        ' NewOffset used for the other types.
                        la = la + (metastringsize + (metac - 1) * 4 + tagsize - padsize - rawoff)
                        boutd.BaseStream.Seek(bstart + 116 * kw + 28 + kx * 4, IO.SeekOrigin.Begin)
                        hx = Hex(la)
                        If Len(hx) <> 8 Then
                            hx = Mid(hx, 9, 1)
                        Else
                            hx = Mid(hx, 1, 1)
                        End If
                        zoo = Mid(HEX_2_BIN(hx), 1, 2)
                        If Val(zoo) = 0 Then boutd.Write(la) 'no file relation
                    Next
                Next
                bind.Close()
                fsd.Close()
            End If
        Next
        ' map.Open is set to True while the Open button's Click handler runs and is set back to
        ' False before the message is shown.
        map.Open = True
        Open.PerformClick()
        map.Open = False
        MsgBox("Done")
    End Sub

End Class
