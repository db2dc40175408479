/*
 * Resolves a System.Type by name, or creates an instance by name.
 */
using System;
namespace SqlNormalization
{
    internal interface ITypeResolver
    {
        Type ResolveType(string name);

        object CreateInstance(string name);
    }
}
