' Loads the raw data blocks that an opened map file's tag metadata points to, for animations,
' bitmaps, particle models and decorators, and shows the local raw size and an external flag in
' two labels. Each reader seeks into the file named by OpenFileDialog1.FileName and subtracts
' map.SecondaryMagic from stored pointers to get file positions. The top two bits of each raw
' offset pick the file that holds the bytes: the opened map, or a map beside it. ReadRaw serves
' bitmaps and SingleRaw, while AnimationData does its own reads. Every read opens and closes its
' own stream, so the dialog must already name a readable map.
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.Win32
Imports System.IO
Imports System.Math
Imports h2x.zH2Sig
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Filled by AnimationData with the nine reflexive headers and, for each raw block, its offset,
    ''' size, source map and bytes.
    ''' </summary>
    Dim anim As AnimData

    Friend WithEvents modelrawsize As System.Windows.Forms.Label
    Friend WithEvents modelexternal As System.Windows.Forms.Label

#Region "Animation Info"
    ''' <summary>
    ''' Reads nine count/pointer pairs at fixed offsets into the tag meta, then treats reflexive 7
    ''' as the list of raw blocks, each a 20-byte entry with the size at +4 and the flagged offset
    ''' at +8.
    ''' </summary>
    Public Function AnimationData(ByVal offset, ByVal xsize)
        Dim tempoffset, nulltemp
        Dim temp As Long
        Dim i
        Dim tempexternal
        Dim realsize
        Dim nullcount, nulloffset
        Dim gfile As New FileStream(OpenFileDialog1.FileName, FileMode.Open)
        Dim g As New BinaryReader(gfile)
        Dim completeexternal As Boolean = True

        ReDim anim.ReflexCount(8)
        ReDim anim.ReflexOffset(8)
        ReDim anim.ReflexTranslation(8)

        anim.ReflexOffset(0) = 12
        anim.ReflexOffset(1) = 20
        anim.ReflexOffset(3) = 36
        anim.ReflexOffset(4) = 44
        anim.ReflexOffset(5) = 52
        anim.ReflexOffset(6) = 84
        anim.ReflexOffset(7) = 172
        anim.ReflexOffset(8) = 180

        For i = 0 To 8
            g.BaseStream.Seek(offset + anim.ReflexOffset(i), SeekOrigin.Begin)
            anim.ReflexCount(i) = g.ReadInt32
            ' The stored pointer minus the secondary magic is the file position of the reflexive's
            ' first entry.
            anim.ReflexTranslation(i) = g.ReadInt32 - map.SecondaryMagic
        Next

        ' A count of 0 gives empty arrays, so both block loops below do nothing.
        ReDim anim.RawOffset(anim.ReflexCount(7) - 1)
        ReDim anim.RawSize(anim.ReflexCount(7) - 1)
        ReDim anim.External(anim.ReflexCount(7) - 1)
        ReDim anim.ExternalMap(anim.ReflexCount(7) - 1)

        nulloffset = 0
        nulltemp = 0
        realsize = 0
        nullcount = 0

        For i = 0 To anim.ReflexCount(7) - 1
            g.BaseStream.Seek(anim.ReflexTranslation(7) + (20 * i) + 4, SeekOrigin.Begin)
            anim.RawSize(i) = g.ReadInt32
            temp = g.ReadInt32
            ' The top hex digit of the offset word holds the map flags. A negative Int32 widens to
            ' a negative Long, whose Hex$ has 16 digits, so its 9th digit is the top digit of the
            ' low 32 bits. For example, &H80001000 gives "FFFFFFFF80001000" and the 9th digit is
            ' "8".
            tempoffset = Hex$(temp)
            If Len(tempoffset) <> 8 Then
                tempoffset = Mid$(tempoffset, 9, 1)
            Else
                tempoffset = Mid$(tempoffset, 1, 1)
            End If
            ' The first two binary digits of that hex digit are the flag bits, and the strings
            ' "01", "10" and "11" map to external files 1 to 3.
            tempexternal = Mid$(HEX_2_BIN(tempoffset), 1, 2)
            If Val(tempexternal) <> 0 Then
                anim.External(i) = True
                If tempexternal = "01" Then anim.ExternalMap(i) = 1
                If tempexternal = "10" Then anim.ExternalMap(i) = 2
                If tempexternal = "11" Then anim.ExternalMap(i) = 3
            Else
                completeexternal = False
                anim.ExternalMap(i) = 0
            End If
            ' Masking with &H3FFFFFFF drops the two flag bits and leaves the byte offset.
            temp = temp And 1073741823
            anim.RawOffset(i) = temp

            ' For local blocks, nulltemp adds the distance from the previous local block's start,
            ' and realsize adds the sizes. For example, local blocks at 1000 (size 200) and 1500
            ' (size 300) give nulltemp 500 and realsize 500.
            If Val(tempexternal) = 0 Then
                If nullcount > 0 Then
                    nulltemp += (anim.RawOffset(i) - anim.RawOffset(nulloffset))
                End If
                nullcount += 1
                realsize += anim.RawSize(i)
                nulloffset = i
            End If
            ' The size of the final entry, local or not, is added to close the span. In the
            ' example above this makes TotalSize 800.
            If i = anim.ReflexCount(7) - 1 Then
                nulltemp += anim.RawSize(i)
            End If
        Next

        g.Close()
        gfile.Close()

        ReDim anim.RawData(anim.ReflexCount(7) - 1)
        For i = 0 To anim.ReflexCount(7) - 1
            If anim.ExternalMap(i) = 0 Then
                ' This buffer only matters until ReadBytes replaces it. ReadBytes returns fewer
                ' bytes if the block runs past the end of the file.
                Dim nullfiller(anim.RawSize(i)) As Byte
                anim.RawData(i) = nullfiller
                gfile = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
                g = New BinaryReader(gfile)
                g.BaseStream.Seek(anim.RawOffset(i), SeekOrigin.Begin)
                anim.RawData(i) = g.ReadBytes(anim.RawSize(i))
                g.Close()
                gfile.Close()
            Else
                Dim nullfiller(anim.RawSize(i)) As Byte
                anim.RawData(i) = nullfiller
                Dim externalmapfile
                externalmapfile = ""
                If anim.ExternalMap(i) = 1 Then
                    externalmapfile = Mid$(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) & "mainmenu.map"
                End If
                If anim.ExternalMap(i) = 2 Then
                    externalmapfile = Mid$(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) & "shared.map"
                End If
                If anim.ExternalMap(i) = 3 Then
                    externalmapfile = Mid$(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1) & "single_player_shared.map"
                End If
                ' FileMode.Open throws if the sibling map is not in the opened map's folder.
                Dim gfile1 As New FileStream(externalmapfile, FileMode.Open)
                Dim g1 As New BinaryReader(gfile1)
                ' An empty external map ends the function here, leaving RealSize, TotalSize and
                ' both labels unchanged.
                If gfile1.Length < 1 Then
                    g1.Close()
                    gfile1.Close()
                    Exit Function
                End If
                g1.BaseStream.Seek(anim.RawOffset(i), SeekOrigin.Begin)
                anim.RawData(i) = g1.ReadBytes(anim.RawSize(i))
                g1.Close()
                gfile1.Close()
            End If
        Next
        anim.RealSize = realsize
        anim.TotalSize = nulltemp
        modelrawsize.Text = realsize
        ' The label reads "External" only when no block was local.
        If completeexternal = False Then
            modelexternal.Text = "False"
        Else
            modelexternal.Text = "External"
        End If
    End Function

#End Region

#Region "Bitmap, Particle Model and Decorator Info"
    ''' <summary>
    ''' Reads the bitm meta's bitmaps (count at +68, pointer at +72, 116 bytes each) and each
    ''' one's raw blocks: up to six offsets at +28, ended by -1, with their sizes at +52.
    ''' </summary>
    Public Function BitmData(ByVal offset, ByVal xsize)
        Dim gfile As New FileStream(OpenFileDialog1.FileName, FileMode.Open)
        Dim g As New BinaryReader(gfile)
        Dim n, k, count, pointer
        Dim temp As Integer
        ' lastoffset stays -1 until a local block is seen. It marks the first span step and
        ' decides the label below.
        Dim realsize = 0, nulltemp = 0, lastoffset = -1, lastsize = 0
        g.BaseStream.Seek(offset + 68, SeekOrigin.Begin)
        count = g.ReadInt32
        pointer = g.ReadInt32 - map.SecondaryMagic
        ' A count of 0 gives empty outer arrays, and the loops are skipped.
        ReDim bitm.RawOffset(count - 1), bitm.RawSize(count - 1), bitm.ExternalMap(count - 1), bitm.RawData(count - 1), bitm.SubMapCount(count - 1)
        For n = 0 To count - 1
            bitm.SubMapCount(n) = 0
            ReDim bitm.RawOffset(n)(5), bitm.RawSize(n)(5), bitm.ExternalMap(n)(5), bitm.RawData(n)(5)
            For k = 0 To 5
                ' Bitmap entries are 116 bytes apart. Each has six offset words from +28 and six
                ' size words from +52.
                g.BaseStream.Seek(pointer + 116 * n + 28 + k * 4, SeekOrigin.Begin)
                temp = g.ReadInt32
                If temp = -1 Then Exit For
                g.BaseStream.Seek(pointer + 116 * n + 52 + k * 4, SeekOrigin.Begin)
                bitm.RawSize(n)(k) = g.ReadInt32
                ' The arithmetic shift keeps the sign bits, and And 3 keeps only the top two bits.
                ' For example, &H40000800 gives map 1 and offset &H800.
                bitm.ExternalMap(n)(k) = (temp >> 30) And 3
                bitm.RawOffset(n)(k) = temp And &H3FFFFFFF
                ' SubMapCount records how many slots came before the -1, so the read loop below
                ' skips the empty ones.
                bitm.SubMapCount(n) = k + 1
                ' As for animations, TotalSize spans the local blocks from the first one's start to
                ' the last one's end, and RealSize adds up their sizes.
                If bitm.ExternalMap(n)(k) = 0 Then
                    If lastoffset <> -1 Then nulltemp += bitm.RawOffset(n)(k) - lastoffset
                    lastoffset = bitm.RawOffset(n)(k)
                    lastsize = bitm.RawSize(n)(k)
                    realsize += lastsize
                End If
            Next
        Next
        g.Close()
        gfile.Close()
        ' The blocks are read only after the meta stream is closed, since ReadRaw opens its own
        ' stream each time.
        For n = 0 To count - 1
            For k = 0 To bitm.SubMapCount(n) - 1
                bitm.RawData(n)(k) = ReadRaw(bitm.ExternalMap(n)(k), bitm.RawOffset(n)(k), bitm.RawSize(n)(k))
            Next
        Next
        bitm.RealSize = realsize
        ' The span ends with the last local block's size, unlike AnimationData, which adds the
        ' final entry's size.
        bitm.TotalSize = nulltemp + lastsize
        modelrawsize.Text = realsize
        If lastoffset <> -1 Then
            modelexternal.Text = "False"
        Else
            modelexternal.Text = "External"
        End If
    End Function

    ''' <summary>A particle model's raw offset is at +160 and its size at +164.</summary>
    Public Function PRTMData(ByVal offset, ByVal xsize)
        SingleRaw(offset + 160, prtm.RawOffset, prtm.RawSize, prtm.RawMap, prtm.RawData)
    End Function

    ''' <summary>A decorator's raw offset is at +56 and its size at +60.</summary>
    Public Function DECRData(ByVal offset, ByVal xsize)
        SingleRaw(offset + 56, decr.RawOffset, decr.RawSize, decr.RawMap, decr.RawData)
    End Function

    ''' <summary>
    ''' Reads a flagged offset word followed directly by a size word at position "at", and writes
    ''' the decoded values through ByRef into the caller's fields.
    ''' </summary>
    Private Sub SingleRaw(ByVal at As Long, ByRef rawoffset As Integer, ByRef rawsize As Integer, ByRef rawmap As Integer, ByRef rawdata() As Byte)
        Dim gfile As New FileStream(OpenFileDialog1.FileName, FileMode.Open)
        Dim g As New BinaryReader(gfile)
        g.BaseStream.Seek(at, SeekOrigin.Begin)
        Dim temp As Integer = g.ReadInt32
        rawsize = g.ReadInt32
        g.Close()
        gfile.Close()
        ' The top two bits are the map number (0 to 3), and the low 30 bits are the offset.
        rawmap = (temp >> 30) And 3
        rawoffset = temp And &H3FFFFFFF
        rawdata = ReadRaw(rawmap, rawoffset, rawsize)
        modelrawsize.Text = rawsize
        ' A single block counts as external whenever its map number is not 0.
        If rawmap = 0 Then modelexternal.Text = "False" Else modelexternal.Text = "External"
    End Sub

    ''' <summary>
    ''' Reads a raw block from the file its map number names: 0 the opened map, 1 mainmenu.map,
    ''' 2 shared.map and 3 single_player_shared.map beside it.
    ''' </summary>
    Private Function ReadRaw(ByVal rawmap, ByVal rawoffset, ByVal rawsize) As Byte()
        Dim rawfile As String = OpenFileDialog1.FileName
        ' Choose is 1-based, so map numbers 1 to 3 pick the three names. The folder comes from the
        ' opened map's path up to and including its last separator.
        If rawmap <> 0 Then rawfile = Mid(rawfile, 1, rawfile.LastIndexOf(Path.DirectorySeparatorChar) + 1) & Choose(rawmap, "mainmenu.map", "shared.map", "single_player_shared.map")
        Dim gfile As New FileStream(rawfile, FileMode.Open)
        Dim g As New BinaryReader(gfile)
        g.BaseStream.Seek(rawoffset, SeekOrigin.Begin)
        ' The result has fewer than rawsize bytes if the block runs past the end of the file.
        ReadRaw = g.ReadBytes(rawsize)
        g.Close()
        gfile.Close()
    End Function
#End Region

End Class
