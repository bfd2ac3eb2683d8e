''' <summary>
''' Sets up the generator for a target from the connection strings of the App.config or Web.config
''' in the target's folder or the nearest folder above it: each connection string is a provider.
''' </summary>
Public Class SubSonicHost
    Private ReadOnly _subSonic As New DalGenerator()

    Public Sub New(ByVal fileName As String)
        Dim folder As String = Path.GetDirectoryName(fileName)
        Do Until folder Is Nothing
            For Each configName As String In New String() {"App.config", "Web.config"}
                Dim configFile As String = Path.Combine(folder, configName)
                If File.Exists(configFile) Then
                    For Each add As XElement In XDocument.Load(configFile).Root.Elements("connectionStrings").Elements("add")
                        _subSonic.AddProvider(CStr(add.Attribute("name")), CStr(add.Attribute("connectionString")))
                    Next
                    Return
                End If
            Next
            folder = Path.GetDirectoryName(folder)
        Loop
        Throw New Exception(String.Format("Can't find an App.config or Web.config for {0}.", fileName))
    End Sub

    Public ReadOnly Property SubSonic() As DalGenerator
        Get
            Return _subSonic
        End Get
    End Property
End Class
