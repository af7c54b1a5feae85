Public Class Block
    Inherits Chara

    Public Sub New(pX As Integer, pY As Integer)

        ' 16 blocks of 32 pixels fill the 512-wide field.
        MyBase.SetLocateAndSize(pX, pY, 32, 32)

    End Sub

End Class
