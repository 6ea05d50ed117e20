' Stand-in del juego: no es el juego real. Deja constancia de que Update lo arranco.
Module Game
    Sub Main()
        System.IO.File.AppendAllText("game.log", "Juego iniciado " & DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss") & vbCrLf)
    End Sub
End Module
