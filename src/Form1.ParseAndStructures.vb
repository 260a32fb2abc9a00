Option Strict Off
Option Explicit On 
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub parse(ByVal xxx)
        If xxx <> -1 Then
            If map.Scanned = False Then ScanMeta(my.Offset(xxx), my.Size(xxx), False, True, OpenFileDialog1.FileName)
            Dim swps = xxx, crap
            Const bitmapcount As Integer = 1000
            Dim magic(bitmapcount)() As Byte
            Dim realx = 0
            Dim offs(bitmapcount), size(bitmapcount), pcount
            crap = 0
            pcount = 0
            Dim modelcount = 0
            Dim moo
            Dim t
            Dim i, i2
            Dim lin
            Dim lol As FileStream = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
            Dim l As BinaryReader = New BinaryReader(lol)
            l.BaseStream.Seek(my.Offset(xxx), SeekOrigin.Begin) ' reflex stuff
            magic(crap) = l.ReadBytes(my.Size(xxx))
            realx = realx + my.Size(xxx)
            crap = crap + 1
            l.Close()
            lol.Close()
            Dim stuff2(bitmapcount)() As Object, flubb As Object
            stuff2(0) = New Object(bitmapcount) {}
            flubb = ref.Count
            Dim otf(bitmapcount)() As Object
            otf(0) = New Object(bitmapcount) {}
            For t = 0 To flubb - 1
                If swps <> xxx Then
                    swps = xxx
                    ScanMeta(my.Offset(xxx), my.Size(xxx), False, True, OpenFileDialog1.FileName)
                End If
                If ref.InTag(t) = xxx Then
                    Dim listo(bitmapcount) As Object
                    Dim listin = 0
                    For i = 0 To ref.Count - 1
                        If (t > i) And (ref.TranslationMinusOffset(i) = ref.TranslationMinusOffset(t)) Then
                            otf(listin)(t) = modelcount
                            offs(modelcount) = ref.Location(t)
                            size(modelcount) = size(otf(listin)(i))
                            modelcount = modelcount + 1
                            GoTo skip
                        End If
                    Next
                    otf(listin)(t) = modelcount
                    offs(modelcount) = ref.Location(t)
                    size(modelcount) = realx
                    modelcount = modelcount + 1
                    moo = t
keepgoing:
                    Dim t2 As Object
                    Dim shit As Boolean = False
                    t2 = ref.TranslationMinusOffset(moo)
                    lin = my.Size(ref.InTag(moo))
                    swps = ref.InTag(moo)
                    ScanMeta(my.Offset(ref.InTag(moo)), my.Size(ref.InTag(moo)), False, True, OpenFileDialog1.FileName)
                    For i = 0 To ref.Count - 1
                        If (ref.TranslationMinusOffset(i) > t2) And (ref.TranslationMinusOffset(i) < lin) And (ref.InTag(i) = swps) Then
                            lin = ref.TranslationMinusOffset(i)
                        End If
                    Next
                    Dim dsize = lin - t2
                    If stuff2(listin)(moo) = 0 Or stuff2(listin)(moo) = Nothing Then
                        Dim l2 As FileStream = New FileStream(OpenFileDialog1.FileName, FileMode.Open)
                        Dim l3 As BinaryReader = New BinaryReader(l2)
                        l3.BaseStream.Seek(my.Offset(swps) + t2, SeekOrigin.Begin) ' reflex stuff
                        magic(crap) = l3.ReadBytes(dsize)
                        realx = realx + dsize
                        crap = crap + 1
                        l3.Close()
                        l2.Close()
                        stuff2(listin)(moo) = realx
                    End If
                    Dim real
                    real = 0
                    For i = 0 To ref.Count - 1
                        If (ref.Location(i) > t2) And (ref.Location(i) < lin) Then
                            If real <> listo(listin) Then
                                real = real + 1
                            Else
                                shit = True
                                moo = i
                                For i2 = 0 To ref.Count - 1
                                    If (moo > i2) And (ref.TranslationMinusOffset(i2) = ref.TranslationMinusOffset(moo)) Then
                                        otf(listin)(moo) = modelcount
                                        offs(modelcount) = realx - dsize + (ref.Location(i) - t2)
                                        size(modelcount) = size(otf(listin)(i2))
                                        modelcount = modelcount + 1
                                        GoTo skip
                                    End If
                                Next
                                offs(modelcount) = realx - dsize + (ref.Location(i) - t2)
                                size(modelcount) = realx
                                modelcount = modelcount + 1
                                listo(listin) += 1
                                listin = listin + 1
                                otf(listin) = New Object(bitmapcount) {}
                                stuff2(listin) = New Object(bitmapcount) {}
                                GoTo keepgoing
                            End If
                        End If
                    Next
                    If shit = True Then
                        listin = 0
                        GoTo keepgoing
                    End If
                End If
skip:
            Next
            Dim ok As Integer
            Dim bleh As IO.FileStream = New IO.FileStream("bleh.crap", FileMode.Create)
            Dim bleh1 As BinaryWriter = New BinaryWriter(bleh)
            Dim bleh2 As BinaryReader = New BinaryReader(bleh)
            Dim resumer = 0
            For i = 0 To crap - 1 ' reflex stuff
                bleh1.BaseStream.Seek(resumer, SeekOrigin.Begin)
                bleh1.BaseStream.Write(magic(i), 0, magic(i).Length)
                resumer = resumer + magic(i).Length
            Next
            For i = 0 To modelcount - 1
                ok = my.Offset(xxx) + size(i) + map.SecondaryMagic
                bleh1.BaseStream.Seek(offs(i) + 4, SeekOrigin.Begin)
                bleh1.Write(ok)
            Next
            bleh2.BaseStream.Seek(0, SeekOrigin.Begin)
            my.Meta = bleh2.ReadBytes(bleh.Length)
            bleh1.Close()
            bleh.Close()
            ScanMeta(0, my.Meta.Length, False, True, "bleh.crap")
            map.Scanned = True
            For i = 0 To ref.Count - 1
                ref.TranslationMinusOffset(i) = ref.Translation(i) - my.Offset(xxx)
                ref.InTag(i) = xxx
            Next
        Else
        End If
    End Sub

    Private Sub OptionsMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptionsMenu.Click
    End Sub

    Private Sub findbutton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles findbutton.Click
        Dim tmp1Real As Integer
        tmp1Real = FindByOff(Val(findoffset.Text))
        If tmp1Real = -1 Then
            MsgBox("not in tag")
        Else
            MsgBox(my.TagType(tmp1Real) & " - " & my.Name(tmp1Real))
        End If
    End Sub

    ''' <summary>One hex digit as its four binary digits, e.g. "A" gives "1010"; "" gives "".</summary>
    Public Function HEX_2_BIN(ByVal hexdigit As String) As String
        If hexdigit = "" Then Return ""
        Return Convert.ToString(Convert.ToInt32(hexdigit, 16), 2).PadLeft(4, "0"c)
    End Function

    ''' <summary>Binary digits back to their hex digit, e.g. "1010" gives "A".</summary>
    Public Function BIN_2_HEX(ByVal bindigits As String) As String
        Return Hex(Convert.ToInt32(bindigits, 2))
    End Function

    ''' <summary>
    ''' Scales a signed 16-bit value into min..max: -32768 gives min and 32767 gives max.
    ''' </summary>
    Public Function Signed16ToFloat(ByVal value As Integer, ByVal min As Single, ByVal max As Single) As Single
        Return min + (value + 32768) / 65535 * (max - min)
    End Function
End Class

Structure MapInfo
    Dim TagTypes() As String
    Dim TagsStart As Object
    Dim ExternalMap As Integer
    Dim MapName As String
    Dim Scanned As Boolean
    Dim Version As Integer
    Dim FileSize As Integer
    Dim IndexOffset As Long
    Dim CombinedSize As Long ' Used to convert tag disk pointers to cheap-eye-candy pointers
    Dim MetaCount As Object
    Dim MetaStart As Long ' Address (start) of the tags in disk (base of tagspace)
    Dim MetaSize As Long
    Dim ItemCount As Integer ' Number of all ITEMS in the Item buffer
    Dim SizeofItemStrings As Integer
    Dim ItemsOffset As Integer ' Where the names start! Each name is just a string (NOT NULL-TERMINATED)
    Dim ItemsStringsOffset As Integer
    Dim FileCount As Integer  ' Number of all files including start and ending ghost files
    Dim FileTableOffset As Integer ' Where the file data begins for the indiviual data entries
    Dim FileTableSize As Integer
    Dim FilesIndex As Integer 'where the name/table/size info starts
    Dim Signature As Integer ' File path address required to find base tag name ("\tags\")
    Dim PrimaryMagic As Long ' Address base pointer to add the disk offsets of bitmaps and sounds
    Dim SecondaryMagic As Long ' Address base pointer to add the disk offsets of models, bitmaps, TExload supported types, and bitmaps in the UI
    Dim Open As Boolean
    Dim TagTypeCount As Integer
    Dim TagsOffset As Long ' Where the meta info first start
    Dim SelectedTag As Integer

    Dim ScenarioName As String ' Used twice, for identifying the map type, and to access the tag index in the SEARCH function
    Dim MetaNameOffset() As Long
    Dim MetaNameLength() As Long
    Dim SRNameIndex As Integer

    Structure Bsp
        Dim Name()
        Dim Tag()
        Dim Size()
        Dim Magic()
        Dim Offset()
        Dim BSPModel1Offset()() As Integer
        Dim BSPModel1Size()() As Integer
        Dim BSPModel1Raw()()() As Byte
        Dim BSPModel1Map()() As Integer
        Dim BSPModel2Offset()() As Integer
        Dim BSPModel2Size()() As Integer
        Dim BSPModel2Raw()()() As Byte
        Dim BSPModel2Map()() As Integer
        Dim LightMapModelOffset()() As Integer
        Dim LightMapModelSize()() As Integer
        Dim LightMapModelRaw()()() As Byte
        Dim LightMapModelMap()() As Integer
        Dim BSPModel4Offset()() As Integer
        Dim BSPModel4Size()() As Integer
        Dim BSPModel4Raw()()() As Byte
        Dim BSPModel4Map()() As Integer
    End Structure

End Structure

Structure Metas ' Information for all the meta tags in the resource map
    Dim Name() As String
    Dim NameMaxLength() As Integer ' Used if possible to save disk space when writing strings
    Dim NameOffset() As Long
    Dim Offset() As Long
    Dim Size() As Integer
    Dim Ident() As Integer
    Dim TagType() As String
    Dim CurrentItems() As Object
    Dim CurrentItemsOff() As Object
    Dim Meta() As Byte
End Structure

Structure AnimData
    Dim ReflexCount()
    Dim ReflexOffset()
    Dim ReflexTranslation()
    Dim RawData()() As Byte
    Dim RawOffset()
    Dim RawSize()
    Dim External() As Boolean
    Dim TotalSize
    Dim ExternalMap()
    Dim PackCount
    Dim RealSize
End Structure

Structure BitmapData
    Dim ReflexCount()
    Dim ReflexOffset()
    Dim ReflexTranslation()
    Dim RawData()()() As Byte
    Dim RawOffset()()
    Dim RawSize()()
    Dim TotalSize
    Dim ExternalMap()()
    Dim PackCount
    Dim RealSize
    Dim Width()
    Dim Height()
    Dim Depth()
    Dim Type()
    Dim Format()
    Dim Flags()
    Dim RegPointX()
    Dim RegPointY()
    Dim MipMapCount()
    Dim PixelOffset()
    Dim SubMapCount()
End Structure

Structure ImportStorage
    Dim Location()
    Dim TagType()
    Dim Name()
    Dim ID()
    Dim Count
    Dim IsID() As Boolean
    Dim IsReflex() As Boolean
    Dim IsDep() As Boolean
    Dim Translation()
    Dim TranslationMinusOffset()
    Dim PacketCount()
    Dim Exists() As Boolean
End Structure

Structure LoneIDXXX
    Dim Location()
    Dim TagType()
    Dim Name()
    Dim ID()
    Dim InTag()
    Dim Count
End Structure

Structure DependencyXXX
    Dim Location()
    Dim TagType()
    Dim Name()
    Dim ID()
    Dim Count
    Dim InTag()
End Structure

Structure ReflexiveXXX
    Dim Location() As Integer
    Dim Count
    Dim Translation()
    Dim TranslationMinusOffset()
    Dim PacketCount()
    Dim InTag()
End Structure

Structure Options ' You will find this useful a lot of times
    Dim ShowDepend As Boolean
    Dim ShowLoneID As Boolean
    Dim ShowReflexive As Boolean
    Dim ShowItems As Boolean
End Structure

Structure iteminfo
    Dim itemname()
    Dim itemnameoffset()
End Structure

Structure Decorator ' Information for the decorators
    Dim RawOffset As Integer
    Dim RawMap As Integer
    Dim RawSize As Integer
    Dim RawData() As Byte
End Structure

Structure ParticleModel ' Information for the particles models
    Dim RawOffset As Integer
    Dim RawMap As Integer
    Dim RawSize As Integer
    Dim RawData() As Byte
End Structure

Class collData
End Class

Class AIData
End Class
