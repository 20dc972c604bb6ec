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

    ''' <summary>
    ''' The name of the hidden working folder to make in dossier: "temp", or "temp1", "temp2"...
    ''' when a folder of that name already stands there, so that a user's own folder is never
    ''' taken as the working folder and deleted with it.
    ''' </summary>
    Public Function nomtemp(ByVal dossier As String) As String
        Dim nom As String = "temp"
        Dim n As Integer = 0
        Do While IO.Directory.Exists(IO.Path.Combine(dossier, nom))
            n += 1
            nom = "temp" & n
        Loop
        Return nom
    End Function
End Module
