Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Loads one model's geometry from the open map file into h2x.ModelData and the form's
    ''' controls. It reads three count/pointer pairs from the tag at offset. It takes bounding
    ''' ranges from the first chunk, level-of-detail names and the ModelOrder list from the second,
    ''' and each section's raw location, size and source map from the third. A second pass opens the
    ''' map that holds each section, copies its raw bytes, and parses its index strips into triangle
    ''' lists, along with packed positions, UVs and normals. The first reader is closed before the
    ''' per-section readers open, and the summed raw span and the first section's source map go to
    ''' the labels at the end.
    ''' </summary>
    Public Function ModelData(ByVal offset, ByVal xsize)
        Dim writer As BinaryReader
        Dim fs As New FileStream(OpenFileDialog1.FileName, FileMode.Open)
        writer = New BinaryReader(fs)
        Dim x, chunkcount(2), chpointerloc(2), chunkoffset(2), y

        ' chpointerloc holds the positions, relative to offset, of the three (count, pointer)
        ' pairs; each pair is 8 bytes.
        chpointerloc(0) = 20
        chpointerloc(1) = 28
        chpointerloc(2) = 36

        Dim ilist, ipointer, gcounter, ss, current, clone, md, p, sv, stride
        Dim check As Long
        Dim gamombers, ix, iix

        For x = 0 To 2
            writer.BaseStream.Seek(offset + chpointerloc(x), SeekOrigin.Begin)
            chunkcount(x) = writer.ReadInt32()
            ' Stored pointers are shifted by map.SecondaryMagic; subtracting it gives the file
            ' position that the later Seek calls use.
            chunkoffset(x) = writer.ReadInt32() - map.SecondaryMagic
        Next
        ' Each per-section array gets one slot per third-chunk entry; a count of zero gives an
        ' upper bound of -1, an empty array.
        ReDim h2x.ModelData.ExternalMap(chunkcount(2) - 1)
        ReDim h2x.ModelData.RawOffset(chunkcount(2) - 1)
        ReDim h2x.ModelData.RawSize(chunkcount(2) - 1)
        ReDim h2x.ModelData.Indices(chunkcount(2) - 1)
        ReDim h2x.ModelData.IndiceCount(chunkcount(2) - 1)        '*
        ReDim h2x.ModelData.IndiceCount2(chunkcount(2) - 1)
        ReDim h2x.ModelData.FixedIndices(chunkcount(2) - 1)
        ReDim h2x.ModelData.IndiceStart(chunkcount(2) - 1)        '*
        ReDim h2x.ModelData.VerticeCount(chunkcount(2) - 1)       '*
        ReDim h2x.ModelData.UnkCount1(chunkcount(2) - 1)
        ReDim h2x.ModelData.UnkCount2(chunkcount(2) - 1)
        ReDim h2x.ModelData.UnkCount3(chunkcount(2) - 1)
        ReDim h2x.ModelData.InfoBlockCount(chunkcount(2) - 1) '*
        ReDim h2x.ModelData.xyz.X(chunkcount(2) - 1)
        ReDim h2x.ModelData.xyz.Y(chunkcount(2) - 1)
        ReDim h2x.ModelData.xyz.Z(chunkcount(2) - 1)
        ReDim h2x.ModelData.xyz.U(chunkcount(2) - 1)  '*
        ReDim h2x.ModelData.xyz.V(chunkcount(2) - 1)   '*
        ReDim h2x.ModelData.xyz.nX(chunkcount(2) - 1)
        ReDim h2x.ModelData.xyz.nY(chunkcount(2) - 1)
        ReDim h2x.ModelData.xyz.nZ(chunkcount(2) - 1)
        ' The first chunk starts with ten Singles, min/max pairs for X, Y, Z, U and V in that
        ' order, which later scale the packed vertex values.
        writer.BaseStream.Seek(chunkoffset(0), SeekOrigin.Begin)

        h2x.ModelData.MinX = writer.ReadSingle()
        h2x.ModelData.MaxX = writer.ReadSingle()
        h2x.ModelData.MinY = writer.ReadSingle()
        h2x.ModelData.MaxY = writer.ReadSingle()
        h2x.ModelData.MinZ = writer.ReadSingle()
        h2x.ModelData.MaxZ = writer.ReadSingle()
        h2x.ModelData.MinU = writer.ReadSingle()
        h2x.ModelData.MaxU = writer.ReadSingle()
        h2x.ModelData.MinV = writer.ReadSingle()
        h2x.ModelData.MaxV = writer.ReadSingle()

        ReDim h2x.ModelData.LOD(chunkcount(1) - 1), h2x.ModelData.LODCount(chunkcount(1) - 1), h2x.ModelData.LODName(chunkcount(1) - 1)
        ReDim h2x.ModelData.LODName2(chunkcount(1) - 1)
        ListView3.Clear()
        md = 0
        ' ModelOrder starts with 501 slots and grows on demand below; md counts the filled slots.
        ReDim h2x.ModelData.ModelOrder(500)
        For x = 0 To chunkcount(1) - 1
            ' Second-chunk entries are 16 bytes: an Int16 name index, an Int16, two skipped
            ' Int32s, then a pointer to a block holding a second name index and the section
            ' numbers.
            writer.BaseStream.Seek(chunkoffset(1) + (x * 16), SeekOrigin.Begin)
            y = writer.ReadInt16()
            h2x.ModelData.LODName(x) = item.itemname(y)
            ilist = writer.ReadInt16
            y = writer.ReadInt32
            y = writer.ReadInt32
            ipointer = writer.ReadInt32() - map.SecondaryMagic
            writer.BaseStream.Seek(ipointer, SeekOrigin.Begin)
            gamombers = writer.ReadInt16
            ReDim h2x.ModelData.LODName2(x)(0)
            h2x.ModelData.LODName2(x)(0) = item.itemname(gamombers)
            y = writer.ReadInt16
            Dim ggg(4)
            For gcounter = 0 To 4
                ggg(gcounter) = writer.ReadInt16
            Next
            ' Five Int16 section numbers follow; when all five are equal only three LOD slots are
            ' kept, otherwise all five.
            If ggg(0) = ggg(1) And ggg(0) = ggg(2) And ggg(0) = ggg(3) And ggg(0) = ggg(4) Then
                h2x.ModelData.LODCount(x) = 3
            Else
                h2x.ModelData.LODCount(x) = 5
            End If

            ReDim h2x.ModelData.LOD(x)(h2x.ModelData.LODCount(x) - 1)
            For gcounter = 0 To h2x.ModelData.LODCount(x) - 1
                h2x.ModelData.LOD(x)(gcounter) = ggg(gcounter)
                ' Each kept LOD adds a row like "name.subname(2)" and appends its section number
                ' to ModelOrder, so ModelOrder follows row order.
                ListView3.Items.Add(h2x.ModelData.LODName(x) & "." & h2x.ModelData.LODName2(x)(0) & "(" & Trim(Str(gcounter)) & ")")
                ' Growth example: when md reaches 501, past upper bound 500, the array is resized
                ' to upper bound 1002 and keeps its contents.
                If md > UBound(h2x.ModelData.ModelOrder) Then ReDim Preserve h2x.ModelData.ModelOrder(md * 2)
                h2x.ModelData.ModelOrder(md) = ggg(gcounter)
                md = md + 1
            Next
        Next
        ' ss sums consecutive offset differences plus the last size; offsets 1000, 1400 and 2000
        ' with a last size of 300 give 400+600+300 = 1300, the span from the first offset to the
        ' end of the last section when offsets ascend.
        ss = 0
        For x = 0 To chunkcount(2) - 1
            ' Third-chunk entries are 92 bytes, with the vertex count as an Int16 at +4, the raw
            ' pointer at +56 and the raw size at +60.
            writer.BaseStream.Seek(chunkoffset(2) + 4 + (92 * x), SeekOrigin.Begin)


            h2x.ModelData.VerticeCount(x) = writer.ReadInt16
            ReDim h2x.ModelData.xyz.X(x)(h2x.ModelData.VerticeCount(x) - 1)
            ReDim h2x.ModelData.xyz.Y(x)(h2x.ModelData.VerticeCount(x) - 1)
            ReDim h2x.ModelData.xyz.Z(x)(h2x.ModelData.VerticeCount(x) - 1)

            ReDim h2x.ModelData.xyz.U(x)(h2x.ModelData.VerticeCount(x) - 1)
            ReDim h2x.ModelData.xyz.V(x)(h2x.ModelData.VerticeCount(x) - 1)

            ReDim h2x.ModelData.xyz.nX(x)(h2x.ModelData.VerticeCount(x) - 1)
            ReDim h2x.ModelData.xyz.nY(x)(h2x.ModelData.VerticeCount(x) - 1)
            ReDim h2x.ModelData.xyz.nZ(x)(h2x.ModelData.VerticeCount(x) - 1)

            writer.BaseStream.Seek(chunkoffset(2) + (92 * x) + 56, SeekOrigin.Begin)

            ' The top two bits of this Int32 select the map holding the raw data, and the low 30
            ' bits give its offset. A negative value is sign-extended to Long, so Hex gives 16
            ' digits and character 9 is the leading digit of the 32-bit value; an 8-digit string
            ' uses its first character.
            check = writer.ReadInt32
            current = Hex(check)
            If Len(current) <> 8 Then
                current = Mid(current, 9, 1)
            Else
                current = Mid(current, 1, 1)
            End If
            ' The first two characters of HEX_2_BIN's result act as the selector bits: "01", "10"
            ' and "11" give 1, 2 and 3, and "00" means the opened map itself. External is set once
            ' any section lies elsewhere and is not cleared here.
            p = Mid(HEX_2_BIN(current), 1, 2)

            If Val(p) <> 0 Then
                h2x.ModelData.External = True
                If p = "01" Then h2x.ModelData.ExternalMap(x) = 1
                If p = "10" Then h2x.ModelData.ExternalMap(x) = 2
                If p = "11" Then h2x.ModelData.ExternalMap(x) = 3
            Else
                h2x.ModelData.ExternalMap(x) = 0
            End If
            ' Masking with &H3FFFFFFF keeps the low 30 bits, so &H40001000 becomes &H1000 (4096).
            check = check And 1073741823

            h2x.ModelData.RawSize(x) = writer.ReadInt32
            h2x.ModelData.RawOffset(x) = check

            If x > 0 Then ss = ss + (h2x.ModelData.RawOffset(x) - h2x.ModelData.RawOffset(x - 1))
            If x = chunkcount(2) - 1 Then ss = ss + h2x.ModelData.RawSize(x)
        Next

        ' The first reader closes before the per-section pass, which opens a new stream for each
        ' section because sections can live in different map files.
        writer.Close()
        fs.Close()

        h2x.ModelData.modnum = 0

        ReDim h2x.ModelData.RawData(chunkcount(2) - 1)
        For x = 0 To chunkcount(2) - 1
            ReDim h2x.ModelData.RawData(x)(h2x.ModelData.RawSize(x) - 1)


            clone = ""
            ' External maps are found by fixed file name in the opened map's directory, with the
            ' path cut just after the last directory separator.
            If h2x.ModelData.ExternalMap(x) = 0 Then clone = OpenFileDialog1.FileName
            If h2x.ModelData.ExternalMap(x) = 1 Then _
                clone = Mid(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) & "mainmenu.map"
            If h2x.ModelData.ExternalMap(x) = 2 Then _
                clone = Mid(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) & "shared.map"
            If h2x.ModelData.ExternalMap(x) = 3 Then _
                clone = Mid(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) & "single_player_shared.map"
            fs = New FileStream(clone, FileMode.Open)
            writer = New BinaryReader(fs)

            ' From here clone counts optional 4-byte gaps that shift the later sub-block offsets.
            clone = 0

            writer.BaseStream.Seek(h2x.ModelData.RawOffset(x), SeekOrigin.Begin)
            h2x.ModelData.RawData(x) = writer.ReadBytes(h2x.ModelData.RawSize(x))


            writer.BaseStream.Seek(h2x.ModelData.RawOffset(x) + 8, SeekOrigin.Begin)
            ' The raw section header holds Int16 counts at +8 (info blocks), +16, +24, +64 and +40
            ' (indices); each of the first three that is nonzero adds 4 to clone.
            h2x.ModelData.InfoBlockCount(x) = writer.ReadInt16
            If h2x.ModelData.InfoBlockCount(x) > 0 Then _
                clone = clone + 4
            ReDim h2x.ModelData.IndiceCount2(x)(h2x.ModelData.InfoBlockCount(x) - 1)
            ReDim h2x.ModelData.IndiceStart(x)(h2x.ModelData.InfoBlockCount(x) - 1)
            writer.BaseStream.Seek(h2x.ModelData.RawOffset(x) + 16, SeekOrigin.Begin)
            h2x.ModelData.UnkCount1(x) = writer.ReadInt16
            If h2x.ModelData.UnkCount1(x) > 0 Then _
                clone = clone + 4
            writer.BaseStream.Seek(h2x.ModelData.RawOffset(x) + 24, SeekOrigin.Begin)
            h2x.ModelData.UnkCount2(x) = writer.ReadInt16
            If h2x.ModelData.UnkCount2(x) > 0 Then _
                clone = clone + 4
            writer.BaseStream.Seek(h2x.ModelData.RawOffset(x) + 64, SeekOrigin.Begin)
            h2x.ModelData.UnkCount3(x) = writer.ReadInt16
            writer.BaseStream.Seek(h2x.ModelData.RawOffset(x) + 40, SeekOrigin.Begin)
            h2x.ModelData.IndiceCount(x) = writer.ReadInt16
            ' This read leaves the stream at raw +44, where the tag scan starts.
            y = writer.ReadInt16
            Dim b As Integer()
            ReDim b(20)
            Dim crsr, x2
            crsr = 0
            ' The scan reads aligned 4-byte words from +44 and records the section-relative
            ' position of each "crsr" marker, since word x2 sits at 44 + 4*x2 = (x2+11)*4. For
            ' RawSize 1000 the bound is 238, so 239 words are read and the last one ends exactly
            ' at byte 1000.
            For x2 = 0 To h2x.ModelData.RawSize(x) / 4 - 12
                ipointer = Chr(writer.ReadByte) & _
                Chr(writer.ReadByte) & Chr(writer.ReadByte) & Chr(writer.ReadByte)
                If ipointer = "crsr" Then
                    If crsr > UBound(b) Then ReDim Preserve b(crsr * 2)
                    b(crsr) = (x2 + 11) * 4
                    crsr = crsr + 1
                End If
            Next
            For x2 = 0 To h2x.ModelData.InfoBlockCount(x) - 1
                ' Info blocks are 72 bytes each and follow the first marker's 4 tag bytes; each
                ' holds the strip start and length as Int16s at +6 and +8 and three Singles at
                ' +48.
                writer.BaseStream.Seek(h2x.ModelData.RawOffset(x) + b(0) + 4 + (72 * x2) + 6, SeekOrigin.Begin)
                h2x.ModelData.IndiceStart(x)(x2) = writer.ReadInt16
                h2x.ModelData.IndiceCount2(x)(x2) = writer.ReadInt16

                writer.BaseStream.Seek(h2x.ModelData.RawOffset(x) + b(0) + 4 + (72 * x2) + 48, SeekOrigin.Begin)
                ' These are single shared fields, so after the loop they hold the last info
                ' block's values.
                h2x.ModelData.MinnX = writer.ReadSingle
                h2x.ModelData.MinnY = writer.ReadSingle
                h2x.ModelData.MinnZ = writer.ReadSingle


            Next


            ReDim h2x.ModelData.Indices(x)(h2x.ModelData.IndiceCount(x) - 1)

            ' The index list starts after the first marker, the info blocks, the 8-byte and
            ' 20-byte records for the two unknown counts, 4 more bytes and the gaps in clone;
            ' chunkoffset(1) now holds this absolute position.
            chunkoffset(1) = h2x.ModelData.RawOffset(x) + (b(0)) + h2x.ModelData.InfoBlockCount(x) * 72 + (h2x.ModelData.UnkCount1(x) * 8) + (h2x.ModelData.UnkCount2(x) * 20) + 4 + clone
            ' This extra 4 bytes is counted into the vertex offset computed below.
            clone = clone + 4

            writer.BaseStream.Seek(chunkoffset(1), SeekOrigin.Begin)

            For x2 = 0 To h2x.ModelData.IndiceCount(x) - 1
                h2x.ModelData.Indices(x)(x2) = writer.ReadInt16

            Next


            ReDim h2x.ModelData.FixedIndices(x)(h2x.ModelData.InfoBlockCount(x) - 1)
            ' Each info block's strip becomes a plain triangle list: every window of three
            ' consecutive indices is a triangle, and alternate windows swap their last two indices
            ' so all triangles keep one winding.
            For ix = 0 To h2x.ModelData.InfoBlockCount(x) - 1
                ' buffer is a scratch array of 1,000,001 entries, trimmed to the used length after
                ' the loop.
                Dim buffer(1000000) As Int16
                iix = h2x.ModelData.IndiceStart(x)(ix)
                ilist = 0
                Dim flag As Boolean = False
                Do
                    ' Windows are read from the file at the list start plus iix*2, not from the
                    ' Indices array.
                    writer.BaseStream.Seek(chunkoffset(1) + (iix * 2), SeekOrigin.Begin)
                    ipointer = writer.ReadInt16
                    gcounter = writer.ReadInt16
                    gamombers = writer.ReadInt16

                    ' A window with a repeated index is a degenerate triangle; it emits nothing
                    ' but still flips flag, which keeps the winding parity of later triangles.
                    If ipointer <> gcounter And ipointer <> gamombers And gcounter <> gamombers Then
                        If flag = False Then
                            buffer(ilist) = ipointer
                            buffer(ilist + 1) = gcounter
                            buffer(ilist + 2) = gamombers
                            ilist = ilist + 3
                            flag = True
                        Else
                            buffer(ilist) = ipointer
                            buffer(ilist + 1) = gamombers
                            buffer(ilist + 2) = gcounter
                            ilist = ilist + 3
                            flag = False
                        End If
                    Else
                        If flag = True Then
                            flag = False
                        Else
                            flag = True
                        End If
                    End If
                    ' The loop visits IndiceCount2-2 windows, so start 10 and length 5 visit iix
                    ' 10, 11 and 12; being Do...Loop While, it runs once even for a length under
                    ' 3.
                    iix = iix + 1
                Loop While iix < (h2x.ModelData.IndiceStart(x)(ix) + (h2x.ModelData.IndiceCount2(x)(ix) - 2))

                h2x.ModelData.FixedIndices(x)(ix) = buffer
                ' ReDim Preserve copies the first ilist entries into an array of exactly that
                ' length; a strip with no triangles gives an empty array.
                ReDim Preserve h2x.ModelData.FixedIndices(x)(ix)(ilist - 1)
            Next

            ' Reading resumes where the last strip read stopped, or at the end of the index list
            ' when there are no info blocks; each zero Int16 adds 2 to clone until a nonzero word
            ' is read.
            Do
                y = writer.ReadInt16
                If y = 0 Then clone = clone + 2
            Loop Until y <> 0
            ' The vertex block follows the index list, the 32-byte records for UnkCount3, two
            ' 4-byte gaps and the padding counted in clone.
            chunkoffset(2) = h2x.ModelData.RawOffset(x) + (b(0)) + h2x.ModelData.InfoBlockCount(x) * 72 + (h2x.ModelData.UnkCount1(x) * 8) + (h2x.ModelData.UnkCount2(x) * 20) + (h2x.ModelData.IndiceCount(x) * 2) + 4 + (h2x.ModelData.UnkCount3(x) * 32) + 4 + clone
            ' The stride comes from the first marker past the vertex start: the bytes back to the
            ' previous marker, less 4 tag bytes, divided by the vertex count and rounded down.
            ' Markers at 400 and 1604 with 100 vertices give (1604-400-4)/100 = 12.
            For x2 = 0 To crsr - 1
                If b(x2) > chunkoffset(2) - h2x.ModelData.RawOffset(x) Then
                    md = b(x2) - b(x2 - 1) - 4
                    stride = md / h2x.ModelData.VerticeCount(x)
                    stride = Math.Floor(stride)
                    Exit For
                End If
            Next
            For x2 = 0 To h2x.ModelData.VerticeCount(x) - 1
                ' Each vertex begins with three Int16 coordinates scaled by Signed16ToFloat with
                ' the first chunk's bounds; the rest of the stride is skipped.
                ilist = chunkoffset(2) + (x2 * stride)
                writer.BaseStream.Seek(ilist, SeekOrigin.Begin)
                sv = writer.ReadInt16
                h2x.ModelData.xyz.X(x)(x2) = Signed16ToFloat(sv, h2x.ModelData.MinX, h2x.ModelData.MaxX)
                sv = writer.ReadInt16
                h2x.ModelData.xyz.Y(x)(x2) = Signed16ToFloat(sv, h2x.ModelData.MinY, h2x.ModelData.MaxY)
                sv = writer.ReadInt16
                h2x.ModelData.xyz.Z(x)(x2) = Signed16ToFloat(sv, h2x.ModelData.MinZ, h2x.ModelData.MaxZ)
            Next
            '*
            clone = chunkoffset(2) + (h2x.ModelData.VerticeCount(x) * stride) + 4
            ' The UV block starts 4 bytes after the last vertex, 4 bytes per entry, U then V, and
            ' V is stored as 1 minus its scaled value.
            For x2 = 0 To h2x.ModelData.VerticeCount(x) - 1
                writer.BaseStream.Seek(clone + (x2 * 4), SeekOrigin.Begin)
                sv = writer.ReadInt16
                h2x.ModelData.xyz.U(x)(x2) = Signed16ToFloat(sv, h2x.ModelData.MinU, h2x.ModelData.MaxU)

                sv = writer.ReadInt16
                h2x.ModelData.xyz.V(x)(x2) = 1 - Signed16ToFloat(sv, h2x.ModelData.MinV, h2x.ModelData.MaxV)

            Next

            ' Normals start 4 bytes after the UV block, 12 bytes per vertex, with three Int16
            ' components scaled into -1 to 1.
            ilist = (chunkoffset(2) + (h2x.ModelData.VerticeCount(x) * stride) + 4) + (h2x.ModelData.VerticeCount(x) * 4) + 4

            For x2 = 0 To h2x.ModelData.VerticeCount(x) - 1
                gamombers = ilist + (x2 * 12)
                writer.BaseStream.Seek(gamombers, SeekOrigin.Begin)
                sv = writer.ReadInt16
                h2x.ModelData.xyz.nX(x)(x2) = Signed16ToFloat(sv, -1, 1)
                sv = writer.ReadInt16
                h2x.ModelData.xyz.nY(x)(x2) = Signed16ToFloat(sv, -1, 1)
                sv = writer.ReadInt16
                h2x.ModelData.xyz.nZ(x)(x2) = Signed16ToFloat(sv, -1, 1)

            Next
            writer.Close()
            fs.Close()

        Next

        h2x.ModelData.TotalSize = ss
        modelrawsize.Text = ss
        ' Only the first section's source map is shown in the label.
        If h2x.ModelData.ExternalMap(0) = 0 Then
            modelexternal.Text = "False"
        Else
            If h2x.ModelData.ExternalMap(0) = 1 Then modelexternal.Text = "Main Menu"
            If h2x.ModelData.ExternalMap(0) = 2 Then modelexternal.Text = "Shared MP"
            If h2x.ModelData.ExternalMap(0) = 3 Then modelexternal.Text = "Shared SP"
        End If
    End Function
End Class
