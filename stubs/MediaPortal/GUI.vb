' Stand-in for MediaPortal's library (MediaPortal.GUI.Library): windows built from skin files, their
' controls and the window manager, with nothing drawn. The host passes a user's input on through
' GUIWindow's Click and ShowContextMenu and the list's SelectedIndex.
Imports System.Reflection

Namespace MediaPortal.GUI.Library

    ' --- What a plugin tells the host about itself --------------------
    Public Interface ISetupForm
        Function Author() As String
        Function CanEnable() As Boolean
        Function DefaultEnabled() As Boolean
        Function Description() As String
        Function GetHome(ByRef strButtonText As String, ByRef strButtonImage As String, ByRef strButtonImageFocus As String, ByRef strPictureImage As String) As Boolean
        Function GetWindowId() As Integer
        Function HasSetup() As Boolean
        Function PluginName() As String
        Sub ShowPlugin()
    End Interface

    Public Class Action
        Public Enum ActionType
            ACTION_SELECT_ITEM
        End Enum
    End Class

    Public Class GUIGraphicsContext
        ' --- Skin: the folder of the skin files ---------------------------
        Public Shared Skin As String = ""
    End Class

    ' --- Binds a window's field to the skin control of that id --------
    <AttributeUsage(AttributeTargets.Field)>
    Public Class SkinControlAttribute
        Inherits Attribute
        Public ReadOnly ID As Integer
        Public Sub New(ByVal ID As Integer)
            Me.ID = ID
        End Sub
    End Class

    Public Class GUIControl
        Public GetID As Integer
        Public Label As String
    End Class

    Public Class GUIButtonControl
        Inherits GUIControl
    End Class

    Public Class GUILabelControl
        Inherits GUIControl
    End Class

    Public Class GUIListItem
        Public Label As String
        Public Sub New(ByVal Label As String)
            Me.Label = Label
        End Sub
    End Class

    Public Class GUIListControl
        Inherits GUIControl

        Public ReadOnly Items As New List(Of GUIListItem)
        Public SelectedIndex As Integer
        Public ItemsPerPage As Integer

        Public Sub Clear()
            Items.Clear()
            SelectedIndex = 0
        End Sub

        Public Sub Add(ByVal Item As GUIListItem)
            Items.Add(Item)
        End Sub

        ' --- The selected row, Nothing when the list is empty -------------
        Public ReadOnly Property SelectedListItem As GUIListItem
            Get
                Return If(SelectedIndex < Items.Count, Items(SelectedIndex), Nothing)
            End Get
        End Property

        ' --- Draws the list in the host; nothing is drawn here ------------
        Public Sub DoUpdate()
        End Sub

    End Class

    Public Class GUIWindow

        '
        ' >>> VARIABLES
        '
        Private myID As Integer
        ' --- Controls: those of the skin file, in its order ---------------
        Public ReadOnly Controls As New List(Of GUIControl)
        ' --- LoadParameter: what ActivateWindow passed --------------------
        Public LoadParameter As String

        Public Overridable Property GetID As Integer
            Get
                Return myID
            End Get
            Set(ByVal value As Integer)
                myID = value
            End Set
        End Property

        '
        ' >>> METHODS
        '
        Public Overridable Function Init() As Boolean
            Return True
        End Function

        ' --- Read a skin file, create its controls and bind the marked fields; False when unread
        Public Function Load(ByVal FileName As String) As Boolean
            Dim myDoc As XDocument
            Try
                myDoc = XDocument.Load(FileName.Replace("\"c, IO.Path.DirectorySeparatorChar))
            Catch ex As Exception
                Return False
            End Try
            Controls.Clear()
            For Each myNode As XElement In myDoc.Root.<controls>.<control>
                Dim myControl As GUIControl
                Select Case myNode.<type>.Value
                    Case "button" : myControl = New GUIButtonControl()
                    Case "label" : myControl = New GUILabelControl()
                    Case "listcontrol" : myControl = New GUIListControl()
                    Case Else : Continue For
                End Select
                myControl.GetID = CInt(myNode.<id>.Value)
                myControl.Label = myNode.<label>.Value
                Controls.Add(myControl)
            Next
            For Each myField As FieldInfo In Me.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                Dim myAttribute = CType(Attribute.GetCustomAttribute(myField, GetType(SkinControlAttribute)), SkinControlAttribute)
                If myAttribute IsNot Nothing Then myField.SetValue(Me, GetControl(myAttribute.ID))
            Next
            Return True
        End Function

        Public Function GetControl(ByVal ID As Integer) As GUIControl
            Return Controls.Find(Function(c) c.GetID = ID)
        End Function

        ' --- Host: a click on a control ------------------------------------
        Public Sub Click(ByVal ControlId As Integer)
            OnClicked(ControlId, GetControl(ControlId), Action.ActionType.ACTION_SELECT_ITEM)
        End Sub

        ' --- Host: the context menu ----------------------------------------
        Public Sub ShowContextMenu()
            OnShowContextMenu()
        End Sub

        Protected Overridable Sub OnClicked(ByVal controlId As Integer, ByVal control As GUIControl, ByVal actionType As Action.ActionType)
        End Sub

        Protected Overridable Sub OnShowContextMenu()
        End Sub

        Protected Overridable Sub OnPageLoad()
        End Sub

        Protected Overridable Sub OnPageDestroy(ByVal NewWindowId As Integer)
        End Sub

        ' --- Window manager: the window opens with a parameter, or closes --
        Friend Sub Open(ByVal Parameter As String)
            LoadParameter = Parameter
            OnPageLoad()
        End Sub

        Friend Sub Close(ByVal NewWindowId As Integer)
            OnPageDestroy(NewWindowId)
        End Sub

    End Class

    ''' <summary>
    ''' Keeps the registered windows by id, the active one and those that were active before it.
    ''' </summary>
    Public Class GUIWindowManager

        '
        ' >>> VARIABLES
        '
        Private Shared myWindows As New Dictionary(Of Integer, GUIWindow)
        Private Shared myHistory As New Stack(Of GUIWindow)
        Private Shared myActive As GUIWindow

        Public Shared ReadOnly Property ActiveWindow As GUIWindow
            Get
                Return myActive
            End Get
        End Property

        '
        ' >>> METHODS
        '
        Public Shared Sub Add(ByVal Window As GUIWindow)
            myWindows(Window.GetID) = Window
        End Sub

        Public Shared Function GetWindow(ByVal ID As Integer) As GUIWindow
            Dim myWindow As GUIWindow = Nothing
            myWindows.TryGetValue(ID, myWindow)
            Return myWindow
        End Function

        Public Shared Sub ActivateWindow(ByVal ID As Integer)
            ActivateWindow(ID, Nothing)
        End Sub

        ' --- Open a window; the active one is kept to go back to ----------
        Public Shared Sub ActivateWindow(ByVal ID As Integer, ByVal Parameter As String)
            If myActive IsNot Nothing AndAlso myActive.GetID <> ID Then myHistory.Push(myActive)
            Show(GetWindow(ID), Parameter)
        End Sub

        Public Shared Sub ShowPreviousWindow()
            Show(myHistory.Pop(), Nothing)
        End Sub

        Private Shared Sub Show(ByVal Window As GUIWindow, ByVal Parameter As String)
            If myActive IsNot Nothing Then myActive.Close(Window.GetID)
            myActive = Window
            Window.Open(Parameter)
        End Sub

    End Class

End Namespace
