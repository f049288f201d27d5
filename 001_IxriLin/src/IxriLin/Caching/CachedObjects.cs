/*
 * Declares the callback signature and reason codes used when a named cached value is dropped.
 */
using System;
using IxriLin.Cube;
 
namespace IxriLin.Caching {
    public delegate void CachedItemRemovedCallback(
                    String name,
                    Object value,
                    CachedItemRemovedReason reason);
 
    public enum CachedItemRemovedReason {
        Expired = 0,
        Removed = 1,
    }
}
