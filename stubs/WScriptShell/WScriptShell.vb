' Stand-in for the shell object of Windows Script Host, which FileFinder creates with
' CreateObject("WScript.Shell") to make its shortcuts. This machine has no COM; its Visual Basic
' runtime's CreateObject makes the class below, found by its ProgId. The assembly's name begins
' with FileFinder, so the per-user install copies it beside the program.
' It keeps only what the install calls: CreateShortcut and the shortcut's TargetPath,
' WorkingDirectory, IconLocation, Description and Save. Save writes the shortcut as plain
' Name=value lines of those four properties, not in the binary .lnk format.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class WshShell
    Public Function CreateShortcut(percorso As String) As WshShortcut
        Return New WshShortcut(percorso)
    End Function
End Class

''' <summary>A shortcut that Save writes at the path given to CreateShortcut.</summary>
Public Class WshShortcut
    Private ReadOnly _percorso As String

    Public Property TargetPath As String = ""
    Public Property WorkingDirectory As String = ""
    Public Property IconLocation As String = ""
    Public Property Description As String = ""

    Public Sub New(percorso As String)
        _percorso = percorso
    End Sub

    ''' <summary>Throws, as the real one does, when the shortcut's folder does not exist.</summary>
    Public Sub Save()
        File.WriteAllLines(_percorso, {
            "TargetPath=" & TargetPath,
            "WorkingDirectory=" & WorkingDirectory,
            "IconLocation=" & IconLocation,
            "Description=" & Description
        })
    End Sub
End Class
