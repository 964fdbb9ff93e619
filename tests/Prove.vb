Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports mdx9a
Imports waterFresnel
Imports Xunit
Imports bumpVertex = waterFresnel.bumpConverter.bumpVertex

' The device and the input devices of mdx9a are shared: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test builds its own form or camera and drives it through the stub input devices, reaching
''' private fields and protected event methods by reflection.
''' </summary>
Public Class Prove

    ' A field of the program's own state.
    Private Shared Function campo(o As Object, nome As String) As Object
        ' Only non-public instance fields of the runtime type are found; an unknown name gives
        ' Nothing, and GetValue on it throws NullReferenceException.
        Return o.GetType().GetField(nome, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(o)
    End Function

    ' Raises a control's own event, as the window does.
    Private Shared Sub evento(c As Control, metodo As String, e As EventArgs)
        ' Invoking the protected OnKeyDown, OnMouseDown and the like raises the matching event,
        ' which the handlers added in SetCooperativeLevel pick up; an exception inside comes back
        ' wrapped in TargetInvocationException.
        GetType(Control).GetMethod(metodo, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {e})
    End Sub

    ''' <summary>
    ''' Only key-down is sent, so each key stays held for the rest of the test.
    ''' </summary>
    Private Shared Sub tasti(f As Form, ParamArray k() As Keys)
        For Each t As Keys In k
            evento(f, "OnKeyDown", New KeyEventArgs(t))
        Next
    End Sub

    Private Shared Sub mouse(f As Form, tipo As String, pulsante As MouseButtons, x As Integer, y As Integer)
        ' tipo is Down, Up or Move; each Down also resets the stub's last position, so the next
        ' Move measures from (x, y).
        evento(f, "OnMouse" + tipo, New MouseEventArgs(pulsante, 0, x, y, 0))
    End Sub

    ' A camera that reads the mouse and keyboard of f.
    Private Shared Function camera(f As Form) As trackBallXCam
        ' The devices are module-level in mdx9a, so each call replaces those of any earlier test.
        creaMouse(f, False)
        creaTastiera(f, False)
        Return New trackBallXCam
    End Function

    Private Shared Function conTangenti(file As String) As Mesh
        ' With no textures or bump maps asked for, the empty folder is never used; the model comes
        ' from a tempio folder beside the test binaries.
        Dim m As Mesh = creaMesh(AppPath() + "\tempio\" + file, False, False, "").mesh
        bumpConverter.ComputeTangentsAndBinormals(m)
        Return m
    End Function

    Private Shared Function vertici(m As Mesh) As bumpVertex()
        ' The lock copies NumberVertices records sized as bumpVertex from the start of the buffer,
        ' and Unlock writes the unchanged copy back.
        Dim v As Array = m.VertexBuffer.Lock(0, GetType(bumpVertex), LockFlags.None, m.NumberVertices)
        m.VertexBuffer.Unlock()
        Return CType(v, bumpVertex())
    End Function

    ''' <summary>
    ''' The loop pumps window messages until tempo reaches 0.05 or 30 seconds pass; a value never
    ''' set reads as 0, since the stub converts Nothing with CSng.
    ''' </summary>
    <Fact()> Public Sub avvioCaricaTuttoEDisegna()
        Dim f As New Form1
        f.Show()
        Dim effetto As Effect = campo(f, "effetto")
        Dim tempo As EffectHandle = campo(f, "tempo")
        Dim limite As Date = Now.AddSeconds(30)
        While effetto.GetValueFloat(tempo) < 0.05 AndAlso Now < limite
            Application.DoEvents()
        End While
        ' Closing the window would end the process.
        CType(campo(f, "mainThread"), Thread).Abort()
        f.Hide()
        Assert.Equal("Water refraction", f.Text)
        Assert.True(effetto.GetValueFloat(tempo) >= 0.05)
        ' Assert.Equal compares the two declarations element by element.
        Assert.Equal(bumpConverter.BumpVertexD().GetDeclaration(), CType(campo(f, "m"), oggX).mesh.Declaration)
    End Sub

    <Fact()> Public Sub cameraGiraEZooma()
        Dim f As New Form
        Dim c As trackBallXCam = camera(f)
        ' 353.6 is 500 × cos 45°, the distance and angle that statoCamera reads back as {0, -45,
        ' 500}.
        Assert.Equal(353.6, c.getMove().Z, 1)
        ' 90 units to the right turn it 45 degrees about Y.
        mouse(f, "Down", MouseButtons.Left, 0, 0)
        mouse(f, "Move", MouseButtons.Left, 90, 0)
        ' 250 is 353.6 × sin 45°.
        Assert.Equal(250, c.getMove().X, 1)
        mouse(f, "Up", MouseButtons.Left, 90, 0)
        mouse(f, "Down", MouseButtons.Right, 90, 0)
        ' A 5-unit drag down with the right button; 707.1 is 1000 × sin 45°, the same angle at
        ' twice the distance.
        mouse(f, "Move", MouseButtons.Right, 90, 5)
        Assert.Equal(707.1, c.getMove().Y, 1)
        mouse(f, "Up", MouseButtons.Right, 90, 5)
        tasti(f, Keys.S)
        ' S is still held, since tasti sends no key-up; this 5-unit move up with no button brings
        ' the height back to 353.6, that is 500 × sin 45°.
        mouse(f, "Move", MouseButtons.None, 90, 0)
        Assert.Equal(353.6, c.getMove().Y, 1)
    End Sub

    <Fact()> Public Sub beccheggioEZoomLimitati()
        Dim f As New Form
        Dim c As trackBallXCam = camera(f)
        mouse(f, "Down", MouseButtons.Left, 0, 0)
        ' The Down at (0, 0) makes this a 400-unit drag, and the pitch is expected to stop at 89°.
        mouse(f, "Move", MouseButtons.Left, 0, 400)
        c.getMove()
        Assert.Equal("89°;0°", c.getRotazione())
        ' An 800-unit drag the other way, expected to stop at -89°.
        mouse(f, "Move", MouseButtons.Left, 0, -400)
        c.getMove()
        Assert.Equal("-89°;0°", c.getRotazione())
        mouse(f, "Down", MouseButtons.Right, 0, 0)
        ' From the Down at (0, 0) each move is one unit, eight in all, and the scale is expected
        ' to stop at 65536.
        For i As Integer = 1 To 8
            mouse(f, "Move", MouseButtons.Right, 0, i)
            c.getMove()
        Next
        Assert.Equal(65536, c.getScala())
        ' The first move, from 8 to -1, is nine units and each later one is one unit, 408 up in
        ' all, and the scale is expected to stop at 1.
        For i As Integer = 1 To 400
            mouse(f, "Move", MouseButtons.Right, 0, -i)
            c.getMove()
        Next
        Assert.Equal(1, c.getScala())
    End Sub

    <Fact()> Public Sub altezzaAcqua()
        Dim f As New Form1
        ' Two steps up and one down leave one net step up; the field and valoriAcqua.Y are
        ' expected to agree at 1.0.
        tasti(f, Keys.PageUp, Keys.PageUp, Keys.PageDown)
        Assert.Equal(1.0F, campo(f, "waterHI"))
        Assert.Equal(1.0F, CType(campo(f, "valoriAcqua"), Vector4).Y)
    End Sub

    <Fact()> Public Sub limpidezzaAcqua()
        Dim f As New Form1
        ' W twice and S once leave one net W, expected to put valoriAcqua.X at 10.
        tasti(f, Keys.W, Keys.W, Keys.S)
        Assert.Equal(10.0F, CType(campo(f, "valoriAcqua"), Vector4).X)
    End Sub

    <Fact()> Public Sub tangentiEBinormali()
        Dim m As Mesh = conTangenti("tempio.x")
        Assert.Equal(bumpConverter.BumpVertexD().GetDeclaration(), m.Declaration)
        ' Each tangent is expected to be unit length and perpendicular to its normal to four
        ' decimals, and the binormal to equal normal × tangent exactly.
        For Each v As bumpVertex In vertici(m)
            Assert.Equal(1, Vector3.Dot(v.tangent, v.tangent), 4)
            Assert.Equal(0, Vector3.Dot(v.tangent, v.normal), 4)
            Assert.Equal(Vector3.Cross(v.normal, v.tangent), v.binormal)
        Next
    End Sub

    ' Each triangle of a flat quad meets its vertices in both windings of the UVs.
    <Fact()> Public Sub quadConUVContinueUnaTangente()
        Dim v() As bumpVertex = vertici(conTangenti("piano.x"))
        ' A dot product of 1 with the first tangent, for unit tangents, means that all of them
        ' point the same way.
        For Each x As bumpVertex In v
            Assert.Equal(1, Vector3.Dot(v(0).tangent, x.tangent), 4)
        Next
    End Sub

    <Fact()> Public Sub statoCamera()
        Dim c As New trackBallXCam
        c.setValori()
        Assert.Equal(New Single() {0, -45, 500}, c.valori)
        c.valori = New Single() {30, 20, 1000}
        ' getRotazione and getAngoli give valori(1) before valori(0), and getScala gives
        ' valori(2).
        c.loadValori()
        Assert.Equal("20°;30°", c.getRotazione())
        Assert.Equal(1000, c.getScala())
        Assert.Equal(New Vector3(20, 30, 0), c.getAngoli())
    End Sub

    ' Scaling, then X, then Y, then the move: another order ends elsewhere than x = 12.
    <Fact()> Public Sub muoviRetScalaRuotaSposta()
        Dim v As New Vector3(0, 1, 0)
        ' Scaling gives (0, 2, 0), the 90° turn about X gives (0, 0, 2), the one about Y gives (2,
        ' 0, 0), and the move adds 10 to X.
        v.TransformCoordinate(muoviRet(2, 2, 2, 90, 90, 0, 10, 0, 0))
        Assert.Equal(12, v.X, 3)
    End Sub

End Class
