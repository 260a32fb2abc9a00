' Saves a starting tag and every tag reachable from it into a folder the user picks. The reachable
' tags are found by two walks that each use an explicit stack. The first walk takes children from
' the list ScanMeta leaves in dep, and the second from the one it leaves in lone. Both append
' unseen tags to one shared scan list. Per-depth arrays hold each frame's child cursor, its child
' list and whether it has been scanned and harvested. The collected tags are saved only after both
' walks finish, and the form stays disabled throughout.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub savemetabutton_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub saverecursive(ByVal starttag)
        ' Cancelling the folder picker returns before anything is saved or the form is disabled.
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.Cancel Then Exit Sub
        Enabled = False
        ' The starting tag is saved here; only the tags it reaches go through the scan list.
        If parseit.CheckState = CheckState.Checked = True Then savemeta(starttag, False, False, True) Else savemeta(starttag, False, False, False)
        ' scan holds each discovered tag once, in discovery order, and b is both its count and its
        ' next free slot, shared by both walks.
        Dim scan(10000)
        Dim b As Object = 0
        Dim kka As Object = 0, nka As Object = starttag
        Dim stk(10000), lock(10000), index(10000)
        Dim kid(10000)(), tag(10000)
        Dim pngwii(10000)
        Dim sptr As Object = 0
        Do
            ' A frame scans its tag only once; pngwii keeps that frame's child count and kid its
            ' child array, both read from dep.
            If tag(sptr) = 0 Then ScanMeta(my.Offset(nka), my.Size(nka), False, True, OpenFileDialog1.FileName) : pngwii(sptr) = dep.Count : kid(sptr) = dep.InTag : tag(sptr) = 1
            If lock(sptr) = 0 Or lock(sptr) = Nothing Then
                ' The frame's children are copied into scan once per frame, guarded by lock, even
                ' though the frame is revisited after each child returns.
                For s As Object = 0 To pngwii(sptr) - 1
                    Dim hj = kid(sptr)(s)
                    If hj <> -1 And hj <> Nothing Then
                        If Array.IndexOf(scan, hj) = -1 Then
                            scan(b) = hj
                            b += 1
                        End If
                    End If
                Next
                lock(sptr) = 1
            End If
Done:

            ' When a frame's cursor reaches its child count, control pops to the parent, advances
            ' the parent's cursor and restores the parent's tag into nka; popping at depth 0 ends
            ' the walk.
            If stk(sptr) = pngwii(sptr) Then
                If sptr = 0 Then GoTo over
                sptr -= 1
                stk(sptr) += 1
                nka = index(sptr)
            Else
                kka = nka
                Do
                    nka = kid(sptr)(stk(sptr))
                    If stk(sptr) = pngwii(sptr) Then GoTo Done
                    ' Skips -1, empty entries and the frame's own tag, so a self reference isn't
                    ' pushed.
                    ' A tag already on the walk's path is not pushed again, so a reference cycle ends.
                    If nka <> -1 And nka <> Nothing And nka <> kka And Array.IndexOf(index, nka, 0, sptr) = -1 Then
                        ' index records each frame's tag, so later pushes can check the current
                        ' path and pops can restore it.
                        index(sptr) = kka
                        sptr += 1
                        ' The new frame scans its own tag, not the list a sibling left at this depth.
                        stk(sptr) = 0 : lock(sptr) = 0 : tag(sptr) = 0
                        Exit Do
                    End If
                    stk(sptr) += 1
                Loop
            End If
        Loop
over:
        kka = 0
        nka = starttag
        ' The second walk restarts from starttag with fresh frame state but keeps scan and b, so
        ' tags the first walk found are not added again.
        stk = New Object(10000) {}
        lock = New Object(10000) {}
        index = New Object(10000) {}
        tag = New Object(10000) {}
        pngwii = New Object(10000) {}
        sptr = 0
        Do
            ' Same walk as above, except the children come from lone instead of dep.
            If tag(sptr) = 0 Then ScanMeta(my.Offset(nka), my.Size(nka), False, True, OpenFileDialog1.FileName) : pngwii(sptr) = lone.Count : kid(sptr) = lone.InTag : tag(sptr) = 1
            If lock(sptr) = 0 Or lock(sptr) = Nothing Then
                For s As Object = 0 To pngwii(sptr) - 1
                    Dim hj = kid(sptr)(s)
                    If hj <> -1 And hj <> Nothing Then
                        If Array.IndexOf(scan, hj) = -1 Then
                            scan(b) = hj
                            b += 1
                        End If
                    End If
                Next
                lock(sptr) = 1
            End If
Done1:

            If stk(sptr) = pngwii(sptr) Then
                If sptr = 0 Then GoTo over1
                sptr -= 1
                stk(sptr) += 1
                nka = index(sptr)
            Else
                kka = nka
                Do
                    nka = kid(sptr)(stk(sptr))
                    If (stk(sptr) = pngwii(sptr)) Then GoTo Done1
                    If nka <> -1 And nka <> Nothing And nka <> kka And Array.IndexOf(index, nka, 0, sptr) = -1 Then
                        index(sptr) = kka
                        sptr += 1
                        stk(sptr) = 0 : lock(sptr) = 0 : tag(sptr) = 0
                        Exit Do
                    End If
                    stk(sptr) += 1
                Loop
            End If
        Loop
over1:
        For C As Object = 0 To b - 1
            ' Percent done: for b = 5 and C = 2, the value is 2 / (4 / 100) = 50; the b > 1 check
            ' avoids dividing by zero when only one tag was found.
            If b > 1 Then ProgressBar1.Value = C / ((b - 1) / 100)

            ' DoEvents lets the progress bar repaint while this loop holds the UI thread.
            Application.DoEvents()

            map.Scanned = 0
            If parseit.CheckState = CheckState.Checked = True Then savemeta(scan(C), False, False, True) Else savemeta(scan(C), False, False, False)
        Next
        ' The form is re-enabled only after every collected tag has been saved.
        Enabled = True
    End Sub
End Class
