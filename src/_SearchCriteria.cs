namespace FendaLin.Basic
{
using System;
using System.Collections.Generic;
using System.Reflection;

internal class _SearchCriteria
{
    //--------------------------------------------------------------------------

    public bool AnyPossible
    {
        get { return this.anypossible_; }
    }

    public Type[] ArgTypes
    {
        get { return this.argtypes_; }
    }

    public bool NeedGeneric
    {
        get { return (this.generictypes_ != null); }
    }

    //--------------------------------------------------------------------------

    public _SearchCriteria(Type[] argtypes, Type[] generictypes, bool Extension, string[] Names, bool StrictEnum, bool NeedParams)
    {
        this.argtypes_ = argtypes;
        this.generictypes_ = generictypes;
        this.extension_ = Extension;
        this.names_ = Names;
        this.strictenum_ = StrictEnum;
        this.needparams_ = NeedParams;
    }

    //--------------------------------------------------------------------------

    public Tuple<MemberInfo, int> FindBest(MemberInfo[] mis)
        { return this.FindBest(mis, this.argtypes_); }

    /// <summary>
    /// Returns the highest positive score with its member; a score of 0 means no match, so the
    /// result holds a null member and score 0 when nothing fits.
    /// </summary>
    public Tuple<MemberInfo, int> FindBest(MemberInfo[] mis, Type[] argtypes)
    {
        int highscore = 0;
        MemberInfo best = null;

        foreach (MemberInfo mi in mis)
        {
            int score = this.Match_(mi, null, argtypes);
            if (score > highscore)
            {
                highscore = score;
                best = mi;
            }
        }

        // See if we can find one if anything is allowed.
        if (best == null && this.generictypes_ == null)
        {
            Type[] defargtypes = null;
            defargtypes = new Type[argtypes.Length];
            for (int a = 0; a < defargtypes.Length; a++)
                defargtypes[a] = typeof(object);

            foreach (MemberInfo mi in mis)
            {
                int score = this.Match_(mi, null, defargtypes);
                if (score > highscore)
                {
                    highscore = score;
                    best = mi;
                }
            }
        }

        return new Tuple<MemberInfo, int>(best, highscore);
    }

    /// <summary>
    /// A failed match sets AnyPossible unless only parameter counting was asked for.
    /// </summary>
    public bool Match(MemberInfo mi, Type[] generictypes, Type[] argtypes)
    {
        if (this.Match_(mi, generictypes, argtypes) > 0)
            return true;
        else if (this.needparams_)
            return false;
        else
        {
            // If anything is possible we need to allow it.
            this.anypossible_ = true;
            return false;
        }
    }

    //--------------------------------------------------------------------------

    private int Match_(MemberInfo mi, Type[] generictypes, Type[] argtypes)
        { return Match__(mi, argtypes, generictypes, this.extension_, this.names_, this.strictenum_, this.needparams_); }

    private static int Match__(MemberInfo mi, Type[] argtypes, Type[] generictypes, bool Extension, string[] Names, bool StrictEnum = false, bool NeedParams = false)
    {
        ParameterInfo[] pis = null;

        switch (mi.MemberType)
        {
            case MemberTypes.Constructor:
                // We can't have generic constructors, right?
                if (generictypes != null || Extension)
                    return 0;

                pis = ((ConstructorInfo)mi).GetParameters();
                break;

            case MemberTypes.Method:
                MethodInfo method = (MethodInfo)mi;

                if (method.IsSpecialName)
                    return 0;

                if (generictypes != null)
                {
                    // A non-generic method passes this filter only when its parameter count equals
                    // the number of type arguments; MakeGenericMethod then rejects it.
                    if (!method.IsGenericMethodDefinition && method.GetParameters().Length != generictypes.Length)
                        return 0;

                    try { method = method.MakeGenericMethod(generictypes); }
                    catch { return 0; }
                }
                else if (method.ContainsGenericParameters)   // stops MakeGenericMethod below from failing
                    return 0;

                pis = method.GetParameters();
                break;

            case MemberTypes.Field:
                if (generictypes != null || Extension)
                    return 0;

                pis = new ParameterInfo[0];
                break;

            case MemberTypes.Property:
                if (generictypes != null || Extension)
                    return 0;

                PropertyInfo pi = (PropertyInfo)mi;

                if (pi.IsSpecialName)
                    return 0;

                pis = pi.GetIndexParameters();
                break;
        }

        if (pis == null)
            return 0;

        // If it's an extension method, strip the first parameter for now.
        if (Extension)
        {
            // Assumes an extension method has at least one parameter; the first one, the receiver,
            // is removed before matching.
            ParameterInfo[] f = new ParameterInfo[pis.Length - 1];
            for (int a = 1; a < pis.Length; a++)
                f[a - 1] = pis[a];
            pis = f;
        }

        // For simple counting of parameters work.
        if (NeedParams)
            return (pis.Length > 0) ? 1 : 0;

        // NeedParams returns before this, so counting only asks whether any parameter remains
        // after the receiver strip.
        bool IsParamArray = (pis.Length > 0 && NetType.IsParamArray(pis[pis.Length - 1]));

        // If we don't match params arrays that means there's no way we can
        // match if we have too many args.  We need to catch that early because
        // our algorithm for handling param args doesn't mesh well with the rest
        // of our algorithm from here - we'll mess up any counting or work with
        // unnamed args, etc.
        if (!IsParamArray && argtypes.Length > pis.Length)
            return 0;

        // Handle named parameters, which means we have to resort our parameter
        // list.
        if (Names != null && Names.Length > 0)
        {
            if (IsParamArray)
                return 0;

            // How many arguments are unnamed.
            int u = argtypes.Length - Names.Length;
            // There can be no more unnamed strictly than named.
            if (u < 0) return 0;
            // Add in order anything that isn't named (will be treated in-order).
            ParameterInfo[] rgpis = new ParameterInfo[pis.Length];
            for (int a = 0; a < u; a++)
            {
                rgpis[a] = pis[a];
                pis[a] = null;
            }
            // Append named.
            for (int a = 0; a < Names.Length; a++)
            {
                int i = -1;
                for (int b = u; b < pis.Length; b++)
                {
                    if (pis[b] != null && string.Compare(pis[b].Name, Names[a], true) == 0)
                    {
                        i = b;
                        break;
                    }
                }
                if (i == -1)
                    return 0;
                rgpis[a + u] = pis[i];
                pis[i] = null;
            }

            // If there's any left over now, they weren't refernced by name.
            foreach (ParameterInfo pi in pis)
                if (pi != null && !pi.IsOptional)
                    return 0;

            // Now recreate without the unused values.
            Array.Resize(ref rgpis, u + Names.Length);
            pis = rgpis;
        }

        // Non-param array length.
        int nL = pis.Length;
        if (IsParamArray)
            nL--;

        // If not enough arguments are supplied for the named parameters, then
        // we have a match iff this simple test passes.  The rest following this
        // would crash anyway.
        if (argtypes.Length < nL && !pis[argtypes.Length].IsOptional)
            return 0;

        // Reorder arrays for named parameters and param arrays.
        Type[] argT = null;
        Type[] prmT = null;
        argT = new Type[argtypes.Length];
        prmT = new Type[argT.Length];
        for (int a = 0; a < Math.Min(argT.Length, nL); a++)
        {
            argT[a] = argtypes[a];
            prmT[a] = pis[a].ParameterType;

            if (prmT[a].IsByRef && !argT[a].IsByRef)
                prmT[a] = prmT[a].GetElementType();
        }

        // Scores start at 2,000,000,000 and penalties are subtracted, so a positive result means a
        // match and higher is closer; the start leaves room for many penalties before reaching 0.
        int m = 2000000000;

        if (IsParamArray)
        {
            // A single array argument in the params slot is passed straight through as the array
            // itself, with no params penalty.
            if (argT.Length - 1 == nL && argtypes[nL].IsArray)
            {
                // If argtypes[nL] is an array already and matches the pattern of
                // our array (as far as base type matching) then a match is when
                // the simple above pass passed, that argument matches, and this
                // argument matches directly.  This argument isn't treated as part
                // of an array, it directly supplies the closest matching array
                // type possible already.
                argT[nL] = argtypes[nL];
                prmT[nL] = pis[nL].ParameterType;
            }
            else
            {
                // We need to penalize argument to parameter matches slightly so
                // non-params signatures are preferred over params signatures.
                m -= (int)10000000;

                // Else, construct a param array.
                if (argT.Length - 1 >= nL)
                {
                    Type pprmT = pis[nL].ParameterType.GetElementType();
                    for (int a = nL; a < argtypes.Length; a++)
                    {
                        argT[a] = argtypes[a];
                        prmT[a] = pprmT;
                    }
                }
            }
        }

        for (int a = 0; a < argT.Length; a++)
        {
            Type prmtype = prmT[a];
            Type argtype = argT[a];

            // An exact type match adds nothing, except object matching object, which falls through
            // to the object scoring below.
            if (argtype == prmtype && (argtype == typeof(object) || prmtype != typeof(object)))
                continue;

            // Enable to force match by value where possible against enums.
            if (StrictEnum)
                if (prmtype.IsEnum)
                    return 0;

            if (NetType.IsDelegate(prmtype))
            {
                if (argtype != typeof(object)
                    && !NetType.IsDelegate(argtype)
                    && argtype.FullName != "FendaLin.Basic._Delegate")
                {
                    return 0;
                }

                // Penalize delegate arguments a lot, as normally we'd rather fail a
                // match than invoke a delegate.
                m -= (int)3000000;
            }
            else
            if (argtype.FullName == "FendaLin.Basic._Delegate")
            {
                return 0;
            }

            int score = 0;
            if (argtype == typeof(object))
            {
                TypeCode c = Type.GetTypeCode(prmtype);
                score = _SearchCriteria.typecodescore_[(int)c];
                // An untyped argument costs 1,000,000 less the target's typecode score, so with
                // object args Double (800) outranks Int32 (400) and String (50).
                m += score - (int)1000000;
                continue;
            }

            // Do as many abstract sense checks as possible so as few
            // Convert calls will be necessary.

            if (prmtype != typeof(object) && NetType.IsAssignableFrom(prmtype, argtype))
            {
                // Slightly penalize for match to base type (we favor the most
                // specific match possible).
                m += -100;
                continue;
            }

            if (NetType.IsConvertableFrom(prmtype, argtype, true))
            {
                m += -20000;
                continue;
            }

            // We allow arrays to be converted to Array as a standard
            // conversion.
            if (argtype == typeof(Array) && prmtype.IsArray)
            {
                m += -1000000;
                continue;
            }

            if (prmtype == typeof(object))
            {
                m += -2000000;
                continue;
            }

            // Falls back to numeric promotion and demotion scoring; a 0 result means no conversion
            // path, which rejects the member.
            score = IntrinsicScore(prmtype, argtype);
            if (score == 0)
                return 0;

            m += score;

            if (prmtype.IsEnum != argtype.IsEnum)
                m += -20000;
        }

        // Make it so more specific matches (matching more arguments)
        // are preferred when all other things are about the same.
        m -= pis.Length;

        return m;
    }

    /// <summary>
    /// Constructors are searched under ".ctor"; an unnamed index on an array maps to GetValue.
    /// </summary>
    public MemberInfo[] Search(Type t, string MemberName, BindingFlags bf)
    {
        if ((bf & BindingFlags.CreateInstance) != 0)
            MemberName = ".ctor";
        else if (string.IsNullOrEmpty(MemberName)) // a[j] (no name available)
        {
            if (t.IsArray)
                MemberName = "GetValue";
        }

        MemberInfo[] mis = Array.FindAll(
            t.GetMember(MemberName, bf),
            delegate(MemberInfo mi) { return this.Match(mi, this.generictypes_, this.argtypes_); });

        if (this.generictypes_ == null)
            return mis;

        // Each match is closed over the type arguments; a member that cannot be closed is dropped
        // instead of failing the search.
        List<MemberInfo> milist = new List<MemberInfo>();
        for (int a = 0; a < mis.Length; a++)
        {
            MethodInfo method = (MethodInfo)mis[a];
            try
            {
                method = method.MakeGenericMethod(this.generictypes_);
                milist.Add(method);
            }
            catch
            {
                // It's not a generic method (has generic params, name may
                // contain generic characters but not real), or the type
                // constraints on the generic method didn't match the type
                // arguments.  Both are cases where we should ignore it and
                // continue searching.
            }
        }
        return milist.ToArray();
    }

    //-------------------------------------------------------------- Intrinsics.

    // Remaps extended conversions to an intrinsic type.  Ex. (char)ab -> (string)ab

    private static TypeCode[] promote_ = new TypeCode[19];  // possibly extra room for new types

    // Some implicit conversions are unsigned values (such as a char which is
    // ushort) to a larger signed value (int).  If the value type is unsigned,
    // this remaps limit behavior to the unsigned ones in a privileged manner.

    private static TypeCode[] upromote_ = new TypeCode[19];  // possibly extra room for new types

    private static TypeCode[] demote_ = new TypeCode[19];  // possibly extra room for new types
    private static TypeCode[] udemote_ = new TypeCode[19];  // possibly extra room for new types

    static _SearchCriteria()
    {
        promote_[(int)TypeCode.Boolean] = TypeCode.SByte;
        promote_[(int)TypeCode.Char] = TypeCode.String;
        promote_[(int)TypeCode.SByte] = TypeCode.Int16;
        promote_[(int)TypeCode.Byte] = TypeCode.Int16;
        promote_[(int)TypeCode.Int16] = TypeCode.Int32;
        promote_[(int)TypeCode.UInt16] = TypeCode.Int32;
        promote_[(int)TypeCode.Int32] = TypeCode.Int64;
        promote_[(int)TypeCode.UInt32] = TypeCode.Int64;
        promote_[(int)TypeCode.Int64] = TypeCode.Decimal;
        promote_[(int)TypeCode.UInt64] = TypeCode.Decimal;
        promote_[(int)TypeCode.Single] = TypeCode.Double;
        promote_[(int)TypeCode.Decimal] = TypeCode.Double;

        upromote_[(int)TypeCode.Byte] = TypeCode.UInt16;
        upromote_[(int)TypeCode.UInt16] = TypeCode.UInt32;
        upromote_[(int)TypeCode.UInt32] = TypeCode.UInt64;

        demote_[(int)TypeCode.Byte] = TypeCode.SByte;
        demote_[(int)TypeCode.Int16] = TypeCode.SByte;
        demote_[(int)TypeCode.UInt16] = TypeCode.Int16;
        demote_[(int)TypeCode.Int32] = TypeCode.Int16;
        demote_[(int)TypeCode.UInt32] = TypeCode.Int32;
        demote_[(int)TypeCode.Int64] = TypeCode.Int32;
        demote_[(int)TypeCode.UInt64] = TypeCode.Int64;
        demote_[(int)TypeCode.Single] = TypeCode.Int64;
        demote_[(int)TypeCode.Double] = TypeCode.Single;
        demote_[(int)TypeCode.Decimal] = TypeCode.Int64;
        demote_[(int)TypeCode.String] = TypeCode.Char;

        udemote_[(int)TypeCode.SByte] = TypeCode.Byte;
        udemote_[(int)TypeCode.Int16] = TypeCode.UInt16;
        udemote_[(int)TypeCode.UInt16] = TypeCode.Byte;
        udemote_[(int)TypeCode.Int32] = TypeCode.UInt32;
        udemote_[(int)TypeCode.UInt32] = TypeCode.UInt16;
        udemote_[(int)TypeCode.Int64] = TypeCode.UInt64;
        udemote_[(int)TypeCode.UInt64] = TypeCode.UInt32;
        udemote_[(int)TypeCode.Single] = TypeCode.UInt64;
        udemote_[(int)TypeCode.Double] = TypeCode.UInt64;
        udemote_[(int)TypeCode.Decimal] = TypeCode.UInt64;

        typecodescore_[(int)TypeCode.Boolean] = 100;
        typecodescore_[(int)TypeCode.Char] = 25;
        typecodescore_[(int)TypeCode.SByte] = 200;
        typecodescore_[(int)TypeCode.Byte] = 200;
        typecodescore_[(int)TypeCode.Int16] = 300;
        typecodescore_[(int)TypeCode.UInt16] = 300;
        typecodescore_[(int)TypeCode.Int32] = 400;
        typecodescore_[(int)TypeCode.UInt32] = 400;
        typecodescore_[(int)TypeCode.Int64] = 500;
        typecodescore_[(int)TypeCode.UInt64] = 500;
        typecodescore_[(int)TypeCode.Single] = 700;
        typecodescore_[(int)TypeCode.Double] = 800;
        typecodescore_[(int)TypeCode.Decimal] = 600;
        typecodescore_[(int)TypeCode.String] = 50;
    }

    /// <summary>
    /// Nullable wrappers are unwrapped on both sides first. Promotions cost 10,000 plus 100 per
    /// step, demotions 100,000 plus 100 per step, and floating targets from other types 101,000.
    /// </summary>
    private static int IntrinsicScore(Type paramtype, Type argtype)
    {
        if (NetType.IsNullableType(paramtype))
            paramtype = Nullable.GetUnderlyingType(paramtype);

        if (NetType.IsNullableType(argtype))
            argtype = Nullable.GetUnderlyingType(argtype);

        TypeCode prmTypeCode = Type.GetTypeCode(paramtype);
        TypeCode argTypeCode = Type.GetTypeCode(argtype);

        int score = 0;
        bool prmunsigned = IsUnsigned(prmTypeCode);

        // Unsigned targets use the unsigned tables, so Byte to UInt32 is two steps through UInt16.
        score = PromoteScore(prmunsigned ? upromote_ : promote_, argTypeCode, prmTypeCode);
        if (score < 0)
            return score - 10000;

        score = PromoteScore(prmunsigned ? udemote_ : demote_, argTypeCode, prmTypeCode);
        if (score < 0)
            return score - 100000;

        switch (argTypeCode)
        {
            case TypeCode.Char:
            case TypeCode.String:
                break;

            default:
                switch (prmTypeCode)
                {
                    case TypeCode.Single:
                    case TypeCode.Double:
                        return score - 101000;
                }

                break;
        }

        return 0;
    }

    private static bool IsUnsigned (TypeCode typecodex)
    {
        switch (typecodex)
        {
            case TypeCode.Byte:
            case TypeCode.UInt16:
            case TypeCode.UInt32:
            case TypeCode.UInt64:
                return true;
            default:
                return false;
        }
    }

    /// <summary>
    /// Follows the table from the source code until it reaches the target, costing 100 per step; a
    /// dead end (0, TypeCode.Empty) returns 0 and same codes return -1.
    /// </summary>
    private static int PromoteScore (TypeCode[] promote, TypeCode fromtypecode, TypeCode totypecode)
    {
        if (fromtypecode == totypecode)
            return -1;

        int score = 0;
        while (totypecode != fromtypecode)
        {
            fromtypecode = promote[(int)fromtypecode];
            if (fromtypecode == 0)
                return 0;
            score -= 100;
        }
        return score;
    }

    private static int[] typecodescore_ = new int[19];

    private Type[] argtypes_;
    private Type[] generictypes_;
    private bool extension_;
    private string[] names_;
    private bool strictenum_;
    private bool needparams_;
    private bool anypossible_;
}
}
