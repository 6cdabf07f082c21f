Public Class DemarrageTests
    <Fact>
    Public Sub AuChargementLaPageRecoitPortsZrRecosEtMoyennes()
        Using appli As New Appli()
            Assert.Contains("window.chrome.webview", appli.Page)
            Assert.Contains("function setRecosFromVB", appli.Page)
            appli.Attendre("setComPortsFromVB([")
            appli.Attendre("setZrFromVB(1);")
            appli.Attendre("setRecosFromVB([")
            appli.Attendre("setMoyennesFromVB([")
            Assert.Empty(appli.Boites)
        End Using
    End Sub
End Class
