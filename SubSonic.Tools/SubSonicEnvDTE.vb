' Connects Visual Studio automation objects to SubSonic's DAL generator. The public entry points
' take a document, a selection or an item wrapper, and check that the target is an .abp file, a
' folder or a project. They then route by generation kind to a generator that asks a SubSonicHost
' for CodeDom compile units. GenerateDAL writes each unit next to the target, adds new files to
' the project and offers to delete earlier generated files that were not produced again. The
' rename helpers find generated files whose names start with the old base name and rename them
' along with the .abp item. The Create overloads catch their errors and show them in message boxes
' through HandleException instead of rethrowing.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports EnvDTE

'''<summary>
'''The generation mode.
'''</summary>
<Flags()> _
Public Enum GenerationKinds
    '''<summary>
    '''Generates a single file for all database objects.
    '''</summary>
    SingleFile = 1


    '''<summary>
    '''Generates multiple files for all database objects.
    '''</summary>
    MultipleFiles = 2


    '''<summary>
    '''Generates DAL from specific tables.
    '''</summary>
    FromSelection = 4
End Enum


''' <summary>
''' Helpers around <see cref="EnvDTE"/> for DAL generation.
''' </summary>
Public Module SubSonicEnvDTE
    ''' <summary>
    ''' Module constructor: it runs once before the first use of any member, so visual styles are on
    ''' before any message box or GenerationForm below is shown.
    ''' </summary>
    Sub New()
        Application.EnableVisualStyles()
    End Sub


    ''' <summary>
    ''' Determines whether the item is a SubSonic file.
    ''' </summary>
    ''' <param name="itemInfo">The item information.</param>
    ''' <returns><c>true</c> if the item is a SubSonic file; otherwise <c>false</c>.</returns>
    Public Function IsSubSonicFile(ByVal itemInfo As ItemInfo) As Boolean
        If (itemInfo Is Nothing) Then
            Throw New ArgumentNullException("itemInfo")
        End If


        ' A project item counts as a SubSonic file only if it is a physical file and its
        ' extension is exactly ".abp".
        Return ((itemInfo.Kind = EnvDTE.Constants.vsProjectItemKindPhysicalFile) And _
        (Path.GetExtension(itemInfo.FileName) = ".abp"))
    End Function

    ''' <summary>
    ''' Determines whether the document is a SubSonic file.
    ''' </summary>
    ''' <param name="document">The document to evaluate.</param>
    ''' <returns><c>true</c> if the document is a SubSonic file; otherwise <c>false</c>.</returns>
    Public Function IsSubSonicFile(ByVal document As Document) As Boolean
        If (document Is Nothing) Then
            Throw New ArgumentNullException("document")
        End If


        ' Documents outside a project have no ProjectItem, so they count as non-SubSonic files and
        ' return false instead of throwing.
        If (Not (document.ProjectItem) Is Nothing) Then
            Return IsSubSonicFile(New ProjectItemInfo(document.ProjectItem))
        End If


        Return False
    End Function


    ''' <summary>
    ''' Computes the number of files related with the specified file.
    ''' </summary>
    ''' <param name="document">The document.</param>
    ''' <returns>The number of related files.</returns>
    Public Function GetDALFileRelativeCount(ByVal document As Document) As Integer
        If (document Is Nothing) Then
            Throw New ArgumentNullException("document")
        End If


        ' Only .abp documents are counted; any other document reports zero related files without
        ' looking at the project.
        If (IsSubSonicFile(document)) Then
            Return GetDALFileRelativeCount(document.ProjectItem, Nothing)
        End If


        Return 0
    End Function


    ''' <summary>
    ''' Computes the number of files related with the specified file.
    ''' </summary>
    ''' <param name="projectItem">The project item.</param>
    ''' <returns>The number of related files.</returns>
    Public Function GetDALFileRelativeCount(ByVal projectItem As ProjectItem, _
     ByVal oldName As String) As Integer
        If (projectItem Is Nothing) Then
            Throw New ArgumentNullException("projectItem")
        End If


        ' An .abp item holds its generated files as nested children, so their count is the answer
        ' directly.
        If (IsSubSonicFile(New ProjectItemInfo(projectItem))) Then
            Return projectItem.ProjectItems.Count


        ElseIf ((projectItem.Kind = EnvDTE.Constants.vsProjectItemKindPhysicalFolder) Or (projectItem.ProjectItems Is Nothing)) Then
            ' Folders and leaf items with no child collection are handled by name matching: a leaf
            ' item searches its siblings through Collection, and a folder searches its own
            ' children.
            Dim projectItemsCollection As ProjectItems = Nothing
            If (projectItem.ProjectItems Is Nothing) Then
                projectItemsCollection = projectItem.Collection


            Else
                projectItemsCollection = projectItem.ProjectItems
            End If


            Dim result As Integer = 0
            Dim fileName As String = Nothing
            ' During a rename the item already carries its new name, so the old name, when given,
            ' supplies the base name to search for.
            If (String.IsNullOrEmpty(oldName)) Then
                fileName = Path.GetFileNameWithoutExtension(projectItem.Name)


            Else
                fileName = Path.GetFileNameWithoutExtension(oldName)
            End If


            ' Throws for projects that are neither C# nor VB, through GetProjectFileExtension.
            Dim fileExtension As String = GetProjectFileExtension(projectItem.ContainingProject)
            For Each item As ProjectItem In projectItemsCollection
                ' Both tests always run, since And does not short-circuit. Example with base
                ' 'Northwind' and extension '.cs': 'Northwind.cs' and 'Northwind.Sql.cs' match,
                ' but 'NorthwindX.cs' does not.
                If ((item.Name.StartsWith((fileName + ".")) And item.Name.EndsWith(fileExtension))) Then
                    ' Returns 1 when the first match is the exact single-file name (Northwind.cs)
                    ' and 2 for any other match (Northwind.Sql.cs). The loop stops at the first
                    ' match, so the result follows collection order, and 0 means nothing matched.
                    If (item.Name = (fileName + fileExtension)) Then
                        result = 1
                        Exit For
                    End If


                    result = 2
                    Exit For
                End If
            Next
            Return result
        End If


        ' Items that are neither .abp files nor folders but do have a child collection report
        ' zero.
        Return 0
    End Function


    ''' <summary>
    ''' Gets the items located in the same folder with the specified item.
    ''' </summary>
    ''' <param name="projectItem">The project item.</param>
    ''' <returns>The list of related items.</returns>
    Public Function GetDALFileItems(ByVal projectItem As ProjectItem, _
     ByVal oldName As String) As List(Of ProjectItem)
        If (projectItem Is Nothing) Then
            Throw New ArgumentNullException("projectItem")
        End If


        Dim result As List(Of ProjectItem) = New List(Of ProjectItem)()
        ' Uses the same three-way split as GetDALFileRelativeCount, but collects every match
        ' instead of stopping at the first. It returns an empty list, not Nothing, when nothing
        ' matches.
        If (IsSubSonicFile(New ProjectItemInfo(projectItem))) Then
            For Each item As ProjectItem In projectItem.ProjectItems
                result.Add(item)
            Next

        ElseIf ((projectItem.Kind = EnvDTE.Constants.vsProjectItemKindPhysicalFolder) Or (projectItem.ProjectItems Is Nothing)) Then
            Dim projectItemsCollection As ProjectItems = Nothing
            If (projectItem.ProjectItems Is Nothing) Then
                projectItemsCollection = projectItem.Collection


            Else
                projectItemsCollection = projectItem.ProjectItems
            End If

            Dim fileName As String = Nothing
            If (String.IsNullOrEmpty(oldName)) Then
                fileName = Path.GetFileNameWithoutExtension(projectItem.Name)


            Else
                fileName = Path.GetFileNameWithoutExtension(oldName)
            End If


            Dim fileExtension As String = GetProjectFileExtension(projectItem.ContainingProject)
            For Each item As ProjectItem In projectItemsCollection
                ' The name filter uses the default case-sensitive comparison, unlike the
                ' stale-file scan in GenerateDAL, which ignores case.
                If ((item.Name.StartsWith((fileName + ".")) And item.Name.EndsWith(fileExtension))) Then
                    result.Add(item)
                End If
            Next
        End If


        Return result
    End Function


    ''' <summary>
    ''' Rename project item.
    ''' </summary>
    ''' <param name="projectItem">The item that's being renamed.</param>
    ''' <param name="oldName">The old item name.</param>
    ''' <returns>Always zero.</returns>
    Public Function Rename(ByVal projectItem As ProjectItem, ByVal oldName As String) As Integer
        If (projectItem Is Nothing) Then
            Throw New ArgumentNullException("projectItem")
        End If


        ' The item passed in already has its new name, so oldName drives the search for the files
        ' to rename.
        Dim items As List(Of ProjectItem) = GetDALFileItems(projectItem, oldName)


        ' With no related files nothing is shown or changed, and the function returns its default
        ' value of zero.
        If (items.Count > 0) Then
            Dim count As Integer = 0
            Dim fileNames As StringBuilder = New StringBuilder()
            For Each item As ProjectItem In items
                count = (count + 1)


                ' At most 19 names are listed: the 20th pass appends '... (more files)' and stops,
                ' so 25 files show as 19 names plus the marker.
                If (count < 20) Then
                    If (fileNames.Length > 0) Then
                        fileNames.Append(", ")
                    End If


                    fileNames.Append(item.Name)


                Else
                    fileNames.Append("... (more files)")
                    Exit For
                End If
            Next


            Dim newFileName As String = Path.GetFileNameWithoutExtension(projectItem.Name)
            Dim oldFileName As String = Path.GetFileNameWithoutExtension(oldName)


            Dim result As DialogResult = MessageBox.Show(String.Format("SubSonic has detected that the following file(s) should probably be renamed from '{2}...' to '{3}...':{0}{0}{1}{0}{0}Do you wish to proceed with renaming?", ControlChars.CrLf, fileNames, oldFileName, newFileName), "SubSonic", _
             MessageBoxButtons.YesNo, MessageBoxIcon.Question)


            If (result = DialogResult.Yes) Then
                For Each item As ProjectItem In items
                    ' Swaps the prefix by character count. With old 'Northwind' and new 'Sales',
                    ' 'Northwind.Sql.cs' becomes 'Sales' + '.Sql.cs'. For folder and leaf items,
                    ' the name filter in GetDALFileItems ensures every name starts with the old
                    ' base name.
                    item.Name = newFileName + item.Name.Remove(0, oldFileName.Length)
                Next
            End If
        End If
    End Function


    ''' <summary>
    ''' Gets the programming language type.
    ''' </summary>
    ''' <param name="project">The project.</param>
    ''' <returns><see cref="LanguageType"/></returns>
    Private Function GetProjectLanguageType(ByVal project As Project) As LanguageType
        ' Only the two languages below are accepted. Any other project language throws,
        ' so generation works for C# and VB projects only.
        Select Case (project.CodeModel.Language)
            Case CodeModelLanguageConstants.vsCMLanguageCSharp
                Return LanguageType.CSharp


            Case CodeModelLanguageConstants.vsCMLanguageVB
                Return LanguageType.VB
        End Select


        Throw New Exception("Unsupported programming language.")
    End Function


    ''' <summary>
    ''' Gets the project file extension.
    ''' </summary>
    ''' <param name="project">The project.</param>
    ''' <returns>A file extension.</returns>
    Private Function GetProjectFileExtension(ByVal project As Project) As String
        ' Maps the same two languages as GetProjectLanguageType, and the extension is used both to
        ' match generated files and to name new ones.
        Select Case (project.CodeModel.Language)
            Case CodeModelLanguageConstants.vsCMLanguageCSharp
                Return ".cs"


            Case CodeModelLanguageConstants.vsCMLanguageVB
                Return ".vb"
        End Select


        Throw New Exception("Unsupported programming language.")
    End Function


    ''' <summary>
    ''' Creates DAL file(s) from a document.
    ''' </summary>
    ''' <param name="document">The document.</param>
    ''' <param name="generationKind">The generation kind.</param>
    Public Sub Create(ByVal document As Document, _
     ByVal generationKind As GenerationKinds)
        Try


            ' Only .abp documents are accepted. Anything else raises an exception that the Catch
            ' below turns into a message box, so callers never see it.
            If (IsSubSonicFile(document)) Then
                Create(New ProjectItemInfo(document.ProjectItem), generationKind)
                Return
            End If


            Throw New Exception(String.Format("Can't generate single file from {0}; the target must be a .abp file.", document.Name))


        Catch ex As Exception
            HandleException(ex)


        End Try
    End Sub


    ''' <summary>
    ''' Creates DAL file(s) to the selected items.
    ''' </summary>
    ''' <param name="selectedItems">The selected items.</param>
    ''' <param name="generationKind">The generation kind.</param>
    Public Sub Create(ByVal selectedItems As SelectedItems, _
     ByVal generationKind As GenerationKinds)
        Try


            If (selectedItems Is Nothing) Then
                Throw New ArgumentNullException("selectedItems")
            End If


            ' Acts as a collector: each failing selection adds its exception to Data, and the
            ' collector is thrown only when at least one entry was added.
            Dim ex As Exception = New Exception("Can't generate DAL for some files.")
            Dim index As Integer
            For Each selectedItem As SelectedItem In selectedItems
                Try
                    Dim itemInfo As ItemInfo = Nothing
                    ' A selected project takes precedence over a project item, and a selection
                    ' that is neither fails with its name in the message.
                    If (Not (selectedItem.Project) Is Nothing) Then
                        itemInfo = New ProjectInfo(selectedItem.Project)


                    ElseIf (Not (selectedItem.ProjectItem) Is Nothing) Then
                        itemInfo = New ProjectItemInfo(selectedItem.ProjectItem)


                    Else
                        Throw New Exception(String.Format("Can't generate DAL files from {0}", selectedItem.Name))
                    End If


                    ' This overload catches and displays its own errors, so the failures recorded
                    ' below come from wrapping the selection before this call.
                    Create(itemInfo, generationKind)


                Catch subEx As Exception
                    If Not ex.Data.Contains(selectedItem.Name) Then
                        ' The key joins the selection name with its position, e.g. 'Data:2', so
                        ' two selections with the same name still get distinct keys.
                        ex.Data.Add(String.Format("{0}:{1}", selectedItem.Name, index), subEx)


                    End If

                Finally
                    ' Placed in Finally so the index advances for failing and succeeding items
                    ' alike, keeping it equal to the item's position in the selection.
                    index += 1


                End Try
            Next


            If (ex.Data.Count > 0) Then
                Throw ex
            End If

        Catch fex As Exception
            ' HandleException picks the message format from how many entries the collector holds.
            HandleException(fex)

        End Try
    End Sub


    ''' <summary>
    ''' Creates DAL file(s) from an item.
    ''' </summary>
    ''' <param name="itemInfo">The item information.</param>
    ''' <param name="generationKind">The generation kind.</param>
    Public Sub Create(ByVal itemInfo As ItemInfo, _
     ByVal generationKind As GenerationKinds)
        Try


            ' GenerationKinds is marked Flags, but only the three exact single values are
            ' dispatched. A combined value such as SingleFile Or MultipleFiles matches no case,
            ' and nothing is generated.
            Select Case (generationKind)
                Case (GenerationKinds.FromSelection)
                    GenerateFromSelection(itemInfo)


                Case (GenerationKinds.MultipleFiles)
                    GenerateMultipleFiles(itemInfo)


                Case (GenerationKinds.SingleFile)
                    GenerateSingleFile(itemInfo)
            End Select


        Catch ex As Exception
            HandleException(ex)

        End Try
    End Sub


    ''' <summary>
    ''' Generates DAL files from selected database tables.
    ''' </summary>
    ''' <param name="itemInfo">The item information.</param>
    Private Sub GenerateFromSelection(ByVal itemInfo As ItemInfo)
        ' Accepted targets are an .abp file, a folder, or a project.
        If (IsSubSonicFile(itemInfo) Or (itemInfo.Kind = EnvDTE.Constants.vsProjectItemKindPhysicalFolder) Or (TypeOf itemInfo Is ProjectInfo)) Then


            ' The host is built from the target's file name, and GenerationForm uses it to let the
            ' user pick tables, views and stored procedures per provider.
            Dim host As SubSonicHost = New SubSonicHost(itemInfo.FileName)
            Dim generationForm As GenerationForm = New GenerationForm(host)
            Dim units As Dictionary(Of String, System.CodeDom.CodeCompileUnit) = Nothing
            generationForm.ShowDialog()

            ' Closing the form without confirming throws, and the caller's Catch shows 'Code
            ' generation cancelled.' as a message.
            If (Not generationForm.MustGenerate) Then
                Throw New Exception("Code generation cancelled.")


            End If


            ' Each provider the user enabled is generated separately. Its key goes to GenerateDAL,
            ' so file names and the stale-file check are limited to that provider.
            For Each kvp As KeyValuePair(Of String, ProviderData) In generationForm.ProviderData
                If (kvp.Value.MustGenerate) Then
                    ' The wait cursor is set per provider and restored in Finally, even when
                    ' generation or writing throws.
                    Dim currentCursor As Cursor = Cursor.Current
                    Cursor.Current = Cursors.WaitCursor
                    Try
                        ' Throws for projects that are not C# or VB before any unit is generated.
                        units = host.SubSonic.GenerateMultipleUnits(GetProjectLanguageType(itemInfo.Project), _
                         kvp.Value.SelectedTables, kvp.Value.SelectedViews, kvp.Value.SelectedSPs, kvp.Value.AddDependencies, kvp.Key)
                        GenerateDAL(itemInfo, units, kvp.Key)


                    Finally
                        Cursor.Current = currentCursor
                    End Try
                End If
            Next
        Else
            Throw New Exception(String.Format("Can't generate from selection from {0}; the target must be a folder, a project or an .abp file.", itemInfo.Name))
        End If
    End Sub

    ''' <summary>
    ''' Creates multiple DAL files.
    ''' </summary>
    ''' <param name="itemInfo">The item information.</param>
    Private Sub GenerateMultipleFiles(ByVal itemInfo As ItemInfo)
        ' Accepts the same targets as GenerateFromSelection: an .abp file, a physical folder or a
        ' project.
        If (IsSubSonicFile(itemInfo) Or (itemInfo.Kind = EnvDTE.Constants.vsProjectItemKindPhysicalFolder) Or (TypeOf itemInfo Is ProjectInfo)) Then
            Dim currentCursor As Cursor = Cursor.Current
            Cursor.Current = Cursors.WaitCursor
            Try
                Dim host As SubSonicHost = New SubSonicHost(itemInfo.FileName)
                ' Generates units for everything the host covers; GenerateDAL uses the dictionary
                ' keys as file-name suffixes.
                Dim units As Dictionary(Of String, System.CodeDom.CodeCompileUnit) = host.SubSonic.GenerateMultipleUnits(GetProjectLanguageType(itemInfo.Project))
                ' A Nothing provider name makes GenerateDAL's mask just the base name plus '.', so
                ' any earlier Base.*.ext file that is not rewritten becomes a deletion candidate.
                GenerateDAL(itemInfo, units, Nothing)


            Finally
                Cursor.Current = currentCursor
            End Try
        Else
            Throw New Exception(String.Format("Can't generate multiple files from {0}; the target must be a folder, a project or an .abp file.", itemInfo.Name))
        End If
    End Sub


    ''' <summary>
    ''' Creates a single DAL file.
    ''' </summary>
    ''' <param name="itemInfo">The item information.</param>
    Private Sub GenerateSingleFile(ByVal itemInfo As ItemInfo)
        If (IsSubSonicFile(itemInfo) Or (itemInfo.Kind = EnvDTE.Constants.vsProjectItemKindPhysicalFolder) Or (TypeOf itemInfo Is ProjectInfo)) Then
            Dim currentCursor As Cursor = Cursor.Current
            Cursor.Current = Cursors.WaitCursor
            Try
                Dim host As SubSonicHost = New SubSonicHost(itemInfo.FileName)
                Dim units As Dictionary(Of String, System.CodeDom.CodeCompileUnit) = New Dictionary(Of String, System.CodeDom.CodeCompileUnit)()
                ' The single unit is stored under the empty key, which GenerateDAL reads as 'write
                ' base name + extension': Northwind.abp gives Northwind.cs.
                units.Add(String.Empty, host.SubSonic.GenerateSingleUnit(GetProjectLanguageType(itemInfo.Project)))
                GenerateDAL(itemInfo, units, Nothing)


            Finally
                Cursor.Current = currentCursor
            End Try
        Else

            Throw New Exception(String.Format("Can't generate single file from {0}; the target must be a folder, a project or an .abp file.", itemInfo.Name))
        End If
    End Sub


    ''' <summary>
    ''' Determines whether the file can be written.
    ''' </summary>
    ''' <param name="fileName">The file name.</param>
    ''' <returns><c>true</c> if the file can be written; otherwise <c>false</c>.</returns>
    Private Function CanWriteFile(ByVal fileName As String) As Boolean
        ' A file that does not exist yet can always be written; only existing read-only files
        ' prompt the user.
        If (File.Exists(fileName)) Then
            ' The attribute is re-read on each pass, so Retry succeeds once the user has cleared
            ' the read-only flag outside the dialog.
            While ((File.GetAttributes(fileName) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly)
                Dim answer As DialogResult = MessageBox.Show(String.Format("The file '{0}' is read-only and cannot be modified.", fileName), "SubSonic", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Exclamation)

                Select Case (answer)
                    Case DialogResult.Abort
                        ' Abort ends the whole generation, and the exception reaches the Create
                        ' overload that catches it.
                        Throw New Exception("Code generation aborted by user.")


                    Case DialogResult.Retry
                        Continue While


                    Case Else
                        ' Ignore, the only other choice, skips this file, so the caller neither
                        ' writes it nor adds it to the project.
                        Return False
                End Select
            End While
        End If


        Return True
    End Function


    ''' <summary>
    ''' Generates DAL file from compile units.
    ''' </summary>
    ''' <param name="itemInfo">The item information.</param>
    ''' <param name="compileUnits">The compile units.</param>
    ''' <param name="providerName">The database provider name.</param>
    Private Sub GenerateDAL(ByVal itemInfo As ItemInfo, ByVal compileUnits As Dictionary(Of String, System.CodeDom.CodeCompileUnit), ByVal providerName As String)
        ' Throws before any file is touched if the project language is not C# or VB.
        Dim fileExtension As String = GetProjectFileExtension(itemInfo.Project)
        Dim subSonicFiles As Dictionary(Of String, ProjectItem) = New Dictionary(Of String, ProjectItem)()
        ' Prefix of files from an earlier run: target 'Northwind.abp' with provider 'Sql' gives
        ' 'Northwind.Sql', and with no provider it gives 'Northwind.'.
        Dim fileMask As String = String.Concat(Path.GetFileNameWithoutExtension(itemInfo.Name), ".", providerName)
        ' Collects the existing generated files so they can be reused or, if not produced again,
        ' offered for deletion. The target item itself is excluded by the case-insensitive name
        ' comparison.
        For Each projectItem As ProjectItem In itemInfo.RelatedProjectItems
            If ((String.Compare(projectItem.Name, itemInfo.Name, True) <> 0) AndAlso _
             (projectItem.Name.StartsWith(fileMask, StringComparison.CurrentCultureIgnoreCase) And _
              projectItem.Name.EndsWith(fileExtension, StringComparison.CurrentCultureIgnoreCase))) Then
                ' Keyed by lower-cased path so it can be matched against the lower-cased output
                ' paths below. Two items with the same path would make Add throw.
                subSonicFiles.Add(projectItem.FileNames(1).ToLower(), projectItem)


            End If


        Next

        For Each kvp As KeyValuePair(Of String, System.CodeDom.CodeCompileUnit) In compileUnits
            Dim fileName As String = Nothing
            If (kvp.Key = String.Empty) Then
                ' The empty key means single-file output: the target's directory, then the base
                ' name, then the project extension, e.g. ...\Northwind.cs.
                fileName = String.Concat(Path.GetDirectoryName(itemInfo.FileName), Path.DirectorySeparatorChar, Path.GetFileNameWithoutExtension(itemInfo.Name), fileExtension)


            Else
                ' Other keys are appended as they are after 'Base.', so any extension the file
                ' gets comes from the key itself.
                fileName = String.Concat(Path.GetDirectoryName(itemInfo.FileName), Path.DirectorySeparatorChar, Path.GetFileNameWithoutExtension(itemInfo.Name), ".", kvp.Key)
            End If


            If (CanWriteFile(fileName)) Then
                ' StreamWriter creates or truncates the file, and only snippet units get text
                ' written, so a unit of any other CodeDom type leaves an empty file.
                Using fileWriter As StreamWriter = New StreamWriter(fileName)
                    If (TypeOf kvp.Value Is System.CodeDom.CodeSnippetCompileUnit) Then
                        fileWriter.WriteLine(CType(kvp.Value, System.CodeDom.CodeSnippetCompileUnit).Value)
                    End If
                End Using


                ' New files are added to the project; files already in it are overwritten in place
                ' and not added again.
                If (Not (subSonicFiles.ContainsKey(fileName.ToLower()))) Then
                    itemInfo.RelatedProjectItems.AddFromFile(fileName)
                End If
            End If


            ' Removed whether or not the file was written, so a file skipped through Ignore is not
            ' offered for deletion. What remains afterwards are matching files this run did not
            ' produce.
            If (subSonicFiles.ContainsKey(fileName.ToLower())) Then
                subSonicFiles.Remove(fileName.ToLower())
            End If
        Next


        If (subSonicFiles.Count > 0) Then
            Dim count As Integer = 0
            Dim fileNames As StringBuilder = New StringBuilder()
            For Each item As KeyValuePair(Of String, ProjectItem) In subSonicFiles
                count = (count + 1)


                ' Same 19-name cap as in Rename.
                If (count < 20) Then
                    If (fileNames.Length > 0) Then
                        fileNames.Append(", ")
                    End If


                    fileNames.Append(item.Value.Name)


                Else
                    fileNames.Append("... (more files)")
                    Exit For
                End If
            Next

            Dim result As DialogResult = MessageBox.Show(String.Format("SubSonic has detected that the following file(s) should probably be deleted:{0}{0}{1}{0}{0}Do you wish to proceed with deletion (this may take a while)?", ControlChars.CrLf, fileNames), "SubSonic", _
             MessageBoxButtons.YesNo, MessageBoxIcon.Question)


            ' Only a Yes answer deletes, and each stale item is removed through ProjectItem.Delete
            ' one at a time, which is why the prompt warns it may be slow.
            If (result = DialogResult.Yes) Then
                For Each subSonicFile As KeyValuePair(Of String, ProjectItem) In subSonicFiles
                    subSonicFile.Value.Delete()
                Next
            End If

        End If

    End Sub

    Private Sub HandleException(ByVal ex As Exception)
        ' A plain exception has no Data entries and is shown directly.
        If (ex.Data.Count = 0) Then
            SubSonicEnvDTE.DisplayMessage(ex)


        ElseIf (ex.Data.Count = 1) Then
            ' With a single collected failure, that inner exception is shown on its own in place
            ' of the collector's generic text.
            For Each de As DictionaryEntry In ex.Data
                SubSonicEnvDTE.DisplayMessage(CType(de.Value, Exception))
            Next


        Else
            ' Several failures are joined into one line as key[message], e.g. "Can't generate DAL
            ' for some files. (A:0[x], B:2[y])".
            Dim failures As String = Nothing
            For Each de As DictionaryEntry In ex.Data
                Dim subEx As Exception = CType(de.Value, Exception)
                If (failures = Nothing) Then
                    failures = String.Format("{0}[{1}]", de.Key.ToString(), subEx.Message)


                Else
                    failures = String.Format("{0}, {1}[{2}]", failures, de.Key.ToString(), subEx.Message)
                End If
            Next


            MessageBox.Show(String.Format("{0} ({1})", ex.Message, failures), "SubSonic", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If


    End Sub

    Public Sub DisplayMessage(ByVal ex As Exception)
        ' Exceptions raised through reflection arrive wrapped, so the inner exception's message is
        ' shown when there is one.
        If ((TypeOf ex Is System.Reflection.TargetInvocationException) And (Not ex.InnerException Is Nothing)) Then
            MessageBox.Show(ex.InnerException.Message, "SubSonic", MessageBoxButtons.OK, MessageBoxIcon.Information)


        ElseIf (TypeOf ex Is System.Runtime.InteropServices.COMException) Then
            ' COM failures from the automation model are reported with a prompt to retry.
            MessageBox.Show(String.Format("The process may have timed out, please retry: {0}", ex.Message), "SubSonic", MessageBoxButtons.OK, MessageBoxIcon.Information)


        Else
            MessageBox.Show(ex.Message, "SubSonic", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If


    End Sub
End Module
