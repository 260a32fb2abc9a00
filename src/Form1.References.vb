Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.Direct3DX
Imports System.ComponentModel
Imports zH2Sig.Form1

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Friend WithEvents dependency As System.Windows.Forms.Button
    Friend WithEvents loneid As System.Windows.Forms.Button
    Friend WithEvents tagtypes2 As System.Windows.Forms.ComboBox
    Friend WithEvents names As System.Windows.Forms.ComboBox
    Friend WithEvents reflex As System.Windows.Forms.Button
    Friend WithEvents it As System.Windows.Forms.Button
    Friend WithEvents swap As System.Windows.Forms.Button

#End Region

    Private Sub dependency_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dependency.Click
        Dim x, xx, y, getit

        ' While the plugin panel is shown, these toggles do nothing.
        If pluginpanel.Visible = True Then Exit Sub

        ' A second click turns the dependency view off and redraws without filling the picker or
        ' scanning.
        If prog.ShowDepend = True Then
            prog.ShowDepend = False
            dependency.BackColor = Color.White
            ShowIt(True)
            Exit Sub
        End If

        ' Dependency, lone ID, reflexive and item views are exclusive, so turning one on clears
        ' the others and their button colours.
        prog.ShowDepend = True : dependency.BackColor = Color.CornflowerBlue
        prog.ShowLoneID = False : loneid.BackColor = Color.White
        prog.ShowReflexive = False : reflex.BackColor = Color.White
        it.BackColor = Color.White : tagtypes2.Visible = True : names.Visible = True : swap.Visible = True
        ' This stretches the picker to the form's right edge with a 10 pixel margin. For example,
        ' a form 900 wide gives 900 - 542 - 10 = 348.
        names.Sorted = False : prog.ShowItems = False : names.Left = 542 : names.Width = Me.Width - names.Location.X - 10

        'The ComboBox Names is used to show the tag name of an ID the user clicks next to in the Tree
        'However, the combobox is also used here to hold all tag names of a specific type selected in
        'the tagtypes2 combobox.
        names.Items.Clear()
        If tagtypes2.SelectedIndex <> -1 Then 'if nothing is selected in the dropdown box, it crashes.

            names.Sorted = False

            For y = 0 To map.MetaCount - 1
                If my.TagType(y) = tagtypes2.Items(tagtypes2.SelectedIndex) Then names.Items.Add(my.Name(y))
            Next

            ' Setting Sorted to True sorts the items already in the list once. Turning it back off
            ' keeps that order, so items added later stay where they are put.
            names.Sorted = True
            names.Sorted = False

            ' This goes in after the sort so that "Nulled Out" is always the last choice. Only the
            ' dependency view offers it.
            names.Items.Add("Nulled Out")
        End If

        If TreeView1.SelectedNode Is Nothing Then Exit Sub

        For x = 0 To map.MetaCount - 1
            If Trim(my.Name(x)) = Trim(TreeView1.SelectedNode.Text) Then
                ' A name alone can repeat across tag types. The first four characters of the
                ' parent node's text must also match the tag type.
                If my.TagType(x) = Mid(TreeView1.SelectedNode.Parent.Text, 1, 4) Then

                    ' The selected tag's data is scanned at most once until something resets
                    ' map.Scanned.
                    If map.Scanned = False Then

                        If my.TagType(map.SelectedTag) <> "sbsp" Then
                            ScanMeta(my.Offset(x), my.Size(x), True, False, OpenFileDialog1.FileName)
                            map.Scanned = True
                        Else
                            ' If no bsp entry belongs to the selected tag, index 0 is used.
                            getit = 0
                            For xx = 0 To bsp.Magic.Length - 1
                                If bsp.Tag(xx) = map.SelectedTag Then getit = xx : Exit For
                            Next

                            ScanBSP( _
                                my.Offset(x), _
                                my.Size(x), _
                                getit, _
                                True, _
                                False)

                            map.Scanned = True
                        End If

                    End If

                    ' Only the first tag matching both name and type is handled.
                    Exit For
                End If
            End If
        Next

        ' The view is redrawn even when no matching tag was found.
        ShowIt(True)
    End Sub

    Private Sub reflexives_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub loneid_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles loneid.Click
        Dim x, xx, y, getit

        If pluginpanel.Visible = True Then Exit Sub

        ' A second click turns the lone ID view off and redraws, leaving the other views
        ' untouched.
        If prog.ShowLoneID = True Then prog.ShowLoneID = False : loneid.BackColor = Color.White : ShowIt(True) : Exit Sub
        prog.ShowLoneID = True : loneid.BackColor = Color.CornflowerBlue
        prog.ShowDepend = False : dependency.BackColor = Color.White
        prog.ShowReflexive = False : prog.ShowItems = False
        reflex.BackColor = Color.White : it.BackColor = Color.White
        tagtypes2.Visible = True : names.Visible = True : swap.Visible = True : names.Left = 542 : names.Width = Me.Width - names.Location.X - 10

        'The ComboBox Names is used to show the tag name of an ID the user clicks next to in the Tree
        'However, the combobox is also used here to hold all tag names of a specific type selected in
        'the tagtypes2 combobox.
        names.Items.Clear()
        If tagtypes2.SelectedIndex <> -1 Then 'if nothing is selected in the dropdown box, it crashes.

            names.Sorted = False

            For y = 0 To map.MetaCount - 1
                If my.TagType(y) = tagtypes2.Items(tagtypes2.SelectedIndex) Then names.Items.Add(my.Name(y))
            Next

            ' Sorted is set and then cleared, as in the dependency toggle. Lone ID mode adds no
            ' "Nulled Out" entry.
            names.Sorted = True
            names.Sorted = False
        End If


        If TreeView1.SelectedNode Is Nothing Then Exit Sub

        For x = 0 To map.MetaCount - 1
            If Trim(my.Name(x)) = Trim(TreeView1.SelectedNode.Text) Then
                If my.TagType(x) = Mid(TreeView1.SelectedNode.Parent.Text, 1, 4) Then

                    If map.Scanned = False Then

                        If my.TagType(map.SelectedTag) <> "sbsp" Then
                            ScanMeta(my.Offset(x), my.Size(x), True, False, OpenFileDialog1.FileName)
                            map.Scanned = True
                        Else
                            getit = 0
                            For xx = 0 To bsp.Magic.Length - 1
                                If bsp.Tag(xx) = map.SelectedTag Then getit = xx : Exit For
                            Next

                            ScanBSP( _
                                my.Offset(x), _
                                my.Size(x), _
                                getit, _
                                True, _
                                False)

                            map.Scanned = True
                        End If

                    End If

                    Exit For
                End If
            End If
        Next

        ShowIt(True)
    End Sub

    Private Sub reflex_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles reflex.Click
        If pluginpanel.Visible = True Then Exit Sub

        ' A second click turns the reflexive view off and redraws.
        If prog.ShowReflexive = True Then prog.ShowReflexive = False : reflex.BackColor = Color.White : ShowIt(True) : Exit Sub
        prog.ShowReflexive = True : reflex.BackColor = Color.CornflowerBlue
        prog.ShowDepend = False : dependency.BackColor = Color.White
        prog.ShowLoneID = False : prog.ShowItems = False
        loneid.BackColor = Color.White : it.BackColor = Color.White
        ' A reflexive row has nothing to swap.
        tagtypes2.Visible = False : names.Visible = False : swap.Visible = False

        If TreeView1.SelectedNode Is Nothing Then Exit Sub
        ScanSelected()
        ShowIt(True)
    End Sub

    Private Sub it_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles it.Click
        If pluginpanel.Visible = True Then Exit Sub

        If prog.ShowItems = True Then prog.ShowItems = False : it.BackColor = Color.White : ShowIt(True) : Exit Sub
        prog.ShowItems = True : it.BackColor = Color.CornflowerBlue
        prog.ShowDepend = False : dependency.BackColor = Color.White
        prog.ShowLoneID = False : prog.ShowReflexive = False
        loneid.BackColor = Color.White : reflex.BackColor = Color.White
        ' The string-id picker takes the class picker's place.
        tagtypes2.Visible = False : names.Visible = True : swap.Visible = True : names.Left = tagtypes2.Left : names.Width = Me.Width - names.Location.X - 10

        If TreeView1.SelectedNode Is Nothing Then Exit Sub

        ' Every string-id name in item order, so that a name's position is its item index.
        names.Sorted = False
        names.Items.Clear()
        names.Items.AddRange(item.itemname)
        items(map.SelectedTag, True)
    End Sub

    ''' <summary>
    ''' Writes the pick over the reference in the row selected in ListView1: a tag's class and
    ''' ident in the dependency view ("Nulled Out" is ident -1), its ident in the lone ID view, a
    ''' string id's index, zero byte and length in the items view. Then rescans and redraws.
    ''' </summary>
    Private Sub swap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles swap.Click
        If map.SelectedTag = -1 Or ListView1.SelectedIndices.Count = 0 Or names.SelectedIndex = -1 Then Exit Sub
        Dim row As Integer = ListView1.SelectedIndices(0)
        Dim x, picked
        picked = -1
        For x = 0 To map.MetaCount - 1
            If my.TagType(x) = tagtypes2.Text And my.Name(x) = names.Text Then picked = x : Exit For
        Next

        Dim fs As New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
        Dim bw As New IO.BinaryWriter(fs)
        If prog.ShowItems Then
            bw.Seek(my.Offset(map.SelectedTag) + my.CurrentItemsOff(row), IO.SeekOrigin.Begin)
            bw.Write(CShort(names.SelectedIndex))
            bw.Write(CByte(0))
            bw.Write(CByte(Len(names.Text)))
        ElseIf prog.ShowDepend Then
            bw.Seek(my.Offset(map.SelectedTag) + dep.Location(row) - 4, IO.SeekOrigin.Begin)
            bw.Write(StrReverse(tagtypes2.Text).ToCharArray())
            If picked = -1 Then bw.Write(-1) Else bw.Write(my.Ident(picked))
        ElseIf prog.ShowLoneID And picked <> -1 Then
            bw.Seek(my.Offset(map.SelectedTag) + lone.Location(row), IO.SeekOrigin.Begin)
            bw.Write(my.Ident(picked))
        End If
        bw.Close()
        fs.Close()

        map.Scanned = False
        If prog.ShowItems Then
            items(map.SelectedTag, True)
        Else
            ScanSelected()
            ShowIt(True)
        End If
    End Sub

    ''' <summary>
    ''' Scans the selected tag, as the toggles above do, unless it has been scanned since
    ''' map.Scanned was last reset.
    ''' </summary>
    Private Sub ScanSelected()
        Dim xx, getit
        If map.Scanned = True Then Exit Sub
        If my.TagType(map.SelectedTag) <> "sbsp" Then
            ScanMeta(my.Offset(map.SelectedTag), my.Size(map.SelectedTag), True, False, OpenFileDialog1.FileName)
        Else
            getit = 0
            For xx = 0 To bsp.Magic.Length - 1
                If bsp.Tag(xx) = map.SelectedTag Then getit = xx : Exit For
            Next
            ScanBSP(my.Offset(map.SelectedTag), my.Size(map.SelectedTag), getit, True, False)
        End If
        map.Scanned = True
    End Sub

    Private Sub tagtypes2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tagtypes2.SelectedIndexChanged
        'This is called when the user chooses a different tag type from the ComboBox dropdown list.
        Dim x

        names.Items.Clear()

        For x = 0 To map.MetaCount - 1
            If my.TagType(x) = tagtypes2.Items(tagtypes2.SelectedIndex) Then
                names.Items.Add(my.Name(x))
            End If
        Next

        names.Sorted = True
        names.Sorted = False

        ' "Nulled Out" is added only in dependency mode, after sorting, so it stays last.
        If prog.ShowDepend = True Then
            names.Items.Add("Nulled Out")
        End If
    End Sub


End Class
