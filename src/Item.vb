Public Class Item
    Inherits Chara

    Public Sub New(pX As Integer, pY As Integer)

        ' The fire ball is 32x32, so x up to SCREEN_X + 480 keeps it inside the field.
        MyBase.SetLocateAndSize(pX, pY, 32, 32)

    End Sub

End Class
