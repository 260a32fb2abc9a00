Imports zH2Sig.h2Map
Imports System.IO
Imports System.Drawing.Imaging
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Math
Imports System.Drawing.Drawing2D


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Designer Generated Code "

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.TreeView1 = New System.Windows.Forms.TreeView
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.File = New System.Windows.Forms.MenuItem
        Me.Open = New System.Windows.Forms.MenuItem
        Me.Tools = New System.Windows.Forms.MenuItem
        Me.SignMap = New System.Windows.Forms.MenuItem
        Me.ExtractMap = New System.Windows.Forms.MenuItem
        Me.RebuildMap = New System.Windows.Forms.MenuItem
        Me.AddToMap = New System.Windows.Forms.MenuItem
        Me.OptionsMenu = New System.Windows.Forms.MenuItem
        Me.MakeRawInternal = New System.Windows.Forms.MenuItem
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.signature = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.secondarymagic = New System.Windows.Forms.Label
        Me.primarymagic = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.metasize = New System.Windows.Forms.TextBox
        Me.savetagbutton = New System.Windows.Forms.Button
        Me.metaname = New System.Windows.Forms.TextBox
        Me.tagtypes = New System.Windows.Forms.ComboBox
        Me.offset = New System.Windows.Forms.Label
        Me.ident = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.savemetabutton = New System.Windows.Forms.Button
        Me.injectmetabutton = New System.Windows.Forms.Button
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.dependency = New System.Windows.Forms.Button
        Me.loneid = New System.Windows.Forms.Button
        Me.ListView1 = New System.Windows.Forms.ListView
        Me.tagtypes2 = New System.Windows.Forms.ComboBox
        Me.names = New System.Windows.Forms.ComboBox
        Me.swap = New System.Windows.Forms.Button
        Me.OpenFileDialog2 = New System.Windows.Forms.OpenFileDialog
        Me.reflex = New System.Windows.Forms.Button
        Me.it = New System.Windows.Forms.Button
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.modelexternal = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.modelrawsize = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.SaveFileDialog2 = New System.Windows.Forms.SaveFileDialog
        Me.SaveFileDialog3 = New System.Windows.Forms.SaveFileDialog
        Me.modelPanel = New System.Windows.Forms.Panel
        Me.viewbutton = New System.Windows.Forms.Button
        Me.exportbutton = New System.Windows.Forms.Button
        Me.ListView3 = New System.Windows.Forms.ListView
        Me.scnrpanel = New System.Windows.Forms.Panel
        Me.savepluginbutton = New System.Windows.Forms.Button
        Me.rawdata = New System.Windows.Forms.Button
        Me.pluginbutton = New System.Windows.Forms.Button
        Me.pluginpanel = New System.Windows.Forms.TabControl
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.rebuildinfo = New System.Windows.Forms.Label
        Me.recursive = New System.Windows.Forms.CheckBox
        Me.parseit = New System.Windows.Forms.CheckBox
        Me.findoffset = New System.Windows.Forms.TextBox
        Me.findbutton = New System.Windows.Forms.Button
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.modelPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'TreeView1
        '
        Me.TreeView1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TreeView1.HideSelection = False
        Me.TreeView1.HotTracking = True
        Me.TreeView1.ImageIndex = -1
        Me.TreeView1.Location = New System.Drawing.Point(160, 4)
        Me.TreeView1.Name = "TreeView1"
        Me.TreeView1.SelectedImageIndex = -1
        Me.TreeView1.Size = New System.Drawing.Size(312, 396)
        Me.TreeView1.TabIndex = 0
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "Map File (*.map)|*.map"
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.File, Me.Tools, Me.OptionsMenu})
        '
        'File
        '
        Me.File.Index = 0
        Me.File.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.Open})
        Me.File.Text = "File"
        '
        'Open
        '
        Me.Open.Index = 0
        Me.Open.Text = "Open"
        '
        'Tools
        '
        Me.Tools.Index = 1
        Me.Tools.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.SignMap, Me.ExtractMap, Me.RebuildMap, Me.AddToMap})
        Me.Tools.Text = "Tools"
        '
        'SignMap
        '
        Me.SignMap.Index = 0
        Me.SignMap.Text = "Sign Map"
        '
        'ExtractMap
        '
        Me.ExtractMap.Index = 1
        Me.ExtractMap.Text = "Extract Map"
        '
        'RebuildMap
        '
        Me.RebuildMap.Index = 2
        Me.RebuildMap.Text = "Rebuild Map"
        '
        'AddToMap
        '
        Me.AddToMap.Index = 3
        Me.AddToMap.Text = "Add To Map"
        '
        'OptionsMenu
        '
        Me.OptionsMenu.Index = 2
        Me.OptionsMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MakeRawInternal})
        Me.OptionsMenu.Text = "Options"
        '
        'MakeRawInternal
        '
        Me.MakeRawInternal.Index = 0
        Me.MakeRawInternal.Text = "Make Raw Internal"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.signature)
        Me.Panel1.Controls.Add(Me.Label8)
        Me.Panel1.Controls.Add(Me.secondarymagic)
        Me.Panel1.Controls.Add(Me.primarymagic)
        Me.Panel1.Controls.Add(Me.Label6)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Location = New System.Drawing.Point(2, 4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(156, 64)
        Me.Panel1.TabIndex = 1
        '
        'signature
        '
        Me.signature.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.signature.Location = New System.Drawing.Point(96, 40)
        Me.signature.Name = "signature"
        Me.signature.Size = New System.Drawing.Size(64, 23)
        Me.signature.TabIndex = 9
        Me.signature.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(4, 40)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(136, 23)
        Me.Label8.TabIndex = 8
        Me.Label8.Text = "Signature:"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'secondarymagic
        '
        Me.secondarymagic.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.secondarymagic.Location = New System.Drawing.Point(96, 20)
        Me.secondarymagic.Name = "secondarymagic"
        Me.secondarymagic.Size = New System.Drawing.Size(64, 23)
        Me.secondarymagic.TabIndex = 7
        Me.secondarymagic.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'primarymagic
        '
        Me.primarymagic.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.primarymagic.Location = New System.Drawing.Point(96, 0)
        Me.primarymagic.Name = "primarymagic"
        Me.primarymagic.Size = New System.Drawing.Size(64, 23)
        Me.primarymagic.TabIndex = 6
        Me.primarymagic.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(3, 20)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(136, 23)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = "Secondary Magic:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(136, 23)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Primary Magic:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.White
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.metasize)
        Me.Panel2.Controls.Add(Me.savetagbutton)
        Me.Panel2.Controls.Add(Me.metaname)
        Me.Panel2.Controls.Add(Me.tagtypes)
        Me.Panel2.Controls.Add(Me.offset)
        Me.Panel2.Controls.Add(Me.ident)
        Me.Panel2.Controls.Add(Me.Label2)
        Me.Panel2.Controls.Add(Me.Label7)
        Me.Panel2.Controls.Add(Me.Label9)
        Me.Panel2.Controls.Add(Me.Label1)
        Me.Panel2.Location = New System.Drawing.Point(2, 70)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(156, 128)
        Me.Panel2.TabIndex = 2
        '
        'metasize
        '
        Me.metasize.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.metasize.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.metasize.Location = New System.Drawing.Point(92, 56)
        Me.metasize.Name = "metasize"
        Me.metasize.Size = New System.Drawing.Size(58, 20)
        Me.metasize.TabIndex = 19
        Me.metasize.Text = "0"
        Me.metasize.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'savetagbutton
        '
        Me.savetagbutton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.savetagbutton.Location = New System.Drawing.Point(4, 102)
        Me.savetagbutton.Name = "savetagbutton"
        Me.savetagbutton.Size = New System.Drawing.Size(148, 22)
        Me.savetagbutton.TabIndex = 18
        Me.savetagbutton.Text = "Save Changes"
        '
        'metaname
        '
        Me.metaname.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.metaname.Location = New System.Drawing.Point(2, 2)
        Me.metaname.Name = "metaname"
        Me.metaname.Size = New System.Drawing.Size(150, 20)
        Me.metaname.TabIndex = 17
        Me.metaname.Text = ""
        '
        'tagtypes
        '
        Me.tagtypes.Location = New System.Drawing.Point(92, 78)
        Me.tagtypes.Name = "tagtypes"
        Me.tagtypes.Size = New System.Drawing.Size(60, 21)
        Me.tagtypes.Sorted = True
        Me.tagtypes.TabIndex = 7
        '
        'offset
        '
        Me.offset.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.offset.Location = New System.Drawing.Point(96, 24)
        Me.offset.Name = "offset"
        Me.offset.Size = New System.Drawing.Size(64, 14)
        Me.offset.TabIndex = 12
        Me.offset.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ident
        '
        Me.ident.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ident.Location = New System.Drawing.Point(96, 38)
        Me.ident.Name = "ident"
        Me.ident.Size = New System.Drawing.Size(64, 18)
        Me.ident.TabIndex = 13
        Me.ident.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(4, 58)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(136, 18)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "Size:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(4, 40)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(84, 18)
        Me.Label7.TabIndex = 11
        Me.Label7.Text = "Ident:"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label9
        '
        Me.Label9.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(4, 22)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(88, 18)
        Me.Label9.TabIndex = 10
        Me.Label9.Text = "Offset:"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(4, 78)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(136, 20)
        Me.Label1.TabIndex = 16
        Me.Label1.Text = "Tag Type:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'savemetabutton
        '
        Me.savemetabutton.BackColor = System.Drawing.Color.White
        Me.savemetabutton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.savemetabutton.Location = New System.Drawing.Point(2, 200)
        Me.savemetabutton.Name = "savemetabutton"
        Me.savemetabutton.Size = New System.Drawing.Size(80, 22)
        Me.savemetabutton.TabIndex = 3
        Me.savemetabutton.Text = "Save Meta"
        '
        'injectmetabutton
        '
        Me.injectmetabutton.BackColor = System.Drawing.Color.White
        Me.injectmetabutton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.injectmetabutton.Location = New System.Drawing.Point(86, 200)
        Me.injectmetabutton.Name = "injectmetabutton"
        Me.injectmetabutton.Size = New System.Drawing.Size(72, 22)
        Me.injectmetabutton.TabIndex = 4
        Me.injectmetabutton.Text = "Inject Meta"
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.Filter = "Meta File (*.meta)|*.meta"
        '
        'dependency
        '
        Me.dependency.BackColor = System.Drawing.Color.White
        Me.dependency.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.dependency.Location = New System.Drawing.Point(2, 222)
        Me.dependency.Name = "dependency"
        Me.dependency.Size = New System.Drawing.Size(80, 22)
        Me.dependency.TabIndex = 5
        Me.dependency.Text = "Dependency"
        '
        'loneid
        '
        Me.loneid.BackColor = System.Drawing.Color.White
        Me.loneid.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.loneid.Location = New System.Drawing.Point(86, 222)
        Me.loneid.Name = "loneid"
        Me.loneid.Size = New System.Drawing.Size(72, 22)
        Me.loneid.TabIndex = 6
        Me.loneid.Text = "Lone ID"
        '
        'ListView1
        '
        Me.ListView1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ListView1.HideSelection = False
        Me.ListView1.Location = New System.Drawing.Point(474, 4)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(436, 346)
        Me.ListView1.TabIndex = 8
        Me.ListView1.View = System.Windows.Forms.View.List
        '
        'tagtypes2
        '
        Me.tagtypes2.Location = New System.Drawing.Point(474, 352)
        Me.tagtypes2.Name = "tagtypes2"
        Me.tagtypes2.Size = New System.Drawing.Size(64, 21)
        Me.tagtypes2.Sorted = True
        Me.tagtypes2.TabIndex = 10
        '
        'names
        '
        Me.names.Location = New System.Drawing.Point(542, 352)
        Me.names.Name = "names"
        Me.names.Size = New System.Drawing.Size(368, 21)
        Me.names.Sorted = True
        Me.names.TabIndex = 11
        '
        'swap
        '
        Me.swap.BackColor = System.Drawing.Color.White
        Me.swap.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.swap.Location = New System.Drawing.Point(474, 376)
        Me.swap.Name = "swap"
        Me.swap.Size = New System.Drawing.Size(436, 23)
        Me.swap.TabIndex = 12
        Me.swap.Text = "Swap"
        '
        'OpenFileDialog2
        '
        Me.OpenFileDialog2.Filter = "Meta File (*.meta)|*.meta"
        '
        'reflex
        '
        Me.reflex.BackColor = System.Drawing.Color.White
        Me.reflex.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.reflex.Location = New System.Drawing.Point(2, 246)
        Me.reflex.Name = "reflex"
        Me.reflex.Size = New System.Drawing.Size(80, 22)
        Me.reflex.TabIndex = 19
        Me.reflex.Text = "Reflexives"
        '
        'it
        '
        Me.it.BackColor = System.Drawing.Color.White
        Me.it.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.it.Location = New System.Drawing.Point(86, 246)
        Me.it.Name = "it"
        Me.it.Size = New System.Drawing.Size(72, 22)
        Me.it.TabIndex = 20
        Me.it.Text = "Items"
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.White
        Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel3.Controls.Add(Me.modelexternal)
        Me.Panel3.Controls.Add(Me.Label4)
        Me.Panel3.Controls.Add(Me.modelrawsize)
        Me.Panel3.Controls.Add(Me.Label3)
        Me.Panel3.Location = New System.Drawing.Point(2, 296)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(156, 46)
        Me.Panel3.TabIndex = 21
        Me.Panel3.Visible = False
        '
        'modelexternal
        '
        Me.modelexternal.Location = New System.Drawing.Point(64, 24)
        Me.modelexternal.Name = "modelexternal"
        Me.modelexternal.Size = New System.Drawing.Size(88, 16)
        Me.modelexternal.TabIndex = 3
        Me.modelexternal.Text = "False"
        Me.modelexternal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 24)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(120, 16)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "External:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'modelrawsize
        '
        Me.modelrawsize.Location = New System.Drawing.Point(64, 8)
        Me.modelrawsize.Name = "modelrawsize"
        Me.modelrawsize.Size = New System.Drawing.Size(88, 16)
        Me.modelrawsize.TabIndex = 1
        Me.modelrawsize.Text = "0"
        Me.modelrawsize.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(120, 16)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Raw Size:"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(2, 284)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(154, 8)
        Me.ProgressBar1.Step = 1
        Me.ProgressBar1.TabIndex = 22
        '
        'SaveFileDialog2
        '
        Me.SaveFileDialog2.Filter = "Obj File (*.obj)|*.obj"
        '
        'SaveFileDialog3
        '
        Me.SaveFileDialog3.Filter = "Txt File (*.txt)|*.txt"
        '
        'modelPanel
        '
        Me.modelPanel.BackColor = System.Drawing.Color.White
        Me.modelPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.modelPanel.Controls.Add(Me.viewbutton)
        Me.modelPanel.Controls.Add(Me.exportbutton)
        Me.modelPanel.Controls.Add(Me.ListView3)
        Me.modelPanel.Location = New System.Drawing.Point(474, 4)
        Me.modelPanel.Name = "modelPanel"
        Me.modelPanel.Size = New System.Drawing.Size(436, 396)
        Me.modelPanel.TabIndex = 27
        Me.modelPanel.Visible = False
        '
        'viewbutton
        '
        Me.viewbutton.BackColor = System.Drawing.Color.White
        Me.viewbutton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.viewbutton.Location = New System.Drawing.Point(4, 6)
        Me.viewbutton.Name = "viewbutton"
        Me.viewbutton.Size = New System.Drawing.Size(78, 22)
        Me.viewbutton.TabIndex = 28
        Me.viewbutton.Text = "View"
        '
        'exportbutton
        '
        Me.exportbutton.BackColor = System.Drawing.Color.White
        Me.exportbutton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.exportbutton.Location = New System.Drawing.Point(256, 6)
        Me.exportbutton.Name = "exportbutton"
        Me.exportbutton.Size = New System.Drawing.Size(76, 22)
        Me.exportbutton.TabIndex = 27
        Me.exportbutton.Text = "Export"
        '
        'ListView3
        '
        Me.ListView3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ListView3.LabelWrap = False
        Me.ListView3.Location = New System.Drawing.Point(334, 4)
        Me.ListView3.Name = "ListView3"
        Me.ListView3.Size = New System.Drawing.Size(96, 388)
        Me.ListView3.TabIndex = 26
        Me.ListView3.View = System.Windows.Forms.View.List
        '
        'scnrpanel
        '
        Me.scnrpanel.AutoScroll = True
        Me.scnrpanel.BackColor = System.Drawing.Color.White
        Me.scnrpanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.scnrpanel.Location = New System.Drawing.Point(474, 4)
        Me.scnrpanel.Name = "scnrpanel"
        Me.scnrpanel.Size = New System.Drawing.Size(432, 396)
        Me.scnrpanel.TabIndex = 29
        Me.scnrpanel.Visible = False
        '
        'savepluginbutton
        '
        Me.savepluginbutton.BackColor = System.Drawing.SystemColors.Highlight
        Me.savepluginbutton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.savepluginbutton.Location = New System.Drawing.Point(12, 390)
        Me.savepluginbutton.Name = "savepluginbutton"
        Me.savepluginbutton.Size = New System.Drawing.Size(124, 24)
        Me.savepluginbutton.TabIndex = 31
        Me.savepluginbutton.Text = "Save Changes"
        Me.savepluginbutton.Visible = False
        '
        'rawdata
        '
        Me.rawdata.BackColor = System.Drawing.Color.White
        Me.rawdata.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.rawdata.Location = New System.Drawing.Point(6, 378)
        Me.rawdata.Name = "rawdata"
        Me.rawdata.Size = New System.Drawing.Size(96, 22)
        Me.rawdata.TabIndex = 32
        Me.rawdata.Text = "Raw Data Editor"
        '
        'pluginbutton
        '
        Me.pluginbutton.BackColor = System.Drawing.Color.White
        Me.pluginbutton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.pluginbutton.Location = New System.Drawing.Point(6, 354)
        Me.pluginbutton.Name = "pluginbutton"
        Me.pluginbutton.Size = New System.Drawing.Size(96, 22)
        Me.pluginbutton.TabIndex = 33
        Me.pluginbutton.Text = "Meta Editor"
        '
        'pluginpanel
        '
        Me.pluginpanel.Location = New System.Drawing.Point(474, 4)
        Me.pluginpanel.Name = "pluginpanel"
        Me.pluginpanel.SelectedIndex = 0
        Me.pluginpanel.Size = New System.Drawing.Size(432, 362)
        Me.pluginpanel.TabIndex = 34
        Me.pluginpanel.Visible = False
        '
        'rebuildinfo
        '
        Me.rebuildinfo.Location = New System.Drawing.Point(12, 334)
        Me.rebuildinfo.Name = "rebuildinfo"
        Me.rebuildinfo.Size = New System.Drawing.Size(134, 18)
        Me.rebuildinfo.TabIndex = 35
        '
        'recursive
        '
        Me.recursive.Location = New System.Drawing.Point(8, 268)
        Me.recursive.Name = "recursive"
        Me.recursive.Size = New System.Drawing.Size(82, 14)
        Me.recursive.TabIndex = 36
        Me.recursive.Text = "recursive"
        '
        'parseit
        '
        Me.parseit.Checked = True
        Me.parseit.CheckState = System.Windows.Forms.CheckState.Checked
        Me.parseit.Location = New System.Drawing.Point(86, 268)
        Me.parseit.Name = "parseit"
        Me.parseit.Size = New System.Drawing.Size(62, 14)
        Me.parseit.TabIndex = 38
        Me.parseit.Text = "Parsed"
        '
        'findoffset
        '
        Me.findoffset.Location = New System.Drawing.Point(108, 354)
        Me.findoffset.Name = "findoffset"
        Me.findoffset.Size = New System.Drawing.Size(48, 20)
        Me.findoffset.TabIndex = 39
        Me.findoffset.Text = "0"
        '
        'findbutton
        '
        Me.findbutton.BackColor = System.Drawing.Color.White
        Me.findbutton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.findbutton.Location = New System.Drawing.Point(108, 378)
        Me.findbutton.Name = "findbutton"
        Me.findbutton.Size = New System.Drawing.Size(50, 22)
        Me.findbutton.TabIndex = 40
        Me.findbutton.Text = "Find"
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.SteelBlue
        Me.ClientSize = New System.Drawing.Size(908, 401)
        Me.Controls.Add(Me.findbutton)
        Me.Controls.Add(Me.findoffset)
        Me.Controls.Add(Me.parseit)
        Me.Controls.Add(Me.recursive)
        Me.Controls.Add(Me.rebuildinfo)
        Me.Controls.Add(Me.pluginpanel)
        Me.Controls.Add(Me.pluginbutton)
        Me.Controls.Add(Me.rawdata)
        Me.Controls.Add(Me.scnrpanel)
        Me.Controls.Add(Me.modelPanel)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.it)
        Me.Controls.Add(Me.reflex)
        Me.Controls.Add(Me.swap)
        Me.Controls.Add(Me.names)
        Me.Controls.Add(Me.tagtypes2)
        Me.Controls.Add(Me.ListView1)
        Me.Controls.Add(Me.loneid)
        Me.Controls.Add(Me.dependency)
        Me.Controls.Add(Me.injectmetabutton)
        Me.Controls.Add(Me.savemetabutton)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.TreeView1)
        Me.Controls.Add(Me.savepluginbutton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.Menu = Me.MainMenu1
        Me.Name = "Form1"
        Me.Text = "h2x"
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.modelPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region
End Class
