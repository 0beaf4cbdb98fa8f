Imports System.IO

''' <summary>Writes an update XML (the XmlSerializer form of UpDateFile) and the files it names.</summary>
Public Class UpdateXml
    Private ReadOnly Entries As New Text.StringBuilder

    ''' <summary>An entry for a file of Folder; MD5 "" takes the file's own, "-" leaves it empty.</summary>
    Public Function Add(Folder As String, Name As String, Command As String, Optional MD5 As String = "", Optional Execute As Integer = 0, Optional Group As Integer = 0) As UpdateXml
        If MD5 = "" AndAlso File.Exists(Path.Combine(Folder, Name)) Then
            MD5 = MD5Of(File.ReadAllBytes(Path.Combine(Folder, Name)))
        End If
        Entries.Append("<typFileStat><Group>" & Group & "</Group><ModuleName>" & Name & "</ModuleName><ModulePath>%FOUNDPATH%</ModulePath>" &
                       "<SourcePath/><MD5>" & If(MD5 = "-", "", MD5) & "</MD5><Execute>" & Execute & "</Execute><Command>" & Command &
                       "</Command><CommandLine/><OriginalFilePath/></typFileStat>")
        Return Me
    End Function

    ''' <summary>Lower-case hex, as the agents compare it.</summary>
    Public Shared Function MD5Of(Data As Byte()) As String
        Return BitConverter.ToString(Security.Cryptography.MD5.Create().ComputeHash(Data)).Replace("-", "").ToLower()
    End Function

    ''' <summary>Saves the XML; ModuleName must be found in the program folder (%APPPATH%).</summary>
    Public Sub Save(FileName As String, ModuleName As String)
        File.WriteAllText(FileName, "<?xml version=""1.0""?><UpDateFile><SearchPath><string>%APPPATH%</string></SearchPath><ChangeFiles>" &
                          Entries.ToString() & "</ChangeFiles><SourceInstallPath>%TEMP%</SourceInstallPath>" &
                          "<DefaultInstallPath>%APPPATH%</DefaultInstallPath><ModuleName>" & ModuleName & "</ModuleName><ModulePath/></UpDateFile>")
    End Sub
End Class
