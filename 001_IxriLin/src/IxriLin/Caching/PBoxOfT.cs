/*
 * Generic form of the serializable cache wrapper, where the declared type of StoredObject during
 * serialization is T rather than a thread-static setting. StoredObject itself stays typed object;
 * T is used only when the stored value is written and read.
 */
namespace IxriLin.Caching
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.Serialization;
    using System.Security.Permissions;

    //Encapsulates an object and some internal data into a container
    [Serializable]
    class PBox<T> : ISerializable
    {
        public object StoredObject;
        public DateTime AbsoluteExpiration;
        public TimeSpan SlidingExpiration;
        [MethodImpl(MethodImplOptions.NoInlining)]
        public PBox()
        {
            bi.Bootstrap.aiq();
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public PBox(object obj)
        {
            // Unlike the non-generic box, this one leaves the expiration fields at their defaults,
            // DateTime.MinValue and a zero TimeSpan.
            bi.Bootstrap.aiq();
            this.StoredObject = obj;
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        private PBox(SerializationInfo info, StreamingContext ctxt)
        {
            bi.Bootstrap.aiq();
            // typeof(T) is passed to GetValue, so the stored entry is read back as T.
            this.StoredObject = info.GetValue("StoredObject", typeof(T));
            this.AbsoluteExpiration = info.GetDateTime("AbsoluteExpiration");
            this.SlidingExpiration = (TimeSpan)info.GetValue("SlidingExpiration", typeof(TimeSpan));
        }
        [MethodImpl(MethodImplOptions.NoInlining), SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.SerializationFormatter)]
        public void GetObjectData(SerializationInfo info, StreamingContext ctxt)
        {
            info.AddValue("StoredObject", this.StoredObject, typeof(T));
            info.AddValue("AbsoluteExpiration", this.AbsoluteExpiration);
            info.AddValue("SlidingExpiration", this.SlidingExpiration, typeof(TimeSpan));
        }
    }
}
