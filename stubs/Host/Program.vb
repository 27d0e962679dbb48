' Stand-in for the host, the COM-hosted BASIC script engine: its Main does the host's part once.
' It starts the bridge with its callback, registers the VB aliases it uses, and runs what a script
' line such as  Dim sb As New StringBuilder : sb.Append(text) : Debug.Print sb.ToString()  asks
' of the bridge, with text taken from the command line.

Imports FendaLin.Basic
Imports NETCOMMANDLib

Namespace Host

    Public Module Program

        Private Const InvokeMethod As Short = 0
        Private Const InvokeStatic As Short = 32

        Public Function Main(ByVal args() As String) As Integer
            Dim text As String = If(args.Length > 0, args(0), "")
            If text = "" Then
                Console.WriteLine("No text given on the command line; appending ""Hello from the host"".")
                text = "Hello from the host"
            End If

            Dim callback As New HostCallback(Console.Out)
            Dim factory As New NetFactory(callback)
            callback.NetUtil = factory.NetUtil
            Dim factoryimpl As NetFactoryImpl = factory.FactoryImpl

            ' The VB aliases the host uses, found again by the bridge through FindNetType.
            Dim stringtype As NetTypeImpl = factoryimpl.CreateAliasNetType("System.String", "String", &H200000)
            callback.RegisterType(stringtype)
            callback.RegisterType(factoryimpl.CreateAliasNetType("System.Int32", "Integer", &H100008))
            callback.RegisterType(factoryimpl.CreateAliasNetType("System.Object", "Object", &HBB00000))

            Dim context As NetContextImpl = factoryimpl.CreateNetContextImpl("Main")
            context.AddSystemAssemblies(False)
            context.AddImport("System.Text")

            Dim matches As Integer
            Dim sbtype As NetTypeImpl = context.ResolveNetTypeImpl("StringBuilder", matches)
            If matches <> 1 Then
                Console.WriteLine("StringBuilder did not resolve.")
                Return 1
            End If

            ' New StringBuilder
            Dim sb As NetBoxImpl = Invoke(context, sbtype, Nothing, "", InvokeStatic, {})
            ' sb.Append(text)
            Dim textbox As NetBoxImpl = factoryimpl.CreateBoxImpl()
            NetBox.Wrap(textbox).SetValue(text)
            Invoke(context, sbtype, sb, "Append", InvokeMethod, {stringtype}, textbox)
            ' Debug.Print sb.ToString()
            Dim result As NetBoxImpl = Invoke(context, sbtype, sb, "ToString", InvokeMethod, {})
            Dim debugtype As NetTypeImpl = context.ResolveNetTypeImpl("FendaLin.Basic._Debug", matches)
            Invoke(context, debugtype, Nothing, "Print", InvokeStatic, {stringtype}, result)
            Return 0
        End Function

        ''' <summary>
        ''' Validates a member for the argument types, then invokes it; an error comes back in Ex.
        ''' </summary>
        Private Function Invoke(ByVal context As NetContextImpl, ByVal typeimpl As NetTypeImpl, ByVal target As NetBoxImpl, ByVal name As String, ByVal kind As Short, ByVal argtypes() As NetTypeImpl, ByVal ParamArray args() As NetBoxImpl) As NetBoxImpl
            Dim latebound As Boolean
            Dim vts() As Integer = Array.ConvertAll(argtypes, Function(t) t.VT())
            Dim member As NetMemberImpl = typeimpl.Validate(context, name, kind, If(argtypes.Length = 0, Nothing, argtypes), vts, Nothing, latebound)
            Dim byrefs As Integer
            Dim nullable As Boolean
            Dim ex As NetBoxImpl = Nothing
            Dim result As NetBoxImpl = member.InvokeMember(target, kind, args, byrefs, nullable, ex)
            If ex IsNot Nothing Then Throw New InvalidOperationException(ex.ToString())
            Return result
        End Function

    End Module

End Namespace
