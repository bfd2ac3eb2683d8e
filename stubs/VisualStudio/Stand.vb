' Part of the Visual Studio stand-in (see Program.vb): how its plain objects pass for the IDE's
' interop interfaces. Mono has no COM, so a RealProxy hands each call to the object's member of the
' same name.
''' <summary>
''' An object of the stand-in IDE; its Proxy passes for the interfaces it was made with.
''' </summary>
Public MustInherit Class Standing
    Private ReadOnly _types As Type()
    Private _proxy As Object

    Protected Sub New(ByVal ParamArray types As Type())
        _types = types
    End Sub

    Public ReadOnly Property Proxy() As Object
        Get
            If _proxy Is Nothing Then
                _proxy = New Stand(Me, _types).GetTransparentProxy()
            End If
            Return _proxy
        End Get
    End Property
End Class


Friend Class Stand
    Inherits RealProxy
    Implements IRemotingTypeInfo

    Private ReadOnly _target As Standing
    Private ReadOnly _types As Type()

    Public Sub New(ByVal target As Standing, ByVal types As Type())
        MyBase.New(types(0))
        _target = target
        _types = types
    End Sub

    ''' <summary>
    ''' Proxies in the arguments reach the target as the objects they stand for, omitted optional
    ''' arguments as Nothing, and objects that it returns go back as their proxies.
    ''' </summary>
    Public Overrides Function Invoke(ByVal message As IMessage) As IMessage
        Dim methodCall As IMethodCallMessage = CType(message, IMethodCallMessage)
        Dim args As Object() = methodCall.Args.Select(Function(a) If(RemotingServices.IsTransparentProxy(a), CType(RemotingServices.GetRealProxy(a), Stand)._target, If(TypeOf a Is Missing, Nothing, a))).ToArray()
        Try
            Dim result As Object = _target.GetType().InvokeMember(methodCall.MethodName, BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Instance, Nothing, _target, args)
            If TypeOf result Is Standing Then
                result = CType(result, Standing).Proxy
            End If
            Return New ReturnMessage(result, Nothing, 0, methodCall.LogicalCallContext, methodCall)
        Catch ex As TargetInvocationException
            Return New ReturnMessage(ex.InnerException, methodCall)
        Catch ex As MissingMethodException
            Return New ReturnMessage(New NotImplementedException("The Visual Studio stand-in has no " & methodCall.MethodName & "."), methodCall)
        End Try
    End Function

    Public Property TypeName() As String Implements IRemotingTypeInfo.TypeName

    Public Function CanCastTo(ByVal fromType As Type, ByVal o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
        Return _types.Any(Function(t) fromType.IsAssignableFrom(t))
    End Function
End Class
