''' <summary>The Meta Editor: a plugin's fields drawn from the tag, chunk switching and Save Changes.</summary>
Public Class MetaEditorTests
    Private ReadOnly m As New TestMap(Path.Combine(Path.GetTempPath(), "h2x-plugins"))

    ''' <summary>The controls of the Meta Editor's tab, in the order they were drawn.</summary>
    Private Shared Function Fields(ByVal f As h2x.Form1, ByVal tab As Integer) As Control()
        ' Controls come back in the order the editor added them, which is how the tests below
        ' reach each field by position.
        Return f.pluginpanel.TabPages(tab).Controls.Cast(Of Control).ToArray()
    End Function

    ''' <summary>Drives the main window with plugins\weap.txt holding lines, and removes it after.</summary>
    Private Shared Sub WithWeapPlugin(ByVal lines() As String, ByVal script As Action(Of h2x.Form1))
        ' The editor is expected to read plugins\weap.txt for a weap tag, so the lines written
        ' here decide the fields it draws.
        Dim plugin = Path.Combine(Application.StartupPath, "plugins", "weap.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(plugin))
        IO.File.WriteAllLines(plugin, lines)
        Try
            Ui.Drive(script)
        Finally
            ' Deleting in Finally keeps the plugin from outliving a failing test and reaching
            ' later tests that open a weap tag.
            IO.File.Delete(plugin)
        End Try
    End Sub

    <Fact>
    Public Sub EachFieldKindShowsAndSavesItsBytes()
        Dim w = m.Offset(TestMap.Weap)
        ' The Tab line opens the "More" page, and the Script, Flag, Reflexive and chunk Int32
        ' fields after it are drawn there, as more(0) to more(3) below. The Reflexive at +32 has
        ' 16-byte chunks starting at w+64, so the chunk's Int32 at 0 lands at w+64.
        WithWeapPlugin({"0.Float-24-60", "0.Int16-4-60", "0.Int32-0-60", "0.String-44-100-8", "0.Ident-12-200",
                        "0.Index16-32-16-4-54-100-String-4", "0.Tab-0-More", "0.Script-40-150", "0.Flag-52-20-3",
                        "1.Reflexive-32-16-60", "1.Int32-0-60"},
                       Sub(f)
                           Ui.Open(f, m)
                           Ui.SelectTag(f, TestMap.Weap)
                           f.pluginbutton.PerformClick()
                           Assert.True(f.pluginpanel.Visible)
                           Assert.Equal({"Main", "More"}, f.pluginpanel.TabPages.Cast(Of TabPage).Select(Function(t) t.Text))
                           Dim main = Fields(f, 0), more = Fields(f, 1)
                           ' main(3), the String box, is left out of this check. The Ident field
                           ' fills main(4) with the class and main(5) with the tag name.
                           Assert.Equal({"0.5", "0", "0", "mode", TestMap.Tags(TestMap.Mode1, 1)}, main.Take(3).Concat(main.Skip(4).Take(2)).Select(Function(c) c.Text))
                           Assert.Equal(0, CType(main(6), ComboBox).SelectedIndex)
                           Assert.Equal({"primary_trigger", "False", "0", "10"}, {more(0).Text, CType(more(1), CheckBox).Checked.ToString(), more(2).Text, more(3).Text})

                           main(0).Text = "1.25" : main(1).Text = "-7" : main(2).Text = "123456" : main(3).Text = "abc"
                           CType(main(4), ComboBox).SelectedItem = "bitm"
                           CType(main(5), ComboBox).SelectedItem = TestMap.Tags(TestMap.Bitm, 1)
                           CType(main(6), ComboBox).SelectedIndex = 1
                           CType(more(0), ComboBox).SelectedItem = "torso"
                           CType(more(1), CheckBox).Checked = True
                           more(3).Text = "99"
                           ' Save Changes writes every edited field at once, and the byte checks
                           ' after Drive read the map back to confirm each one.
                           f.savepluginbutton.PerformClick()

                           f.pluginpanel.SelectedIndex = 1
                           ' Picking chunk 1 reloads the reflexive's fields from w+80, 16 bytes
                           ' after chunk 0, so 20 shows while the saved 99 stays in chunk 0.
                           CType(more(2), ComboBox).SelectedIndex = 1
                           Assert.Equal("20", more(3).Text)
                       End Sub)
        Dim b = m.Bytes()
        Assert.Equal(1.25F, BitConverter.ToSingle(b, w + 24))
        Assert.Equal(-7S, BitConverter.ToInt16(b, w + 4))
        Assert.Equal(123456, BitConverter.ToInt32(b, w))
        ' The String field is 8 bytes long, so "abc" is followed by five NULs.
        Assert.Equal("abc" & New String(Chr(0), 5), Text.Encoding.ASCII.GetString(b, w + 44, 8))
        Assert.Equal(TestMap.Ident(TestMap.Bitm), BitConverter.ToInt32(b, w + 12))
        Assert.Equal(1S, BitConverter.ToInt16(b, w + 54))
        Assert.Equal(New Byte() {8, 0, 0, 5}, b.Skip(w + 40).Take(4))
        Assert.Equal(&H10, b(w + 52))
        Assert.Equal(99, BitConverter.ToInt32(b, w + 64))
    End Sub

    <Fact>
    Public Sub ValuesThatNameNothingShowAsNoneOrNoSelectionAndSaveWithout()
        Dim w = m.Offset(TestMap.Weap)
        ' The reflexive's chunks hold 10 and 20: no tag's ident, past the two entries and past the
        ' nine item names.
        WithWeapPlugin({"0.Ident-12-200", "0.Index16-32-16-0-80-100-Ident", "1.Reflexive-32-16-60", "1.Script-0-150"},
                       Sub(f)
                           Ui.Open(f, m)
                           Ui.SelectTag(f, TestMap.Weap)
                           f.pluginbutton.PerformClick()
                           Dim main = Fields(f, 0)
                           Dim index = CType(main(2), ComboBox), script = CType(main(4), ComboBox)
                           ' Two entries give two Nulled Out rows, with None appended last. The
                           ' value at +80 is 20, past both entries, so None, at index 2, is
                           ' selected.
                           Assert.Equal({"0 - Nulled Out", "1 - Nulled Out", "None"}, index.Items.Cast(Of String))
                           Assert.Equal(2, index.SelectedIndex)
                           ' The chunk's Script value is 10, but only nine item names exist, at
                           ' indices 0 to 8, so nothing matches and SelectedIndex stays -1.
                           Assert.Equal(-1, script.SelectedIndex)
                           CType(main(3), ComboBox).SelectedIndex = 1
                           Assert.Equal(2, index.SelectedIndex)
                           Assert.Equal(-1, script.SelectedIndex)
                           ' Choosing a class without a tag name leaves nothing named, so the save
                           ' writes -1 for both the ident and the index.
                           CType(main(0), ComboBox).SelectedItem = "bitm"
                           f.savepluginbutton.PerformClick()
                       End Sub)
        Dim b = m.Bytes()
        Assert.Equal(-1, BitConverter.ToInt32(b, w + 12))
        Assert.Equal(-1S, BitConverter.ToInt16(b, w + 80))
    End Sub

    <Fact>
    Public Sub APluginReadingPastTheMapLeavesTheMapAndWindowUsable()
        WithWeapPlugin({"0.Float-1000000-60"},
                       Sub(f)
                           Ui.Open(f, m)
                           Ui.SelectTag(f, TestMap.Weap)
                           ' The float's offset lies far past the map's end, so reading it ends in
                           ' EndOfStreamException; the checks after it confirm the window stayed
                           ' enabled.
                           Assert.ThrowsAny(Of EndOfStreamException)(Sub() f.pluginbutton.PerformClick())
                           Assert.True(f.TreeView1.Enabled)
                           Assert.True(f.pluginpanel.Enabled)
                           ' FileShare.None opens only when no other handle holds the file, so
                           ' this succeeds only if the editor closed its stream after the failed
                           ' read.
                           Using New FileStream(m.Path, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                           End Using
                       End Sub)
    End Sub

    <Fact>
    Public Sub TheShippedBitmapPluginShowsTheBitmaps()
        Ui.Drive(Sub(f)
                     Ui.Install(Path.Combine("plugins", "bitm.txt"))
                     Ui.Open(f, m)
                     Ui.SelectTag(f, TestMap.Bitm)
                     f.pluginbutton.PerformClick()
                     Dim main = Fields(f, 0)
                     ' The shipped bitmap plugin lists the test map's two bitmaps as chunks 0 and
                     ' 1.
                     Assert.Equal({"0", "1"}, CType(main(0), ComboBox).Items.Cast(Of String))
                     Dim values = main.Where(Function(c) TypeOf c Is TextBox).ToArray()
                     Assert.Equal({CStr(m.Bitmaps(0, 0, 0)), CStr(m.Bitmaps(0, 1, 0)), "-1", "700", "180", "0"}, values.Select(Function(c) c.Text))
                     CType(main(0), ComboBox).SelectedIndex = 1
                     ' 2 << 30 is Integer's sign bit, -2147483648, so the second bitmap's first
                     ' value is expected with that bit set, which shows as a negative decimal.
                     Assert.Equal({CStr(m.Bitmaps(1, 0, 0) Or 2 << 30), "-1", "-1", "128", "0", "0"}, values.Select(Function(c) c.Text))
                 End Sub)
    End Sub
End Class
