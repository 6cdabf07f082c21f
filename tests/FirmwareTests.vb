Imports System.IO
Imports System.IO.Ports

''' <summary>The firmware jobs, from the page through form1 and BootloaderSblx, against the device stand-in.</summary>
Public Class FirmwareTests
    ''' <summary>
    ''' Three record lines plus a blank one. The programming run reports 3 records, so the blank
    ''' line is not counted. The path depends only on the process id, so each call in a process
    ''' overwrites the same file.
    ''' </summary>
    Private Shared Function FichierCry() As String
        Dim chemin = Path.Combine(Path.GetTempPath(), "dratetia-test-" & Process.GetCurrentProcess().Id & ".cry")
        File.WriteAllLines(chemin, {":020000040000FA", ":10000000FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFF00", "", ":00000001FF"})
        Return chemin
    End Function

    Private Shared Sub Capturer(appli As Appli, appareil As Appareil)
        appli.Poster("com-changed:" & appareil.Port)
        appli.Poster("firmware-capture-target")
        ' Right after the capture, the page is told the device is not connected on that port.
        appli.Attendre("setDeviceConnectedFromVB(false, """ & appareil.Port & """)")
        appli.Attendre("appendProgrammerStatusFromVB(""Cible capturée."")")
    End Sub

    <Fact>
    Public Sub OuvrirCapturerProgrammerRedemarrerPuisLesTextesSontDemandes()
        Using appareil As New Appareil(), appli As New Appli()
            Dim cry = FichierCry()
            appli.Fichiers.Enqueue(cry)
            appli.Poster("firmware-open-cry")
            appli.Attendre("setFirmwareFileFromVB(""" & cry & """)")
            Capturer(appli, appareil)
            ' The device logs the capture it received.
            appareil.AttendreLigne("sblx : cible capturée")
            appli.Poster("firmware-program-pic")
            appli.Attendre("showFirmwareProgress(3, ")
            appli.Attendre("setFirmwareProgress(3,3,")
            ' The progress bar is set for 3 records, reaches 3 of 3, and the end message gives the
            ' same count.
            appli.Attendre("finishFirmwareProgress(""Programmation terminée : 3 enregistrements.")
            appareil.AttendreLigne("prog : 3 enregistrement(s) programmé(s) ; fin : finok")
            appli.Poster("firmware-reset-target")
            appareil.AttendreLigne("rst : redémarrage du programme")
            appli.Attendre("appendProgrammerStatusFromVB(""Redémarrage de la cible : fait."")")
            ' Answers No to the offer to load the texts.
            appli.Reponses.Enqueue(DialogResult.No)
            appli.Poster("connect:" & appareil.Port)
            ' The device accepts the connection but reports its texts missing (txtko), which
            ' triggers that offer.
            appareil.AttendreLigne("aok : connexionok, txtko")
            appli.AttendreBoite("Les charger maintenant ?")
            ' Declining the texts still leaves the device reported as connected.
            appli.Attendre("setDeviceConnectedFromVB(true, ")
        End Using
    End Sub

    <Fact>
    Public Sub ProgrammerSansFichierOuSansCibleCaptureeNEnvoieRien()
        Using appareil As New Appareil(), appli As New Appli()
            appli.Poster("com-changed:" & appareil.Port)
            appli.Poster("firmware-program-pic")
            ' With no file chosen, the job stops at once.
            appli.Attendre("appendProgrammerStatusFromVB(""Aucun fichier firmware choisi."")")
            appli.Fichiers.Enqueue(FichierCry())
            appli.Poster("firmware-open-cry")
            appli.Attendre("setFirmwareFileFromVB(")
            ' The JSON form of the same action is also accepted. Now there is a file but no
            ' capture.
            appli.Poster("{""action"":""firmware-program-pic""}")
            appli.Attendre("appendProgrammerStatusFromVB(""La cible n'est pas capturée."")")
            appli.Poster("firmware-stop-capture")
            appli.Attendre("appendProgrammerStatusFromVB(""Capture arrêtée."")")
            ' None of these refused jobs sent anything to the device.
            Assert.Empty(appareil.Lignes)
        End Using
    End Sub

    <Fact>
    Public Sub EffacementsEtArretDeLaCapture()
        Using appareil As New Appareil(), appli As New Appli()
            Capturer(appli, appareil)
            appli.Poster("firmware-erase-all")
            appareil.AttendreLigne("ersa : tout effacé")
            appli.Attendre("appendProgrammerStatusFromVB(""Effacement total : fait."")")
            appli.Poster("firmware-erase-data")
            appareil.AttendreLigne("ersd : données effacées")
            ' The target's raw reply is shown as is.
            appli.Attendre("appendTargetResponseFromVB(""ersdok"")")
            appli.Poster("firmware-erase-program")
            appareil.AttendreLigne("ersp : programme effacé")
            appli.Attendre("appendProgrammerStatusFromVB(""Effacement du programme : fait."")")
            appli.Poster("firmware-clear-displays")
            appli.Poster("firmware-stop-capture")
            ' The first status after clearing the displays and stopping the capture is the release
            ' message.
            Assert.Equal("appendProgrammerStatusFromVB(""Cible libérée."");", appli.Attendre("appendProgrammerStatusFromVB("))
        End Using
    End Sub

    <Fact>
    Public Sub ConnecterPendantLaCaptureLibereLePortEtReussitApresRedemarrage()
        Using appareil As New Appareil(), appli As New Appli()
            Capturer(appli, appareil)
            appli.Poster("connect:" & appareil.Port)
            ' While captured, the device doesn't answer a connection, and the page is told it is
            ' not connected.
            appli.AttendreBoite("ne répond pas")
            appli.Attendre("setDeviceConnectedFromVB(false, ")
            ' Restarting the target ends the capture, and the next connection succeeds.
            appli.Poster("firmware-reset-target")
            appareil.AttendreLigne("rst : ")
            appli.Attendre("appendProgrammerStatusFromVB(""Redémarrage de la cible : fait."")")
            appli.Poster("connect:" & appareil.Port)
            appli.Attendre("setDeviceConnectedFromVB(true, """ & appareil.Port & """)")
        End Using
    End Sub

    <Fact>
    Public Sub UneCibleMuettePendantLaProgrammationFinitEnErreurEtLibereLePort()
        ' No device is started: the test plays the target itself on the other end of the port.
        Using pty As New Appareil(demarrerAppareil:=False), appli As New Appli()
            ' ReadTimeout is in milliseconds, so each ReadTo below gives up after 20 s.
            Using cible As New SerialPort(pty.Extremite, 115200) With {.ReadTimeout = 20000}
                cible.Open()
                appli.Fichiers.Enqueue(FichierCry())
                appli.Poster("firmware-open-cry")
                appli.Attendre("setFirmwareFileFromVB(")
                appli.Poster("com-changed:" & pty.Port)
                appli.Poster("firmware-capture-target")
                cible.ReadTo("sblx")
                ' Answers the capture by hand.
                cible.Write("sblxok")
                appli.Attendre("appendProgrammerStatusFromVB(""Cible capturée."")")
                ' Drops what is left of the capture exchange, so ReadTo("prog") reads only new
                ' bytes.
                cible.DiscardInBuffer()
                appli.Poster("firmware-program-pic")
                cible.ReadTo("prog")
                ' Acknowledges the start of programming and then stays silent. The program must
                ' give up with an error.
                cible.Write("progok")
                appli.Attendre("errorFirmwareProgress(""Programmation interrompue")
                ' After the error, the serial port must be closed within the bound given to
                ' Patienter.
                Assert.True(Appli.Patienter(Function() Not appli.PortSerieOuvert, 5))
            End Using
        End Using
    End Sub
End Class
