Imports System.Windows.Forms
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports DI = Microsoft.DirectX.DirectInput


' The program's helpers over Managed DirectX.
Public Module mdx9a

    Public device As Device
    Dim tastiera As DI.Device
    Dim mouse As DI.Device

    Public Class oggX
        Public mesh As Mesh
        ' The highest subset index: one subset a material.
        Public numX As Integer
        Public tex() As Texture
        Public bumpTex() As Texture
    End Class

    ' A width or height of 0 takes the window's; riferimento asks for the reference rasterizer.
    Public Sub creaSchermo(larghezza As Integer, altezza As Integer, refresh As Integer, handle As IntPtr, finestra As Boolean, riferimento As Boolean, adapter As Integer, zBuffer As Boolean)
        Dim pp As New PresentParameters
        pp.BackBufferWidth = larghezza
        pp.BackBufferHeight = altezza
        pp.FullScreenRefreshRateInHz = refresh
        pp.Windowed = finestra
        pp.SwapEffect = SwapEffect.Discard
        pp.EnableAutoDepthStencil = zBuffer
        pp.AutoDepthStencilFormat = DepthFormat.D16
        device = New Device(adapter, If(riferimento, DeviceType.Reference, DeviceType.Hardware), handle, CreateFlags.SoftwareVertexProcessing, pp)
    End Sub

    ' esclusivo: the form's alone while in front; else shared, and read in the background too.
    Private Function creaInput(tipo As Guid, form As Control, esclusivo As Boolean) As DI.Device
        Dim d As New DI.Device(tipo)
        If esclusivo Then
            d.SetCooperativeLevel(form, DI.CooperativeLevelFlags.Foreground Or DI.CooperativeLevelFlags.Exclusive)
        Else
            d.SetCooperativeLevel(form, DI.CooperativeLevelFlags.Background Or DI.CooperativeLevelFlags.NonExclusive)
        End If
        d.Acquire()
        Return d
    End Function

    Public Sub creaTastiera(form As Control, esclusivo As Boolean)
        tastiera = creaInput(DI.SystemGuid.Keyboard, form, esclusivo)
    End Sub

    Public Sub creaMouse(form As Control, esclusivo As Boolean)
        mouse = creaInput(DI.SystemGuid.Mouse, form, esclusivo)
    End Sub

    Public Function TastieraData() As DI.KeyboardState
        Return tastiera.GetCurrentKeyboardState()
    End Function

    Public Function MouseData() As DI.MouseState
        Return mouse.CurrentMouseState
    End Function

    ' The program's folder, with no trailing separator.
    Public Function AppPath() As String
        Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
    End Function

    ' With conTex each material's texture comes from cartella, with conBump its bump map: the
    ' texture's name with "_bump" before the extension.
    Public Function creaMesh(file As String, conTex As Boolean, conBump As Boolean, cartella As String) As oggX
        Dim materiali() As ExtendedMaterial = Nothing
        Dim o As New oggX
        o.mesh = Mesh.FromFile(file, MeshFlags.Managed, device, materiali)
        o.numX = materiali.Length - 1
        ReDim o.tex(o.numX)
        ReDim o.bumpTex(o.numX)
        For i As Integer = 0 To o.numX
            Dim nome As String = materiali(i).TextureFilename
            If nome = "" Then Continue For
            If conTex Then o.tex(i) = TextureLoader.FromFile(device, cartella + "\" + nome)
            If conBump Then o.bumpTex(i) = TextureLoader.FromFile(device, cartella + "\" + IO.Path.GetFileNameWithoutExtension(nome) + "_bump" + IO.Path.GetExtension(nome))
        Next
        Return o
    End Function

    ' tipo 0 is a plain texture, the only kind that the program loads.
    Public Function creaTexture(file As String, tipo As Integer) As BaseTexture
        Return TextureLoader.FromFile(device, file)
    End Function

    Public Function creaFont(f As System.Drawing.Font) As Direct3D.Font
        Return New Direct3D.Font(device, f)
    End Function

    ' The layout that Mesh.FromFile gives: position, normal, texture coordinates.
    Public Function standardVertexD() As VertexDeclaration
        Dim elementi() As VertexElement = {
            New VertexElement(0, 0, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Position, 0),
            New VertexElement(0, 12, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Normal, 0),
            New VertexElement(0, 24, DeclarationType.Float2, DeclarationMethod.Default, DeclarationUsage.TextureCoordinate, 0),
            VertexElement.VertexDeclarationEnd}
        Return New VertexDeclaration(device, elementi)
    End Function

    ' Scaling, then rotation about X, Y and Z (degrees), then translation.
    Public Function muoviRet(sx As Single, sy As Single, sz As Single, rx As Single, ry As Single, rz As Single, tx As Single, ty As Single, tz As Single) As Matrix
        Dim g As Single = CSng(Math.PI / 180)
        Dim m As Matrix = Matrix.Multiply(Matrix.Scaling(sx, sy, sz), Matrix.RotationX(rx * g))
        m = Matrix.Multiply(Matrix.Multiply(m, Matrix.RotationY(ry * g)), Matrix.RotationZ(rz * g))
        Return Matrix.Multiply(m, Matrix.Translation(tx, ty, tz))
    End Function

    Public Sub muoviObj(sx As Single, sy As Single, sz As Single, rx As Single, ry As Single, rz As Single, tx As Single, ty As Single, tz As Single)
        device.Transform.World = muoviRet(sx, sy, sz, rx, ry, rz, tx, ty, tz)
    End Sub

    Public Function getIndexArray(m As Mesh) As Short()
        Dim indici As Short() = CType(m.IndexBuffer.Lock(0, GetType(Short), LockFlags.None, m.NumberFaces * 3), Short())
        m.IndexBuffer.Unlock()
        Return indici
    End Function

End Module
