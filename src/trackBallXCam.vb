' Orbit camera that polls mouse and keyboard state on each getMove call and returns a position
' around the origin. A left-button drag turns yaw and pitch. A vertical drag while the right
' button or S is held zooms the distance. valori lets callers store and restore yaw, pitch and
' scale through setValori and loadValori.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.DirectInput
Imports mdx9a


Public Class trackBallXCam


    Dim statoM As MouseState
    Dim statoT As KeyboardState

    Dim angoloX As Int32
    ''' <summary>
    ''' The starting pitch of -45 and distance of 500 set the first view.
    ''' </summary>
    Dim angoloY As Int32 = -45
    Dim scala As Single = 500
    ''' <summary>
    ''' Index 0 holds yaw, 1 holds pitch and 2 holds scale; loadValori rounds the two angles with
    ''' CInt.
    ''' </summary>
    Public valori(2) As Single

    Public Sub loadValori()

        angoloX = CInt(valori(0))
        angoloY = CInt(valori(1))
        scala = valori(2)

    End Sub


    Public Sub setValori()

        valori(0) = angoloX
        valori(1) = angoloY
        valori(2) = scala

    End Sub

    Public Function getMove() As Vector3
        statoM = MouseData()
        statoT = TastieraData()

        If statoM.GetMouseButtons(0) Then

            ' Moves half a degree per unit of mouse movement, rounded by CInt.
            angoloX = CInt(angoloX + statoM.X / 2)
            angoloY = CInt(angoloY + statoM.Y / 2)

            ' Pitch stays within ±89 so that the view never lines up with the Y up vector used by
            ' LookAtLH.
            If angoloY > 89 Then
                angoloY = 89
            End If
            If angoloY < -89 Then
                angoloY = -89
            End If

        End If

        If statoM.GetMouseButtons(1) Or statoT.Item(Key.S) Then
            If statoM.Y > 0 Then
                ' Zoom doubles or halves each frame the mouse moves, between 1 and 65536.
                scala *= 2
                If scala > 65536 Then scala = 65536
            End If
            If statoM.Y < 0 Then
                scala /= 2
                If scala < 1 Then scala = 1
            End If
        End If

        ' The unit vector is transformed by a matrix built from scale and both angles, then
        ' negated on return.
        Dim cam As New Vector3(0, 0, -1)
        cam.TransformCoordinate(muoviRet(scala, scala, scala, angoloY, angoloX, 0, 0, 0, 0))
        Dim vettoreZero As New Vector3

        Return vettoreZero - cam

    End Function

    Public Function getScala() As Integer
        Return CInt(scala)
    End Function

    Public Function getRotazione() As String
        ' Pitch comes first, for example "-45°;0°".
        Return CStr(angoloY) + "°;" + CStr(angoloX) + "°"
    End Function

    Public Function getAngoli() As Vector3
        Return New Vector3(angoloY, angoloX, 0)
    End Function

End Class
