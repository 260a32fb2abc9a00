' Stand-in for Managed DirectX's Microsoft.DirectX namespace, which can't be had here: only the
' members that modelviewer.vb calls. The vector and matrix operations compute for real.
Namespace Microsoft.DirectX

    Public Class DirectXException
        Inherits Exception
    End Class

    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(ByVal valueX As Single, ByVal valueY As Single, ByVal valueZ As Single)
            X = valueX : Y = valueY : Z = valueZ
        End Sub
    End Structure

    ''' <summary>A 4x4 row-major matrix used with row vectors, as Direct3D uses it.</summary>
    Public Structure Matrix
        Public M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44 As Single

        ''' <summary>
        ''' Identity is Friend in this stub, so code outside its assembly can't read it; Managed
        ''' DirectX's Matrix.Identity is public.
        ''' </summary>
        Friend Shared ReadOnly Property Identity() As Matrix
            Get
                Dim m As New Matrix
                m.M11 = 1 : m.M22 = 1 : m.M33 = 1 : m.M44 = 1
                Return m
            End Get
        End Property

        Private Function ToArray() As Single()
            Return New Single() {M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44}
        End Function

        Private Shared Function FromArray(ByVal a() As Single) As Matrix
            Dim m As Matrix
            m.M11 = a(0) : m.M12 = a(1) : m.M13 = a(2) : m.M14 = a(3)
            m.M21 = a(4) : m.M22 = a(5) : m.M23 = a(6) : m.M24 = a(7)
            m.M31 = a(8) : m.M32 = a(9) : m.M33 = a(10) : m.M34 = a(11)
            m.M41 = a(12) : m.M42 = a(13) : m.M43 = a(14) : m.M44 = a(15)
            Return m
        End Function

        Public Shared Function Multiply(ByVal left As Matrix, ByVal right As Matrix) As Matrix
            Dim a() As Single = left.ToArray(), b() As Single = right.ToArray(), c(15) As Single
            For r As Integer = 0 To 3
                For col As Integer = 0 To 3
                    For k As Integer = 0 To 3
                        c(r * 4 + col) += a(r * 4 + k) * b(k * 4 + col)
                    Next
                Next
            Next
            Return FromArray(c)
        End Function

        Public Shared Function Translation(ByVal v As Vector3) As Matrix
            Dim m As Matrix = Identity
            m.M41 = v.X : m.M42 = v.Y : m.M43 = v.Z
            Return m
        End Function

        ''' <summary>Roll about Z, then pitch about X, then yaw about Y.</summary>
        Public Shared Function RotationYawPitchRoll(ByVal yaw As Single, ByVal pitch As Single, ByVal roll As Single) As Matrix
            Dim z As Matrix = Identity, x As Matrix = Identity, y As Matrix = Identity
            z.M11 = Math.Cos(roll) : z.M12 = Math.Sin(roll) : z.M21 = -Math.Sin(roll) : z.M22 = Math.Cos(roll)
            x.M22 = Math.Cos(pitch) : x.M23 = Math.Sin(pitch) : x.M32 = -Math.Sin(pitch) : x.M33 = Math.Cos(pitch)
            y.M11 = Math.Cos(yaw) : y.M13 = -Math.Sin(yaw) : y.M31 = Math.Sin(yaw) : y.M33 = Math.Cos(yaw)
            Return Multiply(Multiply(z, x), y)
        End Function

        ''' <summary>Left-handed perspective projection from a vertical field of view.</summary>
        Public Shared Function PerspectiveFovLH(ByVal fieldOfViewY As Single, ByVal aspectRatio As Single, ByVal znearPlane As Single, ByVal zfarPlane As Single) As Matrix
            Dim m As New Matrix
            m.M22 = 1 / Math.Tan(fieldOfViewY / 2)
            m.M11 = m.M22 / aspectRatio
            m.M33 = zfarPlane / (zfarPlane - znearPlane)
            m.M34 = 1
            m.M43 = -znearPlane * zfarPlane / (zfarPlane - znearPlane)
            Return m
        End Function
    End Structure

End Namespace
