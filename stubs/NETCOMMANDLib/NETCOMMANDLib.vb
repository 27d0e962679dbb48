' Stand-in for the host's COM type library NETCOMMANDLib, which can't be had here. It holds only
' the interfaces, members and enums that the bridge (src/) calls, written from those calls. The
' enum values are the host's operator codes, as NetBoxImpl, NetTypeImpl and Util.SetOp_ use them.

Namespace NETCOMMANDLib

    ''' <summary>A value box on the host side; implemented by FendaLin.Basic.NetBox.</summary>
    Public Interface INetBox
        Sub SetValue(ByVal Value As Object)
    End Interface

    ''' <summary>A .NET type on the host side; implemented by FendaLin.Basic.NetType.</summary>
    Public Interface INetType
    End Interface

    ''' <summary>Implemented by FendaLin.Basic.NetUtil.</summary>
    Public Interface INetUtil
        Function CreateBox() As INetBox
    End Interface

    ''' <summary>The names of a compiled VB.NET macro project; implemented by the host.</summary>
    Public Interface INetDllName
        Function DllName() As String
        Function References() As String
        Function Debug() As Boolean
        Function LibName() As String
        Function ProjectPath() As String
        Function CodeId() As Object
        Function CompileId() As String
        Function EntryPoint() As String
    End Interface

    ''' <summary>The host's callback; implemented by the host and by FendaLin.Basic.ComCallback.</summary>
    Public Interface ICOMCallback
        Function ComDelegateInvoke(ByVal ComDelegate As IntPtr, ByRef Args() As INetBox) As INetBox
        Function FindNetType(ByVal LookupName As String) As INetType
        Sub DebugClear()
        Sub DebugPrint(ByVal Text As String)
        Sub DebugPrintLine()
        Function GetExtension(ByVal Project As String, ByVal CompileId As String, ByVal Name As String) As Object
        Function ModuleInstance(ByVal Project As String, ByVal CompileId As String, ByVal Name As String, ByVal CreateNew As Boolean) As Object
        Function CreateNetDelegate(ByVal ComDelegate As IntPtr, ByVal NetType As INetType) As Object
        Function ConvertableTo(ByVal TypeInfoFrom As IntPtr, ByVal TypeInfoTo As IntPtr) As Boolean
        Function GetModuleProxy(ByVal Obj As IntPtr, ByVal VT As Integer) As IntPtr
        Function IsMacroObject(ByVal Obj As IntPtr) As Boolean
        Function FindProxyNetType(ByVal LookupName As String) As INetType
        Function GetVTName(ByVal VT As Integer) As String
        Function IsComType(ByVal Name As String) As Boolean
    End Interface

    Public Enum NetMonadicOp
        Abs
        Asc
        AscW
        Atan
        [CBool]
        [CByte]
        Chr
        ChrW
        Cos
        [CSByte]
        [CShort]
        [CUShort]
        [CInt]
        [CUInt]
        [CLng]
        [CULng]
        [CSng]
        [CDbl]
        CDat
        [CDec]
        [CChar]
        [CStr]
        Exp
        Fix
        Hex
        Int
        IsArray
        IsDate
        IsDBNull
        IsError
        IsNothing
        IsNumeric
        IsReference
        LCase
        Len
        Log
        LTrim
        Neg
        [Not]
        Oct
        Pos
        RTrim
        Sgn
        Sin
        Space
        Sqrt
        Str
        StrReverse
        SystemTypeName
        Tan
        Trim
        TypeName
        UCase
        Val
        VarType
        VBTypeName
    End Enum

    Public Enum NetDyadicOp
        Pow
        Mul
        Div
        IDv
        [Mod]
        Add
        [Sub]
        Shl
        Shr
        Lt
        Le
        Gt
        Ge
        Eq
        Ne
        [And]
        [AndAlso]
        [Or]
        [OrElse]
        [Xor]
        Cat
        [Is]
        [IsNot]
        [Like]
    End Enum

    Public Enum NetAssignOp
        Add = 3
        [Sub] = 4
        Mul = 5
        Div = 6
        IDv = 7
        Pow = 8
        Shl = 9
        Shr = 10
        Cat = 11
    End Enum

End Namespace
