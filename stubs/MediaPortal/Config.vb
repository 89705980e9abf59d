' Stand-in for MediaPortal's library (MediaPortal.Configuration): where the host keeps its files.
Namespace MediaPortal.Configuration

    Public Class Config

        Public Enum Dir
            Config
        End Enum

        '
        ' >>> VARIABLES
        '
        ' --- Folder: the config folder, set by the host -------------------
        Public Shared Folder As String = AppDomain.CurrentDomain.BaseDirectory

        '
        ' >>> METHODS
        '
        ' --- Return the path of a file in a folder of the host -----------
        Public Shared Function GetFile(ByVal Directory As Dir, ByVal FileName As String) As String
            Return IO.Path.Combine(Folder, FileName)
        End Function

    End Class

End Namespace
