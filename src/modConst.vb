''' <summary>
''' Shared screen rectangle and object counts; the play area spans x 64 to 576 and y 0 to 480.
''' </summary>
Module modConst

    Public Const SCREEN_X = 64
    Public Const SCREEN_Y = 0
    Public Const SCREEN_W = 512
    Public Const SCREEN_H = 480
    Public Const BLOCKS_MAX = 16
    Public Const BIRDS_MAX = 7

End Module
