' Stand-in for Microsoft.Vsa, which no package registry serves: only the two members of IVsaSite
' that the macro project's _Startup calls. The host (stubs/VisualStudio) implements it.

''' <summary>
''' The macro host's side of a script engine: it hands out event sources and global objects by name.
''' </summary>
Public Interface IVsaSite
    Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object
    Function GetGlobalInstance(ByVal name As String) As Object
End Interface
