Option Compare Text
Imports Microsoft.VisualBasic
Imports MediaPortal.Dialogs
Imports MediaPortal.GUI.Library
Imports MediaPortal.Configuration
Imports MediaPortal.Profile
Imports MediaPortal.Util
Imports System.Diagnostics
Imports System.Runtime.InteropServices

Namespace InternetRadioPlugin

    ''' <summary>
    ''' Shared station store for both windows. Slot 0 always holds a placeholder record, so real
    ''' stations occupy slots 1 to UBound and Count equals UBound.
    ''' </summary>
    Public Class InternetRadioCommon

        ' Topic: Constants
        ' Constant: ConfigForm
        ' --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- ---
        ' *ConfigForm* Config form ID

        ' Constant: ConfigSkin
        ' --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- ---
        ' *ConfigSkin* Config form skin name

        ' Constant: MainForm
        ' --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- ---
        ' *MainForm* Main form ID

        ' Constant: MainSkin
        ' --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- ---
        ' *MainSkin* Main form skin name

        ' Constant: NewName
        ' --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- ---
        ' *NewName* New config key name
        '
        ' Format of the config file:   [Translate]
        '                               Key=Value
        '
        ' Undefined entries (blank) are replaced by key.
        '
        ' Format of settings file:      [Radio]
        '                               Count=#
        '                               1=Name|Title|URL
        '                               2=Name|Title|URL
        '                               .
        '                               .
        '                               n=?|about:blank|about:blank

        Public Const ConfigForm = 7283
        ''' <summary>
        ''' The leading backslash is needed because this name is appended directly to the current
        ''' skin folder path.
        ''' </summary>
        Public Const ConfigSkin = "\InternetRadioConfig.xml"
        Public Const MainForm = 7382
        Public Const MainSkin = "\InternetRadioMain.xml"
        ''' <summary>
        ''' Marks the placeholder in slot 0 and is passed to the config window to ask for a new
        ''' station.
        ''' </summary>
        Public Const NewName = "?"

        '
        ' >>> VARIABLES
        '
        ' --- MyConfig             -------------------------------------------
        Private Const myConfig = "InternetRadio.xml"
        Private mySettings As Settings = Nothing
        ' --- MyID                 -------------------------------------------
        Private myID As Integer
        ' --- MyStations           -------------------------------------------
        Private myStations() As String
        '
        ' >>> PROPERTIES
        '
        ' --- Return the translated text ------------------------------------
        Default Public ReadOnly Property Text(ByVal Key As String) As String
            Get
                ' When a key has no translation, the key itself is shown, so an untranslated
                ' "Save" displays as "Save".
                Dim myValue As String = mySettings.GetValue("Translate", Key)
                Return IIf((myValue = ""), Key, myValue)
            End Get
        End Property
        '
        ' >>> CONSTRUCTORS
        '
        ' --- Constructor ---------------------------------------------------
        Public Sub New(ByVal WID As Integer)
            ' Init
            myID = WID
            ' The settings file lives in the MediaPortal config directory.
            mySettings = New Settings(Config.GetFile(Config.Dir.Config, myConfig))
            ' Slot 0 is created before loading so the placeholder exists even when the file has no
            ' stations.
            ReDim myStations(0)
            ' The placeholder has three fields like every record, so splitting it on "|" yields
            ' indexes 0 to 2.
            myStations(0) = NewName & "||about:blank"
            '
            ' Load
            ' Load the saved configuration
            ConfigLoad()
        End Sub
        '
        ' >>> METHODS
        '
        ' --- Add a station -------------------------------------------------
        Public Sub Add(ByRef Name As String, ByRef Title As String, ByRef URL As String)
            ' All three fields are required; if any is blank, nothing changes. A name already in
            ' the list is replaced in place, otherwise the station is appended.
            Dim i As Integer
            ' Station
            If Name = "" Then Exit Sub
            ' Title
            If Title = "" Then Exit Sub
            ' URL
            If URL = "" Then Exit Sub
            ' Exists
            i = Index(Name)
            ' Index returns -1 when the name is not found.
            If i = -1 Then
                ' New, so expand the array
                i = UBound(myStations) + 1
                ' Preserve keeps the existing records while adding one slot at the end.
                ReDim Preserve myStations(i)
            End If
            ' Prepare record, "Name|Title|URL"
            myStations(i) = Name & "|" & Title & "|" & URL
        End Sub

        ' --- Load the saved configuration ----------------------------------
        Public Sub ConfigLoad()
            ' Reads [Radio] Count and records 1 to Count; a missing Count gives 0 and leaves only
            ' the placeholder.
            Dim i As Integer
            Dim iCount As Integer
            Dim myRecord As String
            Dim mySplit() As String
            ' Get the number of stations
            iCount = mySettings.GetValueAsInt("Radio", "Count", 0)
            ' Preserve keeps slot 0 and any slots already loaded up to the new size; slots above
            ' Count are dropped.
            ReDim Preserve myStations(iCount)
            ' Read them
            For i = 1 To iCount
                ' Record keys are the plain station number, such as "1" or "2".
                myRecord = mySettings.GetValue("Radio", i & "")
                mySplit = Split(myRecord, "|")
                If UBound(mySplit) = 2 Then myStations(i) = myRecord
            Next i
        End Sub

        ' --- Save the configuration ----------------------------------------
        Sub ConfigSave()
            ' Writes Count and records 1 to Count; slot 0 is never written. Keys above Count left
            ' from a longer list stay in the file but are not read back.
            Dim i As Integer
            Dim iCount As Integer
            ' Save the number of stations
            iCount = UBound(myStations)
            mySettings.SetValue("Radio", "Count", iCount)
            ' Write them
            For i = 1 To iCount
                mySettings.SetValue("Radio", i & "", myStations(i))
            Next i
        End Sub

        ' --- Return the count ----------------------------------------------
        Public Function Count() As Integer
            ' Because slot 0 is the placeholder, this is the number of real stations, and 0 for an
            ' empty list.
            Return UBound(myStations)
        End Function

        ' --- Remove a station from the list --------------------------------
        Public Sub Delete(ByRef Name As String)
            ' Removes a station by shifting later records down one slot, then shrinking the array.
            Dim i As Integer
            ' Station
            If Name = "" Then Exit Sub
            ' Exists
            i = Index(Name)
            ' i > 0 rules out both "not found" (-1) and the placeholder in slot 0.
            If i > 0 Then
                ' Remove the item
                For q As Integer = i To UBound(myStations) - 1
                    ' With 3 stations and i = 2, slot 3 moves to slot 2, and the array then
                    ' shrinks to UBound 2.
                    myStations(q) = myStations(q + 1)
                Next q
                ' Count() still returns the old UBound here, so the new size is one smaller.
                ReDim Preserve myStations(Count() - 1)
            End If
        End Sub

        ' --- Dialog for user to enter the requested value ------------------
        Public Function EnterRequest(ByVal Initial As String) As String
            ' Window 1002 is cast to the virtual keyboard. If it is not available, "" is returned.
            Dim myDialog As VirtualKeyboard = CType(GUIWindowManager.GetWindow(1002), VirtualKeyboard)
            If myDialog Is Nothing Then Return ""
            myDialog.Reset()
            myDialog.SetLabelAsInitialText(False)
            myDialog.Text = Initial
            ' Blocks until the keyboard closes, with this window as the parent.
            myDialog.DoModal(myID)
            ' A cancelled keyboard returns the initial value, so the edit keeps its previous text.
            If myDialog.IsConfirmed Then
                ' Return the entered value
                EnterRequest = myDialog.Text
            Else
                ' Return the initial value
                EnterRequest = Initial
            End If
        End Function

        ' --- Return the name of the station based on the Index -------------
        Public Function Name(ByRef Index As Integer) As String
            ' An index beyond the list gives ""; index 0 gives the placeholder name.
            If UBound(myStations) < Index Then Return ""
            Return Split(myStations(Index), "|")(0)
        End Function

        ' --- Return the index based on its Name ----------------------------
        Private Function Index(ByRef Name As String) As Integer
            Dim i As Integer
            Dim mySplit() As String
            ' The scan starts at 0, so looking up the placeholder name finds slot 0. The first
            ' match wins, and Option Compare Text makes the match case-insensitive.
            For i = 0 To UBound(myStations)
                mySplit = Split(myStations(i), "|")
                If mySplit(0) = Name Then Return i
            Next i
            Return -1
        End Function

        ' --- Return the title of the station based on the index ------------
        Public Function Title(ByRef Name As String) As String
            Dim i As Integer
            i = Index(Name)
            If UBound(myStations) < i Then Return ""
            ' Record fields are 0 = name, 1 = title, 2 = URL.
            Return Split(myStations(i), "|")(1)
        End Function

        ' --- Return the url of the station based on its index --------------
        Public Function URL(ByRef Name As String) As String
            Dim i As Integer
            i = Index(Name)
            If UBound(myStations) < i Then Return ""
            Return Split(myStations(i), "|")(2)
        End Function

    End Class

    ''' <summary>
    ''' Edit window for one station; the typed name, title and URL are held here until Save or
    ''' Delete.
    ''' </summary>
    Public Class InternetRadioConfig
        Inherits GUIWindow

        ' Variables
        ' *myCommon* Common code
        '
        Private myCommon As InternetRadioCommon = Nothing
        '
        Private myName As String    ' Internet radio identifier
        Private myTitle As String   ' Internet radio title
        Private myURL As String     ' Internet radio URL
        '
        ' declare skin controls
        '
        <SkinControlAttribute(11)> Protected buttonSave As GUIButtonControl = Nothing
        <SkinControlAttribute(12)> Protected buttonDelete As GUIButtonControl = Nothing
        <SkinControlAttribute(21)> Protected buttonName As GUIButtonControl = Nothing
        <SkinControlAttribute(22)> Protected buttonTitle As GUIButtonControl = Nothing
        <SkinControlAttribute(23)> Protected buttonURL As GUIButtonControl = Nothing
        ''' <summary>
        ''' Its label is taken as the name of the station being edited, and Delete acts on that
        ''' name.
        ''' </summary>
        <SkinControlAttribute(29)> Protected labelStatus As GUILabelControl = Nothing
        '
        ' Constructor
        Public Sub New()
            MyBase.New()
        End Sub

        '
        ' >>> INTERFACE CODE
        '
        ' --- Return the authors name ---------------------------------------
        Function Author() As String
            Author = "Alex Sample"
        End Function

        ' --- Return the short description ----------------------------------
        Function Description() As String
            Description = "Internet Radio"
        End Function

        ' --- Return whether or not to allow the user to disable the plugin -
        Function CanEnable() As Boolean
            ' The config window can't be enabled or disabled on its own.
            CanEnable = False
        End Function

        ' --- Return whether or not to enable the plugin by default ---------
        Function DefaultEnabled() As Boolean
            DefaultEnabled = False
        End Function

        ' --- Returns a string to place on the home screen buttons ----------
        Function GetHome(ByRef strButtonText As String, _
                         ByRef strButtonImage As String, _
                         ByRef strButtonImageFocus As String, _
                         ByRef strPictureImage As String) _
                         As Boolean
            strButtonText = String.Empty
            strButtonImage = String.Empty
            strButtonImageFocus = String.Empty
            strButtonImage = String.Empty
            strPictureImage = String.Empty
            ' False means no home screen button for the config window.
            Return False
        End Function

        ' --- Get/Set the ID ------------------------------------------------
        Public Overrides Property GetID() As Integer
            Get
                ' The ID is fixed to ConfigForm, and the setter ignores any other value.
                Return GetWindowId()
            End Get
            Set(ByVal value As Integer)
                ' Set does nothing
            End Set
        End Property

        Function GetWindowId() As Integer
            GetWindowId = InternetRadioCommon.ConfigForm
        End Function

        ' --- Does the plugin have a setup?
        Function HasSetup() As Boolean
            HasSetup = True
        End Function

        ' --- Returns the name of the plugin --------------------------------
        Function PluginName() As String
            PluginName = "Internet Radio Config"
        End Function

        ' --- Shows the setup window ----------------------------------------
        Sub ShowPlugin()
        End Sub

        ' --- Initializes Plugin --------------------------------------------
        Public Overrides Function Init() As Boolean
            ' Created with this window's ID so the keyboard dialog opens over this window.
            myCommon = New InternetRadioCommon(GetWindowId)
            Return Load(GUIGraphicsContext.Skin & InternetRadioCommon.ConfigSkin)
        End Function

        ' --- The page was loaded -------------------------------------------
        Protected Overrides Sub OnPageLoad()
            ' The name passed by the main window; the placeholder starts a new station
            labelStatus.Label = LoadParameter
            myName = LoadParameter
            myTitle = myCommon.Title(myName)
            myURL = myCommon.URL(myName)
            MyBase.OnPageLoad()
        End Sub

        ' --- Clicked on a button -------------------------------------------
        Protected Overrides Sub OnClicked(ByVal controlId As Integer, ByVal control As GUIControl, ByVal actionType As MediaPortal.GUI.Library.Action.ActionType)
            ' An exception in any handler is swallowed so the base OnClicked below still runs.
            Try
                '
                ' Save
                '
                If control Is buttonSave Then
                    OnButtonSave()
                End If
                '
                ' Delete
                '
                If control Is buttonDelete Then
                    OnButtonDelete()
                End If
                '
                ' Name
                '
                If control Is buttonName Then
                    myName = myCommon.EnterRequest(myName)
                End If
                '
                ' Title
                '
                If control Is buttonTitle Then
                    myTitle = myCommon.EnterRequest(myTitle)
                End If
                '
                ' URL
                '
                If control Is buttonURL Then
                    myURL = myCommon.EnterRequest(myURL)
                End If
            Catch ex As Exception
            End Try
            '
            ' Continue
            MyBase.OnClicked(controlId, control, actionType)
        End Sub

        ' --- Button "Delete" was pressed ----------------------------------- 
        Private Sub OnButtonDelete()
            ' The placeholder name means a new, unsaved station, so there is nothing to delete.
            If labelStatus.Label = InternetRadioCommon.NewName Then Exit Sub
            myCommon.Delete(labelStatus.Label)
            ' Saved right away so the file matches the list the main window reloads.
            myCommon.ConfigSave()
            GUIWindowManager.ShowPreviousWindow()
        End Sub

        ' --- Button "Save" was pressed -------------------------------------- 
        Private Sub OnButtonSave()
            ' Add ignores a blank field, but the list is still saved and the window still closes.
            myCommon.Add(myName, myTitle, myURL)
            myCommon.ConfigSave()
            GUIWindowManager.ShowPreviousWindow()
        End Sub
        
    End Class

    ''' <summary>
    ''' Main window: lists the stations, plays the selected one and opens the config window.
    ''' </summary>
    Public Class InternetRadioPlugin
        Inherits GUIWindow
        Implements ISetupForm

        ' Variables
        ' *myCommon* Common code
        ' *myPlayer* Radio player
        '
        Private myCommon As InternetRadioCommon = Nothing
        ''' <summary>
        ''' Used to bring MediaPortal back to the front after the browser is started.
        ''' </summary>
        Private myMP As IntPtr = IntPtr.Zero        ' Handle of MediaPortal
        Private myPlayer As New RadioPlayer()
        '
        ' declare skin controls
        '
        <SkinControlAttribute(11)> Protected buttonOff As GUIButtonControl = Nothing
        <SkinControlAttribute(12)> Protected buttonNew As GUIButtonControl = Nothing
        <SkinControlAttribute(21)> Protected listStations As GUIListControl = Nothing
        '
        ' Constructor
        Public Sub New()
            MyBase.New()
        End Sub

        '
        ' >>> INTERFACE CODE
        '
        ' --- Return the authors name ---------------------------------------
        Function Author() As String Implements ISetupForm.Author
            Author = "Alex Sample"
        End Function

        ' --- Return the short description ----------------------------------
        Function Description() As String Implements ISetupForm.Description
            Description = "Internet Radio Plugin"
        End Function

        ' --- Return whether or not to allow the user to disable the plugin -
        Function CanEnable() As Boolean Implements ISetupForm.CanEnable
            CanEnable = True
        End Function

        ' --- Return whether or not to enable the plugin by default ---------
        Function DefaultEnabled() As Boolean Implements ISetupForm.DefaultEnabled
            DefaultEnabled = True
        End Function

        ' --- Returns a string to place on the home screen buttons ----------
        Function GetHome(ByRef strButtonText As String, _
                         ByRef strButtonImage As String, _
                         ByRef strButtonImageFocus As String, _
                         ByRef strPictureImage As String) _
                         As Boolean Implements ISetupForm.GetHome
            strButtonText = PluginName()
            strButtonImage = String.Empty
            strButtonImageFocus = String.Empty
            strButtonImage = String.Empty
            strPictureImage = "hover_internetradio.png"
            ' True adds a home screen button labelled with PluginName.
            Return True
        End Function

        ' --- Get/Set the ID ------------------------------------------------
        Public Overrides Property GetID() As Integer
            Get
                Return GetWindowId()
            End Get
            Set(ByVal value As Integer)
                ' Set does nothing
            End Set
        End Property

        ' --- Return the ID -------------------------------------------------
        Function GetWindowId() As Integer Implements ISetupForm.GetWindowId
            GetWindowId = InternetRadioCommon.MainForm
        End Function

        ' --- Does the plugin have a setup?
        Function HasSetup() As Boolean Implements ISetupForm.HasSetup
            HasSetup = True
        End Function

        ' --- Returns the name of the plugin --------------------------------
        Function PluginName() As String Implements ISetupForm.PluginName
            PluginName = "Internet Radio"
        End Function

        ' --- Shows the setup window ----------------------------------------
        Sub ShowPlugin() Implements ISetupForm.ShowPlugin
            GUIWindowManager.ActivateWindow(InternetRadioCommon.ConfigForm, InternetRadioCommon.NewName)
        End Sub

        ' --- Initializes Plugin --------------------------------------------
        Public Overrides Function Init() As Boolean
            ' Get the handle for MediaPortal
            myMP = GetMediaPortalWindowHandle()
            ' Create internet radio common
            myCommon = New InternetRadioCommon(GetWindowId)
            '
            Return Load(GUIGraphicsContext.Skin & InternetRadioCommon.MainSkin)
        End Function

        ' --- Clicked on a button -------------------------------------------
        Protected Overrides Sub OnClicked(ByVal controlId As Integer, ByVal control As GUIControl, ByVal actionType As MediaPortal.GUI.Library.Action.ActionType)
            ' Off Button
            If control Is buttonOff Then
                OnStop()
            End If
            ' New Button
            If control Is buttonNew Then
                ' The placeholder name tells the config window to create a new station.
                OnConfig(InternetRadioCommon.NewName)
            End If
            ' List box
            If control Is listStations Then
                OnPlay()
            End If
            '
            ' Continue
            MyBase.OnClicked(controlId, control, actionType)
        End Sub

        ' --- The page was loaded -------------------------------------------
        Protected Overrides Sub OnPageLoad()
            SetStationList()
            MyBase.OnPageLoad()
        End Sub

        ' --- The page was destroyed ----------------------------------------
        Protected Overrides Sub OnPageDestroy(ByVal NewWindowId As Integer)
            ' Pass to the base
            MyBase.OnPageDestroy(NewWindowId)
        End Sub

        ' --- Context menu --------------------------------------------------
        Protected Overrides Sub OnShowContextMenu()
            ' Load the selected item; none is selected when the list is empty
            If listStations.SelectedListItem Is Nothing Then Exit Sub
            OnConfig(listStations.SelectedListItem.Label)
        End Sub

        ' --- Get handle of MediaPortal -------------------------------------
        Private Function GetMediaPortalWindowHandle() As IntPtr
            '
            ' Get handle of the foreground window
            Dim foreground As IntPtr = GetForegroundWindow()
            ' Tries in order the foreground window, the first process named MediaPortal, then a
            ' window titled MediaPortal. The result may still be Zero.
            If foreground <> IntPtr.Zero Then
                Return foreground
            End If

            ' Search for MediaPortal process
            Dim processes As Process() = Process.GetProcessesByName("MediaPortal")
            If 0 < processes.Length Then
                Return processes(0).MainWindowHandle
            End If

            ' Find MediaPortal
            Return FindWindow(Nothing, "MediaPortal")
        End Function

        ' --- Configure station requested (empty to add station) -----------
        Private Sub OnConfig(ByRef Name As String)
            ' Configure the radio station
            GUIWindowManager.ActivateWindow(InternetRadioCommon.ConfigForm, Name)
            ' Refresh the radio station list
            SetStationList()
        End Sub

        ' --- Play requested ------------------------------------------------
        Private Sub OnPlay()
            Dim myName As String
            Dim myTitle As String
            Dim myURL As String
            ' Get the station values; none is selected when the list is empty
            If listStations.SelectedListItem Is Nothing Then Exit Sub
            myName = listStations.SelectedListItem.Label
            myTitle = myCommon.Title(myName)
            myURL = myCommon.URL(myName)
            ' Start playing
            myPlayer.StartPlay(myName, myTitle, myURL)
            ' Return to MediaPortal
            If Not (myMP = IntPtr.Zero) Then
                ' Return focus to MediaPortal
                SetForegroundWindow(myMP)
            End If
            ' Return to this window
            GUIWindowManager.ActivateWindow(GetWindowId)
        End Sub

        ' --- Stop playing
        Private Sub OnStop()
            ' Stop playing
            myPlayer.StopPlay()
            ' Return to this window
            GUIWindowManager.ActivateWindow(GetWindowId)
        End Sub

        ' --- Populate the list of radio stations ---------------------------
        Private Sub SetStationList()
            Dim i As Integer
            Dim itemCount As Integer
            Dim myItem As GUIListItem
            ' Reload
            listStations.Clear()
            ' Reloaded from the file so changes saved by the config window appear.
            myCommon.ConfigLoad()
            itemCount = myCommon.Count
            ' Add accordingly
            For i = 1 To itemCount
                myItem = New GUIListItem(myCommon.Name(i))
                listStations.Add(myItem)
            Next i
            '
            If itemCount > 9 Then itemCount = 10
            ' One row more than the number of stations, capped at 11: 4 stations give 5 rows, 15
            ' give 11.
            listStations.ItemsPerPage = itemCount + 1
            listStations.DoUpdate()
        End Sub

        '
        ' >>> DECLARATIONS
        '
        Private Declare Function FindWindow Lib "user32" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr

        ''' <summary>
        ''' Win32 calls used to find MediaPortal's window and give it focus again.
        ''' </summary>
        Private Declare Function GetForegroundWindow Lib "user32" () As IntPtr

        Private Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As IntPtr) As Boolean

    End Class

End Namespace
