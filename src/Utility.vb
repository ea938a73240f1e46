''' <summary>
''' Builds the common application-data path for a fixed company and module subfolder, creating the
''' folder on first use, and returns it without a trailing backslash.
''' </summary>
Public Module Utility
    Public Function GetLocalFolder() As String
        Dim applicationName As String = "Contoso Software"
        Dim moduleName As String = "Miridor Check"

        Dim basePath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd("\"c)
        Dim localPath As String = String.Format("{0}\{1}\{2}", basePath, applicationName, moduleName)

        If Not System.IO.Directory.Exists(localPath) Then System.IO.Directory.CreateDirectory(localPath)

        Return localPath
    End Function
End Module
