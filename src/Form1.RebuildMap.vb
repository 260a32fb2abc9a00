' Rebuilds the map file named by OpenFileDialog1 in place, using metas exported to a folder tree.
' A depth-first walk collects the .meta and .sbsp files of every subfolder below the chosen
' folder. Names containing [matg], [sncl], [spk!], [scnr] or [sky ] (each with .meta) take slots 0
' to 4, other files are appended, and the root's [ugh!] meta goes last. The map is then rewritten
' in stages, reopening the file each time: the tail after the tag index, the name table and the
' name index is shifted to fit the new counts, and the metas are written back to back and patched
' from their .data and .rawd text files. Finally the file is padded, header values are updated,
' the map is reopened through the Open button and bitm values are shifted.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Tools Menu"

#Region "[03]Rebuilder (and include script sources (expiremental)"
    ''' <summary>
    ''' Every offset below is taken from map, my and item as they describe the loaded map, and
    ''' several map fields are updated in place so later stages see the new layout; cancelling the
    ''' folder picker leaves the file untouched.
    ''' </summary>
    Private Sub RebuildMap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RebuildMap.Click
        If FolderBrowserDialog1.ShowDialog = DialogResult.Cancel Then Exit Sub

        ' Per-slot tables: index i of every table describes the same meta, and each holds up to
        ' 100001 entries.
        Dim tagref(100000) As String
        Dim FileSize(100000) As Integer
        Dim tagtype(100000) As String
        Dim TagTypeBinary(100000) As Integer
        Dim datatableoffset(100000)() As Byte
        Dim Filetableoffset(100000) As Integer
        Dim tooutput(100000)() As String
        Dim slen(100000) As Integer
        Dim offsetoftag(100000) As Integer
        ' Collected meta paths in rebuild order; slots 0 to 4 are filled by name match and the
        ' rest from 5 upward.
        Dim MetafileSecond(100000) As String

        '***REBUILD START
        Dim i As Object
        Dim iter As Object
        ' iter counts used slots and starts at 5 so the five fixed slots stay reserved; after the
        ' walk it is the new tag count.
        iter = 5
        Dim directoryselect As Object = FolderBrowserDialog1.SelectedPath
        'directory stuff
        Dim Metafile As String()
        Dim fileindex As Object

        ' These form a stack with one entry per folder depth (tempiter1): the index of the next
        ' child folder to visit, and whether that folder's metas were already collected.
        Dim TempDirectoryCount(1000) As Object
        Dim TempLoopStatus1(1000) As Object  'use for following while loop
        Dim tempiter1 As Object = 0

        TempDirectoryCount(tempiter1) = 0
        TempLoopStatus1(tempiter1) = 0
        rebuildinfo.Text = "Finding Metas"
        Application.DoEvents()
        Do
            Dim CurrentLocation As Object
            Dim CurrentLocation2 As Object
            Dim CurrentLocation3 As Object
            Dim CurrentLocation4 As Object
            Dim TempDirectoryContents As String()

            ' Both lists are reread on every pass, for whichever folder directoryselect points at
            ' now.
            Metafile = System.IO.Directory.GetFiles(directoryselect, "*.meta")
            ' Structure BSPs are exported as .sbsp and take their slots like the metas.
            Metafile = Metafile.Concat(System.IO.Directory.GetFiles(directoryselect, "*.sbsp")).ToArray()
            TempDirectoryContents = System.IO.Directory.GetDirectories(directoryselect)

#Region "Meta Stuff"
            ' Metas are collected once per folder, on the first pass into it; the chosen root
            ' (depth 0) is skipped, so its files are searched only for the [ugh!] meta.
            If ((TempLoopStatus1(tempiter1) = 0) And (tempiter1 <> 0)) Then
                For fileindex = 0 To Metafile.Length - 1
                    Dim TempVariable As Object = Metafile(fileindex).IndexOf("[matg].meta")
                    CurrentLocation = Metafile(fileindex).IndexOf("[sncl].meta")
                    CurrentLocation2 = Metafile(fileindex).IndexOf("[spk!].meta")
                    CurrentLocation3 = Metafile(fileindex).IndexOf("[scnr].meta")
                    CurrentLocation4 = Metafile(fileindex).IndexOf("[sky ].meta")

                    ' A path matching none of the five names takes the next free slot; a match
                    ' overwrites its fixed slot, so if two files match one name the later one
                    ' wins. Example: a path containing [scnr].meta lands in slot 3.
                    If ((TempVariable < 0) And (CurrentLocation < 0) And (CurrentLocation2 < 0) And (CurrentLocation3 < 0) And (CurrentLocation4 < 0)) Then
                        MetafileSecond(iter) = Metafile(fileindex)
                        iter = iter + 1
                    Else
                        If (TempVariable > -1) Then
                            MetafileSecond(0) = Metafile(fileindex)
                        End If
                        If (CurrentLocation > -1) Then
                            MetafileSecond(1) = Metafile(fileindex)
                        End If
                        If (CurrentLocation2 > -1) Then
                            MetafileSecond(2) = Metafile(fileindex)
                        End If
                        If (CurrentLocation3 > -1) Then
                            MetafileSecond(3) = Metafile(fileindex)
                        End If
                        If (CurrentLocation4 > -1) Then
                            MetafileSecond(4) = Metafile(fileindex)
                        End If
                    End If
                Next fileindex
                TempLoopStatus1(tempiter1) = 1 'prevents setting metafile and stuff again, after meta has been renamed
            End If


            ' Equality means every child of this folder has been visited, including a leaf with no
            ' children (0 = 0).
            If (TempDirectoryCount(tempiter1) = TempDirectoryContents.Length) Then
                If (tempiter1 = 0) Then
                    ' Back at the root after the whole walk: the first root file matching
                    ' *[ugh!].meta becomes the final slot and the walk ends.
                    Metafile = System.IO.Directory.GetFiles(FolderBrowserDialog1.SelectedPath, "*[ugh!].meta")
                    MetafileSecond(iter) = Metafile(0)
                    iter = iter + 1
                    Exit Do
                Else
                    Dim mystr As String = directoryselect
                    ' Climbing keeps the text before the last separator, since the 0-based index
                    ' equals the count of characters to keep: C:\a\b gives 4 and C:\a. The
                    ' parent's counter then moves to its next child.
                    Dim myloc As Object = mystr.LastIndexOf(Path.DirectorySeparatorChar)
                    directoryselect = Mid(mystr, 1, myloc)
                    tempiter1 = tempiter1 - 1
                    TempDirectoryCount(tempiter1) += 1
                End If
            Else
                If (TempDirectoryContents.Length <> 0) Then
                    ' Descend into the next unvisited child and start a fresh stack entry for it.
                    directoryselect = TempDirectoryContents(TempDirectoryCount(tempiter1))
                    tempiter1 = tempiter1 + 1
                    TempDirectoryCount(tempiter1) = 0
                    TempLoopStatus1(tempiter1) = 0
                End If
            End If
#End Region

        Loop

        Dim Reader As FileStream
        Dim LoadVar As Object
        Reader = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
        Dim scripts As BinaryReader = New BinaryReader(Reader)
        ' LoadVar is the byte count from the end of the old tag index (MetaCount entries of 16
        ' bytes) to the end of the file.
        LoadVar = map.FileSize - (map.TagsOffset + (map.MetaCount * 16))
        Dim metadata((LoadVar - 1)) As Byte
        scripts.BaseStream.Seek((map.TagsOffset + (map.MetaCount * 16)), SeekOrigin.Begin)
        metadata = scripts.ReadBytes(LoadVar)

        Dim rdsc1 As BinaryWriter = New BinaryWriter(Reader)
        ' The tail is rewritten after room for iter entries; e.g. 100 old tags and 120 new move it
        ' 320 bytes later. Reader and writer share one FileStream, so they share one position.
        rdsc1.BaseStream.Seek(map.TagsOffset + (iter * 16), SeekOrigin.Begin)
        rdsc1.BaseStream.Write(metadata, 0, metadata.Length)

        Dim newtagcount As Integer
        newtagcount = iter
        ' The new tag count goes to IndexOffset+24 and to header offset 704.
        rdsc1.BaseStream.Seek(map.IndexOffset + 24, SeekOrigin.Begin)
        rdsc1.Write(newtagcount)
        rdsc1.BaseStream.Seek(704, SeekOrigin.Begin)
        rdsc1.Write(newtagcount)

        Dim meta2start As Integer
        ' MetaStart moves by the tag-index size change, 16 bytes per tag, and is kept in map so
        ' the meta writes land after the new index.
        meta2start = (map.MetaStart - (map.MetaCount * 16)) + (iter * 16)
        rdsc1.BaseStream.Seek(20, SeekOrigin.Begin)
        rdsc1.Write(meta2start)
        map.MetaStart = meta2start

        scripts.Close()
        Reader.Close()

#Region "Data file info"

#Region "Read Data files and find footers"
        '*****READ DATA FILES AND FIND THEIR INFO
        rebuildinfo.Text = "Read Data Files"

        Dim FileTotalOffset As Object
        Dim ItemReadArray() As Byte
        FileTotalOffset = 0

        ' Loads each collected meta in slot order: its raw bytes, its size and the records of its
        ' .data file.
        For i = 0 To iter - 1
            ' Scales i to 0..100; e.g. iter 51 and i 25 give 25 / 0.5 = 50. The same scaling is
            ' used in each progress loop below.
            ProgressBar1.Value = i / ((iter - 1) / 100)
            Application.DoEvents()

            'get file, get it's size, and dump it in to array
            Dim BinaryFile As FileStream
            Dim binaryfileread As BinaryReader
            BinaryFile = New FileStream(MetafileSecond(i), FileMode.Open)
            binaryfileread = New BinaryReader(BinaryFile)
            FileSize(i) = BinaryFile.Length
            ReDim ItemReadArray((BinaryFile.Length - 1))
            datatableoffset(i) = ItemReadArray
            binaryfileread.BaseStream.Seek(0, SeekOrigin.Begin)
            datatableoffset(i) = binaryfileread.ReadBytes(BinaryFile.Length)
            binaryfileread.Close()
            BinaryFile.Close()

            'open data file, this is the ASCII info
            BinaryFile = New FileStream(MetafileSecond(i) + ".data", FileMode.Open)
            Dim ReadStream As StreamReader = New StreamReader(BinaryFile)

            Dim dataline As Object = ReadStream.ReadLine
            ' The .data file's first line holds the tag name from its tenth character on; the
            ' second holds the four-character class at characters 9 to 12.
            tagref(i) = CStr(Mid(dataline, 10, Len(dataline)))
            dataline = ReadStream.ReadLine

            tagtype(i) = Mid(dataline, 9, 4)
            Dim fourcc32 As Integer = 0

            ' Idents step by 65537 from Ident(0), but from slot 3 the formula equals (i+1)*65537 -
            ' 1: slot 2 gets +131074, slot 3 +262147, slot 4 +327684.
            If i < 3 Then
                fourcc32 = CInt(my.Ident(0) + (i * 65537))
            ElseIf i >= 3 Then
                fourcc32 = CInt(my.Ident(0) + ((i - 1) * 65537) + 131073)
            End If
            TagTypeBinary(i) = fourcc32

            slen(i) = 0

            ' offsetoftag is the meta's place in the packed meta area, the sum of all earlier slot
            ' sizes, matching the order the metas are written in later.
            offsetoftag(i) = CInt(FileTotalOffset)
            FileTotalOffset = FileTotalOffset + FileSize(i)

            'read the data file
            Dim outputline As Object
            ' Each remaining line up to the first blank line or end of file is kept as a record
            ' for the patch pass; slen counts them.
            Do
                outputline = ReadStream.ReadLine
                If ((outputline = Nothing) Or (outputline = "")) Then
                    Exit Do
                End If
                ReDim Preserve tooutput(i)(slen(i))
                tooutput(i)(slen(i)) = outputline
                slen(i) += 1
            Loop
            ReadStream.Close()
            BinaryFile.Close()
        Next i
#End Region


#Region "Write file names as strings"
        '*****open file for writing the file info
        '//write into the file table
        Dim FileTotalOffset5 As Object
        Dim data5array() As Byte
        Dim offsetcount As Integer

        Reader = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
        Dim rdsb2 As BinaryReader = New BinaryReader(Reader)
        Dim rdsc2 As BinaryWriter = New BinaryWriter(Reader)
        Dim rdst As StreamWriter = New StreamWriter(Reader)

        ' Everything after the old name table is saved first, since the new names are written over
        ' its start.
        FileTotalOffset5 = (map.FileSize - (map.FileTableOffset + map.FileTableSize))
        ReDim data5array(FileTotalOffset5 - 1)


        rdsb2.BaseStream.Seek(map.FileTableOffset + map.FileTableSize, SeekOrigin.Begin)
        data5array = rdsb2.ReadBytes(FileTotalOffset5)

        rdsb2.Close()
        Reader.Close()


        offsetcount = 0
        rebuildinfo.Text = "Write Meta Names"
        For i = 0 To iter - 1
            ' Each name is written at the running offset with a zero terminator; Filetableoffset
            ' keeps its start, and offsetcount adds its length with the terminator, ending as the
            ' new name-table size.
            Dim rdsf2 As FileStream = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
            Dim rdst2 As StreamWriter = New StreamWriter(rdsf2)

            ProgressBar1.Value = i / ((iter - 1) / 100)
            Application.DoEvents()

            Filetableoffset(i) = offsetcount
            rdst2.BaseStream.Seek(map.FileTableOffset + offsetcount, SeekOrigin.Begin)
            Dim FilterName As String = tagref(i) + Chr(0)
            rdst2.Write(FilterName)
            offsetcount = offsetcount + (Len(FilterName))
            rdst2.Close()
            rdsf2.Close()
        Next i

        Reader = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
        rdsc2 = New BinaryWriter(Reader)
        rdsb2 = New BinaryReader(Reader)

        ' The saved tail goes back right after the new table, so all behind it moves by
        ' offsetcount - FileTableSize bytes.
        rdsc2.BaseStream.Seek(map.FileTableOffset + (offsetcount), SeekOrigin.Begin)
        rdsc2.BaseStream.Write(data5array, 0, data5array.Length)


        ' FilesIndex lay in that tail, so it moves by the same amount.
        map.FilesIndex = (map.FilesIndex - map.FileTableSize) + offsetcount

        ' Bytes after the old name index (FileCount entries of 4) are moved to follow the new one
        ' of iter entries. They are read before the new index is written over their start.
        FileTotalOffset5 = (map.FileSize - (map.FilesIndex + (map.FileCount * 4)))
        ReDim data5array(FileTotalOffset5 - 1)
        rdsb2.BaseStream.Seek(map.FilesIndex + (map.FileCount * 4), SeekOrigin.Begin)
        data5array = rdsb2.ReadBytes(FileTotalOffset5)

        rdsc2.BaseStream.Seek(map.FilesIndex, SeekOrigin.Begin)
        ' The new name index holds one 4-byte offset into the name table per slot.
        For i = 0 To iter - 1
            ProgressBar1.Value = i / ((iter - 1) / 100)
            Application.DoEvents()
            rdsc2.Write(Filetableoffset(i))
        Next i

        rdsc2.BaseStream.Seek((map.FilesIndex + (iter * 4)), SeekOrigin.Begin)
        rdsc2.BaseStream.Write(data5array, 0, data5array.Length)

        Dim FileNameIndexChange As Integer
        ' IndexOffset moves by the name table's change plus 4 bytes per added name-index entry;
        ' e.g. FileTableSize 1000, offsetcount 1200, 100 old and 120 new files give +200 + 80 =
        ' +280. Header offset 16 receives it.
        FileNameIndexChange = (map.IndexOffset - map.FileTableSize) + offsetcount - (map.FileCount * 4) + (iter * 4)
        rdsc2.BaseStream.Seek(16, SeekOrigin.Begin)
        rdsc2.Write(FileNameIndexChange)
        map.IndexOffset = FileNameIndexChange

        rdsc2.BaseStream.Seek(map.IndexOffset + 12, SeekOrigin.Begin)
        ' The ident of slot 3 is stored at IndexOffset+12.
        rdsc2.Write(TagTypeBinary(3))

        Dim filetableinfoaddition As Integer
        filetableinfoaddition = offsetcount
        ' Header offsets 712 and 716 receive the new name-table size and the new name-index
        ' position.
        rdsc2.BaseStream.Seek(712, SeekOrigin.Begin)
        rdsc2.Write(filetableinfoaddition)

        rdsc2.BaseStream.Seek(716, SeekOrigin.Begin)
        rdsc2.Write(map.FilesIndex)

        rdsb2.Close()
        Reader.Close()

        ' SecondaryMagic absorbs all three size changes (name table, tag index at 16 bytes per
        ' tag, name index at 4); it is added to file positions below to form the addresses stored
        ' in the map.
        map.SecondaryMagic = ((map.SecondaryMagic - map.FileTableSize) + offsetcount) - (map.MetaCount * 16) + (iter * 16) - (map.FileCount * 4) + (iter * 4)

#End Region

#End Region

        '*****open the meta now
        rebuildinfo.Text = "Writing Metas"
        ' The import arrays hold one meta's Reflexive records at a time, restarted through
        ' import.Count; the mode step reads entry 2 of the current meta.
        ReDim import.Location(10000)
        ReDim import.Translation(10000)
        ReDim import.PacketCount(10000)
        ReDim import.TranslationMinusOffset(10000)
        Dim FileAddCount2 As Object = 0
        Dim NewAddCount As Object
        Dim j As Object
        For i = 0 To iter - 1
            ProgressBar1.Value = i / ((iter - 1) / 100)
            Application.DoEvents()


            ' NewAddCount is this meta's new file position: the new meta area start plus the sizes
            ' of slots already written.
            NewAddCount = (map.IndexOffset + map.MetaStart) + FileAddCount2
            'open files
            Dim matgfile As FileStream
            matgfile = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
            Dim matgbinaryreader As BinaryWriter
            matgbinaryreader = New BinaryWriter(matgfile)
            matgbinaryreader.BaseStream.Seek(NewAddCount, SeekOrigin.Begin)
            ' Overwrite existing bytes
            matgbinaryreader.BaseStream.Write(datatableoffset(i), 0, FileSize(i))

            ' Tag index entry for slot i, 16 bytes per slot after the shifted index start: class
            ' characters in reverse order, ident, address, size.
            matgbinaryreader.BaseStream.Seek(((map.TagsOffset - map.FileTableSize + offsetcount - (map.FileCount * 4)) + (iter * 4)) + (i * 16), SeekOrigin.Begin)
            Dim tagtypebinary1 As Byte
            tagtypebinary1 = Val(Asc(Mid(tagtype(i), 4, 1)))
            matgbinaryreader.Write(tagtypebinary1)
            tagtypebinary1 = Val(Asc(Mid(tagtype(i), 3, 1)))
            matgbinaryreader.Write(tagtypebinary1)
            tagtypebinary1 = Val(Asc(Mid(tagtype(i), 2, 1)))
            matgbinaryreader.Write(tagtypebinary1)
            tagtypebinary1 = Val(Asc(Mid(tagtype(i), 1, 1)))
            matgbinaryreader.Write(tagtypebinary1)

            matgbinaryreader.Write(TagTypeBinary(i))

            Dim tagaddstart As Integer
            tagaddstart = (NewAddCount + (map.SecondaryMagic))
            ' Metas of class ltmp or sbsp get address 0 instead of NewAddCount + SecondaryMagic.
            If ((tagtype(i) = "ltmp") Or (tagtype(i) = "sbsp")) Then
                tagaddstart = 0
            End If
            matgbinaryreader.Write(tagaddstart)
            matgbinaryreader.Write(FileSize(i))
            import.Count = 0
            ' Each record patches this meta in the file at NewAddCount plus an offset named in the
            ' record.
            For j = 0 To (slen(i) - 1)
                Dim firstpos As Object
                firstpos = tooutput(i)(j)
                If (Mid(firstpos, 1, 12) = "TagReference") Then
                    'get offset and pathname
                    Dim matchval As String = Mid(firstpos, 14, (Len(firstpos) - 13))
                    Dim TagOffsetString As Object = Mid(matchval, 1, InStr(matchval, "|") - 1)
                    Dim OffsetToFind As String = Mid(matchval, InStr(matchval, "|") + 1, (Len(matchval) - InStr(matchval, "|")) + 2)
                    Dim ClassToFind As String = Mid(OffsetToFind, InStr(OffsetToFind, "|") + 1, (Len(OffsetToFind) - InStr(OffsetToFind, "|") + 2))
                    OffsetToFind = Mid(OffsetToFind, 1, InStr(OffsetToFind, "|") - 1)
                    Dim temp1, temp3
                    ' A reference to the meta itself gets its own ident without a search.
                    If ((OffsetToFind = tagref(i)) And (ClassToFind = tagtype(i))) Then
                        matgbinaryreader.Seek((NewAddCount + TagOffsetString), SeekOrigin.Begin)
                        matgbinaryreader.Write(TagTypeBinary(i))
                    Else
                        temp1 = 0
                        temp3 = -1
                        ' All slots are scanned on trimmed class and name; an exact match writes
                        ' its ident and stops, else on the last pass the last slot of that class
                        ' seen is used (slots 7 and 12 being bitm gives slot 12). With no slot of
                        ' the class the field keeps its bytes.
                        For temp1 = 0 To ((iter) - 1)
                            If (Trim(tagtype(temp1)) = Trim(ClassToFind)) Then
                                If (Trim(OffsetToFind) = Trim(tagref(temp1))) Then
                                    ' ITs perfect, change it and win
                                    matgbinaryreader.Seek((NewAddCount + TagOffsetString), SeekOrigin.Begin)
                                    matgbinaryreader.Write(TagTypeBinary(temp1))
                                    Exit For
                                Else
                                    temp3 = temp1
                                End If
                            End If

                            If (temp1 = ((iter) - 1)) Then
                                If (temp3 <> -1) Then
                                    matgbinaryreader.Seek((NewAddCount + TagOffsetString), SeekOrigin.Begin)
                                    matgbinaryreader.Write(TagTypeBinary(temp3))
                                End If
                            End If

                        Next
                    End If

                End If

                If (Mid(firstpos, 1, 9) = "Reflexive") Then
                    ' After the keyword and separator the record splits on | into: field offset in
                    ' this meta, data offset in the target, element count, class-name, rest.
                    ' Reflexive|40|128|3|bitm-foo|x gives 40, 128, 3, bitm and foo.
                    Dim firstposdos As String = Mid(firstpos, 11, (Len(firstpos) - 10))
                    Dim firstposuno, firstposduo, firstpostrio, firstposquad, firstposquin

                    firstposuno = Mid(firstposdos, 1, (InStr(firstposdos, "|") - 1))
                    firstposduo = Mid(firstposdos, InStr(firstposdos, "|") + 1, (Len(firstposdos) - (InStr(firstposdos, "|"))) + 1)

                    firstpostrio = Mid(firstposduo, InStr(firstposduo, "|") + 1, (Len(firstposduo) - (InStr(firstposduo, "|"))) + 1)
                    firstposduo = Mid(firstposduo, 1, (InStr(firstposduo, "|") - 1))

                    firstposquad = Mid(firstpostrio, InStr(firstpostrio, "|") + 1, (Len(firstpostrio) - (InStr(firstpostrio, "|"))) + 1)
                    firstpostrio = Mid(firstpostrio, 1, (InStr(firstpostrio, "|") - 1))

                    firstposquin = Mid(firstposquad, InStr(firstposquad, "|") + 1, (Len(firstposquad) - (InStr(firstposquad, "|"))) + 1)
                    firstposquad = Mid(firstposquad, 1, (InStr(firstposquad, "|") - 1))

                    ' The fourth field splits at its first -, class before it and tag name after
                    ' it.
                    Dim refname As Object = Mid(firstposquad, InStr(firstposquad, "-") + 1, (Len(firstposquad) - (InStr(firstposquad, "-"))) + 1)
                    firstposquad = Mid(firstposquad, 1, (InStr(firstposquad, "-") - 1))

                    Dim refpointer As Integer = 0
                    Dim temp1 As Object
                    ' The pointer is the target's new position plus the data offset, plus
                    ' SecondaryMagic; unmatched stays 0. With foo at offsetoftag 5000 it is
                    ' IndexOffset + MetaStart + 5000 + 128 + SecondaryMagic.
                    If ((refname = tagref(i)) And (firstposquad = tagtype(i))) Then
                        refpointer = (NewAddCount + firstposduo) + map.SecondaryMagic
                    Else
                        For temp1 = 0 To ((iter) - 1)
                            If ((tagref(temp1) = refname) And (firstposquad = tagtype(temp1))) Then
                                refpointer = ((map.IndexOffset + map.MetaStart + offsetoftag(temp1)) + firstposduo) + map.SecondaryMagic
                                Exit For
                            End If
                        Next
                    End If

                    ' The pointer goes 4 bytes past the field offset, e.g. at NewAddCount + 44 for
                    ' offset 40.
                    matgbinaryreader.BaseStream.Seek(NewAddCount + firstposuno + 4, SeekOrigin.Begin)
                    matgbinaryreader.Write(refpointer)

                    ' Records are kept in file order, so index 2 is this meta's third Reflexive
                    ' record.
                    import.Location(import.Count) = firstposuno
                    import.TranslationMinusOffset(import.Count) = firstposduo
                    import.PacketCount(import.Count) = firstpostrio
                    import.Count = import.Count + 1


                End If

                ' Record "ScriptReference|name|offset", where the name is everything before the
                ' last "|". A match writes its item index, a zero byte and the name length. No
                ' match writes index 1 and length 7, and with ItemCount 0 nothing is written.
                If (Mid(firstpos, 1, 15) = "ScriptReference") Then
                    Dim scriptref, temp5, temp4 As String
                    Dim temp3 As Integer
                    Dim temp1 As Short
                    Dim temp2, namelength As Byte
                    Dim defaultindex As Short
                    Dim defaultlength, defaultzero As Byte
                    scriptref = Mid(firstpos, 17, (Len(firstpos) - 16))
                    ' LastIndexOf is 0-based, so taking that many characters keeps all before the
                    ' last |, and starting 2 past it takes the rest; a|b|12 gives name a|b and
                    ' offset 12.
                    temp5 = Mid(scriptref, 1, scriptref.LastIndexOf("|"))
                    temp4 = Mid(scriptref, scriptref.LastIndexOf("|") + 2, Len(scriptref) - scriptref.LastIndexOf("|") + 1)
                    temp3 = Convert.ToInt64(temp4)
                    Dim temp1x As Object
                    ' Names are compared exactly with item.itemname; the default is written only
                    ' when the last item is reached without an earlier match.
                    For temp1x = 0 To map.ItemCount - 1
                        If (temp5 = item.itemname(temp1x)) Then
                            temp1 = temp1x
                            matgbinaryreader.Seek(NewAddCount + temp3, SeekOrigin.Begin)
                            matgbinaryreader.Write(temp1)

                            namelength = Len(item.itemname(temp1x))
                            temp2 = 0
                            matgbinaryreader.Write(temp2)
                            matgbinaryreader.Write(namelength)

                            Exit For
                        End If
                        If (temp1x = map.ItemCount - 1) Then
                            defaultindex = 1
                            matgbinaryreader.Seek(NewAddCount + temp3, SeekOrigin.Begin)
                            matgbinaryreader.Write(defaultindex)

                            defaultlength = 7
                            defaultzero = 0
                            matgbinaryreader.Write(defaultzero)
                            matgbinaryreader.Write(defaultlength)

                        End If
                    Next

                End If

            Next j

            matgbinaryreader.Close()
            matgfile.Close()

            ' For mode metas the matching .rawd text file gives one line per element of the meta's
            ' third reflexive.
            If (tagtype(i) = "mode") Then
                Dim a1(500), a2(500), a3(500) As Integer
                Dim file_num As FileStream
                Dim temp1 As Object
                Dim temp2 As String
                file_num = New FileStream(MetafileSecond(i) + ".rawd", FileMode.Open)
                Dim rawd As StreamReader = New StreamReader(file_num)
                temp1 = 0
                rawd.ReadLine()
                Dim count1 As Object = rawd.ReadLine()
                ' temp1 is the single digit at character 10 of the second line, the fallback flag
                ' below.
                temp1 = Val(Mid(count1, 10, 1))
                temp2 = ""
                Dim total As Object = 0
                Dim i1 As Object = 0
                ' Lines a|b|c are read until end of file, a blank line or a line with no |; b goes
                ' to a2 and c to a3 through Val, so non-numeric text gives 0. Example: 5|4660|2
                ' gives b 4660 and c 2.
                Do
                    temp2 = rawd.ReadLine
                    If (temp2 <> Nothing) Then
                        If (temp2 <> "" And temp2.IndexOf("|") <> -1) Then
                            a1(i1) = Val(Mid(temp2, 1, temp2.IndexOf("|")))
                            total += a1(i1)
                            a2(i1) = Val(Mid(temp2, temp2.IndexOf("|") + 2, (Len(temp2) - temp2.IndexOf("|")) + 2))
                            Dim b4 As Object
                            b4 = Mid(temp2, temp2.IndexOf("|") + 2, (Len(temp2) - temp2.IndexOf("|")) + 2)
                            a2(i1) = Val(Mid(b4, 1, b4.IndexOf("|")))
                            a3(i1) = Val(Mid(b4, b4.IndexOf("|") + 2, (Len(b4) - b4.IndexOf("|")) + 2))
                            i1 += 1
                        Else
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Loop

                rawd.Close()
                file_num.Close()
                file_num = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
                Dim rawwriter As Object
                rawwriter = New BinaryWriter(file_num)
                Dim i5 As Object
                ' For each 92-byte element of reflexive 2, the value at +56 gets b with its top
                ' two bits set from its own line's c. When that c is not 1 to 3, the line-2
                ' digit is used instead: b = &H1234 with flag 2 gives &H80001234.
                For i5 = 0 To (import.PacketCount(2) - 1)
                    ' Elements lie 92 bytes apart from the third reflexive's data offset in this
                    ' meta, so line k of the .rawd patches element k.
                    rawwriter.Seek((((NewAddCount + import.TranslationMinusOffset(2)) + (i5 * 92)) + 56), SeekOrigin.Begin)
                    Dim a5 As Integer = a2(i5)
                    Dim a6 As Object = a5
                    If (a3(i5) = 1) Then
                        a6 = a5 Or &H40000000
                    ElseIf (a3(i5) = 2) Then
                        a6 = a5 Or &H80000000
                    ElseIf (a3(i5) = 3) Then
                        a6 = a5 Or &HC0000000
                    Else
                        ' When neither c nor the line-2 digit is 1 to 3, b is written unchanged.
                        If (temp1 = 1) Then
                            a6 = a5 Or &H40000000
                        ElseIf (temp1 = 2) Then
                            a6 = a5 Or &H80000000
                        ElseIf (temp1 = 3) Then
                            a6 = a5 Or &HC0000000
                        End If
                    End If
                    ' rawwriter is late-bound, so Write picks its overload from a6's runtime type;
                    ' a5 and every Or result here are Integers, giving 4 bytes.
                    rawwriter.Write(a6)
                Next

                rawwriter.Close()
                file_num.Close()
            End If


            'end writing of data file to meta
            FileAddCount2 = FileAddCount2 + FileSize(i)
        Next i

        Reader = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
        Dim ArraySizeTotal As Object
        rdsc2 = New BinaryWriter(Reader)
        rdsb2 = New BinaryReader(Reader)
        Dim newstartoffset As Object
        ' newstartoffset is the byte count after the last meta of the old map, from my.Offset and
        ' my.Size of its last tag.
        newstartoffset = (map.FileSize - (my.Offset(map.MetaCount - 1) + my.Size(map.MetaCount - 1)))
        Dim sizeincrease As Object
        sizeincrease = Reader.Length - map.FileSize
        Dim ResultCalcInt As Object
        ' Growth is rounded up to whole 65536-byte steps, and zeros fill to that step plus
        ' newstartoffset; growth 70000 gives 2 steps and 131072 - 70000 = 61072 zero bytes plus
        ' newstartoffset.
        ResultCalcInt = Math.Ceiling((sizeincrease / (65536)))
        ArraySizeTotal = ((ResultCalcInt * 65536) - sizeincrease) + newstartoffset
        Dim ScenarioOffsets(ArraySizeTotal - 1) As Byte
        rdsc2.BaseStream.Seek(Reader.Length, SeekOrigin.Begin)
        rdsc2.BaseStream.Write(ScenarioOffsets, 0, ScenarioOffsets.Length)

        Dim headervalue As Integer
        ' Header values at offsets 8, 24 and 28 each grow by the rounded step total, 131072 in
        ' that example.
        headervalue = map.FileSize + (ResultCalcInt * 65536)
        rdsc2.BaseStream.Seek(8, SeekOrigin.Begin)
        rdsc2.Write(headervalue)

        headervalue = map.MetaSize + (ResultCalcInt * 65536)
        rdsc2.BaseStream.Seek(24, SeekOrigin.Begin)
        rdsc2.Write(headervalue)

        headervalue = map.CombinedSize + (ResultCalcInt * 65536)
        rdsc2.BaseStream.Seek(28, SeekOrigin.Begin)
        rdsc2.Write(headervalue)

        rdsb2.BaseStream.Seek(344, SeekOrigin.Begin)
        Dim header344 As Integer
        ' The value at header offset 344 moves by the name-table and name-index changes, like
        ' IndexOffset.
        header344 = (rdsb2.ReadInt32 - map.FileTableSize + offsetcount - (map.FileCount * 4)) + (iter * 4)

        rdsc2.BaseStream.Seek(344, SeekOrigin.Begin)
        rdsc2.Write(header344)
        rdsc2.Close()
        Reader.Close()


        ' The Open button's handler runs with map.Open True for that call only; the bitm loop then
        ' reads my.TagType and my.Offset.
        map.Open = True
        Open.PerformClick()
        map.Open = False

        Dim tempstring10bi As Object
        Dim tempblah As Object
        ' Runs to MetaCount inclusive. In each bitm meta, offset 68 holds an element count and
        ' offset 72 an address that SecondaryMagic turns back into a file position.
        For i = 0 To map.MetaCount
            If (my.TagType(i) = "bitm") Then
                Dim tempfilestreambitm As FileStream
                Dim BitIreader As BinaryReader
                Dim BitIwriter As BinaryWriter
                tempfilestreambitm = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
                BitIreader = New BinaryReader(tempfilestreambitm)
                BitIwriter = New BinaryWriter(tempfilestreambitm)
                BitIreader.BaseStream.Seek(my.Offset(i) + 68, SeekOrigin.Begin)
                tempstring10bi = BitIreader.ReadInt32

                'insert writing the new values for the bitm
                tempblah = BitIreader.ReadInt32 - map.SecondaryMagic

                Dim i8, i5 As Object
                For i8 = 0 To tempstring10bi - 1
                    For i5 = 0 To 5
                        ' Elements are 116 bytes; up to six 4-byte values at +28 to +48 are read,
                        ' and -1 ends the element early.
                        BitIreader.BaseStream.Seek((tempblah + 116 * i8) + 28 + (i5 * 4), SeekOrigin.Begin)
                        Dim templtmp3 As Integer
                        templtmp3 = BitIreader.ReadInt32
                        If (templtmp3 = -1) Then
                            Exit For
                        End If
                        ' Each value moves by the name-table and name-index changes, the shift
                        ' applied to IndexOffset.
                        templtmp3 = templtmp3 + ((-map.FileTableSize + offsetcount - (map.FileCount * 4)) + (iter * 4))

                        BitIwriter.BaseStream.Seek((tempblah + 116 * i8) + 28 + (i5 * 4), SeekOrigin.Begin)
                        Dim h2xTemp1 As Object
                        Dim h2xTemp2 As Object
                        ' Only the leading digit of an 8-digit hex string is kept; a shorter one
                        ' yields an empty string, since character 9 does not exist. The shifted
                        ' value is written back only when Val of the first two characters of
                        ' HEX_2_BIN's result is 0.
                        h2xTemp1 = Hex(templtmp3)
                        If (Len(h2xTemp1) <> 8) Then
                            h2xTemp1 = Mid(h2xTemp1, 9, 1)
                        Else
                            h2xTemp1 = Mid(h2xTemp1, 1, 1)
                        End If

                        h2xTemp2 = Mid(HEX_2_BIN(h2xTemp1), 1, 2)
                        If (Val(h2xTemp2) = 0) Then
                            BitIwriter.Write(templtmp3)
                        End If
                    Next
                Next

                BitIreader.Close()
                tempfilestreambitm.Close()
            End If


        Next
        MsgBox("Done")

    End Sub

#End Region

#End Region

End Class
