' Stand-in for the data-access generator behind SubSonicHost.SubSonic, outside code that no registry
' serves. It reads the real schema of each provider's PostgreSQL database through Npgsql
' (INFORMATION_SCHEMA) and renders a class for every table, view and stored procedure with CodeDom.

''' <summary>
''' The language the generated code is written in.
''' </summary>
Public Enum LanguageType
    CSharp
    VB
End Enum


''' <summary>
''' Generates data-access classes for the providers it was given, a provider being a named
''' connection string.
''' </summary>
Public Class DalGenerator
    Private ReadOnly _providers As New Dictionary(Of String, String)()

    Public Sub AddProvider(ByVal name As String, ByVal connectionString As String)
        _providers.Add(name, connectionString)
    End Sub

    Public ReadOnly Property ProviderNames() As ICollection(Of String)
        Get
            Return _providers.Keys
        End Get
    End Property

    Public Function GetTables(ByVal providerName As String) As String()
        Return GetObjectNames(providerName, "BASE TABLE")
    End Function

    Public Function GetViews(ByVal providerName As String) As String()
        Return GetObjectNames(providerName, "VIEW")
    End Function

    Public Function GetStoredProcedures(ByVal providerName As String) As String()
        Return Query(providerName, "SELECT DISTINCT routine_name FROM information_schema.routines WHERE routine_schema = current_schema() ORDER BY routine_name", Nothing).ToArray()
    End Function

    ''' <summary>
    ''' One unit holding the classes of every object of every provider.
    ''' </summary>
    Public Function GenerateSingleUnit(ByVal language As LanguageType) As CodeCompileUnit
        Dim unit As New CodeCompileUnit()
        For Each providerName As String In _providers.Keys
            Dim providerNamespace As New CodeNamespace(providerName)
            For Each type As CodeTypeDeclaration In GetClasses(providerName, {"*"}, {"*"}, {"*"}, False).Values
                providerNamespace.Types.Add(type)
            Next
            unit.Namespaces.Add(providerNamespace)
        Next
        Return Render(language, unit)
    End Function

    ''' <summary>
    ''' One unit for each object of every provider.
    ''' </summary>
    Public Function GenerateMultipleUnits(ByVal language As LanguageType) As Dictionary(Of String, CodeCompileUnit)
        Dim units As New Dictionary(Of String, CodeCompileUnit)()
        For Each providerName As String In _providers.Keys
            For Each kvp As KeyValuePair(Of String, CodeCompileUnit) In GenerateMultipleUnits(language, {"*"}, {"*"}, {"*"}, False, providerName)
                units.Add(kvp.Key, kvp.Value)
            Next
        Next
        Return units
    End Function

    ''' <summary>
    ''' One unit for each chosen object of one provider, keyed "provider.object.ext".
    ''' </summary>
    Public Function GenerateMultipleUnits(ByVal language As LanguageType, ByVal tables As String(), ByVal views As String(), ByVal sps As String(), ByVal addDependencies As Boolean, ByVal providerName As String) As Dictionary(Of String, CodeCompileUnit)
        Dim units As New Dictionary(Of String, CodeCompileUnit)()
        For Each kvp As KeyValuePair(Of String, CodeTypeDeclaration) In GetClasses(providerName, tables, views, sps, addDependencies)
            Dim unit As New CodeCompileUnit()
            unit.Namespaces.Add(New CodeNamespace(providerName))
            unit.Namespaces(0).Types.Add(kvp.Value)
            units.Add(String.Format("{0}.{1}.{2}", providerName, kvp.Key, If(language = LanguageType.CSharp, "cs", "vb")), Render(language, unit))
        Next
        Return units
    End Function

    ''' <summary>
    ''' A class for each chosen object of a provider, by the object's name. A selection of Nothing
    ''' chooses none and {"*"} all; addDependencies adds the tables that the chosen tables reference
    ''' by foreign key.
    ''' </summary>
    Private Function GetClasses(ByVal providerName As String, ByVal tables As String(), ByVal views As String(), ByVal sps As String(), ByVal addDependencies As Boolean) As Dictionary(Of String, CodeTypeDeclaration)
        Dim allTables As String() = GetTables(providerName)
        Dim chosenTables As List(Of String) = Choose(allTables, tables)
        If addDependencies AndAlso chosenTables.Count > 0 Then
            Dim referenced As List(Of String) = Query(providerName, "SELECT DISTINCT ccu.table_name FROM information_schema.table_constraints tc JOIN information_schema.constraint_column_usage ccu ON ccu.constraint_schema = tc.constraint_schema AND ccu.constraint_name = tc.constraint_name WHERE tc.constraint_type = 'FOREIGN KEY' AND tc.table_schema = current_schema() AND tc.table_name = ANY(@name)", chosenTables.ToArray())
            chosenTables = Choose(allTables, chosenTables.Union(referenced).ToArray())
        End If

        Dim classes As New Dictionary(Of String, CodeTypeDeclaration)()
        Dim columnsSql As String = "SELECT column_name, data_type, is_nullable FROM information_schema.columns WHERE table_schema = current_schema() AND table_name = @name ORDER BY ordinal_position"
        Dim parametersSql As String = "SELECT p.parameter_name, p.data_type, 'YES' FROM information_schema.parameters p WHERE p.specific_schema = current_schema() AND p.parameter_mode IN ('IN', 'INOUT') AND p.specific_name = (SELECT min(r.specific_name) FROM information_schema.routines r WHERE r.routine_schema = current_schema() AND r.routine_name = @name) ORDER BY p.ordinal_position"
        For Each name As String In chosenTables
            classes.Add(name, GetClass(providerName, name, "TableName", columnsSql))
        Next
        For Each name As String In Choose(GetViews(providerName), views)
            classes.Add(name, GetClass(providerName, name, "ViewName", columnsSql))
        Next
        For Each name As String In Choose(GetStoredProcedures(providerName), sps)
            classes.Add(name, GetClass(providerName, name, "ProcedureName", parametersSql))
        Next
        Return classes
    End Function

    Private Shared Function Choose(ByVal names As String(), ByVal selection As String()) As List(Of String)
        If selection Is Nothing Then
            Return New List(Of String)()
        End If
        If selection.Length > 0 AndAlso selection(0) = "*" Then
            Return names.ToList()
        End If
        Return names.Where(Function(n) selection.Contains(n)).ToList()
    End Function

    Private Function GetObjectNames(ByVal providerName As String, ByVal tableType As String) As String()
        Return Query(providerName, "SELECT table_name FROM information_schema.tables WHERE table_schema = current_schema() AND table_type = @name ORDER BY table_name", tableType).ToArray()
    End Function

    ''' <summary>
    ''' A class named after the object, holding a constant with its name and a property for each
    ''' of its columns (or parameters), as the query reads them.
    ''' </summary>
    Private Function GetClass(ByVal providerName As String, ByVal name As String, ByVal constantName As String, ByVal membersSql As String) As CodeTypeDeclaration
        Dim type As New CodeTypeDeclaration(name) With {.IsPartial = True}
        type.Members.Add(New CodeMemberField(GetType(String), constantName) With {.Attributes = MemberAttributes.Public Or MemberAttributes.Const, .InitExpression = New CodePrimitiveExpression(name)})
        Using connection As New NpgsqlConnection(_providers(providerName))
            connection.Open()
            Using command As New NpgsqlCommand(membersSql, connection)
                command.Parameters.AddWithValue("name", name)
                Using reader As NpgsqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        Dim memberName As String = reader.GetString(0)
                        Dim memberType As New CodeTypeReference(ClrType(reader.GetString(1), reader.GetString(2) = "YES"))
                        type.Members.Add(New CodeMemberField(memberType, "_" & memberName))
                        Dim field As New CodeFieldReferenceExpression(New CodeThisReferenceExpression(), "_" & memberName)
                        Dim [property] As New CodeMemberProperty() With {.Name = memberName, .Type = memberType, .Attributes = MemberAttributes.Public Or MemberAttributes.Final}
                        [property].GetStatements.Add(New CodeMethodReturnStatement(field))
                        [property].SetStatements.Add(New CodeAssignStatement(field, New CodePropertySetValueReferenceExpression()))
                        type.Members.Add([property])
                    End While
                End Using
            End Using
        End Using
        Return type
    End Function

    Private Shared Function Render(ByVal language As LanguageType, ByVal unit As CodeCompileUnit) As CodeSnippetCompileUnit
        Dim codeProvider As CodeDomProvider = If(language = LanguageType.CSharp, CType(New Microsoft.CSharp.CSharpCodeProvider(), CodeDomProvider), New Microsoft.VisualBasic.VBCodeProvider())
        Using writer As New System.IO.StringWriter()
            codeProvider.GenerateCodeFromCompileUnit(unit, writer, New CodeGeneratorOptions())
            Return New CodeSnippetCompileUnit(writer.ToString())
        End Using
    End Function

    Private Shared Function ClrType(ByVal dataType As String, ByVal nullable As Boolean) As Type
        Dim valueType As Type
        Select Case dataType
            Case "smallint" : valueType = GetType(Short)
            Case "integer" : valueType = GetType(Integer)
            Case "bigint" : valueType = GetType(Long)
            Case "numeric", "money" : valueType = GetType(Decimal)
            Case "real" : valueType = GetType(Single)
            Case "double precision" : valueType = GetType(Double)
            Case "boolean" : valueType = GetType(Boolean)
            Case "date", "timestamp without time zone", "timestamp with time zone" : valueType = GetType(DateTime)
            Case "uuid" : valueType = GetType(Guid)
            Case "bytea" : Return GetType(Byte())
            Case "character varying", "character", "text" : Return GetType(String)
            Case Else : Return GetType(Object)
        End Select
        Return If(nullable, GetType(Nullable(Of )).MakeGenericType(valueType), valueType)
    End Function

    ''' <summary>
    ''' The first column of each row of a query that takes one parameter, @name, or none.
    ''' </summary>
    Private Function Query(ByVal providerName As String, ByVal sql As String, ByVal value As Object) As List(Of String)
        Dim result As New List(Of String)()
        Using connection As New NpgsqlConnection(_providers(providerName))
            connection.Open()
            Using command As New NpgsqlCommand(sql, connection)
                If value IsNot Nothing Then
                    command.Parameters.AddWithValue("name", value)
                End If
                Using reader As NpgsqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(reader.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function
End Class
