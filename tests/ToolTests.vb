''' <summary>Save Meta, Extract Map, Inject Meta, Rebuild Map, Add To Map and Sign Map.</summary>
Public Class ToolTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets a freshly built map.
    ''' </summary>
    Private ReadOnly m As New TestMap(Path.Combine(Path.GetTempPath(), "h2x-tools"))
    Private ReadOnly out As String = Path.Combine(Path.GetTempPath(), "h2x-tools-out")

    Public Sub New()
        ' The output folder starts empty for each test, since several tests check its contents.
        If Directory.Exists(out) Then Directory.Delete(out, True)
        Directory.CreateDirectory(out)
    End Sub

    ''' <summary>Exports tag i unparsed through Save Meta.</summary>
    Private Shared Sub SaveTag(ByVal f As h2x.Form1, ByVal i As Integer, ByVal file As String)
        Ui.SelectTag(f, i)
        ' The export is unparsed, and the dialog answer is queued before the click that asks for
        ' it.
        f.parseit.Checked = False
        Ui.Expect(file, DialogResult.OK)
        f.savemetabutton.PerformClick()
    End Sub

    ''' <summary>Exports the weap tag unparsed through Save Meta.</summary>
    Private Shared Sub SaveWeap(ByVal f As h2x.Form1, ByVal file As String)
        SaveTag(f, TestMap.Weap, file)
    End Sub

    ''' <summary>Gives an exported tag another name in its .data.</summary>
    Private Shared Sub Rename(ByVal file As String, ByVal name As String)
        Dim lines = IO.File.ReadAllLines(file & ".data")
        ' The first line of a .data names the tag, as SaveMetaWritesTheMetaAndItsReferences shows.
        lines(0) = "Filename|" & name
        IO.File.WriteAllLines(file & ".data", lines)
    End Sub

    ''' <summary>Points the second section of an exported rifle model at the trooper's raw in shared.map.</summary>
    Private Sub ShareSecondSection(ByVal file As String)
        Dim lines = IO.File.ReadAllLines(file & ".rawd")
        ' lines(3) of .rawd is the second section's size|offset|Ext. Ext 2 with the trooper's
        ' offset in shared.map makes that section shared.
        lines(3) = m.Model2(0).RawSize & "|" & m.Model2(0).RawOffset & "|2"
        IO.File.WriteAllLines(file & ".rawd", lines)
    End Sub

    ''' <summary>The raw offset stored for section k of the mode tag named name in the open map.</summary>
    Private Function SectionRaw(ByVal f As h2x.Form1, ByVal name As String, ByVal k As Integer) As Integer
        ' This finds where sections start within a rifle mode meta: the address at +40, turned
        ' back into a file offset relative to the meta, gives 176. The named tag's meta is read
        ' with the same layout.
        Dim sections = BitConverter.ToInt32(m.Data, m.Offset(TestMap.Mode1) + 40) - m.SecondaryMagic - m.Offset(TestMap.Mode1)
        ' The file is read again, since the tools write to disk, and +56 is the section's raw
        ' offset.
        Return BitConverter.ToInt32(m.Bytes(), TagOffset(f, "mode - Model", name) + sections + 92 * k + 56)
    End Function

    ''' <summary>Selects the tag named name under the tree's group, and returns the offset the window shows.</summary>
    Private Shared Function TagOffset(ByVal f As h2x.Form1, ByVal group As String, ByVal name As String) As Integer
        ' Single throws when the group or the name is missing or appears twice.
        Dim tags = f.TreeView1.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = group)
        f.TreeView1.SelectedNode = tags.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = name)
        ' The window shows the offset in hex.
        Return CInt("&H" & f.offset.Text)
    End Function

    <Fact>
    Public Sub SaveMetaWritesTheMetaAndItsReferences()
        Dim file = Path.Combine(out, "rifle[weap].meta")
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     SaveWeap(f, file)
                 End Sub)
        ' Save Meta writes exactly the tag's 96 meta bytes.
        Assert.Equal(m.Data.Skip(m.Offset(TestMap.Weap)).Take(96), IO.File.ReadAllBytes(file))
        ' The nulled bitm reference at +16 is not listed, and the string id appears by name with
        ' its offset 40.
        Assert.Equal({"Filename|" & TestMap.Tags(TestMap.Weap, 1), "TagType|weap",
                      "Reflexive|32|64|2|weap-" & TestMap.Tags(TestMap.Weap, 1) & "|96",
                      "TagReference|12|" & TestMap.Tags(TestMap.Mode1, 1) & "|mode",
                      "TagReference|28|" & TestMap.Tags(TestMap.Jmad, 1) & "|jmad",
                      "ScriptReference|primary_trigger|40"}, IO.File.ReadAllLines(file & ".data"))
    End Sub

    <Fact>
    Public Sub RecursiveSaveMetaWritesTheTagAndEveryTagItRefersTo()
        ' weap refers to sky beside its model, and sky back to weap. A second lone ident in weap
        ' names the particle model, whose own lone ident names the decorator.
        Dim w = m.Offset(TestMap.Weap), ascii = Text.Encoding.ASCII
        ' weap's nulled bitm reference becomes a sky reference, and sky's +16 refers back to weap,
        ' so the recursion meets a cycle.
        m.Patch(w + 16, ascii.GetBytes(" yks").Concat(BitConverter.GetBytes(TestMap.Ident(4))).ToArray())
        m.Patch(m.Offset(4) + 16, ascii.GetBytes("paew").Concat(BitConverter.GetBytes(TestMap.Ident(TestMap.Weap))).ToArray())
        ' These are the lone idents: the one after the float at weap +56 names PRTM, and the one
        ' at PRTM's start names DECR.
        m.Patch(w + 56, BitConverter.GetBytes(0.5F).Concat(BitConverter.GetBytes(TestMap.Ident(TestMap.Prtm))).ToArray())
        m.Patch(m.Offset(TestMap.Prtm), BitConverter.GetBytes(0.5F).Concat(BitConverter.GetBytes(TestMap.Ident(TestMap.Decr))).ToArray())
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Ui.SelectTag(f, TestMap.Weap)
                     f.recursive.Checked = True
                     Ui.Expect(out)
                     f.savemetabutton.PerformClick()
                 End Sub)
        Dim model = Path.Combine(out, "objects/weapons/rifle/models/rifle[mode].meta")
        ' Ordinal order keeps the comparison culture-independent. Only the weap's meta, its .data
        ' and three folders sit in this folder.
        Assert.Equal({"animations", "bitmaps", "models", "rifle[weap].meta", "rifle[weap].meta.data"},
                     Directory.GetFileSystemEntries(Path.Combine(out, "objects/weapons/rifle")).Select(Function(e) Path.GetFileName(e)).OrderBy(Function(e) e, StringComparer.Ordinal))
        For Each t In {TestMap.Jmad, TestMap.Bitm, 4, TestMap.Prtm, TestMap.Decr}
            ' Tag names map to paths with forward slashes and the class in brackets.
            Dim file = Path.Combine(out, TestMap.Tags(t, 1).Replace("\", "/") & "[" & TestMap.Tags(t, 0) & "].meta")
            Assert.True(IO.File.Exists(file), file)
        Next
        Dim s = m.Model1
        ' RawSize spans from the first section's start to the second's end: 2560 - 2048 + 360 =
        ' 872. One size|offset|Ext line per section follows.
        Assert.Equal({"RawSize|" & (s(1).RawOffset - s(0).RawOffset + s(1).RawSize), "External|0", s(0).RawSize & "|" & s(0).RawOffset & "|0", s(1).RawSize & "|" & s(1).RawOffset & "|0"},
                     IO.File.ReadAllLines(model & ".rawd"))
        ' Section k's raw is saved as name(k).raw.
        Assert.Equal(m.Data.Skip(s(1).RawOffset).Take(s(1).RawSize), IO.File.ReadAllBytes(model & "(1).raw"))
    End Sub

    <Fact>
    Public Sub ExtractMapWritesEveryTag()
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Ui.Expect(out, DialogResult.OK)
                     f.ExtractMap.PerformClick()
                 End Sub)
        For i = 0 To 14
            ' The BSP tag is written with .sbsp and the rest with .meta, each with a .data beside
            ' it.
            Dim ext = If(i = TestMap.Sbsp, ".sbsp", ".meta")
            Dim file = Path.Combine(out, TestMap.Tags(i, 1).Replace("\", "/") & "[" & TestMap.Tags(i, 0) & "]" & ext)
            Assert.True(IO.File.Exists(file), file)
            Assert.True(IO.File.Exists(file & ".data"), file)
        Next
    End Sub

    <Fact>
    Public Sub InjectMetaOfAnExportedTagOverItselfChangesNothing()
        Dim file = Path.Combine(out, "rifle[weap].meta")
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     SaveWeap(f, file)
                     Ui.Expect(file, DialogResult.OK)
                     f.injectmetabutton.PerformClick()
                 End Sub)
        ' Injecting a tag's own export must leave every byte of the map unchanged.
        Assert.Equal(m.Data, m.Bytes())
    End Sub

    <Fact>
    Public Sub InjectMetaOfAnExportedBitmapWritesItsRawInThisMapToo()
        Dim file = Path.Combine(out, "rifle[bitm].meta")
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     SaveTag(f, TestMap.Bitm, file)
                     ' Yes answers the raw question and OK closes the messages, which Ui.Messages
                     ' records in order.
                     Ui.Expect(file, DialogResult.Yes, DialogResult.OK)
                     f.injectmetabutton.PerformClick()
                 End Sub)
        Assert.Equal({"Done", "Do you want to inject the raw data too?", "Done"}, Ui.Messages)
        ' The first bitmap's raw must sit at its old offset with its seed-21 filler.
        Assert.Equal(TestMap.Filler(700, 21), m.Bytes().Skip(m.Bitmaps(0, 0, 0)).Take(700))
    End Sub

    <Fact>
    Public Sub InjectMetaOfAModelWithASharedSectionPointsThatSectionAtSharedMap()
        Dim file = Path.Combine(out, "rifle[mode].meta")
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     SaveTag(f, TestMap.Mode1, file)
                     ShareSecondSection(file)
                     Ui.Expect(file, DialogResult.Yes, DialogResult.OK)
                     f.injectmetabutton.PerformClick()
                     Assert.Equal(m.Model1(0).RawOffset, SectionRaw(f, TestMap.Tags(TestMap.Mode1, 1), 0))
                     ' Ext 2 sets bit 31 of the stored offset, so the shared section reads
                     ' RawOffset Or &H80000000.
                     Assert.Equal(m.Model2(0).RawOffset Or &H80000000, SectionRaw(f, TestMap.Tags(TestMap.Mode1, 1), 1))
                 End Sub)
    End Sub

    <Fact>
    Public Sub InjectMetaRefusesAMetaLargerThanTheTag()
        Dim file = Path.Combine(out, "big[weap].meta")
        ' New Byte(96) makes 97 bytes, one more than the weap meta's 96.
        IO.File.WriteAllBytes(file, New Byte(96) {})
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Ui.SelectTag(f, TestMap.Weap)
                     Ui.Expect(file, DialogResult.OK)
                     f.injectmetabutton.PerformClick()
                 End Sub)
        Assert.Equal({"Too Big"}, Ui.Messages)
        Assert.Equal(m.Data, m.Bytes())
    End Sub

    ''' <summary>Clears the string id in an exported weap meta, for the .data to write it back.</summary>
    Private Shared Sub ClearStringId(ByVal file As String)
        Dim b = IO.File.ReadAllBytes(file)
        ' This zeroes the 4-byte string id at +40, so only the .data's ScriptReference line can
        ' restore it.
        Array.Clear(b, 40, 4)
        IO.File.WriteAllBytes(file, b)
    End Sub

    ''' <summary>The string id of the weap tag named name in the open map, where its .data put it.</summary>
    Private Function StringId(ByVal f As h2x.Form1, ByVal name As String) As Byte()
        Return m.Bytes().Skip(TagOffset(f, "weap - Weapon", name) + 40).Take(4).ToArray()
    End Function

    ''' <summary>Extracts the map unparsed into out, as Tools > Extract Map does.</summary>
    Private Sub Extract(ByVal f As h2x.Form1)
        f.parseit.Checked = False
        Ui.Expect(out, DialogResult.OK)
        f.ExtractMap.PerformClick()
    End Sub

    ''' <summary>Class, name and size of every tag, as the open map shows them.</summary>
    Private Shared Function Listed(ByVal f As h2x.Form1) As List(Of String)
        ' Selecting each node makes the window show its class and meta size, and sorting makes the
        ' comparison independent of order.
        Dim tags As New List(Of String)
        For Each group As TreeNode In f.TreeView1.Nodes
            For Each node As TreeNode In group.Nodes
                f.TreeView1.SelectedNode = node
                tags.Add(f.tagtypes.Text & "|" & node.Text & "|" & f.metasize.Text)
            Next
        Next
        tags.Sort()
        Return tags
    End Function

    <Fact>
    Public Sub RebuildMapFromAnExtractedFolderKeepsTheTags()
        ' Beside the extracted tags: a copy of the weapon under a new name, so the name index grows
        ' by one entry, and the rifle model's second section shared.
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Dim before = Listed(f)
                     Extract(f)
                     Dim rifle = Path.Combine(out, "objects/weapons/rifle/rifle[weap].meta"), gun = Path.Combine(out, "objects/weapons/gun[weap].meta")
                     ClearStringId(rifle)
                     ' The copy keeps the cleared string id, so both weapons depend on their .data
                     ' to get it back.
                     IO.File.Copy(rifle, gun) : IO.File.Copy(rifle & ".data", gun & ".data")
                     Rename(gun, "objects\weapons\gun")
                     ShareSecondSection(Path.Combine(out, "objects/weapons/rifle/models/rifle[mode].meta"))
                     Ui.Expect(out, DialogResult.OK)
                     f.RebuildMap.PerformClick()
                     Ui.Open(f, m)
                     ' The copy adds one 96-byte weap entry, and nothing else in the list may
                     ' change.
                     before.Add("weap|objects\weapons\gun|96")
                     before.Sort()
                     Assert.Equal(before, Listed(f))
                     ' primary_trigger is index 7, followed by a zero byte and its length 15.
                     Assert.Equal(New Byte() {7, 0, 0, 15}, StringId(f, TestMap.Tags(TestMap.Weap, 1)))
                     Assert.Equal(m.Model2(0).RawOffset Or &H80000000, SectionRaw(f, TestMap.Tags(TestMap.Mode1, 1), 1))
                 End Sub)
        ' What followed the name index follows the grown one unchanged, up to the bitmap raw that
        ' header 344 points at.
        Dim b = m.Bytes(), index = BitConverter.ToInt32(b, 716) + 16 * 4, raw = BitConverter.ToInt32(b, 344)
        Assert.Equal(New Byte(raw - index - 1) {}, b.Skip(index).Take(raw - index))
        Assert.Equal(TestMap.Filler(700, 21), b.Skip(raw).Take(700))
    End Sub

    <Fact>
    Public Sub AddToMapAddsAnExportedTagUnderANewName()
        Dim add = Path.Combine(out, "add")
        Dim file = Path.Combine(add, "gun[weap].meta"), model = Path.Combine(add, "gun[mode].meta")
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Dim before = Listed(f)
                     Directory.CreateDirectory(add)
                     SaveWeap(f, file)
                     Rename(file, "objects\weapons\gun\gun")
                     ClearStringId(file)
                     ' The rifle's model too, with its first section in this map and its second shared.
                     SaveTag(f, TestMap.Mode1, model)
                     Rename(model, "objects\weapons\gun\models\gun")
                     ShareSecondSection(model)
                     Ui.Expect(add, DialogResult.OK)
                     f.AddToMap.PerformClick()
                     Ui.Open(f, m)
                     before.Add("weap|objects\weapons\gun\gun|96")
                     ' The gun model keeps the rifle model's meta size.
                     before.Add("mode|objects\weapons\gun\models\gun|" & m.Size(TestMap.Mode1))
                     before.Sort()
                     Assert.Equal(before, Listed(f))
                     ' The string id comes back from the renamed copy's .data.
                     Assert.Equal(New Byte() {7, 0, 0, 15}, StringId(f, "objects\weapons\gun\gun"))
                     Assert.Equal(m.Model2(0).RawOffset Or &H80000000, SectionRaw(f, "objects\weapons\gun\models\gun", 1))
                 End Sub)
    End Sub

    <Fact>
    Public Sub SignMapStoresTheChecksum()
        ' This XORs every Int32 from 2048 up to the last whole word of the map as built, so the
        ' first 2048 bytes, offset 720 included, take no part.
        Dim x = 0
        For k = 2048 To m.Data.Length - 4 Step 4
            x = x Xor BitConverter.ToInt32(m.Data, k)
        Next
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Ui.Expect(DialogResult.OK)
                     f.SignMap.PerformClick()
                 End Sub)
        ' Sign Map must store that XOR at header offset 720.
        Assert.Equal(x, BitConverter.ToInt32(m.Bytes(), 720))
    End Sub
End Class
