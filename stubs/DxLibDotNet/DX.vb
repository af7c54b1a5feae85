''' <summary>
''' Stand-in for DxLib's .NET wrapper, which needs a Windows DLL: it draws in a Windows Forms
''' window, and as there is no sound device here, its sounds only print what they are asked to do.
''' </summary>
Public Class DX

    ''' <summary>
    ''' Key codes here are Windows Forms Keys values, unlike DxLib, whose KEY_INPUT constants are
    ''' DirectInput scan codes, so a raw key number passed to CheckHitKey means a different key in
    ''' this stub.
    ''' </summary>
    Public Const DX_SCREEN_BACK As Integer = -2
    Public Const KEY_INPUT_SPACE As Integer = Keys.Space
    Public Const KEY_INPUT_ESCAPE As Integer = Keys.Escape
    Public Const KEY_INPUT_LEFT As Integer = Keys.Left
    Public Const KEY_INPUT_RIGHT As Integer = Keys.Right

    Private Shared vTitle As String
    Private Shared vForm As Form
    Private Shared vKeys As HashSet(Of Keys)
    Private Shared vBack As Bitmap
    Private Shared vScreen As Graphics
    Private Shared ReadOnly vFont As New Font(FontFamily.GenericMonospace, 16, GraphicsUnit.Pixel)
    Private Shared ReadOnly vGraphs As New List(Of Bitmap)
    Private Shared ReadOnly vSounds As New List(Of String)
    Private Shared ReadOnly vRandom As New Random()
    Private Shared ReadOnly vBlackKey As New ImageAttributes()

    Public Shared Function SetWindowText(pText As String) As Integer
        vTitle = pText
        Return 0
    End Function

    Public Shared Function DxLib_Init() As Integer
        vForm = New Form With {.Text = vTitle, .ClientSize = New Size(640, 480)}
        vKeys = New HashSet(Of Keys)
        AddHandler vForm.KeyDown, Sub(s, e) vKeys.Add(e.KeyCode)
        AddHandler vForm.KeyUp, Sub(s, e) vKeys.Remove(e.KeyCode)
        vBack = New Bitmap(640, 480)
        ' Pure black is DxLib's transparent colour.
        vBlackKey.SetColorKey(Color.Black, Color.Black)
        vForm.Show()
        Return 0
    End Function

    ''' <summary>
    ''' pScreen is ignored and every draw goes to the one back bitmap, unlike DxLib, which switches
    ''' drawing to whichever screen it is given.
    ''' </summary>
    Public Shared Function SetDrawScreen(pScreen As Integer) As Integer
        vScreen = Graphics.FromImage(vBack)
        Return 0
    End Function

    Public Shared Function DxLib_End() As Integer
        vForm.Dispose()
        Return 0
    End Function

    Public Shared Function ProcessMessage() As Integer
        Application.DoEvents()
        Return If(vForm.IsDisposed, -1, 0)
    End Function

    Public Shared Function GetRand(pMax As Integer) As Integer
        Return vRandom.Next(pMax + 1)
    End Function

    Public Shared Function GetColor(pRed As Integer, pGreen As Integer, pBlue As Integer) As Integer
        Return Color.FromArgb(pRed, pGreen, pBlue).ToArgb()
    End Function

    Public Shared Function CheckHitKey(pKey As Integer) As Integer
        Return If(vKeys.Contains(pKey), 1, 0)
    End Function

    Public Shared Function WaitTimer(pMilliseconds As Integer) As Integer
        Thread.Sleep(pMilliseconds)
        Return 0
    End Function

    Public Shared Function LoadGraph(pPath As String) As Integer
        Try
            ' A 32-bit copy, as the colour key works on that under Mono.
            Using vImage = Image.FromFile(pPath.Replace("\"c, "/"c))
                vGraphs.Add(New Bitmap(vImage))
            End Using
        Catch
            Return -1
        End Try
        Return vGraphs.Count - 1
    End Function

    Public Shared Function ClearDrawScreen() As Integer
        vScreen.Clear(Color.Black)
        Return 0
    End Function

    Public Shared Function DrawGraph(pX As Integer, pY As Integer, pHandle As Integer, pTransFlag As Integer) As Integer
        Dim vGraph = vGraphs(pHandle)
        vScreen.DrawImage(vGraph, New Rectangle(pX, pY, vGraph.Width, vGraph.Height), 0, 0, vGraph.Width, vGraph.Height, GraphicsUnit.Pixel,
                          If(pTransFlag <> 0, vBlackKey, Nothing))
        Return 0
    End Function

    Public Shared Function DrawString(pX As Integer, pY As Integer, pText As String, pColor As Integer) As Integer
        Using vBrush As New SolidBrush(Color.FromArgb(pColor))
            vScreen.DrawString(pText, vFont, vBrush, pX, pY)
        End Using
        Return 0
    End Function

    Public Shared Function ScreenFlip() As Integer
        If (vForm.IsDisposed) Then Return -1
        Using vGraphics = vForm.CreateGraphics()
            vGraphics.DrawImageUnscaled(vBack, 0, 0)
        End Using
        ' Under Mono the drawing reaches the X server only when the window's messages are handled.
        Return ProcessMessage()
    End Function

    Public Shared Function LoadSoundMem(pPath As String) As Integer
        If (Not File.Exists(pPath.Replace("\"c, "/"c))) Then Return -1
        vSounds.Add(pPath)
        Return vSounds.Count - 1
    End Function

    Public Shared Function PlaySoundMem(pHandle As Integer, pPlayType As Integer) As Integer
        Console.WriteLine("PlaySoundMem " & vSounds(pHandle) & " " & pPlayType)
        Return 0
    End Function

    Public Shared Function StopSoundMem(pHandle As Integer) As Integer
        Console.WriteLine("StopSoundMem " & vSounds(pHandle))
        Return 0
    End Function

End Class
