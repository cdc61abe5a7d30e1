' A stand-in for MediaPortal, the host program that loads the plug-in and can't be had here: the
' folders it keeps its files in, all of them here the folder of the running program.
Imports System.IO

Namespace Configuration
    Public Class Config
        Public Enum Dir
            Config
        End Enum
        Public Shared Function GetFile(folder As Dir, name As String) As String
            Return Path.Combine(AppContext.BaseDirectory, name)
        End Function
    End Class
End Namespace
