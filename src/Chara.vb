''' <summary>
''' The base of every character: a box at (X, Y), drawn with its picture's black left transparent.
''' </summary>
Public Class Chara

    Public X As Integer
    Public Y As Integer
    Public Width As Integer
    Public Height As Integer

    Public Sub SetLocateAndSize(pX As Integer, pY As Integer, pW As Integer, pH As Integer)

        SetLocate(pX, pY)
        Width = pW
        Height = pH

    End Sub

    Public Sub SetLocate(pX As Integer, pY As Integer)

        X = pX
        Y = pY

    End Sub

    Public Sub Move(pDX As Integer, pDY As Integer)

        SetLocate(X + pDX, Y + pDY)

    End Sub

    Public Sub Draw(pHandle As Integer)

        EDraw(X, Y, pHandle, 1)

    End Sub

End Class
