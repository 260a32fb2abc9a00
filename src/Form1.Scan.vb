' Scans a map file word by word for links between tags and lists what it finds. ScanMeta walks a
' tag's meta and ScanBSP walks a BSP region; both read one 32-bit word at a time and sort it into
' reflexive pointers (ref), tag-ID dependencies (dep) or lone IDs (lone). Each scan rebuilds those
' shared arrays from scratch, so ShowIt must run after a scan for ListView1 to show the current
' results. FindByOff and FindByID map a file offset or an ID to a tag index by linear search over
' the first map.MetaCount tags, and items runs a similar word scan for string-id references. The
' save button passes the selected tag to savemeta or saverecursive.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    ''' <summary>
    ''' Shows scan progress as a percentage; both scans reset it to 0 when they finish or fail.
    ''' </summary>
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
#End Region

    ''' <summary>
    ''' Results of the last ScanMeta or ScanBSP call, filled from index 0 to Count - 1 and read by
    ''' ShowIt; each scan reallocates the arrays, so earlier results are lost.
    ''' </summary>
    Dim dep As DependencyInfo
    Dim lone As LoneIDInfo

    Private Sub savemetabutton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles savemetabutton.Click
        ' -1 means no tag is selected, and then nothing is saved.
        If Not map.SelectedTag = -1 Then
            If Not recursive.Checked Then
                ' Checked is True for both the checked and indeterminate states, so the last
                ' savemeta argument is True whenever parseit is not plainly unchecked.
                If parseit.CheckState = 1 Or parseit.Checked Then
                    savemeta(map.SelectedTag, True, True, True)
                Else
                    savemeta(map.SelectedTag, True, True, False)
                End If
            Else
                saverecursive(map.SelectedTag)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends each enabled group in a fixed order: dependencies, lone IDs, then reflexives. With
    ''' clear False, the rows add to what the list already holds.
    ''' </summary>
    Sub ShowIt(ByVal clear As Boolean)
        If clear Then ListView1.Items.Clear()
        Dim q
        If prog.ShowDepend Then
            For q = 0 To dep.Count - 1
                ListView1.Items.Add(dep.TagType(q) + " - " + dep.Name(q))
            Next
        End If
        If prog.ShowLoneID Then
            For q = 0 To lone.Count - 1
                ListView1.Items.Add(lone.TagType(q) + " - " + lone.Name(q))
            Next
        End If
        If prog.ShowReflexive Then
            For q = 0 To ref.Count - 1
                If ref.InTag(q) <> -1 Then
                    ' Example row: a reflexive with 3 chunks found 0x1C past the scan start, whose
                    ' pointer decodes to 0x4A0, shows as "(3) 0x1C | 0x4A0 | type - name".
                    ListView1.Items.Add("(" & Trim(Str(ref.PacketCount(q))) & ") 0x" & Hex(ref.Location(q)) & " | 0x" & Hex(ref.Translation(q)) & " | " & my.TagType(ref.InTag(q)) & " - " & my.Name(ref.InTag(q)))
                Else
                    ListView1.Items.Add("(" & Trim(Str(ref.PacketCount(q))) & ") 0x" & Hex(ref.Location(q)) & " | 0x" & Hex(ref.Translation(q)) & " | " & "Not In Tag")
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads xsize/4 words starting at file offset xoff of the file at path. progress False shows
    ''' the bar and pumps messages; disable True locks the form until the scan ends. A word that,
    ''' less map.SecondaryMagic, falls between my.Offset(0) and map.FileSize is treated as a
    ''' pointer, and any other word as a possible tag ID.
    ''' </summary>
    Sub ScanMeta(ByVal xoff, ByVal xsize, ByVal disable, ByVal progress, ByVal path)
        ' Each array gets slots 0 to 10000, and the counts below restart filling at 0.
        ReDim dep.Location(10000), dep.ID(10000), dep.TagType(10000), dep.Name(10000), dep.InTag(10000)
        ReDim ref.Location(10000), ref.Translation(10000), ref.PacketCount(10000), ref.TranslationMinusOffset(10000), ref.InTag(10000)
        ReDim lone.Location(10000), lone.ID(10000), lone.TagType(10000), lone.Name(10000), lone.InTag(10000)
        dep.Count = 0
        ref.Count = 0
        lone.Count = 0
        Dim sr As BinaryReader
        Dim rID
        Dim refID
        Dim maybepointer
        Dim foundident
        Dim intagtypes As Integer
        Dim tmpcalc
        Dim metast As String
        Dim tagtypeid
        Dim i

        rID = Convert.ToInt32("81000000", 16)

        If disable = True Then Enabled = False
        Dim fs As New FileStream(path, FileMode.Open)
        sr = New BinaryReader(fs)
        Try
            sr.BaseStream.Seek(xoff, SeekOrigin.Begin)
            ' xsize is counted in 4-byte words: with xsize 400 the loop runs i = 0 to 99.
            For i = 0 To xsize / 4 - 1
                If progress = False Then
                    ' Percent done: with 100 words, i = 50 gives 50 / 0.99 ≈ 50.5, stored as a
                    ' whole number. The guard avoids a zero divisor when there is only one word.
                    If xsize / 4 > 1 Then ProgressBar1.Value = i / ((xsize / 4 - 1) / 100)
                    ' Lets the form repaint and handle input during a long scan.
                    Application.DoEvents()
                End If
                intagtypes = sr.ReadInt32()
                maybepointer = intagtypes - map.SecondaryMagic

                If (maybepointer > my.Offset(0)) And (maybepointer < map.FileSize) Then
                    ' Offset of the word before the current one. A reflexive is read as an Int16
                    ' count and an Int16 field at that word, followed by the pointer.
                    tmpcalc = xoff + ((i - 1) * 4)

                    sr.BaseStream.Seek(tmpcalc, SeekOrigin.Begin)
                    Dim locIntChunkCount As Integer = sr.ReadInt16()
                    Dim tagFieldID As Integer = sr.ReadInt16()
                    ' Reading the pointer word again leaves the stream just past word i, where the
                    ' loop expects it; without this read the next ReadInt32 would be out of step.
                    sr.ReadInt32()
                    ' Only a positive chunk count with a zero second half is taken as a reflexive.
                    If (locIntChunkCount > 0) And (tagFieldID = 0) Then
                        ref.InTag(ref.Count) = FindByOff(maybepointer)

                        If Not ref.InTag(ref.Count) = -1 Then
                            ' Location is the count word's offset from xoff, one word before the
                            ' pointer: i = 5 gives 16.
                            ref.Location(ref.Count) = (i * 4) - 4
                            ref.Translation(ref.Count) = maybepointer
                            ref.PacketCount(ref.Count) = locIntChunkCount

                            ' Pointers into other tags are stored relative to that tag's meta
                            ' start, and pointers into the selected tag relative to xoff.
                            If Not ref.InTag(ref.Count) = map.SelectedTag Then
                                ref.TranslationMinusOffset(ref.Count) = maybepointer - my.Offset(ref.InTag(ref.Count))
                            Else
                                ref.TranslationMinusOffset(ref.Count) = maybepointer - xoff
                            End If

                            ref.Count += 1
                        End If
                    End If
                Else
                    ' Not a pointer, so the word is looked up as a tag ID; -1 is also accepted and
                    ' marks a nulled reference.
                    foundident = Array.IndexOf(my.Ident, intagtypes)
                    If ((Not foundident = -1) Or (intagtypes = -1)) And Not foundident = map.MetaCount Then
                        ' At file offset 0 the first word has no word before it, so the class read
                        ' is skipped.
                        If (xoff = 0) And (i = 0) Then
                        Else
                            refID = xoff + ((i - 1) * 4)

                            sr.BaseStream.Seek(refID, SeekOrigin.Begin)
                            ' The four bytes before the ID are reversed into the four-character
                            ' class string. The ID word is then read again to restore the stream
                            ' position.
                            metast = StrReverse(Chr(sr.ReadByte()) & Chr(sr.ReadByte()) & Chr(sr.ReadByte()) & Chr(sr.ReadByte()))
                            sr.ReadInt32()
                        End If


                        ' A class listed in tagtypes makes this a dependency (a class and ID
                        ' pair); otherwise the ID stands alone and its class comes from
                        ' my.TagType.
                        tagtypeid = tagtypes.FindString(metast)
                        If Not tagtypeid = -1 Then
                            dep.InTag(dep.Count) = foundident
                            dep.ID(dep.Count) = intagtypes
                            dep.TagType(dep.Count) = metast
                            If Not intagtypes = -1 Then dep.Name(dep.Count) = my.Name(foundident) Else dep.Name(dep.Count) = "Nulled Out"
                            ' Dependency and lone locations point at the ID word itself, while
                            ' reflexive locations point one word earlier.
                            dep.Location(dep.Count) = i * 4
                            dep.Count += 1
                        Else
                            ' A lone -1 has no tag to name, so it is dropped.
                            If Not intagtypes = -1 Then
                                lone.InTag(lone.Count) = foundident
                                lone.ID(lone.Count) = intagtypes
                                lone.TagType(lone.Count) = my.TagType(foundident)
                                lone.Name(lone.Count) = my.Name(foundident)
                                lone.Location(lone.Count) = i * 4
                                lone.Count += 1
                            End If
                        End If
                    End If
                End If


            Next
        Finally
            ' A scan that fails midway still releases the map and the window.
            ProgressBar1.Value = 0
            If disable = True Then Enabled = True
            sr.Close()
            fs.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Runs the same word scan as ScanMeta over the file chosen in OpenFileDialog1. Pointers here
    ''' are decoded with BSP bspnum's magic and must fall strictly inside that BSP's offset and
    ''' size.
    ''' </summary>
    Sub ScanBSP(ByVal xoff, ByVal xsize, ByVal bspnum, ByVal disable, ByVal progress)

        ReDim dep.Location(10000), dep.ID(10000), dep.TagType(10000), dep.Name(10000), dep.InTag(10000)
        ReDim ref.Location(10000), ref.Translation(10000), ref.PacketCount(10000), ref.TranslationMinusOffset(10000), ref.InTag(10000)
        ReDim lone.Location(10000), lone.ID(10000), lone.TagType(10000), lone.Name(10000), lone.InTag(10000)
        dep.Count = 0
        ref.Count = 0
        lone.Count = 0
        Dim sr As BinaryReader
        Dim rID
        Dim refID
        Dim maybepointer
        Dim foundident
        Dim intagtypes As Integer
        Dim tmpcalc
        Dim metast
        Dim i

        rID = Convert.ToInt32("81000000", 16)

        If disable = True Then Enabled = False
        Dim fs As New FileStream(OpenFileDialog1.FileName, FileMode.Open)
        sr = New BinaryReader(fs)
        Try
            sr.BaseStream.Seek(xoff, SeekOrigin.Begin)
            For i = 0 To xsize / 4 - 1
                If progress = False Then
                    If xsize / 4 > 1 Then ProgressBar1.Value = i / ((xsize / 4 - 1) / 100)
                    Application.DoEvents()
                End If
                intagtypes = sr.ReadInt32()
                maybepointer = intagtypes - bsp.Magic(bspnum)

                If (maybepointer > bsp.Offset(bspnum)) And (maybepointer < (bsp.Offset(bspnum) + bsp.Size(bspnum))) Then
                    tmpcalc = xoff + ((i - 1) * 4)

                    sr.BaseStream.Seek(tmpcalc, SeekOrigin.Begin)
                    Dim locIntChunkCount As Integer = sr.ReadInt16()
                    Dim tagFieldID As Integer = sr.ReadInt16()
                    sr.ReadInt32()
                    ' Unlike ScanMeta, there is no count or field check: every in-range pointer
                    ' that lands in a tag becomes a reflexive, and its TranslationMinusOffset is
                    ' always relative to xoff.
                    ref.InTag(ref.Count) = FindByOff(maybepointer)

                    If Not ref.InTag(ref.Count) = -1 Then
                        ref.Location(ref.Count) = (i * 4) - 4
                        ref.Translation(ref.Count) = maybepointer
                        ref.PacketCount(ref.Count) = locIntChunkCount
                        ref.TranslationMinusOffset(ref.Count) = maybepointer - xoff
                        ref.Count += 1
                    End If

                Else
                    foundident = Array.IndexOf(my.Ident, intagtypes)
                    If ((Not foundident = -1) Or (intagtypes = -1)) And Not foundident = map.MetaCount Then
                        refID = xoff + ((i - 1) * 4)

                        sr.BaseStream.Seek(refID, SeekOrigin.Begin)
                        metast = StrReverse(Chr(sr.ReadByte()) & Chr(sr.ReadByte()) & Chr(sr.ReadByte()) & Chr(sr.ReadByte()))
                        sr.ReadInt32()

                        If tagtypes.FindString(metast) <> -1 Then
                            dep.InTag(dep.Count) = foundident
                            dep.ID(dep.Count) = intagtypes
                            dep.TagType(dep.Count) = metast
                            If Not intagtypes = -1 Then dep.Name(dep.Count) = my.Name(foundident) Else dep.Name(dep.Count) = "Nulled Out"
                            dep.Location(dep.Count) = i * 4
                            dep.Count += 1
                        Else
                            If Not intagtypes = -1 Then
                                lone.InTag(lone.Count) = foundident
                                lone.ID(lone.Count) = intagtypes
                                lone.TagType(lone.Count) = my.TagType(foundident)
                                lone.Name(lone.Count) = my.Name(foundident)
                                lone.Location(lone.Count) = i * 4
                                lone.Count += 1
                            End If
                        End If
                    End If
                End If
            Next
        Finally
            ' A scan that fails midway still releases the map and the window.
            ProgressBar1.Value = 0
            If disable = True Then Enabled = True
            sr.Close()
            fs.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the index of the first of the first map.MetaCount tags whose ID equals xid, or -1
    ''' when none matches.
    ''' </summary>
    Function FindByID(ByVal xid As Integer)
        Dim i
        Dim retval As Object = -1
        For i = 0 To map.MetaCount - 1
            If my.Ident(i) = xid Then retval = i : Exit For
        Next
        Return retval
    End Function

    ''' <summary>
    ''' Linear search that returns the first index whose meta holds the file offset xoff, or -1
    ''' when it lies in no tag.
    ''' </summary>
    Function FindByOff(ByVal xoff)
        Dim i
        Dim retval As Object = -1
        For i = 0 To map.MetaCount - 1
            ' Ranges are half-open: an offset equal to my.Offset(i) + my.Size(i) is not in tag i.
            If xoff >= my.Offset(i) And xoff < my.Offset(i) + my.Size(i) Then retval = i : Exit For
        Next
        Return retval
    End Function

    ''' <summary>
    ''' Finds the string-id references in tag tagnum's meta: an Int16 item index, a zero byte and a
    ''' byte holding that item name's length, at each word. Their item indexes go to
    ''' my.CurrentItems and their offsets within the meta to my.CurrentItemsOff; with show set,
    ''' their names are listed in ListView1.
    ''' </summary>
    Sub items(ByVal tagnum, ByVal show)
        Dim fs As New FileStream(OpenFileDialog1.FileName, FileMode.Open)
        Dim sr As New BinaryReader(fs)
        sr.BaseStream.Seek(my.Offset(tagnum), SeekOrigin.Begin)
        ' The whole meta is read into memory once, and the loop below works on this copy.
        Dim data() As Byte = sr.ReadBytes(my.Size(tagnum))
        sr.Close()
        fs.Close()
        Dim found As New ArrayList, foundoff As New ArrayList
        Dim i, index
        ' Stopping at data.Length - 4 keeps bytes i to i + 3 in range: with 10 bytes, i takes only
        ' the values 0 and 4.
        For i = 0 To data.Length - 4 Step 4
            index = BitConverter.ToInt16(data, i)
            If index >= 0 And index <= UBound(item.itemname) And data(i + 2) = 0 Then
                ' Example: the bytes 05 00 00 07 match when item name 5 is seven characters long;
                ' the recorded offset i is relative to the meta start.
                If data(i + 3) = Len(item.itemname(index)) Then found.Add(index) : foundoff.Add(i)
            End If
        Next
        my.CurrentItems = found.ToArray()
        my.CurrentItemsOff = foundoff.ToArray()
        If show Then
            ListView1.Items.Clear()
            ' Names are listed in the order found, duplicates included.
            For Each index In found
                ListView1.Items.Add(item.itemname(index))
            Next
        End If
    End Sub

End Class
