''' <summary>The views of what a tag refers to, Swap, and Save Changes.</summary>
Public Class ReferenceTests
    Private ReadOnly m As New TestMap(Path.Combine(Path.GetTempPath(), "h2x-references"))
    Private ReadOnly weapName As String = TestMap.Tags(TestMap.Weap, 1)

    <Fact>
    Public Sub EachViewListsItsRows()
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Ui.SelectTag(f, TestMap.Weap)
                     f.dependency.PerformClick()
                     ' The weap tag refers to Model1 and holds one bitm reference that names no
                     ' tag, which is shown as Nulled Out.
                     Assert.Equal({"mode - " & TestMap.Tags(TestMap.Mode1, 1), "bitm - Nulled Out"}, Ui.Rows(f))
                     f.loneid.PerformClick()
                     Assert.Equal({"jmad - " & TestMap.Tags(TestMap.Jmad, 1)}, Ui.Rows(f))
                     f.reflex.PerformClick()
                     ' The row gives the chunk count, the reflexive's offset in the tag and where
                     ' its chunks sit: two chunks, a reflexive at weap +0x20, and chunks pointing
                     ' 64 bytes into the same weap tag.
                     Assert.Equal({"(2) 0x20 | 0x" & Hex(m.Offset(TestMap.Weap) + 64) & " | weap - " & weapName}, Ui.Rows(f))
                     f.it.PerformClick()
                     Assert.Equal({"primary_trigger"}, Ui.Rows(f))
                     ' In this view the names picker is filled with the map's item names.
                     Assert.Equal(TestMap.Items, f.names.Items.Cast(Of Object).ToArray())
                     Ui.SelectTag(f, TestMap.Mode2)
                     ' Selecting Mode2 while this view is active relists its rows, and a second
                     ' click on the same view with Mode2 selected leaves none.
                     Assert.Equal({"torso", "default"}, Ui.Rows(f))
                     f.it.PerformClick()
                     Assert.Empty(Ui.Rows(f))
                 End Sub)
    End Sub

    <Fact>
    Public Sub AScanPastTheMapsEndLeavesTheMapAndWindowUsable()
        ' Each tag table entry is 16 bytes, so this writes the map's file size into the weap
        ' entry's field at +12. Selecting weap then sends the dependency scan past the end of the
        ' file.
        m.Patch(m.TagsOffset + 16 * TestMap.Weap + 12, BitConverter.GetBytes(m.FileSize))
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     f.dependency.PerformClick()
                     Assert.ThrowsAny(Of EndOfStreamException)(Sub() Ui.SelectTag(f, TestMap.Weap))
                     Assert.True(f.Enabled)
                     ' FileShare.None succeeds only when no other handle holds the file, so this
                     ' open proves the form released its stream after the failed scan.
                     Using New FileStream(m.Path, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub SwapRewritesTheSelectedReference()
        Dim w = m.Offset(TestMap.Weap)
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Ui.SelectTag(f, TestMap.Weap)
                     f.dependency.PerformClick()
                     f.tagtypes2.SelectedItem = "mode"
                     ' Listing mode tags puts Nulled Out after the tag names.
                     Assert.Equal("Nulled Out", f.names.Items(f.names.Items.Count - 1))
                     f.ListView1.Items(0).Selected = True
                     f.names.SelectedItem = TestMap.Tags(TestMap.Mode2, 1)
                     f.swap.PerformClick()
                     Assert.Equal("mode - " & TestMap.Tags(TestMap.Mode2, 1), Ui.Rows(f)(0))
                     ' The dependency at w+12 now holds Mode2's ident; the meta editor tests use
                     ' the same offset for their Ident field.
                     Assert.Equal(TestMap.Ident(TestMap.Mode2), BitConverter.ToInt32(m.Bytes(), w + 12))
                     f.ListView1.Items(0).Selected = True
                     f.names.SelectedItem = "Nulled Out"
                     f.swap.PerformClick()
                     Assert.Equal(-1, BitConverter.ToInt32(m.Bytes(), w + 12))
                     ' Nulling writes -1 for the ident but leaves the class at +8, stored as the
                     ' little-endian four characters that read "edom".
                     Assert.Equal("edom", Text.Encoding.ASCII.GetString(m.Bytes(), w + 8, 4))

                     f.loneid.PerformClick()
                     f.tagtypes2.SelectedItem = "bitm"
                     f.ListView1.Items(0).Selected = True
                     f.names.SelectedItem = TestMap.Tags(TestMap.Bitm, 1)
                     f.swap.PerformClick()
                     Assert.Equal({"bitm - " & TestMap.Tags(TestMap.Bitm, 1)}, Ui.Rows(f))
                     ' The lone id sits at w+28, and swapping it writes the bitmap's ident there.
                     Assert.Equal(TestMap.Ident(TestMap.Bitm), BitConverter.ToInt32(m.Bytes(), w + 28))

                     f.it.PerformClick()
                     f.ListView1.Items(0).Selected = True
                     f.names.SelectedItem = "torso"
                     f.swap.PerformClick()
                     Assert.Equal({"torso"}, Ui.Rows(f))
                     ' Picking torso writes the same four bytes that the Script field saves for
                     ' torso in the meta editor tests.
                     Assert.Equal(New Byte() {8, 0, 0, 5}, m.Bytes().Skip(w + 40).Take(4))
                 End Sub)
    End Sub

    <Fact>
    Public Sub SaveChangesRenamesAndResizesTheTag()
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Ui.SelectTag(f, TestMap.Weap)
                     f.metaname.Text = "objects\weapons\gun"
                     f.metasize.Text = "80"
                     f.savetagbutton.PerformClick()
                     Dim weapons = f.TreeView1.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "weap - Weapon")
                     Assert.Equal("objects\weapons\gun", weapons.Nodes(0).Text)
                     ' The rename keeps 15 tags across all types, so Save Changes renames the tag
                     ' in place rather than adding one.
                     Assert.Equal(15, f.TreeView1.Nodes.Cast(Of TreeNode).Sum(Function(n) n.Nodes.Count))
                     ' Reselecting the node reloads the tag's details, so metasize shows the saved
                     ' 80, down from 96.
                     weapons.Nodes(0).TreeView.SelectedNode = weapons.Nodes(0)
                     Assert.Equal("80", f.metasize.Text)
                     Assert.Equal("weap", f.tagtypes.Text)
                 End Sub)
    End Sub
End Class
