Imports System.IO

Public Module ClienteID
    ''' <summary>
    ''' This user's GUID on this machine: made once, kept in a file under the application-data
    ''' folder and read back afterwards.
    ''' </summary>
    Public Function GetClientGUID() As Guid
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "evlano")
        Dim idFile = Path.Combine(folder, "client.id")
        If File.Exists(idFile) Then Return Guid.Parse(File.ReadAllText(idFile).Trim())

        Dim id = Guid.NewGuid()
        Directory.CreateDirectory(folder)
        File.WriteAllText(idFile, id.ToString())
        Return id
    End Function
End Module
