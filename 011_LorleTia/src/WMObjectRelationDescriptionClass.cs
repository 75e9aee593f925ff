/*
 * Exposes a COM class describing a relation between entities: its name, relation kind, source and
 * destination entities, reference columns, cardinality bounds and flags. Every member is an extern
 * with MethodImplOptions.InternalCall and has no managed body, so each call goes through the
 * runtime's COM interop to the underlying object. Version 2 and version 3 of the interface declare
 * the same property names, so the class implements them explicitly and callers must cast to the
 * interface they want. Version 3 adds to version 2's set a related-entity property, reference
 * flags, relation names, a by-name lookup and variable values.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace LorleTia
{
    /// <summary>
    /// ComImport means instances wrap a registered COM class found by this Guid, ClassInterface 0
    /// (ClassInterfaceType.None) adds no generated class interface, and TypeLibType 2 is the
    /// FCanCreate flag.
    /// </summary>
    [ComImport, Guid("DEDF8CF5-F366-11D3-B3DB-00104B066E1A"), TypeLibType((short) 2), ClassInterface((short) 0)]
    public class WMObjectRelationDescriptionClass : IWMObjectRelationDescription, WMObjectRelationDescription, IWMObjectRelationDescription2, IWMObjectRelationDescription3
    {
        /// <summary>
        /// The result is marshalled from a COM BSTR into a managed string.
        /// </summary>
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern string GetNameTranslation();

        /// <summary>
        /// These getters are explicit implementations, so they can be reached only through an
        /// IWMObjectRelationDescription2 reference, not on the class itself.
        /// </summary>
        extern string IWMObjectRelationDescription2.aName { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern WMObjectRelationType IWMObjectRelationDescription2.aWMObjectRelationType { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern WMEntity IWMObjectRelationDescription2.aSourceWMEntity { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern WMEntity IWMObjectRelationDescription2.aDestinationWMEntity { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern string IWMObjectRelationDescription2.aReferenceColumn { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern string IWMObjectRelationDescription2.aReferenceDBColumn { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        /// <summary>
        /// The cardinality bounds come back as plain ints, with no managed range check applied.
        /// </summary>
        extern int IWMObjectRelationDescription2.aMinCardinality { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern int IWMObjectRelationDescription2.aMaxCardinality { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern bool IWMObjectRelationDescription2.aUserEditable { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern bool IWMObjectRelationDescription2.aUserSearchable { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern bool IWMObjectRelationDescription2.aLockable { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern bool IWMObjectRelationDescription2.aSearchOnly { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern bool IWMObjectRelationDescription2.aSharedTargetObject { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        /// <summary>
        /// The version 3 getters repeat the version 2 names, so the same property name can be read
        /// through either interface cast.
        /// </summary>
        extern string IWMObjectRelationDescription3.aName { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern WMObjectRelationType IWMObjectRelationDescription3.aWMObjectRelationType { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern WMEntity IWMObjectRelationDescription3.aSourceWMEntity { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern WMEntity IWMObjectRelationDescription3.aDestinationWMEntity { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern string IWMObjectRelationDescription3.aReferenceColumn { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern string IWMObjectRelationDescription3.aReferenceDBColumn { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern int IWMObjectRelationDescription3.aMinCardinality { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern int IWMObjectRelationDescription3.aMaxCardinality { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern bool IWMObjectRelationDescription3.aUserEditable { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern bool IWMObjectRelationDescription3.aUserSearchable { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern bool IWMObjectRelationDescription3.aLockable { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern bool IWMObjectRelationDescription3.aSearchOnly { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern bool IWMObjectRelationDescription3.aSharedTargetObject { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        /// <summary>
        /// From here down are the members that only version 3 has.
        /// </summary>
        extern WMEntity IWMObjectRelationDescription3.aWMObjectRelationEntity { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern bool IWMObjectRelationDescription3.aDefinitionOnly { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern bool IWMObjectRelationDescription3.aHasReferenceEntity { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern int IWMObjectRelationDescription3.aReferenceFlags { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern string IWMObjectRelationDescription3.aSourceWMObjectRelationName { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern string IWMObjectRelationDescription3.aTargetWMObjectRelationName { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        extern string IWMObjectRelationDescription3.aWMObjectRelationTargetName { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        /// <summary>
        /// The indexer takes a name marshalled as an input BSTR and returns another relation
        /// description as a COM interface pointer, so lookups can chain from one description to the
        /// next.
        /// </summary>
        extern WMObjectRelationDescription IWMObjectRelationDescription3.this[[In, MarshalAs(UnmanagedType.BStr)] string aName] { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        /// <summary>
        /// UnmanagedType.Struct marshals a COM VARIANT, so the managed value is whatever type the
        /// runtime builds from that VARIANT, for example an array.
        /// </summary>
        extern object IWMObjectRelationDescription3.aVariableValues { [return: MarshalAs(UnmanagedType.Struct)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
    }
}
