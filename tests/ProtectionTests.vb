' tests de la protection, ouverte comme le programme appelant l'ouvre (ShowDialog), sous Xvfb
Public Class ProtectionTests

    ''' <summary>
    ''' Folder where the protection keeps its text files for this test instance; the tests read and
    ''' write files there directly.
    ''' </summary>
    Private ReadOnly Dossier As String

    ' chaque test a son propre dossier de données d'application
    Public Sub New()
        ' Points XDG_CONFIG_HOME at a new random temp folder before the ApplicationData lookup
        ' below, which on Unix follows that variable, so each test instance starts with no files
        ' left by another test.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()))
        Dossier = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "LAM100")
    End Sub

    ' montre la protection, fait l'action pendant qu'elle est ouverte, puis la ferme si elle l'est encore
    Private Function Ouvrir(Optional ByVal action As Action(Of protection) = Nothing) As protection
        Dim f As New protection
        Dim erreur As Exception = Nothing
        ' ShowDialog blocks until the form closes, so the action runs from a timer tick on the
        ' dialog's own message loop while the form is open.
        Dim minuteur As New Timer With {.Interval = 50}
        AddHandler minuteur.Tick, Sub()
                                      ' The timer is stopped first so the tick runs once, even if
                                      ' the action opens its own modal box and pumps messages
                                      ' again.
                                      minuteur.Stop()
                                      Try
                                          If action IsNot Nothing Then action(f)
                                      Catch ex As Exception
                                          ' An exception thrown inside the tick would not reach
                                          ' the test, so it is kept here and rethrown once
                                          ' ShowDialog has returned.
                                          erreur = ex
                                      End Try
                                      ' If the action did not close the form, it is closed here;
                                      ' otherwise ShowDialog would never return and the test would
                                      ' hang.
                                      If f.Visible Then f.Close()
                                  End Sub
        minuteur.Start()
        f.ShowDialog()
        minuteur.Dispose()
        If erreur IsNot Nothing Then Throw erreur
        Return f
    End Function

    Private Function Champ(ByVal f As protection) As NumericUpDown
        Return CType(f.Controls("NumericUpDown1"), NumericUpDown)
    End Function

    ' clique sur le bouton, ferme la boîte de message qu'il ouvre et rend son texte (champ msgbox_text de Mono)
    Private Function Message(ByVal f As protection, ByVal bouton As String) As String
        Dim texte As String = Nothing
        Dim minuteur As New Timer With {.Interval = 50}
        AddHandler minuteur.Tick, Sub()
                                      ' PerformClick does not return while the message box is
                                      ' modal, so the tick takes any open form other than the
                                      ' protection as that box. ToList copies the list because
                                      ' closing a form changes OpenForms during the loop.
                                      For Each boite As Form In Application.OpenForms.Cast(Of Form).ToList()
                                          If boite IsNot f Then
                                              minuteur.Stop()
                                              ' Reads the box's text through Mono's non-public
                                              ' field, which is not exposed publicly.
                                              texte = boite.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(boite)
                                              boite.Close()
                                          End If
                                      Next
                                  End Sub
        minuteur.Start()
        ' Returns only after the tick has closed the box that the click opened.
        CType(f.Controls(bouton), Button).PerformClick()
        minuteur.Dispose()
        Return texte
    End Function

    <Fact>
    Public Sub PremiereOuvertureMontreLeCodeEtDixUtilisationsPuisNeuf()
        Dim f = Ouvrir()
        Assert.True(IO.File.Exists(IO.Path.Combine(Dossier, "variation1.txt")))
        ' The first opening is expected to create exactly nine files in the folder.
        Assert.Equal(9, IO.Directory.GetFiles(Dossier).Length)
        Assert.Matches("^le code est : \d+$", f.Controls("Label1").Text)
        Assert.Equal("Vous avez 10 utilisations gratuites", f.Controls("Button4").Text)
        Assert.True(f.Essai())
        Assert.False(f.clefOK())

        ' The second opening shows the same code, and its count drops from 10 to 9.
        Dim suivante = Ouvrir()
        Assert.Equal(f.Controls("Label1").Text, suivante.Controls("Label1").Text)
        Assert.Equal("vous avez 9 utilisations", suivante.Controls("Button4").Text)
        Assert.True(suivante.Essai())
    End Sub

    <Fact>
    Public Sub UtilisationsEpuiseesClefFausseAvertitEtRemetAZero()
        ' Ten openings use up the ten free uses, so the eleventh opening below hides Button4.
        For i = 1 To 10
            Assert.True(Ouvrir().Essai())
        Next
        Dim texte As String = Nothing
        Dim f = Ouvrir(Sub(p)
                           Assert.False(p.Controls("Button4").Visible)
                           ' 1 stands as a wrong key; after the warning the form stays open and
                           ' the key field goes back to 0.
                           Champ(p).Value = 1
                           texte = Message(p, "Button1")
                           Assert.True(p.Visible)
                           Assert.Equal(0D, Champ(p).Value)
                       End Sub)
        Assert.Equal("la clef ne vous appartient pas, contactez le fabriquant", texte)
        Assert.False(f.Essai())
    End Sub

    <Fact>
    Public Sub ClefFausseEnEssaiFermeLaProtection()
        Dim texte As String = Nothing
        Dim f = Ouvrir(Sub(p)
                           Champ(p).Value = 1
                           texte = Message(p, "Button1")
                           Assert.False(p.Visible)
                       End Sub)
        Assert.Equal("Clef non validée, vous êtes en période d'essais", texte)
        ' A wrong key during the trial closes the form without writing a key file.
        Assert.False(IO.File.Exists(IO.Path.Combine(Dossier, "variation2.txt")))
        Assert.True(f.Essai())
    End Sub

    <Fact>
    Public Sub AnnulerRemetLaClefAZero()
        Ouvrir(Sub(p)
                   Champ(p).Value = 1234
                   CType(p.Controls("Button2"), Button).PerformClick()
                   Assert.Equal(0D, Champ(p).Value)
               End Sub)
    End Sub

    <Fact>
    Public Sub QuitterFermeEtEssaiRepondFaux()
        Dim f = Ouvrir(Sub(p)
                           ' Button5 quits, and Essai is then false.
                           CType(p.Controls("Button5"), Button).PerformClick()
                           Assert.False(p.Visible)
                       End Sub)
        Assert.False(f.Essai())
    End Sub

    <Fact>
    Public Sub FichierDeClefFauxNEstPasAccepte()
        Ouvrir()
        ' The first opening has already made the files, so the next opening reads this key file
        ' and rejects it.
        IO.File.WriteAllText(IO.Path.Combine(Dossier, "variation2.txt"), "1" & Environment.NewLine)
        Dim f = Ouvrir()
        Assert.False(f.clefOK())
        Assert.False(f.Essai())
    End Sub

End Class
