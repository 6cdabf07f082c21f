Public Class AppareilTests
    <Fact>
    Public Sub ConnecterSansTextesProposeDeLesChargerEtLesCharge()
        Using appareil As New Appareil(), appli As New Appli()
            appli.Reponses.Enqueue(DialogResult.Yes)
            appli.Poster("connect:" & appareil.Port)
            appli.Attendre("setDeviceConnectedFromVB(true, """ & appareil.Port & """)")
            appareil.AttendreLigne("aok : connexionok, txtko")
            appli.AttendreBoite("Les charger maintenant ?")
            Assert.Contains("version 1 : finiok", appareil.AttendreLigne("txt : "))
            appli.Attendre("finishTransferProgress(""Textes chargés")
            appli.Poster("connect:" & appareil.Port)
            Assert.Equal("aok : connexionok", appareil.AttendreLigne("aok : "))
        End Using
    End Sub
End Class
