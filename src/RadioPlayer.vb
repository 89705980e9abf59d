Option Compare Text
Imports Microsoft.VisualBasic
Imports MediaPortal.Configuration
Imports System.Diagnostics

''' <summary>
''' Plays a station by starting a hidden browser on its URL. Only the title of the last started
''' station is kept to find it again.
''' </summary>
Public Class RadioPlayer

    '
    ' >>> CONSTANTS
    '
    Private Const myExe = "IExplore" ' Program to use to play the URL

    '
    ' >>> VARIABLES
    '
    ' --- MyTitle              -------------------------------------------
    Private myTitle As String = ""
    '
    ' >>> METHODS
    '
    ' --- Play ----------------------------------------------------------
    Public Sub StartPlay(ByRef Name As String, ByRef Title As String, ByRef URL As String)
        '
        ' If the player is not stopped, stop it
        StopPlay()
        '
        ' Create the process
        Dim startInfo = New ProcessStartInfo(myExe & ".exe")
        ' Wrapped in quotes so the URL is one argument; inner quotes become %22, so a"b is
        ' passed as "a%22b".
        startInfo.Arguments = """" & Replace(URL, """", "%22") & """"   ' The URL to play, as a single argument
        startInfo.WindowStyle = ProcessWindowStyle.Hidden
        ' The process object is not kept, so StopPlay finds the browser by process name and
        ' window title instead.
        Process.Start(startInfo).Dispose()
        '
        ' Save the title
        myTitle = Title
        '
    End Sub

    ' --- Stop ----------------------------------------------------------
    Public Sub StopPlay()
        '
        ' Title exists
        ' An empty title means nothing has been started since the last stop.
        If myTitle = "" Then Exit Sub
        '
        ' Stop the application
        Dim tmpProcess As Process
        For Each tmpProcess In Process.GetProcesses
            ' Match the title
            If UCase(tmpProcess.ProcessName) = UCase(myExe) Then
                ' Matches when the window title is contained in the saved title,
                ' case-insensitively. An empty window title also matches, since InStr returns
                ' 1 for an empty search string. A process without a window has the empty title
                ' (Mono gives "null" for it).
                If 0 < InStr(myTitle, If(tmpProcess.MainWindowHandle = IntPtr.Zero, "", tmpProcess.MainWindowTitle)) Then
                    ' Found the process, so stop it
                    tmpProcess.Kill()
                    tmpProcess.Dispose()
                End If
            End If
        Next
        ' Cleared so a second stop does nothing.
        myTitle = ""
        '
    End Sub

End Class
