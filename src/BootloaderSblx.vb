Imports System.IO
Imports System.IO.Ports
Imports System.Threading

''' <summary>
''' Bootloader de l'DRATETIA : capture de la cible ("sblx" toutes les 100 ms jusqu'à "sblxok"),
''' effacements, programmation d'un fichier .cry enregistrement par enregistrement, remise en
''' route. Chaque opération tourne sur son propre thread ; les erreurs passent par les événements,
''' jamais par une exception vers le formulaire.
''' </summary>
Public Class BootloaderSblx

    ''' <summary>
    ''' Drives a bootloader on a serial port. CaptureTarget polls until the target answers, and
    ''' after that ProgramPic and the erase and reset commands can talk to it. Every job goes
    ''' through Lancer, which runs one job at a time on a background thread. Each command goes
    ''' through Echange, which sends text, reads up to "ok" and compares what came before it with
    ''' the expected reply. ProgramPic needs OpenCryFile and a successful capture first. Most events
    ''' are raised on worker threads, so handlers must marshal to the UI themselves.
    ''' </summary>
    Public Event StatusMessage(message As String)
    Public Event TargetMessage(message As String)
    Public Event FirmwareFileChanged(path As String)
    Public Event FirmwareProgressStart(totalRecords As Integer, message As String)
    Public Event FirmwareProgressChanged(sentRecords As Integer, totalRecords As Integer, message As String)
    Public Event FirmwareProgressDone(message As String)
    Public Event FirmwareProgressError(message As String)

    ''' <summary>
    ''' Supplied by the caller. Operations open it when needed, and LibererPort closes it.
    ''' </summary>
    Private ReadOnly port As SerialPort
    ''' <summary>
    ''' Guards the check-and-set of occupe in Lancer and the clearing of capturee in LibererPort.
    ''' </summary>
    Private ReadOnly verrou As New Object()
    Private fichierCry As String = ""
    Private capturee As Boolean = False
    ''' <summary>
    ''' Doubles as the stop signal for the polling loop. Clearing it ends the loop after the current
    ''' pass.
    ''' </summary>
    Private captureEnCours As Boolean = False
    ''' <summary>
    ''' Set under the lock in Lancer and cleared in the worker's Finally block.
    ''' </summary>
    Private occupe As Boolean = False

    Public Sub New(port As SerialPort)
        Me.port = port
    End Sub

    ''' <summary>Arrête une capture et ferme le port que tient le bootloader.</summary>
    Public Sub LibererPort()
        ' Cleared before the lock is taken, so a running capture loop stops and its closed-port
        ' error is not reported.
        captureEnCours = False
        SyncLock verrou
            capturee = False
            Try
                If port.IsOpen Then port.Close()
            Catch
            End Try
        End SyncLock
    End Sub

    Public Sub OpenCryFile()
        Using dlg As New Windows.Forms.OpenFileDialog With {.Filter = "Firmware (*.cry)|*.cry|Tous les fichiers (*.*)|*.*", .Title = "Fichier firmware"}
            If dlg.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
            fichierCry = dlg.FileName
        End Using
        RaiseEvent FirmwareFileChanged(fichierCry)
        RaiseEvent StatusMessage("Fichier firmware : " & fichierCry)
    End Sub

    Public Sub CaptureTarget()
        If captureEnCours OrElse capturee Then
            RaiseEvent StatusMessage(If(capturee, "Cible déjà capturée.", "Capture déjà en cours."))
            Exit Sub
        End If
        ' Set before the thread starts, so a second click during start-up is refused.
        captureEnCours = True
        ' When Lancer refuses the job, no worker will clear the flag, so it is reset here.
        If Not Lancer(Sub()
                   Try
                       If Not port.IsOpen Then port.Open()
                       ' Drops stale bytes so an old "sblxok" cannot count as a capture.
                       port.DiscardInBuffer()
                       RaiseEvent StatusMessage("Capture de la cible sur " & port.PortName & " : allumez l'DRATETIA...")
                       Dim recu As String = ""
                       While captureEnCours
                           port.Write("sblx")
                           Thread.Sleep(100)
                           ' Text accumulates across passes because "sblxok" may arrive split over
                           ' two reads.
                           If port.BytesToRead > 0 Then recu &= port.ReadExisting()
                           If recu.Contains("sblxok") Then
                               capturee = True
                               RaiseEvent TargetMessage("sblxok")
                               RaiseEvent StatusMessage("Cible capturée.")
                               Exit While
                           End If
                       End While
                   Catch ex As Exception
                       ' Stays silent when StopCapture caused the failure by closing the port.
                       If captureEnCours Then RaiseEvent StatusMessage("Capture impossible : " & ex.Message)
                       LibererPort()
                   Finally
                       ' Runs on success and on failure, so a new capture can start afterwards.
                       captureEnCours = False
                   End Try
               End Sub) Then captureEnCours = False
    End Sub

    Public Sub StopCapture()
        If capturee Then
            RaiseEvent StatusMessage("Cible libérée.")
        Else
            RaiseEvent StatusMessage("Capture arrêtée.")
        End If
        LibererPort()
    End Sub

    Public Sub EraseAll()
        Commande("ersa", "Effacement total")
    End Sub

    Public Sub EraseData()
        Commande("ersd", "Effacement des données")
    End Sub

    Public Sub EraseProgram()
        Commande("ersp", "Effacement du programme")
    End Sub

    Public Sub ResetTarget()
        Commande("rst", "Redémarrage de la cible", fermer:=True)
    End Sub

    Public Sub ProgramPic()
        If fichierCry = "" OrElse Not File.Exists(fichierCry) Then
            RaiseEvent StatusMessage("Aucun fichier firmware choisi.")
            Exit Sub
        End If
        If Not capturee Then
            RaiseEvent StatusMessage("La cible n'est pas capturée.")
            Exit Sub
        End If
        ' Blank lines are removed before counting, so total equals the number of records sent.
        Dim enregistrements = File.ReadAllLines(fichierCry).Where(Function(l) l.Trim() <> "").ToArray()
        Lancer(Sub()
                   Dim total = enregistrements.Length
                   Try
                       RaiseEvent FirmwareProgressStart(total, "Programmation de " & Path.GetFileName(fichierCry))
                       ' The target must reply "progok", then a bare "ok" for each record, then
                       ' "finok". With 3 records, progress goes 1/3, 2/3, 3/3.
                       Echange("prog", "prog")
                       For i = 0 To total - 1
                           Echange(enregistrements(i) & vbCr, "")
                           RaiseEvent FirmwareProgressChanged(i + 1, total, "Enregistrement " & (i + 1) & " / " & total)
                       Next
                       Echange("fin", "fin")
                       RaiseEvent FirmwareProgressDone("Programmation terminée : " & total & " enregistrements.")
                   Catch ex As Exception
                       RaiseEvent FirmwareProgressError("Programmation interrompue : " & ex.Message)
                       LibererPort()
                   End Try
               End Sub)
    End Sub

    ''' <summary>Envoie une commande à la cible et attend sa réponse "commande" + "ok".</summary>
    Private Sub Commande(texte As String, libelle As String, Optional fermer As Boolean = False)
        Lancer(Sub()
                   Try
                       If Not port.IsOpen Then port.Open()
                       ' The reply must repeat the command. For example, "ersa" expects "ersaok".
                       Echange(texte, texte)
                       RaiseEvent StatusMessage(libelle & " : fait.")
                       ' After a reset the port is closed and capturee is cleared, so the target
                       ' must be captured again.
                       If fermer Then LibererPort()
                   Catch ex As Exception
                       RaiseEvent StatusMessage(libelle & " : échec (" & ex.Message & ").")
                       LibererPort()
                   End Try
               End Sub)
    End Sub

    Private Sub Echange(envoi As String, attendu As String)
        ' Each reply gets 5 s. A late reply makes ReadTo throw TimeoutException, which the
        ' caller's Catch handles.
        port.ReadTimeout = 5000
        ' Empties the input buffer before writing, so an earlier "ok" is not taken as this reply.
        port.DiscardInBuffer()
        port.Write(envoi)
        ' ReadTo removes the terminator, so it is added back for the event.
        Dim reponse = port.ReadTo("ok")
        RaiseEvent TargetMessage(reponse & "ok")
        If reponse <> attendu Then Throw New IOException("réponse inattendue """ & reponse & "ok""")
    End Sub

    ''' <summary>Une seule opération à la fois, sur son propre thread.</summary>
    Private Function Lancer(travail As Action) As Boolean
        SyncLock verrou
            ' The test and the set happen under one lock, so two quick clicks cannot both start a
            ' job.
            If occupe Then
                RaiseEvent StatusMessage("Opération en cours, patientez.")
                Return False
            End If
            occupe = True
        End SyncLock
        ' A background thread does not keep the process alive after the form closes.
        Dim t As New Thread(Sub()
                                Try
                                    travail()
                                Finally
                                    ' Cleared even when the job throws, so later operations are
                                    ' not blocked.
                                    occupe = False
                                End Try
                            End Sub) With {.IsBackground = True}
        t.Start()
        Return True
    End Function
End Class
