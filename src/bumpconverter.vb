Imports Microsoft.DirectX.Direct3D
Imports mdx9a
Imports Microsoft.DirectX
Imports System.Runtime.InteropServices

Imports System
Imports System.Drawing

''' <summary>
''' handles automatic computation of tangent vectors.
''' </summary>
Public Class bumpConverter

    ''' <summary>
    ''' computes tangent and 
    ''' binormal vectors for the
    ''' passed bump data mesh.
    ''' </summary>
    ''' <param name="oggetto">the mesh to process.</param>
    Public Shared Sub ComputeTangentsAndBinormals(ByRef oggetto As Mesh)
        'declaration to use for bump-mapping.
        Dim theBumpFVF As VertexDeclaration = BumpVertexD()
        ' Clone the mesh to make room for the tangent and binormal vectors
        oggetto = oggetto.Clone(MeshFlags.Managed, theBumpFVF.GetDeclaration, device)

        ' this method relies on adjacency information to determine
        ' the vertices that need to be rewritten at uv discontinuities.
        Dim adjacencia(oggetto.NumberFaces * 3) As Integer
        ' Vertices closer than 0.01 are treated as shared when building adjacency.
        oggetto.GenerateAdjacency(0.01, adjacencia)
        ' ComputeNormals ensures we have proper normal data, though
        ' this could be read from the content file instead.
        oggetto.ComputeNormals(adjacencia)


        Dim bumpData As bumpVertex()
        Dim tangentVector As Vector3()
        Dim binormalVector As Vector3()

        Dim verticiN As Integer = oggetto.NumberVertices
        Dim triangoliN As Integer = oggetto.NumberFaces * 3

        ReDim tangentVector(verticiN)
        ReDim binormalVector(verticiN)
        ' the index array allows us to reference the 3 verts of each triangle.
        Dim indexA As Short()
        indexA = getIndexArray(oggetto)
        ' Obtain exclusive access to the vertex data so we can manipulate it.
        bumpData = getBumpArray(oggetto)

        ' for each tri index, get the vert indexs, and use them to grab the proper vert data.
        ' note we increment by 3 as there are 3 vertices per triangle in the index data
        For a As Integer = 0 To (triangoliN - 3) Step 3
            ' Each triangle adds a tangent to all three of its vertices, so a vertex shared by
            ' four triangles sums four unit vectors before it is normalized below.
            Dim a1 As Short = indexA(a + 0) ' index of first vert in tri
            Dim a2 As Short = indexA(a + 1) ' index of second vert in tri
            Dim a3 As Short = indexA(a + 2) ' index of third vert in tri

            ' we have a triangle, and we need to get the tangent vector it defines
            ' so we pass 3 verts to the tangent routine.
            tangentVector(a1) += ComputeTangentVector(bumpData(a1), bumpData(a2), bumpData(a3))
            ' The vertex being processed always goes first, because ComputeTangentVector measures
            ' both edges from its first argument.
            tangentVector(a2) += ComputeTangentVector(bumpData(a2), bumpData(a1), bumpData(a3))
            tangentVector(a3) += ComputeTangentVector(bumpData(a3), bumpData(a1), bumpData(a2))
        Next

        ' normalize the tangent data, and compute the cross product of the normal
        ' and tangent vector to form the binormal data. cool, no?
        For i As Integer = 0 To verticiN - 1
            Dim t As Vector3 = tangentVector(i)
            ' normalize this tangent vector.
            t.Normalize()
            ' The binormal is normal x tangent, so it relies on the normals written by
            ' ComputeNormals above.
            binormalVector(i) = Vector3.Cross(bumpData(i).normal, t)
            bumpData(i).binormal = binormalVector(i)
            bumpData(i).tangent = t

            ' normal data was computed in the oggetto.ComputeNormals call above.
        Next
        ' The computed frames reach the mesh only through this write-back.
        setBumpArray(oggetto, bumpData)

    End Sub

    ''' <summary>
    ''' Builds the tangent at vertexA from its two edges, both flattened into vertexA's tangent
    ''' plane and weighted by the UV deltas.
    ''' </summary>
    Private Shared Function ComputeTangentVector(ByVal vertexA As bumpVertex, ByVal vertexB As bumpVertex, ByVal vertexC As bumpVertex) As Vector3
        ' fetc some intermedite values from the normal/coord/tex arrays.
        Dim spigolo1 As Vector3 = Vector3.Subtract(vertexB.position, vertexA.position)
        Dim spigolo2 As Vector3 = Vector3.Subtract(vertexC.position, vertexA.position)
        Dim normale As Vector3 = vertexA.normal
        ' Removes the normal component: with normal (0,1,0), edge (1,2,0) becomes (1,0,0).
        Dim tangenteN1 As Vector3 = Vector3.Subtract(spigolo1, Vector3.Multiply(normale, Vector3.Dot(normale, spigolo1)))
        Dim tangenteN2 As Vector3 = Vector3.Subtract(spigolo2, Vector3.Multiply(normale, Vector3.Dot(normale, spigolo2)))

        Dim U1, U2 As Single
        Dim V1, V2 As Single
        ' compute the UV deltas.
        U1 = vertexB.tex0.X - vertexA.tex0.X
        U2 = vertexC.tex0.X - vertexA.tex0.X
        V1 = vertexB.tex0.Y - vertexA.tex0.Y
        V2 = vertexC.tex0.Y - vertexA.tex0.Y
        ' U1*V2 - U2*V1 < 0 marks a mirrored UV winding, and flipping the U deltas keeps tangents
        ' on mirrored faces pointing the same way.
        If U2 * V1 > U1 * V2 Then
            U2 = -U2
            U1 = -U1
        End If


        ' compute the tangent vector. 
        Dim tangentVector As Vector3 = Vector3.Subtract(Vector3.Multiply(tangenteN1, U2), Vector3.Multiply(tangenteN2, U1))
        ' Unit length gives every triangle equal weight in the per-vertex sum.
        tangentVector.Normalize()

        Return tangentVector
    End Function

    ''' <summary>
    ''' Offsets in bytes: position 0, normal 12, color 24, tex0 28, tex1 36, tangent 44, binormal
    ''' 56, 68 per vertex. They must follow the field order of bumpVertex, and the usage indices
    ''' must match what the effect reads.
    ''' </summary>
    Public Shared Function BumpVertexD() As VertexDeclaration

        Dim elementi(7) As VertexElement
        elementi(0) = New VertexElement(0, 0, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Position, 0)

        elementi(1) = New VertexElement(0, 3 * 4, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Normal, 0)

        elementi(2) = New VertexElement(0, 6 * 4, DeclarationType.Color, DeclarationMethod.Default, DeclarationUsage.Color, 0)

        elementi(3) = New VertexElement(0, 7 * 4, DeclarationType.Float2, DeclarationMethod.Default, DeclarationUsage.TextureCoordinate, 0)

        elementi(4) = New VertexElement(0, 9 * 4, DeclarationType.Float2, DeclarationMethod.Default, DeclarationUsage.TextureCoordinate, 1)

        elementi(5) = New VertexElement(0, 11 * 4, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Tangent, 2)
        elementi(6) = New VertexElement(0, 14 * 4, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.BiNormal, 3)


        elementi(7) = VertexElement.VertexDeclarationEnd

        Return New VertexDeclaration(device, elementi)

    End Function

    Private Shared Sub setBumpArray(ByVal m As Mesh, ByVal v As bumpVertex())
        Dim V1 As VertexBuffer = m.VertexBuffer

        ' Locks exactly NumberVertices elements, so v needs at least that many entries.
        Dim arr() As bumpVertex = CType(V1.Lock(0, GetType(bumpVertex), LockFlags.None, New Integer() {m.NumberVertices}), bumpVertex())
        For i As Integer = 0 To arr.Length - 1
            arr(i) = v(i)
        Next
        V1.Unlock()
    End Sub

    Private Shared Function getBumpArray(ByVal m As Mesh) As Array
        Dim v1 As VertexBuffer = m.VertexBuffer
        ' Obtain exclusive access to the vertex data so we can manipulate it.
        Dim v2 As Array = v1.Lock(0, GetType(bumpVertex), LockFlags.None, New Integer() {m.NumberVertices})

        v1.Unlock()
        Return v2

    End Function


    ''' <summary>
    ''' Field order and sizes mirror BumpVertexD; changing either one breaks the lock and the
    ''' declaration together.
    ''' </summary>
    Public Structure bumpVertex
        Public position As Vector3
        Public normal As Vector3
        Public color As Integer
        Public tex0 As Vector2
        Public tex1 As Vector2
        Public tangent As Vector3
        Public binormal As Vector3
    End Structure
End Class
