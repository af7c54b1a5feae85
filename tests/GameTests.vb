''' <summary>
''' The game's jobs, run through modMain as the program runs them. Tests that open the window
''' need a display (Xvfb).
''' </summary>
Public Class GameTests
    Implements IDisposable

    Private ReadOnly vOut As New StringWriter()

    Public Sub New()
        ' The DxLib stand-in writes each sound the game plays or stops here.
        Console.SetOut(vOut)
    End Sub

    ''' <summary>
    ''' Disposes every window still open so that the next test's Application.OpenForms(0) is the
    ''' window its own Init opened.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each vForm In Application.OpenForms.Cast(Of Form).ToArray()
            vForm.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Holds a key down in the game's window, or lets it go, as the keyboard would.
    ''' </summary>
    Private Shared Sub Key(pKey As Keys, Optional pDown As Boolean = True)
        GetType(Control).GetMethod(If(pDown, "OnKeyDown", "OnKeyUp"), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
            .Invoke(Application.OpenForms(0), {New KeyEventArgs(pKey)})
    End Sub

    ''' <summary>
    ''' Runs pAction the next time the game handles its window's messages.
    ''' </summary>
    Private Shared Sub Soon(pAction As Action)
        ' A Windows Forms timer ticks only when messages are handled, which for the game means
        ' inside ProcessMessage or ScreenFlip; stopping it in the handler makes pAction run once.
        Dim vTimer As New Timer With {.Interval = 1}
        AddHandler vTimer.Tick, Sub()
                                    vTimer.Stop()
                                    pAction()
                                End Sub
        vTimer.Start()
    End Sub

    ''' <summary>
    ''' Moves Rick first so that pCheck, one of modMain's hit checks, measures from the given spot;
    ''' its Object result is converted to Integer on return.
    ''' </summary>
    Private Shared Function HitAt(pX As Integer, pY As Integer, pCheck As Func(Of Object)) As Integer
        oRick.SetLocate(pX, pY)
        Return pCheck()
    End Function

    <Fact>
    Sub StartOpensTheWindowLoadsEveryFileAndEscOnTheTitleEndsIt()
        Dim vTitle As String = Nothing
        ' The title loop is waiting when this runs, so the window exists to read its caption, and
        ' Esc there is expected to end the whole program.
        Soon(Sub()
                 vTitle = Application.OpenForms(0).Text
                 Key(Keys.Escape)
             End Sub)
        modStart.Main()
        Assert.Equal("ほし☆ぴり", vTitle)
        Assert.DoesNotContain(-1, {vHndRick(0), vHndRick(1), vHndTitle, vHndGameOver, vHndBack, vHndBlock, vHndBird(0), vHndBird(1), vHndItem,
                                   vSHndBGM, vSHndGet, vSHndRef, vSHndBreak})
        Assert.Equal(1, vExitStat)
        Assert.Empty(Application.OpenForms)
    End Sub

    <Fact>
    Sub TitleLeavesOnSpaceAndEndsWhenTheWindowCloses()
        Init()
        ' With Space already held, Title is expected to return at once and leave vExitStat at 0.
        Key(Keys.Space)
        Title()
        Assert.Equal(0, vExitStat)
        Key(Keys.Space, False)
        ' With Space let go, Title keeps waiting until the close is handled, and a closed window
        ' must set vExitStat to 1.
        Soon(Sub() Application.OpenForms(0).Close())
        Title()
        Assert.Equal(1, vExitStat)
    End Sub

    <Fact>
    Sub GameInitSetsUpANewRound()
        ' Values other than the defaults show that GameInit resets the score to 0 and the rate to
        ' 1.
        vScore = 7
        vRate = 8
        GameInit()
        Assert.Equal({0, 1, 320, 384}, {vScore, vRate, oRick.X, oRick.Y})
        For i = 0 To BLOCKS_MAX - 1
            Assert.Equal({SCREEN_X + 32 * i, 416}, {oBlock(i).X, oBlock(i).Y})
        Next
        For i = 0 To BIRDS_MAX - 1
            Assert.Equal(64 + 40 * i, oBird(i).Y)
            ' Bird x is random, so only the range is checked: a 32-wide bird with x up to SCREEN_X
            ' + 511 may start partly past the right side.
            Assert.InRange(oBird(i).X, SCREEN_X, SCREEN_X + 511)
        Next
    End Sub

    <Fact>
    Sub SteeringHoldsRickFlushAtTheWallsAndAFallEndsTheRound()
        Init()
        GameInit()
        ' Put below the bottom, Rick steers and rises one frame, then falls out and Main returns.
        Dim vFrame = Function(pX As Integer, pKey As Keys) As Integer
                         oRick.SetLocate(pX, SCREEN_H)
                         Key(pKey)
                         modMain.Main()
                         Key(pKey, False)
                         Assert.Equal({0, SCREEN_H - 1}, {vExitStat, oRick.Y})
                         Return oRick.X
                     End Function
        ' From x = 200 one frame of Left gives 199 and Right gives 201; at SCREEN_X and at
        ' SCREEN_X + SCREEN_W - 32 the key pushes toward the wall and x must not change.
        Assert.Equal(199, vFrame(200, Keys.Left))
        Assert.Equal(201, vFrame(200, Keys.Right))
        Assert.Equal(SCREEN_X, vFrame(SCREEN_X, Keys.Left))
        Assert.Equal(SCREEN_X + SCREEN_W - 32, vFrame(SCREEN_X + SCREEN_W - 32, Keys.Right))
        Dim vWatch = Stopwatch.StartNew()
        GameOver()
        ' GameOver is expected to hold the screen for about two seconds.
        Assert.InRange(vWatch.ElapsedMilliseconds, 1500, 3000)
    End Sub

    <Fact>
    Sub EscOrClosingTheWindowEndsARound()
        Init()
        GameInit()
        ' The ceiling holds Rick.
        oRick.SetLocate(200, 0)
        ' Esc is held before the frame, so the round ends after one frame with vExitStat 1.
        Key(Keys.Escape)
        modMain.Main()
        Assert.Equal({1, 0}, {vExitStat, oRick.Y})
        Key(Keys.Escape, False)
        ' Reset so that the next check shows closing the window alone sets vExitStat.
        vExitStat = 0
        Soon(Sub() Application.OpenForms(0).Close())
        modMain.Main()
        Assert.Equal(1, vExitStat)
    End Sub

    <Fact>
    Sub BirdsTurnOnceAtEachSideOfTheField()
        ' Trace: the first MoveEx takes x to SCREEN_X + 512, past the right side, so VX becomes
        ' -1; the next two give 511 and 510. At SCREEN_X, one step left gives SCREEN_X - 1 and VX
        ' = 1, and the next step gives SCREEN_X again.
        Dim vBird As New Bird(SCREEN_X + 511, 64)
        vBird.MoveEx()
        vBird.MoveEx()
        vBird.MoveEx()
        Assert.Equal({SCREEN_X + 510, -1}, {vBird.X, vBird.VX})
        vBird.SetLocate(SCREEN_X, 64)
        vBird.MoveEx()
        vBird.MoveEx()
        Assert.Equal({SCREEN_X, 1}, {vBird.X, vBird.VX})
    End Sub

    <Fact>
    Sub RickWithHisTopAtABirdsMiddleBouncesDown()
        Init()
        GameInit()
        ' The bird flies onto Rick as he rises to y = 448; bounced down, he falls out next frame.
        oBird(0).SetLocate(299, 432)
        oRick.SetLocate(300, 449)
        modMain.Main()
        Assert.Equal({0, 449}, {vExitStat, oRick.Y})
        ' Exactly one match means the bounce sound played once, with play type 1.
        Assert.Single(Text.RegularExpressions.Regex.Matches(vOut.ToString(), "poyo\.mp3 1"))
    End Sub

    <Fact>
    Sub HittingABlockBreaksItAndResetsTheRate()
        Init()
        GameInit()
        vRate = 8
        ' Rick is put just inside block 8's top, and Esc ends the round after that one frame; the
        ' block must be gone and the rate back to 1.
        oRick.SetLocate(SCREEN_X + 32 * 8, 417)
        Key(Keys.Escape)
        modMain.Main()
        Assert.Null(oBlock(8))
        Assert.Equal(1, vRate)
        Assert.Contains("Break.mp3 1", vOut.ToString())
    End Sub

    <Fact>
    Sub CatchingTheBallAddsTheRateAndDoublesItUpTo255()
        Init()
        GameInit()
        vRate = 200
        ' Once Main has placed the ball, it is put on Rick until he catches it; then Esc ends the round.
        Dim vTimer As New Timer With {.Interval = 1}
        AddHandler vTimer.Tick, Sub()
                                    ' A score still at 0 means the ball has not been caught yet.
                                    If (vScore = 0) Then
                                        oItem.SetLocate(oRick.X, oRick.Y)
                                    Else
                                        vTimer.Stop()
                                        Key(Keys.Escape)
                                    End If
                                End Sub
        vTimer.Start()
        modMain.Main()
        ' Worked: the catch adds the rate 200 to the score 0, giving 200, and doubling 200 gives
        ' 400, which is held at 255.
        Assert.Equal({200, 255}, {vScore, vRate})
        Assert.Contains("res.wav 1", vOut.ToString())
    End Sub

    <Fact>
    Sub MusicLoopsDuringARoundAndStopsWhenTheTitleComesBack()
        Init()
        GameInit()
        ' Below the bottom, Rick falls out after one frame and the round ends.
        oRick.SetLocate(200, SCREEN_H)
        modMain.Main()
        Key(Keys.Space)
        Title()
        ' Exactly two lines are expected: the music played with type 3 (loop) during the round,
        ' then stopped by Title.
        Assert.Equal({"PlaySoundMem archive\BGM.mp3 3", "StopSoundMem archive\BGM.mp3"}, vOut.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

    <Fact>
    Sub HitChecksFindOverlapsAndTheSamePlaceButNotEdgesThatOnlyTouch()
        GameInit()
        ' Blocks 3 and 4 both overlap Rick: the lowest index wins, and a broken block is passed over.
        Assert.Equal(4, HitAt(SCREEN_X + 112, 400, AddressOf CheckHitRickAndBlock))
        oBlock(3) = Nothing
        Assert.Equal(5, HitAt(SCREEN_X + 112, 400, AddressOf CheckHitRickAndBlock))
        ' Rick placed exactly on block 5 (x = SCREEN_X + 160, y = 416) gives 6.
        Assert.Equal(6, HitAt(SCREEN_X + 160, 416, AddressOf CheckHitRickAndBlock))
        ' Above block 5 with edges only touching, nothing is found.
        Assert.Equal(0, HitAt(SCREEN_X + 160, 384, AddressOf CheckHitRickAndBlock))
        For i = 0 To BIRDS_MAX - 1
            oBird(i).SetLocate(300, 200)
        Next
        ' All birds share one place, so the first index, 0, is reported as 1.
        Assert.Equal(1, HitAt(300, 200, AddressOf CheckHitRickAndBird))
        ' The bird ends at x = 332 where Rick begins; touching edges give 0.
        Assert.Equal(0, HitAt(332, 200, AddressOf CheckHitRickAndBird))
        oItem = New Item(100, 100)
        Assert.Equal(1, HitAt(100, 100, AddressOf CheckHitRickAndItem))
        ' Above the ball with edges only touching, no catch is found.
        Assert.Equal(0, HitAt(100, 68, AddressOf CheckHitRickAndItem))
    End Sub

End Class
