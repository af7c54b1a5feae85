''' <summary>
''' Player character whose box is placed at the given position and sized 32 by 32 through the Chara
''' base.
''' </summary>
Public Class Rick
    Inherits Chara

    Public Sub New(pX As Integer, pY As Integer)

        MyBase.SetLocateAndSize(pX, pY, 32, 32)

    End Sub

End Class
