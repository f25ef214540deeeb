' Stand-in for the Windows Script Host's COM interop (IWshRuntimeLibrary), which cannot be had
' outside Windows: only the members that AutoUpdate calls. A shortcut is saved as a small text
' file naming its target, working folder and arguments.

Public Interface IWshShortcut
    Property TargetPath As String
    Property WorkingDirectory As String
    Property Arguments As String
    Sub Save()
End Interface

Public Class WshShell

    Public Function CreateShortcut(PathLink As String) As Object
        Return New Shortcut(PathLink)
    End Function

    Private Class Shortcut
        Implements IWshShortcut

        Private ReadOnly _pathLink As String

        Public Sub New(PathLink As String)
            _pathLink = PathLink
        End Sub

        Public Property TargetPath As String = "" Implements IWshShortcut.TargetPath
        Public Property WorkingDirectory As String = "" Implements IWshShortcut.WorkingDirectory
        Public Property Arguments As String = "" Implements IWshShortcut.Arguments

        Public Sub Save() Implements IWshShortcut.Save
            System.IO.File.WriteAllText(_pathLink, "TargetPath=" & TargetPath & vbCrLf &
                                        "WorkingDirectory=" & WorkingDirectory & vbCrLf &
                                        "Arguments=" & Arguments & vbCrLf)
        End Sub

    End Class

End Class
