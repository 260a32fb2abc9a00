' A Windows Forms window builds a Direct3D device and uploads one vertex buffer and one index
' buffer per entry of ModelData.LODName. Each upload takes the last model listed for that entry.
' Main then calls Render in a loop, drawing every buffer pair as a textured triangle strip, while
' key presses rebuild the world matrix or switch the fill mode. InitializeGraphics must succeed
' before Render draws anything, and both passes pick models through the shared ModelData.modnum.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Partial Public Class ModelViewer
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These are untyped (Object) fields. ModelX, ModelY and Zoom feed the world translation, and
    ''' Xangle and Zangle feed the yaw and pitch given to RotationYawPitchRoll.
    ''' </summary>
    Dim ModelX, ModelY, Zoom, Zangle, Xangle, CameraX, CameraY, CameraZ
    Dim meshX As Mesh = Nothing

    Dim device As Device = Nothing
    ''' <summary>
    ''' The same loop index i selects an entry here, in the index buffer array and in ModelData.LOD,
    ''' so buffer pair i always belongs to LOD entry i.
    ''' </summary>
    Dim vertexBuffer As VertexBuffer() = Nothing
    Dim indexBuffer As IndexBuffer() = Nothing
    ''' <summary>
    ''' Render alternates between these two textures from one model to the next.
    ''' </summary>
    Dim MoonTexture As Texture() = Nothing

    'class initializer
    Public Sub New()
        Me.ClientSize = New System.Drawing.Size(500, 500)
        Me.Text = ""
    End Sub


    Public Function InitializeGraphics() As Boolean
        Try
            Dim presentParams As New PresentParameters()

            presentParams.Windowed = True
            presentParams.SwapEffect = SwapEffect.Discard
            ' Immediate presentation does not wait for vertical sync, so the loop in Main redraws
            ' as fast as it can.
            presentParams.PresentationInterval = PresentInterval.Immediate
            ' FpuPreserve stops Direct3D from lowering floating-point precision for the rest of
            ' the program.
            device = New Device(0, DeviceType.Hardware, Me, CreateFlags.SoftwareVertexProcessing Or CreateFlags.FpuPreserve, presentParams)
            ' This is called directly rather than as an event handler, so the new device is passed
            ' as sender.
            OnCreateDevice(device, Nothing)


            device.VertexFormat = CustomVertex.PositionTextured.Format

            device.RenderState.Lighting = False
            device.RenderState.FillMode = FillMode.WireFrame
            ' Triangles whose vertices appear counterclockwise on screen are not drawn.
            device.RenderState.CullMode = Cull.CounterClockwise

            ' A 45-degree vertical field of view is used, and geometry closer than 1 or farther
            ' than 100 units is clipped.
            device.Transform.Projection = Matrix.PerspectiveFovLH(Math.PI / 4, 1.1F, 1.0F, 100.0F)

            ' ReDim with upper bound 1 gives two slots, 0 and 1, and both are loaded from the same
            ' file.
            ReDim MoonTexture(1)
            MoonTexture(0) = TextureLoader.FromFile(device, Application.StartupPath & "\moonTexture.jpg")
            MoonTexture(1) = TextureLoader.FromFile(device, Application.StartupPath & "\moonTexture.jpg")

            Return True
        Catch e As DirectXException
            Return False
        End Try
    End Function 'InitializeGraphics

    Public Sub OnCreateDevice(ByVal sender As Object, ByVal e As EventArgs)
        Dim dev As Device = CType(sender, Device)
        Dim i, j

        dev.BeginScene()
        ' An upper bound of 20 gives slots 0 to 20, which covers up to 21 LOD names.
        ReDim vertexBuffer(20)
        ReDim indexBuffer(20)


        For i = 0 To ModelData.LODName.Length - 1


            ' If LODCount(i) is 3, the model used is LOD(i)(2). It is stored in the shared
            ' ModelData.modnum, which the following lines read.
            ModelData.modnum = ModelData.LOD(i)(ModelData.LODCount(i) - 1)
            vertexBuffer(i) = New VertexBuffer(GetType(Microsoft.DirectX.Direct3D.CustomVertex.PositionTextured), ModelData.VerticeCount(ModelData.modnum), device, Usage.WriteOnly, CustomVertex.PositionTextured.Format, Pool.Managed)
            indexBuffer(i) = New IndexBuffer(GetType(Short), ModelData.IndiceCount(ModelData.modnum), device, Usage.WriteOnly, Pool.Managed)

            ' This one-element array carries the element count to Lock, which then returns a typed
            ' array of that length.
            Dim dataArray() As Integer = New Integer(0) {}
            dataArray(0) = ModelData.VerticeCount(ModelData.modnum)


            Dim vertexes() As Microsoft.DirectX.Direct3D.CustomVertex.PositionTextured
            vertexes = vertexBuffer(i).Lock(0, GetType(Microsoft.DirectX.Direct3D.CustomVertex.PositionTextured), LockFlags.None, dataArray)

            For j = 0 To ModelData.VerticeCount(ModelData.modnum) - 1

                vertexes(j).X = ModelData.xyz.X(ModelData.modnum)(j)
                vertexes(j).Y = ModelData.xyz.Y(ModelData.modnum)(j)
                vertexes(j).Z = ModelData.xyz.Z(ModelData.modnum)(j)
                vertexes(j).Tu = ModelData.xyz.U(ModelData.modnum)(j)
                vertexes(j).Tv = ModelData.xyz.V(ModelData.modnum)(j)

            Next
            ' The buffer must be unlocked before the device can draw from it.
            vertexBuffer(i).Unlock()


            dataArray(0) = ModelData.IndiceCount(ModelData.modnum)

            Dim Indicies() As Short
            Indicies = indexBuffer(i).Lock(0, GetType(Short), LockFlags.NoSystemLock, dataArray)

            For j = 0 To ModelData.IndiceCount(ModelData.modnum) - 1
                Indicies(j) = ModelData.Indices(ModelData.modnum)(j)
            Next

            indexBuffer(i).Unlock()
        Next
        device.EndScene()

        device.Present()

    End Sub

    Private Sub Render()

        If device Is Nothing Then
            Return
        End If

        device.BeginScene()

        ' Only the render target is cleared, to black, because no depth buffer was requested.
        device.Clear(ClearFlags.Target, System.Drawing.Color.FromArgb(0, 0, 0, 0), 1.0F, 0)

        Dim i
        Dim j = 0

        For i = 0 To ModelData.LODName.Length - 1

            ' The model number is recomputed exactly as in OnCreateDevice, so the vertex and index
            ' counts match buffer pair i.
            ModelData.modnum = ModelData.LOD(i)(ModelData.LODCount(i) - 1)
            device.SetStreamSource(0, vertexBuffer(i), 0)
            device.Indices = indexBuffer(i)

            ' j goes 0, 1, 0, 1, so model 0 gets texture 0, model 1 gets texture 1 and model 2
            ' gets texture 0 again.
            device.SetTexture(0, MoonTexture(j))
            j = j + 1
            If j > 1 Then j = 0

            ' c limits the vertex range that the strip's indices may reference, from 0 to c - 1.
            Dim c = ModelData.VerticeCount(ModelData.modnum)
            ' A strip of n indices holds n - 2 triangles.
            device.DrawIndexedPrimitives(PrimitiveType.TriangleStrip, 0, 0, c, 0, ModelData.IndiceCount(ModelData.modnum) - 2)
        Next

        device.EndScene()

        device.Present()

    End Sub

    ''' <summary>
    ''' This is left empty so that the form does no painting of its own; all drawing happens in the
    ''' loop in Main.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
    End Sub 'OnPaint

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
    End Sub 'OnKeyPress

    Public Shared Sub Main()
        Dim frm As New ModelViewer()
        If Not frm.InitializeGraphics() Then
            MessageBox.Show("Could not initialize Direct3D. This tutorial will exit.")
        Else
            frm.Show()
            ' Each pass draws a frame, then DoEvents handles window messages such as key presses.
            ' The loop ends once the form is closed and Created turns False.
            While frm.Created
                frm.Render()
                Application.DoEvents()
            End While
        End If
    End Sub 'Main

    Private Sub ModelViewer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub SetupLights()
        Dim mtrl As New Material()
        mtrl.Ambient = Color.FromArgb(0, 255, 255, 255)
        mtrl.Diffuse = Color.FromArgb(0, 255, 255, 255)
        mtrl.SpecularSharpness = 1.2

        device.Material = mtrl
        device.RenderState.Ambient = Color.White
    End Sub

    ''' <summary>
    ''' Each movement key changes one value by 0.2 and rebuilds the world matrix as rotation
    ''' followed by translation, so the model turns about its own origin and then moves. For
    ''' example, pressing A from ModelX = 0 shifts it to x = -0.2.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            Me.Close()
            Exit Sub
        ElseIf e.KeyCode = Keys.A Then
            ModelX = ModelX - 0.2F
            device.Transform.World = Matrix.RotationYawPitchRoll(Xangle, Zangle, 0)
            device.Transform.World = Matrix.Multiply(device.Transform.World, Matrix.Translation(New Microsoft.DirectX.Vector3(ModelX, ModelY, Zoom)))
            Exit Sub
        ElseIf e.KeyCode = Keys.D Then
            ModelX = ModelX + 0.2F
            device.Transform.World = Matrix.RotationYawPitchRoll(Xangle, Zangle, 0)
            device.Transform.World = Matrix.Multiply(device.Transform.World, Matrix.Translation(New Microsoft.DirectX.Vector3(ModelX, ModelY, Zoom)))
            Exit Sub
        ElseIf e.KeyCode = Keys.W Then
            ModelY = ModelY - 0.2F
            device.Transform.World = Matrix.RotationYawPitchRoll(Xangle, Zangle, 0)
            device.Transform.World = Matrix.Multiply(device.Transform.World, Matrix.Translation(New Microsoft.DirectX.Vector3(ModelX, ModelY, Zoom)))
            Exit Sub
        ElseIf e.KeyCode = Keys.S Then
            ModelY = ModelY + 0.2F
            device.Transform.World = Matrix.RotationYawPitchRoll(Xangle, Zangle, 0)
            device.Transform.World = Matrix.Multiply(device.Transform.World, Matrix.Translation(New Microsoft.DirectX.Vector3(ModelX, ModelY, Zoom)))
            Exit Sub
        ElseIf e.KeyCode = Keys.Z Then
            Zoom = Zoom - 0.2F
            device.Transform.World = Matrix.RotationYawPitchRoll(Xangle, Zangle, 0)
            device.Transform.World = Matrix.Multiply(device.Transform.World, Matrix.Translation(New Microsoft.DirectX.Vector3(ModelX, ModelY, Zoom)))
            Exit Sub
        ElseIf e.KeyCode = Keys.X Then
            Zoom = Zoom + 0.2F
            device.Transform.World = Matrix.RotationYawPitchRoll(Xangle, Zangle, 0)
            device.Transform.World = Matrix.Multiply(device.Transform.World, Matrix.Translation(New Microsoft.DirectX.Vector3(ModelX, ModelY, Zoom)))
            Exit Sub
        ElseIf e.KeyCode = Keys.Space Then
            ' Space raises the pitch by 0.1 per press and resets it to 0 once it passes 360.
            Zangle = Zangle + 0.1F
            If Zangle > 360 Then
                Zangle = 0
            End If
            device.Transform.World = Matrix.RotationYawPitchRoll(Xangle, Zangle, 0)
            device.Transform.World = Matrix.Multiply(device.Transform.World, Matrix.Translation(New Microsoft.DirectX.Vector3(ModelX, ModelY, Zoom)))
            Exit Sub
        ElseIf e.KeyCode = Keys.ControlKey Then
            ' Ctrl raises the yaw by 0.2 per press, with the same reset past 360.
            Xangle = Xangle + 0.2F
            If Xangle > 360 Then
                Xangle = 0
            End If
            device.Transform.World = Matrix.RotationYawPitchRoll(Xangle, Zangle, 0)
            device.Transform.World = Matrix.Multiply(device.Transform.World, Matrix.Translation(New Microsoft.DirectX.Vector3(ModelX, ModelY, Zoom)))
            Exit Sub
        ElseIf e.KeyCode = Keys.Tab Then
            ' Tab switches between wireframe and solid fill, and any other key is ignored.
            If device.RenderState.FillMode = FillMode.WireFrame Then
                device.RenderState.FillMode = FillMode.Solid
            Else
                device.RenderState.FillMode = FillMode.WireFrame
            End If
        End If
    End Sub

End Class
