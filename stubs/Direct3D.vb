' Stand-in for Managed DirectX's Microsoft.DirectX.Direct3D namespace, a renderer that can't be
' had here: only the members that modelviewer.vb calls. The device keeps the state and buffers it
' is given, draws nothing, and refuses a draw that reads past its index buffer.
Imports System.IO
Imports System.Windows.Forms

Namespace Microsoft.DirectX.Direct3D

    Public Class InvalidCallException
        Inherits DirectXException
    End Class

    Public Enum DeviceType
        Hardware = 1
    End Enum

    <Flags()> Public Enum CreateFlags
        FpuPreserve = 2
        SoftwareVertexProcessing = 32
    End Enum

    Public Enum SwapEffect
        Discard = 1
    End Enum

    Public Enum PresentInterval
        Immediate = -2147483648
    End Enum

    Public Enum FillMode
        Point = 1
        WireFrame = 2
        Solid = 3
    End Enum

    Public Enum Cull
        None = 1
        Clockwise = 2
        CounterClockwise = 3
    End Enum

    <Flags()> Public Enum ClearFlags
        Target = 1
    End Enum

    Public Enum PrimitiveType
        TriangleStrip = 5
    End Enum

    <Flags()> Public Enum Usage
        [WriteOnly] = 8
    End Enum

    Public Enum Pool
        Managed = 1
    End Enum

    <Flags()> Public Enum LockFlags
        None = 0
        NoSystemLock = 2048
    End Enum

    <Flags()> Public Enum VertexFormats
        Position = 2
        Texture1 = 256
    End Enum

    Public Class PresentParameters
        Public Windowed As Boolean
        Public SwapEffect As SwapEffect
        Public PresentationInterval As PresentInterval
    End Class

    Public Class CustomVertex
        Public Structure PositionTextured
            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Texture1
            Public X, Y, Z, Tu, Tv As Single
        End Structure
    End Class

    Public Structure Material
        Public Ambient, Diffuse As Color
        Public SpecularSharpness As Single
    End Structure

    Public Class Mesh
    End Class

    Public Class Texture
        Friend ReadOnly Image As Bitmap

        Friend Sub New(ByVal image As Bitmap)
            Me.Image = image
        End Sub
    End Class

    Public Class TextureLoader
        ''' <summary>Decodes the image file; a missing or unreadable file throws.</summary>
        Public Shared Function FromFile(ByVal device As Device, ByVal srcFile As String) As Texture
            ' Decoding goes through System.Drawing's Bitmap, so a format GDI+ can't read, such as
            ' DDS, throws in this stub, though Managed DirectX's TextureLoader reads it.
            Using stream As New FileStream(srcFile, FileMode.Open, FileAccess.Read)
                Return New Texture(New Bitmap(stream))
            End Using
        End Function
    End Class

    ''' <summary>Holds the elements it was created for; Lock hands out that same array.</summary>
    Public Class VertexBuffer
        Private ReadOnly data As Array

        Public Sub New(ByVal typeVertexType As Type, ByVal numVerts As Integer, ByVal device As Device, ByVal usage As Usage, ByVal vertexFormat As VertexFormats, ByVal pool As Pool)
            data = Array.CreateInstance(typeVertexType, numVerts)
        End Sub

        ''' <summary>
        ''' This stub ignores offsetToLock, flags and ranks and returns the very array the buffer
        ''' holds, so writes land at once and Unlock has nothing to do. In Managed DirectX, ranks
        ''' sets the size of the returned array. IndexBuffer.Lock below does the same.
        ''' </summary>
        Public Function Lock(ByVal offsetToLock As Integer, ByVal typeLock As Type, ByVal flags As LockFlags, ByVal ParamArray ranks() As Integer) As Array
            Return data
        End Function

        Public Sub Unlock()
        End Sub
    End Class

    Public Class IndexBuffer
        Friend ReadOnly data As Array

        Public Sub New(ByVal typeIndexType As Type, ByVal numberIndices As Integer, ByVal device As Device, ByVal usage As Usage, ByVal pool As Pool)
            data = Array.CreateInstance(typeIndexType, numberIndices)
        End Sub

        Public Function Lock(ByVal offsetToLock As Integer, ByVal typeLock As Type, ByVal flags As LockFlags, ByVal ParamArray ranks() As Integer) As Array
            Return data
        End Function

        Public Sub Unlock()
        End Sub
    End Class

    Public Class RenderStates
        ''' <summary>
        ''' Lighting starts False in this stub, while a real Direct3D device starts with lighting
        ''' on.
        ''' </summary>
        Public Property Lighting As Boolean
        Public Property FillMode As FillMode = FillMode.Solid
        Public Property CullMode As Cull = Cull.CounterClockwise
        Public Property Ambient As Color
    End Class

    Public Class Transforms
        Public Property World As Matrix = Matrix.Identity
        Public Property Projection As Matrix = Matrix.Identity
    End Class

    Public Class Device
        Public ReadOnly Property RenderState As New RenderStates
        Public ReadOnly Property Transform As New Transforms
        Public Property VertexFormat As VertexFormats
        Public Property Material As Material
        Public Property Indices As IndexBuffer
        Private ReadOnly streams(15) As VertexBuffer
        Private ReadOnly textures(7) As Texture

        Public Sub New(ByVal adapter As Integer, ByVal deviceType As DeviceType, ByVal renderWindow As Control, ByVal behaviorFlags As CreateFlags, ByVal ParamArray presentationParameters() As PresentParameters)
        End Sub

        Public Sub SetStreamSource(ByVal streamNumber As Integer, ByVal streamData As VertexBuffer, ByVal offsetInBytes As Integer)
            streams(streamNumber) = streamData
        End Sub

        Public Sub SetTexture(ByVal stage As Integer, ByVal texture As Texture)
            textures(stage) = texture
        End Sub

        Public Sub BeginScene()
        End Sub

        Public Sub EndScene()
        End Sub

        Public Sub Present()
        End Sub

        Public Sub Clear(ByVal flags As ClearFlags, ByVal color As Color, ByVal zdepth As Single, ByVal stencil As Integer)
        End Sub

        ''' <summary>Draws nothing; like the real device, it refuses a strip that reads past its index buffer.</summary>
        Public Sub DrawIndexedPrimitives(ByVal primitiveType As PrimitiveType, ByVal baseVertex As Integer, ByVal minVertexIndex As Integer, ByVal numVertices As Integer, ByVal startIndex As Integer, ByVal primCount As Integer)
            If startIndex + primCount + 2 > Indices.data.Length Then Throw New InvalidCallException
        End Sub
    End Class

End Namespace
