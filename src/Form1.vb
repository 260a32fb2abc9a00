Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Every field here is WithEvents, so Handles clauses attach to whatever control the field
    ''' holds; assigning another control moves those handlers, and setting Nothing detaches them.
    ''' </summary>
    Friend WithEvents exportbutton As System.Windows.Forms.Button
    Friend WithEvents scnrpanel As System.Windows.Forms.Panel
    Friend WithEvents savepluginbutton As System.Windows.Forms.Button
    Friend WithEvents rawdata As System.Windows.Forms.Button
    Friend WithEvents pluginbutton As System.Windows.Forms.Button
    ''' <summary>
    ''' Despite its name, pluginpanel is a TabControl, so what it shows lives in TabPage children
    ''' and only the selected page is visible at a time.
    ''' </summary>
    Friend WithEvents pluginpanel As System.Windows.Forms.TabControl
    ''' <summary>
    ''' MenuItem belongs to the MainMenu and ContextMenu classes, not to MenuStrip.
    ''' </summary>
    Friend WithEvents ExtractMap As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' A FolderBrowserDialog yields a folder, not a file, and the choice is read from SelectedPath
    ''' once ShowDialog returns.
    ''' </summary>
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents RebuildMap As System.Windows.Forms.MenuItem
    Friend WithEvents rebuildinfo As System.Windows.Forms.Label
    Friend WithEvents AddToMap As System.Windows.Forms.MenuItem
    Friend WithEvents recursive As System.Windows.Forms.CheckBox
    Friend WithEvents OptionsMenu As System.Windows.Forms.MenuItem
    Friend WithEvents MakeRawInternal As System.Windows.Forms.MenuItem
    Friend WithEvents parseit As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' TextBox.Text is always a string, so an offset typed here must be parsed into a number before
    ''' it can be used.
    ''' </summary>
    Friend WithEvents findoffset As System.Windows.Forms.TextBox
    Friend WithEvents findbutton As System.Windows.Forms.Button
    ''' <summary>
    ''' A MainMenu appears on the form only after it is assigned to the form's Menu property.
    ''' </summary>
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    ''' <summary>
    ''' Because this field is named File, an unqualified File inside Form1 refers to this MenuItem,
    ''' so System.IO.File has to be written out in full within this class.
    ''' </summary>
    Friend WithEvents File As System.Windows.Forms.MenuItem
    Friend WithEvents Open As System.Windows.Forms.MenuItem
    Friend WithEvents Tools As System.Windows.Forms.MenuItem
    Friend WithEvents SignMap As System.Windows.Forms.MenuItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents signature As System.Windows.Forms.Label
    Friend WithEvents primarymagic As System.Windows.Forms.Label
    Friend WithEvents secondarymagic As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents savemetabutton As System.Windows.Forms.Button
    Friend WithEvents injectmetabutton As System.Windows.Forms.Button
    Friend WithEvents savetagbutton As System.Windows.Forms.Button
    Friend WithEvents viewbutton As System.Windows.Forms.Button
    ''' <summary>
    ''' Each SaveFileDialog keeps its own FileName and filter between showings, so separate
    ''' instances let separate save actions remember separate paths.
    ''' </summary>
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents SaveFileDialog2 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents SaveFileDialog3 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents OpenFileDialog2 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ListView3 As System.Windows.Forms.ListView

    ''' <summary>
    ''' Base Form construction runs first, then InitializeComponent; the WithEvents fields above
    ''' stay Nothing, with no handlers attached, until a control is assigned to them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#End Region

End Class
