' accès aux fichiers texte de la protection
Public Class textes

    ' création du fichier
    Public Sub creer(ByVal fichier As String)
        System.IO.File.Create(fichier).Close()
    End Sub

    ' écriture d'une valeur à la suite, en ligne
    Public Sub ecrire(ByVal fichier As String, ByVal valeur As String)
        System.IO.File.AppendAllText(fichier, valeur & Environment.NewLine)
    End Sub

    ' écriture du fichier à neuf avec la seule valeur
    Public Sub ecrirenouveau(ByVal fichier As String, ByVal valeur As String)
        System.IO.File.WriteAllText(fichier, valeur & Environment.NewLine)
    End Sub

    ' lecture de la première ligne
    Public Function lire1(ByVal fichier As String) As String
        Using lecteur As New System.IO.StreamReader(fichier)
            Return (lecteur.ReadLine())
        End Using
    End Function

End Class
