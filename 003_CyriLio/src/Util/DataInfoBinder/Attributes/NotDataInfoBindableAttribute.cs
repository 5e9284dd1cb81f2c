/*
 * Marks a source property so ObjectBinder skips it entirely.
 */
using System;

namespace CyriLio.Util.DataInfoBinder.Attributes;

public class NotDataInfoBindableAttribute : Attribute
{
    public NotDataInfoBindableAttribute()
    {
    }
}
