' Runs a DxLib game. Game loads assets once, then cycles through title, setup, play and game over
' until vExitStat is 1, and then shuts the library down. All state lives in module fields:
' GameInit must fill oRick, oBlock and oBird before Main runs. Each frame, Main reads the keys,
' moves Rick with the bounce direction vR, and draws the scene. It then uses the overlap checks to
' bounce Rick off birds, break blocks and collect the item.
Imports DxLibDLL

Module modMain

    ''' <summary>
    ''' Index 0 holds the left-facing image and 1 the right-facing one; Main picks Rick's image by f
    ''' and each bird's by the sign of VX.
    ''' </summary>
    Public vHndRick(1) As Integer
    Public vHndBack As Integer
    Public vHndBlock As Integer
    Public vHndBird(1) As Integer
    Public vHndItem As Integer
    Public vHndTitle As Integer
    Public vHndGameOver As Integer
    ''' <summary>
    ''' Each item pickup adds vRate to vScore, then doubles vRate up to 255; a block hit resets
    ''' vRate to 1.
    ''' </summary>
    Public vScore As Integer
    Public vRate As Integer
    Public vSHndBGM As Integer
    Public vSHndGet As Integer
    Public vSHndRef As Integer
    Public vSHndBreak As Integer

    ''' <summary>
    ''' Set to 1 by Title or Main to stop the whole program; Game reads it after each of them.
    ''' </summary>
    Public vExitStat As Integer

    Public oRick As Rick
    ''' <summary>
    ''' GameInit fills slots 0 to BLOCKS_MAX-1, and a broken block's slot becomes Nothing, so every
    ''' loop over it checks for Nothing.
    ''' </summary>
    Public oBlock(BLOCKS_MAX) As Block
    Public oBird(BIRDS_MAX) As Bird
    Public oItem As Item

    Sub Game()

        Init()
        Do While (1 = 1)
            Title()
            GameInit()
            ' Tested only after GameInit, so objects are rebuilt even when the player quits from
            ' the title.
            If (vExitStat = 1) Then Exit Do
            Main()
            If (vExitStat = 1) Then Exit Do
            ' Reached only when Main ends because Rick fell below the screen.
            GameOver()
        Loop
        Finish()

    End Sub

    Sub Init()

        DX.SetWindowText("ほし☆ぴり")
        DX.DxLib_Init()
        ' Drawing goes to the back buffer so each frame shows only when it is flipped, without
        ' flicker.
        DX.SetDrawScreen(DX.DX_SCREEN_BACK)

        vHndRick(0) = ELoad("archive\rick2L.bmp")
        vHndRick(1) = ELoad("archive\rick2R.bmp")

        vHndTitle = ELoad("archive\title.bmp")
        vHndGameOver = ELoad("archive\gameover.bmp")
        vHndBack = ELoad("archive\Back.bmp")
        vHndBlock = ELoad("archive\block.bmp")
        vHndBird(0) = ELoad("archive\acilesL.bmp")
        vHndBird(1) = ELoad("archive\acilesR.bmp")
        vHndItem = ELoad("archive\fball.bmp")

        vSHndBGM = EMLoad("archive\BGM.mp3")
        vSHndGet = EMLoad("archive\res.wav")
        vSHndRef = EMLoad("archive\poyo.mp3")
        vSHndBreak = EMLoad("archive\Break.mp3")

        vExitStat = 0

    End Sub

    Sub GameInit()

        vScore = 0
        vRate = 1

        ' Rick's bottom edge is 384 + 32 = 416, the blocks' top row, and touching edges are not a
        ' hit.
        oRick = New Rick(320, 384)

        Dim i As Integer
        Dim vX As Integer
        Dim vY As Integer

        ' Sixteen 32-wide blocks at x 64, 96, up to 544 cover the full 512-wide play area.
        For i = 0 To BLOCKS_MAX - 1
            vX = SCREEN_X + i * 32
            vY = SCREEN_Y + 416
            oBlock(i) = New Block(vX, vY)
        Next

        For i = 0 To BIRDS_MAX - 1
            ' DX.GetRand(511) yields 0 to 511; rows run y 64, 104, up to 304 for birds 0 to 6.
            vX = SCREEN_X + DX.GetRand(511)
            vY = SCREEN_Y + 64 + 40 * i
            oBird(i) = New Bird(vX, vY)
        Next

    End Sub

    Sub Title()

        ' Stopping the music here lets Main restart it from the beginning for each round.
        EMStop(vSHndBGM)
        vExitStat = 0
        Do
            EClear()
            EDraw(SCREEN_X, SCREEN_Y, vHndTitle, 0)
            DrawScore()
            If (EInKey(DX.KEY_INPUT_SPACE) = 1) Then
                Exit Sub
            End If
            EFlip()
            ' Space is tested before the flip and Escape after it, so one pressed key decides the
            ' frame.
            If (EInKey(DX.KEY_INPUT_ESCAPE) = 1) Then
                vExitStat = 1
                Exit Sub
            End If
        Loop While (DX.ProcessMessage <> -1)
        ' Reached only when ProcessMessage returns -1, such as a closed window, and treated as a
        ' quit.
        vExitStat = 1
    End Sub

    Sub Main()

        Dim vX As Integer
        Dim vY As Integer
        Dim vR As Integer

        ' Passed to oRick.Move each frame; the code flips its sign at the top edge and sets it on
        ' bird and block hits.
        vR = -1
        vX = SCREEN_X + DX.GetRand(480)
        vY = SCREEN_Y + DX.GetRand(240)

        oItem = New Item(vX, vY)

        EMPlay(vSHndBGM, 3)

        Do While (1 = 1)

            EClear()
            EDraw(SCREEN_X, SCREEN_Y, vHndBack, 0)
            DrawScore()

            Dim i As Integer
            For i = 0 To BLOCKS_MAX - 1
                If (oBlock(i) IsNot Nothing) Then
                    oBlock(i).Draw(vHndBlock)
                End If
            Next
            Dim m As Integer = 0
            ' Declared without an initializer inside the loop, f keeps its value across frames, so
            ' Rick keeps his last facing; it starts at 0. Right is checked after left, so right
            ' wins when both are held.
            Dim f As Integer
            If (EInKey(DX.KEY_INPUT_LEFT) = 1) Then
                m = -1
                f = 0
            End If
            If (EInKey(DX.KEY_INPUT_RIGHT) = 1) Then
                m = 1
                f = 1
            End If
            oRick.Move(m, vR)
            If (oRick.X < SCREEN_X) Then
                oRick.SetLocate(SCREEN_X, oRick.Y)
            End If
            ' Clamps the right edge; for example, X 560 with width 32 is moved back to 576 - 32 =
            ' 544.
            If (oRick.X + oRick.Width > SCREEN_X + SCREEN_W) Then
                oRick.SetLocate(SCREEN_X + SCREEN_W - oRick.Width, oRick.Y)
            End If
            If (oRick.Y < SCREEN_Y) Then
                oRick.SetLocate(oRick.X, SCREEN_Y)
                vR = -vR
            End If
            ' With height 32 this triggers once Y exceeds 448, ending the round and leading to
            ' GameOver.
            If (oRick.Y + oRick.Height > SCREEN_Y + SCREEN_H) Then
                Exit Do
            End If

            oItem.Draw(vHndItem)
            For i = 0 To BIRDS_MAX - 1
                oBird(i).MoveEx()
                ' A bird whose VX is 0 uses the right-facing image.
                If (oBird(i).VX < 0) Then
                    oBird(i).Draw(vHndBird(0))
                Else
                    oBird(i).Draw(vHndBird(1))
                End If
            Next

            Dim j As Integer
            ' The hit checks return an index plus 1, with 0 meaning no hit.
            j = CheckHitRickAndBird
            If (j > 0) Then
                EMPlay(vSHndRef, 1)
                ' Rick is sent direction 1 when his top is at or below the bird's middle; for a
                ' bird at Y 104 that is 32 high, Rick at Y 120 or more gets 1.
                If (oRick.Y >= oBird(j - 1).Y + (oBird(j - 1).Height / 2)) Then
                    vR = 1
                Else
                    vR = -1
                End If
            End If

            ' Only the first overlapping block is removed per frame, so others can still hit on
            ' later frames.
            j = CheckHitRickAndBlock
            If (j > 0) Then
                EMPlay(vSHndBreak, 1)
                vRate = 1
                oBlock(j - 1) = Nothing
                vR = -1
            End If

            If CheckHitRickAndItem = 1 Then
                EMPlay(vSHndGet, 1)
                vScore = vScore + vRate
                ' Rates run 1, 2, 4 up to 128 and then 256, which is capped to 255, so after eight
                ' pickups each one adds 255.
                vRate = vRate * 2
                If (vRate > 255) Then
                    vRate = 255
                End If
                vX = SCREEN_X + DX.GetRand(480)
                vY = SCREEN_Y + DX.GetRand(240)
                oItem.SetLocate(vX, vY)
            End If

            ' The image comes from f, which was set this frame or kept from an earlier one.
            oRick.Draw(vHndRick(f))
            EFlip()
            If (EInKey(DX.KEY_INPUT_ESCAPE) = 1) Then
                vExitStat = 1
                Exit Sub
            End If
            If (DX.ProcessMessage = -1) Then
                vExitStat = 1
                Exit Sub
            End If
            EWait(17)

        Loop

    End Sub

    ''' <summary>
    ''' Shows the final score for a fixed wait, then Game returns to Title, which shows the score
    ''' again.
    ''' </summary>
    Sub GameOver()

        EClear()
        EDraw(SCREEN_X, SCREEN_Y, vHndGameOver, 0)
        DrawScore()
        EFlip()
        EWait(1500)

    End Sub

    Sub Finish()

        DX.DxLib_End()

    End Sub

    ''' <summary>
    ''' Returns the matching block's index plus 1 as an untyped value. Each axis passes if Rick's
    ''' start lies inside the block, or the block's start lies strictly inside Rick; for example,
    ''' Rick at X 64 and a block at X 96, both 32 wide, fail on X because 96 is not less than 64 +
    ''' 32.
    ''' </summary>
    Function CheckHitRickAndBlock()

        Dim vN As Integer
        Dim vX1 As Integer
        Dim vY1 As Integer
        Dim vW1 As Integer
        Dim vH1 As Integer
        Dim vX2 As Integer
        Dim vY2 As Integer
        Dim vW2 As Integer
        Dim vH2 As Integer

        vX2 = oRick.X
        vY2 = oRick.Y
        vW2 = oRick.Width
        vH2 = oRick.Height

        Dim i As Integer
        For i = 0 To BLOCKS_MAX - 1
            If (oBlock(i) IsNot Nothing) Then
                vX1 = oBlock(i).X
                vY1 = oBlock(i).Y
                vW1 = oBlock(i).Width
                vH1 = oBlock(i).Height
                vN = 0
                ' Edges that only touch do not count as a hit, while boxes at the same place do.
                ' The lowest index wins when several overlap.
                If ((vX2 >= vX1 And vX2 < vX1 + vW1 Or vX1 > vX2 And vX1 < vX2 + vW2) _
                    And _
                    (vY2 >= vY1 And vY2 < vY1 + vH1 Or vY1 > vY2 And vY1 < vY2 + vH2) _
                    ) Then
                    vN = i + 1
                    Exit For
                End If
            End If
        Next

        CheckHitRickAndBlock = vN

    End Function

    ''' <summary>
    ''' Uses the same overlap test as the block check, skipping empty slots.
    ''' </summary>
    Function CheckHitRickAndBird()

        Dim vN As Integer
        Dim vX1 As Integer
        Dim vY1 As Integer
        Dim vW1 As Integer
        Dim vH1 As Integer
        Dim vX2 As Integer
        Dim vY2 As Integer
        Dim vW2 As Integer
        Dim vH2 As Integer

        vX2 = oRick.X
        vY2 = oRick.Y
        vW2 = oRick.Width
        vH2 = oRick.Height

        Dim i As Integer
        For i = 0 To BIRDS_MAX - 1
            If (oBird(i) IsNot Nothing) Then
                vX1 = oBird(i).X
                vY1 = oBird(i).Y
                vW1 = oBird(i).Width
                vH1 = oBird(i).Height
                vN = 0
                If ((vX2 >= vX1 And vX2 < vX1 + vW1 Or vX1 > vX2 And vX1 < vX2 + vW2) _
                    And _
                    (vY2 >= vY1 And vY2 < vY1 + vH1 Or vY1 > vY2 And vY1 < vY2 + vH2) _
                    ) Then
                    vN = i + 1
                    Exit For
                End If
            End If
        Next

        CheckHitRickAndBird = vN

    End Function

    ''' <summary>
    ''' Returns 1 or 0 for the single item, using the same overlap test as the block check.
    ''' </summary>
    Function CheckHitRickAndItem()

        Dim vN As Integer
        Dim vX1 As Integer
        Dim vY1 As Integer
        Dim vW1 As Integer
        Dim vH1 As Integer
        Dim vX2 As Integer
        Dim vY2 As Integer
        Dim vW2 As Integer
        Dim vH2 As Integer

        vX2 = oRick.X
        vY2 = oRick.Y
        vW2 = oRick.Width
        vH2 = oRick.Height

        vX1 = oItem.X
        vY1 = oItem.Y
        vW1 = oItem.Width
        vH1 = oItem.Height
        vN = 0
        If ((vX2 >= vX1 And vX2 < vX1 + vW1 Or vX1 > vX2 And vX1 < vX2 + vW2) _
            And _
            (vY2 >= vY1 And vY2 < vY1 + vH1 Or vY1 > vY2 And vY1 < vY2 + vH2) _
            ) Then
            vN = 1
        End If

        CheckHitRickAndItem = vN

    End Function

    Sub DrawScore()

        ' Str puts a leading space before non-negative numbers, so 12 shows as "SCORE: 12".
        EWrite(SCREEN_X + 5, SCREEN_Y + 5, "SCORE:" + Str(vScore), DX.GetColor(255, 255, 255))

    End Sub

End Module
