Imports System.Globalization
Imports Microsoft.DirectX.Direct3D

''' <summary>The Raw Data Editor's Export and View of a mode tag's LOD.</summary>
Public Class ModelTests
    Private ReadOnly m As New TestMap(Path.Combine(Path.GetTempPath(), "h2x-models"))

    ''' <summary>
    ''' Maps a stored Short onto -1 to 1: -32768 gives -1, 32767 gives -1 + 65535/65535*2 = 1, and 0
    ''' gives about 0.0000153 rather than exactly 0.
    ''' </summary>
    Private Shared Function Normal(ByVal n As Short) As Double
        Return -1 + (n + 32768) / 65535 * 2
    End Function

    <Fact>
    Public Sub ExportWritesTheLodAsObj()
        Dim file = Path.Combine(m.Folder, "rifle.obj")
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Ui.SelectTag(f, TestMap.Mode1)
                     f.rawdata.PerformClick()
                     ' The LOD list has eight entries, and the first one's export is expected to
                     ' hold Model1's section 0.
                     Assert.Equal({"body.base(0)", "body.base(1)", "body.base(2)", "scope.attached(0)", "scope.attached(1)", "scope.attached(2)", "scope.attached(3)", "scope.attached(4)"},
                                  f.ListView3.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                     f.ListView3.Items(0).Selected = True
                     Ui.Expect(file, DialogResult.OK)
                     f.exportbutton.PerformClick()
                 End Sub)
        Dim s = m.Model1(0)
        Dim expected As New List(Of Double())
        ' Each of the four vertices writes a v, a vt and a vn line in that order, giving 12 lines
        ' before the two faces, 14 in all.
        For v = 0 To 3
            expected.Add({s.Pos(v, 0), s.Pos(v, 1), s.Pos(v, 2)})
            expected.Add({s.Uv(v, 0), s.Uv(v, 1)})
            expected.Add({Normal(s.Nrm(v, 0)), Normal(s.Nrm(v, 1)), Normal(s.Nrm(v, 2))})
        Next
        Dim lines = IO.File.ReadAllLines(file)
        Assert.Equal(14, lines.Length)
        For k = 0 To 11
            Assert.Equal({"v", "vt", "vn"}(k Mod 3), lines(k).Split(" "c)(0))
            Dim values = lines(k).Split(" "c).Skip(1).Select(Function(t) Double.Parse(t, CultureInfo.InvariantCulture)).ToArray()
            Assert.Equal(expected(k).Length, values.Length)
            For c = 0 To values.Length - 1
                ' Comparing at four decimal places allows for rounding in the numbers written as
                ' text.
                Assert.Equal(expected(k)(c), values(c), 4)
            Next
        Next
        ' Face indices are 1-based and use one index for position, UV and normal. A four-vertex
        ' strip 0,1,2,3 gives triangles 0,1,2 and 1,3,2, the second with its order swapped to keep
        ' the winding, hence 1 2 3 and 2 4 3.
        Assert.Equal({"f 1/1/1 2/2/2 3/3/3", "f 2/2/2 4/4/4 3/3/3"}, lines.Skip(12))
    End Sub

    <Fact>
    Public Sub ViewShowsTheLodsAndItsKeysMoveAndCloseIt()
        Dim viewer As Form = Nothing
        Ui.Drive(Sub(f)
                     Ui.Open(f, m)
                     Ui.SelectTag(f, TestMap.Mode1)
                     f.rawdata.PerformClick()
                     ' This is registered before the View click that opens the viewer. The script
                     ' finds the one open ModelViewer, and the Escape it sends is what leaves the
                     ' viewer hidden for the last check.
                     Ui.Later(Sub()
                                  viewer = Application.OpenForms.Cast(Of Form).Single(Function(x) TypeOf x Is h2x.ModelViewer)
                                  Ui.Press(viewer, Keys.Space)
                                  Ui.Press(viewer, Keys.A)
                                  Ui.Press(viewer, Keys.Escape)
                              End Sub)
                     f.viewbutton.PerformClick()
                 End Sub)
        Dim hidden = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        ' The stub's Lock hands back the array the buffer holds, so reading these private fields
        ' shows exactly what the viewer wrote into each buffer.
        Dim device As Device = GetType(h2x.ModelViewer).GetField("device", hidden).GetValue(viewer)
        Dim vertices() As VertexBuffer = GetType(h2x.ModelViewer).GetField("vertexBuffer", hidden).GetValue(viewer)
        Dim indices() As IndexBuffer = GetType(h2x.ModelViewer).GetField("indexBuffer", hidden).GetValue(viewer)
        Dim s = m.Model1(0)
        ' Both buffers are expected to hold section 0's four vertices and its four indices.
        For b = 0 To 1
            Dim v() As CustomVertex.PositionTextured = vertices(b).Lock(0, GetType(CustomVertex.PositionTextured), LockFlags.None, 4)
            Assert.Equal(4, v.Length)
            For k = 0 To 3
                Assert.Equal({s.Pos(k, 0), s.Pos(k, 1), s.Pos(k, 2), s.Uv(k, 0), s.Uv(k, 1)}, {CDbl(v(k).X), v(k).Y, v(k).Z, v(k).Tu, v(k).Tv})
            Next
            Assert.Equal(s.Idx, indices(b).Lock(0, GetType(Short), LockFlags.None, 4))
        Next
        ' The pitch of one Space press, then the move of A.
        Dim world = device.Transform.World
        ' A pitch puts cos 0.1 ≈ 0.99500 in M22 and sin 0.1 ≈ 0.09983 in M23, and A's move shows
        ' as -0.2 in M41. Rounding to five places absorbs Single precision.
        Assert.Equal({Math.Cos(0.1), Math.Sin(0.1), -0.2, 1.0}.Select(Function(v) Math.Round(v, 5)), {world.M22, world.M23, world.M41, world.M44}.Select(Function(v) Math.Round(v, 5)))
        Assert.False(viewer.Visible)
    End Sub
End Class
