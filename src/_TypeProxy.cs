/*
 * Hands out a fixed series of eight distinct empty marker types by index, falling back to object
 * once the series runs out.
 */
namespace FendaLin.Basic
{
using System;

internal class _TypeProxy
{
    /// <summary>
    /// The order matters, because the index maps straight to a proxy type.
    /// </summary>
    private static readonly Type[] proxytypes_ = new Type[]
    {
        typeof(_TypeProxy0),
        typeof(_TypeProxy1),
        typeof(_TypeProxy2),
        typeof(_TypeProxy3),
        typeof(_TypeProxy4),
        typeof(_TypeProxy5),
        typeof(_TypeProxy6),
        typeof(_TypeProxy7)
    };


    /// <summary>
    /// This returns the type for the current index and then advances it. For example, index 7
    /// yields _TypeProxy7 and becomes 8, and the next call yields object.
    /// </summary>
    internal static Type GetNextProxyType(ref int proxyindex)
    {
        Type type = GetProxyType(ref proxyindex);
        proxyindex = proxyindex + 1;
        return type;
    }

    internal static Type GetProxyType(ref int proxyindex)
    {
        // Any index of eight or more returns object.
        if (proxyindex >= proxytypes_.Length)
            return typeof(object);
        else
            return proxytypes_[proxyindex];
    }
}

internal class _TypeProxy0: _TypeProxy
{
}

internal class _TypeProxy1: _TypeProxy
{
}

internal class _TypeProxy2: _TypeProxy
{
}

internal class _TypeProxy3: _TypeProxy
{
}

internal class _TypeProxy4: _TypeProxy
{
}

internal class _TypeProxy5: _TypeProxy
{
}

internal class _TypeProxy6: _TypeProxy
{
}

internal class _TypeProxy7: _TypeProxy
{
}

}
