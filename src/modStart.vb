Module modStart

    ''' <summary>
    ''' The program starts here. modMain's own Main is one round, called from Game.
    ''' </summary>
    Sub Main()

        Game()

    End Sub

End Module
