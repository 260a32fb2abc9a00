Option Strict Off
Option Explicit On 
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds one tag's meta as a self-contained buffer. The tag's own bytes come first, then the
    ''' chunks its reflexives point at are appended, and the reflexive pointers are rewritten to the
    ''' chunks' new positions. The result lands in my.Meta and in the scratch file "bleh.crap", and
    ''' ref is rescanned from it. A tagnum of -1 does nothing.
    ''' </summary>
    Private Sub parse(ByVal tagnum)
        If tagnum <> -1 Then
            ' ref must describe this tag's reflexives before the walk below. Once parse has
            ' finished, map.Scanned is True and this scan is skipped.
            If map.Scanned = False Then ScanMeta(my.Offset(tagnum), my.Size(tagnum), False, True, OpenFileDialog1.FileName)
            Dim scannedtag = tagnum, blockcount
            ' Blocks and pointer entries use indices 0 to 1000, so a tag that needs more throws
            ' IndexOutOfRangeException.
            Const bitmapcount As Integer = 1000
            Dim magic(bitmapcount)() As Byte
            ' realx is the running length of the buffer being built, which is also the offset
            ' where the next appended chunk starts.
            Dim realx = 0
            Dim offs(bitmapcount), size(bitmapcount)
            blockcount = 0
            Dim modelcount = 0
            Dim reflexnum
            Dim t
            Dim i, i2
            Dim chunkend
            Dim fs As FileStream = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
            Dim br As BinaryReader = New BinaryReader(fs)
            br.BaseStream.Seek(my.Offset(tagnum), SeekOrigin.Begin) ' reflex stuff
            ' Block 0 is the whole tag, so tag-relative offsets stay valid in the new buffer: a
            ' reflexive at tag offset 16 is also at buffer offset 16.
            magic(blockcount) = br.ReadBytes(my.Size(tagnum))
            realx = realx + my.Size(tagnum)
            blockcount = blockcount + 1
            br.Close()
            fs.Close()
            ' copiedend holds, per depth and reflexive, the buffer end after that reflexive's
            ' chunk was appended, so the same chunk is not read twice.
            Dim copiedend(bitmapcount)() As Object, reflexcount As Object
            copiedend(0) = New Object(bitmapcount) {}
            reflexcount = ref.Count
            ' pointernum maps a reflexive to the pointer entry it became, by depth and then
            ' reflexive index. The duplicate checks read size() through it to reuse an earlier
            ' destination.
            Dim pointernum(bitmapcount)() As Object
            pointernum(0) = New Object(bitmapcount) {}
            For t = 0 To reflexcount - 1
                If scannedtag <> tagnum Then
                    scannedtag = tagnum
                    ScanMeta(my.Offset(tagnum), my.Size(tagnum), False, True, OpenFileDialog1.FileName)
                End If
                If ref.InTag(t) = tagnum Then
                    Dim followed(bitmapcount) As Object
                    Dim listin = 0
                    For i = 0 To ref.Count - 1
                        ' A reflexive whose target equals an earlier one's gets no new chunk. It
                        ' takes that earlier entry's destination, and the rest of this reflexive's
                        ' walk is skipped.
                        If (t > i) And (ref.TranslationMinusOffset(i) = ref.TranslationMinusOffset(t)) Then
                            pointernum(listin)(t) = modelcount
                            offs(modelcount) = ref.Location(t)
                            size(modelcount) = size(pointernum(listin)(i))
                            modelcount = modelcount + 1
                            GoTo skip
                        End If
                    Next
                    ' offs is where the pointer field sits in the new buffer. size is the buffer
                    ' offset its target will get, which is realx because the chunk is appended
                    ' next.
                    pointernum(listin)(t) = modelcount
                    offs(modelcount) = ref.Location(t)
                    size(modelcount) = realx
                    modelcount = modelcount + 1
                    reflexnum = t
' keepgoing handles the chunk of ref(reflexnum), and the jumps back here descend into nested
' reflexives.
keepgoing:
                    Dim t2 As Object
                    Dim descended As Boolean = False
                    t2 = ref.TranslationMinusOffset(reflexnum)
                    ' The chunk runs from its target t2 to the nearest other target after it in
                    ' the same tag, or else to the tag's end. With a 200-byte tag, t2 = 40 and
                    ' another target at 120, dsize is 80.
                    chunkend = my.Size(ref.InTag(reflexnum))
                    scannedtag = ref.InTag(reflexnum)
                    ScanMeta(my.Offset(ref.InTag(reflexnum)), my.Size(ref.InTag(reflexnum)), False, True, OpenFileDialog1.FileName)
                    For i = 0 To ref.Count - 1
                        If (ref.TranslationMinusOffset(i) > t2) And (ref.TranslationMinusOffset(i) < chunkend) And (ref.InTag(i) = scannedtag) Then
                            chunkend = ref.TranslationMinusOffset(i)
                        End If
                    Next
                    Dim dsize = chunkend - t2
                    ' An unset slot is Nothing, which also passes the zero test, so it counts as
                    ' not yet copied.
                    If copiedend(listin)(reflexnum) = 0 Or copiedend(listin)(reflexnum) = Nothing Then
                        Dim fs2 As FileStream = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
                        Dim br2 As BinaryReader = New BinaryReader(fs2)
                        br2.BaseStream.Seek(my.Offset(scannedtag) + t2, SeekOrigin.Begin) ' reflex stuff
                        magic(blockcount) = br2.ReadBytes(dsize)
                        realx = realx + dsize
                        blockcount = blockcount + 1
                        br2.Close()
                        fs2.Close()
                        copiedend(listin)(reflexnum) = realx
                    End If
                    Dim real
                    real = 0
                    ' Reflexives whose location falls inside this chunk are counted in order.
                    ' followed(listin) says how many at this depth were already entered, so the
                    ' next one in turn is descended into.
                    For i = 0 To ref.Count - 1
                        If (ref.Location(i) > t2) And (ref.Location(i) < chunkend) Then
                            If real <> followed(listin) Then
                                real = real + 1
                            Else
                                descended = True
                                reflexnum = i
                                For i2 = 0 To ref.Count - 1
                                    If (reflexnum > i2) And (ref.TranslationMinusOffset(i2) = ref.TranslationMinusOffset(reflexnum)) Then
                                        pointernum(listin)(reflexnum) = modelcount
                                        ' The nested pointer sits as far into the copied chunk as
                                        ' it sat past t2 in the tag, and realx - dsize is where
                                        ' the chunk was appended.
                                        offs(modelcount) = realx - dsize + (ref.Location(i) - t2)
                                        size(modelcount) = size(pointernum(listin)(i2))
                                        modelcount = modelcount + 1
                                        GoTo skip
                                    End If
                                Next
                                offs(modelcount) = realx - dsize + (ref.Location(i) - t2)
                                size(modelcount) = realx
                                modelcount = modelcount + 1
                                ' After entering a child, this depth's follow count rises and the
                                ' walk goes one level deeper with fresh tables.
                                followed(listin) += 1
                                listin = listin + 1
                                pointernum(listin) = New Object(bitmapcount) {}
                                copiedend(listin) = New Object(bitmapcount) {}
                                GoTo keepgoing
                            End If
                        End If
                    Next
                    If descended = True Then
                        listin = 0
                        GoTo keepgoing
                    End If
                End If
skip:
            Next
            Dim pointer As Integer
            ' FileMode.Create truncates the scratch file, which is resolved against the current
            ' directory, on every call.
            Dim parsedfile As IO.FileStream = New IO.FileStream("bleh.crap", FileMode.Create)
            Dim parsedwriter As BinaryWriter = New BinaryWriter(parsedfile)
            Dim parsedreader As BinaryReader = New BinaryReader(parsedfile)
            Dim resumer = 0
            For i = 0 To blockcount - 1 ' reflex stuff
                parsedwriter.BaseStream.Seek(resumer, SeekOrigin.Begin)
                parsedwriter.BaseStream.Write(magic(i), 0, magic(i).Length)
                resumer = resumer + magic(i).Length
            Next
            ' Each pointer becomes the target's address as if the rebuilt meta sat at the tag's
            ' own offset, and it is written 4 bytes past the reflexive's location. For example,
            ' buffer position 200 gives Offset + 200 + SecondaryMagic.
            For i = 0 To modelcount - 1
                pointer = my.Offset(tagnum) + size(i) + map.SecondaryMagic
                parsedwriter.BaseStream.Seek(offs(i) + 4, SeekOrigin.Begin)
                parsedwriter.Write(pointer)
            Next
            parsedreader.BaseStream.Seek(0, SeekOrigin.Begin)
            my.Meta = parsedreader.ReadBytes(parsedfile.Length)
            parsedwriter.Close()
            parsedfile.Close()
            ' The rescan reads the new buffer, so ref now describes the rebuilt layout rather than
            ' the map file.
            ScanMeta(0, my.Meta.Length, False, True, "bleh.crap")
            map.Scanned = True
            ' Targets are made tag-relative and every entry is assigned to this tag, matching the
            ' tag-relative comparisons that the walk above performs.
            For i = 0 To ref.Count - 1
                ref.TranslationMinusOffset(i) = ref.Translation(i) - my.Offset(tagnum)
                ref.InTag(i) = tagnum
            Next
        Else
        End If
    End Sub

    Private Sub OptionsMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptionsMenu.Click
    End Sub

    ''' <summary>
    ''' Val accepts decimal or "&amp;H"-prefixed hex text, and non-numeric text gives 0. A result of
    ''' -1 from FindByOff is reported as "not in tag".
    ''' </summary>
    Private Sub findbutton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles findbutton.Click
        Dim tagnum As Integer
        tagnum = FindByOff(Val(findoffset.Text))
        If tagnum = -1 Then
            MsgBox("not in tag")
        Else
            MsgBox(my.TagType(tagnum) & " - " & my.Name(tagnum))
        End If
    End Sub

    ''' <summary>One hex digit as its four binary digits, e.g. "A" gives "1010"; "" gives "".</summary>
    Public Function HEX_2_BIN(ByVal hexdigit As String) As String
        ' Longer input still converts: "1F" gives "11111", because PadLeft only adds digits and
        ' never trims. A non-hex character throws FormatException.
        If hexdigit = "" Then Return ""
        Return Convert.ToString(Convert.ToInt32(hexdigit, 16), 2).PadLeft(4, "0"c)
    End Function

    ''' <summary>Binary digits back to their hex digit, e.g. "1010" gives "A".</summary>
    Public Function BIN_2_HEX(ByVal bindigits As String) As String
        ' Leading zeros are dropped and letters come out in upper case: "0000" gives "0" and
        ' "00001111" gives "F".
        Return Hex(Convert.ToInt32(bindigits, 2))
    End Function

    ''' <summary>
    ''' Scales a signed 16-bit value into min..max: -32768 gives min and 32767 gives max.
    ''' </summary>
    Public Function Signed16ToFloat(ByVal value As Integer, ByVal min As Single, ByVal max As Single) As Single
        ' Dividing by 65535 spreads the 65536 inputs over the whole range, so 0 lands just above
        ' the midpoint. With -1 to 1 it gives about 0.0000153.
        Return min + (value + 32768) / 65535 * (max - min)
    End Function
End Class

''' <summary>
''' Header and index values of the opened map are shared through the form's map field and updated as
''' the rebuild moves parts of the file.
''' </summary>
Structure MapInfo
    Dim TagTypes() As String
    Dim TagsStart As Object
    Dim ExternalMap As Integer
    Dim MapName As String
    ''' <summary>
    ''' Set True once parse has rebuilt a tag, so that later parse calls skip their first ScanMeta.
    ''' </summary>
    Dim Scanned As Boolean
    Dim Version As Integer
    Dim FileSize As Integer
    Dim IndexOffset As Long
    Dim CombinedSize As Long ' Used to convert tag disk pointers to cheap-eye-candy pointers
    Dim MetaCount As Object
    Dim MetaStart As Long ' Address (start) of the tags in disk (base of tagspace)
    Dim MetaSize As Long
    Dim ItemCount As Integer ' Number of all ITEMS in the Item buffer
    Dim SizeofItemStrings As Integer
    Dim ItemsOffset As Integer ' Where the names start! Each name is just a string (NOT NULL-TERMINATED)
    Dim ItemsStringsOffset As Integer
    Dim FileCount As Integer  ' Number of all files including start and ending ghost files
    Dim FileTableOffset As Integer ' Where the file data begins for the indiviual data entries
    Dim FileTableSize As Integer
    Dim FilesIndex As Integer 'where the name/table/size info starts
    Dim Signature As Integer ' File path address required to find base tag name ("\tags\")
    Dim PrimaryMagic As Long ' Address base pointer to add the disk offsets of bitmaps and sounds
    Dim SecondaryMagic As Long ' Address base pointer to add the disk offsets of models, bitmaps, TExload supported types, and bitmaps in the UI
    Dim Open As Boolean
    Dim TagTypeCount As Integer
    Dim TagsOffset As Long ' Where the meta info first start
    Dim SelectedTag As Integer

    Dim ScenarioName As String ' Used twice, for identifying the map type, and to access the tag index in the SEARCH function
    Dim MetaNameOffset() As Long
    Dim MetaNameLength() As Long
    Dim SRNameIndex As Integer

    Structure Bsp
        Dim Name()
        Dim Tag()
        Dim Size()
        Dim Magic()
        Dim Offset()
        Dim BSPModel1Offset()() As Integer
        Dim BSPModel1Size()() As Integer
        Dim BSPModel1Raw()()() As Byte
        Dim BSPModel1Map()() As Integer
        Dim BSPModel2Offset()() As Integer
        Dim BSPModel2Size()() As Integer
        Dim BSPModel2Raw()()() As Byte
        Dim BSPModel2Map()() As Integer
        Dim LightMapModelOffset()() As Integer
        Dim LightMapModelSize()() As Integer
        Dim LightMapModelRaw()()() As Byte
        Dim LightMapModelMap()() As Integer
        Dim BSPModel4Offset()() As Integer
        Dim BSPModel4Size()() As Integer
        Dim BSPModel4Raw()()() As Byte
        Dim BSPModel4Map()() As Integer
    End Structure

End Structure

''' <summary>
''' Per-tag tables indexed by tag number. Offset and Size give each meta's range in the map file,
''' and Meta holds the buffer that parse built last.
''' </summary>
Structure Metas ' Information for all the meta tags in the resource map
    Dim Name() As String
    Dim NameMaxLength() As Integer ' Used if possible to save disk space when writing strings
    Dim NameOffset() As Long
    Dim Offset() As Long
    Dim Size() As Integer
    Dim Ident() As Integer
    Dim TagType() As String
    Dim CurrentItems() As Object
    Dim CurrentItemsOff() As Object
    Dim Meta() As Byte
End Structure

''' <summary>
''' Filled by AnimationData with nine block counts and their file offsets. The raw arrays have one
''' entry per element of block 7.
''' </summary>
Structure AnimData
    Dim ReflexCount()
    Dim ReflexOffset()
    Dim ReflexTranslation()
    Dim RawData()() As Byte
    Dim RawOffset()
    Dim RawSize()
    Dim External() As Boolean
    Dim TotalSize
    Dim ExternalMap()
    Dim PackCount
    Dim RealSize
End Structure

''' <summary>
''' Each bitmap has up to six raw blocks. ExternalMap is the top two bits of a block's stored
''' offset, where 0 means the opened map.
''' </summary>
Structure BitmapData
    Dim ReflexCount()
    Dim ReflexOffset()
    Dim ReflexTranslation()
    Dim RawData()()() As Byte
    Dim RawOffset()()
    Dim RawSize()()
    Dim TotalSize
    Dim ExternalMap()()
    Dim PackCount
    Dim RealSize
    Dim Width()
    Dim Height()
    Dim Depth()
    Dim Type()
    Dim Format()
    Dim Flags()
    Dim RegPointX()
    Dim RegPointY()
    Dim MipMapCount()
    Dim PixelOffset()
    Dim SubMapCount()
End Structure

''' <summary>
''' Holds the reflexive records read from a tag's .data file during the rebuild. Count restarts for
''' each tag and indexes the other arrays.
''' </summary>
Structure ImportStorage
    Dim Location()
    Dim TagType()
    Dim Name()
    Dim ID()
    Dim Count
    Dim IsID() As Boolean
    Dim IsReflex() As Boolean
    Dim IsDep() As Boolean
    Dim Translation()
    Dim TranslationMinusOffset()
    Dim PacketCount()
    Dim Exists() As Boolean
End Structure

Structure LoneIDInfo
    Dim Location()
    Dim TagType()
    Dim Name()
    Dim ID()
    Dim InTag()
    Dim Count
End Structure

Structure DependencyInfo
    Dim Location()
    Dim TagType()
    Dim Name()
    Dim ID()
    Dim Count
    Dim InTag()
End Structure

''' <summary>
''' Location is the reflexive field's offset within its tag, and TranslationMinusOffset is its
''' target relative to the tag's start. parse compares the two to cut chunks, and InTag gives the
''' owning tag number.
''' </summary>
Structure ReflexiveInfo
    Dim Location() As Integer
    Dim Count
    Dim Translation()
    Dim TranslationMinusOffset()
    Dim PacketCount()
    Dim InTag()
End Structure

Structure Options ' You will find this useful a lot of times
    Dim ShowDepend As Boolean
    Dim ShowLoneID As Boolean
    Dim ShowReflexive As Boolean
    Dim ShowItems As Boolean
End Structure

''' <summary>
''' The rebuild searches itemname for script names and writes the matching position as the index.
''' </summary>
Structure iteminfo
    Dim itemname()
    Dim itemnameoffset()
End Structure

''' <summary>
''' RawMap holds the top two bits of the stored raw offset and RawOffset holds the rest, as
''' SingleRaw splits them.
''' </summary>
Structure Decorator ' Information for the decorators
    Dim RawOffset As Integer
    Dim RawMap As Integer
    Dim RawSize As Integer
    Dim RawData() As Byte
End Structure

Structure ParticleModel ' Information for the particles models
    Dim RawOffset As Integer
    Dim RawMap As Integer
    Dim RawSize As Integer
    Dim RawData() As Byte
End Structure

Class collData
End Class

Class AIData
End Class
