''' <summary>File > Open, selecting a tag, its raw info panel, and Find.</summary>
Public Class MapTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test here gets its own TestMap, under a
    ''' folder name that differs from the other test classes'.
    ''' </summary>
    Private ReadOnly m As New TestMap(Path.Combine(Path.GetTempPath(), "h2x-map"))

    <Fact>
    Public Sub OpenFillsTitleLabelsTreeAndPickers()
        ' The BSP's geometry block at +580 is empty: no count, no pointer.
        m.Patch(m.Bsp + 580, New Byte(7) {})
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     ' The title keeps the NUL padding of the map name: "testmap" is seven
                     ' characters, so the expected text is 36 characters long, 29 of them NULs.
                     Assert.Equal("h2x - testmap" & New String(Chr(0), 29), f.Text)
                     Assert.Equal("5EED5EED", f.signature.Text)
                     ' Subtracting 2^32 brings the difference into Integer range so CInt doesn't
                     ' overflow, and Hex of the negative result prints the same eight digits. For
                     ' example, a difference of &H80000010 becomes -2147483632 and still shows as
                     ' 80000010.
                     Assert.Equal(Hex(CInt(TestMap.IndexVA - m.IndexOffset - &H100000000L)), f.primarymagic.Text)
                     Assert.Equal(Hex(m.SecondaryMagic), f.secondarymagic.Text)
                     Assert.Equal(14, f.TreeView1.Nodes.Count)
                     Assert.Equal(14, f.tagtypes.Items.Count)
                     Assert.Equal(14, f.tagtypes2.Items.Count)
                     Dim models = f.TreeView1.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "mode - Model")
                     ' Two mode tags are expected under the Model node, and sorting both sides
                     ' keeps the check independent of the tree's order.
                     Assert.Equal({TestMap.Tags(6, 1), TestMap.Tags(5, 1)}, models.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).OrderBy(Function(t) t))
                     Dim item = GetType(h2x.Form1).GetField("item", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(f)
                     Assert.Equal(TestMap.Items, item.itemname)
                 End Sub)
    End Sub

    <Fact>
    Public Sub SelectingATagShowsItsDetailsAndRawInfo()
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Ui.SelectTag(f, TestMap.Weap)
                     Assert.Equal(TestMap.Tags(TestMap.Weap, 1), f.metaname.Text)
                     Assert.Equal(Hex(m.Offset(TestMap.Weap)), f.offset.Text)
                     Assert.Equal(Hex(TestMap.Ident(TestMap.Weap)), f.ident.Text)
                     Assert.Equal("96", f.metasize.Text)
                     Assert.Equal("weap", f.tagtypes.Text)
                     Assert.False(f.Panel3.Visible)
                     Dim s = m.Model1
                     ' Mode1's raw size spans from its first section's raw to the end of its
                     ' second: raw at 1000 and at 1200 with 300 bytes would show 500. Mode2 shows
                     ' only its first section's size, with "Shared MP" as its external value.
                     Dim expected = {{TestMap.Mode1, s(1).RawOffset - s(0).RawOffset + s(1).RawSize, "False"}, {TestMap.Mode2, m.Model2(0).RawSize, "Shared MP"},
                                     {TestMap.Jmad, 500, "False"}, {TestMap.Bitm, 880, "False"}, {TestMap.Prtm, 96, "False"}, {TestMap.Decr, 160, "False"}}
                     For k = 0 To 5
                         Ui.SelectTag(f, expected(k, 0))
                         Assert.True(f.Panel3.Visible)
                         Assert.Equal(CStr(expected(k, 1)), f.modelrawsize.Text)
                         Assert.Equal(expected(k, 2), f.modelexternal.Text)
                     Next
                 End Sub)
    End Sub

    <Fact>
    Public Sub FindNamesTheTagHoldingAnOffset()
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Ui.Expect(DialogResult.OK, DialogResult.OK)
                     ' Forty bytes into the weap tag's 96-byte meta falls inside that tag, while
                     ' offset 100 lies in no tag, giving the two messages in that order.
                     f.findoffset.Text = CStr(m.Offset(TestMap.Weap) + 40)
                     f.findbutton.PerformClick()
                     f.findoffset.Text = "100"
                     f.findbutton.PerformClick()
                     Assert.Equal({"weap - " & TestMap.Tags(TestMap.Weap, 1), "not in tag"}, Ui.Messages)
                 End Sub)
    End Sub
End Class
