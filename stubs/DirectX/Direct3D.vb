' Stand-in for Managed DirectX 9 (Microsoft.DirectX.Direct3D): rendering is not rebuilt. The device
' keeps what is set on it, Clear, Font.DrawText and Present put the clear colour and the text in the
' window, and the effect reads its file and keeps its parameter values by name.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Microsoft.DirectX.Direct3D

Public Enum DeviceType
    Hardware
    Reference
End Enum

Public Enum CreateFlags
    SoftwareVertexProcessing
End Enum

Public Enum SwapEffect
    Discard
End Enum

<Flags()> Public Enum ClearFlags
    Target = 1
    ZBuffer = 2
End Enum

Public Enum Cull
    None
    CounterClockwise
End Enum

<Flags()> Public Enum FX
    DoNotSaveState = 1
    DoNotSaveShaderState = 2
End Enum

Public Enum Usage
    RenderTarget
End Enum

Public Enum Format
    A8R8G8B8
End Enum

Public Enum DepthFormat
    D16
End Enum

Public Enum Pool
    [Default]
End Enum

Public Enum Filter
    Linear
End Enum

Public Enum ShaderFlags
    Debug
End Enum

Public Enum DrawTextFormat
    WordBreak
End Enum

Public Class PresentParameters
    Public Windowed, EnableAutoDepthStencil As Boolean
    Public BackBufferWidth, BackBufferHeight, FullScreenRefreshRateInHz As Integer
    Public SwapEffect As SwapEffect
    Public AutoDepthStencilFormat As DepthFormat
End Class

Public Structure Viewport
    Public Width, Height As Integer
    Public MaxZ As Single
End Structure

Public Class Transforms
    Public World, View, Projection As Matrix
End Class

Public Class RenderStates
    Public Clipping As Boolean
    Public CullMode As Cull
End Class

Public Class Device
    Public ReadOnly Transform As New Transforms
    Public ReadOnly RenderState As New RenderStates
    Public Viewport As Viewport
    Public VertexDeclaration As VertexDeclaration
    Private tessiture(7) As BaseTexture
    Private finestra As IntPtr
    Friend backBuffer As Bitmap
    ' True between RenderToSurface.BeginScene and EndScene, while the back buffer is not the target.
    Friend fuoriSchermo As Boolean

    ' A back buffer size of 0 takes the window's client area.
    Public Sub New(adapter As Integer, tipo As DeviceType, finestra As IntPtr, flags As CreateFlags, ParamArray pp() As PresentParameters)
        Me.finestra = finestra
        Dim area As Size = Control.FromHandle(finestra).ClientSize
        Viewport.Width = If(pp(0).BackBufferWidth = 0, area.Width, pp(0).BackBufferWidth)
        Viewport.Height = If(pp(0).BackBufferHeight = 0, area.Height, pp(0).BackBufferHeight)
        Viewport.MaxZ = 1
        backBuffer = New Bitmap(Viewport.Width, Viewport.Height)
    End Sub

    Public Sub SetTexture(stage As Integer, t As BaseTexture)
        tessiture(stage) = t
    End Sub

    Public Sub Clear(flags As ClearFlags, colore As Color, z As Single, stencil As Integer)
        If fuoriSchermo OrElse (flags And ClearFlags.Target) = 0 Then Return
        Using g As Graphics = Graphics.FromImage(backBuffer)
            g.Clear(colore)
        End Using
    End Sub

    Public Sub BeginScene()
    End Sub

    Public Sub EndScene()
    End Sub

    ' Shows the back buffer in the window, one frame a refresh as with the default interval.
    Public Sub Present()
        Using g As Graphics = Graphics.FromHwnd(finestra)
            g.DrawImageUnscaled(backBuffer, 0, 0)
        End Using
        Threading.Thread.Sleep(15)
    End Sub
End Class

Public Class VertexDeclaration
    Private elementi As VertexElement()

    Public Sub New(device As Device, elementi As VertexElement())
        Me.elementi = elementi
    End Sub

    Public Function GetDeclaration() As VertexElement()
        Return elementi
    End Function
End Class

Public Class BaseTexture
End Class

Public Class Surface
    Public Sub Dispose()
    End Sub
End Class

Public Class Texture
    Inherits BaseTexture

    Public Sub New(device As Device, larghezza As Integer, altezza As Integer, livelli As Integer, uso As Usage, formato As Format, pool As Pool)
    End Sub

    Public Function GetSurfaceLevel(livello As Integer) As Surface
        Return New Surface
    End Function
End Class

Public NotInheritable Class TextureLoader
    ' Reads the file, so a missing one fails as in Direct3D; its pixels are not kept.
    Public Shared Function FromFile(device As Device, file As String) As Texture
        IO.File.ReadAllBytes(file)
        Return New Texture(device, 0, 0, 1, 0, 0, 0)
    End Function
End Class

Public Class RenderToSurface
    Private dispositivo As Device

    Public Sub New(device As Device, larghezza As Integer, altezza As Integer, formato As Format, depthStencil As Boolean, depth As DepthFormat)
        dispositivo = device
    End Sub

    ' The viewport stays set after EndScene.
    Public Sub BeginScene(s As Surface, vista As Viewport)
        dispositivo.fuoriSchermo = True
        dispositivo.Viewport = vista
    End Sub

    Public Sub EndScene(f As Filter)
        dispositivo.fuoriSchermo = False
    End Sub
End Class

Public Class EffectPool
End Class

Public Class EffectHandle
    Friend nome As String
End Class

Public Class Effect
    Public Technique As EffectHandle
    Private testo As String
    Private valori As New Concurrent.ConcurrentDictionary(Of String, Object)

    ' Where the file can't be read, the reason comes back in errori and there is no effect.
    Public Shared Function FromFile(device As Device, file As String, include As Object, flags As ShaderFlags, pool As EffectPool, ByRef errori As String) As Effect
        Try
            Return New Effect With {.testo = IO.File.ReadAllText(file)}
        Catch ex As Exception
            errori = ex.Message
            Return Nothing
        End Try
    End Function

    ' A name that the file does not hold gives no handle.
    Private Function maniglia(nome As String) As EffectHandle
        If Not System.Text.RegularExpressions.Regex.IsMatch(testo, "\b" + nome + "\b") Then Return Nothing
        Return New EffectHandle With {.nome = nome}
    End Function

    Public Function GetTechnique(nome As String) As EffectHandle
        Return maniglia(nome)
    End Function

    Public Function GetParameter(parent As EffectHandle, nome As String) As EffectHandle
        Return maniglia(nome)
    End Function

    Public Sub SetValue(h As EffectHandle, valore As Object)
        valori(h.nome) = valore
    End Sub

    Public Function GetValueFloat(h As EffectHandle) As Single
        Dim v As Object = Nothing
        valori.TryGetValue(h.nome, v)
        Return CSng(v)
    End Function

    Public Sub Begin(flags As FX)
    End Sub

    Public Sub Pass(numero As Integer)
    End Sub

    Public Sub [End]()
    End Sub
End Class

Public Class Font
    Private dispositivo As Device
    Private carattere As System.Drawing.Font

    Public Sub New(device As Device, font As System.Drawing.Font)
        dispositivo = device
        carattere = font
    End Sub

    ' Writes into the back buffer, wrapped within the rectangle.
    Public Sub DrawText(sprite As Object, testo As String, rettangolo As Rectangle, formato As DrawTextFormat, colore As Color)
        Using g As Graphics = Graphics.FromImage(dispositivo.backBuffer), pennello As New SolidBrush(colore)
            g.DrawString(testo, carattere, pennello, rettangolo)
        End Using
    End Sub
End Class

End Namespace
