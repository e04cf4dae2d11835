' Returns the entry assembly's folder with a trailing backslash, ready for appending file names.
Imports System.IO
Imports Microsoft.VisualBasic
Public Class PathHelper
    Public Function ApplicationPath() As String
        Dim Pfad As String
        Pfad = Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location)
        Pfad &= "\"
        Return Pfad
    End Function
End Class
