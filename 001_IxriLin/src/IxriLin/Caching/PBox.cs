/*
 * Wraps a cached object together with its absolute and sliding expiration, and controls how the
 * three values are serialized. The declared type for StoredObject comes from the thread-static
 * PType, so a thread has to set PType before it serializes or deserializes a box.
 */
using System;
using System.Web.Caching;
using System.Web;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters;
using System.Security.Permissions;
using IxriLin.Comet;

namespace IxriLin.Caching
{
    [Serializable]
    class PBox : ISerializable
    {
        /// <summary>
        /// ThreadStatic: each thread sees its own value, which is null until that thread assigns
        /// it.
        /// </summary>
        [ThreadStatic]
        public static Type PType;
        public object StoredObject;
        public DateTime AbsoluteExpiration;
        public TimeSpan SlidingExpiration;

        public PBox()
        {
            
        }

        public PBox(object obj, PBox box)
        {
            this.StoredObject = obj;
            // Copies the expiration from an existing box, so the new object keeps the old entry's
            // timing; box must not be null.
            this.AbsoluteExpiration = box.AbsoluteExpiration;
            this.SlidingExpiration = box.SlidingExpiration;
        }

        public PBox(object obj)
        {
            this.StoredObject = obj;
            // By default the box expires at the moment it is created and has no sliding window.
            this.AbsoluteExpiration = DateTime.Now;
            this.SlidingExpiration = new TimeSpan();
        }

        private PBox(SerializationInfo info, StreamingContext ctxt)
        {
            // Reads the value back with the same PType that GetObjectData wrote it with.
            StoredObject =  info.GetValue("StoredObject", PType);
            AbsoluteExpiration = info.GetDateTime("AbsoluteExpiration");
            SlidingExpiration = (TimeSpan)info.GetValue("SlidingExpiration", typeof(TimeSpan));

        }

        [SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.SerializationFormatter)]
        public void GetObjectData(SerializationInfo info, StreamingContext ctxt)
        {
            info.AddValue("StoredObject", StoredObject, PType);
            info.AddValue("AbsoluteExpiration", AbsoluteExpiration);
            info.AddValue("SlidingExpiration", SlidingExpiration, typeof(TimeSpan));
        }
    }
}
