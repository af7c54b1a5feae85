Imports DxLibDLL

''' <summary>
''' The E… helpers are the game's thin layer over DxLib.
''' </summary>
Module modDxLib

    Function ELoad(pPath As String) As Integer
        ELoad = DX.LoadGraph(pPath)
    End Function

    Function EMLoad(pPath As String) As Integer
        EMLoad = DX.LoadSoundMem(pPath)
    End Function

    Sub EClear()
        DX.ClearDrawScreen()
    End Sub

    Sub EDraw(pX As Integer, pY As Integer, pHandle As Integer, pTrans As Integer)
        DX.DrawGraph(pX, pY, pHandle, pTrans)
    End Sub

    Sub EWrite(pX As Integer, pY As Integer, pText As String, pColor As Integer)
        DX.DrawString(pX, pY, pText, pColor)
    End Sub

    Sub EFlip()
        DX.ScreenFlip()
    End Sub

    Function EInKey(pKey As Integer) As Integer
        EInKey = DX.CheckHitKey(pKey)
    End Function

    ''' <summary>
    ''' pType is DxLib's play type: 3 loops, 1 plays while the game goes on.
    ''' </summary>
    Sub EMPlay(pHandle As Integer, pType As Integer)
        DX.PlaySoundMem(pHandle, pType)
    End Sub

    Sub EMStop(pHandle As Integer)
        DX.StopSoundMem(pHandle)
    End Sub

    Sub EWait(pMilliseconds As Integer)
        DX.WaitTimer(pMilliseconds)
    End Sub

End Module
