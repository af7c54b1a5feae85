Public Class Bird
    Inherits Chara

    ''' <summary>
    ''' The horizontal step each frame: 1 flies right, -1 flies left.
    ''' </summary>
    Public VX As Integer = 1

    Public Sub New(pX As Integer, pY As Integer)

        MyBase.SetLocateAndSize(pX, pY, 32, 32)

    End Sub

    Public Sub MoveEx()

        Move(VX, 0)
        ' The direction is set outright on each side rather than flipped, so a bird placed partly
        ' past the right side turns once and flies back instead of shaking in place.
        If (X + Width > SCREEN_X + SCREEN_W) Then
            VX = -1
        End If
        If (X < SCREEN_X) Then
            VX = 1
        End If

    End Sub

End Class
