Imports System.Reflection

Namespace FendaLin.Basic

' VB port of _SearchCriteria.cs (kept out of the build), in the shape NetTypeImpl.Validate calls:
' the argument types, the names, Extension and NeedParams; no generic types, StrictEnum off. An
' argument type of Nothing counts as Object.
Friend Class _SearchCriteria

    Public ReadOnly Property AnyPossible() As Boolean
        Get
            Return anypossible_
        End Get
    End Property

    Public ReadOnly Property Types() As Type()
        Get
            Return argtypes_
        End Get
    End Property

    Public Sub New(ByVal argtypes() As Type, ByVal Names() As String, ByVal Extension As Boolean, ByVal NeedParams As Boolean)
        argtypes_ = Array.ConvertAll(argtypes, Function(t) If(t, GetType(Object)))
        names_ = Names
        extension_ = Extension
        needparams_ = NeedParams
    End Sub

    ''' <summary>
    ''' Returns the member with the highest positive score; a score of 0 means no match, so Nothing
    ''' comes back when nothing fits, even with every argument taken as Object.
    ''' </summary>
    Public Function FindBest(ByVal mis() As MemberInfo) As MemberInfo
        Dim highscore As Integer = 0
        Dim best As MemberInfo = Nothing

        For Each mi As MemberInfo In mis
            Dim score As Integer = Match_(mi, argtypes_)
            If score > highscore Then
                highscore = score
                best = mi
            End If
        Next

        ' See if we can find one if anything is allowed.
        If best Is Nothing Then
            Dim defargtypes(argtypes_.Length - 1) As Type
            For a As Integer = 0 To defargtypes.Length - 1
                defargtypes(a) = GetType(Object)
            Next

            For Each mi As MemberInfo In mis
                Dim score As Integer = Match_(mi, defargtypes)
                If score > highscore Then
                    highscore = score
                    best = mi
                End If
            Next
        End If

        Return best
    End Function

    ''' <summary>
    ''' A failed match sets AnyPossible unless only parameter counting was asked for.
    ''' </summary>
    Private Function Match(ByVal mi As MemberInfo) As Boolean
        If Match_(mi, argtypes_) > 0 Then Return True
        ' If anything is possible we need to allow it.
        If Not needparams_ Then anypossible_ = True
        Return False
    End Function

    Private Function Match_(ByVal mi As MemberInfo, ByVal argtypes() As Type) As Integer
        Return Match__(mi, argtypes, extension_, names_, needparams_)
    End Function

    Private Shared Function Match__(ByVal mi As MemberInfo, ByVal argtypes() As Type, ByVal Extension As Boolean, ByVal Names() As String, ByVal NeedParams As Boolean) As Integer
        Dim pis() As ParameterInfo = Nothing

        Select Case mi.MemberType
            Case MemberTypes.Constructor
                If Extension Then Return 0
                pis = DirectCast(mi, ConstructorInfo).GetParameters()

            Case MemberTypes.Method
                Dim method As MethodInfo = DirectCast(mi, MethodInfo)
                If method.IsSpecialName Then Return 0
                ' Open generic methods can't be invoked without type arguments.
                If method.ContainsGenericParameters Then Return 0
                pis = method.GetParameters()

            Case MemberTypes.Field
                If Extension Then Return 0
                pis = New ParameterInfo() {}

            Case MemberTypes.Property
                If Extension Then Return 0
                Dim pi As PropertyInfo = DirectCast(mi, PropertyInfo)
                If pi.IsSpecialName Then Return 0
                pis = pi.GetIndexParameters()
        End Select

        If pis Is Nothing Then Return 0

        ' If it's an extension method, strip the first parameter, the receiver, before matching.
        If Extension Then
            Dim f(pis.Length - 2) As ParameterInfo
            For a As Integer = 1 To pis.Length - 1
                f(a - 1) = pis(a)
            Next
            pis = f
        End If

        ' For simple counting of parameters work.
        If NeedParams Then Return If(pis.Length > 0, 1, 0)

        Dim IsParamArray As Boolean = pis.Length > 0 AndAlso NetTypeImpl.IsParamArray(pis(pis.Length - 1))

        ' Without a param array there is no way to match too many arguments.
        If Not IsParamArray AndAlso argtypes.Length > pis.Length Then Return 0

        ' Named parameters reorder the parameter list: unnamed arguments first, in order, then the
        ' named ones.
        If Names IsNot Nothing AndAlso Names.Length > 0 Then
            If IsParamArray Then Return 0

            Dim u As Integer = argtypes.Length - Names.Length
            If u < 0 Then Return 0
            pis = DirectCast(pis.Clone(), ParameterInfo())
            Dim rgpis(pis.Length - 1) As ParameterInfo
            For a As Integer = 0 To u - 1
                rgpis(a) = pis(a)
                pis(a) = Nothing
            Next
            For a As Integer = 0 To Names.Length - 1
                Dim i As Integer = -1
                For b As Integer = u To pis.Length - 1
                    If pis(b) IsNot Nothing AndAlso String.Compare(pis(b).Name, Names(a), True) = 0 Then
                        i = b
                        Exit For
                    End If
                Next
                If i = -1 Then Return 0
                rgpis(a + u) = pis(i)
                pis(i) = Nothing
            Next

            ' Any left over now weren't referenced by name.
            For Each pi As ParameterInfo In pis
                If pi IsNot Nothing AndAlso Not pi.IsOptional Then Return 0
            Next

            ReDim Preserve rgpis(u + Names.Length - 1)
            pis = rgpis
        End If

        ' Non-param array length.
        Dim nL As Integer = pis.Length
        If IsParamArray Then nL -= 1

        ' Too few arguments match only when the first one left out is optional.
        If argtypes.Length < nL AndAlso Not pis(argtypes.Length).IsOptional Then Return 0

        Dim argT(argtypes.Length - 1) As Type
        Dim prmT(argT.Length - 1) As Type
        For a As Integer = 0 To Math.Min(argT.Length, nL) - 1
            argT(a) = argtypes(a)
            prmT(a) = pis(a).ParameterType

            If prmT(a).IsByRef AndAlso Not argT(a).IsByRef Then prmT(a) = prmT(a).GetElementType()
        Next

        ' Scores start at 2,000,000,000 and penalties are subtracted, so a positive result means a
        ' match and higher is closer.
        Dim m As Integer = 2000000000

        If IsParamArray Then
            ' A single array argument in the params slot is passed straight through as the array
            ' itself, with no params penalty.
            If argT.Length - 1 = nL AndAlso argtypes(nL).IsArray Then
                argT(nL) = argtypes(nL)
                prmT(nL) = pis(nL).ParameterType
            Else
                ' Non-params signatures are preferred over params signatures.
                m -= 10000000

                ' Else, construct a param array.
                If argT.Length - 1 >= nL Then
                    Dim pprmT As Type = pis(nL).ParameterType.GetElementType()
                    For a As Integer = nL To argtypes.Length - 1
                        argT(a) = argtypes(a)
                        prmT(a) = pprmT
                    Next
                End If
            End If
        End If

        For a As Integer = 0 To argT.Length - 1
            Dim prmtype As Type = prmT(a)
            Dim argtype As Type = argT(a)

            If argtype Is prmtype AndAlso (argtype Is GetType(Object) OrElse prmtype IsNot GetType(Object)) Then Continue For

            If NetTypeImpl.IsDelegate(prmtype) Then
                If argtype IsNot GetType(Object) AndAlso Not NetTypeImpl.IsDelegate(argtype) AndAlso argtype.FullName <> "FendaLin.Basic._Delegate" Then
                    Return 0
                End If

                ' Penalize delegate arguments a lot, as normally we'd rather fail a match than
                ' invoke a delegate.
                m -= 3000000
            ElseIf argtype.FullName = "FendaLin.Basic._Delegate" Then
                Return 0
            End If

            Dim score As Integer = 0
            If argtype Is GetType(Object) Then
                ' An untyped argument costs 1,000,000 less the target's typecode score, so with
                ' Object arguments Double (800) outranks Int32 (400) and String (50).
                score = typecodescore_(Type.GetTypeCode(prmtype))
                m += score - 1000000
                Continue For
            End If

            ' Slightly penalize a match to a base type; the most specific match is favoured.
            If prmtype IsNot GetType(Object) AndAlso NetTypeImpl.IsAssignableFrom(prmtype, argtype) Then
                m += -100
                Continue For
            End If

            If NetTypeImpl.IsConvertableFrom(prmtype, argtype) Then
                m += -20000
                Continue For
            End If

            ' Arrays convert to Array as a standard conversion.
            If argtype Is GetType(Array) AndAlso prmtype.IsArray Then
                m += -1000000
                Continue For
            End If

            If prmtype Is GetType(Object) Then
                m += -2000000
                Continue For
            End If

            ' Numeric promotion and demotion; 0 means no conversion path, which rejects the member.
            score = IntrinsicScore(prmtype, argtype)
            If score = 0 Then Return 0

            m += score

            If prmtype.IsEnum <> argtype.IsEnum Then m += -20000
        Next

        ' More specific matches (matching more arguments) are preferred when all else is equal.
        m -= pis.Length

        Return m
    End Function

    ''' <summary>
    ''' Constructors are searched under ".ctor"; an unnamed index on an array maps to GetValue.
    ''' </summary>
    Public Function Search(ByVal t As Type, ByVal MemberName As String, ByVal bf As BindingFlags) As MemberInfo()
        If (bf And BindingFlags.CreateInstance) <> 0 Then
            MemberName = ".ctor"
        ElseIf String.IsNullOrEmpty(MemberName) Then ' a[j] (no name available)
            If t.IsArray Then MemberName = "GetValue"
        End If

        Return Array.FindAll(t.GetMember(MemberName, bf), AddressOf Match)
    End Function

    '-------------------------------------------------------------- Intrinsics.

    ' Remaps extended conversions to an intrinsic type, e.g. Char to String.
    Private Shared promote_(18) As TypeCode
    ' Unsigned sources widen to larger unsigned types first.
    Private Shared upromote_(18) As TypeCode
    Private Shared demote_(18) As TypeCode
    Private Shared udemote_(18) As TypeCode
    Private Shared typecodescore_(18) As Integer

    Shared Sub New()
        promote_(TypeCode.Boolean) = TypeCode.SByte
        promote_(TypeCode.Char) = TypeCode.String
        promote_(TypeCode.SByte) = TypeCode.Int16
        promote_(TypeCode.Byte) = TypeCode.Int16
        promote_(TypeCode.Int16) = TypeCode.Int32
        promote_(TypeCode.UInt16) = TypeCode.Int32
        promote_(TypeCode.Int32) = TypeCode.Int64
        promote_(TypeCode.UInt32) = TypeCode.Int64
        promote_(TypeCode.Int64) = TypeCode.Decimal
        promote_(TypeCode.UInt64) = TypeCode.Decimal
        promote_(TypeCode.Single) = TypeCode.Double
        promote_(TypeCode.Decimal) = TypeCode.Double

        upromote_(TypeCode.Byte) = TypeCode.UInt16
        upromote_(TypeCode.UInt16) = TypeCode.UInt32
        upromote_(TypeCode.UInt32) = TypeCode.UInt64

        demote_(TypeCode.Byte) = TypeCode.SByte
        demote_(TypeCode.Int16) = TypeCode.SByte
        demote_(TypeCode.UInt16) = TypeCode.Int16
        demote_(TypeCode.Int32) = TypeCode.Int16
        demote_(TypeCode.UInt32) = TypeCode.Int32
        demote_(TypeCode.Int64) = TypeCode.Int32
        demote_(TypeCode.UInt64) = TypeCode.Int64
        demote_(TypeCode.Single) = TypeCode.Int64
        demote_(TypeCode.Double) = TypeCode.Single
        demote_(TypeCode.Decimal) = TypeCode.Int64
        demote_(TypeCode.String) = TypeCode.Char

        udemote_(TypeCode.SByte) = TypeCode.Byte
        udemote_(TypeCode.Int16) = TypeCode.UInt16
        udemote_(TypeCode.UInt16) = TypeCode.Byte
        udemote_(TypeCode.Int32) = TypeCode.UInt32
        udemote_(TypeCode.UInt32) = TypeCode.UInt16
        udemote_(TypeCode.Int64) = TypeCode.UInt64
        udemote_(TypeCode.UInt64) = TypeCode.UInt32
        udemote_(TypeCode.Single) = TypeCode.UInt64
        udemote_(TypeCode.Double) = TypeCode.UInt64
        udemote_(TypeCode.Decimal) = TypeCode.UInt64

        typecodescore_(TypeCode.Boolean) = 100
        typecodescore_(TypeCode.Char) = 25
        typecodescore_(TypeCode.SByte) = 200
        typecodescore_(TypeCode.Byte) = 200
        typecodescore_(TypeCode.Int16) = 300
        typecodescore_(TypeCode.UInt16) = 300
        typecodescore_(TypeCode.Int32) = 400
        typecodescore_(TypeCode.UInt32) = 400
        typecodescore_(TypeCode.Int64) = 500
        typecodescore_(TypeCode.UInt64) = 500
        typecodescore_(TypeCode.Single) = 700
        typecodescore_(TypeCode.Double) = 800
        typecodescore_(TypeCode.Decimal) = 600
        typecodescore_(TypeCode.String) = 50
    End Sub

    ''' <summary>
    ''' Nullable wrappers are unwrapped on both sides first. Promotions cost 10,000 plus 100 per
    ''' step, demotions 100,000 plus 100 per step, and floating targets from other types 101,000.
    ''' </summary>
    Private Shared Function IntrinsicScore(ByVal paramtype As Type, ByVal argtype As Type) As Integer
        If NetTypeImpl.IsNullableType(paramtype) Then paramtype = Nullable.GetUnderlyingType(paramtype)
        If NetTypeImpl.IsNullableType(argtype) Then argtype = Nullable.GetUnderlyingType(argtype)

        Dim prmTypeCode As TypeCode = Type.GetTypeCode(paramtype)
        Dim argTypeCode As TypeCode = Type.GetTypeCode(argtype)

        Dim score As Integer = 0
        Dim prmunsigned As Boolean = IsUnsigned(prmTypeCode)

        ' Unsigned targets use the unsigned tables, so Byte to UInt32 is two steps through UInt16.
        score = PromoteScore(If(prmunsigned, upromote_, promote_), argTypeCode, prmTypeCode)
        If score < 0 Then Return score - 10000

        score = PromoteScore(If(prmunsigned, udemote_, demote_), argTypeCode, prmTypeCode)
        If score < 0 Then Return score - 100000

        Select Case argTypeCode
            Case TypeCode.Char, TypeCode.String
            Case Else
                Select Case prmTypeCode
                    Case TypeCode.Single, TypeCode.Double
                        Return score - 101000
                End Select
        End Select

        Return 0
    End Function

    Private Shared Function IsUnsigned(ByVal typecodex As TypeCode) As Boolean
        Select Case typecodex
            Case TypeCode.Byte, TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Follows the table from the source code until it reaches the target, costing 100 per step; a
    ''' dead end (0, TypeCode.Empty) returns 0 and same codes return -1.
    ''' </summary>
    Private Shared Function PromoteScore(ByVal promote() As TypeCode, ByVal fromtypecode As TypeCode, ByVal totypecode As TypeCode) As Integer
        If fromtypecode = totypecode Then Return -1

        Dim score As Integer = 0
        While totypecode <> fromtypecode
            fromtypecode = promote(fromtypecode)
            If fromtypecode = 0 Then Return 0
            score -= 100
        End While
        Return score
    End Function

    Private argtypes_() As Type
    Private extension_ As Boolean
    Private names_() As String
    Private needparams_ As Boolean
    Private anypossible_ As Boolean
End Class

End Namespace
