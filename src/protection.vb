''' <summary>
''' A Windows form that gates use of the program behind a key derived from a per-machine random
''' code, with a limited count of free trial launches. On load it closes at once if the stored key
''' matches the code; otherwise it creates or reads the code under a per-user ApplicationData
''' folder, shows it, and runs test() to count down trial uses. Button1 checks a typed key and saves
''' it, and Button3 opens a mail message carrying the code. Callers read Essai() after the form
''' closes, and it depends on the state left in Nombre, nombreEssai and fin.
''' </summary>
Public Class protection
    ''' <summary>
    ''' Nombre is the code shown to the user, and calcul(Nombre) is the key expected for it. fin is
    ''' set to 1 only by Button5, which forces Essai to return False.
    ''' </summary>
    Dim Nombre As Integer, fin As Integer
    ''' <summary>
    ''' nombreEssai holds the remaining free uses read by test(). It stays 0 when a key file exists
    ''' or the count is used up, and then Button1 rejects a wrong key without closing.
    ''' </summary>
    Dim nombreEssai As Integer
    Dim accesTexte As New textes
    Dim nomfich1 As String, nomfich2 As String  ' variations 1 (code) et 2 (clef)
    Dim mailAdresse As String   ' mail
    Dim adresseProtect As String    ' adresse fichiers
    Dim nomfich3 As String, nomfich4 As String ' nombre utilisations et dtime4 
    Dim nomfich5 As String, nomfich6 As String 'variation 5 et 6
    Dim nomfich7 As String, nomfich8 As String, nomfich9 As String, nomfich10 As String, nomfich11 As String    'variations 7 à 11

    ' declaration des dates
    Dim dtime1 As Date
    Dim dtime2 As Date
    Dim dtime3 As Date

    ''' <summary>
    ''' Only paths and fixed dates are set up here; no file is touched until the form loads. The
    ''' dates are used only as timestamps for the folder and files.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        'adresse du dossier de protection et des fichiers
        adresseProtect = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "LAM100")
        nomfich1 = System.IO.Path.Combine(adresseProtect, "variation1.txt")
        nomfich2 = System.IO.Path.Combine(adresseProtect, "variation2.txt")
        nomfich3 = System.IO.Path.Combine(adresseProtect, "variation3.txt")
        nomfich4 = System.IO.Path.Combine(adresseProtect, "variation4.txt")
        nomfich5 = System.IO.Path.Combine(adresseProtect, "variation5.txt")
        nomfich6 = System.IO.Path.Combine(adresseProtect, "variation6.txt")
        nomfich7 = System.IO.Path.Combine(adresseProtect, "variation7.txt")
        nomfich8 = System.IO.Path.Combine(adresseProtect, "variation8.txt")
        nomfich9 = System.IO.Path.Combine(adresseProtect, "variation9.txt")
        nomfich10 = System.IO.Path.Combine(adresseProtect, "variation10.txt")
        nomfich11 = System.IO.Path.Combine(adresseProtect, "variation11.txt")
        'dates erratiques
        dtime1 = New Date(1998, 3, 17, 4, 12, 51)
        dtime2 = New Date(2001, 11, 2, 23, 47, 6)
        dtime3 = New Date(1996, 7, 29, 13, 5, 38)
        'adresse mail du fabriquant (à remplacer par la vraie)
        mailAdresse = "contact@example.com"
    End Sub

    Private Sub protection_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' With a valid key the form closes without running test(), so nombreEssai stays 0, but
            ' Essai still returns True through clefOK.
            If clefOK() = True Then
                Me.Close()
            Else
                'Création du dossier de protection
                If Not (System.IO.Directory.Exists(adresseProtect)) Then     'creation du dossier de protection si il n'existe pas
                    ' The inner Try lets loading continue if the folder cannot be created. Later
                    ' file writes would then throw, and the outer Catch ends the load silently.
                    Try
                        System.IO.Directory.CreateDirectory(adresseProtect)     ' création
                        System.IO.Directory.SetCreationTime(adresseProtect, dtime1)         ' on crée des dates erratiques
                        System.IO.Directory.SetLastAccessTime(adresseProtect, dtime3)
                        System.IO.Directory.SetLastWriteTime(adresseProtect, dtime3)
                    Catch ex2 As Exception
                    End Try
                End If

                'Création du fichier de variation1 ( si il n' existe pas dans le dossier de protection)
                If Not (System.IO.File.Exists(nomfich1)) Then    ' variation 1 non existante
                    ' The code is generated once and saved to disk, so the same user keeps the
                    ' same code, and therefore the same key, across runs.
                    Nombre = nombreCree()
                    accesTexte.creer(nomfich1)
                    accesTexte.ecrire(nomfich1, Nombre.ToString)
                Else
                    ' lecture
                    Nombre = Integer.Parse(accesTexte.lire1(nomfich1))
                End If

                ' This label text is also reused as the mail subject in Button3.
                Label1.Text = "le code est : " + Nombre.ToString

                ' verification du temps d'utilisation

                test()


            End If
        Catch ex As Exception
        End Try

    End Sub

    'fonction creation du nombre alèatoire
    Private Function nombreCree() As Integer
        Try
            Dim nombre As Integer
            Randomize()
            ' Rnd returns a value in [0,1), so the code ranges from 10000 to just under 910000.
            ' For example, Rnd = 0.5 gives 460000. Randomize seeds the generator from the system
            ' timer.
            nombre = Int(Int(900000 * Rnd() + 10000))
            Return (nombre)
        Catch ex As Exception
        End Try


    End Function

    ' fonction de calcul de la clef
    Public Function calcul(ByVal nombre As Integer) As Integer
        Try
            Dim resultat As Integer
            ' For nombre 460000, Log(230000) ≈ 12.3458, and 12.3458 × 138075 floors to about
            ' 1704650. Math.Floor returns a Double that is converted to Integer. For nombre 0 the
            ' log is minus infinity, the conversion throws, and the empty Catch makes the function
            ' return 0.
            resultat = Math.Floor(Math.Log(nombre / 2) * 138075)  ' jolie formule
            Return (resultat)
        Catch ex As Exception
        End Try

    End Function

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Resets the key entry box.
        NumericUpDown1.Value = 0
    End Sub

    'code validation
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Try
            ' The key is recomputed from Nombre on each click rather than stored in a field.
            If NumericUpDown1.Value = calcul(Nombre) Then
                If Not (System.IO.File.Exists(nomfich2)) Then
                    accesTexte.creer(nomfich2)
                End If
                ' The computed key is written, not the typed value. clefOK later recomputes it
                ' from nomfich1, so the two files must stay paired.
                accesTexte.ecrirenouveau(nomfich2, calcul(Nombre).ToString)
                MessageBox.Show("Clef validée", "Attention", System.Windows.Forms.MessageBoxButtons.OK)

                Me.Close()
            ElseIf nombreEssai > 0 Then
                ' A wrong key during the trial still closes the form, and Essai then returns True
                ' through nombreEssai.
                MessageBox.Show("Clef non validée, vous êtes en période d'essais", _
            "Attention", System.Windows.Forms.MessageBoxButtons.OK)
                Me.Close()

            Else
                ' With no trial uses left, the form stays open and the entry is cleared so the
                ' user can retry.
                MessageBox.Show("la clef ne vous appartient pas, contactez le fabriquant", "avertissement", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                NumericUpDown1.Value = 0
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Try
            ' The subject carries the displayed code, so the reply can be matched to this
            ' machine's code.
            OpenEmail(mailAdresse, Label1.Text + " LAM100", "Merci d'indiquer le nom du laboratoire et la ville")
        Catch ex As Exception
        End Try


    End Sub

    'fonction pour envoyer mail pour avoir la clé
    Public Function OpenEmail(ByVal EmailAddress As String, ByVal Subject As String, Optional ByVal Body As String = "Merci d'indiquer le nom du laboratoire et la ville") As Boolean

        ' Returns TRUE/FALSE if the E-Mail application was successfully opened or not
        Dim MailTo As String

        ' The result starts as True, and only a failure of Process.Start changes it to False.
        OpenEmail = True
        MailTo = EmailAddress

        ' create "mailto:emailaddress?subject=somesubject&body=somebody"
        '
        If LCase(Strings.Left(MailTo, 7)) <> "mailto:" Then
            MailTo = "mailto:" & MailTo
        End If

        If Subject <> "" Then
            MailTo = MailTo & "?subject=" & Subject
        End If

        If Body <> "" Then
            ' The body uses "?" when there is no subject and "&" when there is one. For example, X
            ' with subject S and body B becomes "mailto:X?subject=S&body=B".
            MailTo = MailTo & IIf(Subject = "", "?", "&")
            MailTo = MailTo & "body=" & Body
        End If

        ' Send the MailTo-String to the EMail application
        Try
            ' Process.Start hands the mailto URI to the shell, which opens the default mail
            ' handler.
            Diagnostics.Process.Start(MailTo)
        Catch
            OpenEmail = False
        End Try

    End Function

    ' test d'utilisation du logiciel
    Private Sub test()
        Try
            ' Once the key file exists, whether or not its key is valid, no trial uses are counted
            ' or granted.
            If Not (System.IO.File.Exists(nomfich2)) Then      'si le fichier de contrôle n'existe pas 

                If Not (System.IO.File.Exists(nomfich3)) Then      '       si le fichier du compteur n'existe pas   
                    'utilisations gratuites
                    Button4.Visible = True
                    Button4.Text = "Vous avez 10 utilisations gratuites"
                    ' The first run grants 10 uses for this session and stores 9 for the next run.
                    nombreEssai = 10

                    'Création du fichier3 avec le nombre d'utilisations restantes
                    accesTexte.creer(nomfich3)      ' acte physique
                    accesTexte.ecrire(nomfich3, 9)
                    ' The counter file gets fixed timestamps instead of the real creation time.
                    System.IO.File.SetCreationTime(nomfich3, dtime1)
                    System.IO.File.SetLastAccessTime(nomfich3, dtime1)
                    System.IO.File.SetLastWriteTime(nomfich3, dtime1)


                    ' Files 5 to 11 are created only when missing, with fixed contents and dates,
                    ' and this class never reads them back.
                    If Not (System.IO.File.Exists(nomfich5)) Then
                        accesTexte.creer(nomfich5)
                        accesTexte.ecrire(nomfich5, 12248)
                        System.IO.File.SetCreationTime(nomfich5, dtime2)
                        System.IO.File.SetLastAccessTime(nomfich5, dtime2)
                        System.IO.File.SetLastWriteTime(nomfich5, dtime2)

                    End If
                    If Not (System.IO.File.Exists(nomfich6)) Then
                        accesTexte.creer(nomfich6)
                        accesTexte.ecrire(nomfich6, 2008)
                        System.IO.File.SetCreationTime(nomfich6, dtime1)
                        System.IO.File.SetLastAccessTime(nomfich6, dtime1)
                        System.IO.File.SetLastWriteTime(nomfich6, dtime1)

                    End If

                    If Not (System.IO.File.Exists(nomfich7)) Then
                        accesTexte.creer(nomfich7)
                        accesTexte.ecrire(nomfich7, 7259)
                        System.IO.File.SetCreationTime(nomfich7, dtime3)
                        System.IO.File.SetLastAccessTime(nomfich7, dtime3)
                        System.IO.File.SetLastWriteTime(nomfich7, dtime3)

                    End If

                    If Not (System.IO.File.Exists(nomfich8)) Then
                        accesTexte.creer(nomfich8)
                        accesTexte.ecrire(nomfich8, 159877412)
                        System.IO.File.SetCreationTime(nomfich8, dtime1)
                        System.IO.File.SetLastAccessTime(nomfich8, dtime1)
                        System.IO.File.SetLastWriteTime(nomfich8, dtime1)

                    End If
                    If Not (System.IO.File.Exists(nomfich9)) Then
                        accesTexte.creer(nomfich9)
                        accesTexte.ecrire(nomfich9, 968746546)
                        System.IO.File.SetCreationTime(nomfich9, dtime1)
                        System.IO.File.SetLastAccessTime(nomfich9, dtime1)
                        System.IO.File.SetLastWriteTime(nomfich9, dtime1)

                    End If
                    If Not (System.IO.File.Exists(nomfich10)) Then
                        accesTexte.creer(nomfich10)
                        accesTexte.ecrire(nomfich10, 9)
                        System.IO.File.SetCreationTime(nomfich10, dtime2)
                        System.IO.File.SetLastAccessTime(nomfich10, dtime2)
                        System.IO.File.SetLastWriteTime(nomfich10, dtime2)

                    End If
                    If Not (System.IO.File.Exists(nomfich11)) Then
                        accesTexte.creer(nomfich11)
                        accesTexte.ecrire(nomfich11, 52)
                        System.IO.File.SetCreationTime(nomfich11, dtime3)
                        System.IO.File.SetLastAccessTime(nomfich11, dtime3)
                        System.IO.File.SetLastWriteTime(nomfich11, dtime3)

                    End If
                Else
                    Dim res As Integer


                    ' lecture
                    res = Integer.Parse(accesTexte.lire1(nomfich3))
                    ' Stored counts 9 down to 1 each allow one more run, giving 10 trial launches
                    ' in all with the first run. At 0 nothing is shown and nombreEssai stays 0.
                    If res > 0 Then
                        Button4.Visible = True
                        Button4.Text = "vous avez " & res & " utilisations"
                        nombreEssai = res
                        ' ecriture
                        accesTexte.ecrirenouveau(nomfich3, res - 1)
                    End If


                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click

    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        ' Marks that the user chose to quit, so Essai refuses even during the trial or with a
        ' valid key.
        fin = 1
        Me.Close()
    End Sub

    ' essai de fonctionnement
    Public Function Essai() As Boolean
        Dim resu As Integer

        ' The order matters: the fin check comes first and overrides both the trial count and the
        ' key.
        resu = nombreEssai
        If fin = 1 Then
            Return (False)
        ElseIf resu > 0 Then
            Return (True)
        ElseIf clefOK() = True Then
            Return (True)
        Else
            Return (False)
        End If
    End Function

    ' lecture des fichiers de cle
    Public Function clefOK() As Boolean
        ' Both files must exist. Integer.Parse throws on malformed content, and this function does
        ' not catch it, so the exception reaches the caller; in the Load handler the outer Catch
        ' absorbs it.
        If System.IO.File.Exists(nomfich2) Then      'si le fichier de clé existe
            If System.IO.File.Exists(nomfich1) Then      'si le fichier de nombre existe
                If (Integer.Parse(accesTexte.lire1(nomfich2)) = calcul((Integer.Parse(accesTexte.lire1(nomfich1))))) Then
                    Return (True)
                End If
            End If
        End If
        Return (False)
    End Function

End Class
