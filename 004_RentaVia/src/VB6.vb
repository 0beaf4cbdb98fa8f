' Gives the folder and the file name of the running assembly's location.
Imports System.IO

Module VB6
    Public Function GetPath() As String
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
    End Function
    Public Function GetAppName() As String
        Return System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly.Location)
    End Function
 End Module
