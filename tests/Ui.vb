Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's main window under its own message loop and answers the dialogs it opens
''' the way a user would: a path typed into a file or folder dialog and confirmed, a button
''' pressed in a message box.
''' </summary>
Public Class Ui
    ''' <summary>The texts of the message boxes answered in this run, in order.</summary>
    Public Shared ReadOnly Messages As New List(Of String)
    Private Shared ReadOnly answers As New Queue(Of Object)
    Private Shared ReadOnly answered As New Dictionary(Of Form, Date)
    Private Shared failure As Exception
    Private Const Hidden = BindingFlags.Instance Or BindingFlags.NonPublic

    ''' <summary>
    ''' Shows a new main window, runs script on it once its loop runs, then closes it. What the
    ''' script throws, or a dialog no answer was queued for, fails the caller.
    ''' </summary>
    Public Shared Sub Drive(ByVal script As Action(Of h2x.Form1))
        Messages.Clear() : answers.Clear() : answered.Clear() : failure = Nothing
        Install("moonTexture.jpg")
        ' Add To Map moves the current folder into the one it reads; each run starts where the first did.
        Dim folder = Environment.CurrentDirectory
        Dim ran = False
        Dim t As New Thread(
            Sub()
                Dim form As New h2x.Form1
                Dim start As New Windows.Forms.Timer With {.Interval = 200}
                Dim answerer As New Windows.Forms.Timer With {.Interval = 50}
                AddHandler start.Tick,
                    Sub()
                        start.Stop()
                        ran = True
                        Try
                            script(form)
                            If answers.Count > 0 Then Throw New Exception(answers.Count & " dialog answers left unused")
                        Catch ex As Exception
                            If failure Is Nothing Then failure = ex
                        End Try
                        answerer.Stop()
                        ' A tool that failed midway may leave the window disabled, which Mono won't close.
                        form.Enabled = True
                        form.Close()
                    End Sub
                AddHandler answerer.Tick, AddressOf Answer
                start.Start()
                answerer.Start()
                Application.Run(form)
            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        If Not t.Join(TimeSpan.FromMinutes(2)) Then Throw New TimeoutException("the main window did not close")
        Environment.CurrentDirectory = folder
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
        If Not ran Then Throw New Exception("the main window closed before the script ran")
    End Sub

    ''' <summary>
    ''' Queues the answers to the next dialogs, in order: a path for a file or folder dialog, a
    ''' DialogResult for a message box.
    ''' </summary>
    Public Shared Sub Expect(ByVal ParamArray replies() As Object)
        For Each r In replies
            answers.Enqueue(r)
        Next
    End Sub

    ''' <summary>Runs what a user does in another window, once the window's loop runs.</summary>
    Public Shared Sub Later(ByVal action As Action)
        Dim t As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler t.Tick,
            Sub()
                t.Stop()
                Try
                    action()
                Catch ex As Exception
                    If failure Is Nothing Then failure = ex
                    For Each f In Application.OpenForms.Cast(Of Form).ToList()
                        f.Close()
                    Next
                End Try
            End Sub
        t.Start()
    End Sub

    ''' <summary>
    ''' The program finds its texture and plugins beside the running exe, which under the test
    ''' runner is the runner's own: a file of the program's output goes there, as an install would
    ''' put it.
    ''' </summary>
    Public Shared Sub Install(ByVal file As String)
        Dim target = Path.Combine(Application.StartupPath, file)
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), target, True)
    End Sub

    ''' <summary>Posts a key press to the window, as the keyboard does.</summary>
    Public Shared Sub Press(ByVal window As Form, ByVal key As Keys)
        Dim xplat = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUI")
        Dim post = xplat.GetMethods(BindingFlags.Static Or BindingFlags.NonPublic).First(Function(x) x.Name = "PostMessage" And x.GetParameters().Length = 4)
        Dim msg = post.GetParameters()(1).ParameterType
        post.Invoke(Nothing, {window.Handle, [Enum].ToObject(msg, &H100), New IntPtr(key), IntPtr.Zero})
    End Sub

    ''' <summary>Opens the map through File > Open, answering its file dialog.</summary>
    Public Shared Sub Open(ByVal f As h2x.Form1, ByVal m As TestMap)
        Expect(m.Path)
        f.Open.PerformClick()
    End Sub

    ''' <summary>Selects tag i of the test map in the tree, as a click on its node does.</summary>
    Public Shared Sub SelectTag(ByVal f As h2x.Form1, ByVal i As Integer)
        For Each group As TreeNode In f.TreeView1.Nodes
            If group.Text.StartsWith(TestMap.Tags(i, 0) & " - ") Then
                For Each node As TreeNode In group.Nodes
                    If node.Text = TestMap.Tags(i, 1) Then f.TreeView1.SelectedNode = node : Exit Sub
                Next
            End If
        Next
        Throw New Exception("no node for tag " & i)
    End Sub

    ''' <summary>The rows ListView1 shows.</summary>
    Public Shared Function Rows(ByVal f As h2x.Form1) As List(Of String)
        Dim r As New List(Of String)
        For Each row As ListViewItem In f.ListView1.Items
            r.Add(row.Text)
        Next
        Return r
    End Function

    Private Shared Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        Dim forms As New List(Of Form)
        For Each f As Form In Application.OpenForms
            forms.Add(f)
        Next
        For Each f In forms
            Dim kind = f.GetType().Name
            If Not f.Visible Or (kind <> "MessageBoxForm" And kind <> "DialogForm") Then Continue For
            If answered.ContainsKey(f) AndAlso Date.Now < answered(f).AddSeconds(1) Then Continue For
            If kind = "MessageBoxForm" AndAlso Not CBool(Field(f, "buttons_placed")) Then Continue For
            Try
                Dim text = If(kind = "MessageBoxForm", CStr(Field(f, "msgbox_text")), f.Text)
                If answers.Count = 0 Then Throw New Exception("unexpected dialog: " & text)
                Dim reply = answers.Dequeue()
                answered(f) = Date.Now
                If kind = "MessageBoxForm" Then
                    Messages.Add(text)
                    For Each b As Button In Field(f, "buttons")
                        If b IsNot Nothing AndAlso b.Text.Replace("&", "") = reply.ToString() Then Click(b) : Exit Try
                    Next
                    Throw New Exception("no " & reply.ToString() & " button in: " & text)
                End If
                Dim owner = Field(f, "owner")
                If TypeOf owner Is FolderBrowserDialog Then
                    owner.GetType().GetField("selectedPath", Hidden).SetValue(owner, CStr(reply))
                    Click(Field(owner, "okButton"))
                Else
                    Dim files As ListView = Field(owner, "mwfFileView", GetType(FileDialog))
                    files.SelectedItems.Clear()
                    CType(Field(owner, "fileNameComboBox", GetType(FileDialog)), ComboBox).Text = CStr(reply)
                    Click(Field(owner, "openSaveButton", GetType(FileDialog)))
                End If
            Catch ex As Exception
                If failure Is Nothing Then failure = ex
                f.DialogResult = DialogResult.Cancel
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Presses the button once this tick is over, so that a dialog the press opens is answered
    ''' by a later tick.
    ''' </summary>
    Private Shared Sub Click(ByVal b As Button)
        b.BeginInvoke(New Action(AddressOf b.PerformClick))
    End Sub

    Private Shared Function Field(ByVal o As Object, ByVal name As String, Optional ByVal declaring As Type = Nothing) As Object
        Dim t = If(declaring, o.GetType())
        Do Until t.GetField(name, Hidden) IsNot Nothing
            t = t.BaseType
        Loop
        Return t.GetField(name, Hidden).GetValue(o)
    End Function
End Class
