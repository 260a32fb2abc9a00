Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Data.OleDb
Imports Microsoft.Win32.Registry
Imports System.IO


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Copies a meta file chosen in OpenFileDialog2 over the selected tag's meta in the map file.
    ''' It then reads the companion ".data" text file and patches each tag reference, reflexive and
    ''' script reference that lies inside the tag. For imported "mode", "jmad" and "bitm" metas it
    ''' also reads a ".rawd" listing, can copy the listed "(n).raw" chunks into the map, and
    ''' rewrites the raw offsets in the meta. Finally it rescans and reloads the selected tag.
    ''' </summary>
    Private Sub injectmetabutton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles injectmetabutton.Click

        ' With no tag selected there is nothing to overwrite.
        If map.SelectedTag = -1 Then Exit Sub
        Dim i As Object

        i = OpenFileDialog2.ShowDialog()

        ' Any dialog result other than OK leaves the map untouched.
        If i = DialogResult.OK Then

            ' Each import array gets 10001 slots (0-10000). This method fills only Location,
            ' TranslationMinusOffset, IsReflex and PacketCount, one entry per reflexive line.
            ReDim import.Location(10000)
            ReDim import.ID(10000)
            ReDim import.TagType(10000)
            ReDim import.Name(10000)
            ReDim import.IsID(10000)
            ReDim import.IsDep(10000)
            ReDim import.IsReflex(10000)
            ReDim import.Translation(10000)
            ReDim import.PacketCount(10000)
            ReDim import.TranslationMinusOffset(10000)
            ReDim import.Exists(10000)
            import.Count = 0


            Dim stream1 As New FileStream(OpenFileDialog2.FileName, FileMode.Open)
            Dim binary1 As New BinaryReader(stream1)

            ' The imported meta may be smaller than the tag or the same size, but never larger, so
            ' it always fits in the tag's space.
            If stream1.Length > my.Size(map.SelectedTag) Then MsgBox("Too Big") : binary1.Close() : stream1.Close() : Exit Sub

            ' Bytes left over after the copy. For example, a 1000-byte tag and an 800-byte file
            ' give 200, which are zero-filled below.
            Dim deltaSize = my.Size(map.SelectedTag) - stream1.Length
            Dim originalSize = stream1.Length
            Dim mydata1(stream1.Length - 1) As Byte
            binary1.BaseStream.Seek(0, SeekOrigin.Begin)
            mydata1 = binary1.ReadBytes(stream1.Length)
            binary1.Close()
            stream1.Close()


            ' The map file opened in OpenFileDialog1. Every later patch in this method goes
            ' through bWrite on this stream.
            stream1 = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
            Dim bWrite As New BinaryWriter(stream1)
            bWrite.Seek(my.Offset(map.SelectedTag), SeekOrigin.Begin)
            bWrite.Write(CType(mydata1, Byte()))
            ' When the sizes are equal, deltaSize is 0 and this array is empty, so nothing is
            ' padded.
            Dim fillByte(deltaSize - 1) As Byte
            bWrite.Seek((my.Offset(map.SelectedTag) + originalSize), SeekOrigin.Begin)
            bWrite.Write(fillByte)


            ' The reference list is a text file named after the meta file with ".data" appended.
            Dim mstream As New FileStream(OpenFileDialog2.FileName + ".data", FileMode.Open)
            Dim msread As New StreamReader(mstream)


            If stream1.Length < 1 Then msread.Close() : bWrite.Close() : Exit Sub
            If mstream.Length < 1 Then msread.Close() : bWrite.Close() : Exit Sub

            ' The first line holds the meta's name from character 10 on. kk keeps the full name to
            ' spot references that point at the imported meta itself.
            Dim line = msread.ReadLine
            Dim kk = Mid(line, 10, Len(line))
            metaname.Text = Mid(kk, 1, metaname.MaxLength)

            Dim ln = msread.ReadLine

            ' Characters 9-12 of the second line give the four-character tag type. The raw
            ' sections below branch on this combo's selection, which is the imported meta's type,
            ' not the target's.
            tagtypes.SelectedIndex = tagtypes.FindString(Mid(ln, 9, 4))

            ' metasize shows the imported size, and the rescan at the end reads that size back
            ' from this box.
            Dim FileSize = originalSize
            metasize.Text = FileSize

            Dim z = ""
            Dim Stringplace
            ' Reads one reference per line. In VB, Nothing = "" is true, so the loop ends at the
            ' first empty line or at the end of the file.
            Do
                z = msread.ReadLine
                'TagReferences
                If Mid(z, 1, 12) = "TagReference" Then
                    ' After the 13-character "TagReference " prefix, the line is offset|name|type.
                    ' lotsisthere becomes the offset within the meta, lotsisthere2 the name and
                    ' lotsisthere3 the type.
                    Stringplace = Mid(z, 14, Len(z) - 13)
                    If InStr(Stringplace, "|") <> 0 Then
                        Dim lotsisthere = Mid(Stringplace, 1, (InStr(Stringplace, "|") - 1))
                        Dim lotsisthere2 = Mid(Stringplace, InStr(Stringplace, "|") + 1, Len(Stringplace) - InStr(Stringplace, "|") + 2)
                        ' A reference is patched only when all three fields are present and its 4
                        ' bytes lie inside the selected tag.
                        If InStr(lotsisthere2, "|") <> 0 AndAlso WithinSelectedTag(lotsisthere, 4) Then
                            Dim lotsisthere3 = Mid(lotsisthere2, InStr(lotsisthere2, "|") + 1, Len(lotsisthere2) - InStr(lotsisthere2, "|") + 2)
                            lotsisthere2 = Mid(lotsisthere2, 1, (InStr(lotsisthere2, "|") - 1))

                            i = 0
                            Dim jcnt = -1
                            ' The first entry matching both type and name wins, and its ident is
                            ' written at the reference's offset.
                            For i = 0 To (map.MetaCount - 1)
                                If Trim(my.TagType(CInt(i))) = Trim(lotsisthere3) Then
                                    If Trim(lotsisthere2) = Trim(my.Name(CInt(i))) Then
                                        bWrite.Seek((my.Offset(map.SelectedTag) + lotsisthere), SeekOrigin.Begin)
                                        bWrite.Write(my.Ident(i))
                                        Exit For
                                    Else
                                        ' A reference naming the imported meta itself, with the
                                        ' target's type, gets the selected tag's own ident,
                                        ' because the imported name need not exist in this map.
                                        If lotsisthere2 = kk And lotsisthere3 = my.TagType(map.SelectedTag) Then bWrite.Seek((my.Offset(map.SelectedTag) + lotsisthere), SeekOrigin.Begin) : bWrite.Write(my.Ident(map.SelectedTag)) : Exit For
                                    End If
                                    ' jcnt ends up as the last index whose type matched but whose
                                    ' name did not.
                                    jcnt = i
                                End If
                                ' With no name match by the final entry, the ident of the last
                                ' entry of that type is written instead. For example, a "weap"
                                ' reference to an absent name takes the last "weap" entry's ident.
                                ' If no entry has the type, nothing is written.
                                If i = (map.MetaCount - 1) Then If jcnt <> -1 Then bWrite.Seek((my.Offset(map.SelectedTag) + lotsisthere), SeekOrigin.Begin) : bWrite.Write(my.Ident(jcnt))
                            Next

                        End If
                    End If
                End If

                'Reflexives
                If Mid(z, 1, 9) = "Reflexive" Then
                    ' After the 10-character "Reflexive " prefix, the line is
                    ' offset|translation|count|type-name|size, for example
                    ' "12|400|3|mode-foo|5000". The splits below peel one field off the front at a
                    ' time.
                    Dim reflex As String = Mid(z, 11, Len(z) - 10)
                    If InStr(reflex, "|") <> 0 Then
                        Dim reflexoffset = Mid(reflex, 1, (InStr(reflex, "|") - 1))
                        Dim reflextotrans = Mid(reflex, InStr(reflex, "|") + 1, Len(reflex) - (InStr(reflex, "|") - 1))

                        Dim packetcount = Mid(reflextotrans, (InStr(reflextotrans, "|") + 1), Len(reflextotrans) - (InStr(reflextotrans, "|") - 1))
                        reflextotrans = Mid(reflextotrans, 1, (InStr(reflextotrans, "|") - 1))
                        Dim tagtype = Mid(packetcount, (InStr(packetcount, "|") + 1), Len(packetcount) - (InStr(packetcount, "|") - 1))
                        packetcount = Mid(packetcount, 1, (InStr(packetcount, "|") - 1))
                        Dim tagsize = Mid(tagtype, (InStr(tagtype, "|") + 1), Len(tagtype) - (InStr(tagtype, "|") - 1))
                        tagtype = Mid(tagtype, 1, (InStr(tagtype, "|") - 1))
                        Dim tagname As String = Mid(tagtype, (InStr(tagtype, "-") + 1), Len(tagtype) - (InStr(tagtype, "-") - 1))
                        tagtype = Mid(tagtype, 1, (InStr(tagtype, "-") - 1))

                        ' Every reflexive line is recorded, even one outside the tag. The raw
                        ' sections below address the recorded reflexives by position in file
                        ' order.
                        import.Location(import.Count) = reflexoffset
                        import.TranslationMinusOffset(import.Count) = reflextotrans
                        import.IsReflex(import.Count) = True
                        import.PacketCount(import.Count) = packetcount
                        import.Count = import.Count + 1

                        ' The count and the pointer take 4 bytes each, so 8 bytes must fit inside
                        ' the tag.
                        If WithinSelectedTag(reflexoffset, 8) Then
                            bWrite.Seek((my.Offset(map.SelectedTag) + reflexoffset), SeekOrigin.Begin)
                            ' The count is read back from the import entry just added.
                            Dim count As Integer = import.PacketCount(import.Count - 1)
                            bWrite.Write(count)

                            ' A reflexive owned by the imported meta points into the target. The
                            ' pointer is the target offset plus translation plus SecondaryMagic:
                            ' an offset of 4096 and a translation of 64 give 4160 before
                            ' SecondaryMagic is added.
                            If tagname = kk Then

                                Dim offsetort As Integer = (my.Offset(map.SelectedTag) + reflextotrans + map.SecondaryMagic)
                                bWrite.Write(offsetort)

                            Else


                                ' For another owner, the type, the name and the size must all
                                ' match a map entry.
                                Dim found = -1
                                For i = 0 To (map.MetaCount - 1)
                                    If my.TagType(i) = tagtype And my.Name(i) = tagname And my.Size(i) = tagsize Then found = i : Exit For
                                Next

                                ' With no match, only the count is written and the old pointer
                                ' stays.
                                If found <> -1 Then
                                    Dim offsetort As Integer = (my.Offset(found) + reflextotrans + map.SecondaryMagic)
                                    bWrite.Write(offsetort)
                                End If

                            End If
                        End If

                    End If
                End If

                'Script source
                If Mid(z, 1, 15) = "ScriptReference" Then
                    ' After the 16-character "ScriptReference " prefix, the line is name|offset.
                    ' It is split at the last '|', so the name itself may contain '|'.
                    Dim reflex As String = Mid(z, 17, Len(z) - 16)
                    Dim scriptname As String = Mid(reflex, 1, reflex.LastIndexOf("|"))
                    ' LastIndexOf is zero-based while Mid is one-based, so adding 2 starts right
                    ' after the last '|'.
                    Dim scriptoffset As Integer = CInt(Mid(reflex, reflex.LastIndexOf("|") + 2, Len(reflex) - (reflex.LastIndexOf("|")) + 1))
                    If WithinSelectedTag(scriptoffset, 4) Then
                        ' Writes the same three fields as the plugin save's Script case: an Int16
                        ' item index, a zero byte, then the name's length as one byte.
                        For i = 0 To (map.ItemCount - 1)
                            If scriptname = item.itemname(i) Then
                                Dim id As Short = i
                                bWrite.Seek(my.Offset(map.SelectedTag) + scriptoffset, SeekOrigin.Begin)
                                bWrite.Write(id)

                                Dim itemlen As Byte = Len(item.itemname(i))
                                Dim itemlen2 As Byte = 0
                                bWrite.Write(itemlen2)
                                bWrite.Write(itemlen)
                                Exit For

                            ElseIf i = (map.ItemCount - 1) Then

                                Dim id As Short = 1
                                bWrite.Seek(my.Offset(map.SelectedTag) + scriptoffset, SeekOrigin.Begin)
                                bWrite.Write(id)
                                Dim itemlen As Byte = 7
                                Dim itemlen2 As Byte = 0
                                bWrite.Write(itemlen2)
                                bWrite.Write(itemlen)
                            End If
                        Next
                    End If
                End If

            Loop Until z = ""

            'Raw Data Injection

            If tagtypes.SelectedItem = "mode" Then

                ' Up to 501 raw chunks can be listed.
                Dim modelrawsize(500)
                Dim modelrawoffset(500) As Integer
                Dim tagtype(500)

                Dim rawmstream As New FileStream(OpenFileDialog2.FileName + ".rawd", FileMode.Open)
                Dim rawmsread As New StreamReader(rawmstream)
                Dim headersto = 0

                ' The first .rawd line is skipped. The single digit at character 10 of the second
                ' line is the header's map number, so only values 0-9 can be given.
                rawmsread.ReadLine()
                Dim sectors = rawmsread.ReadLine
                headersto = Val(Mid(sectors, 10, 1))
                Dim line2 = ""
                Dim totalrawsize = 0
                Dim n = 0
                Do
                    line2 = rawmsread.ReadLine
                    If line2 <> "" Then
                        ' Each following line is size|offset|flag. IndexOf is zero-based, so a Mid
                        ' length of IndexOf takes exactly the text before the first '|'.
                        modelrawsize(n) = Mid(line2, 1, line2.IndexOf("|"))
                        totalrawsize = totalrawsize + modelrawsize(n)
                        modelrawoffset(n) = Val(Mid(line2, line2.IndexOf("|") + 2, Len(line2) - line2.IndexOf("|") + 2))
                        Dim restofrawline As String = Mid(line2, (line2.IndexOf("|") + 2), Len(line2) - line2.IndexOf("|") + 2)
                        modelrawoffset(n) = Val(Mid(restofrawline, 1, restofrawline.IndexOf("|")))
                        tagtype(n) = Val(Mid(restofrawline, restofrawline.IndexOf("|") + 2, Len(restofrawline) - restofrawline.IndexOf("|") + 2))
                        n = n + 1
                    End If
                Loop Until line2 = ""

                rawmsread.Close()
                rawmstream.Close()

                Dim modelextered As Boolean = 0
                ' Raw data is copied only when both sides are internal: the target is "mode", the
                ' listing names map 0, the first chunk's flag is 0 and the target model's first
                ' raw chunk is not external.
                If my.TagType(map.SelectedTag) = "mode" And headersto = 0 And tagtype(0) = 0 Then

                    If tagtype(0) = 0 And headersto = 0 And h2x.ModelData.ExternalMap(0) = 0 Then

                        ' MsgBox style 4 shows Yes and No, and 6 is the Yes result. Any other
                        ' answer skips straight to cleanup.
                        Dim dwa = MsgBox("Do you want to inject the raw data too?", 4)
                        If dwa <> 6 Then GoTo dabye
                        If Not RawFits(modelrawsize, n, h2x.ModelData.TotalSize) Then MsgBox("Not Enough Room For Raw Data") : GoTo dabye

                        Dim rawoff As Object = h2x.ModelData.RawOffset(0)
                        For i = 0 To n - 1
                            If tagtype(i) = 0 And headersto = 0 Then
                                ' Each chunk comes from the meta path with "(i).raw" appended,
                                ' where i is the chunk's position in the listing.
                                Dim rawfstream As New FileStream(OpenFileDialog2.FileName + "(" + Trim(Str(i)) + ").raw", FileMode.Open)
                                Dim rawfread As New BinaryReader(rawfstream)

                                Dim rawdata(modelrawsize(i) - 1) As Byte

                                ' After each chunk the rest of the model's raw space is zeroed,
                                ' and the next chunk overwrites that zeroing. With a TotalSize of
                                ' 1000 and chunks of 300 and 500, bytes 800-999 end up zero.
                                Dim extrazero = h2x.ModelData.TotalSize - totalrawsize
                                Dim extra(extrazero - 1) As Byte

                                rawfread.BaseStream.Read(rawdata, 0, modelrawsize(i))
                                bWrite.Seek(rawoff, SeekOrigin.Begin)
                                bWrite.Write(rawdata)
                                bWrite.Write(extra)
                                rawoff = rawoff + modelrawsize(i)
                                rawfread.Close()
                                rawfstream.Close()

                            End If
                        Next
                    ElseIf headersto = 0 And tagtype(0) = 0 And (h2x.ModelData.ExternalMap(0) <> 0 Or my.TagType(map.SelectedTag) <> "mode") Then
                        MsgBox("The raw data for the model you are injecting was not located externally. You must inject over another internal model for it to work.")
                        GoTo dabye
                    End If
                ElseIf headersto <> 0 Or tagtype(0) <> 0 Then

                    Dim dwa = MsgBox("Reference model external raw data?", 4)
                    If dwa <> 6 Then GoTo dabye
                    modelextered = 1
                Else
                    ' This is reached when the listing is fully internal but the target is not
                    ' "mode".
                    MsgBox("Error")
                    msread.Close() : bWrite.Close()
                    Exit Sub
                End If

                Dim rawoffinc = 0
                Dim binaryx As New BinaryReader(stream1)
                ' Raw offsets sit in the third recorded reflexive (index 2), at +56 in each
                ' 92-byte block. Patching stops at the first block outside the tag.
                For i = 0 To (import.PacketCount(2) - 1)
                    If Not WithinSelectedTag(import.TranslationMinusOffset(2) + 56 + (i * 92), 4) Then Exit For
                    bWrite.Seek(my.Offset(map.SelectedTag) + import.TranslationMinusOffset(2) + 56 + (i * 92), SeekOrigin.Begin)
                    ' As in the write pass, each chunk's own flag says whether its raw was written here.
                    If modelextered = 0 And tagtype(i) = 0 Then
                        ' Internal chunks are addressed back to back from the target's first raw
                        ' offset. With a base of 5000 and sizes of 300 and 500, the offsets are
                        ' 5000 and 5300.
                        Dim inted As Integer = h2x.ModelData.RawOffset(0) + rawoffinc
                        bWrite.Write(inted)
                        rawoffinc = rawoffinc + modelrawsize(i)
                    Else

                        ' External chunks keep their listed offset. Flag 1 sets bit 30, flag 2
                        ' sets bit 31 and flag 3 sets both. A chunk flagged 0 falls back to the
                        ' header's map number in the same way.
                        Dim inted As Integer = modelrawoffset(i)
                        Dim flagged As Object = inted
                        If tagtype(i) = 1 Then
                            flagged = inted Or 1 << 30
                        ElseIf tagtype(i) = 2 Then
                            flagged = inted Or 1 << 31
                        ElseIf tagtype(i) = 3 Then
                            flagged = inted Or 1 << 30 Or 1 << 31
                        ElseIf headersto = 1 Then
                            flagged = inted Or 1 << 30
                        ElseIf headersto = 2 Then
                            flagged = inted Or 1 << 31
                        ElseIf headersto = 3 Then
                            flagged = inted Or 1 << 30 Or 1 << 31
                        End If
                        bWrite.Write(flagged)
                    End If
                Next
                binaryx.Close()
            End If

            If tagtypes.SelectedItem = "jmad" Then


                Dim animationrawsize(500)
                Dim animationrawoffset(500) As Integer
                Dim tagtype(500)

                Dim animationrawstream As New FileStream(OpenFileDialog2.FileName + ".rawd", FileMode.Open)
                Dim animationrawstreadl As New StreamReader(animationrawstream)


                Dim headersto = 0

                Dim totalrawsizeanimation As Integer = 0
                Dim linea = animationrawstreadl.ReadLine
                Dim lineb = animationrawstreadl.ReadLine
                ' The first jmad .rawd line holds the declared total raw size from character 17
                ' on. The second line's digit at character 10 is the map number, as for models.
                totalrawsizeanimation = Val(Mid(linea, 17, Len(linea) - 17))
                headersto = Val(Mid(lineb, 10, 1))
                Dim linez = ""
                Dim equationway As Boolean = 0
                Dim n = 0
                Do
                    linez = animationrawstreadl.ReadLine

                    If linez <> "" Then
                        animationrawsize(n) = Mid(linez, 1, linez.IndexOf("|"))
                        Dim resting As String = Mid(linez, linez.IndexOf("|") + 2, Len(linez) - linez.IndexOf("|") + 2)
                        animationrawoffset(n) = Val(Mid(resting, 1, resting.IndexOf("|")))
                        tagtype(n) = Val(Mid(resting, resting.IndexOf("|") + 2, Len(resting) - resting.IndexOf("|") + 2))

                        ' Any nonzero chunk flag marks the listing as referring outside, which
                        ' prevents the copy below.
                        If tagtype(n) <> 0 Then equationway = 1
                        n = n + 1
                    End If
                Loop Until linez = ""
                animationrawstreadl.Close()
                animationrawstream.Close()

                Dim headerstoan As Integer = 0
                ' Copying needs a "jmad" target and all chunks flagged 0. Both the declared total
                ' and the listed sizes must fit in anim.TotalSize.
                If my.TagType(map.SelectedTag) = "jmad" And equationway = 0 Then

                    Dim dwa = MsgBox("Do you want to inject the raw data and reference external raw data too?", 4)
                    If dwa <> 6 Then GoTo dabye
                    If anim.TotalSize < totalrawsizeanimation Then MsgBox("Not Enough Room For Raw Data") : GoTo dabye
                    If Not RawFits(animationrawsize, n, totalrawsizeanimation) Then MsgBox("Not Enough Room For Raw Data") : GoTo dabye
                    ' Copying starts at the first internal raw entry of the target. If none is
                    ' internal, headerstoan stays 0.
                    For i = 0 To (anim.RawOffset.Length - 1)
                        If anim.ExternalMap(i) = 0 Then
                            headerstoan = i
                            Exit For
                        End If
                    Next

                    Dim theplace As Object = anim.RawOffset(headerstoan)
                    Dim rawfstream As FileStream
                    Dim rawfread As BinaryReader
                    Dim rawdata() As Byte
                    Dim extradata() As Byte


                    For i = 0 To (n - 1)
                        If tagtype(i) = 0 And headersto = 0 Then
                            rawfstream = New FileStream(OpenFileDialog2.FileName + "(" + Trim(Str(i)) + ").raw", FileMode.Open)
                            rawfread = New BinaryReader(rawfstream)

                            ReDim rawdata(animationrawsize(i) - 1)
                            ' The zero padding works as in the model case, so the tail after the
                            ' last chunk, up to TotalSize, ends up zeroed.
                            Dim extrazero = anim.TotalSize - totalrawsizeanimation
                            ReDim extradata(extrazero - 1)
                            rawfread.BaseStream.Read(rawdata, 0, animationrawsize(i))
                            bWrite.Seek(theplace, SeekOrigin.Begin)
                            bWrite.Write(rawdata)
                            bWrite.Write(extradata)

                            theplace = theplace + animationrawsize(i)

                            rawfread.Close()
                            rawfstream.Close()
                        End If


                    Next
                End If

                Dim rawoffinca = 0
                Dim totaloffbyeveryincrement = 0
                For i = 0 To (import.Count - 1)
                    ' Animation offsets live in the first recorded reflexive at location 172. If
                    ' there is none, index 0 is used.
                    If import.Location(i) = 172 And import.IsReflex(i) = True Then totaloffbyeveryincrement = i : Exit For
                Next
                Dim binaryxl As New BinaryReader(stream1)
                ' Each block is 20 bytes with the offset at +8, and 8 bytes must fit in the tag.
                For i = 0 To (import.PacketCount(totaloffbyeveryincrement) - 1)
                    If Not WithinSelectedTag(import.TranslationMinusOffset(totaloffbyeveryincrement) + 8 + (i * 20), 8) Then Exit For
                    bWrite.Seek(my.Offset(map.SelectedTag) + import.TranslationMinusOffset(totaloffbyeveryincrement) + 8 + (i * 20), SeekOrigin.Begin)

                    If tagtype(i) = 0 And headersto = 0 Then
                        ' Internal chunks are laid out back to back from headerstoan's raw offset.
                        ' headerstoan is 0 when the copy above did not run.
                        Dim inted As Integer = anim.RawOffset(headerstoan) + rawoffinca
                        bWrite.Write(inted)
                        rawoffinca = rawoffinca + animationrawsize(i)
                    Else
                        Dim inted As Integer = animationrawoffset(i)
                        ' A chunk flagged 0 from a map other than this one's ExternalMap gets bit
                        ' 30, bit 31 or both, according to the header's map number.
                        If tagtype(i) = 0 And (map.ExternalMap <> headersto) Then

                            'External reference to be placed
                            If headersto = 1 Then bWrite.Write(inted Or 1 << 30)
                            If headersto = 2 Then bWrite.Write(inted Or 1 << 31)
                            If headersto = 3 Then bWrite.Write(inted Or 1 << 30 Or 1 << 31)

                        ElseIf (map.ExternalMap <> headersto And tagtype(i) = 0) Then

                            'Internal raw place to be placed
                            inted = anim.RawOffset(0) + rawoffinca
                            bWrite.Write(inted)
                            rawoffinca = rawoffinca + animationrawsize(i)
                        End If

                        ' Flags 1-3 set the bits directly on the listed offset. When none of these
                        ' cases applies, nothing is written and the old value stays.
                        If tagtype(i) = 1 Then bWrite.Write(inted Or 1 << 30)
                        If tagtype(i) = 2 Then bWrite.Write(inted Or 1 << 31)
                        If tagtype(i) = 3 Then bWrite.Write(inted Or 1 << 30 Or 1 << 31)
                    End If

                Next
                binaryxl.Close()
            End If

            If tagtypes.SelectedItem = "bitm" Then


                Dim modelrawsize(500)
                Dim modelrawoffset(500) As Integer
                Dim tagtype(500)

                Dim rawmstream As New FileStream(OpenFileDialog2.FileName + ".rawd", FileMode.Open)
                Dim rawmsread As New StreamReader(rawmstream)
                Dim sectorsbitm = 0

                rawmsread.ReadLine()
                Dim sectors = rawmsread.ReadLine
                sectorsbitm = Val(Mid(sectors, 10, 1))
                Dim line2 = ""
                Dim totalrawsize = 0
                Dim n = 0
                Do
                    line2 = rawmsread.ReadLine
                    If line2 <> "" Then
                        modelrawsize(n) = Mid(line2, 1, line2.IndexOf("|"))
                        totalrawsize = totalrawsize + modelrawsize(n)
                        modelrawoffset(n) = Val(Mid(line2, line2.IndexOf("|") + 2, Len(line2) - line2.IndexOf("|") + 2))
                        Dim restofrawline As String = Mid(line2, (line2.IndexOf("|") + 2), Len(line2) - line2.IndexOf("|") + 2)
                        modelrawoffset(n) = Val(Mid(restofrawline, 1, restofrawline.IndexOf("|")))
                        tagtype(n) = Val(Mid(restofrawline, restofrawline.IndexOf("|") + 2, Len(restofrawline) - restofrawline.IndexOf("|") + 2))
                        n = n + 1
                    End If
                Loop Until line2 = ""

                rawmsread.Close()
                rawmstream.Close()

                Dim bitmextered As Boolean = 0
                ' The bitmap copy has the same conditions as the model copy, but uses the first
                ' raw entry of the first bitmap on the target.
                If tagtype(0) = 0 And sectorsbitm = 0 And bitm.ExternalMap(0)(0) = 0 And my.TagType(map.SelectedTag) = "bitm" Then

                    Dim dwa = MsgBox("Do you want to inject the raw data too?", 4)
                    If dwa <> 6 Then GoTo dabye
                    If Not RawFits(modelrawsize, n, bitm.TotalSize) Then MsgBox("Not Enough Room For Raw Data") : GoTo dabye

                    Dim rawoff As Object = bitm.RawOffset(0)(0)
                    For i = 0 To (n - 1)
                        If tagtype(i) = 0 And sectorsbitm = 0 Then
                            Dim rawfstream As New FileStream(OpenFileDialog2.FileName + "(" + Trim(Str(i)) + ").raw", FileMode.Open)
                            Dim rawfread As New BinaryReader(rawfstream)

                            Dim rawdata(modelrawsize(i) - 1) As Byte

                            Dim extrazero = bitm.TotalSize - totalrawsize
                            Dim extra(extrazero - 1) As Byte

                            rawfread.BaseStream.Read(rawdata, 0, modelrawsize(i))
                            bWrite.Seek(rawoff, SeekOrigin.Begin)
                            bWrite.Write(rawdata)
                            bWrite.Write(extra)
                            rawoff = rawoff + modelrawsize(i)
                            rawfread.Close()
                            rawfstream.Close()
                        End If
                    Next
                ElseIf sectorsbitm <> 0 Or tagtype(0) <> 0 Then
                    Dim dwa = MsgBox("Reference bitmap external raw data?", 4)
                    If dwa = 6 Then
                        bitmextered = 1
                    Else
                        GoTo dabye
                    End If
                ElseIf sectorsbitm = 0 And tagtype(0) = 0 And (bitm.ExternalMap(0)(0) <> 0 Or my.TagType(map.SelectedTag) <> "bitm") Then
                    MsgBox("The raw data for the bitmap you are injecting was not located externally. You must inject over another internal bitmap for it to work.")
                    GoTo dabye
                End If

                ' Patches the offset at +56 in each 92-byte block of the third recorded reflexive,
                ' the same layout used for models.
                Dim rawoffinc = 0
                Dim binary As New BinaryReader(stream1)
                For i = 0 To (import.PacketCount(2) - 1)
                    If Not WithinSelectedTag(import.TranslationMinusOffset(2) + 56 + (i * 92), 4) Then Exit For
                    bWrite.Seek(my.Offset(map.SelectedTag) + import.TranslationMinusOffset(2) + 56 + (i * 92), SeekOrigin.Begin)
                    If bitmextered = 0 Then
                        Dim inted As Integer = bitm.RawOffset(0)(0) + rawoffinc
                        bWrite.Write(inted)
                    Else

                        ' Every external chunk takes its bits from the first chunk's flag, or else
                        ' from the header's map number.
                        Dim inted As Integer = modelrawoffset(0) + rawoffinc
                        Dim flagged As Object
                        If tagtype(0) = 1 Then
                            flagged = inted Or 1 << 30
                        ElseIf tagtype(0) = 2 Then
                            flagged = inted Or 1 << 31
                        ElseIf tagtype(0) = 3 Then
                            flagged = inted Or 1 << 30 Or 1 << 31
                        ElseIf sectorsbitm = 1 Then
                            flagged = inted Or 1 << 30
                        ElseIf sectorsbitm = 2 Then
                            flagged = inted Or 1 << 31
                        ElseIf sectorsbitm = 3 Then
                            flagged = inted Or 1 << 30 Or 1 << 31
                        End If
                        bWrite.Write(flagged)


                    End If
                    ' The running offset grows by the gap between consecutive listed offsets, not
                    ' by their sizes. Listed offsets of 100, 400 and 900 give increments of 0, 300
                    ' and 800, which keeps the original spacing.
                    If i < (import.PacketCount(2) - 1) Then rawoffinc = rawoffinc + (modelrawoffset(i + 1) - modelrawoffset(i))
                Next
                binary.Close()
            End If
' Every GoTo lands here, so the streams are closed whether or not raw data was handled.
dabye:
            msread.Close()
            bWrite.Close()
            mstream.Close()
            binary1.Close()
            stream1.Close()

            ' The rescan uses the size shown in metasize, which is the imported size, not the
            ' tag's full size.
            If prog.ShowDepend Or prog.ShowLoneID Or prog.ShowReflexive Then
                ScanMeta(my.Offset(map.SelectedTag), Val(metasize.Text), False, False, OpenFileDialog1.FileName)
                map.Scanned = True
                ShowIt(True)
            End If

            ' Reloads model or animation data so the panels show the injected meta and raw.
            If my.TagType(map.SelectedTag) = "mode" Then ModelData(my.Offset(map.SelectedTag), my.Size(map.SelectedTag))
            If my.TagType(map.SelectedTag) = "jmad" Then AnimationData(my.Offset(map.SelectedTag), my.Size(map.SelectedTag))
            MsgBox("Done")

        End If
    End Sub

    ''' <summary>
    ''' Val turns text from the .data file into a number, giving 0 for non-numeric text. For a
    ''' 100-byte tag, offset 96 with length 4 fits, but offset 97 does not.
    ''' </summary>
    Private Function WithinSelectedTag(ByVal offset As Object, ByVal length As Integer) As Boolean
        Dim start As Double = Val(offset)
        Return start >= 0 AndAlso start + length <= CDbl(my.Size(map.SelectedTag))
    End Function

    ''' <summary>
    ''' Sums the first count sizes and fails on any negative size. For example, sizes of 300 and 500
    ''' fit a room of 800 but not 799. A count of 0 gives a total of 0.
    ''' </summary>
    Private Function RawFits(ByVal sizes() As Object, ByVal count As Integer, ByVal room As Object) As Boolean
        Dim total As Double = 0
        Dim k As Integer
        For k = 0 To count - 1
            If Val(sizes(k)) < 0 Then Return False
            total = total + Val(sizes(k))
        Next
        Return total <= CDbl(room)
    End Function

End Class
