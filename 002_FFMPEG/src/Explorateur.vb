''' <summary>
''' Opens a folder the way Process.Start(folder) does on Windows. Under Mono 6.8 on Linux,
''' Process.Start(folder) always throws "Cannot find the specified file": its fallback to
''' xdg-open is never reached, so the folder is handed to xdg-open here.
''' </summary>
Module Explorateur
    Public Sub ouvrir(ByVal dossier As String)
        If IO.Path.DirectorySeparatorChar = "\"c Then
            Process.Start(dossier)
        Else
            Process.Start("xdg-open", """" & dossier & """")
        End If
    End Sub
End Module
