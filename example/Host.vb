Imports MediaPortal.Dialogs
Imports MediaPortal.GUI.Library
Imports Radio = InternetRadioPlugin.InternetRadioPlugin

' Example host: does MediaPortal's part. It loads the plug-in, opens its window and passes the
' commands typed on standard input on, one a line: select N, click ID, menu, setup.
Public Module Host

    ' --- Plugin: the plug-in as the host loaded it ---------------------
    Public Plugin As Radio.InternetRadioPlugin

    Public Sub Main()
        Start()
        Show()
        Dim myLine As String = Console.ReadLine()
        Do Until myLine Is Nothing
            Try
                Run(myLine)
            Catch ex As Exception
                ' The host logs what a window's handler throws and goes on
                Console.WriteLine("Error: " & ex.Message)
            End Try
            Show()
            myLine = Console.ReadLine()
        Loop
    End Sub

    ' --- Load the plug-in and open its window as its home button would -
    ' (the config folder is the stand-in's, by default the program's folder)
    Public Sub Start()
        GUIGraphicsContext.Skin = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "skin")
        Plugin = New Radio.InternetRadioPlugin()
        Dim myText As String = "", myImage As String = "", myFocus As String = "", myPicture As String = ""
        If Plugin.GetHome(myText, myImage, myFocus, myPicture) Then Console.WriteLine("Home: " & myText & " " & myPicture)
        For Each myWindow As GUIWindow In {Plugin, New Radio.InternetRadioConfig(), New VirtualKeyboard()}
            myWindow.Init()
            GUIWindowManager.Add(myWindow)
        Next
        GUIWindowManager.ActivateWindow(Plugin.GetWindowId())
    End Sub

    ' --- Pass a command on to the active window ------------------------
    Public Sub Run(ByVal Command As String)
        Dim myWords() As String = Split(Command, " ")
        Dim myWindow As GUIWindow = GUIWindowManager.ActiveWindow
        Select Case myWords(0)
            Case "select" : myWindow.Controls.OfType(Of GUIListControl)().First().SelectedIndex = CInt(myWords(1)) - 1
            Case "click" : myWindow.Click(CInt(myWords(1)))
            Case "menu" : myWindow.ShowContextMenu()
            Case "setup" : Plugin.ShowPlugin()
        End Select
    End Sub

    ' --- Print the active window ---------------------------------------
    Private Sub Show()
        Console.WriteLine("Window " & GUIWindowManager.ActiveWindow.GetID)
        For Each myControl As GUIControl In GUIWindowManager.ActiveWindow.Controls
            Console.WriteLine("  " & myControl.GetID & " " & myControl.Label)
            Dim myList = TryCast(myControl, GUIListControl)
            If myList Is Nothing Then Continue For
            For i As Integer = 0 To myList.Items.Count - 1
                Console.WriteLine(If(i = myList.SelectedIndex, "   > ", "     ") & (i + 1) & " " & myList.Items(i).Label)
            Next
            Console.WriteLine("     ItemsPerPage " & myList.ItemsPerPage)
        Next
    End Sub

End Module
