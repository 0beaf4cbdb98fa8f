''' <summary>
''' Returns the folder and the file name of the running assembly, both taken from its Location path.
''' </summary>
Module VB6
Function GetPath() As String
    Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
End Function
Function GetAppName() As String
    Return System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly.Location)
End Function
End Module
