''' <summary>Save Meta, Extract Map, Inject Meta, Rebuild Map, Add To Map and Sign Map.</summary>
Public Class ToolTests
    Private ReadOnly m As New TestMap(Path.Combine(Path.GetTempPath(), "h2x-tools"))
    Private ReadOnly out As String = Path.Combine(Path.GetTempPath(), "h2x-tools-out")

    Public Sub New()
        If Directory.Exists(out) Then Directory.Delete(out, True)
        Directory.CreateDirectory(out)
    End Sub

    ''' <summary>Exports the weap tag unparsed through Save Meta.</summary>
    Private Shared Sub SaveWeap(ByVal f As h2x.Form1, ByVal file As String)
        Ui.SelectTag(f, TestMap.Weap)
        f.parseit.Checked = False
        Ui.Expect(file, DialogResult.OK)
        f.Button1.PerformClick()
    End Sub

    <Fact>
    Public Sub SaveMetaWritesTheMetaAndItsReferences()
        Dim file = Path.Combine(out, "rifle[weap].meta")
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     SaveWeap(f, file)
                 End Sub)
        Assert.Equal(m.Data.Skip(m.Offset(TestMap.Weap)).Take(96), IO.File.ReadAllBytes(file))
        Assert.Equal({"Filename|" & TestMap.Tags(TestMap.Weap, 1), "TagType|weap",
                      "Reflexive|32|64|2|weap-" & TestMap.Tags(TestMap.Weap, 1) & "|96",
                      "TagReference|12|" & TestMap.Tags(TestMap.Mode1, 1) & "|mode",
                      "TagReference|28|" & TestMap.Tags(TestMap.Jmad, 1) & "|jmad",
                      "ScriptReference|primary_trigger|40"}, IO.File.ReadAllLines(file & ".data"))
    End Sub

    <Fact>
    Public Sub RecursiveSaveMetaWritesTheTagAndEveryTagItRefersTo()
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Ui.SelectTag(f, TestMap.Weap)
                     f.recursive.Checked = True
                     Ui.Expect(out)
                     f.Button1.PerformClick()
                 End Sub)
        Dim model = Path.Combine(out, "objects/weapons/rifle/models/rifle[mode].meta")
        Assert.Equal({"animations", "models", "rifle[weap].meta", "rifle[weap].meta.data"},
                     Directory.GetFileSystemEntries(Path.Combine(out, "objects/weapons/rifle")).Select(Function(e) Path.GetFileName(e)).OrderBy(Function(e) e, StringComparer.Ordinal))
        Assert.True(IO.File.Exists(Path.Combine(out, "objects/weapons/rifle/animations/rifle[jmad].meta")))
        Dim s = m.Model1
        Assert.Equal({"RawSize|" & (s(1).RawOffset - s(0).RawOffset + s(1).RawSize), "External|0", s(0).RawSize & "|" & s(0).RawOffset & "|0", s(1).RawSize & "|" & s(1).RawOffset & "|0"},
                     IO.File.ReadAllLines(model & ".rawd"))
        Assert.Equal(m.Data.Skip(s(1).RawOffset).Take(s(1).RawSize), IO.File.ReadAllBytes(model & "(1).raw"))
    End Sub

    <Fact>
    Public Sub ExtractMapWritesEveryTag()
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Ui.Expect(out, DialogResult.OK)
                     f.MenuItem1.PerformClick()
                 End Sub)
        For i = 0 To 14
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
                     f.Button2.PerformClick()
                 End Sub)
        Assert.Equal(m.Data, m.Bytes())
    End Sub

    <Fact>
    Public Sub InjectMetaRefusesAMetaLargerThanTheTag()
        Dim file = Path.Combine(out, "big[weap].meta")
        IO.File.WriteAllBytes(file, New Byte(96) {})
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Ui.SelectTag(f, TestMap.Weap)
                     Ui.Expect(file, DialogResult.OK)
                     f.Button2.PerformClick()
                 End Sub)
        Assert.Equal({"Too Big"}, Ui.Messages)
        Assert.Equal(m.Data, m.Bytes())
    End Sub

    ''' <summary>Clears the string id in an exported weap meta, for the .data to write it back.</summary>
    Private Shared Sub ClearStringId(ByVal file As String)
        Dim b = IO.File.ReadAllBytes(file)
        Array.Clear(b, 40, 4)
        IO.File.WriteAllBytes(file, b)
    End Sub

    ''' <summary>The string id of the weap tag named name in the open map, where its .data put it.</summary>
    Private Function StringId(ByVal f As h2x.Form1, ByVal name As String) As Byte()
        Dim weapons = f.TreeView1.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "weap - Weapon")
        f.TreeView1.SelectedNode = weapons.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = name)
        Return m.Bytes().Skip(CInt("&H" & f.offset.Text) + 40).Take(4).ToArray()
    End Function

    ''' <summary>Extracts the map unparsed into out, as Tools > Extract Map does.</summary>
    Private Sub Extract(ByVal f As h2x.Form1)
        f.parseit.Checked = False
        Ui.Expect(out, DialogResult.OK)
        f.MenuItem1.PerformClick()
    End Sub

    ''' <summary>Class, name and size of every tag, as the open map shows them.</summary>
    Private Shared Function Listed(ByVal f As h2x.Form1) As List(Of String)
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
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Dim before = Listed(f)
                     Extract(f)
                     ClearStringId(Path.Combine(out, "objects/weapons/rifle/rifle[weap].meta"))
                     Ui.Expect(out, DialogResult.OK)
                     f.MenuItem2.PerformClick()
                     Ui.Open(f, m)
                     Assert.Equal(before, Listed(f))
                     Assert.Equal(New Byte() {7, 0, 0, 15}, StringId(f, TestMap.Tags(TestMap.Weap, 1)))
                 End Sub)
    End Sub

    <Fact>
    Public Sub AddToMapAddsAnExportedTagUnderANewName()
        Dim add = Path.Combine(out, "add")
        Dim file = Path.Combine(add, "gun[weap].meta")
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Dim before = Listed(f)
                     Directory.CreateDirectory(add)
                     SaveWeap(f, file)
                     Dim lines = IO.File.ReadAllLines(file & ".data")
                     lines(0) = "Filename|objects\weapons\gun\gun"
                     IO.File.WriteAllLines(file & ".data", lines)
                     ClearStringId(file)
                     Ui.Expect(add, DialogResult.OK)
                     f.MenuItem3.PerformClick()
                     Ui.Open(f, m)
                     before.Add("weap|objects\weapons\gun\gun|96")
                     before.Sort()
                     Assert.Equal(before, Listed(f))
                     Assert.Equal(New Byte() {7, 0, 0, 15}, StringId(f, "objects\weapons\gun\gun"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub SignMapStoresTheChecksum()
        Dim x = 0
        For k = 2048 To m.Data.Length - 4 Step 4
            x = x Xor BitConverter.ToInt32(m.Data, k)
        Next
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Ui.Expect(DialogResult.OK)
                     f.SignMap.PerformClick()
                 End Sub)
        Assert.Equal(x, BitConverter.ToInt32(m.Bytes(), 720))
    End Sub
End Class
