' exemple : joue le rôle du programme LAM100 qui appelle la protection avant de démarrer
Module Principal

    Sub Main()
        Dim protect As New LAM100.protection
        protect.ShowDialog()
        Console.WriteLine("Essai : " & protect.Essai())
        Console.WriteLine("clefOK : " & protect.clefOK())
    End Sub

End Module
