' Stand-in for Managed DirectX 9 (Microsoft.DirectX.DirectInput): a device follows the mouse or key
' events of the control that SetCooperativeLevel names, in place of the hardware.
Imports System.Windows.Forms

Namespace Microsoft.DirectX.DirectInput

Public NotInheritable Class SystemGuid
    ''' <summary>
    ''' Random on each run, unlike the fixed system GUIDs of DirectInput; the stub only compares
    ''' them with each other.
    ''' </summary>
    Public Shared ReadOnly Mouse As Guid = Guid.NewGuid()
    Public Shared ReadOnly Keyboard As Guid = Guid.NewGuid()
End Class

<Flags()> Public Enum CooperativeLevelFlags
    Exclusive = 1
    NonExclusive = 2
    Foreground = 4
    Background = 8
End Enum

' The values are those of System.Windows.Forms.Keys, whose events feed the state.
Public Enum Key
    S = Keys.S
End Enum

Public Structure MouseState
    ' The movement since the previous read.
    Public X, Y As Integer
    Friend pulsanti As Byte()

    ' Left, right, middle: non-zero while held.
    Public Function GetMouseButtons() As Byte()
        Return pulsanti
    End Function
End Structure

Public Structure KeyboardState
    Friend tasti As HashSet(Of Keys)

    Public ReadOnly Property Item(k As Key) As Boolean
        Get
            Return tasti.Contains(CType(k, Keys))
        End Get
    End Property
End Structure

Public Class Device
    Private tipo As Guid
    Private stato As New MouseState With {.pulsanti = New Byte(2) {}}
    Private ultimo As Drawing.Point?
    Private tasti As New HashSet(Of Keys)

    Public Sub New(tipo As Guid)
        Me.tipo = tipo
    End Sub

    ''' <summary>
    ''' The flags are ignored here, unlike in DirectInput: input comes only from c's own events,
    ''' never system-wide, whatever the exclusive or background setting.
    ''' </summary>
    Public Sub SetCooperativeLevel(c As Control, flags As CooperativeLevelFlags)
        If tipo = SystemGuid.Mouse Then
            AddHandler c.MouseDown, Sub(s, e) premi(e, 128)
            AddHandler c.MouseUp, Sub(s, e) premi(e, 0)
            AddHandler c.MouseMove, Sub(s, e) muovi(e)
        Else
            AddHandler c.KeyDown, Sub(s, e) tieni(e.KeyCode, True)
            AddHandler c.KeyUp, Sub(s, e) tieni(e.KeyCode, False)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing here; the events already flow once SetCooperativeLevel has hooked them.
    ''' </summary>
    Public Sub Acquire()
    End Sub

    Private Sub premi(e As MouseEventArgs, valore As Byte)
        Dim i As Integer = Array.IndexOf({MouseButtons.Left, MouseButtons.Right, MouseButtons.Middle}, e.Button)
        SyncLock Me
            If i >= 0 Then stato.pulsanti(i) = valore
            ultimo = e.Location
        End SyncLock
    End Sub

    Private Sub muovi(e As MouseEventArgs)
        SyncLock Me
            If ultimo.HasValue Then stato.X += e.X - ultimo.Value.X : stato.Y += e.Y - ultimo.Value.Y
            ultimo = e.Location
        End SyncLock
    End Sub

    Private Sub tieni(k As Keys, giu As Boolean)
        SyncLock Me
            If giu Then tasti.Add(k) Else tasti.Remove(k)
        End SyncLock
    End Sub

    Public ReadOnly Property CurrentMouseState As MouseState
        Get
            SyncLock Me
                Dim s As MouseState = stato
                s.pulsanti = CType(stato.pulsanti.Clone(), Byte())
                stato.X = 0 : stato.Y = 0
                Return s
            End SyncLock
        End Get
    End Property

    Public Function GetCurrentKeyboardState() As KeyboardState
        SyncLock Me
            Return New KeyboardState With {.tasti = New HashSet(Of Keys)(tasti)}
        End SyncLock
    End Function
End Class

End Namespace
