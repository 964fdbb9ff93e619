' Creates the Direct3D device and input devices, loads the water effect, meshes and textures, then
' starts a separate thread that renders forever. Each frame first draws the bump-mapped temple
' with effect pass 1 into a 512x512 render-target texture. It then draws the water plane with pass
' 0, sampling that texture as the refraction map plus a scrolling noise map, redraws the temple
' with pass 1 and overlays help text. The key handler runs on the UI thread and changes waterHI
' and valoriAcqua, which the render thread reads on its next frame with no locking.
Option Explicit On 
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Imaging

Imports System
Imports System.Threading


Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports mdx9a


Public Class Form1

    ''' <summary>
    ''' Created in iniziatutto, started at the end of Form1_Load and aborted in Form1_Closed, so
    ''' iniziatutto must run before the Start call.
    ''' </summary>
    Dim mainThread As Thread

    Dim effectP As EffectPool
    Dim upTexture As Texture
    Dim effetto As Effect
    Dim renderTS As RenderToSurface

    Dim m As oggX
    Dim rockBump As Texture
    Dim pianoM As oggX


    Dim tecnica As EffectHandle
    Dim trasformed As EffectHandle
    Dim refraMap As EffectHandle
    Dim bumpMap As EffectHandle
    Dim tempo As EffectHandle
    Dim valoriW As EffectHandle
    ''' <summary>
    ''' X changes by 10 per W or S key press, and Y always mirrors waterHI; the whole vector is
    ''' passed to the effect's "valori" parameter every frame.
    ''' </summary>
    Dim valoriAcqua As Vector4
    Dim worldview As EffectHandle
    Dim lightDir As EffectHandle
    Dim baseT As EffectHandle
    Dim bumpT As EffectHandle
    ''' <summary>
    ''' Changes by 1 per PageUp or PageDown, and is passed to muoviObj just before the water plane's
    ''' world matrix is read.
    ''' </summary>
    Dim waterHI As Single
    Dim testo As Microsoft.DirectX.Direct3D.Font

    Dim cameraC As trackBallXCam

    <STAThread()> _
    Shared Sub Main()
        Application.Run(New Form1)
    End Sub


    ''' <summary>
    ''' creaGrafica uses the device that creaSchermo creates, so this order must be kept.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'creo schermo e device
        creaSchermo(0, 0, 0, Me.Handle, True, False, 0, True)

        iniziatutto()

        'creo dispositivi del controllo tastiera e mouse 
        creaTastiera(Me, False)
        creaMouse(Me, False)

        creaGrafica()
        'prepara il mainLoop
        mainThread.Start()

    End Sub

    ' The camera that mainLoop reads, and the render thread that Form1_Load starts.
    Private Sub iniziatutto()
        cameraC = New trackBallXCam
        mainThread = New Thread(AddressOf mainLoop)
    End Sub

    Public Sub creaGrafica()

        ' The 512x512 size must match myView and renderTS, which draw the temple into this
        ' texture's top level.
        upTexture = New Texture(device, 512, 512, 1, Usage.RenderTarget, Format.A8R8G8B8, Pool.Default)

        Dim erroreCompilazione As String
        effetto = Effect.FromFile(device, AppPath() + "\waterRefraction.fx", Nothing, ShaderFlags.Debug, effectP, erroreCompilazione)

        ' Any compiler message shows in a box and ends the program, so the loop never runs with a
        ' missing technique.
        If erroreCompilazione <> "" Then
            MsgBox(erroreCompilazione)
            End
        End If

        tecnica = effetto.GetTechnique("waterR")

        effetto.Technique = tecnica
        ' Handles are looked up once here so that the render loop sets values by handle each
        ' frame.
        trasformed = effetto.GetParameter(Nothing, "trasformed")
        refraMap = effetto.GetParameter(Nothing, "refraMap")
        bumpMap = effetto.GetParameter(Nothing, "noiseMap")

        tempo = effetto.GetParameter(Nothing, "time")
        worldview = effetto.GetParameter(Nothing, "worldview")
        lightDir = effetto.GetParameter(Nothing, "lightDir")
        baseT = effetto.GetParameter(Nothing, "base")
        bumpT = effetto.GetParameter(Nothing, "bump")
        valoriW = effetto.GetParameter(Nothing, "valori")

        ' Draws offscreen with its own 16-bit depth buffer, in the same size and format as
        ' upTexture.
        renderTS = New RenderToSurface(device, 512, 512, Format.A8R8G8B8, True, DepthFormat.D16)

        m = creaMesh(AppPath() + "\tempio\tempio.x", True, True, AppPath() + "\tempio")
        pianoM = creaMesh(AppPath() + "\tempio\piano.x", False, False, "")

        rockBump = CType(creaTexture(AppPath() + "\bump.tga", 0), Texture)

        ' The mesh is passed ByRef and replaced by a clone in the BumpVertexD layout, which is why
        ' the loop can draw it with bumpVD.
        bumpConverter.ComputeTangentsAndBinormals(m.mesh)


        testo = creaFont(New System.Drawing.Font("Arial", 12))

    End Sub

    Public Sub mainLoop()

        Dim myView As Viewport
        myView.Width = 512
        myView.Height = 512
        myView.MaxZ = 1
        ' Captured before the loop so that the full viewport can be restored after the 512x512
        ' offscreen pass.
        Dim originalVP As Viewport = device.Viewport

        Dim standardVD As VertexDeclaration = standardVertexD()
        Dim bumpVD As VertexDeclaration = bumpConverter.BumpVertexD()


        Dim vec0 As New Vector4(0.0, 0, 0, 0)

        Dim move As Vector3

        'rolling TEX per la BLEND NOISE
        Dim scorrimento As Single

        ' There is no exit condition, so the thread stops only through Abort in Form1_Closed.
        While True

            move = cameraC.getMove()


            ' Adds 0.01 per frame and wraps after passing 99, giving roughly 9900 frames per cycle
            ' of the "time" parameter.
            scorrimento += 0.01
            If scorrimento > 99 Then scorrimento = 0


            ' A 60-degree field of view (PI/3) with aspect ratio 1.0, near plane 1 and far plane
            ' 10000.
            device.Transform.Projection = Matrix.PerspectiveFovLH(Math.PI / 3.0, 1.0, 1.0, 10000.0)

            ' State is not saved, so render states set inside the effect persist between frames.
            effetto.Begin(FX.DoNotSaveState Or FX.DoNotSaveShaderState)
            effetto.Pass(1)

            ' Fetched each frame and disposed after EndScene, so one surface reference is released
            ' per frame.
            Dim superficie As Surface = upTexture.GetSurfaceLevel(0)
            renderTS.BeginScene(superficie, myView)

            device.Clear(ClearFlags.ZBuffer Or ClearFlags.Target, Color.Red, 1.0, 0)

            device.Transform.View = Matrix.LookAtLH(move, New Vector3(0, 0, 0), New Vector3(0, 1, 0))

            muoviObj(1, 1, 1, 0, 0, 0, 0, 0, 0)

            effetto.SetValue(worldview, Matrix.Multiply(device.Transform.World, device.Transform.View))
            effetto.SetValue(worldview, device.Transform.World)
            effetto.SetValue(lightDir, vec0)

            ' Only view times projection is set here; for the water plane, the world matrix is
            ' multiplied in separately.
            Dim trasformazione As Matrix = Matrix.Multiply(device.Transform.View, device.Transform.Projection)
            effetto.SetValue(trasformed, trasformazione)

            device.VertexDeclaration = bumpVD

            ' The upper bound is inclusive, so subsets 0 through numX are drawn.
            For i As Integer = 0 To m.numX
                device.SetTexture(0, m.tex(i))

                effetto.SetValue(baseT, m.tex(i))

                effetto.SetValue(bumpT, m.bumpTex(i))

                m.mesh.DrawSubset(i)
            Next

            device.RenderState.Clipping = False

            renderTS.EndScene(Filter.Linear)
            superficie.Dispose()

            muoviObj(1, 1, 1, 0, 0, 0, 0, 0, 0)

            ' Clears the back buffer; the red clear above applied only to the offscreen target.
            device.Clear(ClearFlags.ZBuffer Or ClearFlags.Target, Color.Blue, 1.0, 0)

            device.BeginScene()
            ' Restores the full-window viewport, replacing the 512x512 one used by the offscreen
            ' pass.
            device.Viewport = originalVP

            effetto.Pass(0)

            device.VertexDeclaration = standardVD

            trasformazione = Matrix.Multiply(device.Transform.View, device.Transform.Projection)

            muoviObj(1, 1, 1, 0, 0, 0, 0, waterHI, 0)
            ' World is read after muoviObj so that the water height takes part in the plane's
            ' transform.
            trasformazione = Matrix.Multiply(device.Transform.World, trasformazione)
            effetto.SetValue(trasformed, trasformazione)

            ' Feeds the texture rendered earlier in this frame to the water shader.
            effetto.SetValue(refraMap, upTexture)
            effetto.SetValue(bumpMap, rockBump)

            effetto.SetValue(tempo, scorrimento)
            effetto.SetValue(valoriW, valoriAcqua)

            ' Culling is off only for the plane so that it shows from either side, then restored
            ' for the temple.
            device.RenderState.CullMode = Cull.None

            pianoM.mesh.DrawSubset(0)

            device.RenderState.CullMode = Cull.CounterClockwise
            ' Switches back to the temple pass to draw it over the water in the back buffer.
            effetto.Pass(1)

            muoviObj(1, 1, 1, 0, 0, 0, 0, 0, 0)

            effetto.SetValue(worldview, Matrix.Multiply(device.Transform.World, device.Transform.View))
            effetto.SetValue(worldview, device.Transform.World)
            effetto.SetValue(lightDir, vec0)

            trasformazione = Matrix.Multiply(device.Transform.View, device.Transform.Projection)
            effetto.SetValue(trasformed, trasformazione)


            device.VertexDeclaration = bumpVD

            For i As Integer = 0 To m.numX

                device.SetTexture(0, m.tex(i))

                effetto.SetValue(baseT, m.tex(i))

                effetto.SetValue(bumpT, m.bumpTex(i))

                m.mesh.DrawSubset(i)

            Next


            effetto.End()


            ' Drawn before EndScene, showing the current clarity value from valoriAcqua.X.
            testo.DrawText(Nothing, "Usa il mouse per muovere la scena, pagUp e pagDown per variare l'altezza dell'acqua e A e W per modificare la limpidezza dell'acqua:" + CStr(valoriAcqua.X), New System.Drawing.Rectangle(0, 0, 400, 400), DrawTextFormat.WordBreak, Color.White)

            device.EndScene()
            device.Present()

        End While

    End Sub

    ''' <summary>
    ''' Abort stops the endless render thread before End terminates the process.
    ''' </summary>
    Private Sub Form1_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        mainThread.Abort()
        End
    End Sub

    ''' <summary>
    ''' Runs on the UI thread; the fields it writes take effect on the render thread's next frame.
    ''' </summary>
    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Select Case e.KeyCode
            Case Keys.PageUp
                waterHI += 1
                valoriAcqua.Y = waterHI
            Case Keys.PageDown
                waterHI -= 1
                valoriAcqua.Y = waterHI
            Case Keys.W
                valoriAcqua.X += 10
            Case Keys.S
                valoriAcqua.X -= 10
        End Select
    End Sub

End Class
