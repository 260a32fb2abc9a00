Imports System.IO
Imports System.Text

''' <summary>
''' Writes a small synthetic test.map, with shared.map beside it, laid out as Form1.OpenMap.vb reads it:
''' header, BSP and raw data, string ids, tag names, tag index and metas. The fields hold what is
''' where, for the tests to check against.
''' </summary>
Public Class TestMap
    ''' <summary>
    ''' These are the base addresses the map stores: the class table lies at IndexVA + 32, the first
    ''' meta at MetaVA and the BSP block at BspVA. Wherever they are written, subtracting
    ''' &amp;H100000000L turns the sum into the negative Int32 with the same bits.
    ''' </summary>
    Public Const IndexVA As Long = &H80050000L, MetaVA As Long = &H80A20000L, BspVA As Long = &H81C40000L
    ''' <summary>
    ''' Ident(i) adds &amp;H10001 per tag, so both 16-bit halves grow by one. Ident(3) is
    ''' &amp;HE1770003, stored as the Int32 with those bits.
    ''' </summary>
    Public Const Ident0 As Long = &HE1740000L
    ''' <summary>
    ''' Row i is tag i everywhere below: its ident, Offset(i), Size(i) and its index entry. The two
    ''' mode rows share a class, so the class table gets 14 entries.
    ''' </summary>
    Public Shared ReadOnly Tags(,) As String = {{"matg", "globals\globals"}, {"sncl", "sound\sound_classes"},
        {"spk!", "sound\dialogue\dialogue_constants"}, {"scnr", "scenarios\multi\testmap\testmap"},
        {"sky ", "sky\testsky\testsky"}, {"mode", "objects\weapons\rifle\models\rifle"},
        {"mode", "objects\characters\trooper\models\trooper"}, {"jmad", "objects\weapons\rifle\animations\rifle"},
        {"bitm", "objects\weapons\rifle\bitmaps\rifle"}, {"PRTM", "effects\particles\spark\spark"},
        {"DECR", "scenery\decorators\grass\grass"}, {"weap", "objects\weapons\rifle\rifle"},
        {"sbsp", "scenarios\multi\testmap\testmap_bsp"}, {"ltmp", "scenarios\multi\testmap\testmap_bsp_lightmap"},
        {"ugh!", "sound_cache_index"}}
    ''' <summary>
    ''' These are row numbers into Tags. Rows 3 (scnr), 4 (sky) and 13 (ltmp) are used by their
    ''' number.
    ''' </summary>
    Public Const Mode1 = 5, Mode2 = 6, Jmad = 7, Bitm = 8, Prtm = 9, Decr = 10, Weap = 11, Sbsp = 12, Ugh = 14
    ''' <summary>
    ''' A string id's index is its position in this array. Sid stores that index and the name's
    ''' length, so primary_trigger gives the bytes 7, 0, 0, 15.
    ''' </summary>
    Public Shared ReadOnly Items() As String = {"none", "default", "body", "base", "scope", "attached", "damaged", "primary_trigger", "torso"}

    ''' <summary>A raw section of a model: positions as stored, scaled by the model's box.</summary>
    Public Class Section
        ''' <summary>
        ''' Ext 0 keeps the raw in test.map; any other value puts it in shared.map and is stored in
        ''' bits 30 and up of the raw offset. Stride is the number of bytes per vertex, the first 6
        ''' holding the position. Unk counts blocks of 8, 20 and 32 bytes.
        ''' </summary>
        Public Ext, Stride As Integer, Unk() As Integer, Idx() As Short
        Public Pos(,) As Double, Uv(,) As Double, Nrm(,) As Short
        ''' <summary>
        ''' Place sets these fields, and RawSize covers the whole raw block, header included.
        ''' </summary>
        Public RawOffset, RawSize As Integer
    End Class

    Public Path, Folder As String
    ''' <summary>
    ''' MetaStart is relative to IndexOffset, while the other offsets are absolute in test.map. A
    ''' meta's address is its file offset plus SecondaryMagic.
    ''' </summary>
    Public FileSize, IndexOffset, MetaStart, TagsOffset, SecondaryMagic, Bsp, BspSize As Integer
    ''' <summary>
    ''' Offset(i) and Size(i) locate tag i's meta, except that for sbsp they locate the BSP block.
    ''' Offset(13) is set so that adding SecondaryMagic to it gives 0, the address held by ltmp's
    ''' index entry.
    ''' </summary>
    Public Offset(14), Size(14) As Integer
    Public Model1(), Model2() As Section
    ''' <summary>
    ''' Anim and Bitmaps rows hold offset, size and Ext, and a Bitmaps row of -1 marks an empty
    ''' slot. PrtmRaw and DecrRaw hold an offset and a size.
    ''' </summary>
    Public Anim(,), Bitmaps(,,), PrtmRaw(1), DecrRaw(1) As Integer
    ''' <summary>
    ''' Data is the file as the constructor wrote it. Patch and the tools change only the disk, so
    ''' tests compare Data with Bytes() to see what changed.
    ''' </summary>
    Public Data As Byte()

    ''' <summary>
    ''' f builds test.map and sh builds shared.map, and Add appends to either one at its 512-aligned
    ''' end.
    ''' </summary>
    Private f As New MemoryStream, sh As New MemoryStream

    Public Shared Function Ident(ByVal i As Integer) As Integer
        Return CInt((Ident0 + i * &H10001L) - &H100000000L)
    End Function

    Public Sub New(ByVal dir As String)
        Folder = dir
        Path = IO.Path.Combine(dir, "test.map")
        ' The map starts from an empty folder, so nothing from an earlier run remains beside it.
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
        Directory.CreateDirectory(dir)
        ' The first 2048 bytes of test.map are left for the header written at the end, so the
        ' first Add returns 2048. shared.map's first raw lands at &H600.
        f.SetLength(2048) : sh.SetLength(&H600)
        Model1 = {Sec(0, 12, {0, 0, 0}, {0, 1, 2, 3}, {{1.0, 2.0, -3.0}, {-1.5, 0.5, 4.0}, {2.25, -8.0, 0.0}, {0.0, 0.0, 10.0}},
                      {{0.0, 1.0}, {0.5, 0.75}, {-0.25, 0.5}, {0.75, 0.25}}, {{0, 0, 32767}, {32767, 0, 0}, {0, -32768, 0}, {-32768, 0, 0}}),
                  Sec(0, 8, {1, 1, 1}, {0, 1, 2, 2, 0}, {{-4.0, 16.0, 1.0}, {5.0, -2.0, -1.0}, {0.125, 0.25, 0.5}},
                      {{0.125, 0.875}, {0.5, 0.5}, {0.25, 1.0}}, {{0, 0, -32768}, {0, 32767, 0}, {0, 0, 0}})}
        Model2 = {Sec(2, 20, {0, 0, 0}, {0, 1, 2, 3, 4, 0}, {{10.0, -10.0, 20.0}, {-0.5, 3.25, -40.0}, {100.0, 0.0, 0.5}, {0.0, 0.0, 0.0}, {1.0, 1.0, 1.0}},
                      {{0.0, 1.0}, {0.5, 0.5}, {0.25, 0.75}, {0.75, 0.25}, {0.5, 1.0}}, {{0, 0, 32767}, {0, 0, 32767}, {0, 0, 32767}, {0, 0, 32767}, {0, 0, 32767}})}
        ' Place stores Pos / scale as Int16, and WriteMode derives the bounding box from the same
        ' array, so both calls for a model must get the same scales.
        Dim scale1() As Double = {1 / 1024, 1 / 512, 1 / 256}, scale2() As Double = {1 / 256, 1 / 256, 1 / 128}
        ' Model1's sections go to test.map: Model1(0) starts at 2048, and its 328 raw bytes pad to
        ' 512, so Model1(1) starts at 2560.
        For Each s In Model1 : Place(s, scale1) : Next
        ' Model2's single section has Ext 2, so it lands in shared.map at &H600.
        For Each s In Model2 : Place(s, scale2) : Next
        ' BSP raw lists, then animation, decorator and particle raw, all before the BSP block.
        Dim bspraw() As Integer = {Add(f, Filler(400, 1)), Add(f, Filler(300, 2)), Add(f, Filler(200, 3)), Add(f, Filler(250, 4))}
        ' The third animation raw lies in shared.map, hence its Ext of 2.
        Anim = {{Add(f, Filler(300, 11)), 300, 0}, {Add(f, Filler(200, 12)), 200, 0}, {Add(sh, Filler(100, 13)), 100, 2}}
        DecrRaw = {Add(f, Filler(160, 14)), 160}
        PrtmRaw = {Add(f, Filler(96, 15)), 96}
        ' The BSP block: geometry lists at +172, +328 and +580, the lightmap structure at +8.
        Bsp = f.Length : BspSize = &H548
        ' These are offsets inside the BSP block of the structures that the lists point to, each
        ' reached through a count and address pair.
        Dim G1 = &H260, G2 = &H310, X = &H3D8, G4 = &H3F8, LT = &H430, LY = &H4C0, LE = &H510
        Dim bb As New MemoryStream(New Byte(BspSize - 1) {})
        ' This turns a block-relative offset into a BSP address; for example, G1 becomes BspVA +
        ' &H260 as an Int32.
        Dim ab = Function(rel As Integer) CInt(BspVA + rel - &H100000000L)
        I32(bb, 8, ab(LT))
        ' Each count and address pair leads to a place holding a raw offset and size: +172 leads
        ' to G1, whose raw is at +40 and +44, and +328 leads to G2.
        I32(bb, 172, 1) : I32(bb, 176, ab(G1)) : I32(bb, G1 + 40, bspraw(0)) : I32(bb, G1 + 44, 400)
        I32(bb, 328, 1) : I32(bb, 332, ab(G2)) : I32(bb, G2 + 40, bspraw(1)) : I32(bb, G2 + 44, 300)
        ' The list at +580 goes one level deeper: X holds a second pair at +16 leading to G4,
        ' whose raw offset and size are its first two Int32s.
        I32(bb, 580, 1) : I32(bb, 584, ab(X)) : I32(bb, X + 16, 1) : I32(bb, X + 20, ab(G4))
        I32(bb, G4, bspraw(2)) : I32(bb, G4 + 4, 200)
        ' The lightmap chain runs from LT +128 to LY, then from LY +64 to LE, and LE +12 and +16
        ' hold the fourth raw list.
        I32(bb, LT + 128, 1) : I32(bb, LT + 132, ab(LY)) : I32(bb, LY + 64, 1) : I32(bb, LY + 68, ab(LE))
        I32(bb, LE + 12, bspraw(3)) : I32(bb, LE + 16, 250)
        Put(f, Bsp, bb.ToArray()) : Pad(f)
        ' String ids: 128-byte slots, the offset table, then the strings.
        Dim srn = f.Length, strings As New StringBuilder, ioffs As New List(Of Integer)
        For k = 0 To Items.Length - 1
            Put(f, srn + 128 * k, Encoding.ASCII.GetBytes(Items(k)))
            ioffs.Add(strings.Length) : strings.Append(Items(k) & Chr(0))
        Next
        ' The stream is extended to cover the whole last 128-byte slot, since the last name is
        ' shorter than its slot.
        f.SetLength(srn + 128 * Items.Length) : Pad(f)
        Dim ito = f.Length
        ' These are offsets into the string block: 0 for none, 5 for default and 13 for body.
        For k = 0 To Items.Length - 1 : I32(f, ito + 4 * k, ioffs(k)) : Next
        Pad(f)
        Dim iso = Add(f, Encoding.ASCII.GetBytes(strings.ToString()))
        ' Tag names and their index.
        Dim names As New StringBuilder, noffs As New List(Of Integer)
        For i = 0 To 14 : noffs.Add(names.Length) : names.Append(Tags(i, 1) & Chr(0)) : Next
        ' Names are NUL-terminated and noffs(i) is where name i begins. The name index fi follows
        ' the padded name block.
        Dim fto = Add(f, Encoding.ASCII.GetBytes(names.ToString()))
        Dim fi = f.Length
        For i = 0 To 14 : I32(f, fi + 4 * i, noffs(i)) : Next
        Pad(f)
        ' Bitmap raw lies between the name index and the tag index.
        Dim br = f.Length
        ' Bitmap 1's first raw lies in shared.map, and its second slot is empty (-1).
        Bitmaps = {{{Add(f, Filler(700, 21)), 700, 0}, {Add(f, Filler(180, 22)), 180, 0}}, {{Add(sh, Filler(128, 23)), 128, 2}, {-1, 0, 0}}}
        ' The tag index: header, class table, 16-byte tag entries, then the metas.
        IndexOffset = f.Length
        Dim classes As New List(Of String)
        For i = 0 To 14
            If Not classes.Contains(Tags(i, 0)) Then classes.Add(Tags(i, 0))
        Next
        ' The index header is 32 bytes and each class entry 12, so with 14 classes the tag entries
        ' begin at IndexOffset + 200.
        TagsOffset = IndexOffset + 32 + 12 * classes.Count
        ' This rounds the end of the 15 tag entries, plus 256 spare bytes, up to a multiple of
        ' 512, so the first meta starts 512-aligned in the file.
        MetaStart = ((TagsOffset + 16 * 15 + 256 + 511) \ 512) * 512 - IndexOffset
        ' SecondaryMagic is chosen so the first meta, at file offset IndexOffset + MetaStart, has
        ' the address MetaVA.
        SecondaryMagic = CInt(MetaVA - (IndexOffset + MetaStart) - &H100000000L)
        ' Sizes follow Tags order: the rifle model takes ModeSize(2, 3, 2) = 368 and the trooper
        ' ModeSize(1, 1, 1) = 224, while sbsp and ltmp take no room here.
        Dim sizes() As Integer = {656, 64, 48, 640, 32, ModeSize(2, 3, 2), ModeSize(1, 1, 1), 256, 320, 176, 64, 96, 0, 0, 64}
        Dim pos = IndexOffset + MetaStart
        For i = 0 To 14
            ' Metas sit back to back, so pos ends at the end of the meta area.
            Offset(i) = pos : Size(i) = sizes(i) : pos += sizes(i)
        Next
        Offset(Sbsp) = Bsp : Size(Sbsp) = BspSize
        Offset(13) = -SecondaryMagic
        Dim A = Function(o As Integer) o + SecondaryMagic
        Dim m As Integer
        ' matg's meta holds a ugh! reference at +&H10, then nine 28-byte entries from +392. Fields
        ' +16 and +20 of each entry point into the bitmap raw area, 8 bytes apart, and the entries
        ' step by 16.
        m = Offset(0) : Cls(f, m + &H10, "ugh!") : I32(f, m + &H14, Ident(Ugh))
        For k = 0 To 8 : I32(f, m + 392 + 28 * k + 16, br + 16 * k) : I32(f, m + 392 + 28 * k + 20, br + 16 * k + 8) : Next
        ' scnr's meta has one entry at +560 holding the BSP block's offset, its size and BspVA,
        ' followed by the sbsp and ltmp references.
        m = Offset(3) : I32(f, m + 528, 1) : I32(f, m + 532, A(m + 560)) : I32(f, m + 560, Bsp) : I32(f, m + 564, BspSize)
        I32(f, m + 568, CInt(BspVA - &H100000000L)) : Cls(f, m + 576, "sbsp") : I32(f, m + 580, Ident(Sbsp)) : Cls(f, m + 584, "ltmp") : I32(f, m + 588, Ident(13))
        m = Offset(4) : Cls(f, m + 8, "bitm") : I32(f, m + 12, Ident(Bitm))
        ' The rifle model has region body with permutations base and damaged, and region scope
        ' with attached, so its three LOD rows are used in that order.
        WriteMode(Offset(Mode1), scale1, Model1, {"body", "scope"}, {New String() {"base", "damaged"}, New String() {"attached"}}, {New Short() {0, 0, 0, 0, 0}, New Short() {1, 1, 1, 1, 1}, New Short() {1, 1, 0, 0, 0}})
        WriteMode(Offset(Mode2), scale2, Model2, {"torso"}, {New String() {"default"}}, {New Short() {0, 0, 0, 0, 0}})
        ' jmad's meta has three 20-byte entries from +192, each with the raw size at +4 and, at
        ' +8, the offset with Ext shifted into bits 30 and up.
        m = Offset(Jmad) : I32(f, m + 172, 3) : I32(f, m + 176, A(m + 192))
        For k = 0 To 2 : I32(f, m + 192 + 20 * k + 4, Anim(k, 1)) : I32(f, m + 192 + 20 * k + 8, Anim(k, 0) Or Anim(k, 2) << 30) : Next
        ' bitm's meta has two 116-byte entries from +80, each with six offset slots at +28 and six
        ' sizes at +52. Only the first two slots can be filled, and the rest hold -1.
        m = Offset(Bitm) : I32(f, m + 68, 2) : I32(f, m + 72, A(m + 80))
        For k = 0 To 1
            For j = 0 To 5
                If j < 2 AndAlso Bitmaps(k, j, 0) <> -1 Then
                    I32(f, m + 80 + 116 * k + 28 + 4 * j, Bitmaps(k, j, 0) Or Bitmaps(k, j, 2) << 30) : I32(f, m + 80 + 116 * k + 52 + 4 * j, Bitmaps(k, j, 1))
                Else
                    I32(f, m + 80 + 116 * k + 28 + 4 * j, -1)
                End If
            Next
        Next
        ' These are raw offset and size pairs: PRTM's at +160 and DECR's at +56.
        I32(f, Offset(Prtm) + 160, PrtmRaw(0)) : I32(f, Offset(Prtm) + 164, PrtmRaw(1))
        I32(f, Offset(Decr) + 56, DecrRaw(0)) : I32(f, Offset(Decr) + 60, DecrRaw(1))
        ' weap: a tag reference, a nulled reference, a lone ident after a float, a reflexive of two
        ' 16-byte chunks inside the tag, and a string id.
        m = Offset(Weap)
        ' Within weap, the mode reference is at +8 and the nulled bitm reference at +16. The float
        ' 0.5 is at +24 and the jmad ident at +28, the count 2 at +32 with the address of +64, and
        ' the string id at +40. The chunks start with 10 and 20 at +64 and +80.
        Cls(f, m + 8, "mode") : I32(f, m + 12, Ident(Mode1)) : Cls(f, m + 16, "bitm") : I32(f, m + 20, -1)
        Put(f, m + 24, BitConverter.GetBytes(0.5F)) : I32(f, m + 28, Ident(Jmad))
        I32(f, m + 32, 2) : I32(f, m + 36, A(m + 64)) : Sid(f, m + 40, 7) : I32(f, m + 64, 10) : I32(f, m + 80, 20)
        ' The index header holds the class table address, the class count, the tag entry address,
        ' the scenario's ident and the tag count of 15.
        I32(f, IndexOffset, CInt(IndexVA + 32 - &H100000000L)) : I32(f, IndexOffset + 4, classes.Count)
        I32(f, IndexOffset + 8, CInt(IndexVA + TagsOffset - IndexOffset - &H100000000L)) : I32(f, IndexOffset + 12, Ident(3)) : I32(f, IndexOffset + 24, 15)
        ' Each 12-byte class entry holds the reversed code, then two -1 Int32s.
        For k = 0 To classes.Count - 1 : Cls(f, IndexOffset + 32 + 12 * k, classes(k)) : I32(f, IndexOffset + 36 + 12 * k, -1) : I32(f, IndexOffset + 40 + 12 * k, -1) : Next
        For i = 0 To 14
            Cls(f, TagsOffset + 16 * i, Tags(i, 0)) : I32(f, TagsOffset + 16 * i + 4, Ident(i))
            ' sbsp and ltmp get address 0; sbsp keeps BspSize as its size, while ltmp's size is 0.
            I32(f, TagsOffset + 16 * i + 8, If(i = Sbsp Or i = 13, 0, A(Offset(i)))) : I32(f, TagsOffset + 16 * i + 12, If(i = 13, 0, Size(i)))
        Next
        ' The file is extended to the end of the meta area, even where the last metas were not
        ' written out to their full size.
        f.SetLength(Math.Max(f.Length, pos)) : Pad(f)
        FileSize = f.Length
        ' Each pair is a header offset and its value, written by the loop below. 716 holds the
        ' name index offset that the rebuild test reads back, and SignMapStoresTheChecksum expects
        ' Sign Map to overwrite 720.
        Dim hdr() As Integer = {4, 8, 8, FileSize, 16, IndexOffset, 20, MetaStart, 24, FileSize - IndexOffset, 28, FileSize - IndexOffset + BspSize,
                                344, br, 352, srn, 356, Items.Length, 360, strings.Length, 364, ito, 368, iso,
                                704, 15, 708, fto, 712, names.Length, 716, fi, 720, &H5EED5EED}
        For k = 0 To hdr.Length - 1 Step 2 : I32(f, hdr(k), hdr(k + 1)) : Next
        ' The map's short name goes at &H198 and the scenario's path at 444.
        Put(f, &H198, Encoding.ASCII.GetBytes("testmap")) : Put(f, 444, Encoding.ASCII.GetBytes(Tags(3, 1)))
        Pad(sh)
        ' Data is captured before the disk write, so it stays as built.
        Data = f.ToArray()
        File.WriteAllBytes(Path, Data)
        File.WriteAllBytes(IO.Path.Combine(dir, "shared.map"), sh.ToArray())
    End Sub

    ''' <summary>Overwrites bytes of the map on disk, for a test's own odd input.</summary>
    Public Sub Patch(ByVal off As Integer, ByVal data() As Byte)
        ' The bytes are written in place at off. Data is not updated, so afterwards it differs
        ' from Bytes().
        Using s As New FileStream(Path, FileMode.Open)
            s.Position = off : s.Write(data, 0, data.Length)
        End Using
    End Sub

    ''' <summary>The map as it is on disk now.</summary>
    Public Function Bytes() As Byte()
        Return File.ReadAllBytes(Path)
    End Function

    Private Shared Function Sec(ByVal ext, ByVal stride, ByVal unk, ByVal idx, ByVal pos, ByVal uv, ByVal nrm) As Section
        ' Positions and texture coordinates are kept as given, indices are narrowed to Int16, and
        ' normals are copied into a fresh three-column array.
        Dim s As New Section With {.Ext = ext, .Stride = stride, .Unk = unk, .Pos = pos, .Uv = uv}
        s.Idx = Array.ConvertAll(Of Integer, Short)(idx, Function(v) CShort(v))
        Dim n(UBound(nrm), 2) As Short
        For v = 0 To UBound(nrm) : For c = 0 To 2 : n(v, c) = nrm(v, c) : Next : Next
        s.Nrm = n
        Return s
    End Function

    ''' <summary>
    ''' Writes a section's raw block as ModelData parses it: a header, then blocks each behind a
    ''' "crsr" marker: one strip info block, the unknown blocks, the index list, the vertices,
    ''' the texture coordinates and the normals.
    ''' </summary>
    Private Sub Place(ByVal s As Section, ByVal scale() As Double)
        Dim nv = UBound(s.Pos) + 1, n = s.Idx.Length
        Dim raw As New MemoryStream
        raw.SetLength(112)
        ' The header Int16s are: 1 strip info block at +8, Unk(0) at +16, Unk(1) at +24, the index
        ' count at +40 and Unk(2) at +64. Blocks start at 112.
        I16(raw, 8, 1) : I16(raw, 16, s.Unk(0)) : I16(raw, 24, s.Unk(1)) : I16(raw, 40, n) : I16(raw, 64, s.Unk(2))
        raw.Position = 112
        Dim info(71) As Byte
        ' The index count is repeated at byte 8 of the 72-byte info block.
        BitConverter.GetBytes(CShort(n)).CopyTo(info, 8)
        Block(raw, info)
        ' The 8-byte and 20-byte blocks exist only for a nonzero count, but the 32-byte block
        ' below is always written, as a bare marker when Unk(2) is 0.
        If s.Unk(0) > 0 Then Block(raw, New Byte(8 * s.Unk(0) - 1) {})
        If s.Unk(1) > 0 Then Block(raw, New Byte(20 * s.Unk(1) - 1) {})
        Dim il As New MemoryStream
        For Each v In s.Idx : il.Write(BitConverter.GetBytes(v), 0, 2) : Next
        ' This pads the index list to 4 bytes: 5 indices take 10 bytes, and 10 Mod 4 = 2 makes 12.
        ' Since each index is 2 bytes, the result is always a multiple of 4.
        il.SetLength(il.Length + il.Length Mod 4)
        Block(raw, il.ToArray())
        Block(raw, New Byte(32 * s.Unk(2) - 1) {})
        Dim vs As New MemoryStream, uvs As New MemoryStream, ns As New MemoryStream
        For v = 0 To nv - 1
            ' Each coordinate is stored as position / scale, so z = -3.0 at 1/256 becomes -768.
            ' The result must fit an Int16.
            For c = 0 To 2 : vs.Write(BitConverter.GetBytes(CShort(s.Pos(v, c) / scale(c))), 0, 2) : Next
            ' The vertex is zero-filled to Stride and the write position moves past it, so
            ' Model1(1), with stride 8, gets 2 spare bytes per vertex.
            vs.SetLength(vs.Length + s.Stride - 6) : vs.Position = vs.Length
            ' U is scaled by 32768 and V is flipped first, so (0.5, 0.75) becomes 16384, 8192. U
            ' must stay below 1 and V above 0, or CShort overflows.
            uvs.Write(BitConverter.GetBytes(CShort(s.Uv(v, 0) * 32768)), 0, 2) : uvs.Write(BitConverter.GetBytes(CShort((1 - s.Uv(v, 1)) * 32768)), 0, 2)
            For c = 0 To 2 : ns.Write(BitConverter.GetBytes(s.Nrm(v, c)), 0, 2) : Next
            ' Each normal takes 12 bytes: three Int16s and 6 zeros.
            ns.Write(New Byte(5) {}, 0, 6)
        Next
        Block(raw, vs.ToArray()) : Block(raw, uvs.ToArray()) : Block(raw, ns.ToArray())
        s.RawSize = raw.Length
        ' Ext 0 appends the block to test.map and any other value to shared.map. WriteMode points
        ' the section at the returned offset.
        s.RawOffset = Add(If(s.Ext = 0, f, sh), raw.ToArray())
    End Sub

    Private Shared Sub Block(ByVal raw As MemoryStream, ByVal data() As Byte)
        raw.Write(Encoding.ASCII.GetBytes("crsr"), 0, 4)
        raw.Write(data, 0, data.Length)
    End Sub

    Private Shared Function ModeSize(ByVal regions, ByVal perms, ByVal sections) As Integer
        ' The size is 96 header bytes, 16 per region, 16 per permutation and 92 per section,
        ' rounded up to 16. For (2, 3, 2) that is 360, which rounds to 368.
        Return ((&H60 + 16 * regions + 16 * perms + 92 * sections + 15) \ 16) * 16
    End Function

    ''' <summary>
    ''' A mode meta: the bounding box reflexive at +20, regions at +28 (with their permutations
    ''' and LODs) and raw sections at +36.
    ''' </summary>
    Private Sub WriteMode(ByVal m As Integer, ByVal scale() As Double, ByVal secs() As Section, ByVal regions() As String, ByVal perms()() As String, ByVal lods()() As Short)
        Dim A = Function(o As Integer) o + SecondaryMagic
        I32(f, m + 20, 1) : I32(f, m + 24, A(m + &H30))
        For c = 0 To 2
            ' Each axis gets the range its Int16 positions can reach, e.g. -32 to 32767/1024 for x
            ' at scale 1/1024.
            Put(f, m + &H30 + 8 * c, BitConverter.GetBytes(CSng(-32768 * scale(c)))) : Put(f, m + &H34 + 8 * c, BitConverter.GetBytes(CSng(32767 * scale(c))))
        Next
        ' Two more pairs follow, each running from -1 to 32767/32768.
        For c = 0 To 1 : Put(f, m + &H48 + 8 * c, BitConverter.GetBytes(-1.0F)) : Put(f, m + &H4C + 8 * c, BitConverter.GetBytes(CSng(32767 / 32768))) : Next
        ' R is where the regions start. P runs through the permutations and ends where the
        ' sections start, and lod indexes lods across all regions.
        Dim R = &H60, P = R + 16 * regions.Length, lod = 0
        I32(f, m + 28, regions.Length) : I32(f, m + 32, A(m + R))
        For g = 0 To regions.Length - 1
            ' A region holds its string id, its permutation count at +8 and their address at +12.
            ' A name missing from Items gives -1, which Sid cannot index.
            Sid(f, m + R + 16 * g, Array.IndexOf(Items, regions(g))) : I32(f, m + R + 16 * g + 8, perms(g).Length) : I32(f, m + R + 16 * g + 12, A(m + P))
            For Each pn In perms(g)
                Sid(f, m + P, Array.IndexOf(Items, pn))
                ' Five Int16s go at +4 of each permutation, so lods needs one row per permutation
                ' across all regions.
                For k = 0 To 4 : I16(f, m + P + 4 + 2 * k, lods(lod)(k)) : Next
                P += 16 : lod += 1
            Next
        Next
        ' For the rifle model, P here is 96 + 32 + 48 = 176.
        I32(f, m + 36, secs.Length) : I32(f, m + 40, A(m + P))
        For k = 0 To secs.Length - 1
            ' Each 92-byte section entry holds the vertex count at +4, the raw offset with Ext in
            ' bits 30 and up at +56, and the raw size at +60. Ext 2 at &H600 stores &H80000600.
            I16(f, m + P + 92 * k + 4, UBound(secs(k).Pos) + 1)
            I32(f, m + P + 92 * k + 56, secs(k).RawOffset Or secs(k).Ext << 30) : I32(f, m + P + 92 * k + 60, secs(k).RawSize)
        Next
    End Sub

    Public Shared Function Filler(ByVal n As Integer, ByVal seed As Integer) As Byte()
        Dim b(n - 1) As Byte
        ' Byte i is (seed * 37 + i * 13 + 1) And 255, so different seeds give different content;
        ' seed 1 starts at 38.
        For i = 0 To n - 1 : b(i) = (seed * 37 + i * 13 + 1) And &HFF : Next
        Return b
    End Function

    Private Shared Function Add(ByVal s As MemoryStream, ByVal data() As Byte) As Integer
        ' The data is appended at the current end, which Pad keeps 512-aligned, and that start is
        ' returned.
        Dim off = CInt(s.Length)
        Put(s, off, data) : Pad(s)
        Return off
    End Function

    Private Shared Sub Pad(ByVal s As MemoryStream)
        ' The length is rounded up to 512, e.g. 2376 becomes 2560, and an aligned length stays as
        ' it is.
        s.SetLength(((s.Length + 511) \ 512) * 512)
    End Sub

    Private Shared Sub Put(ByVal s As MemoryStream, ByVal off As Integer, ByVal data() As Byte)
        ' The stream is grown first when writing past its end, and the gap is zero-filled.
        If off + data.Length > s.Length Then s.SetLength(off + data.Length)
        s.Position = off : s.Write(data, 0, data.Length)
    End Sub

    Private Shared Sub I32(ByVal s As MemoryStream, ByVal off As Integer, ByVal v As Integer)
        Put(s, off, BitConverter.GetBytes(v))
    End Sub

    Private Shared Sub I16(ByVal s As MemoryStream, ByVal off As Integer, ByVal v As Short)
        Put(s, off, BitConverter.GetBytes(v))
    End Sub

    ''' <summary>A class code, stored reversed.</summary>
    Private Shared Sub Cls(ByVal s As MemoryStream, ByVal off As Integer, ByVal c As String)
        ' For example, weap is stored as paew.
        Put(s, off, Encoding.ASCII.GetBytes(StrReverse(c)))
    End Sub

    ''' <summary>A string id: Int16 item index, a zero byte and the name's length.</summary>
    Private Shared Sub Sid(ByVal s As MemoryStream, ByVal off As Integer, ByVal index As Integer)
        I16(s, off, index) : Put(s, off + 2, New Byte() {0, CByte(Items(index).Length)})
    End Sub
End Class
