/*
 * Decides which types and members script code may reach through reflection. StoreRules_ places
 * delegates for this object's checks into an init table, and the other side answers through
 * SetCallbacks_ with its own IsMemberAllowed, IsResultAllowed, IsTypeAllowed and NextSandboxGen
 * delegates, which the public wrappers invoke. SetCallbacks_ must therefore run before those
 * wrappers or the checks that use them. Member and type checks go through a fixed order: safe
 * assemblies, then scriptable assemblies judged by attribute, builtins, per-assembly SandboxRules,
 * allow-all when not sandboxed, and finally the default rules. Any change of mode, rules or
 * references flushes the cached answers and signals NextSandboxGen.
 */
namespace FendaLin.Basic
{
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

//------------------------------------------------------------------------------

class _Sandbox
{
    /// <summary>
    /// Switching mode flushes the caches because cached type and member answers depend on
    /// sandboxed_; setting the same value again does nothing.
    /// </summary>
    public bool Sandboxed_
    {
        get { return this.sandboxed_; }
        set
        {
            if (value != this.sandboxed_)
            {
                this.sandboxed_ = value;
                this.FlushCaches_();
            }
        }
    }

    public SandboxRules DefaultSandboxRules_
        { get { return this.defaultsandboxrules_; }
          set { if (value != this.defaultsandboxrules_)
                {
                    // The first flush clears the caches of the outgoing default rules and the
                    // second clears the incoming ones, each also signalling a new generation.
                    this.FlushCaches_();
                    this.defaultsandboxrules_ = value;
                    this.FlushCaches_();
                }
              } }

//------------------------------------------------------------------------------

    static _Sandbox()
    {
        // Types listed here are answered by IsBuiltin without further checks; open generic
        // definitions are listed so that a closed form such as Tuple<int,string> is looked up
        // through its definition.
        foreach (Type type in new Type[]
        {
            typeof(object),
            typeof(void),
            typeof(string),
            typeof(StringComparer),
            typeof(StringComparison),
            typeof(StringSplitOptions),
            typeof(CharEnumerator),
            typeof(decimal),
            typeof(MidpointRounding),
            typeof(DateTime),
            typeof(DateTimeKind),
            typeof(DateTimeOffset),
            typeof(DayOfWeek),
            typeof(TimeSpan),
            typeof(TimeZoneInfo),
            typeof(TimeZoneInfo.AdjustmentRule),
            typeof(TimeZoneInfo.TransitionTime),
            typeof(Nullable),
            typeof(Nullable<>),
            typeof(Enum),
            typeof(Math),
            typeof(Random),
            typeof(BitArray),
            typeof(BitConverter),
            typeof(DBNull),
            typeof(Guid),
            typeof(Tuple),
            typeof(Tuple<>),
            typeof(Tuple<,>),
            typeof(Tuple<,,>),
            typeof(Tuple<,,,>),
            typeof(Tuple<,,,,>),
            typeof(Tuple<,,,,,>),
            typeof(Tuple<,,,,,,>),
            typeof(Tuple<,,,,,,,>),
            typeof(IComparable),
            typeof(IComparable<>),
            typeof(IConvertible),
            typeof(IEquatable<>),
            typeof(IDisposable),
            typeof(IFormatProvider),
            typeof(IFormattable),
            typeof(Convert),
            typeof(Base64FormattingOptions),
            typeof(Type),
            typeof(TypeCode)
        })
            builtins_.Add(type, true);

        builtins_.Add(typeof(TimeZone), true);

    }

    public _Sandbox()
    {
        // Used only when sandboxed and no safe, scriptable, builtin or per-assembly rule decided
        // the case.
        this.defaultsandboxrules_ = new SandboxRules();
    }

    public void StoreRules_(Hashtable initdata)
    {
        // Registering rules starts from an empty reference set, so earlier AddReference_ calls are
        // dropped.
        this.RemoveAllReferences();
        // The "SandboxRules" key marks a table that already holds the callbacks, so a table is
        // filled at most once; a null table is ignored.
        if (initdata != null && !initdata.ContainsKey("SandboxRules"))
        {
            try
            {
                initdata.Add("AllowMember", new Func<Type, MemberInfo, bool>(AllowMember_));
                initdata.Add("AllowType", new Func<Type, bool>(AllowType_));
                initdata.Add("IsDynamicAllowed", new Func<Type, string, bool>(IsDynamicAllowed_));
                initdata.Add("SetCallbacks", new Action<Hashtable>(this.SetCallbacks_));
                initdata.Add("SandboxRules", true);
            }
            catch
            {
                // Eat any errors here.  Sandboxing should still work too but in a
                // possibly slower manner where the callbacks on the internal side
                // are used instead of .NET delegates.
            }
        }
    }

    private void SetCallbacks_(Hashtable callbacks)
    {
        // A missing key yields a null delegate, and a value of another delegate type throws
        // InvalidCastException.
        this.ismemberallowed_ = (Func<Type, MemberInfo, bool>)callbacks["IsMemberAllowed"];
        this.isresultallowed_ = (Func<Type, bool>)callbacks["IsResultAllowed"];
        this.istypeallowed_ = (Func<Type, bool>)callbacks["IsTypeAllowed"];
        this.nextsandboxgen_ = (Action)callbacks["NextSandboxGen"];
    }

    public void AddReference_(Assembly assembly, SandboxRules sandboxRules)
    {
        // The caches are flushed even when the assembly was already registered and nothing
        // changes.
        this.FlushCaches_();
        // The first rules registered for an assembly win; later calls for it and null rules are
        // ignored.
        if (!this.assemblyrules_.ContainsKey(assembly) && sandboxRules != null)
        {
            this.assemblyrules_.Add(assembly, sandboxRules);
            sandboxRules.Connect(this);
        }
    }

    public void AddSafeReference_(Assembly assembly)
    {
        this.FlushCaches_();
        // Types from a safe assembly skip every other member, type and dynamic check and are
        // allowed.
        if (!this.safeassemblies_.ContainsKey(assembly))
            this.safeassemblies_.Add(assembly, true);
    }

    public void AddScriptableReference_(Assembly assembly)
    {
        this.FlushCaches_();
        if (!this.scriptableassemblies_.ContainsKey(assembly))
            this.scriptableassemblies_.Add(assembly, true);
    }

    /// <summary>
    /// Entry point handed out through StoreRules_. A member check reached again while one is
    /// running returns false, and any exception also gives false.
    /// </summary>
    private bool AllowMember_(Type type, MemberInfo memberInfo)
    {
        if (this.allowmemberbusy_) return false;

        this.allowmemberbusy_ = true;

        bool ok = false;
        try
        {
            ok = AllowMemberHelper(type, memberInfo);
        }
        catch
        {
        }
        // Cleared only after the helper returns or throws, so nested calls during one check always
        // see the flag set.
        this.allowmemberbusy_ = false;

        return ok;
    }

    private bool AllowMemberHelper(Type type, MemberInfo memberInfo)
    {
        // The member's own signature types are checked through the IsTypeAllowed callback before
        // any trust category, so a safe type still cannot expose a denied parameter or result
        // type. Member kinds outside the four cases, such as events, get no signature check.
        if (!this.IsTypeAllowed_(type))
            return false;

        switch (memberInfo.MemberType)
        {
            case MemberTypes.Constructor:
                ConstructorInfo ci = (ConstructorInfo)memberInfo;
                if (!this.AllowMemberHelper2(ci.GetParameters()))
                    return false;
                break;

            case MemberTypes.Method:
                MethodInfo mi = (MethodInfo)memberInfo;
                if (!this.IsTypeAllowed_(mi.ReturnType))
                    return false;
                if (!this.AllowMemberHelper2(mi.GetParameters()))
                    return false;
                break;

            case MemberTypes.Field:
                FieldInfo fi = (FieldInfo)memberInfo;
                if (!this.IsTypeAllowed_(fi.FieldType))
                    return false;
                break;

            case MemberTypes.Property:
                PropertyInfo pi = (PropertyInfo)memberInfo;
                if (!this.IsTypeAllowed_(pi.PropertyType))
                    return false;
                break;
        }

        if (IsSafe(type))
            return true;

        // Example: Derived in a scriptable assembly inherits Foo from Base. If Base carries the
        // scriptable attribute, Foo needs the attribute as well. Otherwise the check repeats with
        // Base as the type, and that second pass ends because type then equals DeclaringType.
        if (this.IsScriptable(type.Assembly))
        {
            // If we implicitly start trusting assemblies that we reference,
            // then we have to be able to also trust anything nested within any
            // scriptable assembly - and scripts must be able to use natively
            // defined values (enums).  That could theoretically go deeper, too.
            if (memberInfo.DeclaringType.IsEnum)
                return true;

            if (this.IsScriptable(memberInfo.DeclaringType))
                return ScriptableAttributeExists(memberInfo);

            // This type isn't directly marked as scriptable but if it's nested
            // within a type that's also nested within an assembly that's implicitly
            // scriptable we have to allow it or else automated tests that dynamically
            // refer to everything will fail to load.
            if (type == memberInfo.DeclaringType)
                return false;

            return this.AllowMemberHelper(memberInfo.DeclaringType, memberInfo);
        }

        // We can ignore builtins even when sandboxing off because we have to
        // treat any objects at all like a builtin for compatibility with
        // previous behavior.
        if (type != typeof(object) && IsBuiltin(type))
            return true;

        // Per-assembly rules apply whether or not sandboxing is on.
        SandboxRules rules = this.GetAssemblyRules(type);
        if (rules != null)
            return rules.AllowMember(type, memberInfo);

        // Allow anything if sandboxing is off.
        if (!this.sandboxed_)
            return true;

        return this.defaultsandboxrules_.AllowMember(type, memberInfo);
    }

    /// <summary>
    /// A null parameter array counts as no parameters.
    /// </summary>
    private bool AllowMemberHelper2(ParameterInfo[] pis)
    {
        if (pis != null)
        {
            foreach (ParameterInfo pi in pis)
            {
                Type type = pi.ParameterType;
                if (!this.IsTypeAllowed_(type))
                    return false;

                // Under sandboxing, ref or out parameters of type object are refused even though
                // object itself is allowed.
                if (this.sandboxed_ && type.IsByRef && type.GetElementType() == typeof(object))
                    return false;
            }
        }
        return true;
    }

    /// <summary>
    /// Entry point handed out through StoreRules_. Arrays are judged by their element type, one
    /// level down, so an int[][] is judged as int[].
    /// </summary>
    private bool AllowType_(Type type)
    {
        if (type.IsArray)
            type = type.GetElementType();

        // A closed generic is judged with its type arguments below, not by its definition alone.
        if (!(type.IsGenericType && !type.IsGenericTypeDefinition) && IsBuiltin(type))
            return true;

        // A type already being judged answers true, so a check that reaches the same type again
        // through the callbacks ends instead of recursing without bound.
        if (this.allowtypebusy_.ContainsKey(type))
            return true;

        this.allowtypebusy_.Add(type, true);

        bool ok = false;
        try
        {
            // An exception from the checks gives false, and the busy mark is removed either way.
            ok = this.AllowTypeHelper(type);
        }
        catch
        {
        }
        this.allowtypebusy_.Remove(type);

        return ok;
    }

    private bool AllowTypeHelper(Type type)
    {
        // Use a cache because we can call through here quite a bit.

        bool ok = false;
        // Only the outer answer is cached, until FlushCaches_ clears it.
        if (this.allowedtypes_.TryGetValue(type, out ok))
            return ok;

        ok = this.AllowTypeHelper2(type);

        this.allowedtypes_.Add(type, ok);
        return ok;
    }

    private bool AllowTypeHelper2(Type type)
    {
        // Unbound generic parameters, such as the T of an open method, are never allowed.
        if (type.IsGenericParameter)
            return false;

        // Example: List<int> has an allowed definition List<>, then int passes, so the type is
        // allowed. If the definition is not allowed, the closed type falls through to the checks
        // below.
        if (type.IsGenericType && !type.IsGenericTypeDefinition && this.IsTypeAllowed_(type.GetGenericTypeDefinition()))
        {
            foreach (Type subType in type.GetGenericArguments())
                if (!this.IsTypeAllowed_(subType))
                    return false;

            return true;
        }

        if (IsSafe(type))
            return true;

        // Inside a scriptable assembly only types carrying the scriptable attribute are allowed,
        // before builtin or rule checks are tried.
        if (this.IsScriptable(type.Assembly))
            return this.IsScriptable(type);

        if (IsBuiltin(type))
            return true;

        SandboxRules rules = this.GetAssemblyRules(type);
        if (rules != null)
            return rules.AllowType(type);

        // Allow everything if sandboxing is off.
        if (!this.sandboxed_)
            return true;

        return this.defaultsandboxrules_.AllowType(type);
    }

    private SandboxRules GetAssemblyRules(Type type)
    {
        SandboxRules rules = null;
        // Returns null for an assembly that has no registered rules.
        this.assemblyrules_.TryGetValue(type.Assembly, out rules);
        return rules;
    }

    /// <summary>
    /// Maps assembly to type to the set of blocked member names. A null name set means nothing on
    /// that type is blocked.
    /// </summary>
    private Dictionary<Assembly, Dictionary<Type, Dictionary<string, bool>>> dynamicblocked_ = new Dictionary<Assembly, Dictionary<Type, Dictionary<string, bool>>>();

    /// <summary>
    /// Names are compared case-insensitively; the blocked-name set is computed once per type until
    /// FlushCaches_, and a null set means every member is allowed.
    /// </summary>
    public bool IsDynamicAllowed_(Type type, string name)
    {
        if (type == null)
            return false;

        if (IsSafe(type))
            return true;

        Assembly assembly = type.Assembly;

        // Unsandboxed, only scriptable assemblies are filtered by name.
        if (!this.sandboxed_ && !this.IsScriptable(assembly))
            return true;

        // Too expensive to gather data for types that aren't allowed anyway,
        // such as certain Microsoft namespaces.
        if (!this.IsTypeAllowed_(type))
            return false;

        Dictionary<Type, Dictionary<string, bool>> types = null;
        if (!this.dynamicblocked_.TryGetValue(assembly, out types))
        {
            types = new Dictionary<Type, Dictionary<string, bool>>();
            this.dynamicblocked_.Add(assembly, types);
        }

        Dictionary<string, bool> names = null;
        if (!types.TryGetValue(type, out names))
        {
            // Names are gathered across overloads, so if Foo(int) is denied and Foo(string) is
            // allowed, the name "foo" is blocked in any letter case.
            foreach (MemberInfo mi in type.GetMembers())
                if (!this.IsMemberAllowed_(type, mi))
                {
                    if (names == null)
                        names = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);

                    if (!names.ContainsKey(mi.Name))
                        names.Add(mi.Name, true);
                }

            types.Add(type, names);
        }

        return (names == null || !names.ContainsKey(name));
    }

    public bool IsMemberAllowed_(Type type, MemberInfo memberInfo)
        { return this.ismemberallowed_(type, memberInfo); }

    public bool IsResultAllowed_(Type type)
        { return this.isresultallowed_(type); }

    public bool IsTypeAllowed_(Type type)
        { return this.istypeallowed_(type); }

    /// <summary>
    /// dynamicblocked_ is cleared by FlushCaches_ too, so blocked-name sets follow sandbox mode and
    /// rule changes.
    /// </summary>
    public void RemoveAllReferences()
    {
        // Flushing happens before assemblyrules_ is cleared, so the rules being dropped still get
        // their caches flushed.
        this.FlushCaches_();
        this.assemblyrules_.Clear();
        this.safeassemblies_.Clear();
        this.scriptableassemblies_.Clear();
        this.dynamicblocked_.Clear();
    }

    public static bool ScriptableAttributeExists(ICustomAttributeProvider cap)
    {
        // Only attributes declared directly on the member or type are read, because inherit is
        // false.
        object[] attributes = cap.GetCustomAttributes(false);
        if (attributes != null && attributes.Length > 0)
        {
            foreach (Attribute attribute in from a in attributes select (a as Attribute) into aa where aa != null select aa)
            {
                object i = attribute.TypeId;
                // The match is by TypeId equal to scriptableguid_, not by attribute type.
                // Attribute.TypeId defaults to the attribute's Type, so only attributes that
                // return this Guid count.
                if (i != null && i is Guid && (Guid)i == scriptableguid_)
                    return true;
            }
        }
        return false;
    }

    public void FlushCaches_()
    {
        this.allowedtypes_.Clear();
        this.dynamicblocked_.Clear();

        if (this.defaultsandboxrules_ != null)
            this.defaultsandboxrules_.FlushCaches();

        foreach (SandboxRules sr in this.assemblyrules_.Values)
            sr.FlushCaches();

        // This is null until SetCallbacks_ supplies it, so flushes before then signal nothing.
        if (this.nextsandboxgen_ != null)
            this.nextsandboxgen_();
    }

    private static bool IsBuiltin(Type type)
    {
        // A closed generic is judged by its definition only. For example, Dictionary<string,int>
        // becomes Dictionary<,>, and its type arguments are not looked at here.
        if (type.IsGenericType && !type.IsGenericTypeDefinition)
            return IsBuiltin(type.GetGenericTypeDefinition());

        bool builtin = false;
        builtins_.TryGetValue(type, out builtin);
        if (builtin)
            return true;

        if (type.IsPrimitive)
            return true;

        // Types in the global namespace are refused before the exception test below.
        if (type.Namespace == null)
            return false;

        // Any Exception subclass counts as builtin, from any assembly.
        if (typeof(Exception).IsAssignableFrom(type))
            return true;

        // Namespaces count only for types in the assemblies holding ICollection and Stack<>. For
        // example, System.Collections.Generic passes through StartsWith.
        if (type.Assembly == typeof(ICollection).Assembly
            || type.Assembly == typeof(Stack<>).Assembly)
        {
            if (type.Namespace == "System.Collections"
                || type.Namespace.StartsWith("System.Collections.")
                || type.Namespace == "System.Globalization"
                || type.Namespace == "System.Text"
                || type.Namespace.StartsWith("System.Text."))
            {
                return true;
            }
        }

        return false;
    }

//------------------------------------------------------------------------------

    private bool IsSafe(Type type)
        { return this.safeassemblies_.ContainsKey(type.Assembly); }

    public bool IsScriptable(Assembly assembly)
        { return this.scriptableassemblies_.ContainsKey(assembly); }

    /// <summary>
    /// This checks the attribute only, not whether the type's assembly is registered as scriptable.
    /// </summary>
    public bool IsScriptable(Type type)
        { return ScriptableAttributeExists(type); }

//------------------------------------------------------------------------------

    private static Dictionary<Type, bool> builtins_ = new Dictionary<Type, bool>();

    /// <summary>
    /// This is the reentrancy flag for AllowMember_.
    /// </summary>
    private bool allowmemberbusy_;
    private Dictionary<Assembly, SandboxRules> assemblyrules_ = new Dictionary<Assembly, SandboxRules>();
    private Func<Type, MemberInfo, bool> ismemberallowed_;
    private Func<Type, bool> isresultallowed_;
    private Func<Type, bool> istypeallowed_;
    private Action nextsandboxgen_;

    private Dictionary<Assembly, bool> safeassemblies_ = new Dictionary<Assembly, bool>();
    private Dictionary<Assembly, bool> scriptableassemblies_ = new Dictionary<Assembly, bool>();

    private Dictionary<Type, bool> allowedtypes_ = new Dictionary<Type, bool>();
    private Dictionary<Type, bool> allowtypebusy_ = new Dictionary<Type, bool>();
    /// <summary>
    /// Compared against Attribute.TypeId in ScriptableAttributeExists.
    /// </summary>
    private static Guid scriptableguid_ = new Guid("542F6A10-6097-445A-B09E-A248863C2873");
    /// <summary>
    /// This defaults to false, so before it is set any type or member reaching the final step is
    /// allowed.
    /// </summary>
    private bool sandboxed_;

//------------------------------------------------------------------------------

    private SandboxRules defaultsandboxrules_;
}

//------------------------------------------------------------------------------

}
