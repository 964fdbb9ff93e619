' Stand-in for Managed DirectX 9 (Microsoft.DirectX.Direct3D, the D3DX meshes), real: reads text .x
' files, repacks vertices into another layout, and computes adjacency and normals from the data.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace Microsoft.DirectX.Direct3D

Public Enum DeclarationType
    Float2
    Float3
    Color
End Enum

Public Enum DeclarationMethod
    [Default]
End Enum

Public Enum DeclarationUsage
    Position
    Normal
    TextureCoordinate
    Tangent
    BiNormal
    Color
End Enum

Public Enum MeshFlags
    Managed
End Enum

Public Enum LockFlags
    None
End Enum

Public Structure VertexElement
    Public Stream, Offset As Short
    Public DeclarationType As DeclarationType
    Public DeclarationMethod As DeclarationMethod
    Public DeclarationUsage As DeclarationUsage
    Public UsageIndex As Byte
    ' Stream 255 closes a declaration.
    Public Shared ReadOnly VertexDeclarationEnd As New VertexElement(255, 0, 0, 0, 0, 0)

    Public Sub New(stream As Short, offset As Short, tipo As DeclarationType, metodo As DeclarationMethod, uso As DeclarationUsage, indice As Byte)
        Me.Stream = stream : Me.Offset = offset : DeclarationType = tipo
        DeclarationMethod = metodo : DeclarationUsage = uso : UsageIndex = indice
    End Sub
End Structure

''' <summary>
''' Only the texture name here; the ExtendedMaterial of Direct3D also carries the material's
''' colours.
''' </summary>
Public Structure ExtendedMaterial
    Public TextureFilename As String
End Structure

' Vertex or index data: Lock hands a typed copy, and Unlock writes that copy back.
Public MustInherit Class Resource
    Friend dati As Byte()
    Private copia As Array
    Private inizio, lunghezza As Integer

    Public Function Lock(offset As Integer, tipo As Type, flags As LockFlags, ParamArray ranks As Integer()) As Array
        copia = Array.CreateInstance(tipo, ranks(0))
        inizio = offset
        lunghezza = ranks(0) * Marshal.SizeOf(tipo)
        copiaDati(True)
        Return copia
    End Function

    Public Sub Unlock()
        copiaDati(False)
    End Sub

    Private Sub copiaDati(versoCopia As Boolean)
        Dim h As GCHandle = GCHandle.Alloc(copia, GCHandleType.Pinned)
        If versoCopia Then Marshal.Copy(dati, inizio, h.AddrOfPinnedObject, lunghezza) Else Marshal.Copy(h.AddrOfPinnedObject, dati, inizio, lunghezza)
        h.Free()
    End Sub
End Class

Public Class VertexBuffer
    Inherits Resource
End Class

Public Class IndexBuffer
    Inherits Resource
End Class

Public Class Mesh
    Public ReadOnly VertexBuffer As New VertexBuffer
    Public ReadOnly IndexBuffer As New IndexBuffer
    Public ReadOnly Property Declaration As VertexElement()
    Public ReadOnly Property NumberVertices As Integer
    Public ReadOnly Property NumberFaces As Integer
    Private passo As Integer

    Private Sub New(dichiarazione As VertexElement(), vertici As Integer, indici As Short())
        Declaration = dichiarazione
        NumberVertices = vertici
        NumberFaces = indici.Length \ 3
        For Each e As VertexElement In dichiarazione
            If e.Stream <> 255 Then passo = Math.Max(passo, e.Offset + dimensione(e.DeclarationType))
        Next
        VertexBuffer.dati = New Byte(vertici * passo - 1) {}
        IndexBuffer.dati = New Byte(indici.Length * 2 - 1) {}
        Buffer.BlockCopy(indici, 0, IndexBuffer.dati, 0, indici.Length * 2)
    End Sub

    ' The bytes of Float2, Float3 and Color.
    Private Shared Function dimensione(tipo As DeclarationType) As Integer
        Return {8, 12, 4}(tipo)
    End Function

    ' The offset of an element in this mesh's layout, or -1.
    Private Function offsetDi(uso As DeclarationUsage, indice As Byte) As Integer
        For Each e As VertexElement In Declaration
            If e.Stream <> 255 AndAlso e.DeclarationUsage = uso AndAlso e.UsageIndex = indice Then Return e.Offset
        Next
        Return -1
    End Function

    Private Function indici() As Short()
        Dim s(NumberFaces * 3 - 1) As Short
        Buffer.BlockCopy(IndexBuffer.dati, 0, s, 0, s.Length * 2)
        Return s
    End Function

    Private Function leggi(vertice As Integer, offset As Integer) As Vector3
        Dim f(2) As Single
        Buffer.BlockCopy(VertexBuffer.dati, vertice * passo + offset, f, 0, 12)
        Return New Vector3(f(0), f(1), f(2))
    End Function

    ''' <summary>
    ''' Draws nothing, unlike Direct3D, which renders the faces of that subset.
    ''' </summary>
    Public Sub DrawSubset(subset As Integer)
    End Sub

    ' Each element of the new layout takes the data of the element with the same usage and index.
    Public Function Clone(flags As MeshFlags, dichiarazione As VertexElement(), device As Device) As Mesh
        Dim c As New Mesh(dichiarazione, NumberVertices, indici())
        For Each e As VertexElement In dichiarazione
            Dim o As Integer = offsetDi(e.DeclarationUsage, e.UsageIndex)
            If e.Stream = 255 OrElse o < 0 Then Continue For
            For i As Integer = 0 To NumberVertices - 1
                Buffer.BlockCopy(VertexBuffer.dati, i * passo + o, c.VertexBuffer.dati, i * c.passo + e.Offset, dimensione(e.DeclarationType))
            Next
        Next
        Return c
    End Function

    ' For each edge of each face, the face that runs along it the other way, or -1.
    Public Sub GenerateAdjacency(epsilon As Single, adiacenza As Integer())
        Dim ind As Short() = indici()
        Dim p As Integer = offsetDi(DeclarationUsage.Position, 0)
        ' The corner that starts edge e (s = 0) or ends it (s = 1).
        Dim capo = Function(e As Integer, s As Integer) leggi(ind(e - e Mod 3 + (e + s) Mod 3), p)
        Dim vicini = Function(a As Vector3, b As Vector3) Vector3.Dot(a - b, a - b) <= epsilon * epsilon
        For a As Integer = 0 To ind.Length - 1
            adiacenza(a) = -1
            For b As Integer = 0 To ind.Length - 1
                If a \ 3 = b \ 3 Then Continue For
                If vicini(capo(a, 0), capo(b, 1)) AndAlso vicini(capo(a, 1), capo(b, 0)) OrElse
                    vicini(capo(a, 0), capo(b, 0)) AndAlso vicini(capo(a, 1), capo(b, 1)) Then adiacenza(a) = b \ 3
            Next
        Next
    End Sub

    ' Each vertex gets the normalised sum of the normals of its faces, wound clockwise.
    Public Sub ComputeNormals(adiacenza As Integer())
        Dim ind As Short() = indici()
        Dim p As Integer = offsetDi(DeclarationUsage.Position, 0)
        Dim somma(NumberVertices - 1) As Vector3
        For f As Integer = 0 To ind.Length - 1 Step 3
            Dim a As Vector3 = leggi(ind(f), p)
            Dim n As Vector3 = Vector3.Cross(leggi(ind(f + 1), p) - a, leggi(ind(f + 2), p) - a)
            n.Normalize()
            For k As Integer = 0 To 2
                somma(ind(f + k)) += n
            Next
        Next
        Dim o As Integer = offsetDi(DeclarationUsage.Normal, 0)
        For i As Integer = 0 To somma.Length - 1
            somma(i).Normalize()
            Buffer.BlockCopy(New Single() {somma(i).X, somma(i).Y, somma(i).Z}, 0, VertexBuffer.dati, i * passo + o, 12)
        Next
    End Sub

    ' Reads the first Mesh of a text .x file, with its MeshNormals, MeshTextureCoords and the
    ' Materials of its MeshMaterialList, into position, normal and texture coordinates.
    Public Shared Function FromFile(file As String, flags As MeshFlags, device As Device, ByRef materials As ExtendedMaterial()) As Mesh
        ' No per-face material is kept here, while D3DX fills the attribute buffer from the
        ' MeshMaterialList so that each subset holds one material's faces.
        Dim testo As String = IO.File.ReadAllText(file)
        Dim x As Single() = numeri(testo, "\bMesh\b[^{]*\{([^{}]*)")
        Dim nv As Integer = CInt(x(0))
        Dim facce As List(Of Integer()) = leggiFacce(x, 1 + nv * 3)
        Dim triangoli As New List(Of Short)
        For Each f As Integer() In facce
            For k As Integer = 1 To f.Length - 2
                triangoli.AddRange(New Short() {f(0), f(k), f(k + 1)})
            Next
        Next
        Dim m As New Mesh({New VertexElement(0, 0, DeclarationType.Float3, 0, DeclarationUsage.Position, 0),
            New VertexElement(0, 12, DeclarationType.Float3, 0, DeclarationUsage.Normal, 0),
            New VertexElement(0, 24, DeclarationType.Float2, 0, DeclarationUsage.TextureCoordinate, 0),
            VertexElement.VertexDeclarationEnd}, nv, triangoli.ToArray())
        Dim v(nv * 8 - 1) As Single
        Dim uv As Single() = numeri(testo, "MeshTextureCoords[^{]*\{([^}]*)")
        For i As Integer = 0 To nv * 3 - 1
            v((i \ 3) * 8 + i Mod 3) = x(1 + i)
            If uv.Length > 0 AndAlso i < nv * 2 Then v((i \ 2) * 8 + 6 + i Mod 2) = uv(1 + i)
        Next
        ' Each corner of a face names its normal.
        Dim n As Single() = numeri(testo, "MeshNormals[^{]*\{([^}]*)")
        If n.Length > 0 Then
            Dim facceN As List(Of Integer()) = leggiFacce(n, 1 + CInt(n(0)) * 3)
            For f As Integer = 0 To facce.Count - 1
                For k As Integer = 0 To facce(f).Length * 3 - 1
                    v(facce(f)(k \ 3) * 8 + 3 + k Mod 3) = n(1 + facceN(f)(k \ 3) * 3 + k Mod 3)
                Next
            Next
        End If
        Buffer.BlockCopy(v, 0, m.VertexBuffer.dati, 0, v.Length * 4)
        Dim lista As Integer = testo.IndexOf("MeshMaterialList")
        materials = (From c As Match In Regex.Matches(If(lista < 0, "", testo.Substring(lista)), "Material\b[^{]*\{[^{}]*(?:TextureFilename\s*\{\s*""([^""]*))?")
                     Select New ExtendedMaterial With {.TextureFilename = c.Groups(1).Value}).ToArray()
        Return m
    End Function

    ' The numbers in the first group of the first match.
    Private Shared Function numeri(testo As String, blocco As String) As Single()
        Return (From c As Match In Regex.Matches(Regex.Match(testo, blocco).Groups(1).Value, "(?<![\w.])-?[\d.]+(?:[eE][-+]?\d+)?")
                Select Single.Parse(c.Value, CultureInfo.InvariantCulture)).ToArray()
    End Function

    ' A face list: the count, then for each face its corner count and corners.
    Private Shared Function leggiFacce(numeri As Single(), p As Integer) As List(Of Integer())
        Dim facce As New List(Of Integer())
        For f As Integer = 1 To CInt(numeri(p))
            Dim n As Integer = CInt(numeri(p + 1))
            facce.Add(Array.ConvertAll(numeri.Skip(p + 2).Take(n).ToArray(), Function(s) CInt(s)))
            p += n + 1
        Next
        Return facce
    End Function
End Class

End Namespace
