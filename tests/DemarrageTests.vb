''' <summary>
''' Checks that at startup the page holds the WebView bridge and the setRecosFromVB handler, and
''' that the scripts sent, joined by line feeds, are exactly four in a fixed order: COM ports, ZR 1,
''' points, empty averages, with no message box shown.
''' </summary>
Public Class DemarrageTests
    <Fact>
    Public Sub AuChargementLaPageRecoitPortsZrRecosEtMoyennes()
        Using appli As New Appli()
            Assert.Contains("window.chrome.webview", appli.Page)
            Assert.Contains("function setRecosFromVB", appli.Page)
            Dim scripts = String.Join(vbLf, appli.Scripts)
            Assert.Matches("^setComPortsFromVB\(\[.*\]\);\nsetZrFromVB\(1\);\nsetRecosFromVB\(\[.*\]\);\nsetMoyennesFromVB\(\[\]\);$", scripts)
            Assert.Empty(appli.Boites)
        End Using
    End Sub
End Class
