' Part of the main form: it turns a tree selection into a selected tag, edits a tag's entries in
' the map file, names tag classes, and rewrites a file checksum. Selecting a tree node searches
' the tag arrays for a tag with the same name and class. It sets map.SelectedTag, fills the detail
' controls and calls the type's scanners and viewers. The save button depends on that selection.
' It writes the edited fields back to the file and then reopens the map by clicking the Open
' button. The tag arrays in my and the state in map are shared by every handler here.
Imports System.IO
Imports System.Drawing.Imaging

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Map-wide state used here: SelectedTag (-1 when nothing is selected), MetaCount, TagsOffset
    ''' and the Scanned and Open flags.
    ''' </summary>
    Dim map As MapInfo
    ''' <summary>
    ''' Per-tag arrays indexed by tag number: Name, TagType, Offset, Ident, Size and NameOffset.
    ''' </summary>
    Dim my As Metas
    Dim prog As Options
    Dim coll As collData
    Dim AI As AIData
    Dim bitm As BitmapData
    Dim bsp As MapInfo.Bsp
    Dim ref As ReflexiveInfo
    Dim import As ImportStorage
    Dim prtm As ParticleModel
    Dim decr As Decorator

    Friend WithEvents TreeView1 As System.Windows.Forms.TreeView
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ident As System.Windows.Forms.Label
    Friend WithEvents offset As System.Windows.Forms.Label
    Friend WithEvents tagtypes As System.Windows.Forms.ComboBox
    Friend WithEvents metaname As System.Windows.Forms.TextBox
    Friend WithEvents metasize As System.Windows.Forms.TextBox
    Friend WithEvents Panel3 As System.Windows.Forms.Panel

    Private Sub SignMap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SignMap.Click
        Dim fs As New FileStream(OpenFileDialog1.FileName, FileMode.Open)
        Dim br As New BinaryReader(fs)
        ' The writer shares the reader's stream, so one seek position serves both reads and the
        ' final write.
        Dim bw As New BinaryWriter(fs)
        Dim x As Integer = 0
        Dim y
        br.BaseStream.Seek(2048, SeekOrigin.Begin)
        ' XORs every 32-bit word from offset 2048 to the end of the file. For a file of 2056 bytes
        ' the bound is (8 / 4) - 1 = 1, so two words are read.
        For y = 0 To ((fs.Length - 2048) / 4) - 1
            x = x Xor br.ReadInt32()
        Next
        ' Offset 720 lies before 2048, so the stored result is not part of its own XOR.
        bw.BaseStream.Seek(720, SeekOrigin.Begin)
        bw.Write(x)
        br.Close()
        fs.Close()
        MsgBox("Done")
    End Sub


#Region "Plugin Definition"

    ''' <summary>
    ''' Maps a four-character class code to a display name. Matching is case-sensitive and counts
    ''' trailing spaces, so "sky " and "fog " only match when padded to four characters. Any other
    ''' code returns "Unknown: " followed by the code, for example "Unknown: abcd".
    ''' </summary>
    Public Function DefineTagType(ByVal Type As String) As String

        Select Case Type
            Case "sncl"
                Return "Sound Class Definitions"
            Case "matg"
                Return "Globals"
            Case "spk!"
                Return "Dialogue Constants"
            Case "scnr"
                Return "Scenario"
            Case "sky "
                Return "Sky"
            Case "mode"
                Return "Model"
            Case "shad"
                Return "Shader"
            Case "stem"
                Return "Shader Template"
            Case "spas"
                Return "Shader Pass"
            Case "bitm"
                Return "Bitmap Texture"
            Case "vrtx"
                Return "Vertex Shader"
            Case "lens"
                Return "Lens Flare"
            Case "weap"
                Return "Weapon"
            Case "coll"
                Return "Collision Geometry"
            Case "foot"
                Return "Material Effect List"
            Case "snd!"
                Return "Sound"
            Case "effe"
                Return "Effect"
            Case "deca"
                Return "Decal"
            Case "prt3"
                Return "Particle"
            Case "pmov"
                Return "Particle Physics"
            Case "ligh"
                Return "Light"
            Case "jpt!"
                Return "Damage Effect"
            Case "nhdt"
                Return "Weird HUD Shit"
            Case "eqip"
                Return "Equipment"
            Case "lsnd"
                Return "Looping Sound"
            Case "proj"
                Return "Projectile"
            Case "cont"
                Return "Contrail"
            Case "pphy"
                Return "Point Physics"
            Case "PRTM"
                Return "Particle Model"
            Case "MGS2"
                Return "Light Volume"
            Case "unic"
                Return "Unicode String List"
            Case "mulg"
                Return "Multiplayer Globals"
            Case "scen"
                Return "Scenery"
            Case "vehi"
                Return "Vehicle"
            Case "bloc"
                Return "Obstacle"
            Case "char"
                Return "Character"
            Case "styl"
                Return "Situation-Specific AI Style"
            Case "mach"
                Return "Machine"
            Case "bipd"
                Return "Biped"
            Case "udlg"
                Return "Unit Dialogue"
            Case "adlg"
                Return "AI Dialogue"
            Case "trak"
                Return "Camera Track"
            Case "garb"
                Return "Garbage"
            Case "ant!"
                Return "Antenna"
            Case "ssce"
                Return "Sound Scenery"
            Case "snde"
                Return "Sound Environment"
            Case "crea"
                Return "Creature"
            Case "DECR"
                Return "Decorator"
            Case "fog "
                Return "Cluster Fog"
            Case "mdlg"
                Return "Level Specific Dialogue"
            Case "sfx+"
                Return "Global Sound Effects"
            Case "snmx"
                Return "Sound Mixture"
            Case "colo"
                Return "Color Table"
            Case "hudg"
                Return "HUD Globals"
            Case "wgtz"
                Return "Widget Collection"
            Case "wigl"
                Return "Widget Globals"
            Case "skin"
                Return "UI Skin"
            Case "wgit"
                Return "Widget"
            Case "bsdt"
                Return "Breakable Surfaces"
            Case "gldf"
                Return "Global Lighting"
            Case "ltmp"
                Return "Lightmap"
            Case "sbsp"
                Return "Structure BSP"
            Case "ugh!"
                Return "Joke"
            Case "ctrl"
                Return "Control"
            Case "phmo"
                Return "Physics Model"
            Case "egor"
                Return "Screen Effect"
            Case "weat"
                Return "Weather"
            Case "vehc"
                Return "Vehicle Collection"
            Case "hlmt"
                Return "Object Properties"
            Case "fpch"
                Return "Fog Patch"
            Case "jmad"
                Return "JMS Animation Graph"
            Case "itmc"
                Return "Item Collection"
            Case "clwd"
                Return "Cloth Wind"
            Case "tdtl"
                Return "Beam Trail"
            Case "phys"
                Return "Physics"
            Case "<fx>"
                Return "DSP Effects"
            Case Else
                Return "Unknown: " & Type
        End Select

    End Function

#End Region

    ''' <summary>
    ''' Resolves the clicked node to a tag index. A match needs the same trimmed name and a class
    ''' equal to the first four characters of the parent node's text. A top-level node has no
    ''' Parent.
    ''' </summary>
    Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect
        map.SelectedTag = -1
        For x As Object = 0 To map.MetaCount - 1
            If Trim(my.Name(x)) = Trim(TreeView1.SelectedNode.Text) Then
                If my.TagType(x) = Mid(TreeView1.SelectedNode.Parent.Text, 1, 4) Then
                    map.SelectedTag = x
                    metaname.Text = Trim(my.Name(x))
                    ' Limits the name box to the current name's length, because
                    ' savetagbutton_Click writes into the same fixed slot in the name table.
                    metaname.MaxLength = Len(metaname.Text)
                    offset.Text = Hex(my.Offset(x))
                    ' When the hex text is longer than eight digits, only characters 9 to 16 are
                    ' shown, which are the last eight digits of a sixteen-digit value.
                    If Len(Hex(my.Ident(x))) = 8 Then
                        ident.Text = Hex(my.Ident(x))
                    Else
                        ident.Text = Mid(Hex(my.Ident(x)), 9, 8)
                    End If
                    metasize.Text = Trim(Str(my.Size(x)))
                    ' FindString matches by prefix, so the combo selects the first entry that
                    ' starts with the class code.
                    tagtypes.SelectedIndex = tagtypes.FindString(my.TagType(map.SelectedTag))
                    map.Scanned = False
                    ' Panel3 is shown for exactly the five classes that have viewers called at the
                    ' end of this block.
                    If my.TagType(map.SelectedTag) = "DECR" Or my.TagType(map.SelectedTag) = "PRTM" Or my.TagType(map.SelectedTag) = "mode" Or my.TagType(map.SelectedTag) = "jmad" Or my.TagType(map.SelectedTag) = "bitm" Then Panel3.Visible = True Else Panel3.Visible = False
                    If prog.ShowDepend = True Or prog.ShowLoneID = True Or prog.ShowReflexive = True Then
                        If map.Scanned = False Then
                            ' BSP tags are scanned through ScanBSP, which takes an index into the
                            ' bsp tables instead of a tag number. z stays 0 if no bsp.Tag entry
                            ' equals the selected tag.
                            If my.TagType(map.SelectedTag) <> "sbsp" Then
                                ScanMeta(my.Offset(map.SelectedTag), my.Size(map.SelectedTag), True, False, OpenFileDialog1.FileName)
                                map.Scanned = True
                            Else
                                Dim z
                                z = 0
                                For y As Object = 0 To bsp.Magic.Length - 1
                                    If bsp.Tag(y) = map.SelectedTag Then
                                        z = y
                                        Exit For
                                    End If
                                Next
                                ScanBSP(my.Offset(map.SelectedTag), my.Size(map.SelectedTag), z, True, False)
                                map.Scanned = True
                            End If
                            ShowIt(True)
                        End If
                    End If
                    If prog.ShowItems = True Then items(map.SelectedTag, True)
                    If pluginpanel.Visible = True Then
                        ' Reallocates the reflexive position table with 100001 empty entries
                        ' before Plugin reads the definition file.
                        ReDim PluginData.Reflexives.ReflexPosition(100000)
                        ' The plugin file is named after the class, so a "bitm" tag loads
                        ' plugins\bitm.txt from the application folder.
                        Dim Fname As String = Application.StartupPath & "\plugins\" & my.TagType(map.SelectedTag) & ".txt"
                        PluginData.Drawn = False
                        Plugin(Fname)
                    End If
                    If my.TagType(map.SelectedTag) = "mode" Then Me.ModelData(my.Offset(map.SelectedTag), my.Size(map.SelectedTag))
                    If my.TagType(map.SelectedTag) = "jmad" Then AnimationData(my.Offset(map.SelectedTag), my.Size(map.SelectedTag))
                    If my.TagType(map.SelectedTag) = "bitm" Then BitmData(my.Offset(map.SelectedTag), my.Size(map.SelectedTag))
                    If my.TagType(map.SelectedTag) = "PRTM" Then PRTMData(my.Offset(map.SelectedTag), my.Size(map.SelectedTag))
                    If my.TagType(map.SelectedTag) = "DECR" Then DECRData(my.Offset(map.SelectedTag), my.Size(map.SelectedTag))
                    Exit For
                End If
            End If
            ' If no tag matched by the last index, the selection stays -1 and the save button does
            ' nothing.
            If x = map.MetaCount - 1 Then
                map.SelectedTag = -1
            End If
        Next
        ' Returns focus to the tree after the detail controls have been filled.
        TreeView1.Focus()
    End Sub

    ''' <summary>
    ''' Writes the edited name into the name table in place of the old one, zero-padded to its
    ''' length, and the class and size into the tag's index entry, then reloads the map.
    ''' </summary>
    Private Sub savetagbutton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles savetagbutton.Click
        ' Nothing is written unless a tree selection resolved to a tag.
        If map.SelectedTag = -1 Then Exit Sub
        Dim fs As New FileStream(OpenFileDialog1.FileName, FileMode.Open)
        Dim bw As New BinaryWriter(fs)
        bw.Seek(my.NameOffset(map.SelectedTag), SeekOrigin.Begin)
        ' A shorter name is padded with NUL characters to the old length. For example, "abc"
        ' replacing a 10-character name becomes "abc" followed by seven NULs, so the following
        ' names in the table keep their positions.
        bw.Write(metaname.Text.PadRight(Len(my.Name(map.SelectedTag)), Chr(0)).ToCharArray())
        ' Index entries are 16 bytes: the class stored reversed, ident, address and size.
        bw.Seek(map.TagsOffset + map.SelectedTag * 16, SeekOrigin.Begin)
        ' The class is stored with its characters reversed, so "bitm" is written as "mtib" in the
        ' first four bytes of the entry.
        bw.Write(StrReverse(tagtypes.Text).ToCharArray())
        ' Skips the ident and address, four bytes each, so the next write lands on the size field.
        bw.Seek(8, SeekOrigin.Current)
        ' Val reads the leading number in the text, so text that does not start with a number is
        ' written as a size of 0.
        bw.Write(CInt(Val(metasize.Text)))
        bw.Close()
        fs.Close()
        ' map.Open is set only while the Open button's click handler runs, and PerformClick runs
        ' that handler before returning.
        map.Open = True
        Open.PerformClick()
        map.Open = False
    End Sub

End Class
