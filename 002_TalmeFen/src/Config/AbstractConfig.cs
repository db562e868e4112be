/*
 * Overlays one config object's values onto another by reflecting over the public read-write
 * properties of T.
 */
using System;
using System.Linq;
using System.Reflection;
using Newtonsoft.Json;

namespace TalmeFen.Config;

public class AbstractConfig
{
    protected void CopyValues<T>(T target, T source)
    {
        Type t = typeof(T);

        var properties = t.GetProperties().Where(prop => prop.CanRead && prop.CanWrite);

        foreach (var prop in properties)
        {
            var value = prop.GetValue(source, null);
            // Nulls are skipped, so unset source values keep the target's.
            if (value != null)
                prop.SetValue(target, value, null);
        }
    }
}
