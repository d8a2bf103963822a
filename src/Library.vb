Namespace Global.Nornedor

    ''' <summary>
    ''' Paths, file versions and XML values shared by the Nornedor libraries.
    ''' </summary>
    Public Class Library

        Public Function AddDirSep(ByVal Folder As String) As String
            If Folder.EndsWith(System.IO.Path.DirectorySeparatorChar) Then Return Folder
            Return Folder & System.IO.Path.DirectorySeparatorChar
        End Function

        ''' <summary>
        ''' The calling program's own per-user settings folder, created where missing.
        ''' </summary>
        Public Function GetUserSettingsPath() As String
            Return AddDirSep(System.Windows.Forms.Application.UserAppDataPath)
        End Function

        Public Function GetFileVersion(ByVal FileName As String) As String
            Return FileVersionInfo.GetVersionInfo(FileName).FileVersion
        End Function

        ''' <summary>
        ''' Reads Key below Section, a backslash-separated path of elements from the root, or
        ''' DefaultValue where the file, the section or the key is missing.
        ''' </summary>
        Public Function GetXMLValue(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String, ByVal FileName As String, ByVal IsAttribute As Boolean) As String
            If Not System.IO.File.Exists(FileName) Then Return DefaultValue
            Dim doc As New System.Xml.XmlDocument
            doc.Load(FileName)
            Dim node As System.Xml.XmlElement = doc.SelectSingleNode("/" & Section.Replace("\", "/"))
            If node Is Nothing Then Return DefaultValue
            Dim value As System.Xml.XmlNode = If(IsAttribute, node.Attributes(Key), node(Key))
            If value Is Nothing Then Return DefaultValue
            Return value.InnerText
        End Function

    End Class

End Namespace
