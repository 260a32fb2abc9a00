' Exports one tag from the open map file to disk. It picks an output path, either silently under
' the folder chosen in FolderBrowserDialog1 or through a save dialog. It reads the tag's bytes
' from the file named in OpenFileDialog1 at the tag's offset and size, optionally swaps them for
' parsed bytes, and writes them as the main output file. The scan, items and per-type calls run
' first; the writes that follow read ref, dep, lone, the current item lists and the raw-data
' arrays. Alongside the main file it writes a pipe-separated .data text file and, for some tag
' types, numbered .raw chunk files with a matching .rawd index.
Option Strict Off
Option Explicit On
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Exports tag tagnum. With prompt False it writes under the folder chosen in
    ''' FolderBrowserDialog1 with no dialog; otherwise it asks for a file name. With parser True
    ''' it writes the parsed bytes instead of the bytes read from the map.
    ''' </summary>
    Private Sub savemeta(ByVal tagnum As Object, ByVal prompt As Object, ByVal disable As Object, ByVal parser As Object)
        Dim n, b, Temp, m, ee As Object
        Dim e As String
        ' filez is the tag's name. It may contain backslashes, which later become subfolders under
        ' the output directory.
        Dim filez As String = my.Name(tagnum)
        If filez = vbNullString Then
            filez = ""
        End If

        ' Silent mode builds the path as name[type].meta, or name[type].sbsp when the type is
        ' sbsp. For example, name "a\b" with type "mode" gives SelectedPath\a\b[mode].meta.
        If prompt = False Then
            If my.TagType(tagnum) <> "sbsp" Then
                e = FolderBrowserDialog1.SelectedPath & "\" & filez & "[" & my.TagType(tagnum) & "].meta"
            Else
                e = FolderBrowserDialog1.SelectedPath & "\" & filez & "[" & my.TagType(tagnum) & "].sbsp"
            End If
        Else
            ' Only the part after the last backslash goes into the dialog's default name. For
            ' filez = "a\b\c", LastIndexOf gives 3, so Mid(filez, 5, 5 - 4) returns "c".
            If filez.LastIndexOf("\") <> -1 Then
                Dim jjj As String = my.TagType(tagnum)
                ' Angle brackets in the type become braces because Windows does not allow < or >
                ' in file names.
                jjj = jjj.Replace("<", "{")
                jjj = jjj.Replace(">", "}")
                If my.TagType(tagnum) <> "sbsp" Then
                    SaveFileDialog1.FileName = Mid(filez, filez.LastIndexOf("\") + 2, Len(filez) - (filez.LastIndexOf("\") + 1)) & "[" & jjj & "].meta"
                Else
                    SaveFileDialog1.FileName = Mid(filez, filez.LastIndexOf("\") + 2, Len(filez) - (filez.LastIndexOf("\") + 1)) & "[" & jjj & "].sbsp"
                End If
            Else
                Dim jjj As String = my.TagType(tagnum)
                jjj = jjj.Replace("<", "{")
                jjj = jjj.Replace(">", "}")
                If my.TagType(tagnum) <> "sbsp" Then
                    SaveFileDialog1.FileName = filez & "[" & jjj & "].meta"
                Else
                    SaveFileDialog1.FileName = filez & "[" & jjj & "].sbsp"
                End If
            End If
            ' Cancelling returns before the map is opened or any file is created.
            If SaveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If
            e = SaveFileDialog1.FileName
        End If

        ' The replacement is applied to the whole path, so silent-mode paths and any brackets in
        ' the name are also converted.
        e = e.Replace("<", "{")
        e = e.Replace(">", "}")

        If prompt = False Then
            ' The resolved path must stay inside the selected folder; a name whose ".." segments
            ' lead outside makes the sub return with nothing written. The trailing backslash stops
            ' a sibling such as C:\output from passing a prefix test against C:\out.
            Dim baseDir As String = Path.GetFullPath(FolderBrowserDialog1.SelectedPath & "\")
            If Not Path.GetFullPath(e).StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
                Exit Sub
            End If
        End If

        ' b is the 0-based index of the last backslash or directory separator. Mid(e, 1, b) is the
        ' directory without that backslash. CreateDirectory also builds any subfolders that
        ' come from the tag name.
        b = e.LastIndexOfAny(New Char() {"\"c, Path.DirectorySeparatorChar})

        Temp = Mid(e, 1, b)
        Directory.CreateDirectory(Temp)
        ' Every later output path is built from SaveFileDialog1.FileName, so setting it here makes
        ' both modes write to e.
        SaveFileDialog1.FileName = e
        Dim obj As FileStream
        Dim br As BinaryReader
        ' The source is the map file from OpenFileDialog1, opened with FileMode.Open, so it must
        ' already exist. It is closed before any output is created.
        obj = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
        br = New BinaryReader(obj)
        br.BaseStream.Seek(my.Offset(tagnum), SeekOrigin.Begin)

        ' meta is declared outside this method. ReadBytes replaces the ReDim'd array and returns
        ' fewer bytes if the stream ends before my.Size(tagnum).
        ReDim meta(my.Size(tagnum) - 1)
        meta = br.ReadBytes(my.Size(tagnum))
        br.Close()
        obj.Close()

        ' With parser True, parse runs and its my.Meta result replaces the bytes just read, so the
        ' read above only matters when parser is False.
        If parser = True Then
            parse(tagnum)
            meta = my.Meta
        End If
        ' map.Scanned is set True after one scan, so later exports skip scanning until something
        ' clears the flag.
        If Not map.Scanned Then
            If my.TagType(tagnum) <> "sbsp" Then
                Call ScanMeta(my.Offset(tagnum), my.Size(tagnum), False, False, OpenFileDialog1.FileName)
                map.Scanned = True
            Else
                ' u is the index in bsp.Tag that equals map.SelectedTag, not tagnum. If nothing
                ' matches, u stays 0.
                Dim u = 0
                For m = 0 To UBound(bsp.Magic)
                    If bsp.Tag(m) = map.SelectedTag Then u = m : Exit For
                Next m
                Call ScanBSP(my.Offset(tagnum), my.Size(tagnum), u, True, False)
                map.Scanned = True
            End If
        End If

        ' This call runs before the ScriptReference loop below, which reads my.CurrentItems and
        ' my.CurrentItemsOff.
        Call items(tagnum, False)

        ' Each type check calls a routine before the matching raw-export block further down reads
        ' h2x.ModelData, anim, bitm, prtm or decr. The type strings must match exactly, including
        ' the upper-case PRTM and DECR.
        If my.TagType(tagnum) = "mode" Then
            Me.ModelData(my.Offset(tagnum), my.Size(tagnum))
        End If
        If my.TagType(tagnum) = "jmad" Then
            AnimationData(my.Offset(tagnum), my.Size(tagnum))
        End If

        If my.TagType(tagnum) = "bitm" Then
            BitmData(my.Offset(tagnum), my.Size(tagnum))
        End If

        If my.TagType(tagnum) = "PRTM" Then
            PRTMData(my.Offset(tagnum), my.Size(tagnum))
        End If

        If my.TagType(tagnum) = "DECR" Then
            DECRData(my.Offset(tagnum), my.Size(tagnum))
        End If

        ' FileMode.Create truncates any existing file, so re-exporting overwrites the earlier
        ' output.
        obj = New FileStream(SaveFileDialog1.FileName, FileMode.Create)
        Dim wr As BinaryWriter
        wr = New BinaryWriter(obj)
        wr.BaseStream.Seek(0, SeekOrigin.Begin)
        wr.Write(meta)
        wr.Close()
        obj.Close()

        ' The .data file sits beside the output as name.ext.data and holds one record per line,
        ' with fields separated by "|".
        obj = New FileStream(SaveFileDialog1.FileName & ".data", FileMode.Create)

        Dim sw As StreamWriter
        sw = New StreamWriter(obj)
        sw.BaseStream.Seek(0, SeekOrigin.Begin)

        ' Str puts a leading space before non-negative numbers and Trim removes it; for example,
        ' Str(42) is " 42", which is written as "42".
        sw.WriteLine("Filename|" & my.Name(tagnum))
        sw.WriteLine("TagType|" & my.TagType(tagnum))
        For n = 0 To (ref.Count - 1)
            ' A Reflexive record gives the location, the translation minus offset, and the packet
            ' count. It then gives "type-name" of the tag named by ref.InTag(n) and that tag's
            ' size.
            sw.WriteLine("Reflexive|" & Trim(Str(ref.Location(n))) & "|" & Trim(Str(ref.TranslationMinusOffset(n))) & "|" & Trim(Str(ref.PacketCount(n))) & "|" & my.TagType(ref.InTag(n)) & "-" & my.Name(ref.InTag(n)) & "|" & Trim(Str(my.Size(ref.InTag(n)))))
        Next
        For n = 0 To (dep.Count - 1)
            ' Entries named "Nulled Out" are skipped. dep and lone both produce TagReference lines
            ' in the same location|name|type format.
            If dep.Name(n) <> "Nulled Out" Then
                sw.WriteLine("TagReference|" & Trim(Str(dep.Location(n))) & "|" & Trim(dep.Name(n)) & "|" & Trim(dep.TagType(n)))
            End If
        Next
        For n = 0 To (lone.Count - 1)
            If lone.Name(n) <> "Nulled Out" Then
                sw.WriteLine("TagReference|" & Trim(Str(lone.Location(n))) & "|" & Trim(lone.Name(n)) & "|" & Trim(lone.TagType(n)))
            End If
        Next

        Dim p As Object
        ' One ScriptReference line per entry pairs the item name looked up through item.itemname
        ' with its offset from my.CurrentItemsOff.
        For n = 0 To UBound(my.CurrentItems)
            p = item.itemname(my.CurrentItems(n))
            sw.WriteLine("ScriptReference|" + p + "|" + Trim(Str(my.CurrentItemsOff(n))))
        Next
        sw.Close()
        obj.Close()
        ' For mode tags, each index of VerticeCount gets its own file, such as out.meta(0).raw and
        ' out.meta(1).raw, holding RawSize(n) bytes of RawData(n).
        If my.TagType(tagnum) = "mode" Then
            For n = 0 To UBound(h2x.ModelData.VerticeCount)
                obj = New FileStream(SaveFileDialog1.FileName & "(" & Trim(Str(n)) & ")" & ".raw", FileMode.Create)

                wr = New BinaryWriter(obj)
                wr.BaseStream.Write(h2x.ModelData.RawData(n), 0, h2x.ModelData.RawSize(n))
                wr.Close()
                obj.Close()
            Next n

            obj = New FileStream(SaveFileDialog1.FileName & ".rawd", FileMode.Create)

            sw = New StreamWriter(obj)

            ' The .rawd index starts with two header lines (RawSize, External). Each following
            ' line is size|offset|map in file order, so the third line describes (0).raw.
            sw.WriteLine("RawSize|" & Trim(Str(h2x.ModelData.TotalSize)))
            sw.WriteLine("External|" & Trim(Str(map.ExternalMap)))
            For n = 0 To UBound(h2x.ModelData.VerticeCount)
                sw.WriteLine(Trim(Str(h2x.ModelData.RawSize(n))) & "|" & Trim(Str(h2x.ModelData.RawOffset(n))) & "|" & Trim(Str(h2x.ModelData.ExternalMap(n))))
            Next n
            sw.Close()
            obj.Close()
        End If
        If my.TagType(tagnum) = "jmad" Then
            ' Animation chunk files are counted by anim.ReflexCount(7). Their .rawd lines are
            ' counted by UBound(anim.RawOffset) and follow an InternalRawSize header.
            For n = 0 To anim.ReflexCount(7) - 1
                obj = New FileStream(SaveFileDialog1.FileName & "(" & Trim(Str(n)) & ")" & ".raw", FileMode.Create)

                wr = New BinaryWriter(obj)
                wr.BaseStream.Write(anim.RawData(n), 0, anim.RawSize(n))
                wr.Close()
                obj.Close()
            Next n

            obj = New FileStream(SaveFileDialog1.FileName & ".rawd", FileMode.Create)

            sw = New StreamWriter(obj)

            sw.WriteLine("InternalRawSize|" & Trim(Str(anim.RealSize)))
            sw.WriteLine("External|" & Trim(Str(map.ExternalMap)))
            For n = 0 To UBound(anim.RawOffset)
                sw.WriteLine(Trim(Str(anim.RawSize(n))) & "|" & Trim(Str(anim.RawOffset(n))) & "|" & Trim(Str(anim.ExternalMap(n))))
            Next n
            sw.Close()
            obj.Close()
        End If
        If my.TagType(tagnum) = "bitm" Then
            ' total numbers bitmap chunks across both loop levels. With SubMapCount {2, 1}, map 0
            ' gives (0) and (1) and map 1 gives (2); the .rawd lines follow the same nested order.
            Dim total = 0
            For n = 0 To UBound(bitm.ExternalMap)
                For ee = 0 To (bitm.SubMapCount(n) - 1)
                    obj = New FileStream(SaveFileDialog1.FileName & "(" & Trim(Str(total)) & ")" & ".raw", FileMode.Create)

                    wr = New BinaryWriter(obj)
                    ' The whole array is written, using its Length rather than bitm.RawSize, which
                    ' appears only in the index.
                    wr.BaseStream.Write(bitm.RawData(n)(ee), 0, (bitm.RawData(n)(ee).Length))
                    wr.Close()
                    obj.Close()
                    total = total + 1
                Next ee
            Next n
            obj = New FileStream(SaveFileDialog1.FileName & ".rawd", FileMode.Create)

            sw = New StreamWriter(obj)

            sw.WriteLine("InternalRawSize|" & Trim(Str(bitm.RealSize)))
            sw.WriteLine("External|" & Trim(Str(map.ExternalMap)))
            For n = 0 To UBound(bitm.ExternalMap)
                For ee = 0 To (bitm.SubMapCount(n) - 1)
                    sw.WriteLine(Trim(Str(bitm.RawSize(n)(ee))) & "|" & Trim(Str(bitm.RawOffset(n)(ee))) & "|" & Trim(Str(bitm.ExternalMap(n)(ee))))
                Next ee
            Next n
            sw.Close()
            obj.Close()
        End If
        ' PRTM and DECR each export a single unnumbered .raw file. Their .rawd holds the External
        ' line and one size|offset|map line.
        If my.TagType(tagnum) = "PRTM" Then
            obj = New FileStream(SaveFileDialog1.FileName & ".raw", FileMode.Create)

            wr = New BinaryWriter(obj)

            wr.BaseStream.Write(prtm.RawData, 0, prtm.RawSize)
            wr.Close()
            obj.Close()

            obj = New FileStream(SaveFileDialog1.FileName & ".rawd", FileMode.Create)

            sw = New StreamWriter(obj)

            sw.WriteLine("External|" & Trim(Str(map.ExternalMap)))
            sw.WriteLine(Trim(Str(prtm.RawSize)) & "|" & Trim(Str(prtm.RawOffset)) & "|" & Trim(Str(prtm.RawMap)))
            sw.Close()
            obj.Close()
        End If
        If my.TagType(tagnum) = "DECR" Then
            obj = New FileStream(SaveFileDialog1.FileName & ".raw", FileMode.Create)

            wr = New BinaryWriter(obj)

            wr.BaseStream.Write(decr.RawData, 0, decr.RawSize)
            wr.Close()
            obj.Close()

            obj = New FileStream(SaveFileDialog1.FileName & ".rawd", FileMode.Create)

            sw = New StreamWriter(obj)

            sw.WriteLine("External|" & Trim(Str(map.ExternalMap)))
            sw.WriteLine(Trim(Str(decr.RawSize)) & "|" & Trim(Str(decr.RawOffset)) & "|" & Trim(Str(decr.RawMap)))
            sw.Close()
            obj.Close()
        End If

        ' BSP raw data comes in four groups written to .raw1 to .raw4. Each group's files are
        ' named by both indices, for example out.sbsp(1)(0).raw2. Each group has its own .rawd1 to
        ' .rawd4 listing size|offset|map in the same nested order.
        If my.TagType(tagnum) = "sbsp" Then
            For n = 0 To UBound(bsp.BSPModel1Offset)
                For ee = 0 To UBound(bsp.BSPModel1Offset(n))
                    obj = New FileStream(SaveFileDialog1.FileName & "(" & Trim(Str(n)) & ")(" & Trim(Str(ee)) & ")" & ".raw1", FileMode.Create)
                    wr = New BinaryWriter(obj)
                    wr.BaseStream.Write(bsp.BSPModel1Raw(n)(ee), 0, bsp.BSPModel1Size(n)(ee))
                    wr.Close()
                    obj.Close()
                Next ee
            Next n
            obj = New FileStream(SaveFileDialog1.FileName & ".rawd1", FileMode.Create)
            sw = New StreamWriter(obj)
            For n = 0 To UBound(bsp.BSPModel1Offset)
                For ee = 0 To UBound(bsp.BSPModel1Offset(n))
                    sw.WriteLine(Trim(Str(bsp.BSPModel1Size(n)(ee))) & "|" & Trim(Str(bsp.BSPModel1Offset(n)(ee))) & "|" & Trim(Str(bsp.BSPModel1Map(n)(ee))))
                Next ee
            Next n
            sw.Close()
            obj.Close()
            For n = 0 To UBound(bsp.BSPModel2Offset)
                For ee = 0 To UBound(bsp.BSPModel2Offset(n))
                    obj = New FileStream(SaveFileDialog1.FileName & "(" & Trim(Str(n)) & ")(" & Trim(Str(ee)) & ")" & ".raw2", FileMode.Create)

                    wr = New BinaryWriter(obj)

                    wr.BaseStream.Write(bsp.BSPModel2Raw(n)(ee), 0, bsp.BSPModel2Size(n)(ee))
                    wr.Close()
                    obj.Close()
                Next ee
            Next n
            obj = New FileStream(SaveFileDialog1.FileName & ".rawd2", FileMode.Create)

            sw = New StreamWriter(obj)

            For n = 0 To UBound(bsp.BSPModel2Offset)
                For ee = 0 To UBound(bsp.BSPModel2Offset(n))
                    sw.WriteLine(Trim(Str(bsp.BSPModel2Size(n)(ee))) & "|" & Trim(Str(bsp.BSPModel2Offset(n)(ee))) & "|" & Trim(Str(bsp.BSPModel2Map(n)(ee))))
                Next ee
            Next n
            sw.Close()
            obj.Close()

            For n = 0 To UBound(bsp.LightMapModelOffset)
                For ee = 0 To UBound(bsp.LightMapModelOffset(n))
                    obj = New FileStream(SaveFileDialog1.FileName & "(" & Trim(Str(n)) & ")(" & Trim(Str(ee)) & ")" & ".raw3", FileMode.Create)

                    wr = New BinaryWriter(obj)

                    wr.BaseStream.Write(bsp.LightMapModelRaw(n)(ee), 0, bsp.LightMapModelSize(n)(ee))
                    wr.Close()
                    obj.Close()
                Next ee
            Next n
            obj = New FileStream(SaveFileDialog1.FileName & ".rawd3", FileMode.Create)

            sw = New StreamWriter(obj)

            For n = 0 To UBound(bsp.LightMapModelOffset)
                For ee = 0 To UBound(bsp.LightMapModelOffset(n))
                    sw.WriteLine(Trim(Str(bsp.LightMapModelSize(n)(ee))) & "|" & Trim(Str(bsp.LightMapModelOffset(n)(ee))) & "|" & Trim(Str(bsp.LightMapModelMap(n)(ee))))
                Next ee
            Next n
            sw.Close()
            obj.Close()

            For n = 0 To UBound(bsp.BSPModel4Offset)
                For ee = 0 To UBound(bsp.BSPModel4Offset(n))
                    obj = New FileStream(SaveFileDialog1.FileName & "(" & Trim(Str(n)) & ")(" & Trim(Str(ee)) & ")" & ".raw4", FileMode.Create)

                    wr = New BinaryWriter(obj)

                    wr.BaseStream.Write(bsp.BSPModel4Raw(n)(ee), 0, bsp.BSPModel4Size(n)(ee))
                    wr.Close()
                    obj.Close()
                Next ee
            Next n
            obj = New FileStream(SaveFileDialog1.FileName & ".rawd4", FileMode.Create)

            sw = New StreamWriter(obj)

            For n = 0 To UBound(bsp.BSPModel4Offset)
                For ee = 0 To UBound(bsp.BSPModel4Offset(n))
                    sw.WriteLine(Trim(Str(bsp.BSPModel4Size(n)(ee))) & "|" & Trim(Str(bsp.BSPModel4Offset(n)(ee))) & "|" & Trim(Str(bsp.BSPModel4Map(n)(ee))))
                Next ee
            Next n
            sw.Close()
            obj.Close()
        End If
        ' Only prompt mode shows the confirmation box; silent mode finishes without any message.
        If prompt = True Then MsgBox("Done")

    End Sub
End Class
