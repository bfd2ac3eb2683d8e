' Exposes three entry points that each hand the environment's currently selected items to
' SubSonicEnvDTE.Create; they differ only in the GenerationKinds value passed.
Imports EnvDTE
Imports EnvDTE80
Imports SubSonic.Tools

Public Module CodeGenerator
    Public Sub GenerateSingleFile()
        SubSonicEnvDTE.Create(_ApplicationObjects.DTE.SelectedItems, GenerationKinds.SingleFile)
    End Sub

    Public Sub GenerateMultipleFiles()
        SubSonicEnvDTE.Create(_ApplicationObjects.DTE.SelectedItems, GenerationKinds.MultipleFiles)
    End Sub

    Public Sub GenerateFromSelection()
        SubSonicEnvDTE.Create(_ApplicationObjects.DTE.SelectedItems, GenerationKinds.FromSelection)
    End Sub

End Module
