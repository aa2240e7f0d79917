'Stand-in for the Windows Script Host COM library (no COM here): WshShell.CreateShortcut hands out a
'shortcut whose Save writes a plain text file with the target, icon and description, not a binary .lnk.
Namespace IWshRuntimeLibrary

    Public Class WshShell
        Public Function CreateShortcut(ByVal PathLink As String) As Object
            Return New IWshShortcut With {.FullName = PathLink}
        End Function
    End Class

    Public Class IWshShortcut
        Public FullName As String
        Public Description As String
        Public IconLocation As String
        Public TargetPath As String

        Public Sub Save()
            IO.File.WriteAllLines(FullName, {"TargetPath=" & TargetPath, "IconLocation=" & IconLocation, "Description=" & Description})
        End Sub
    End Class

End Namespace
