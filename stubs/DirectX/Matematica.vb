' Stand-in for Managed DirectX 9 (Microsoft.DirectX): the math that the program calls, real, with
' Direct3D's conventions (row vectors, left-handed). System.Numerics does the work.
Imports Num = System.Numerics

Namespace Microsoft.DirectX

Public Structure Vector2
    Public X, Y As Single
End Structure

Public Structure Vector3
    Public X, Y, Z As Single

    Public Sub New(x As Single, y As Single, z As Single)
        Me.X = x : Me.Y = y : Me.Z = z
    End Sub

    Friend Function n() As Num.Vector3
        Return New Num.Vector3(X, Y, Z)
    End Function

    Friend Shared Function da(v As Num.Vector3) As Vector3
        Return New Vector3(v.X, v.Y, v.Z)
    End Function

    Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
        Return da(a.n + b.n)
    End Operator

    Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
        Return da(a.n - b.n)
    End Operator

    Public Shared Function Subtract(a As Vector3, b As Vector3) As Vector3
        Return a - b
    End Function

    Public Shared Function Multiply(v As Vector3, s As Single) As Vector3
        Return da(v.n * s)
    End Function

    Public Shared Function Dot(a As Vector3, b As Vector3) As Single
        Return Num.Vector3.Dot(a.n, b.n)
    End Function

    Public Shared Function Cross(a As Vector3, b As Vector3) As Vector3
        Return da(Num.Vector3.Cross(a.n, b.n))
    End Function

    ' A zero vector stays zero.
    Public Sub Normalize()
        Dim l As Single = n().Length()
        If l > 0 Then X /= l : Y /= l : Z /= l
    End Sub

    Public Sub TransformCoordinate(m As Matrix)
        Dim r As Num.Vector4 = Num.Vector4.Transform(n(), m.m)
        X = r.X / r.W : Y = r.Y / r.W : Z = r.Z / r.W
    End Sub
End Structure

Public Structure Vector4
    Public X, Y, Z, W As Single

    Public Sub New(x As Single, y As Single, z As Single, w As Single)
        Me.X = x : Me.Y = y : Me.Z = z : Me.W = w
    End Sub
End Structure

Public Structure Matrix
    ''' <summary>
    ''' Unlike the real Matrix, whose sixteen values are public fields M11 to M44, this stub keeps
    ''' them in a System.Numerics matrix that only code in the same assembly can read or set. Both
    ''' use row vectors, so Multiply(a, b) applies a first, as in Direct3D.
    ''' </summary>
    Friend m As Num.Matrix4x4

    Private Sub New(m As Num.Matrix4x4)
        Me.m = m
    End Sub

    Public Shared Function Multiply(a As Matrix, b As Matrix) As Matrix
        Return New Matrix(a.m * b.m)
    End Function

    Public Shared Function Scaling(x As Single, y As Single, z As Single) As Matrix
        Return New Matrix(Num.Matrix4x4.CreateScale(x, y, z))
    End Function

    Public Shared Function RotationX(angolo As Single) As Matrix
        Return New Matrix(Num.Matrix4x4.CreateRotationX(angolo))
    End Function

    Public Shared Function RotationY(angolo As Single) As Matrix
        Return New Matrix(Num.Matrix4x4.CreateRotationY(angolo))
    End Function

    Public Shared Function RotationZ(angolo As Single) As Matrix
        Return New Matrix(Num.Matrix4x4.CreateRotationZ(angolo))
    End Function

    Public Shared Function Translation(x As Single, y As Single, z As Single) As Matrix
        Return New Matrix(Num.Matrix4x4.CreateTranslation(x, y, z))
    End Function

    ' Depth runs from 0 at the near plane to 1 at the far one, along +Z.
    Public Shared Function PerspectiveFovLH(fovY As Single, aspetto As Single, vicino As Single, lontano As Single) As Matrix
        Dim sy As Single = CSng(1 / Math.Tan(fovY / 2))
        Dim q As Single = lontano / (lontano - vicino)
        Return New Matrix(New Num.Matrix4x4(sy / aspetto, 0, 0, 0, 0, sy, 0, 0, 0, 0, q, 1, 0, 0, -q * vicino, 0))
    End Function

    Public Shared Function LookAtLH(occhio As Vector3, bersaglio As Vector3, su As Vector3) As Matrix
        Dim z As Num.Vector3 = Num.Vector3.Normalize(bersaglio.n - occhio.n)
        Dim x As Num.Vector3 = Num.Vector3.Normalize(Num.Vector3.Cross(su.n, z))
        Dim y As Num.Vector3 = Num.Vector3.Cross(z, x)
        Dim e As Num.Vector3 = occhio.n
        Return New Matrix(New Num.Matrix4x4(x.X, y.X, z.X, 0, x.Y, y.Y, z.Y, 0, x.Z, y.Z, z.Z, 0,
            -Num.Vector3.Dot(x, e), -Num.Vector3.Dot(y, e), -Num.Vector3.Dot(z, e), 1))
    End Function
End Structure

End Namespace
