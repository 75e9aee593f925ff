// Interfaces and the enum that the coclasses WMObjectRelationDescriptionClass,
// WMObjectRelationNamesClass and WMObjectVariableNamesClass name and no part holds, declared from
// their members. Their IIDs are not in the files, so they carry none (no ComImport); the COM server
// itself is not here.
using System.Collections;
using System.Runtime.InteropServices;

namespace LorleTia
{
    /// <summary>
    /// No value of it is named in the files.
    /// </summary>
    public enum WMEntity
    {
    }

    public interface IWMObjectRelationDescription
    {
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetNameTranslation();
    }

    public interface WMObjectRelationDescription : IWMObjectRelationDescription
    {
    }

    public interface IWMObjectRelationDescription2
    {
        string aName { get; }
        WMObjectRelationType aWMObjectRelationType { get; }
        WMEntity aSourceWMEntity { get; }
        WMEntity aDestinationWMEntity { get; }
        string aReferenceColumn { get; }
        string aReferenceDBColumn { get; }
        int aMinCardinality { get; }
        int aMaxCardinality { get; }
        bool aUserEditable { get; }
        bool aUserSearchable { get; }
        bool aLockable { get; }
        bool aSearchOnly { get; }
        bool aSharedTargetObject { get; }
    }

    public interface IWMObjectRelationDescription3
    {
        string aName { get; }
        WMObjectRelationType aWMObjectRelationType { get; }
        WMEntity aSourceWMEntity { get; }
        WMEntity aDestinationWMEntity { get; }
        string aReferenceColumn { get; }
        string aReferenceDBColumn { get; }
        int aMinCardinality { get; }
        int aMaxCardinality { get; }
        bool aUserEditable { get; }
        bool aUserSearchable { get; }
        bool aLockable { get; }
        bool aSearchOnly { get; }
        bool aSharedTargetObject { get; }
        WMEntity aWMObjectRelationEntity { get; }
        bool aDefinitionOnly { get; }
        bool aHasReferenceEntity { get; }
        int aReferenceFlags { get; }
        string aSourceWMObjectRelationName { get; }
        string aTargetWMObjectRelationName { get; }
        string aWMObjectRelationTargetName { get; }
        WMObjectRelationDescription this[string aName] { get; }
        object aVariableValues { get; }
    }

    public interface IWMObjectRelationNames : IEnumerable
    {
        string Item(int ulIndex);
        void Refresh();
    }

    public interface WMObjectRelationNames : IWMObjectRelationNames
    {
    }

    public interface IWMObjectVariableNames : IEnumerable
    {
        string Item(int ulIndex);
        void Refresh();
    }

    public interface WMObjectVariableNames : IWMObjectVariableNames
    {
    }
}
