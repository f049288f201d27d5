/*
 * Maps a custom configuration section to typed objects through System.Configuration.
 * GetConfiguration reads the section from ConfigurationManager. Its Events property is a
 * collection of EventElement entries, each with an EventType, StrongName, Handler and UniqueName.
 * The collection keys each entry by UniqueName and Handler together.
 */
using System;
using System.Runtime.CompilerServices;
using System.Web;
using System.Text;
using System.Web.Compilation;
using System.Collections.Generic;
using System.Configuration;
using System.IO;

namespace IxriLin.CustomConfig
{
    public class IxriLinTargets : ConfigurationSection
    {
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        public static IxriLinTargets GetConfiguration()
        {
            // Returns null if the section is missing or is of another type, because of the as
            // cast.
            return ConfigurationManager.GetSection(bh.StringTable.agj(23858)) as IxriLinTargets;
        }

        /// <summary>
        /// Marked as required, so the configuration system raises an error when the section lacks
        /// this element.
        /// </summary>
        [ConfigurationProperty("Events", IsRequired = true)]
        [ConfigurationCollection(typeof(EventElements), AddItemName = "add", RemoveItemName = "remove")]
        public EventElements Events
        {
            [MethodImplAttribute(MethodImplOptions.NoInlining)]
            get { return (EventElements)this[bh.StringTable.agj(23888)]; }
        }
    }

    public class EventElements : ConfigurationElementCollection
    {
        /// <summary>
        /// Each new collection starts with one element already added, made by CreateNewElement.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        public EventElements()
        {
            EventElement tmpElement = (EventElement)this.CreateNewElement();
            this.Add(tmpElement);
        }

        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        public void Add(EventElement customElement)
        {
            this.BaseAdd(customElement);
        }

        /// <summary>
        /// Passing false for throwIfExists means an element whose key is already present does not
        /// raise an exception.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        protected override void BaseAdd(ConfigurationElement element)
        {
            base.BaseAdd(element, false);
        }

        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        public void Remove(EventElement customElement)
        {
            this.BaseRemove(customElement);
        }

        /// <summary>
        /// The setter removes any element at Index and inserts value at the same position.
        /// </summary>
        public EventElement this[int Index]
        {
            [MethodImplAttribute(MethodImplOptions.NoInlining)]
            get
            {
                return (EventElement)BaseGet(Index);
            }
            [MethodImplAttribute(MethodImplOptions.NoInlining)]
            set
            {
                if (BaseGet(Index) != null)
                    BaseRemoveAt(Index);
                this.BaseAdd(Index, value);
            }
        }

        /// <summary>
        /// AddRemoveClearMap allows add, remove and clear entries in the configuration file, which
        /// fits the item names set on the Events property.
        /// </summary>
        public override ConfigurationElementCollectionType CollectionType
        {
            [MethodImplAttribute(MethodImplOptions.NoInlining)]
            get
            {
                return ConfigurationElementCollectionType.AddRemoveClearMap;
            }
        }

        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        protected override ConfigurationElement CreateNewElement()
        {
            return new EventElement();
        }

        /// <summary>
        /// The key joins UniqueName and Handler with a fixed separator, so two entries clash only
        /// when both values match; EventType and StrongName play no part.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        protected override object GetElementKey(ConfigurationElement element)
        {
            return ((EventElement)element).UniqueName + bh.StringTable.agj(23904) + ((EventElement)element).Handler;
        }
    }

    /// <summary>
    /// Each property reads and writes the base class indexer under a name taken from agj, and all
    /// four properties are required.
    /// </summary>
    public class EventElement : ConfigurationElement
    {
        /// <summary>
        /// The stored value is cast to EventTypes, so the configured text must convert to one of
        /// its members.
        /// </summary>
        [ConfigurationProperty("EventType", IsRequired = true)]
        public EventTypes EventType
        {
            [MethodImplAttribute(MethodImplOptions.NoInlining)]
            get
            {
                return (EventTypes)this[bh.StringTable.agj(23910)];
            }
            [MethodImplAttribute(MethodImplOptions.NoInlining)]
            set
            {
                this[bh.StringTable.agj(23932)] = value;
            }
        }

        [ConfigurationProperty("StrongName", IsRequired = true)]
        public string StrongName
        {
            [MethodImplAttribute(MethodImplOptions.NoInlining)]
            get
            {
                return ((string)this[bh.StringTable.agj(23954)]);
            }
            [MethodImplAttribute(MethodImplOptions.NoInlining)]
            set
            {
                this[bh.StringTable.agj(23978)] = value;
            }
        }

        [ConfigurationProperty("Handler", IsRequired = true)]
        public string Handler
        {
            [MethodImplAttribute(MethodImplOptions.NoInlining)]
            get
            {
                return ((string)this[bh.StringTable.agj(24002)]);
            }
            [MethodImplAttribute(MethodImplOptions.NoInlining)]
            set
            {
                this[bh.StringTable.agj(24020)] = value;
            }
        }

        [ConfigurationProperty("UniqueName", IsRequired = true)]
        public string UniqueName
        {
            [MethodImplAttribute(MethodImplOptions.NoInlining)]
            get
            {
                return ((string)this[bh.StringTable.agj(24038)]);
            }
            [MethodImplAttribute(MethodImplOptions.NoInlining)]
            set
            {
                this[bh.StringTable.agj(24062)] = value;
            }
        }
    }
}
