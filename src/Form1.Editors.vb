' Event handlers on the main form for editing the selected tag's meta through a plugin layout,
' extracting every tag, and showing or exporting model data. The plugin layout is a text file in
' the plugins folder beside the program, named after the selected tag's type. pluginbutton_Click
' resets the reflexive positions and loads that file, and the reflexive and tag-type combo
' handlers reload or refill controls. savepluginbutton_Click writes each control's value back into
' the file chosen in OpenFileDialog1 at its recorded offset. Saving relies on PluginData's
' per-control lists (type, offset, control number, extra value) following the same order as the
' controls on the tab pages.
Option Strict Off
Option Explicit On 
Imports VB = Microsoft.VisualBasic
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System
Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    Dim meta() As Byte
    ''' <summary>
    ''' Its itemname list gives the length byte that is written after a script's index when plugin
    ''' values are saved.
    ''' </summary>
    Dim item As iteminfo

    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents modelPanel As System.Windows.Forms.Panel


    Private Sub scnrpanel_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles scnrpanel.Paint

    End Sub

    ''' <summary>
    ''' Stores the current selection of every reflexive combo box as the chunk index for its
    ''' reflexive, then reloads the plugin. The layout is rebuilt from those positions, so every box
    ''' is read first, not only the one that changed. Focus then goes back to the box that raised
    ''' the event.
    ''' </summary>
    Private Sub PluginReflexiveChunkChange(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim box As ComboBox = sender
        For x As Object = 0 To PluginData.Controls.ReflexCount - 1
            Dim b As ComboBox = PluginData.TabPages(PluginData.Controls.ReflexiveTab(x)).Controls(PluginData.Controls.ReflexiveControlNumber(x))
            ' ReflexiveControlLoc maps the control to its slot in ReflexPosition. A box with no
            ' selection stores -1.
            PluginData.Reflexives.ReflexPosition(PluginData.Controls.ReflexiveControlLoc(x)) = b.SelectedIndex
        Next x

        Dim Path As Object = Application.StartupPath & "\plugins\" & my.TagType(map.SelectedTag) & ".txt"
        Plugin(Path)
        box.Focus()
    End Sub

    ''' <summary>
    ''' Walks every plugin control in order, with num as the tab index and num2 as the control's
    ''' place within that tab. The file is reopened for each control, seeked to the control's
    ''' offset, and written. Int16, Int32 and Float take their value from the text through Val, so
    ''' text that is not a number becomes 0.
    ''' </summary>
    Private Sub savepluginbutton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles savepluginbutton.Click
        Dim num As Object = 0
        Dim num2 As Object = 0
        For i As Object = 0 To PluginData.Controls.Count - 1
            ' Skips a tab with no controls before its controls are read. It is checked once per
            ' control, so only one empty tab in a row is passed over each time.
            If PluginData.Tabs.ControlCount(num) = 0 Then num = num + 1
            If PluginData.Controls.Type(i) = "Int16" Then
                Dim single1 As Int16 = Val(PluginData.TabPages(num).controls(num2).text)
                Dim fs As New System.IO.FileStream(OpenFileDialog1.FileName, System.IO.FileMode.Open)
                Dim write As New System.IO.BinaryWriter(fs)
                write.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(i), IO.SeekOrigin.Begin)
                write.Write(single1)
                write.Close()
                fs.Close()
            End If
            If PluginData.Controls.Type(i) = "Index16" Then
                Dim fs As New System.IO.FileStream(OpenFileDialog1.FileName, System.IO.FileMode.Open)
                Dim write As New System.IO.BinaryWriter(fs)
                Dim b As ComboBox = PluginData.TabPages(num).Controls(PluginData.Controls.ControlNumber(i))
                Dim single1 As Int16 = Val(b.SelectedIndex)
                ' The last item in an Index16 box stands for "none" and is stored as -1. Every
                ' other item is stored as its position in the list.
                If single1 = b.Items.Count - 1 Then
                    single1 = -1
                End If
                write.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(i), IO.SeekOrigin.Begin)
                write.Write(single1)
                write.Close()
                fs.Close()
            End If
            If PluginData.Controls.Type(i) = "Int32" Then
                Dim single1 As Int32 = Val(PluginData.TabPages(num).controls(num2).text)
                Dim fs As New System.IO.FileStream(OpenFileDialog1.FileName, System.IO.FileMode.Open)
                Dim write As New System.IO.BinaryWriter(fs)
                write.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(i), IO.SeekOrigin.Begin)
                write.Write(single1)
                write.Close()
                fs.Close()
            End If
            If PluginData.Controls.Type(i) = "Float" Then
                Dim fs As New System.IO.FileStream(OpenFileDialog1.FileName, System.IO.FileMode.Open)
                Dim write As New System.IO.BinaryWriter(fs)
                write.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(i), IO.SeekOrigin.Begin)
                Dim single1 As Single = Val(PluginData.TabPages(num).controls(num2).text)
                write.Write(single1)
                write.Close()
                fs.Close()
            End If
            ' A script whose stored value names no item shows nothing selected, and is left as it is.
            If PluginData.Controls.Type(i) = "Script" AndAlso PluginData.TabPages(num).Controls(num2).SelectedIndex <> -1 Then
                Dim fs As New System.IO.FileStream(OpenFileDialog1.FileName, System.IO.FileMode.Open)
                Dim write As New System.IO.BinaryWriter(fs)
                write.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(i), IO.SeekOrigin.Begin)
                Dim d As ComboBox = PluginData.TabPages(num).Controls(num2)
                Dim newitemtext As String = PluginData.TabPages(num).Controls(num2).text
                ' The selected index is written as a 16-bit value, followed by a zero byte and
                ' then one byte holding the length of that item's name.
                Dim ass As Int16 = d.SelectedIndex
                write.Write(ass)
                Dim begin As Byte = 0
                Dim lenth As Byte = Val(VB.Len(item.itemname(ass)))
                write.Write(begin)
                write.Write(lenth)
                write.Close()
                fs.Close()
            End If

            If PluginData.Controls.Type(i) = "String" Then

                Dim fs As New System.IO.FileStream(OpenFileDialog1.FileName, System.IO.FileMode.Open)
                ' A StreamWriter built on a stream writes UTF-8 with no byte-order mark, so plain
                ' ASCII text takes one byte per character.
                Dim r As New System.IO.StreamWriter(fs)
                r.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(i), IO.SeekOrigin.Begin)

                Dim NEWITEMTEXT As String = PluginData.TabPages(num).Controls(num2).text
                r.Write(NEWITEMTEXT)
                r.Close()
                fs.Close()

                Dim Fs2 As New System.IO.FileStream(OpenFileDialog1.FileName, System.IO.FileMode.Open)
                Dim b As New System.IO.BinaryWriter(Fs2)
                ' The second pass zero-fills from the end of the text up to the field length in
                ' Extra1. If the text is as long as the field or longer, PadCount is zero or
                ' less and nothing is padded.
                b.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(i) + VB.Len(NEWITEMTEXT), IO.SeekOrigin.Begin)
                Dim Zero As Byte = 0
                Dim PadCount As Object = PluginData.Extra1(PluginData.Controls.ReflexiveControlLoc(i)) - VB.Len(NEWITEMTEXT)
                For ix As Object = 0 To PadCount - 1
                    b.Write(Zero)
                Next
                b.Close()
                Fs2.Close()

            End If
            ' Extra1 holds the flag's bit number counted from the field start. The byte index is
            ' bit / 8 and the position in that byte is the remainder. The byte is read, changed
            ' one hex digit at a time, and written back in the same place.
            If PluginData.Controls.Type(i) = "Flag" Then


                Dim fs As New System.IO.FileStream(OpenFileDialog1.FileName, System.IO.FileMode.Open)
                Dim write As New System.IO.BinaryWriter(fs)
                Dim b As CheckBox = PluginData.TabPages(num).Controls(num2)
                Dim ByteNumber As Object = PluginData.Extra1(PluginData.Controls.ReflexiveControlLoc(i))
                Dim ByteNumber2 As Object = Floor(ByteNumber / 8)
                Dim ByteNumber3 As Object = ByteNumber - (ByteNumber2 * 8)
                Dim NumberToEdit As Object = PluginData.Controls.ReflexiveOffset(i) + ByteNumber2
                Dim r As New System.IO.BinaryReader(fs)
                r.BaseStream.Seek(NumberToEdit, IO.SeekOrigin.Begin)
                ' Hex drops leading zeros, so a byte such as 5 is padded to "05". This keeps the
                ' high digit first and the low digit second.
                Dim ByteToEdit As Object = Hex(r.ReadByte)
                If Len(ByteToEdit) = 1 Then ByteToEdit = "0" + ByteToEdit
                Dim HexNumberToEdit As Object = 0
                ' Bits 0 to 3 live in the first (high) hex digit and bits 4 to 7 in the second.
                ' Bit 0 is therefore the most significant bit of the byte, provided HEX_2_BIN
                ' returns four binary digits with the most significant first.
                If ByteNumber3 < 4 Then
                    HexNumberToEdit = Mid(ByteToEdit, 1, 1)
                Else
                    HexNumberToEdit = Mid(ByteToEdit, 2, 1)
                End If
                Dim BinaryReplacement As Object = HEX_2_BIN(HexNumberToEdit)
                Dim NumberToReplaceWith As Object = 0
                If b.Checked = True Then
                    NumberToReplaceWith = 1
                Else
                    NumberToReplaceWith = 0
                End If
                Dim NewBinary As Object = 0
                If ByteNumber3 < 4 Then
                    ' Rebuilds the four-digit binary string with the flag's character replaced.
                    ' For example, with bit number 13 the byte is at offset +1 and the position is
                    ' 5. If the byte is 3A, the digit "A" gives "1010", position 5-4=1 is replaced
                    ' by 1, and the result is "1110" = E, so 3E is written.
                    NewBinary = Mid(BinaryReplacement, 1, ByteNumber3) & Trim(Str(NumberToReplaceWith)) & Mid(BinaryReplacement, ByteNumber3 + 2, 4 - (ByteNumber3 + 1))
                Else
                    NewBinary = Mid(BinaryReplacement, 1, ByteNumber3 - 4) & Trim(Str(NumberToReplaceWith)) & Mid(BinaryReplacement, (ByteNumber3 - 4) + 2, 4 - ((ByteNumber3 - 4) + 1))
                End If
                Dim NewHex As Object = BIN_2_HEX(NewBinary)
                Dim NewnewHex As Object
                If ByteNumber3 < 4 Then
                    NewnewHex = NewHex + Mid(ByteToEdit, 2, 1)
                Else
                    NewnewHex = Mid(ByteToEdit, 1, 1) + NewHex
                End If
                write.BaseStream.Seek(NumberToEdit, IO.SeekOrigin.Begin)
                write.Write(Convert.ToByte(NewnewHex, 16))
                write.Close()
                fs.Close()
            End If

            If PluginData.Controls.Type(i) = "Ident" Then
                Dim fs As New System.IO.FileStream(OpenFileDialog1.FileName, System.IO.FileMode.Open)
                Dim write As New System.IO.BinaryWriter(fs)
                ' An ident uses two boxes that sit next to each other: the tag type just before
                ' the control number and the tag name at it.
                Dim taq As ComboBox = PluginData.TabPages(num).Controls(PluginData.Controls.ControlNumber(i) - 1)
                Dim b As ComboBox = PluginData.TabPages(num).Controls(PluginData.Controls.ControlNumber(i))
                Dim single1 As Int32 = -1
                ' Stays -1 when "Nulled Out" or no name is chosen, or when no entry matches both
                ' type and name. When names repeat, the first match wins.
                If b.SelectedIndex <> -1 AndAlso b.Items(b.SelectedIndex) <> "Nulled Out" Then
                    For q As Object = 0 To map.MetaCount - 1
                        If my.TagType(q) = taq.Items(taq.SelectedIndex) And my.Name(q) = b.Items(b.SelectedIndex) Then
                            single1 = my.Ident(q)
                            Exit For
                        End If
                    Next q
                End If
                write.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(i), IO.SeekOrigin.Begin)
                write.Write(single1)
                write.Close()
                fs.Close()

            End If

            num2 = num2 + 1
            ' Once the last control of a tab has been handled, counting moves on to the first
            ' control of the next tab. The loop ends once every tab has been passed.
            If num2 = PluginData.Tabs.ControlCount(num) Then
                num = num + 1
                num2 = 0
            End If
            If num = Me.pluginpanel.TabPages.Count Then Exit For

        Next
    End Sub

    ''' <summary>
    ''' Does nothing until a tag is selected. If the plugin panel is showing, it is hidden.
    ''' Otherwise the other views are hidden and the plugin for the tag's type is loaded fresh.
    ''' </summary>
    Private Sub pluginbutton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pluginbutton.Click

        If map.SelectedTag = -1 Then Exit Sub
        If pluginpanel.Visible = True Then
            pluginbutton.BackColor = Color.White
            Me.pluginpanel.Visible = False
            Me.savepluginbutton.Visible = False

        Else
            Me.rawdata.BackColor = Color.White
            Me.pluginbutton.BackColor = Color.CornflowerBlue
            Me.tagtypes2.Visible = False
            Me.names.Visible = False
            Me.swap.Visible = False
            Me.modelPanel.Visible = False
            Me.pluginpanel.Visible = True
            Me.savepluginbutton.Visible = True
            ' A fresh array of 100001 empty entries, so every reflexive starts unset rather than
            ' at positions kept from a tag shown earlier.
            PluginData.Reflexives.ReflexPosition = New Object(100000) {}
            Dim Path As Object = Application.StartupPath & "\plugins\" & my.TagType(map.SelectedTag) & ".txt"
            PluginData.Drawn = False
            Plugin(Path)
        End If

    End Sub
    ''' <summary>
    ''' Runs when an ident's tag-type box changes and refills the name box that follows it on the
    ''' current tab with every tag name of that type.
    ''' </summary>
    Private Sub PluginIdentTagTypeChange(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim taq As ComboBox = sender
        Dim TagLoc As Object = pluginpanel.TabPages(pluginpanel.SelectedIndex).Controls.IndexOf(taq)
        Dim b As ComboBox = pluginpanel.TabPages(pluginpanel.SelectedIndex).Controls(TagLoc + 1)
        b.Items.Clear()
        For q As Object = 0 To map.MetaCount - 1
            If my.TagType(q) = taq.Items(taq.SelectedIndex) Then b.Items.Add(my.Name(q))
        Next q
        ' Turning Sorted on sorts the names already added. Turning it off again lets "Nulled Out"
        ' be appended as the last item instead of being sorted in. The save code writes -1 for
        ' that entry.
        b.Sorted = True
        b.Sorted = False
        b.Items.Add("Nulled Out")
        b.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Saves every tag's meta one by one while the form is disabled. Closing the progress box stops
    ''' the run at the next tag and enables the form again.
    ''' </summary>
    Private Sub ExtractMap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExtractMap.Click
        If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.Cancel Then Exit Sub
        Me.Enabled = False
        Dim tags As Object = map.MetaCount
        Dim pb As New ProgressBox
        pb.Show()
        For i As Object = 0 To tags - 1

            If pb.Visible = False Then
                Me.Enabled = True
                Exit Sub
            End If
            ' Scales the tag index to 0 to 100. For example, with 201 tags, index 100 gives 100 /
            ' 2 = 50.
            pb.ProgressBar1.Value = i / ((tags - 1) / 100)

            ' Lets the progress box repaint and process a close before the next tag is saved.
            Application.DoEvents()
            pb.Label1.Text = Trim(Str(pb.ProgressBar1.Value)) & "% Done"
            pb.Label2.Text = my.TagType(i) & " - " & my.Name(i)

            ' Cleared before each tag so that savemeta starts from an unscanned state. The last
            ' argument to savemeta follows the parseit checkbox.
            map.Scanned = False
            If parseit.CheckState = CheckState.Checked Then
                savemeta(i, False, False, True)
            Else
                savemeta(i, False, False, False)
            End If

        Next
        Me.Enabled = True
        MsgBox("Done")
        pb.Hide()
    End Sub


    Private Sub rawdata_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rawdata.Click
        If map.SelectedTag = -1 Then MsgBox("Select a meta first.") : Exit Sub
        ' Only tags of type "mode" do anything here. The click toggles the model panel, and
        ' opening it hides the plugin view and loads the model from the tag's offset and size.
        If my.TagType(map.SelectedTag) = "mode" Then
            If modelPanel.Visible = True Then
                Me.rawdata.BackColor = Color.White
                Me.modelPanel.Visible = False
            Else
                Me.pluginbutton.BackColor = Color.White
                Me.rawdata.BackColor = Color.CornflowerBlue
                Me.pluginpanel.Visible = False
                Me.savepluginbutton.Visible = False
                Me.modelPanel.Visible = True
                ModelData(my.Offset(map.SelectedTag), my.Size(map.SelectedTag))
            End If

            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Writes the LOD chosen in ListView3 as a Wavefront OBJ file: its section's positions,
    ''' texture coordinates and normals, and the triangles built from its strips.
    ''' </summary>
    Private Sub exportbutton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles exportbutton.Click
        If ListView3.SelectedIndices.Count = 0 Then Exit Sub
        If SaveFileDialog2.ShowDialog() = Windows.Forms.DialogResult.Cancel Then Exit Sub
        ' Maps the row chosen in ListView3 to its section number in the model data.
        Dim s As Integer = h2x.ModelData.ModelOrder(ListView3.SelectedIndices(0))
        ' Invariant culture keeps a dot as the decimal separator, whatever the system's regional
        ' settings are.
        Dim inv As IFormatProvider = Globalization.CultureInfo.InvariantCulture
        Dim sw As New IO.StreamWriter(SaveFileDialog2.FileName)
        Dim v, b, t
        ' Each vertex writes one line each for position, texture coordinate and normal. Index n
        ' therefore points at the same vertex in all three lists, which is why each face repeats
        ' one number as n/n/n.
        For v = 0 To h2x.ModelData.VerticeCount(s) - 1
            sw.WriteLine(String.Format(inv, "v {0} {1} {2}", h2x.ModelData.xyz.X(s)(v), h2x.ModelData.xyz.Y(s)(v), h2x.ModelData.xyz.Z(s)(v)))
            sw.WriteLine(String.Format(inv, "vt {0} {1}", h2x.ModelData.xyz.U(s)(v), h2x.ModelData.xyz.V(s)(v)))
            sw.WriteLine(String.Format(inv, "vn {0} {1} {2}", h2x.ModelData.xyz.nX(s)(v), h2x.ModelData.xyz.nY(s)(v), h2x.ModelData.xyz.nZ(s)(v)))
        Next
        ' OBJ counts vertices from 1.
        For b = 0 To h2x.ModelData.InfoBlockCount(s) - 1
            Dim tri() As Short = h2x.ModelData.FixedIndices(s)(b)
            ' Indices are taken three at a time as separate triangles. With 9 indices, t is 0, 3
            ' and 6, giving three faces. With 8 indices, only two faces are written and the last
            ' two indices are dropped.
            For t = 0 To UBound(tri) - 2 Step 3
                sw.WriteLine(String.Format("f {0}/{0}/{0} {1}/{1}/{1} {2}/{2}/{2}", tri(t) + 1, tri(t + 1) + 1, tri(t + 2) + 1))
            Next
        Next
        sw.Close()
        MsgBox("Done")
    End Sub

    Private Sub viewbutton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles viewbutton.Click
        ' Opens the separate model viewer.
        ModelViewer.Main()
    End Sub
End Class
