' Stand-in for Visual Studio: the COM side of the IDE's automation objects. One DispatchProxy class
' forwards every interface call by member name to the plain stand-in object behind it, so no class
' has to implement the whole EnvDTE or CommandBars interfaces.
Imports System.Reflection
Imports System.Reflection.Emit

Public Class Forwarder
    Inherits DispatchProxy

    Public Target As Object

    Protected Overrides Function Invoke(Method As MethodInfo, Args As Object()) As Object
        Dim Parameters = Method.GetParameters()
        For i = 0 To Args.Length - 1
            If TypeOf Args(i) Is Forwarder AndAlso Not Parameters(i).ParameterType.IsByRef Then Args(i) = DirectCast(Args(i), Forwarder).Target
        Next
        ' A plain list serves as any collection: For Each gets its items as the collection's item type.
        If Method.Name = "GetEnumerator" AndAlso TypeOf Target Is IEnumerable Then
            Dim ItemMethod = Method.DeclaringType.GetMethods().FirstOrDefault(Function(m) m.Name = "Item" OrElse m.Name = "get_Item")
            Dim ItemType = If(ItemMethod Is Nothing, GetType(Object), ItemMethod.ReturnType)
            Return DirectCast(Target, IEnumerable).Cast(Of Object)().Select(Function(v) Wrap(v, ItemType)).ToList().GetEnumerator()
        End If
        Dim Found = Target.GetType().GetMethods().FirstOrDefault(Function(m) m.Name = Method.Name AndAlso Fits(m.GetParameters(), Args))
        ' A property may stand as a plain field.
        Dim Field = If(Found Is Nothing AndAlso Method.IsSpecialName AndAlso Args.Length <= 1, Target.GetType().GetField(Method.Name.Substring(4)), Nothing)
        If Field IsNot Nothing AndAlso Args.Length = 1 Then
            Field.SetValue(Target, Args(0))
            Return Nothing
        ElseIf Field IsNot Nothing Then
            Return Wrap(Field.GetValue(Target), Method.ReturnType)
        End If
        If Found Is Nothing Then Throw New NotImplementedException(Target.GetType().Name & "." & Method.Name & " is not part of the stand-in")
        Try
            Return Wrap(Found.Invoke(Target, Args), Method.ReturnType)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Private Shared Function Fits(Parameters As ParameterInfo(), Args As Object()) As Boolean
        If Parameters.Length <> Args.Length Then Return False
        For i = 0 To Args.Length - 1
            Dim Type = Parameters(i).ParameterType
            If Type.IsByRef Then Type = Type.GetElementType()
            If Args(i) IsNot Nothing AndAlso Not Type.IsInstanceOfType(Args(i)) AndAlso Not (TypeOf Args(i) Is IConvertible AndAlso GetType(IConvertible).IsAssignableFrom(Type)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Gives a stand-in object to the add-in as the interface it asks for.</summary>
    Public Shared Function Wrap(Value As Object, Type As Type) As Object
        If Value Is Nothing OrElse Not Type.IsInterface OrElse Type.IsInstanceOfType(Value) Then Return Value
        Dim Proxy = GetType(DispatchProxy).GetMethod("Create").MakeGenericMethod(Type, GetType(Forwarder)).Invoke(Nothing, Nothing)
        DirectCast(Proxy, Forwarder).Target = Value
        Return Proxy
    End Function

    Public Shared Function Wrap(Of T)(Value As Object) As T
        Return DirectCast(Wrap(Value, GetType(T)), T)
    End Function

    ''' <summary>
    ''' Like COM's QueryInterface: the DTE object also answers as each interface of the add-in that
    ''' carries the Guid of IServiceProvider, so a run-time interface derives from DTE2 and those.
    ''' </summary>
    Public Shared Function WrapDte(Value As Object, AddInAssembly As Assembly) As EnvDTE80.DTE2
        Dim ServiceProvider As New Guid("6D5140C1-7436-11CE-8034-00AA006009FA")
        Dim Bases As New List(Of Type) From {GetType(EnvDTE80.DTE2)}
        Bases.AddRange(AddInAssembly.GetTypes().Where(Function(t) t.IsInterface AndAlso t.GUID = ServiceProvider))
        Dim ModuleBuilder = AssemblyBuilder.DefineDynamicAssembly(New AssemblyName("HostDte" & Guid.NewGuid().ToString("N")), AssemblyBuilderAccess.Run).DefineDynamicModule("HostDte")
        Dim Iface = ModuleBuilder.DefineType("IHostDte", TypeAttributes.Public Or TypeAttributes.Interface Or TypeAttributes.Abstract, Nothing, Bases.ToArray()).CreateType()
        Return DirectCast(Wrap(Value, Iface), EnvDTE80.DTE2)
    End Function
End Class
