' Stand-in for MediaPortal's library (MediaPortal.Profile): the host's settings files.
Namespace MediaPortal.Profile

    ''' <summary>
    ''' An XML file of sections and entries: profile/section[@name]/entry[@name]. Each call works on
    ''' the file as it stands, and SetValue writes it at once.
    ''' </summary>
    Public Class Settings

        '
        ' >>> VARIABLES
        '
        ' --- MyFile               -------------------------------------------
        Private myFile As String

        '
        ' >>> CONSTRUCTORS
        '
        Public Sub New(ByVal FileName As String)
            myFile = FileName
        End Sub

        '
        ' >>> METHODS
        '
        ' --- Return an entry, "" when missing ------------------------------
        Public Function GetValue(ByVal Section As String, ByVal Entry As String) As String
            Dim myEntry As XElement = Child(Child(Load().Root, "section", Section, False), "entry", Entry, False)
            Return If(myEntry Is Nothing, "", myEntry.Value)
        End Function

        ' --- Return an entry as a number, the default when missing or not a number
        Public Function GetValueAsInt(ByVal Section As String, ByVal Entry As String, ByVal DefaultValue As Integer) As Integer
            Dim myValue As Integer
            Return If(Integer.TryParse(GetValue(Section, Entry), myValue), myValue, DefaultValue)
        End Function

        ' --- Set an entry and write the file -------------------------------
        Public Sub SetValue(ByVal Section As String, ByVal Entry As String, ByVal Value As Object)
            Dim myDoc As XDocument = Load()
            Child(Child(myDoc.Root, "section", Section, True), "entry", Entry, True).Value = CStr(Value)
            myDoc.Save(myFile)
        End Sub

        ' --- Read the file, or start an empty one --------------------------
        Private Function Load() As XDocument
            If IO.File.Exists(myFile) Then Return XDocument.Load(myFile)
            Return New XDocument(New XElement("profile"))
        End Function

        ' --- Return the child of that tag and name, added when asked -------
        Private Function Child(ByVal Parent As XElement, ByVal Tag As String, ByVal Name As String, ByVal Create As Boolean) As XElement
            If Parent Is Nothing Then Return Nothing
            Dim myChild As XElement = Parent.Elements(Tag).FirstOrDefault(Function(e) e.@name = Name)
            If myChild Is Nothing AndAlso Create Then
                myChild = New XElement(Tag, New XAttribute("name", Name))
                Parent.Add(myChild)
            End If
            Return myChild
        End Function

    End Class

End Namespace
