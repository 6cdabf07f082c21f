Imports System.Threading

''' <summary>
''' The device stand-in on one end of a pty pair of its own; the program's end is Port.
''' Lines holds what the stand-in printed.
''' </summary>
Public Class Appareil
    Implements IDisposable

    ''' <summary>
    ''' Shared counter bumped atomically in each constructor, so every instance in one test process
    ''' gets its own link names; the second instance in process 4321 uses
    ''' "/tmp/ttyDRATETIA-test4321-2".
    ''' </summary>
    Private Shared numero As Integer = 0
    Public ReadOnly Port As String
    ''' <summary>
    ''' Lines are added by the output handler on another thread and taken out by AttendreLigne, so
    ''' every access locks the list itself.
    ''' </summary>
    Public ReadOnly Property Lignes As New List(Of String)
    Private ReadOnly socat As Process
    Private ReadOnly appareil As Process

    Public Sub New(Optional arguments As String = "", Optional demarrerAppareil As Boolean = True)
        Dim n = Interlocked.Increment(numero)
        Port = "/tmp/ttyDRATETIA-test" & Process.GetCurrentProcess().Id & "-" & n
        Dim extremite = Port & "-device"
        socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & Port & " pty,raw,echo=0,link=" & extremite) With {.UseShellExecute = False})
        Appli.Patienter(Function() IO.File.Exists(extremite), 10)
        If Not demarrerAppareil Then Exit Sub
        appareil = Process.Start(New ProcessStartInfo("mono", """" & Environment.GetEnvironmentVariable("DEVICE_EXE") & """ " & extremite & " " & arguments) With {
                                 .UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler appareil.OutputDataReceived, Sub(s, e)
                                                    ' Data is Nothing once the output stream closes, so
                                                    ' nothing is added for it.
                                                    If e.Data Is Nothing Then Exit Sub
                                                    SyncLock Lignes
                                                        Lignes.Add(e.Data)
                                                    End SyncLock
                                                End Sub
        appareil.BeginOutputReadLine()
        ' The constructor returns only after the ready line, so a test can post at once.
        AttendreLigne("appareil prêt")
    End Sub

    ''' <summary>The device end, for a test that plays the device itself.</summary>
    Public ReadOnly Property Extremite As String
        Get
            Return Port & "-device"
        End Get
    End Property

    ''' <summary>
    ''' Removes the line it returns, so a later wait with the same prefix needs a new line; on
    ''' timeout it throws, listing every line not yet taken.
    ''' </summary>
    Public Function AttendreLigne(debut As String, Optional secondes As Integer = 60) As String
        Dim l As String = Nothing
        If Not Appli.Patienter(Function()
                                   SyncLock Lignes
                                       l = Lignes.FirstOrDefault(Function(x) x.StartsWith(debut))
                                       If l IsNot Nothing Then Lignes.Remove(l)
                                   End SyncLock
                                   Return l IsNot Nothing
                               End Function, secondes) Then Throw New Xunit.Sdk.XunitException("the device printed no " & debut & vbLf & String.Join(vbLf, Lignes))
        Return l
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In {appareil, socat}
            Try
                If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill()
            Catch
            End Try
        Next
    End Sub
End Class
