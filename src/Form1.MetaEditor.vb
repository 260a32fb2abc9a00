Option Explicit On
Imports System.IO
Imports DX = Microsoft.DirectX
Imports D3D = Microsoft.DirectX.Direct3D


Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Builds or refreshes the plugin editor tabs for the selected tag. The plugin text file at
    ''' path is parsed first into the parallel PluginData arrays, one slot per line. Those entries
    ''' are then walked from index 0. Each field is read from the map file at an offset relative to
    ''' the tag or to the reflexive chunk that holds it. One WinForms control is created per visible
    ''' field. When PluginData.Drawn is already True, no new controls are built: the existing
    ''' controls on each tab are found by position and only their values are updated.
    ''' </summary>
    Private Sub Plugin(ByVal path)
        Dim i, dl1, j, tv, a, b, temp, roffset As Object
        Dim injaj, injaj2 As String
        ' OpenOrCreate means a missing plugin file is created with zero length, so it falls into
        ' the empty-file exit below rather than throwing.
        Dim filetocheckcolor As System.IO.FileStream = New System.IO.FileStream(path, IO.FileMode.OpenOrCreate)
        Dim que As System.IO.BinaryReader
        ' The map file is whichever file OpenFileDialog1 last selected. FileStream(path, mode)
        ' opens it for read and write access.
        Dim infile As System.IO.FileStream = New System.IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
        Dim objReader As StreamReader
        'if the file's empty, there's no need to set it up
        If filetocheckcolor.Length < 1 Then
            filetocheckcolor.Close()
            infile.Close()
            Exit Sub
        End If
        Try
            'if we have already drawn into these tabs, clear them out and start anew
            If PluginData.Drawn = False Then pluginpanel.Controls.Clear()
            'disable the treeview during loading plugin data
            TreeView1.Enabled = False
            ' Both controls stay disabled while Application.DoEvents runs during the load.
            ' Disabled controls take no input, so no clicks reach them until the load ends or the
            ' Catch re-enables them.
            pluginpanel.Enabled = False
            'loop through each control in the current strucutre and make space for each.
            i = 0
            ' Controls.Type is reallocated with 100001 slots on every call, and Count restarts at
            ' 0. Controls.* entries therefore always describe only the current pass.
            PluginData.Controls.Count = 0
            PluginData.Controls.Type = New Object(100000) {}
            'setup first tabpage
            If PluginData.Drawn = False Then
                'this is the first pluginpanel tab
                'dim the array that will store the pluginpanel tabs
                PluginData.TabPages = New TabPage(100000) {}
                'set up the tabpage
                PluginData.TabPages(i) = New TabPage
                ' Tab index 0 collects every entry that comes before the first "Tab" entry in the
                ' plugin.
                PluginData.TabPages(i).Text = "Main"
                PluginData.TabPages(i).BackColor = Color.White
                PluginData.TabPages(i).AutoScroll = True
                PluginData.TabPages(i).BorderStyle = BorderStyle.FixedSingle
                'add the tabpage to the pluginpanel
                pluginpanel.TabPages.Add(PluginData.TabPages(i))
            End If
            'this adds another tab to the tabcontrol array for the next tab, now on the next loop
            i = i + 1
            ' Lets the new tab paint before the longer parse and read work starts.
            Application.DoEvents()

            objReader = New StreamReader(filetocheckcolor)
            que = New BinaryReader(infile)
            ' ControlCount(t) counts the controls added to TabPages(t) so far. On a redraw, that
            ' same number is the index of the matching existing control in TabPages(t).Controls.
            ' The rule only holds if every branch below adds a control and bumps this count in the
            ' same order on every pass.
            PluginData.Tabs.ControlCount = New Integer(100000) {}
            'The old system of calculating how many chuncks to skip was taken out.
            'Basically it would take the File pointer of the parent, add the offset stored at the location
            'but that failed when you have multiple refexives in one structure
            Dim L1, L0, asdf, count, count2, asdf2, asdf3 As Object
            ' L1 ends as the number of parsed plugin lines. L0 is the current row on the active
            ' tab; each row is 22 pixels tall.
            L1 = 0
            L0 = 0
            ' Each line has the form
            ' Layer.Type-Location-ChunkSize[-Extra1[-Extra2[-Extra3[-Extra4[-Extra5]]]]]. The line
            ' is split left to right at the first '.' and then at each '-'.
            Do
                ' At end of file ReadLine returns Nothing and Trim turns it into "". The loop
                ' therefore stops at end of file or at the first blank line, whichever comes
                ' first.
                injaj = Trim(objReader.ReadLine)
                If injaj = "" Then Exit Do
                'loads the type of the control
                asdf3 = injaj.IndexOf(".") + 1
                ' asdf3 is the 1-based position of the '.', so the text before it is the layer.
                ' Val returns 0 for text that does not start with a number.
                PluginData.Layer(L1) = Val(Mid(injaj, 1, asdf3 - 1))
                injaj2 = Mid(injaj, asdf3 + 1, Len(injaj) - asdf3)
                'parse out the offset of .plugin file and store all seperate in the plugin data arrays
                asdf3 = injaj2.IndexOf("-") + 1
                PluginData.Type(L1) = Mid(injaj2, 1, asdf3 - 1)
                PluginData.Location(L1) = Mid(injaj2, asdf3 + 1, Len(injaj2) - asdf3)
                asdf3 = PluginData.Location(L1).IndexOf("-") + 1
                ' Example: "1.Float-12-40" gives Layer 1, Type "Float", Location "12" and
                ' ChunkSize "40". With no further '-', the Extra fields are left untouched for
                ' this index.
                PluginData.ChunkSize(L1) = Mid(PluginData.Location(L1), asdf3 + 1, Len(PluginData.Location(L1)) - asdf3)
                PluginData.Location(L1) = Mid(PluginData.Location(L1), 1, asdf3 - 1)
                asdf3 = PluginData.ChunkSize(L1).IndexOf("-") + 1
                If asdf3 > 0 Then
                    'loads the additional information like the text range, the name of the tab, or the stringID control specifics
                    PluginData.Extra1(L1) = Mid(PluginData.ChunkSize(L1), asdf3 + 1, Len(PluginData.ChunkSize(L1)) - asdf3)
                    PluginData.ChunkSize(L1) = Mid(PluginData.ChunkSize(L1), 1, asdf3 - 1)
                    asdf3 = PluginData.Extra1(L1).IndexOf("-") + 1
                    If asdf3 > 0 Then
                        PluginData.Extra2(L1) = Mid(PluginData.Extra1(L1), asdf3 + 1, Len(PluginData.Extra1(L1)) - asdf3)
                        PluginData.Extra1(L1) = Mid(PluginData.Extra1(L1), 1, asdf3 - 1)
                        asdf3 = PluginData.Extra2(L1).IndexOf("-") + 1
                        If asdf3 > 0 Then
                            'loads extra information facing the names of the tabs
                            PluginData.Extra3(L1) = Mid(PluginData.Extra2(L1), asdf3 + 1, Len(PluginData.Extra2(L1)) - asdf3)
                            PluginData.Extra2(L1) = Mid(PluginData.Extra2(L1), 1, asdf3 - 1)
                            asdf3 = PluginData.Extra3(L1).IndexOf("-") + 1
                            If asdf3 > 0 Then
                                PluginData.Extra4(L1) = Mid(PluginData.Extra3(L1), asdf3 + 1, Len(PluginData.Extra3(L1)) - asdf3)
                                PluginData.Extra3(L1) = Mid(PluginData.Extra3(L1), 1, asdf3 - 1)
                                asdf3 = PluginData.Extra4(L1).IndexOf("-") + 1
                                If asdf3 > 0 Then
                                    ' Extra5 takes everything after the fifth '-' following the
                                    ' type, including any further dashes.
                                    PluginData.Extra5(L1) = Mid(PluginData.Extra4(L1), asdf3 + 1, Len(PluginData.Extra4(L1)) - asdf3)
                                    PluginData.Extra4(L1) = Mid(PluginData.Extra4(L1), 1, asdf3 - 1)
                                End If
                            End If
                        End If
                    End If
                End If
                L1 = L1 + 1
            Loop
            ' count is the index of the reflexive entry whose resolved offset the following fields
            ' read from. Slot 0 of ReflexiveOffset is seeded with the tag's own offset, so fields
            ' that come before any reflexive are read relative to the tag start. b is the x
            ' position of the next control, and 10 is the left margin.
            count = 0
            tv = 1
            asdf = 0
            j = 0
            PluginData.Controls.Count = 0
            PluginData.Controls.ReflexCount = 0
            PluginData.Reflexives.ReflexiveOffset(0) = my.Offset(map.SelectedTag)
            b = 10
' Control jumps back to this label whenever the walk below meets a Reflexive entry, and also after
' skipping a reflexive whose count is zero.
DoWork:
            'if the control struct we're loading is the reflexive type, do the reflexive looping/positioning here
            'prepare the reflexive specifics
            If PluginData.Type(asdf) = "Reflexive" Then
                ' Resolution starts from the tag offset and descends one layer at a time. roffset
                ' becomes each parent reflexive's resolved chunk offset in turn.
                roffset = my.Offset(map.SelectedTag)
                ' asdf3 is the layer being resolved, starting at 1. asdf2 is how far back from
                ' asdf the scan currently looks.
                asdf3 = 1
                asdf2 = 0
                ' Scans backward from the current entry for the nearest Reflexive at layer asdf3.
                ' When it is found, the chunk offset at that layer is resolved, asdf3 goes up by
                ' one, and the scan restarts from asdf. This repeats until the current reflexive's
                ' own layer is reached. A reflexive at layer 3 is therefore positioned through its
                ' nearest preceding layer-1 and layer-2 reflexives.
                Do While asdf >= 0 And asdf2 <= asdf
                    If PluginData.Layer(asdf - asdf2) = asdf3 And PluginData.Type(asdf - asdf2) = "Reflexive" Then
                        tv = PluginData.Layer(asdf - asdf2)
                        PluginData.Reflexives.RefLoc(tv) = asdf - asdf2
                        ' An unset position is treated as chunk 0.
                        If PluginData.Reflexives.ReflexPosition(asdf - asdf2) = Nothing Then PluginData.Reflexives.ReflexPosition(asdf - asdf2) = 0
                        count = asdf - asdf2
                        ' A ChunkSize of 1 is a marker. The reflexive is taken to have exactly one
                        ' chunk, and the Int32 at its location is read as the chunk size instead
                        ' of a count.
                        If PluginData.ChunkSize(asdf - asdf2) = 1 Then
                            PluginData.Reflexives.ReflexiveCount(asdf - asdf2) = 1
                            que.BaseStream.Seek(roffset + PluginData.Location(asdf - asdf2), SeekOrigin.Begin)
                            PluginData.ChunkSize(asdf - asdf2) = que.ReadInt32
                        Else
                            ' The reflexive field holds an Int32 count, and the next ReadInt32
                            ' below reads the pointer stored right after it.
                            que.BaseStream.Seek(roffset + PluginData.Location(asdf - asdf2), SeekOrigin.Begin)
                            PluginData.Reflexives.ReflexiveCount(asdf - asdf2) = que.ReadInt32
                        End If
                        'count the number of controls that are spacers, labels, and tabs
                        If PluginData.Reflexives.ReflexiveCount(asdf - asdf2) = 0 Then
                            'loop until the next reflexive or all the of the rest of the structs
                            a = 1
                            ' Looks forward from the empty reflexive for the next Reflexive at the
                            ' same or a shallower layer. Deeper reflexives are skipped, since they
                            ' sit inside the empty one.
                            Do
                                If PluginData.Type(asdf - asdf2 + a) = "Reflexive" And PluginData.Layer(asdf - asdf2 + a) <= PluginData.Layer(asdf - asdf2) Then
                                    'the reflexive is nulled out
                                    Dim nulllabel As New System.Windows.Forms.Label
                                    nulllabel.Text = "Nulled Out Reflexive"
                                    nulllabel.BorderStyle = BorderStyle.FixedSingle
                                    nulllabel.BackColor = Color.Salmon
                                    nulllabel.TextAlign = ContentAlignment.MiddleCenter
                                    nulllabel.Size = New Size(120, 20)
                                    ' The placeholder label takes the combo box's usual place in
                                    ' the current row.
                                    nulllabel.Location = New System.Drawing.Point(b, 10 + (L0 * 22))
                                    If PluginData.Drawn = False Then PluginData.TabPages(i - 1).Controls.Add(nulllabel)
                                    b = b + 122
                                    PluginData.Controls.Type(PluginData.Controls.Count) = "Label"
                                    PluginData.Controls.Count = PluginData.Controls.Count + 1
                                    PluginData.Tabs.ControlCount(i - 1) += 1
                                    ' Moves the cursor to the next reflexive found by the forward
                                    ' scan.
                                    asdf = asdf - asdf2 + a
                                    count2 = 1
                                    'go back while a spacer, a tab or a control of the same layer is found
                                    Do While Not PluginData.Type(asdf - count2) = "Reflexive" And (PluginData.Layer(asdf - count2) = PluginData.Layer(asdf) Or PluginData.Type(asdf - count2) = "Spacer" Or PluginData.Type(asdf - count2) = "Tab" Or PluginData.Type(asdf - count2) = "*")
                                        count2 += 1
                                        If asdf - count2 < 0 Then Exit Do
                                    Loop
                                    ' Example: index 9 is the next reflexive at layer 1, index 8
                                    ' is an Int32 at layer 1, index 7 is "*" and index 6 is an
                                    ' Int32 at layer 2. The loop stops at index 6 with count2 = 3,
                                    ' so asdf = 9 - 3 + 1 = 7. The row break and the Int32 are
                                    ' then drawn before the reflexive at index 9 is reached again.
                                    asdf = asdf - count2 + 1
                                    GoTo DoWork
                                End If
                                'check if this is the end of the structures
                                If asdf - asdf2 + a = L1 Then
                                    Dim nulllabel2 As New System.Windows.Forms.Label
                                    'the reflexive is nulled out
                                    nulllabel2.Text = "Nulled Out Reflexive"
                                    nulllabel2.BorderStyle = BorderStyle.FixedSingle
                                    nulllabel2.BackColor = Color.Salmon
                                    nulllabel2.TextAlign = ContentAlignment.MiddleCenter
                                    nulllabel2.Size = New Size(120, 20)
                                    nulllabel2.Location = New System.Drawing.Point(b, 10 + (L0 * 22))
                                    If PluginData.Drawn = False Then PluginData.TabPages(i - 1).Controls.Add(nulllabel2)
                                    b = b + 122
                                    PluginData.Controls.Type(PluginData.Controls.Count) = "Label"
                                    PluginData.Controls.Count = PluginData.Controls.Count + 1
                                    PluginData.Tabs.ControlCount(i - 1) += 1
                                    GoTo ENDDESTROY
                                End If
                                a = a + 1
                            Loop
                        End If
                        'store the offset of the current and all other reflexives
                        PluginData.Reflexives.ReflexiveOffset(asdf - asdf2) = que.ReadInt32 - map.SecondaryMagic
                        PluginData.Reflexives.ReflexiveOffset(asdf - asdf2) += PluginData.ChunkSize(asdf - asdf2) * PluginData.Reflexives.ReflexPosition(asdf - asdf2)
                        ' MainReflexiveOffset is written only while the selected position is 0. It
                        ' keeps the chunk-0 start that the name lookup below indexes from.
                        If PluginData.Reflexives.ReflexPosition(asdf - asdf2) = 0 Then PluginData.Reflexives.MainReflexiveOffset(asdf - asdf2) = PluginData.Reflexives.ReflexiveOffset(asdf - asdf2)
                        ' The target layer has been reached. The cursor steps past the reflexive
                        ' entry to its first following entry, and the scan ends.
                        If asdf3 = PluginData.Layer(asdf) Then
                            asdf = asdf + 1
                            Exit Do
                        End If
                        ' Not yet at the target layer. The next deeper reflexive is searched
                        ' relative to this chunk, and setting asdf2 to -1 makes the scan restart
                        ' at distance 0 after the increment below.
                        roffset = PluginData.Reflexives.ReflexiveOffset(asdf - asdf2)
                        asdf2 = -1
                        asdf3 = asdf3 + 1
                    End If
                    asdf2 = asdf2 + 1
                Loop
                'after finding the reflexive, start loading the items in it:

                Dim box As New System.Windows.Forms.ComboBox
                ' Extra1 on a Reflexive entry sets the width of its chunk selector combo box. The
                ' default width is 60.
                Dim boxlen As Object = 60
                If PluginData.Extra1(count) <> Nothing Then
                    boxlen = PluginData.Extra1(count)
                Else
                    boxlen = 60
                End If
                'size the combo box that contains the names and amont of reflexives
                box.Size = New Size(boxlen, 20)
                box.Location = New System.Drawing.Point(b, 10 + (L0 * 22))
                ' Each control advances b by its width plus a 2-pixel gap.
                b = b + (boxlen + 2)

                Dim tempasdf, tempasdf2, ab As Object
                'look for the control on the structure and give it a name if the control is a script or a string
                tempasdf = asdf
                ab = 0
                ' One slot per chunk. Each slot holds a " - name" suffix, or "" when no name is
                ' found.
                Dim temparray(PluginData.Reflexives.ReflexiveCount(count) - 1) As Object
                Do
                    ' Labels and row breaks carry no data, so the search moves on to the first
                    ' data entry after the reflexive.
                    If PluginData.Type(tempasdf) = "*" Or PluginData.Type(tempasdf) = "Label" Then
                        'This finds the next item that can have a name
                        tempasdf = tempasdf + 1
                    Else
                        'if the next control after the reflexive is a script or a string, do the looping from the box.items.add
                        temparray(ab) = ""
                        ' Chunk names only come from a Script or String field that is the first
                        ' data entry. Any other type leaves every name empty.
                        If PluginData.Type(tempasdf) = "Script" Or PluginData.Type(tempasdf) = "String" Then
                            'if the control is scripty, get it from the name
                            If PluginData.Type(tempasdf) = "Script" Then
                                ' Each chunk's field lies ChunkSize bytes after the previous one.
                                ' Example: MainReflexiveOffset 4000, Location 8 and ChunkSize 24
                                ' make chunk 2's index come from 4000 + 8 + 48 = 4056.
                                tempasdf2 = PluginData.Reflexives.MainReflexiveOffset(count) + PluginData.Location(tempasdf) + (PluginData.ChunkSize(count) * (ab))
                                que.BaseStream.Seek(tempasdf2, SeekOrigin.Begin)
                                tempasdf2 = que.ReadInt16
                                ' Negative Int16 values are made positive before the lookup. The
                                ' result is used as an index only when it is below
                                ' item.itemname.Length.
                                If tempasdf2 < 0 Then tempasdf2 = tempasdf2 * -1
                                If tempasdf2 < item.itemname.Length Then
                                    temparray(ab) = " - " + item.itemname(tempasdf2)
                                End If
                                tempasdf = asdf
                                ab = ab + 1
                                ' tempasdf is reset to the first entry so the same field is read
                                ' for the next chunk. The loop ends once every chunk has a name.
                                If ab <> PluginData.Reflexives.ReflexiveCount(count) Then Continue Do
                            Else
                                'else if the control is a string, get the text from the string
                                que.BaseStream.Seek(PluginData.Reflexives.MainReflexiveOffset(count) + PluginData.Location(tempasdf) + (PluginData.ChunkSize(count) * (ab)), SeekOrigin.Begin)
                                ' Extra1 on a String entry is the number of characters to read.
                                tempasdf2 = que.ReadChars(PluginData.Extra1(tempasdf))
                                temparray(ab) = " - " + tempasdf2
                                tempasdf = asdf
                                ab = ab + 1
                                If ab <> PluginData.Reflexives.ReflexiveCount(count) Then Continue Do
                            End If
                        End If
                        'if the next control is not a script or a string, ignore it
                        Exit Do
                    End If
                Loop
                For dl1 = 0 To PluginData.Reflexives.ReflexiveCount(count) - 1
                    ' Item text is the chunk number followed by the name, for example "0 - Sword".
                    box.Items.Add(Trim(Str(dl1)) + temparray(dl1))
                Next
                ' A position saved from an earlier chunk list that is now out of range falls back
                ' to chunk 0.
                If PluginData.Reflexives.ReflexPosition(count) > PluginData.Reflexives.ReflexiveCount(count) - 1 Then PluginData.Reflexives.ReflexPosition(count) = 0
                ' The handler is attached only after the first selection, so creating the box does
                ' not raise PluginReflexiveChunkChange.
                box.SelectedIndex = 0
                box.BackColor = Color.Cornsilk
                AddHandler box.SelectedIndexChanged, AddressOf PluginReflexiveChunkChange
                If PluginData.Drawn = False Then
                    PluginData.TabPages(i - 1).Controls.Add(box)
                Else
                    Dim CBX As ComboBox
                    ' The existing selector sits at the same index this pass would have added it.
                    ' ControlCount(i - 1) gives that index.
                    CBX = PluginData.TabPages(i - 1).Controls.Item(PluginData.Tabs.ControlCount(i - 1))
                    CBX.Items.Clear()
                    For dl1 = 0 To PluginData.Reflexives.ReflexiveCount(count) - 1
                        CBX.Items.Add(Trim(Str(dl1)) + temparray(dl1))
                    Next
                    ' Detaching the handler around the assignment keeps the restored selection
                    ' from raising PluginReflexiveChunkChange while the tab is still being filled.
                    RemoveHandler CBX.SelectedIndexChanged, AddressOf PluginReflexiveChunkChange
                    CBX.SelectedIndex = PluginData.Reflexives.ReflexPosition(count)
                    AddHandler CBX.SelectedIndexChanged, AddressOf PluginReflexiveChunkChange
                End If
                ' Records, per reflexive, the control's index within its tab, the plugin entry
                ' index and the tab index. These entries are indexed by ReflexCount.
                PluginData.Controls.ReflexiveControlNumber(PluginData.Controls.ReflexCount) = PluginData.Tabs.ControlCount(i - 1)
                PluginData.Controls.ReflexiveControlLoc(PluginData.Controls.ReflexCount) = count
                PluginData.Controls.ReflexiveTab(PluginData.Controls.ReflexCount) = i - 1
                PluginData.Controls.ReflexCount = PluginData.Controls.ReflexCount + 1
                PluginData.Controls.Count = PluginData.Controls.Count + 1
                PluginData.Tabs.ControlCount(i - 1) += 1
                Application.DoEvents()
            End If
            ' The main walk over entries. It stops at an empty Type or after index L1 - 1, and it
            ' jumps to DoWork at each Reflexive.
            Do
                If PluginData.Type(asdf) = "" Then Exit Do
                If PluginData.Type(asdf) = "Reflexive" Then GoTo DoWork
                ' A Tab entry starts a new page with its name taken from ChunkSize, and resets the
                ' row and x position. Later controls go to TabPages(i - 1).
                If PluginData.Type(asdf) = "Tab" Then
                    If PluginData.Drawn = False Then
                        L0 = 0
                        b = 10
                        PluginData.TabPages(i) = New TabPage
                        PluginData.TabPages(i).Text = PluginData.ChunkSize(asdf)
                        PluginData.TabPages(i).BackColor = Color.White
                        PluginData.TabPages(i).AutoScroll = True
                        PluginData.TabPages(i).BorderStyle = BorderStyle.FixedSingle
                        pluginpanel.TabPages.Add(PluginData.TabPages(i))
                    End If
                    ' i advances on a redraw as well, so tab indexes stay aligned with the pages
                    ' built on the first pass.
                    i = i + 1
                End If
                ' "*" is a row break. ChunkSize is the number of rows to move down, so a value of
                ' 2 leaves one empty row.
                If PluginData.Type(asdf) = "*" Then
                    L0 = L0 + PluginData.ChunkSize(asdf)
                    b = 10
                    j = 0
                End If
                ' A spacer only moves the x position by ChunkSize pixels and adds no control, so
                ' ControlCount is not bumped.
                If PluginData.Type(asdf) = "Spacer" Then
                    b = b + PluginData.ChunkSize(asdf)
                End If
                If PluginData.Type(asdf) = "Label" Then
                    Dim lbl As New System.Windows.Forms.Label
                    lbl.Text = PluginData.Location(asdf)
                    lbl.BorderStyle = BorderStyle.FixedSingle
                    lbl.BackColor = Color.CornflowerBlue
                    ' Extra1 picks Left, Center or Right alignment. A missing or unknown value
                    ' centres the text.
                    If PluginData.Extra1(asdf) = Nothing Or PluginData.Extra1(asdf) = "" Then
                        lbl.TextAlign = ContentAlignment.MiddleCenter
                    Else
                        If PluginData.Extra1(asdf) = "Left" Then
                            lbl.TextAlign = ContentAlignment.MiddleLeft
                        ElseIf PluginData.Extra1(asdf) = "Center" Then
                            lbl.TextAlign = ContentAlignment.MiddleCenter
                        ElseIf PluginData.Extra1(asdf) = "Right" Then
                            lbl.TextAlign = ContentAlignment.MiddleRight
                        Else
                            lbl.TextAlign = ContentAlignment.MiddleCenter
                        End If
                    End If
                    ' Example: a 60-wide label at b = 10 covers x 10 to 70, and the next control
                    ' starts at 72.
                    lbl.Size = New Size(PluginData.ChunkSize(asdf), 20)
                    lbl.Location = New System.Drawing.Point(b, 10 + (L0 * 22))
                    If PluginData.Drawn = False Then PluginData.TabPages(i - 1).Controls.Add(lbl)
                    b = b + (PluginData.ChunkSize(asdf) + 2)
                    PluginData.Controls.Type(PluginData.Controls.Count) = "Label"
                    PluginData.Controls.Count = PluginData.Controls.Count + 1
                    PluginData.Tabs.ControlCount(i - 1) += 1
                End If
                If PluginData.Type(asdf) = "Float" Then
                    Dim asdf4 As Object
                    ' Numeric fields are read relative to the chunk offset of the reflexive in
                    ' count, or relative to the tag start while count is 0.
                    que.BaseStream.Seek(PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Location(asdf), SeekOrigin.Begin)
                    asdf4 = que.ReadSingle
                    Dim txt As New System.Windows.Forms.TextBox
                    txt.Text = asdf4
                    txt.BorderStyle = BorderStyle.FixedSingle
                    txt.Size = New Size(PluginData.ChunkSize(asdf), 20)
                    txt.Location = New System.Drawing.Point(b, 10 + (L0 * 22))
                    ' On a redraw, only the text of the existing box at this index is replaced.
                    If PluginData.Drawn = False Then PluginData.TabPages(i - 1).Controls.Add(txt) Else PluginData.TabPages(i - 1).Controls.Item(PluginData.Tabs.ControlCount(i - 1)).Text = asdf4
                    If j < PluginData.Reflexives.ReflexiveCount(count) Then j = PluginData.Reflexives.ReflexiveCount(count) - 1
                    b = b + (PluginData.ChunkSize(asdf) + 2)

                    'set up the control struct to read the reflexive
                    PluginData.Controls.Type(PluginData.Controls.Count) = "Float"
                    ' Controls.ReflexiveOffset keeps the absolute file offset each value was read
                    ' from, in the same slot as its Controls.Type entry.
                    PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Location(asdf)

                    PluginData.Controls.Count = PluginData.Controls.Count + 1
                    PluginData.Tabs.ControlCount(i - 1) += 1
                End If
                If PluginData.Type(asdf) = "Int16" Then
                    Dim asdf4 As Object
                    que.BaseStream.Seek(PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Location(asdf), SeekOrigin.Begin)
                    ' Same layout as Float, but reads a 16-bit signed integer.
                    asdf4 = que.ReadInt16
                    Dim txt As New System.Windows.Forms.TextBox
                    txt.Text = asdf4
                    txt.BorderStyle = BorderStyle.FixedSingle
                    txt.Size = New Size(PluginData.ChunkSize(asdf), 20)
                    txt.Location = New System.Drawing.Point(b, 10 + (L0 * 22))
                    If PluginData.Drawn = False Then PluginData.TabPages(i - 1).Controls.Add(txt) Else PluginData.TabPages(i - 1).Controls.Item(PluginData.Tabs.ControlCount(i - 1)).Text = asdf4
                    If j < PluginData.Reflexives.ReflexiveCount(count) Then j = PluginData.Reflexives.ReflexiveCount(count) - 1
                    b = b + (PluginData.ChunkSize(asdf) + 2)

                    'set up the control struct to read the reflexive
                    PluginData.Controls.Type(PluginData.Controls.Count) = "Int16"
                    PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Location(asdf)

                    PluginData.Controls.Count = PluginData.Controls.Count + 1
                    PluginData.Tabs.ControlCount(i - 1) += 1
                End If
                If PluginData.Type(asdf) = "Int32" Then
                    que.BaseStream.Seek(PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Location(asdf), SeekOrigin.Begin)
                    Dim asdf4 As Object
                    ' Same layout as Float, but reads a 32-bit signed integer.
                    asdf4 = que.ReadInt32
                    Dim txt As New System.Windows.Forms.TextBox
                    txt.Text = asdf4
                    txt.BorderStyle = BorderStyle.FixedSingle
                    txt.Size = New Size(PluginData.ChunkSize(asdf), 20)
                    txt.Location = New System.Drawing.Point(b, 10 + (L0 * 22))
                    If PluginData.Drawn = False Then
                        PluginData.TabPages(i - 1).Controls.Add(txt)
                    Else
                        PluginData.TabPages(i - 1).Controls.Item(PluginData.Tabs.ControlCount(i - 1)).Text = asdf4
                    End If
                    b = b + (PluginData.ChunkSize(asdf) + 2)

                    'set up the control struct to read the reflexive
                    PluginData.Controls.Type(PluginData.Controls.Count) = "Int32"
                    PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Location(asdf)

                    PluginData.Controls.Count = PluginData.Controls.Count + 1
                    PluginData.Tabs.ControlCount(i - 1) += 1
                End If
                If PluginData.Type(asdf) = "Script" Then
                    Dim j2, asdf4 As Object
                    ' j2 is the absolute offset of the Int16 item index. It is stored for the
                    ' control as well.
                    j2 = PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Location(asdf)
                    que.BaseStream.Seek(j2, SeekOrigin.Begin)
                    asdf4 = que.ReadInt16
                    ' As in the chunk names, a negative index is made positive before it is
                    ' matched against item.itemname.
                    If asdf4 < 0 Then asdf4 = asdf4 * -1
                    ' An "Invisible" script adds no control and no Controls entry, so it does not
                    ' take a slot in the tab's control indexes.
                    If PluginData.Extra1(asdf) <> "Invisible" Then
                        'if the script is not invisible, make a box with the items.
                        Dim box As New System.Windows.Forms.ComboBox
                        box.Size = New Size(PluginData.ChunkSize(asdf), 20)
                        box.Location = New System.Drawing.Point(b, 10 + (L0 * 22))

                        Dim l0xxx As Object
                        For l0xxx = 0 To item.itemname.Length - 1
                            box.Items.Add(item.itemname(l0xxx))
                        Next
                        ' An out-of-range index leaves a new box with no selection. A reused box
                        ' is set to -1.
                        If asdf4 <> -1 And asdf4 < item.itemname.Length Then box.SelectedIndex = asdf4
                        If PluginData.Drawn = False Then
                            PluginData.TabPages(i - 1).Controls.Add(box)
                        Else
                            Dim CBX As ComboBox
                            CBX = PluginData.TabPages(i - 1).Controls.Item(PluginData.Tabs.ControlCount(i - 1))
                            If asdf4 <> -1 And asdf4 < item.itemname.Length Then CBX.SelectedIndex = asdf4 Else CBX.SelectedIndex = -1
                        End If

                        b = b + (PluginData.ChunkSize(asdf) + 2)

                        'set up the control struct to read the reflexive
                        PluginData.Controls.Type(PluginData.Controls.Count) = "Script"
                        PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = j2

                        PluginData.Controls.Count = PluginData.Controls.Count + 1
                        PluginData.Tabs.ControlCount(i - 1) += 1
                    End If
                End If
                If PluginData.Type(asdf) = "String" Then
                    Dim asdf4 As Object
                    que.BaseStream.Seek(PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Location(asdf), SeekOrigin.Begin)
                    ' Extra1 gives the number of characters. The same value caps the box's
                    ' MaxLength, so edits cannot grow past the stored length.
                    asdf4 = que.ReadChars(PluginData.Extra1(asdf))
                    ' For String entries the Invisible flag sits in Extra2, because Extra1 holds
                    ' the length.
                    If PluginData.Extra2(asdf) <> "Invisible" Then
                        Dim box As New System.Windows.Forms.TextBox
                        box.MaxLength = PluginData.Extra1(asdf)
                        box.Text = asdf4
                        box.BorderStyle = BorderStyle.FixedSingle
                        box.Size = New Size(PluginData.ChunkSize(asdf), 20)
                        box.Location = New System.Drawing.Point(b, 10 + (L0 * 22))
                        If PluginData.Drawn = False Then PluginData.TabPages(i - 1).Controls.Add(box) Else PluginData.TabPages(i - 1).Controls.Item(PluginData.Tabs.ControlCount(i - 1)).Text = asdf4
                        b = b + (PluginData.ChunkSize(asdf) + 2)

                        'set up the control struct to read the reflexive
                        PluginData.Controls.Type(PluginData.Controls.Count) = "String"
                        PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Location(asdf)
                        PluginData.Controls.ReflexiveControlLoc(PluginData.Controls.Count) = asdf

                        PluginData.Controls.Count = PluginData.Controls.Count + 1
                        PluginData.Tabs.ControlCount(i - 1) += 1
                    End If
                End If
                If PluginData.Type(asdf) = "Flag" Then
                    Dim [typeof], redir, tempbit, flagcount, temp1, flagbt As Object

                    'This routine will skip through all searching controls until the correct spot to take from is found
                    'Then take how many bits the flag is defined with
                    'shave off the bits that follow, which don't need to be checked (as the whole bytes were taken off the front of the offset)
                    [typeof] = PluginData.Extra1(asdf)
                    ' Extra1 is the bit number. Example: bit 13 gives flagcount 1 (the byte after
                    ' Location) and redir 5 (the bit within that byte).
                    flagcount = Math.Floor([typeof] / 8)
                    redir = [typeof] - (flagcount * 8)
                    temp1 = PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Location(asdf) + flagcount
                    que.BaseStream.Seek(temp1, SeekOrigin.Begin)
                    ' Hex can return a single digit, so it is padded to two. The first digit then
                    ' always stands for the high nibble.
                    tempbit = Hex(que.ReadByte())
                    If Len(tempbit) = 1 Then tempbit = "0" + tempbit
                    temp1 = 0
                    ' Bits 0 to 3 are read from the first hex digit and bits 4 to 7 from the
                    ' second.
                    If redir < 4 Then temp1 = Mid(tempbit, 1, 1) Else temp1 = Mid(tempbit, 2, 1)
                    flagbt = HEX_2_BIN(temp1)
                    temp1 = 0
                    ' In the bit 13 example, redir 5 selects character 5 - 3 = 2 of the second
                    ' digit's HEX_2_BIN string.
                    If redir < 4 Then temp1 = Mid(flagbt, redir + 1, 1) Else temp1 = Mid(flagbt, redir - 3, 1)

                    Dim box As New System.Windows.Forms.CheckBox
                    ' The single character taken from the binary string is converted to Boolean by
                    ' the VB assignment.
                    box.Checked = temp1
                    box.Size = New Size(PluginData.ChunkSize(asdf), 20)
                    box.Location = New System.Drawing.Point(b, 10 + (L0 * 22))
                    If PluginData.Drawn = False Then
                        PluginData.TabPages(i - 1).Controls.Add(box)
                    Else
                        Dim CBX As CheckBox
                        CBX = PluginData.TabPages(i - 1).Controls.Item(PluginData.Tabs.ControlCount(i - 1))
                        CBX.Checked = temp1
                    End If
                    b = b + (PluginData.ChunkSize(asdf) + 2)

                    'set up the control struct to read the reflexive
                    PluginData.Controls.Type(PluginData.Controls.Count) = "Flag"
                    PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Location(asdf)
                    PluginData.Controls.ReflexiveControlLoc(PluginData.Controls.Count) = asdf

                    PluginData.Controls.Count = PluginData.Controls.Count + 1
                    PluginData.Tabs.ControlCount(i - 1) += 1
                End If
                If PluginData.Type(asdf) = "Ident" Then
                    Dim j2, asdf4 As Object
                    j2 = PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Location(asdf)
                    que.BaseStream.Seek(j2, SeekOrigin.Begin)
                    asdf4 = que.ReadInt32
                    Dim refcount, describe, box2 As Object
                    ' FindByID gives the tag index for the stored ID, or -1 when no tag matches.
                    ' With -1, the boxes fall back to the first tag type and "Nulled Out".
                    refcount = FindByID(asdf4)

                    'set up the drop down menu for the primary tag
                    Dim box As New System.Windows.Forms.ComboBox
                    For describe = 0 To tagtypes.Items.Count - 1
                        'add every identity to the combo box
                        box.Items.Add(tagtypes.Items(describe))
                    Next
                    If refcount <> -1 Then
                        box.SelectedIndex = box.FindString(my.TagType(refcount), 0)
                    Else
                        box.SelectedIndex = 0
                    End If
                    ' The handler is attached after the initial selection, so building the box
                    ' does not raise PluginIdentTagTypeChange.
                    AddHandler box.SelectedIndexChanged, AddressOf PluginIdentTagTypeChange
                    box.Size = New Size(60, 20)
                    box.Location = New System.Drawing.Point(b, 10 + (L0 * 22))
                    If PluginData.Drawn = False Then
                        PluginData.TabPages(i - 1).Controls.Add(box)
                    Else
                        Dim CBX As ComboBox
                        CBX = PluginData.TabPages(i - 1).Controls.Item(PluginData.Tabs.ControlCount(i - 1))
                        If refcount <> -1 Then
                            CBX.SelectedIndex = CBX.FindString(my.TagType(refcount), 0)
                        Else
                            CBX.SelectedIndex = 0
                        End If
                    End If
                    b = b + 62

                    'set up the control struct to read the reflexive
                    PluginData.Controls.Type(PluginData.Controls.Count) = "TagType"
                    PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Location(asdf)
                    PluginData.Controls.ReflexiveControlLoc(PluginData.Controls.Count) = asdf
                    PluginData.Controls.ControlNumber(PluginData.Controls.Count) = PluginData.Tabs.ControlCount(i - 1)

                    PluginData.Controls.Count = PluginData.Controls.Count + 1
                    PluginData.Tabs.ControlCount(i - 1) += 1

                    'Start looking for ident typed
                    Dim box3 As ComboBox
                    box3 = New System.Windows.Forms.ComboBox
                    box3.Items.Clear()
                    If refcount <> -1 Then
                        'make sure that the selected index wasn't nulled out, if it wasn't then begin
                        'loop through all the tags in the cache and adds them em the correct meta type
                        For box2 = 0 To map.MetaCount - 1
                            If my.TagType(refcount) = my.TagType(box2) Then box3.Items.Add(my.Name(box2))
                        Next
                    Else
                        For box2 = 0 To map.MetaCount - 1
                            If box.Items(0) = my.TagType(box2) Then box3.Items.Add(my.Name(box2))
                        Next
                    End If
                    ' Turning Sorted on sorts the names once, and turning it off again lets
                    ' "Nulled Out" be appended last instead of being sorted in.
                    box3.Sorted = True
                    box3.Sorted = False
                    box3.Items.Add("Nulled Out")
                    If refcount <> -1 Then
                        ' FindString returns the first item that begins with the given text,
                        ' searching from the start of the list.
                        box3.SelectedIndex = box3.FindString(my.Name(refcount), -1)
                    Else
                        box3.SelectedIndex = box3.FindString("Nulled Out", -1)
                    End If
                    box3.Size = New Size(PluginData.ChunkSize(asdf), 20)
                    box3.Location = New System.Drawing.Point(b, 10 + (L0 * 22))

                    If PluginData.Drawn = False Then
                        PluginData.TabPages(i - 1).Controls.Add(box3)
                    Else
                        Dim CBX As ComboBox
                        CBX = PluginData.TabPages(i - 1).Controls.Item(PluginData.Tabs.ControlCount(i - 1))
                        If refcount <> -1 Then
                            CBX.SelectedIndex = CBX.FindString(my.Name(refcount), -1)
                        Else
                            CBX.SelectedIndex = CBX.FindString("Nulled Out", -1)
                        End If
                    End If
                    b = b + (PluginData.ChunkSize(asdf) + 2)

                    'set up the control struct to read the reflexive
                    PluginData.Controls.Type(PluginData.Controls.Count) = "Ident"
                    ' Controls.Ident keeps the tag index found for the ID, or -1.
                    PluginData.Controls.Ident(PluginData.Controls.Count) = refcount
                    PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Location(asdf)
                    PluginData.Controls.ReflexiveControlLoc(PluginData.Controls.Count) = asdf
                    PluginData.Controls.ControlNumber(PluginData.Controls.Count) = PluginData.Tabs.ControlCount(i - 1)

                    PluginData.Controls.Count = PluginData.Controls.Count + 1
                    PluginData.Tabs.ControlCount(i - 1) += 1
                End If
                ' Extra2 is the offset of the Int16 index inside the current chunk. Location
                ' points to a count and pointer pair in the tag's top-level data. ChunkSize is the
                ' size of each target entry, Extra1 is the offset of the name field in an entry,
                ' Extra3 is the box width, Extra4 is the name kind and Extra5 is the string
                ' length.
                If PluginData.Type(asdf) = "Index16" Then
                    Dim searchthru, tempjunk, g, cbx2 As Object
                    Dim box As System.Windows.Forms.ComboBox

                    searchthru = PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Extra2(asdf)
                    que.BaseStream.Seek(searchthru, SeekOrigin.Begin)
                    tempjunk = que.ReadInt16

                    ' The list being indexed is always located from the tag start, not from the
                    ' current reflexive chunk.
                    searchthru = my.Offset(map.SelectedTag) + PluginData.Location(asdf)
                    que.BaseStream.Seek(searchthru, SeekOrigin.Begin)
                    g = que.ReadInt32

                    temp = que.ReadInt32 - map.SecondaryMagic
                    ' A count that would run past the end of the map file is treated as an empty
                    ' list.
                    If Not EntriesFitInStream(que.BaseStream, temp, g, PluginData.ChunkSize(asdf)) Then g = 0

                    'read the number of indexes to fill the tab
                    Dim ra(g - 1) As Object
                    box = New System.Windows.Forms.ComboBox
                    For dl1 = 0 To g - 1
                        If PluginData.Extra4(asdf) = "Ident" Then
                            que.BaseStream.Seek(temp + (dl1 * PluginData.ChunkSize(asdf)) + PluginData.Extra1(asdf), SeekOrigin.Begin)
                            cbx2 = que.ReadInt32
                            If cbx2 = -1 Or FindByID(cbx2) = -1 Then
                                ra(dl1) = "Nulled Out"
                            Else
                                ra(dl1) = my.Name(FindByID(cbx2))
                            End If
                            box.Items.Add(Trim(Str(dl1)) + " - " + ra(dl1))
                        ElseIf PluginData.Extra4(asdf) = "String" Then
                            que.BaseStream.Seek(temp + (dl1 * PluginData.ChunkSize(asdf)) + PluginData.Extra1(asdf), SeekOrigin.Begin)
                            Dim tempstring As String
                            tempstring = que.ReadChars(PluginData.Extra5(asdf))
                            ra(dl1) = tempstring
                            box.Items.Add(Trim(Str(dl1)) + " - " + ra(dl1))
                        End If
                    Next
                    ' "None" is appended after the g entries, so its index is g.
                    box.Items.Add("None")
                    ' Example: with g = 3, a stored index of -1 or 5 selects item 3, "None", and a
                    ' stored index of 1 selects "1 - ...".
                    If tempjunk < 0 Or tempjunk >= g Then
                        box.SelectedIndex = g
                    Else
                        box.SelectedIndex = tempjunk

                    End If
                    box.Size = New Size(PluginData.Extra3(asdf), 20)
                    box.Location = New System.Drawing.Point(b, 10 + (L0 * 22))
                    If PluginData.Drawn = False Then
                        PluginData.TabPages(i - 1).Controls.Add(box)
                    Else
                        Dim CBX As ComboBox
                        CBX = PluginData.TabPages(i - 1).Controls.Item(PluginData.Tabs.ControlCount(i - 1))
                        If tempjunk < 0 Or tempjunk >= g Then
                            CBX.SelectedIndex = g
                        Else
                            CBX.SelectedIndex = tempjunk
                        End If

                    End If
                    b = b + (PluginData.Extra3(asdf) + 2)

                    'set up the control struct to read the reflexive
                    PluginData.Controls.Type(PluginData.Controls.Count) = "Index16"
                    ' The offset saved for this control is the Int16 index field, not the list it
                    ' points into.
                    PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = PluginData.Reflexives.ReflexiveOffset(count) + PluginData.Extra2(asdf)
                    PluginData.Controls.ReflexiveControlLoc(PluginData.Controls.Count) = asdf
                    PluginData.Controls.ControlNumber(PluginData.Controls.Count) = PluginData.Tabs.ControlCount(i - 1)

                    PluginData.Controls.Count = PluginData.Controls.Count + 1
                    PluginData.Tabs.ControlCount(i - 1) += 1
                End If
                asdf = asdf + 1
                ' When the next entry is a reflexive at a different layer from the current one,
                ' control goes straight back to DoWork.
                If PluginData.Layer(asdf) <> tv And PluginData.Type(asdf) = "Reflexive" Then
                    GoTo DoWork
                End If
                Application.DoEvents()
            Loop While asdf <= L1 - 1
' Both the normal end of the walk and a nulled reflexive at the end of the entries arrive here.
ENDDESTROY:

            objReader.Close()
            filetocheckcolor.Close()
            que.Close()
            infile.Close()

            'enaable the treeview
            pluginpanel.Enabled = True
            TreeView1.Enabled = True
            ' While Drawn stays True, later calls take the reuse branches and update the existing
            ' controls rather than clearing and rebuilding the tabs.
            PluginData.Drawn = True
        Catch
            'a plugin or map that can't be read still releases both files and the treeview
            filetocheckcolor.Close()
            infile.Close()
            pluginpanel.Enabled = True
            TreeView1.Enabled = True
            ' Rethrows to the caller after the cleanup. Drawn is left unchanged.
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' Checks that entries records of entrySize bytes starting at start fit inside the stream. It
    ''' returns False for a negative count or a start outside the stream.
    ''' </summary>
    Private Function EntriesFitInStream(ByVal stream As Stream, ByVal start As Long, ByVal entries As Long, ByVal entrySize As Long) As Boolean
        If entries < 0 Then Return False
        ' An empty list needs no bytes, so start is not checked.
        If entries = 0 Then Return True
        If start < 0 OrElse start >= stream.Length Then Return False
        ' Integer division of the remaining bytes by the entry size gives how many whole entries
        ' fit. Example: length 1000, start 900 and entrySize 16 allow 100 \ 16 = 6 entries, so 6
        ' passes and 7 fails. A size of 0 or less counts as 1.
        Return entries <= (stream.Length - start) \ Math.Max(entrySize, 1L)
    End Function
End Class
